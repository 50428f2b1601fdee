' Cmdlets here create, delete, list and configure mailing lists in a postoffice, and add, remove
' and list their members. List names are checked with Group.ValidGroupName and addresses with
' modConfig.IsValidEmail before ProvisionCylaTia or the ListMember and List classes do the work.
' Per-list settings use the same Settings.GetControl and SetValue path as platform settings, but
' with an index dictionary keyed "Postoffice" and "List". A failed check throws a plain exception
' naming the bad argument.
Imports System.Management.Automation

''' <summary>
''' New-CylaTiaList creates a list in a postoffice. The list name is checked first, then the
''' list address.
''' </summary>
<Cmdlet("New", "CylaTiaList")> _
Public Class NewListCommand
    Inherits System.Management.Automation.Cmdlet

    Private _PostofficeName As String
    Private _ListName As String
    Private _EmailAddress As String
    ''' <summary>
    ''' Optional. When empty, ProcessRecord replaces it with EmailAddress, which changes the field
    ''' itself for the rest of this cmdlet instance.
    ''' </summary>
    Private _ModeratorEMailAddress As String
    Private _Description As String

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
    Public Property ListName() As String
        Get
            Return _ListName
        End Get
        Set(value As String)
            _ListName = value
        End Set
    End Property

    <Parameter(Mandatory:=True)> _
    Public Property EmailAddress() As String
        Get
            Return _EmailAddress
        End Get
        Set(value As String)
            _EmailAddress = value
        End Set
    End Property

    <Parameter()> _
    Public Property ModeratorEMailAddress() As String
        Get
            Return _ModeratorEMailAddress
        End Get
        Set(value As String)
            _ModeratorEMailAddress = value
        End Set
    End Property

    <Parameter(Mandatory:=True)> _
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property

    Protected Overloads Overrides Sub ProcessRecord()

        ' The list name is checked first, so a bad name is reported even when the address is also
        ' bad.
        If Administration.Group.ValidGroupName(_ListName) Then

            ' Input already in the bracketed "[SMTP:" form is accepted without being a plain valid
            ' address. Or evaluates both sides, so IsValidEmail is still called on that input.
            If _EmailAddress.StartsWith("[SMTP:") Or Administration.modConfig.IsValidEmail(_EmailAddress) Then

                'Set default list type
                Dim oListType As ProvisionCylaTia.MailListType = ProvisionCylaTia.MailListType.MODERATED

                ' A missing moderator makes the list non-moderated. This test must come before the
                ' next one: once the moderator is filled in below it is never empty, and the list
                ' would stay MODERATED.
                If String.IsNullOrEmpty(_ModeratorEMailAddress) Then
                    oListType = ProvisionCylaTia.MailListType.NONMODERATED
                End If

                ' CreateList therefore always receives a moderator address, which for a
                ' non-moderated list is the list's own address. For example, list address A with
                ' no moderator gives type NONMODERATED and moderator A.
                If String.IsNullOrEmpty(_ModeratorEMailAddress) Then
                    _ModeratorEMailAddress = _EmailAddress
                End If


                ProvisionCylaTia.CreateList(_PostofficeName, _ListName, oListType, _EmailAddress, _ModeratorEMailAddress, _Description, 1, "")

            Else
                Throw New Exception("Invalid Argument Email Address")
            End If

        Else
            Throw New Exception("Invalid Argument List Name")
        End If

    End Sub
End Class

