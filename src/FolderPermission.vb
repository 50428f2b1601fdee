' Two PowerShell cmdlets list and grant access rights on a folder inside a mailbox store. Each
' takes an Identity of the form mailbox:path, and its setter parses and resolves it while the
' parameter is bound. A mailbox name containing "@" is looked up through an address map, and the
' resulting address must start with "[SF:" before it is resolved into mailbox and account fields.
' ProcessRecord then uses those fields with a Security object. The Get cmdlet writes a
' tab-separated table per folder, and the Add cmdlet grants F or R codes and may add a share
' connection for the grantee.
Imports System.Management.Automation
Imports CylaTia.Configuration.Providers
Imports CylaTia.Administration

<Cmdlet("Get", "MailboxFolderPermission")> _
Public Class GetFolderPermissionCommand
  Inherits Cmdlet

  Private _Identity As String
  Private _Recurse As SwitchParameter = False
  Private _Mailbox As String
  Private _Account As String
  ''' <summary>
  ''' Holds the text after the first colon of Identity, which is empty (not Nothing) when Identity
  ''' ends with the colon.
  ''' </summary>
  Private _SharePath As String

  <Parameter(Mandatory:=True)> _
  Public Property Identity() As String
    Get
      Return _Identity
    End Get

    Set(ByVal value As String)
      _Identity = value
      'Get the mailbox name and path from the directory
      'the format of the identity is:
      '   mailbox:path
      'where path maybe relative from the root of the mailbox
      Dim pos As Integer = _Identity.IndexOf(":")
      ' An identity with no colon has no path part, so it is rejected rather than treated as a
      ' bare mailbox.
      If pos < 0 Then
        Throw New ArgumentException("Identity is not formatted correctly", _Identity)
      End If
      ' The split is at the first colon only, so "box:Inbox:Old" gives mailbox "box" and path
      ' "Inbox:Old".
      Dim Mailbox As String = _Identity.Substring(0, pos)
      If Mailbox.Length = 0 Then
        Throw New ArgumentException("Identity is not formatted correctly", _Identity)
      End If
      pos += 1
      _SharePath = _Identity.Substring(pos)

      Dim result As String
      ' Names without "@" skip the lookup and must already be an "[SF:" address to pass the check
      ' below.
      If Mailbox.Contains("@") Then
        Using addressMap As New Administration.AddressMap
          With addressMap
            .Host = ""
            .SetHost()
            .Account = ""
            .DestinationAddress = ""
            .Scope = ""
            .SourceAddress = "[SMTP:" & Mailbox & "]"
            .Status = -1

            ' A zero return means not found. On success the account from the map is kept, though
            ' resolving the address below replaces it.
            If .GetAddressMap() <> 0 Then
              _Account = .Account
              'check the mailbox now 
              result = .DestinationAddress
            Else
              Throw New ArgumentException("Email address does not exist", _Identity)
            End If

          End With
        End Using
      Else
        result = Mailbox
      End If

      ' Both branches meet here, and the address must begin with "[SF:". Otherwise the identity is
      ' rejected, even when the address-map lookup succeeded.
      If result.StartsWith("[SF:") Then
        'convert the address into a mailbox and account
        Dim User As Login.UserDetails
        User = New Login.UserDetails
        With User
          .ResolveUserFromAddress(result)
          _Mailbox = .Mailbox
          _Account = .Account
        End With
      Else
        Throw New ArgumentException("Identity is not formatted correctly", _Identity)

      End If
    End Set

  End Property

  <Parameter(ParameterSetName:="RecurseSet")> _
  Public Property Recurse() As SwitchParameter
    Get
      Return _Recurse
    End Get
    Set(ByVal value As SwitchParameter)
      _Recurse = value
    End Set
  End Property

  ''' <summary>
  ''' Matching is case-insensitive, so "r" and "R" both give "{ReadItems}". Any other code produces
  ''' an empty rights column.
  ''' </summary>
  Private Function GetAccessString(ByVal sACL As String) As String
    'convert the short code back to a string
    Select Case sACL.ToUpper
      Case "R"
        GetAccessString = "{ReadItems}"
      Case "F"
        GetAccessString = "{FullAccess}"
      Case Else
        GetAccessString = ""
    End Select
  End Function

  Protected Overrides Sub ProcessRecord()
      Dim vwAccess As DataView
      Dim Access As DataRow

      Dim security As CylaTia.Security

      ' The header and rows are written as plain strings, so the output is text lines rather than
      ' objects with properties.
      Me.WriteObject("FolderName" & ControlChars.Tab & "User" & ControlChars.Tab & "AccessRights")
      Me.WriteObject("----------" & ControlChars.Tab & "----" & ControlChars.Tab & "------------")

      ' The postoffice and user must be set from the resolved Identity before this object is asked
      ' for store paths or access.
      security = New CylaTia.Security
      security.CurrentPostoffice = _Account
      security.CurrentUser = _Mailbox

      ' With Recurse, every folder below the folder follows it in the same table.
      Dim folders As New List(Of String) From {_SharePath}
      ' Subfolders are found on disk below the store path and turned back into share paths. For
      ' example, with _SharePath "Inbox", the directory root\A\B becomes "Inbox\A\B".
      If _Recurse.IsPresent Then
        Dim root As String = security.GetStorePathFromResource(_SharePath, _Mailbox)
        For Each folder As String In IO.Directory.GetDirectories(root, "*", IO.SearchOption.AllDirectories)
          folders.Add(IO.Path.Combine(_SharePath, IO.Path.GetRelativePath(root, folder)))
        Next
      End If

      For Each folder As String In folders
        vwAccess = security.GetAccess(folder, "")

        ' A folder with no access view is skipped without an error.
        If Not vwAccess Is Nothing Then
          For Each Access In vwAccess.Table.Rows
            ' The USER and ACL columns are read by name, and the ACL code is converted to its
            ' label.
            Me.WriteObject(String.Format("{0}" & ControlChars.Tab & "{1}" & ControlChars.Tab & "{2}", folder, Access.Item("USER"), GetAccessString(Access.Item("ACL"))))

          Next
        End If
      Next

  End Sub
