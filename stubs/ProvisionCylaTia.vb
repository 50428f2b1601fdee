' Stand-in for the mail server's administration libraries, which can't be had here: provisioning
' of postoffices, domains, mailboxes, groups and lists. A mailbox, group or list is addressed
' "[SF:postoffice/name]"; removing one removes what belongs to it.

Namespace CylaTia.Provision

    Public Class ProvisionCylaTia

        Public Enum MailListType
            MODERATED
            NONMODERATED
        End Enum

        ''' <summary>
        ''' Makes the postoffice, named by postofficeName or else by the first domain, its
        ''' domains, and its admin users and users as mailboxes.
        ''' </summary>
        Public Sub CreateDomains(domainNames As String(), adminUsers As String(), users As String(), adminPassword As String, password As String, postofficeName As String, flag As Boolean)
            If String.IsNullOrEmpty(postofficeName) Then postofficeName = domainNames(0)
            Store.Insert(New Postoffice With {.Account = postofficeName, .Name = postofficeName, .Status = 1})
            For Each domainName As String In domainNames
                CreateDomain(postofficeName, domainName)
            Next
            AddMailboxes(postofficeName, domainNames, adminUsers, adminPassword, "ADMIN", -1, "")
            AddMailboxes(postofficeName, domainNames, users, password, "USER", -1, "")
        End Sub

        ''' <summary>
        ''' Makes the mailboxes in the postoffice that owns each domain.
        ''' </summary>
        Public Sub CreateMailboxes(domainNames As String(), mailboxNames As String(), password As String, rights As String, limit As Integer, redirect As String, flag As Boolean, otherFlag As Boolean)
            For Each domainName As String In domainNames
                Dim owner As List(Of Domain) = Store.Find(New Domain With {.DomainName = domainName})
                If Not owner.Any Then Throw New ArgumentException("Domain does not exist", domainName)
                AddMailboxes(owner(0).AccountName, {domainName}, mailboxNames, password, rights, limit, redirect)
            Next
        End Sub

        ''' <summary>
        ''' Each mailbox that isn't there yet, its folder with an Inbox, and its address at each
        ''' domain.
        ''' </summary>
        Private Shared Sub AddMailboxes(postofficeName As String, domainNames As String(), mailboxNames As String(), password As String, rights As String, limit As Integer, redirect As String)
            If mailboxNames Is Nothing Then Return
            For Each mailboxName As String In mailboxNames
                If Not Store.Find(New Mailbox With {.Postoffice = postofficeName, .MailboxName = mailboxName}).Any Then
                    Store.Insert(New Mailbox With {.Postoffice = postofficeName, .MailboxName = mailboxName, .Rights = rights, .Status = 1, .Limit = limit,
                                 .RedirectAddress = redirect, .RedirectStatus = If(String.IsNullOrEmpty(redirect), 0, 1), .Size = 0, .Password = password})
                End If
                Directory.CreateDirectory(Path.Combine(Store.MailFolder(postofficeName, mailboxName), "Inbox"))
                For Each domainName As String In domainNames
                    MapAddress(postofficeName, mailboxName, mailboxName & "@" & domainName)
                Next
            Next
        End Sub

        Private Shared Sub MapAddress(postofficeName As String, name As String, address As String)
            Store.Insert(New AddressMap With {.Account = postofficeName, .DestinationAddress = "[SF:" & postofficeName & "/" & name & "]", .Scope = "",
                         .SourceAddress = modLibrary.FormatAsExternalSMTPAddress(address, False), .Status = 1})
        End Sub

        ''' <summary>
        ''' Removes the address maps to a mailbox, group or list, and the options kept under each
        ''' scope named.
        ''' </summary>
        Private Shared Sub Forget(postofficeName As String, name As String, ParamArray scopes As String())
            Store.Delete(New AddressMap With {.DestinationAddress = "[SF:" & postofficeName & "/" & name & "]"})
            For Each scope As String In scopes
                Store.Delete(New SystemOption With {.Key = scope & postofficeName & "/" & name})
            Next
        End Sub

        Private Shared Sub RequirePostoffice(postofficeName As String)
            If Not Store.Find(New Postoffice With {.Name = postofficeName}).Any Then Throw New ArgumentException("Postoffice does not exist", postofficeName)
        End Sub

        Public Shared Sub CreateDomain(postofficeName As String, domainName As String)
            RequirePostoffice(postofficeName)
            If Store.Find(New Domain With {.DomainName = domainName}).Any Then Throw New ArgumentException("Domain already exists", domainName)
            Store.Insert(New Domain With {.AccountName = postofficeName, .DomainName = domainName, .Status = 1, .DomainRedirectionStatus = 0,
                         .RetainMode = 0, .PollForMessages = 0, .PollInterval = 0, .AliasMode = 0})
        End Sub

        ''' <summary>
        ''' Removes the domain and the addresses at it: 1 when it was there, else 0.
        ''' </summary>
        Public Function DeleteDomain(domainName As String, host As String) As Integer
            Store.Delete(GetType(AddressMap), Function(m) CType(m, AddressMap).SourceAddress.EndsWith("@" & domainName & "]", StringComparison.OrdinalIgnoreCase))
            Store.Delete(New SystemOption With {.Key = "domain:" & domainName})
            Return Store.Delete(New Domain With {.DomainName = domainName})
        End Function

        Public Shared Sub RemoveMailbox(mailboxName As String, postofficeName As String)
            For Each box As Mailbox In Store.Find(New Mailbox With {.Postoffice = postofficeName, .MailboxName = mailboxName})
                Dim folder As String = Store.MailFolder(box.Postoffice, box.MailboxName)
                If Directory.Exists(folder) Then Directory.Delete(folder, True)
                Store.Delete(New FolderGrant With {.Postoffice = box.Postoffice, .Mailbox = box.MailboxName})
                Forget(box.Postoffice, box.MailboxName, "mailbox:", "")
                Store.Delete(box)
            Next
        End Sub

        ''' <summary>
        ''' Removes the postoffice with its domains, mailboxes, groups, lists and folders.
        ''' </summary>
        Public Sub RemovePostoffice(postofficeName As String, host As String)
            If String.IsNullOrEmpty(postofficeName) Then Return
            For Each office As Postoffice In Store.Find(New Postoffice With {.Name = postofficeName})
                For Each owned As Domain In Store.Find(New Domain With {.AccountName = office.Name})
                    DeleteDomain(owned.DomainName, host)
                Next
                For Each box As Mailbox In Mailbox.ListMailboxes(office.Name, 0)
                    RemoveMailbox(box.MailboxName, office.Name)
                Next
                For Each group As Group In Group.ListGroups(office.Name, host, -1)
                    DeleteGroup(group.Name, office.Name, host)
                Next
                For Each list As List In New List().ListLists(office.Name, "")
                    DeleteList(list.Name, office.Name, host)
                Next
                Store.Delete(New AddressMap With {.Account = office.Name})
                Store.Delete(New SystemOption With {.Key = "postoffice:" & office.Name})
                Dim folder As String = Path.Combine(Store.Folder(), "mail", office.Name)
                If Directory.Exists(folder) Then Directory.Delete(folder, True)
                Store.Delete(office)
            Next
        End Sub

        Public Shared Sub CreateGroup(postofficeName As String, groupName As String, status As Integer, address As String, host As String)
            RequirePostoffice(postofficeName)
            If Store.Find(New Group With {.Postoffice = postofficeName, .Name = groupName}).Any Then Throw New ArgumentException("Group already exists", groupName)
            Store.Insert(New Group With {.Postoffice = postofficeName, .Name = groupName, .Address = address, .Status = status})
            MapAddress(postofficeName, groupName, address)
        End Sub

        Public Shared Sub DeleteGroup(groupName As String, postofficeName As String, host As String)
            Store.Delete(New GroupMember With {.Postoffice = postofficeName, .Mailbox = groupName})
            Forget(postofficeName, groupName)
            Store.Delete(New Group With {.Postoffice = postofficeName, .Name = groupName})
        End Sub

        Public Shared Sub CreateList(postofficeName As String, listName As String, listType As MailListType, address As String, moderator As String, description As String, status As Integer, host As String)
            RequirePostoffice(postofficeName)
            If Store.Find(New List With {.Postoffice = postofficeName, .Name = listName}).Any Then Throw New ArgumentException("List already exists", listName)
            Store.Insert(New List With {.Postoffice = postofficeName, .Name = listName, .ListType = listType.ToString, .Address = address,
                         .Moderator = moderator, .Description = description, .Status = status})
            MapAddress(postofficeName, listName, address)
        End Sub

        Public Shared Sub DeleteList(listName As String, postofficeName As String, host As String)
            Store.Delete(New ListMember With {.AccountName = postofficeName, .ListName = listName})
            Forget(postofficeName, listName, "list:")
            Store.Delete(New List With {.Postoffice = postofficeName, .Name = listName})
        End Sub
    End Class
End Namespace
