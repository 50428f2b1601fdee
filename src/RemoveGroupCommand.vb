' Deletes a group by passing the group name, the post office and an empty string to
' ProvisionCylaTia.DeleteGroup, which is called on the type.
Imports System.Management.Automation
Imports CylaTia.Administration


''' <summary>
''' Cmdlet Remove-CylaTiaGroup. It deletes a group from a post office.
''' </summary>
<Cmdlet("Remove", "CylaTiaGroup")> _
Public Class RemoveGroupCommand

    Inherits Cmdlet

    Private _PostofficeName As String
    Private _GroupName As String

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

    Protected Overrides Sub ProcessRecord()
        ' Only the group name is checked here, so an empty post office still goes on to
        ' DeleteGroup. The arguments go in this order: group first, then post office.
        If Not String.IsNullOrEmpty(_GroupName) Then
            ProvisionCylaTia.DeleteGroup(_GroupName, _PostofficeName, "")
        Else
            Throw New Exception("Invalid Parameter")
        End If
    End Sub

End Class