End Class
<Cmdlet("Add", "MailboxFolderPermission")> _
Public Class AddFolderPermissionCommand
  Inherits Cmdlet

  Private _Identity As String
  Private _Mailbox As String
  Private _Account As String
  Private _SharePath As String
  Private _User As String
  Private _AccessRights As String
  Private _OnlyShare As SwitchParameter = False

  <Parameter(Mandatory:=True)> _
  Public Property Identity() As String
    Get
      Return _Identity
    End Get

    Set(ByVal value As String)
      _Identity = value
      'Get the mailbox name and path from the directory
      'the format of the identity is:
      '   mailbox:path
      'where path maybe relative from the root of the mailbox


      Dim pos As Integer = _Identity.IndexOf(":")
      If pos < 0 Then
        Throw New ArgumentException("Identity is not formatted correctly", _Identity)
      End If
      Dim Mailbox As String = _Identity.Substring(0, pos)
      If Mailbox.Length = 0 Then
        Throw New ArgumentException("Identity is not formatted correctly", _Identity)
      End If
      pos += 1
      _SharePath = _Identity.Substring(pos)

      Dim result As String
      If Mailbox.Contains("@") Then
        Using addressMap As New Administration.AddressMap
          With addressMap
            .Host = ""
            .SetHost()
            .Account = ""
            .DestinationAddress = ""
            .Scope = ""
            .SourceAddress = "[SMTP:" & Mailbox & "]"
            .Status = -1

            If .GetAddressMap() <> 0 Then
              _Account = .Account
              'check the mailbox now 
              result = .DestinationAddress
            Else
              Throw New ArgumentException("Email address does not exist", _Identity)
            End If

          End With
        End Using
      Else
        result = Mailbox
      End If

      If result.StartsWith("[SF:") Then
        'convert the address into a mailbox and account
        Dim User As Login.UserDetails
        User = New Login.UserDetails
        With User
          .ResolveUserFromAddress(result)
          _Mailbox = .Mailbox
          _Account = .Account
        End With
      Else
        Throw New ArgumentException("Identity is not formatted correctly", _Identity)

      End If


    End Set

  End Property
  <Parameter(Mandatory:=True)> _
  Public Property AccessRights() As String
    Get
      Return _AccessRights
    End Get
    Set(ByVal value As String)
      _AccessRights = value
    End Set
  End Property
  <Parameter(Mandatory:=True)> _
  Public Property User() As String
    Get
      Return _User
    End Get
    Set(ByVal value As String)
      ' Special principals are wrapped in braces, so "$EVERYONE" becomes "{$EVERYONE}", which is
      ' the form ProcessRecord tests for.
      If value.Contains("$ANONYMOUS") Or value.Contains("$EVERYONE") Then
        _User = "{" & value & "}"
      Else
        _User = value
      End If
    End Set
  End Property
  <Parameter(ParameterSetName:="OnlyShare")> _
  Public Property OnlyShare() As SwitchParameter
    Get
      Return _OnlyShare
    End Get
    Set(ByVal value As SwitchParameter)
      _OnlyShare = value
    End Set
  End Property
  Protected Overrides Sub ProcessRecord()
    Dim resource As String
    Dim sharedFolder As String

    ' Represents the owner of the folder being shared and is passed to every grant.
    Dim mbox As New CylaTia.UserBase(_Mailbox, _Account)
    Dim security As CylaTia.Security

    security = New CylaTia.Security
    security.CurrentPostoffice = _Account
    security.CurrentUser = _Mailbox

    ' The store path is resolved here so the directory can be checked for existence before any
    ' grant.
    sharedFolder = security.GetStorePathFromResource(_SharePath, _Mailbox)

    ' Special principals are not mailboxes, so they skip this check. A named user must exist under
    ' the same postoffice as the owner.
    If Not _User.Contains("{$ANONYMOUS}") And Not _User.Contains("{$EVERYONE}") Then

      Using mbx As New Mailbox
        With mbx
          .Host = ""
          .SetHost()
          .Postoffice = _Account
          .MailboxName = _User
          .Status = -1

          ' A zero return is treated as a missing mailbox.
          If .GetMailbox() = 0 Then
            Throw New ArgumentException("Mailbox does not exist under this postoffice", _User)
          End If

        End With
      End Using
    End If
    If My.Computer.FileSystem.DirectoryExists(sharedFolder) Then
      ' AccessRights is matched by substring, so a value holding both words grants both F and R. A
      ' value holding neither grants nothing, yet still reaches the connection step.
      If _AccessRights.Contains("FullAccess") Then
        'add full access
        CylaTia.ResourceSharing.GrantAccess(mbox, _SharePath, _User, "F")
      End If
      If _AccessRights.Contains("ReadItems") Then
        'add reader access
        CylaTia.ResourceSharing.GrantAccess(mbox, _SharePath, _User, "R")
      End If

      'if no user specified or an actual mailbox then make the share available to the user
      If _User.Contains("{$ANONYMOUS}") Or _User.Contains("{$EVERYONE}") Or _OnlyShare.IsPresent Then
        ' Special principals and OnlyShare stop after the grants, without adding a connection.
        Exit Sub
      End If
      'share a folder then create a connection for the nominated user
      security.CurrentUser = _User

      ' The current user is now the grantee, so HasAccess checks the grantee's read right on the
      ' owner's resource URI. The connection is added only when that check passes.
      resource = CylaTia.Security.BuildURI(_Account, _Mailbox, _SharePath)
      If security.HasAccess(resource, "R") Then
        security.AddConnection(resource, "")
      End If
    Else
      ' Nothing is granted when the store directory does not exist.
      Throw New ArgumentException("Directory to share does not exist", sharedFolder)
    End If

  End Sub
End Class
