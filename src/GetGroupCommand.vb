' Lists the groups of one post office through Group.ListGroups and writes each group to the
' pipeline. The Setting parameter only gates the work: when it is given, nothing is listed and
' nothing is written.
Imports System.Management.Automation
Imports CylaTia.Administration


''' <summary>
''' Cmdlet Get-CylaTiaGroup. It writes every group of one post office to the pipeline.
''' </summary>
<Cmdlet("Get", "CylaTiaGroup")> _
Public Class GetGroupCommand

	Inherits Cmdlet

	Private _PostofficeName As String
	Private _SettingName As String

	<Parameter(Mandatory:=True)> _
	Public Property Postoffice() As String
		Get
			Return _PostofficeName
		End Get
		Set(ByVal value As String)
			_PostofficeName = value
		End Set
	End Property

	<Parameter()> _
	Public Property Setting() As String
		Get
			Return _SettingName
		End Get
		Set(ByVal value As String)
			_SettingName = value
		End Set
	End Property

	Protected Overrides Sub ProcessRecord()

		If String.IsNullOrEmpty(_SettingName) Then
			Dim oGroup As Administration.Group
			' The filter of -1 and the empty host string are passed to ListGroups as they stand.
			Dim intFilter As Integer = -1
			Dim strHost As String = ""

			Dim lstGroups As System.Collections.Generic.List(Of Administration.Group)
			lstGroups = Administration.Group.ListGroups(_PostofficeName, strHost, intFilter)
			For Each oGroup In lstGroups
				WriteObject(oGroup)
			Next

		End If

	End Sub

End Class
