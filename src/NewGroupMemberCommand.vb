Imports System.Management.Automation
Imports CylaTia.Administration


''' <summary>
''' Cmdlet New-CylaTiaGroupMember. It adds an external address to a group.
''' </summary>
<Cmdlet("New", "CylaTiaGroupMember")> _
Public Class NewGroupMemberCommand

    Inherits Cmdlet

    ''' <summary>
    ''' Backing fields are filled by PowerShell parameter binding before ProcessRecord reads them;
    ''' all three parameters are mandatory, so the cmdlet cannot run without values.
    ''' </summary>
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

    ''' <summary>
    ''' Checks the postoffice, then the group name, then the address, and builds and adds a
    ''' GroupMember only when all three pass.
    ''' </summary>
    Protected Overrides Sub ProcessRecord()
        ' An empty or null postoffice fails here, before the group name or address is examined.
        If Not String.IsNullOrEmpty(_PostofficeName) Then
            If Group.ValidGroupName(_GroupName) Then
                If modConfig.IsValidEmail(_EmailAddress) Then
                    Dim gm As New GroupMember()
                    gm.Address = "[SMTP:" + _EmailAddress + "]"
                    ' The group's name goes in the Mailbox field.
                    gm.Mailbox = _GroupName
                    gm.Postoffice = _PostofficeName
                    gm.Host = ""
                    ' The result is not checked, and nothing is written to the pipeline.
                    gm.AddGroupMember()
                Else
                    Throw New Exception("Invalid Argument: EMailAddress")
                End If
            Else
                Throw New Exception("Invalid Argument: GroupMember")
            End If
        Else
            ' Each failed check throws a plain Exception instead of writing an error record, so no
            ' GroupMember is created.
            Throw New Exception("Invalid Argument: PostofficeName")
        End If
    End Sub

End Class
