' Fetches the members of one group through GroupMember.ListGroupMembers, passing the post office
' and the group name, and writes each member to the pipeline.
Imports System.Management.Automation
Imports CylaTia.Administration


''' <summary>
''' Cmdlet Get-CylaTiaGroupMember. It writes each member of one group to the pipeline.
''' </summary>
<Cmdlet("Get", "CylaTiaGroupMember")> _
Public Class GetGroupMemberCommand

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
		' Both parameters are mandatory, but an empty string can still reach this point. In that
		' case nothing is fetched and nothing is written, and no error is raised.
		If Not String.IsNullOrEmpty(_PostofficeName) And Not String.IsNullOrEmpty(_GroupName) Then

			Dim lstGroupMembers As System.Collections.Generic.List(Of GroupMember)
			lstGroupMembers = GroupMember.ListGroupMembers(_PostofficeName, _GroupName)
			For Each gm As GroupMember In lstGroupMembers
				WriteObject(gm)
			Next
		End If
	End Sub

End Class
