' Writes one setting for a domain. ProcessRecord looks the setting up by name with
' Settings.GetControl and puts the new value on it. It then calls SetValue with a dictionary whose
' only key, "Domain", holds the domain name, and a False result raises an error.
Imports System.Management.Automation
Imports CylaTia.Administration


''' <summary>
''' Cmdlet Set-CylaTiaDomain. It writes one named setting for a domain.
''' </summary>
<Cmdlet("Set", "CylaTiaDomain")> _
Public Class SetDomainCommand

    Inherits Cmdlet

    Private _Domain As String
    Private _SettingName As String
    Private _Value As String

    <Parameter(Mandatory:=True)> _
    Public Property Domain() As String
        Get
            Return _Domain
        End Get
        Set(ByVal value As String)
            _Domain = value
        End Set
    End Property

    <Parameter(Mandatory:=True)> _
    Public Property Setting() As String
        Get
            Return _SettingName
        End Get
        Set(ByVal value As String)
            _SettingName = value
        End Set
    End Property

    <Parameter(Mandatory:=True)> _
    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal value As String)
            _Value = value
        End Set
    End Property

    Protected Overrides Sub ProcessRecord()
        ' Domain is mandatory, yet an empty string can reach this check and is rejected.
        If Not String.IsNullOrEmpty(_Domain) Then
            ' A result of Nothing from GetControl means no setting has that name.
            Dim oSetter As Administration.Settings.Setting = Administration.Settings.GetControl(_SettingName, Nothing)

            If oSetter IsNot Nothing Then
                Dim oDic As New Generic.Dictionary(Of String, String)
                oDic.Add("Domain", _Domain)
                ' The value is stored on the setting object before SetValue runs, because the
                ' dictionary passed to SetValue carries only the domain key.
                oSetter.value = _Value

                If Not oSetter.SetValue(oDic) Then
                    Throw New Exception("Unable to set value")
                End If
            Else
                Throw New Exception("Setting not found")
            End If

        Else
            Throw New Exception("Need to specify postoffice and mailbox")
        End If
    End Sub

End Class