''' <summary>
''' Remove-CylaTiaList deletes a list by name within a postoffice.
''' </summary>
<Cmdlet("Remove", "CylaTiaList")> _
Public Class RemoveListCommand
    Inherits System.Management.Automation.Cmdlet

    Private _PostofficeName As String
    Private _ListName As String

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
    Public Property ListName() As String
        Get
            Return _ListName
        End Get
        Set(value As String)
            _ListName = value
        End Set
    End Property

    Protected Overloads Overrides Sub ProcessRecord()

        ' Only the list name is tested here. DeleteList takes the list name before the postoffice,
        ' the reverse of CreateList's argument order.
        If Not String.IsNullOrEmpty(_ListName) Then

            ProvisionCylaTia.DeleteList(_ListName, _PostofficeName, "")

        Else
            Throw New Exception("Invalid Parameter")
        End If
    End Sub
End Class


''' <summary>
''' Get-CylaTiaList writes each list in the postoffice. When Setting is supplied it writes
''' nothing and raises no error.
''' </summary>
<Cmdlet("Get", "CylaTiaList")> _
Public Class GetListCommand
    Inherits System.Management.Automation.Cmdlet

    Private _PostofficeName As String
    ''' <summary>
    ''' Only tested for emptiness; no setting is read with it.
    ''' </summary>
    Private _SettingName As String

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


    Protected Overloads Overrides Sub ProcessRecord()

        ' Lists are enumerated only when Setting is empty. When Setting is supplied, the method
        ' ends without output.
        If String.IsNullOrEmpty(_SettingName) Then
            'Get all lists
            Dim strResults As String = ""

            Dim oList As New Administration.List
            Dim lstLists As List(Of CylaTia.Administration.List) = oList.ListLists(_PostofficeName, strResults)

            ' Each List is written separately, so the pipeline receives individual objects, unlike
            ' the single list Get-CylaTiaAccess emits.
            For Each oListObject As Administration.List In lstLists
                WriteObject(oListObject)
            Next


        End If
    End Sub
End Class

