' Reads domains or one domain setting and writes them to the pipeline, taking one of three paths
' by which of Domain and Setting are empty. The listing path and the first-match path share
' ClearDomain, which loads the search fields into a Domain object before FindFirstDomain or
' FindNextDomain runs; a return of 1 means a domain was found. The setting path instead goes
' through Settings.GetControl and FetchControlValue, keyed by the domain name.
Imports System.Management.Automation
Imports CylaTia.Administration


''' <summary>
''' Cmdlet Get-CylaTiaDomain. With no Domain, it lists every domain. With a Domain but no
''' Setting, it writes the first match. With both, it writes that setting's value.
''' </summary>
<Cmdlet("Get", "CylaTiaDomain")> _
Public Class GetDomainCommand

    Inherits Cmdlet

    Private _PostofficeName As String
    Private _SettingName As String
    Private _Domain As String

    <Parameter()> _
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

    <Parameter()> _
    Public Property Domain() As String
        Get
            Return _Domain
        End Get
        Set(ByVal value As String)
            _Domain = value
        End Set
    End Property

    ''' <summary>
    ''' Fills the search fields from the cmdlet's parameters, with -1 in each numeric field and
    ''' empty strings in the text fields, so the object is ready to serve as the template for the
    ''' next find call.
    ''' </summary>
    Private Sub ClearDomain(ByRef oDomain As CylaTia.Administration.Domain)
        oDomain.AccountName = _PostofficeName
        oDomain.DomainName = _Domain
        oDomain.Status = -1
        oDomain.DomainRedirectionStatus = -1
        oDomain.DomainRedirectionHosts = String.Empty
        oDomain.RetainMode = -1
        oDomain.PollForMessages = -1
        oDomain.UpStreamHost = String.Empty
        oDomain.PollInterval = -1
        oDomain.AliasMode = -1
        oDomain.AliasName = String.Empty
    End Sub


    Protected Overrides Sub ProcessRecord()
        Dim strHost As String = ""

        If String.IsNullOrEmpty(_Domain) Then

            Dim oDomain As New Administration.Domain()
            oDomain.Host = strHost
            oDomain.SetHost()

            ClearDomain(oDomain)

            ' In the listing path _Domain is empty, so the search runs with an empty domain name.
            ' Each match is written, and the loop goes on while FindNextDomain returns 1.
            If oDomain.FindFirstDomain() = 1 Then

                Do
                    ' A clone is written because oDomain itself is refilled by ClearDomain and by
                    ' the next find call on each pass.
                    WriteObject(oDomain.Clone())

                    oDomain.AccountName = _PostofficeName
                    oDomain.DomainName = _Domain

                    ClearDomain(oDomain)

                Loop While oDomain.FindNextDomain = 1

            End If

        ElseIf String.IsNullOrEmpty(_SettingName) Then
            Dim oDomain As New Administration.Domain()
            oDomain.Host = strHost
            oDomain.SetHost()
            ClearDomain(oDomain)
            If oDomain.FindFirstDomain() = 1 Then
                WriteObject(oDomain.Clone())
            End If

        Else
            Dim oSetter As Administration.Settings.Setting = Administration.Settings.GetControl(_SettingName, Nothing)

            If oSetter IsNot Nothing Then
                Dim oDic As New Generic.Dictionary(Of String, String)
                oDic.Add("Domain", _Domain)

                If oSetter.FetchControlValue(oDic) Then
                    WriteObject(oSetter.value)
                Else
                    Throw New ArgumentException("Unable to fetch value for setting", _SettingName)
                End If

            Else
                Throw New Exception("Setting not found")
            End If

        End If

    End Sub

End Class
