' Postoffices, domains, mailboxes, settings and custom options, run as cmdlets.

Public Class PostofficeTests
    Inherits Shell

    ''' <summary>
    ''' Each mailbox becomes "name:rights" in the order listed, so tests check order as well as
    ''' content.
    ''' </summary>
    Private Function Mailboxes(postoffice As String) As String()
        Return Run("Get-CylaTiaMailbox -Postoffice " & postoffice).Cast(Of Mailbox).Select(Function(m) m.MailboxName & ":" & m.Rights).ToArray
    End Function

    Private Function Maps(mailbox As String) As String()
        ' Only source addresses, bracketed, for a mailbox in Sales.
        Return Run("Get-CylaTiaAddressMap -Postoffice Sales -Mailbox " & mailbox).Cast(Of AddressMap).Select(Function(m) m.SourceAddress).ToArray
    End Function

    <Fact>
    Public Sub NewPostofficeMakesItsDomainsMailboxesFoldersAndAddresses()
        MakeSales()

        ' One call yields the postoffice, a domain per entry of -Domain, and mailboxes with the
        ' admin first and then the users in the given order. Each mailbox gets an Inbox folder on
        ' disk and an address per domain.
        Assert.Equal({"Sales"}, Run("Get-CylaTiaPostoffice").Cast(Of Postoffice).Select(Function(p) p.Name))
        Assert.Equal({"a.test", "b.test"}, Run("Get-CylaTiaDomain -Postoffice Sales").Cast(Of Domain).Select(Function(d) d.DomainName))
        Assert.Equal({"boss:ADMIN", "jo:USER", "ann:USER"}, Mailboxes("Sales"))
        Assert.True(Directory.Exists(Path.Combine(Data, "mail", "Sales", "ann", "Inbox")))
        Assert.Equal({"[SMTP:ann@a.test]", "[SMTP:ann@b.test]"}, Maps("ann"))
    End Sub

    <Fact>
    Public Sub RemovePostofficeRemovesAllItHoldsAndNoOther()
        MakeSales()
        Run("New-CylaTiaPostoffice -Domain c.test -UserName kim -Password z")

        Run("Remove-CylaTiaPostoffice -Postoffice Sales")

        Assert.Equal({"c.test"}, Run("Get-CylaTiaPostoffice").Cast(Of Postoffice).Select(Function(p) p.Name))
        Assert.Equal({"c.test"}, Run("Get-CylaTiaDomain").Cast(Of Domain).Select(Function(d) d.DomainName))
        Assert.Empty(Mailboxes("Sales"))
        Assert.Empty(Maps("jo"))
        Assert.False(Directory.Exists(Path.Combine(Data, "mail", "Sales")))
        Assert.Equal({"kim:USER"}, Mailboxes("c.test"))
    End Sub

    <Fact>
    Public Sub DomainsAreAddedFoundAndRemoved()
        MakeSales()
        Run("New-CylaTiaPostoffice -Domain c.test -Postoffice Other")
        Run("New-CylaTiaDomain -Postoffice Sales -Domain d.test")

        ' Four domains: a.test, b.test and d.test under Sales plus c.test under Other.
        Assert.Equal(4, Run("Get-CylaTiaDomain").Count)
        Assert.Equal({"a.test", "b.test", "d.test"}, Run("Get-CylaTiaDomain -Postoffice Sales").Cast(Of Domain).Select(Function(d) d.DomainName))
        Dim found As Domain = Assert.Single(Run("Get-CylaTiaDomain -Domain c.test").Cast(Of Domain))
        ' A domain's AccountName is the postoffice that holds it.
        Assert.Equal("Other", found.AccountName)

        ' Removing a domain also removes each mailbox address at that domain, leaving jo only the
        ' a.test one.
        Run("Remove-CylaTiaDomain -Postoffice Sales -Domain b.test")
        Assert.Empty(Run("Get-CylaTiaDomain -Domain b.test"))
        Assert.Equal({"[SMTP:jo@a.test]"}, Maps("jo"))
    End Sub

    <Fact>
    Public Sub NewMailboxTakesEitherDomainFormAndFallsBackToUserRights()
        MakeSales()

        Run("New-CylaTiaMailBox -Domain 'a.test,b.test' -Mailboxes kim,lee -Password p -Rights OWNER")
        Run("New-CylaTiaMailBox -Domains a.test -Mailboxes max -Password p -Rights SYSADMIN")

        Assert.Equal({"boss:ADMIN", "jo:USER", "ann:USER", "kim:USER", "lee:USER", "max:SYSADMIN"}, Mailboxes("Sales"))
        Assert.Equal({"[SMTP:kim@a.test]", "[SMTP:kim@b.test]"}, Maps("kim"))
        ' With no domain given, the mailbox cannot be made.
        Assert.Equal("You must nominate a domain in order to create a mailbox", Fails("New-CylaTiaMailBox -Mailboxes zed -Password p"))
    End Sub

    <Fact>
    Public Sub MailboxesAreFoundOneByOneAndRemoved()
        MakeSales()

        ' -Mailbox narrows the list to one, and an unknown name yields nothing rather than an
        ' error.
        Dim jo As Mailbox = Assert.Single(Run("Get-CylaTiaMailbox -Postoffice Sales -Mailbox jo").Cast(Of Mailbox))
        Assert.Equal("jo", jo.MailboxName)
        Assert.Empty(Run("Get-CylaTiaMailbox -Postoffice Sales -Mailbox nobody"))

        ' Removal takes the mailbox's addresses and folder with it, and the other mailboxes keep
        ' their order.
        Run("Remove-CylaTiaMailbox -Postoffice Sales -Mailbox jo")
        Assert.Equal({"boss:ADMIN", "ann:USER"}, Mailboxes("Sales"))
        Assert.Empty(Maps("jo"))
        Assert.False(Directory.Exists(Path.Combine(Data, "mail", "Sales", "jo")))
    End Sub

    <Fact>
    Public Sub PlatformSettingsAreSetReadAndListed()
        ' A fresh data folder starts MaxMessageSize at 10240.
        Assert.Equal({"10240"}, Run("Get-CylaTiaPlatform -Setting MaxMessageSize"))
        Run("Set-CylaTiaPlatform -Setting MaxMessageSize -Value 2048")
        Assert.Equal({"2048"}, Run("Get-CylaTiaPlatform -Setting MaxMessageSize"))

        ' The full listing arrives as one collection of setting objects read by SettingId. Only
        ' platform-wide settings appear: GroupHidden is included, ArchiveFolder is not.
        Dim all As String() = CType(Assert.Single(Run("Get-CylaTiaPlatform")), IEnumerable(Of Object)).Select(Function(s) CStr(s.SettingId)).ToArray
        Assert.Contains("GroupHidden", all)
        Assert.DoesNotContain("ArchiveFolder", all)
        ' -Help picks the settings of one topic, here two in order. The second carries its scope
        ' as SettingType and a units note as SettingControl.
        Dim limits As Object() = CType(Assert.Single(Run("Get-CylaTiaPlatform -Help limits")), IEnumerable(Of Object)).ToArray
        Assert.Equal({"MaxMessageSize", "PostofficeMailboxLimit"}, limits.Select(Function(s) CStr(s.SettingId)))
        Assert.Equal("CylaTiaPostoffice", CStr(limits(1).SettingType))
        Assert.Equal("kilobytes (-1 for unlimited where applicable)", CStr(limits(1).SettingControl))
        ' A topic with no settings still writes one empty collection, so element 0 exists.
        Assert.Empty(CType(Run("Get-CylaTiaPlatform -Help archive")(0), IEnumerable(Of Object)))

        ' Fails returns only the message, so ThrowsAny is used here to check the exception type
        ' too.
        Dim unknown As Exception = Assert.ThrowsAny(Of Exception)(Sub() Run("Set-CylaTiaPlatform -Setting Nope -Value 1"))
        Assert.IsType(Of ArgumentNullException)(unknown)
        Assert.Contains("Setting is not defined", unknown.Message)
        ' PostofficeEnabled belongs to postoffices, so the platform cmdlets can neither set nor
        ' fetch it.
        Assert.Equal("Unable to set value", Fails("Set-CylaTiaPlatform -Setting PostofficeEnabled -Value 0"))
        Assert.Contains("Invalid setting name", Fails("Get-CylaTiaPlatform -Setting Nope"))
        Assert.Contains("Unable to fetch value", Fails("Get-CylaTiaPlatform -Setting PostofficeEnabled"))
    End Sub

    <Fact>
    Public Sub ScopedSettingsAreReadBackInTheirOwnScopeOnly()
        MakeSales()
        ' Other keeps default values, to show that Sales's settings stay in their own scope.
        Run("New-CylaTiaPostoffice -Domain c.test -Postoffice Other")

        Run("Set-CylaTiaPostoffice -Postoffice Sales -Setting PostofficeEnabled -Value 0")
        Run("Set-CylaTiaDomain -Domain a.test -Setting DomainCatchAll -Value jo")
        Run("Set-CylaTiaMailbox -Postoffice Sales -Mailbox jo -Setting MailboxAutoReply -Value 1")

        Assert.Equal({"0"}, Run("Get-CylaTiaPostoffice -Postoffice Sales -Setting PostofficeEnabled"))
        Assert.Equal({"1"}, Run("Get-CylaTiaPostoffice -Postoffice Other -Setting PostofficeEnabled"))
        Assert.Equal({"jo"}, Run("Get-CylaTiaDomain -Domain a.test -Setting DomainCatchAll"))
        Assert.Equal({""}, Run("Get-CylaTiaDomain -Domain b.test -Setting DomainCatchAll"))
        Assert.Equal({"1"}, Run("Get-CylaTiaMailbox -Postoffice Sales -Mailbox jo -Setting MailboxAutoReply"))
        Assert.Equal({"0"}, Run("Get-CylaTiaMailbox -Postoffice Sales -Mailbox ann -Setting MailboxAutoReply"))
        ' Without -Mailbox, Get-CylaTiaMailbox reads a postoffice-scope setting.
        Assert.Equal({"0"}, Run("Get-CylaTiaMailbox -Postoffice Sales -Setting PostofficeEnabled"))

        ' A mailbox setting cannot be read at postoffice scope. Sets fail for an unknown domain, a
        ' setting of the wrong scope or an unknown mailbox.
        Assert.Contains("Unable to fetch value", Fails("Get-CylaTiaPostoffice -Postoffice Sales -Setting MailboxAutoReply"))
        Assert.Equal("Setting Value not found", Fails("Get-CylaTiaMailbox -Postoffice Sales -Mailbox nobody -Setting MailboxAutoReply"))
        Assert.Equal("Unable to set value", Fails("Set-CylaTiaDomain -Domain z.test -Setting DomainCatchAll -Value jo"))
        Assert.Equal("Unable to set value", Fails("Set-CylaTiaPostoffice -Postoffice Sales -Setting DomainCatchAll -Value jo"))
        Assert.Equal("Unable to set value", Fails("Set-CylaTiaMailbox -Postoffice Sales -Mailbox nobody -Setting MailboxAutoReply -Value 1"))
    End Sub

    <Fact>
    Public Sub UnknownSettingNamesGetEachCmdletsOwnAnswer()
        MakeSales()

        ' Postoffice cmdlets answer "Invalid setting name" for unknown names, while domain and
        ' mailbox cmdlets answer "Setting not found".
        Assert.Contains("Invalid setting name", Fails("Set-CylaTiaPostoffice -Postoffice Sales -Setting Nope -Value 1"))
        Assert.Contains("Invalid setting name", Fails("Get-CylaTiaPostoffice -Postoffice Sales -Setting Nope"))
        Assert.Equal("Setting not found", Fails("Get-CylaTiaDomain -Domain a.test -Setting Nope"))
        Assert.Equal("Setting not found", Fails("Set-CylaTiaDomain -Domain a.test -Setting Nope -Value 1"))
        Assert.Equal("Setting not found", Fails("Get-CylaTiaMailbox -Postoffice Sales -Mailbox jo -Setting Nope"))
        Assert.Equal("Setting not found", Fails("Set-CylaTiaMailbox -Postoffice Sales -Mailbox jo -Setting Nope -Value 1"))
    End Sub

    <Fact>
    Public Sub CustomOptionsAreKeptPerMailboxWhenTheRegistrySaysSo()
        MakeSales()
        File.WriteAllText(Path.Combine(Data, "RegistryAccess.tsv"), "Key" & vbTab & "Name" & vbTab & "Value" & vbLf &
                          "SOFTWARE\CylaTia\CylaTia\Provision" & vbTab & "Custom options" & vbTab & "1" & vbLf)

        Run("Set-CylaTiaMailbox -Postoffice Sales -Mailbox jo -Setting Colour -Value blue")
        Assert.Equal({"blue"}, Run("Get-CylaTiaMailbox -Postoffice Sales -Mailbox jo -Setting Colour"))
        ' The value is kept per mailbox, so ann reads "" for Colour.
        Assert.Equal({""}, Run("Get-CylaTiaMailbox -Postoffice Sales -Mailbox ann -Setting Colour"))
    End Sub

    <Fact>
    Public Sub NewObjectWritesAServiceForMessagesOnly()
        ' Only the Message type yields an object, a single Service. Other types and
        ' New-CylaTiaPlatform write nothing.
        Assert.IsType(Of Service)(Assert.Single(Run("New-CylaTiaObject -ObjectType Message")))
        Assert.Empty(Run("New-CylaTiaObject -ObjectType Letter"))
        Assert.Empty(Run("New-CylaTiaPlatform"))
    End Sub
End Class
