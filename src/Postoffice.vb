Imports System.Management.Automation

Imports CylaTia.Configuration

''' <summary>
''' Creates the given domains in a postoffice, with the admin and ordinary users, through
''' ProvisionCylaTia.
''' </summary>
<Cmdlet("New", "CylaTiaPostoffice")> _
Public Class NewPostofficeCommand
  Inherits Cmdlet


  ''' <summary>
  ''' Domain names handed unchanged to CreateDomains as one array, so several domains are created in
  ''' a single call.
  ''' </summary>
  Private _DomainNames As String()
  Private _PostofficeName As String
  ''' <summary>
  ''' Filled only by the AdminUserName setter, which splits on commas; it stays Nothing when that
  ''' parameter is not given.
  ''' </summary>
  Private _AdminUserNames As String()
  Private _UserNames As String()
  Private _Password As String
  Private _AdminPassword As String

  <Parameter(Mandatory:=True)> _
  Public Property Domain() As String()
    Get
      Return _DomainNames
    End Get
    Set(ByVal value As String())
      _DomainNames = value
    End Set
  End Property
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
  Public Property UserName() As String
    Get
      ' Only the first of the split names is reported back, so reading the property does not show
      ' every name that was set.
      If _UserNames.Length > 0 Then
        Return _UserNames(0)
      End If
      Return ""
    End Get
    Set(ByVal value As String)
      ' A comma-separated value becomes several names: "a,b" gives {"a","b"}. The getter returns
      ' only the first.
      _UserNames = Split(value, ",")
    End Set
  End Property

  <Parameter()> _
  Public Property AdminUserName() As String
    Get
      If _AdminUserNames.Length > 0 Then
        Return _AdminUserNames(0)
      End If
      Return ""
    End Get
    Set(ByVal value As String)
      ' The same comma split as UserName, so "x,y" reaches CreateDomains as two admin names,
      ' {"x","y"}.
      _AdminUserNames = Split(value, ",")
    End Set
  End Property


  <Parameter()> _
  Public Property AdminPassword() As String
    Get
      Return _AdminPassword
    End Get
    Set(ByVal value As String)
      _AdminPassword = value
    End Set
  End Property
  <Parameter()> _
  Public Property Password() As String
    Get
      Return _Password
    End Get
    Set(ByVal value As String)
      _Password = value
    End Set
  End Property

  ''' <summary>
  ''' Runs once per input record, builds a fresh ProvisionCylaTia each time and hands every domain
  ''' and name list over in one CreateDomains call, with False as its last argument.
  ''' </summary>
  Protected Overrides Sub ProcessRecord()
    Dim provision As New ProvisionCylaTia

    ' Users and passwords not supplied are passed on as Nothing.
    provision.CreateDomains(_DomainNames, _AdminUserNames, _UserNames, _AdminPassword, _Password, _PostofficeName, False)


  End Sub

End Class

''' <summary>
''' Removes a postoffice through ProvisionCylaTia; Postoffice is not mandatory, so Nothing is passed
''' on when it is left out.
''' </summary>
<Cmdlet("Remove", "CylaTiaPostoffice")> _
Public Class RemovePostofficeCommand
  Inherits Cmdlet

  Private _PostofficeName As String

  <Parameter()> _
  Public Property Postoffice() As String
    Get
      Return _PostofficeName
    End Get
    Set(ByVal value As String)
      _PostofficeName = value
    End Set
  End Property

  Protected Overrides Sub ProcessRecord()
    Dim provision As New ProvisionCylaTia

    ' The second argument is always an empty string here.
    provision.RemovePostoffice(_PostofficeName, "")

  End Sub


