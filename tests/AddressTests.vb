' Address maps and mailbox folder permissions, run as cmdlets.

Public Class AddressTests
    Inherits Shell

    ''' <summary>
    ''' Gives each map as "source&gt;destination", both in their bracketed forms, for Sales
    ''' mailboxes only.
    ''' </summary>
    Private Function Maps(mailbox As String) As String()
        Return Run("Get-CylaTiaAddressMap -Postoffice Sales -Mailbox " & mailbox).Cast(Of AddressMap).Select(Function(m) m.SourceAddress & ">" & m.DestinationAddress).ToArray
    End Function

    ''' <summary>
    ''' Connection.tsv lives in the test's own data folder. A missing file reads as "", so a test
    ''' can assert that no grant wrote a connection.
    ''' </summary>
    Private Function Connections() As String
        Dim file As String = Path.Combine(Data, "Connection.tsv")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    <Fact>
    Public Sub AddressMapsAreAddedListedAndRemoved()
        MakeSales()
        ' The map gives jo a third address besides the a.test and b.test ones that MakeSales makes
        ' from the postoffice's domains.
        Const map As String = "-Postoffice Sales -Mailbox jo -EMailAddress jo.smith@a.test"

        Run("New-CylaTiaAddressMap " & map)
        Assert.Contains("[SMTP:jo.smith@a.test]>[SF:Sales/jo]", Maps("jo"))
        ' Adding a map leaves the domain-made address in place.
        Assert.Contains("[SMTP:jo@b.test]>[SF:Sales/jo]", Maps("jo"))
        ' Without -Postoffice nothing is returned for the mailbox.
        Assert.Empty(Run("Get-CylaTiaAddressMap -Mailbox jo"))
        Assert.Equal("AddressMap already exists", Fails("New-CylaTiaAddressMap " & map))

        Run("Remove-CylaTiaAddressMap " & map)
        Assert.DoesNotContain("[SMTP:jo.smith@a.test]>[SF:Sales/jo]", Maps("jo"))
        Assert.Equal("Unable to Remove AddressMap", Fails("Remove-CylaTiaAddressMap " & map))
    End Sub

    <Fact>
    Public Sub FolderPermissionIsGrantedListedAndConnectedForTheUser()
        MakeSales()

        Run("Add-MailboxFolderPermission -Identity jo@a.test:Inbox -User ann -AccessRights '{ReadItems}'")
        Run("Add-MailboxFolderPermission -Identity jo@b.test:Inbox -User boss -AccessRights '{FullAccess},{ReadItems}'")

        ' Two header rows come first, then one row per user and right. Boss's two rights in a
        ' single grant show as two rows.
        Assert.Equal({"FolderName" & vbTab & "User" & vbTab & "AccessRights", "----------" & vbTab & "----" & vbTab & "------------",
                      "Inbox" & vbTab & "ann" & vbTab & "{ReadItems}", "Inbox" & vbTab & "boss" & vbTab & "{FullAccess}", "Inbox" & vbTab & "boss" & vbTab & "{ReadItems}"},
                     Run("Get-MailboxFolderPermission -Identity jo@a.test:Inbox"))
        ' Each ordinary grant writes a connection row of postoffice, user and the folder path in
        ' upper case.
        Assert.Contains("Sales" & vbTab & "ann" & vbTab & "SF:SALES/JO/INBOX", Connections())
        Assert.Contains("Sales" & vbTab & "boss" & vbTab & "SF:SALES/JO/INBOX", Connections())
    End Sub

    <Fact>
    Public Sub OnlyShareAndEveryoneGrantWithoutAConnection()
        MakeSales()

        Run("Add-MailboxFolderPermission -Identity jo@a.test:Inbox -User ann -AccessRights '{ReadItems}' -OnlyShare")
        Run("Add-MailboxFolderPermission -Identity jo@a.test:Inbox -User '$EVERYONE' -AccessRights '{ReadItems}'")

        Assert.Equal({"Inbox" & vbTab & "ann" & vbTab & "{ReadItems}", "Inbox" & vbTab & "{$EVERYONE}" & vbTab & "{ReadItems}"},
                     Run("Get-MailboxFolderPermission -Identity jo@a.test:Inbox").Skip(2))
        Assert.Equal("", Connections())
    End Sub

    <Fact>
    Public Sub FolderPermissionRaisesItsErrors()
        MakeSales()
        ' Kim's mailbox is in postoffice Other, not Sales, so it cannot be granted a Sales folder.
        Run("New-CylaTiaPostoffice -Domain c.test -Postoffice Other -UserName kim -Password z")

        Assert.Equal("Mailbox does not exist under this postoffice (Parameter 'kim')", Fails("Add-MailboxFolderPermission -Identity jo@a.test:Inbox -User kim -AccessRights '{ReadItems}'"))
        ' The folder must exist on disk. An unknown address fails next, then identities lacking
        ' ":folder" or lacking "@".
        Assert.StartsWith("Directory to share does not exist", Fails("Add-MailboxFolderPermission -Identity jo@a.test:Nowhere -User ann -AccessRights '{ReadItems}'"))
        Assert.Contains("Email address does not exist", Fails("Add-MailboxFolderPermission -Identity zed@a.test:Inbox -User ann -AccessRights '{ReadItems}'"))
        Assert.Contains("Identity is not formatted correctly", Fails("Add-MailboxFolderPermission -Identity jo@a.test -User ann -AccessRights '{ReadItems}'"))
        Assert.Contains("Identity is not formatted correctly", Fails("Get-MailboxFolderPermission -Identity jo:Inbox"))
    End Sub

    <Fact>
    Public Sub RecurseListsTheFoldersBelowTheFolder()
        MakeSales()
        ' Made straight on disk because a grant needs the folder to exist.
        Directory.CreateDirectory(Path.Combine(Data, "mail", "Sales", "jo", "Inbox", "Old"))
        Run("Add-MailboxFolderPermission -Identity jo@a.test:Inbox -User ann -AccessRights '{ReadItems}'")
        Run("Add-MailboxFolderPermission -Identity jo@a.test:Inbox/Old -User boss -AccessRights '{FullAccess}'")

        ' Without -Recurse only the named folder's own grants are listed; with it, subfolders
        ' follow with their relative paths.
        Assert.Equal({"Inbox" & vbTab & "ann" & vbTab & "{ReadItems}"}, Run("Get-MailboxFolderPermission -Identity jo@a.test:Inbox").Skip(2))
        Assert.Equal({"Inbox" & vbTab & "ann" & vbTab & "{ReadItems}", "Inbox/Old" & vbTab & "boss" & vbTab & "{FullAccess}"},
                     Run("Get-MailboxFolderPermission -Identity jo@a.test:Inbox -Recurse").Skip(2))
    End Sub
End Class
