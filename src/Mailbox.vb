' Two cmdlets read and write mailbox data in a postoffice. Get lists mailboxes, fetches one by
' name, or reads a setting; Set writes a setting. Settings known to Settings.GetControl are scoped
' by a dictionary keyed "Postoffice" and "Mailbox". Names GetControl does not know fall through to
' SystemOption, but only when the registry value "Custom options" under the Provision key equals
' 1. Those lookups use the key "postoffice/mailbox", and any other registry value throws "Setting
' not found".
Imports System.Management.Automation

''' <summary>
''' Get-CylaTiaMailbox. Without Setting, it writes every mailbox in the postoffice, or only the
''' named one. With Setting, it writes that setting's value for the mailbox.
''' </summary>
<Cmdlet("Get", "CylaTiaMailbox")> _
Public Class GetMailboxCommand
    Inherits Cmdlet

    Private _PostofficeName As String
    Private _SettingName As String
    ''' <summary>
    ''' Optional. When Setting is also empty, an empty Mailbox means every mailbox in the
    ''' postoffice.
    ''' </summary>
    Private _MailboxName As String

    <Parameter(Mandatory:=True)> _
    Public Property Postoffice() As String
        Get
            Return _PostofficeName
        End Get
        Set(value As String)
            _PostofficeName = value
        End Set
    End Property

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
    Public Property Mailbox() As String
        Get
            Return _MailboxName
        End Get
        Set(value As String)
            _MailboxName = value
        End Set
    End Property


    Protected Overloads Overrides Sub ProcessRecord()

        If String.IsNullOrEmpty(_SettingName) Then
            Dim intMaxAppUsers As Integer = -1

            'Get all the mailboxes within a post office
            If String.IsNullOrEmpty(_MailboxName) Then
                ' Each mailbox in the returned list is written as its own object.
                Dim lstMailboxes As List(Of CylaTia.Administration.Mailbox) = CylaTia.Administration.Mailbox.ListMailboxes(_PostofficeName, intMaxAppUsers)
                For Each mbx As Administration.Mailbox In lstMailboxes
                    WriteObject(mbx)
                Next
            Else
                'Get particular mailbox
                Dim oMailbox As New CylaTia.Administration.Mailbox
                oMailbox.Postoffice = _PostofficeName
                oMailbox.MailboxName = _MailboxName
                With oMailbox

                    ' Limit, redirect status and size start at -1, and the redirect address empty,
                    ' before GetMailbox. Only a return of 1 writes the mailbox, so an unknown name
                    ' gives no output and no error.
                    .Limit = -1
                    .RedirectAddress = ""
                    .RedirectStatus = -1
                    .Size = -1

                    If .GetMailbox() = 1 Then
                        WriteObject(oMailbox)
                    End If

                End With

            End If

        Else
            'Get a particular setting
            Dim oSetting As Administration.Settings.Setting = Administration.Settings.GetControl(_SettingName, Nothing)
            ' In this branch Mailbox may be empty; it is still added to the index as given.
            If oSetting IsNot Nothing Then

                ' The keys "Postoffice" and "Mailbox" scope the setting. Set-CylaTiaMailbox
                ' uses the same keys.
                Dim oDictionaryIndex As New Dictionary(Of String, String)
                oDictionaryIndex.Add("Postoffice", _PostofficeName)
                oDictionaryIndex.Add("Mailbox", _MailboxName)

                If oSetting.FetchControlValue(oDictionaryIndex) Then
                    WriteObject(oSetting.value)
                Else
                    Throw New Exception("Setting Value not found")
                End If

            Else

                'Get custom setting
                Dim intCustomSetting As Integer = Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Provision", "Custom options", 0, "")
                ' Only a registry value of exactly 1 enables custom options; 0 or any other value
                ' throws. For example, postoffice PO1 and mailbox MB1 are looked up under the key
                ' "PO1/MB1".
                If intCustomSetting = 1 Then
                    Dim strResult As String = ""
                    strResult = CylaTia.Administration.SystemOption.GetSystemOption(2, _PostofficeName & "/" & _MailboxName, _SettingName, "", "", Nothing)
                    WriteObject(strResult)
                Else
                    Throw New Exception("Setting not found")
                End If

            End If

        End If

    End Sub

End Class

''' <summary>
''' Set-CylaTiaMailbox writes one setting for one mailbox. All four parameters are mandatory.
''' </summary>
<Cmdlet("Set", "CylaTiaMailbox")> _
Public Class SetMailboxCommand
    Inherits Cmdlet

    Private _PostofficeName As String
    Private _MailboxName As String
    Private _SettingName As String
    Private _Value As String

    <Parameter(Mandatory:=True)> _
    Public Property Postoffice() As String
        Get
            Return _PostofficeName
        End Get
        Set(value As String)
            _PostofficeName = value
        End Set
    End Property

    <Parameter(Mandatory:=True)> _
    Public Property Mailbox() As String
        Get
            Return _MailboxName
        End Get
        Set(value As String)
            _MailboxName = value
        End Set
    End Property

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
        ' And evaluates both tests. An empty postoffice or mailbox throws before any setting
        ' lookup.
        If Not String.IsNullOrEmpty(_PostofficeName) And Not String.IsNullOrEmpty(_MailboxName) Then
            'Set mailbox in this directory
            Dim oSetting As Administration.Settings.Setting = Administration.Settings.GetControl(_SettingName, Nothing)
            If oSetting IsNot Nothing Then

                Dim oDictionaryIndex As New Dictionary(Of String, String)
                oDictionaryIndex.Add("Postoffice", _PostofficeName)
                oDictionaryIndex.Add("Mailbox", _MailboxName)
                ' The value is assigned before SetValue, which receives only the index dictionary.
                oSetting.value = _Value
                If Not oSetting.SetValue(oDictionaryIndex) Then
                    Throw New Exception("Unable to set value")
                End If
            Else
                'Get custom setting
                Dim intCustomSetting As Integer = Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Provision", "Custom options", 0, "")
                If intCustomSetting = 1 Then

                    ' Uses the same "postoffice/mailbox" key format that Get-CylaTiaMailbox
                    ' reads.
                    Administration.SystemOption.SetSystemOption(2, _PostofficeName & "/" & _MailboxName, _SettingName, _Value, "")
                Else
                    Throw New Exception("Setting not found")
                End If
            End If
        Else
            Throw New Exception("Need to specify postoffice and mailbox")
        End If
    End Sub

End Class
