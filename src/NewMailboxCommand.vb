' Creates mailboxes by handing the domain list, mailbox list, password and rights to
' ProvisionCylaTia.CreateMailboxes in one call. Domains can arrive as the Domains array or as the
' Domain string. Both fill the same field, so the parameter bound last wins. Rights are narrowed
' to USER, ADMIN or SYSADMIN before the call.
Imports System.Management.Automation


''' <summary>
''' Cmdlet New-CylaTiaMailBox. It creates each listed mailbox in the listed domains, all with
''' the same password and rights.
''' </summary>
<Cmdlet("New", "CylaTiaMailBox")> _
Public Class NewMailboxCommand

    Inherits Cmdlet

    Private _DomainNames As String()
    Private _MailboxNames As String()
    Private _Password As String
    Private _Rights As String

    <ValidateNotNullOrEmpty()> _
    <Parameter()> _
    Public Property Domains() As String()
        Get
            Return _DomainNames
        End Get
        Set(ByVal value As String())
            _DomainNames = value
        End Set
    End Property

    <Parameter()> _
    Public Property Domain() As String
        Get
            If _DomainNames.Length > 0 Then
                Return _DomainNames(0)
            End If
            Return ""
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                ' For "a.com,b.com" the field becomes a two-element array holding a.com and b.com,
                ' and any spaces after the commas are kept. A null or empty value leaves the field
                ' as it was.
                _DomainNames = Split(value, ",")
            End If

        End Set
    End Property

    <ValidateNotNullOrEmpty()> _
    <Parameter(Mandatory:=True)> _
    Public Property Mailboxes() As String()
        Get
            Return _MailboxNames
        End Get
        Set(ByVal value As String())
            _MailboxNames = value
        End Set
    End Property

    <ValidateNotNullOrEmpty()> _
    <Parameter(Mandatory:=True)> _
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

    <ValidateNotNullOrEmpty()> _
    <Parameter()> _
    Public Property Rights() As String
        Get
            Return _Rights
        End Get
        Set(ByVal value As String)
            _Rights = value
        End Set
    End Property


    Protected Overrides Sub ProcessRecord()
        Dim oCylaTia As New ProvisionCylaTia
        Dim strRights As String = _Rights

        ' Any value other than one of the three exact names falls back to USER.
        If String.IsNullOrEmpty(strRights) Or (strRights <> "USER" And strRights <> "SYSADMIN" And strRights <> "ADMIN") Then
            strRights = "USER"
        End If

        ' The mailbox check and the domain check below must both pass before CreateMailboxes is
        ' called. The -1, the empty string and the two flags are passed to it as they stand.
        If _MailboxNames.Length > 0 Then
            If _DomainNames IsNot Nothing AndAlso _DomainNames.Length > 0 Then
                oCylaTia.CreateMailboxes(_DomainNames, _MailboxNames, _Password, strRights, -1, "", True, False)
            Else
                Throw New Exception("You must nominate a domain in order to create a mailbox")
            End If
        Else
            Throw New Exception("You must nominate at least one mailbox name")
        End If

    End Sub

End Class
