Imports System.Management.Automation
Imports CylaTia.Administration

''' <summary>
''' Set-CylaTiaPlatform writes one server-wide setting by name. Passing Nothing as the index
''' means no postoffice, mailbox or list scope.
''' </summary>
<Cmdlet("Set", "CylaTiaPlatform")> _
Public Class SetPlatformCommand
    Inherits System.Management.Automation.Cmdlet

    Private _SettingName As String
    Private _Value As String

    <Parameter(Mandatory:=True)> _
    Public Property Setting() As String
        Get
            Return _SettingName
        End Get
        Set(value As String)
            _SettingName = value
        End Set
    End Property

    <Parameter(Mandatory:=True)> _
    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(value As String)
            _Value = value
        End Set
    End Property


    Protected Overloads Overrides Sub ProcessRecord()

        ' A name GetControl does not recognise yields Nothing and leads to the exception below.
        ' The new value is not checked here; the only check is SetValue's Boolean result.
        Dim oSetting As Administration.Settings.Setting = Administration.Settings.GetControl(_SettingName, Nothing)
        If oSetting IsNot Nothing Then

            ' The value has to be assigned before SetValue, because SetValue takes only the scope
            ' index and not the new value.
            oSetting.value = _Value

            If Not oSetting.SetValue(Nothing) Then
                Throw New Exception("Unable to set value")
            End If
        Else
            Throw New ArgumentNullException(_SettingName, "Setting is not defined. You may have mispelt it.")
        End If

    End Sub
End Class

''' <summary>
''' Get-CylaTiaPlatform. With Setting, it writes that setting's current value. Without Setting,
''' it writes summaries of all settings, optionally filtered by Help.
''' </summary>
<Cmdlet("Get", "CylaTiaPlatform")> _
Public Class GetPlatformCommand
    Inherits System.Management.Automation.Cmdlet

    Private _SettingName As String
    Private _SettingHelp As String

    <Parameter()> _
    Public Property Setting() As String
        Get
            Return _SettingName
        End Get
        Set(value As String)
            _SettingName = value
        End Set
    End Property

    <Parameter()> _
    Public Property Help() As String
        Get
            Return _SettingHelp
        End Get
        Set(value As String)
            _SettingHelp = value
        End Set
    End Property

    ''' <summary>
    ''' Flattens one Setting into five display fields. All the mapping happens in the constructor,
    ''' which runs once for each setting that passes the filter.
    ''' </summary>
    Private Class SettingHelp
        Public SettingId As String
        Public SettingType As String
        Public SettingDataType As String
        Public SettingControl As String
        Public Purpose As String

        Sub New(ByVal oSetting As Administration.Settings.Setting)

            With oSetting
                SettingId = .id

                'Establish categorisation for the setting
                Select Case .source
                    ' Any source other than the five named here, including an empty one, is
                    ' reported as CylaTiaPlatform.
                    Case "domain"
                        SettingType = "CylaTiaDomain"
                    Case "list"
                        SettingType = "CylaTiaList"
                    Case "postoffice"
                        SettingType = "CylaTiaPostoffice"
                    Case "group"
                        SettingType = "CylaTiaGroup"
                    Case "mailbox"
                        SettingType = "CylaTiaMailbox"
                    Case Else
                        SettingType = "CylaTiaPlatform"
                End Select

                'Establish control property
                Select Case .control
                    Case "checkbox"
                        SettingControl = "0=Disabled, 1=Enabled"
                    Case "kilobytes"
                        SettingControl = "kilobytes (-1 for unlimited where applicable)"
                    Case "sysaddresslist"
                        SettingControl = "Semi-colon delimited list of e-mail addresses"
                    ' A text control is described by its datatype: regsz becomes "string", dword
                    ' becomes "dword", and any other datatype leaves the control name "text". For
                    ' example, control text with datatype regsz gives SettingControl "string" and
                    ' SettingDataType "string".
                    Case "text"
                        Select Case .datatype
                            Case "regsz"
                                SettingControl = "string"
                            Case "dword"
                                SettingControl = "dword"
                            Case Else
                                SettingControl = .control

                        End Select

                    Case Else
                        SettingControl = .control
                End Select

                'establish datatype
                Select Case .datatype
                    ' Only regsz is renamed; dword and every other datatype are shown unchanged.
                    Case "regsz"
                        SettingDataType = "string"
                    Case Else
                        SettingDataType = .datatype

                End Select
                'set purpose.
                Purpose = .GetHelpLabel("")
            End With
        End Sub

    End Class

    Protected Overloads Overrides Sub ProcessRecord()

        If Not String.IsNullOrEmpty(_SettingName) Then

            Dim oSetting As Administration.Settings.Setting = Administration.Settings.GetControl(_SettingName, Nothing)

            If oSetting IsNot Nothing Then

                ' FetchControlValue loads the value into the setting object and returns a Boolean.
                ' The value is written only after a True result.
                If oSetting.FetchControlValue(Nothing) Then

                    WriteObject(oSetting.value)
                Else
                    Throw New ArgumentException("Unable to fetch value for setting", _SettingName)
                End If
            Else
                Throw New ArgumentException("Invalid setting name", _SettingName)
            End If

        Else

            Dim lstSettingHelp As New List(Of SettingHelp)
            'list all.
            Dim oSettings As List(Of KeyValuePair(Of String, Administration.Settings.Setting)) = Administration.Settings.GetSettingList(Nothing)

            ' The Help filter keeps everything when Help is empty or "*". Otherwise the text must
            ' occur, case-sensitively, in the tag, id or source. For example, Help "mailbox" keeps
            ' a setting whose source is mailbox even when its id lacks that word.
            For Each kvp As KeyValuePair(Of String, Administration.Settings.Setting) In oSettings

                'Add to output
                If String.IsNullOrEmpty(_SettingHelp) OrElse _SettingHelp = "*" _
                    OrElse kvp.Value.tag.Contains(_SettingHelp) _
                    OrElse kvp.Value.id.Contains(_SettingHelp) _
                    OrElse kvp.Value.source.Contains(_SettingHelp) Then

                    'do not display settings which are defined but not referenced yet.
                    If kvp.Value.source <> "unbound" Then

                        ' Settings whose source is "unbound" are dropped after the filter, so even
                        ' Help "*" does not list them.
                        lstSettingHelp.Add(New SettingHelp(kvp.Value))
                    End If
                End If

            Next

            ' The summaries are written as one list object, not one object per setting.
            WriteObject(lstSettingHelp)
        End If

    End Sub
End Class

''' <summary>
''' New-CylaTiaPlatform does nothing when run.
''' </summary>
<Cmdlet("New", "CylaTiaPlatform")> _
Public Class NewPlatformCommand
    Inherits System.Management.Automation.Cmdlet


    Protected Overloads Overrides Sub ProcessRecord()

    End Sub
End Class
