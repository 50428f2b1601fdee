' Groups, lists and their members, run as cmdlets.

Public Class GroupListTests
    Inherits Shell

    ''' <summary>
    ''' Both group and list members expose Address, read late-bound here, so one helper serves
    ''' either cmdlet.
    ''' </summary>
    Private Function Members(cmdlet As String, name As String) As String()
        Return Run(cmdlet & " -Postoffice Sales " & name).Select(Function(m) CStr(CObj(m).Address)).ToArray
    End Function

    <Fact>
    Public Sub GroupsAreMadeWithTheirAddressListedAndRemovedWithTheirMembers()
        MakeSales()

        Run("New-CylaTiaGroup -Postoffice Sales -GroupName staff -EmailAddress staff@a.test")
        Run("New-CylaTiaGroupMember -Postoffice Sales -GroupName staff -EmailAddress kim@c.test")
        ' The group keeps its address in plain form, not the bracketed SMTP form that members get.
        Dim staff As Group = Assert.Single(Run("Get-CylaTiaGroup -Postoffice Sales").Cast(Of Group))
        Assert.Equal("staff@a.test", staff.Address)
        Assert.Single(Run("Get-CylaTiaAddressMap -Postoffice Sales -Mailbox staff"))

        ' Removing the group also removes its members and its address map.
        Run("Remove-CylaTiaGroup -Postoffice Sales -GroupName staff")
        Assert.Empty(Run("Get-CylaTiaGroup -Postoffice Sales"))
        Assert.Empty(Members("Get-CylaTiaGroupMember", "-GroupName staff"))
        Assert.Empty(Run("Get-CylaTiaAddressMap -Postoffice Sales -Mailbox staff"))
    End Sub

    <Fact>
    Public Sub GroupAndListNamesAreCheckedBeforeTheirAddresses()
        Assert.Equal("Invalid Argument Group Name", Fails("New-CylaTiaGroup -Postoffice Sales -GroupName 'no good' -EmailAddress nonsense"))
        Assert.Equal("Invalid Argument Email Address", Fails("New-CylaTiaGroup -Postoffice Sales -GroupName staff -EmailAddress nonsense"))
        Assert.Equal("Invalid Argument List Name", Fails("New-CylaTiaList -Postoffice Sales -ListName 'no good' -EmailAddress nonsense -Description d"))
        Assert.Equal("Invalid Argument Email Address", Fails("New-CylaTiaList -Postoffice Sales -ListName news -EmailAddress nonsense -Description d"))
    End Sub

    <Fact>
    Public Sub GroupMembersAreAddedListedAndRemovedInEitherForm()
        MakeSales()
        Run("New-CylaTiaGroup -Postoffice Sales -GroupName staff -EmailAddress staff@a.test")

        Run("New-CylaTiaGroupMember -Postoffice Sales -GroupName staff -EmailAddress kim@c.test")
        Run("New-CylaTiaGroupMember -Postoffice Sales -GroupName staff -EmailAddress lee@c.test")
        ' Members come back bracketed, in the order they were added.
        Assert.Equal({"[SMTP:kim@c.test]", "[SMTP:lee@c.test]"}, Members("Get-CylaTiaGroupMember", "-GroupName staff"))

        Run("Remove-CylaTiaGroupMember -Postoffice Sales -GroupName staff -EmailAddress kim@c.test")
        ' Removal accepts an address in plain or bracketed form.
        Run("Remove-CylaTiaGroupMember -Postoffice Sales -GroupName staff -EmailAddress '[SMTP:lee@c.test]'")
        Assert.Empty(Members("Get-CylaTiaGroupMember", "-GroupName staff"))
        ' Adding accepts only the plain form.
        Assert.Equal("Invalid Argument: EMailAddress", Fails("New-CylaTiaGroupMember -Postoffice Sales -GroupName staff -EmailAddress '[SMTP:kim@c.test]'"))
    End Sub

    <Fact>
    Public Sub ListsAreModeratedOnlyWithAModerator()
        MakeSales()

        Run("New-CylaTiaList -Postoffice Sales -ListName news -EmailAddress news@a.test -Description News")
        Run("New-CylaTiaList -Postoffice Sales -ListName board -EmailAddress board@a.test -Description Board -ModeratorEMailAddress boss@a.test")

        ' Lists are returned in the order they were made.
        Assert.Equal({"news NONMODERATED news@a.test news@a.test News", "board MODERATED board@a.test boss@a.test Board"},
                     Run("Get-CylaTiaList -Postoffice Sales").Cast(Of List).Select(Function(l) String.Join(" ", l.Name, l.ListType, l.Address, l.Moderator, l.Description)))

        Run("Remove-CylaTiaList -Postoffice Sales -ListName news")
        Assert.Equal({"board"}, Run("Get-CylaTiaList -Postoffice Sales").Cast(Of List).Select(Function(l) l.Name))
    End Sub

    <Fact>
    Public Sub ListSettingsAreStoredForTheList()
        MakeSales()
        Run("New-CylaTiaList -Postoffice Sales -ListName news -EmailAddress news@a.test -Description News")

        Run("Set-CylaTiaList -Postoffice Sales -ListName news -Setting ListDigest -Value 1")

        ' The value is read back through the Settings API rather than a cmdlet. The index names
        ' the postoffice and list. Assigning FetchControlValue's result to $null keeps it out of
        ' the output, so only $s.value is returned.
        Assert.Equal({"1"}, Run("$s = [CylaTia.Administration.Settings]::GetControl('ListDigest', $null)
            $index = [Collections.Generic.Dictionary[string,string]]::new()
            $index['Postoffice'] = 'Sales'
            $index['List'] = 'news'
            $null = $s.FetchControlValue($index)
            $s.value"))
        ' An unknown setting name and an unknown list fail with different messages.
        Assert.Equal("Setting not found", Fails("Set-CylaTiaList -Postoffice Sales -ListName news -Setting Nope -Value 1"))
        Assert.Equal("Unable to set value", Fails("Set-CylaTiaList -Postoffice Sales -ListName olds -Setting ListDigest -Value 1"))
    End Sub

    <Fact>
    Public Sub ListMembersAreAddedListedAndRemovedWithEachCmdletsChecks()
        MakeSales()
        Run("New-CylaTiaList -Postoffice Sales -ListName news -EmailAddress news@a.test -Description News")

        Run("New-CylaTiaListMember -Postoffice Sales -ListName news -EmailAddress kim@c.test")
        Run("New-CylaTiaListMember -Postoffice Sales -ListName news -EmailAddress lee@c.test")
        Assert.Equal({"[SMTP:kim@c.test]", "[SMTP:lee@c.test]"}, Members("Get-CylaTiaListMember", "-ListName news"))
        Assert.Equal("Invalid Argument: EMailAddress", Fails("New-CylaTiaListMember -Postoffice Sales -ListName news -EmailAddress '[SMTP:kim@c.test]'"))
        ' A bad list name fails here as a ListMember argument error, unlike the list-name check of
        ' New-CylaTiaList.
        Assert.Equal("Invalid Argument: ListMember", Fails("New-CylaTiaListMember -Postoffice Sales -ListName 'no good' -EmailAddress kim@c.test"))

        Run("Remove-CylaTiaListMember -Postoffice Sales -ListName news -EmailAddress '[SMTP:kim@c.test]'")
        Run("Remove-CylaTiaListMember -Postoffice Sales -ListName news -EmailAddress lee@c.test")
        Assert.Empty(Members("Get-CylaTiaListMember", "-ListName news"))
    End Sub
End Class