End Class
''' <summary>
''' Changes one named setting of one postoffice; all three parameters are mandatory, so PowerShell
''' asks for any that are missing before ProcessRecord runs.
''' </summary>
<Cmdlet("Set", "CylaTiaPostoffice")> _
Public Class SetPostofficeCommand
  Inherits Cmdlet

  Private _PostofficeName As String
  Private _SettingName As String
  Private _Value As String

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
  Public Property Setting As String
    Get
      Return _SettingName
    End Get
    Set(ByVal value As String)
      _SettingName = value
    End Set
  End Property
  <Parameter(Mandatory:=True)> _
  Public Property Value As String
    Get
      Return _Value
    End Get
    Set(ByVal value As String)
      _Value = value
    End Set
  End Property
  Protected Overrides Sub ProcessRecord()
    Dim oSetting As Administration.Settings.Setting

    ' An unknown setting name throws, as it does in Get-CylaTiaPostoffice.
    oSetting = Administration.Settings.GetControl(_SettingName, Nothing)
    ' GetControl returning Nothing is the only sign of an unknown name, which is handled in the
    ' Else branch.
    If Not oSetting Is Nothing Then
      Dim oDictionaryIndex As New Dictionary(Of String, String)
      ' Settings are addressed per postoffice through the "Postoffice" key.
      oDictionaryIndex.Add("Postoffice", _PostofficeName)

      ' The new value is stored on the setting object first, because SetValue writes whatever
      ' value holds for the postoffice keyed in the dictionary; a False result becomes a generic
      ' exception.
      oSetting.value = _Value
      If Not oSetting.SetValue(oDictionaryIndex) Then
        Throw New Exception("Unable to set value")
      End If

    Else
      ' The setting name goes in as the exception's parameter name, so the error shows which name
      ' was rejected.
      Throw New ArgumentException("Invalid setting name", _SettingName)
    End If


  End Sub

End Class
''' <summary>
''' Either lists postoffices or reads one setting of one postoffice, depending on whether Postoffice
''' is given.
''' </summary>
<Cmdlet("Get", "CylaTiaPostoffice")> _
Public Class GetPostofficeCommand
  Inherits Cmdlet

  Private _PostofficeName As String
  Private _SettingName As String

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
  Public Property Setting As String
    Get
      Return _SettingName
    End Get
    Set(ByVal value As String)
      _SettingName = value
    End Set
  End Property

  Protected Overrides Sub ProcessRecord()
    ' With no postoffice every postoffice is listed, and Setting is ignored.
    If String.IsNullOrEmpty(_PostofficeName) Then
      'return the list of postoffices
      Dim office As New Administration.Postoffice
      ' Account, Status and Name are set before the first search; Name is always empty or Nothing
      ' here, since this branch runs only then.
      With office
        .Account = ""
        .Status = -1
        .Name = _PostofficeName

        ' A return of 1 is taken as a postoffice found; any other value ends the listing, so
        ' nothing is written when the first search fails.
        If .FindFirstPostoffice() = 1 Then
          Do
            ' A clone is written because FindNextPostoffice refills this same object.
            WriteObject(.Clone)
            ' The same three fields are reset after each write, so every FindNextPostoffice call
            ' starts from the same values as the first search.
            .Account = ""
            .Status = -1
            .Name = _PostofficeName
          Loop While .FindNextPostoffice = 1
        End If


      End With
    Else
      ' A postoffice given without a setting writes nothing.
      If Not String.IsNullOrEmpty(_SettingName) Then
        Dim oSetting As Administration.Settings.Setting

        ' The same lookup as in Set-CylaTiaPostoffice, keyed by the same "Postoffice" entry.
        oSetting = Administration.Settings.GetControl(_SettingName, Nothing)
        If Not oSetting Is Nothing Then
          Dim oDictionaryIndex As New Dictionary(Of String, String)
          oDictionaryIndex.Add("Postoffice", _PostofficeName)
          ' FetchControlValue fills value for this postoffice and returns False when it cannot.
          If oSetting.FetchControlValue(oDictionaryIndex) Then
            ' Only the fetched value is written to the pipeline, not the setting object.
            WriteObject(oSetting.value)
          Else
            Throw New ArgumentException("Unable to fetch value for setting", _SettingName)
          End If
        Else
          Throw New ArgumentException("Invalid setting name", _SettingName)
        End If
      End If

    End If

  End Sub


End Class
