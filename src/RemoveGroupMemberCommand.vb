' Removes one address from a group. ProcessRecord checks the post office, then the group name with
' Group.ValidGroupName, then the address, and throws for the first check that fails. Only after
' all three pass does it fill a GroupMember and call RemoveGroupMember, whose result is not
' checked.
Imports System.Management.Automation
Imports CylaTia.Administration


''' <summary>
''' Cmdlet Remove-CylaTiaGroupMember. It removes an address from a group.
''' </summary>
<Cmdlet("Remove", "CylaTiaGroupMember")> _
Public Class RemoveGroupMemberCommand

    Inherits Cmdlet

    Private _PostofficeName As String
    Private _GroupName As String
    Private _EmailAddress As String

    <Parameter(Mandatory:=True)> _
    Public Property Postoffice() As String
        Get
            Return _PostofficeName
        End Get
        Set(ByVal value As String)
            _PostofficeName = value
        End Set
    End Property

    <Parameter(Mandatory:=True)> _
    Public Property GroupName() As String
        Get
            Return _GroupName
        End Get
        Set(ByVal value As String)
            _GroupName = value
        End Set
    End Property

    <Parameter(Mandatory:=True)> _
    Public Property EmailAddress() As String
        Get
            Return _EmailAddress
        End Get
        Set(ByVal value As String)
            _EmailAddress = value
        End Set
    End Property

    Protected Overrides Sub ProcessRecord()
        ' Postoffice is mandatory as a parameter, but an empty string can still arrive here and is
        ' rejected.
        If Not String.IsNullOrEmpty(_PostofficeName) Then
            If Group.ValidGroupName(_GroupName) Then
                ' Unlike New-CylaTiaGroupMember, this accepts either the wrapped "[SMTP:...]"
                ' form or a plain address.
                If _EmailAddress.StartsWith("[SMTP:") Or modConfig.IsValidEmail(_EmailAddress) Then
                    Dim gm As New GroupMember()
                    ' The address is put through FormatAsExternalSMTPAddress, the same formatting
                    ' the address map cmdlets use for their source address.
                    gm.Address = modLibrary.FormatAsExternalSMTPAddress(_EmailAddress, False)
                    ' The group name goes into the Mailbox field of the member record.
                    gm.Mailbox = _GroupName
                    gm.Postoffice = _PostofficeName
                    ' Host is set to an empty string, as in the other cmdlets that set one.
                    gm.Host = ""
                    gm.RemoveGroupMember()
                Else
                    Throw New Exception("Invalid Argument: EMailAddress")
                End If
            Else
                Throw New Exception("Invalid Argument: GroupMember")
            End If
        Else
            Throw New Exception("Invalid Argument: PostofficeName")
        End If
    End Sub

End Class
