' Checks a group name and an email address, then creates the group through
' ProvisionCylaTia.CreateGroup. The name is checked first with Group.ValidGroupName, so a bad name
' is reported even when the address is also bad.
Imports System.Management.Automation
Imports CylaTia.Administration

''' <summary>
''' Cmdlet New-CylaTiaGroup. It creates a distribution group in a post office, with its own
''' email address.
''' </summary>
<Cmdlet("New", "CylaTiaGroup")> _
Public Class NewGroupCommand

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

        If Group.ValidGroupName(_GroupName) Then
            ' The address passes when it already starts with "[SMTP:" or when IsValidEmail accepts
            ' it, so both a plain address and a wrapped one get through.
            If _EmailAddress.StartsWith("[SMTP:") Or modConfig.IsValidEmail(_EmailAddress) Then
                ' The 1 and the empty last argument are passed to CreateGroup as they stand.
                ProvisionCylaTia.CreateGroup(_PostofficeName, _GroupName, 1, _EmailAddress, "")
            Else
                Throw New Exception("Invalid Argument Email Address")
            End If
        Else
            Throw New Exception("Invalid Argument Group Name")
        End If

    End Sub

End Class