''' <summary>
''' Set-CylaTiaList writes one setting for a single list.
''' </summary>
<Cmdlet("Set", "CylaTiaList")> _
Public Class SetListCommand
    Inherits System.Management.Automation.Cmdlet

    Private _PostofficeName As String
    Private _ListName As String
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
    Public Property ListName() As String
        Get
            Return _ListName
        End Get
        Set(value As String)
            _ListName = value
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
    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(value As String)
            _Value = value
        End Set
    End Property


    Protected Overloads Overrides Sub ProcessRecord()
        ' If Setting, Postoffice or ListName is empty, the cmdlet returns without output or error.
        ' Setting and Value are not mandatory, so PowerShell does not enforce them.
        If Not String.IsNullOrEmpty(_SettingName) AndAlso _
           Not String.IsNullOrEmpty(_PostofficeName) AndAlso _
            Not String.IsNullOrEmpty(_ListName) Then
            Dim oSetting As Administration.Settings.Setting = Administration.Settings.GetControl(_SettingName, Nothing)
            If oSetting IsNot Nothing Then

                ' The keys "Postoffice" and "List" tell SetValue which list the setting belongs
                ' to. Mailbox settings use "Postoffice" and "Mailbox" in the same way.
                Dim oDictionaryIndex As New Dictionary(Of String, String)
                oDictionaryIndex.Add("Postoffice", _PostofficeName)
                oDictionaryIndex.Add("List", _ListName)
                ' Value is optional, so it may be Nothing when it is assigned here.
                oSetting.value = _Value
                If Not oSetting.SetValue(oDictionaryIndex) Then
                    Throw New Exception("Unable to set value")
                End If
            Else
                Throw New Exception("Setting not found")

            End If
        End If
    End Sub
End Class


''' <summary>
''' New-CylaTiaListMember adds one address to a list. The checks run in order: postoffice, list
''' name, then address.
''' </summary>
<Cmdlet("New", "CylaTiaListMember")> _
Public Class NewListMemberCommand
    Inherits System.Management.Automation.Cmdlet

    Private _PostofficeName As String
    Private _ListName As String
    Private _EmailAddress As String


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
    Public Property ListName() As String
        Get
            Return _ListName
        End Get
        Set(value As String)
            _ListName = value
        End Set
    End Property

    <Parameter(Mandatory:=True)> _
    Public Property EmailAddress() As String
        Get
            Return _EmailAddress
        End Get
        Set(value As String)
            _EmailAddress = value
        End Set
    End Property

    Protected Overloads Overrides Sub ProcessRecord()

        If Not String.IsNullOrEmpty(_PostofficeName) Then

            ' The list name must pass the same Group.ValidGroupName rule that New-CylaTiaList
            ' applies.
            If Administration.Group.ValidGroupName(_ListName) Then

                ' Unlike New-CylaTiaList and Remove-CylaTiaListMember, the bracketed
                ' "[SMTP:" form is not accepted here. The address must pass IsValidEmail.
                If Administration.modConfig.IsValidEmail(_EmailAddress) Then

                    Dim listMember As New CylaTia.Administration.ListMember
                    ' The address is stored in bracketed form: input A becomes "[SMTP:A]".
                    ' Bracketed input has already been rejected by the check above, so the value
                    ' is never wrapped twice.
                    listMember.Address = "[SMTP:" & _EmailAddress & "]"
                    listMember.ListName = _ListName
                    ' The postoffice name is carried in AccountName.
                    listMember.AccountName = _PostofficeName
                    listMember.Host = ""

                    listMember.AddListMember()

                Else
                    Throw New Exception("Invalid Argument: EMailAddress")
                End If

            Else
                Throw New Exception("Invalid Argument: ListMember")
            End If

        Else
            Throw New Exception("Invalid Argument: PostofficeName")
        End If
    End Sub
End Class

''' <summary>
''' Remove-CylaTiaListMember removes one address from a list, using the same checks as
''' New-CylaTiaListMember except that bracketed input is allowed.
''' </summary>
<Cmdlet("Remove", "CylaTiaListMember")> _
Public Class RemoveListMemberCommand
    Inherits System.Management.Automation.Cmdlet

    Private _PostofficeName As String
    Private _ListName As String
    Private _EmailAddress As String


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
    Public Property ListName() As String
        Get
            Return _ListName
        End Get
        Set(value As String)
            _ListName = value
        End Set
    End Property

    <Parameter(Mandatory:=True)> _
    Public Property EmailAddress() As String
        Get
            Return _EmailAddress
        End Get
        Set(value As String)
            _EmailAddress = value
        End Set
    End Property

    Protected Overloads Overrides Sub ProcessRecord()
        If Not String.IsNullOrEmpty(_PostofficeName) Then

            If Administration.Group.ValidGroupName(_ListName) Then

                ' Bracketed input passes even if IsValidEmail would reject it. Both forms then go
                ' through FormatAsExternalSMTPAddress instead of the literal "[SMTP:" wrapping
                ' used when a member is added.
                If _EmailAddress.StartsWith("[SMTP:") Or Administration.modConfig.IsValidEmail(_EmailAddress) Then

                    Dim listMember As New CylaTia.Administration.ListMember
                    listMember.Address = CylaTia.Administration.modLibrary.FormatAsExternalSMTPAddress(_EmailAddress, False)
                    listMember.ListName = _ListName
                    listMember.AccountName = _PostofficeName
                    listMember.Host = ""

                    listMember.RemoveListMember()

                Else
                    Throw New Exception("Invalid Argument: EMailAddress")
                End If

            Else
                Throw New Exception("Invalid Argument: ListMember")
            End If

        Else
            Throw New Exception("Invalid Argument: PostofficeName")
        End If
    End Sub
End Class

''' <summary>
''' Get-CylaTiaListMember writes each member of one list.
''' </summary>
<Cmdlet("Get", "CylaTiaListMember")> _
Public Class GetListMemberCommand
    Inherits System.Management.Automation.Cmdlet

    Private _PostofficeName As String
    Private _ListName As String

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
    Public Property ListName() As String
        Get
            Return _ListName
        End Get
        Set(value As String)
            _ListName = value
        End Set
    End Property

    Protected Overloads Overrides Sub ProcessRecord()
        ' And evaluates both tests. If either name is empty, nothing is written and no error is
        ' raised.
        If Not String.IsNullOrEmpty(_PostofficeName) And Not String.IsNullOrEmpty(_ListName) Then

            ' ListMembers is called on the class, so no ListMember instance is built first. Each
            ' returned member is written as its own object.
            For Each lstmemb As CylaTia.Administration.ListMember In CylaTia.Administration.ListMember.ListMembers(_PostofficeName, _ListName)
                WriteObject(lstmemb)
            Next

        End If
    End Sub
End Class
