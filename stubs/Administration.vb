' Stand-in for the mail server's administration libraries, which can't be had here: the records
' of its configuration, kept by Store.vb, and the helpers the cmdlets call.

Namespace CylaTia.Administration

    Public Class Postoffice
        Inherits StoredRecord

        Public Account As String
        Public Name As String
        Public Status As Integer = -1

        Public Function FindFirstPostoffice() As Integer
            Return FindFirst()
        End Function

        Public Function FindNextPostoffice() As Integer
            Return FindNext()
        End Function
    End Class

    Public Class Domain
        Inherits StoredRecord

        Public AccountName As String
        Public DomainName As String
        Public Status As Integer = -1
        Public DomainRedirectionStatus As Integer = -1
        Public DomainRedirectionHosts As String
        Public RetainMode As Integer = -1
        Public PollForMessages As Integer = -1
        Public UpStreamHost As String
        Public PollInterval As Integer = -1
        Public AliasMode As Integer = -1
        Public AliasName As String

        Public Function FindFirstDomain() As Integer
            Return FindFirst()
        End Function

        Public Function FindNextDomain() As Integer
            Return FindNext()
        End Function
    End Class

    Public Class Mailbox
        Inherits StoredRecord

        Public Postoffice As String
        Public MailboxName As String
        Public Rights As String
        Public Status As Integer = -1
        ''' <summary>
        ''' Kilobytes, -1 for unlimited.
        ''' </summary>
        Public Limit As Integer = -1
        Public RedirectAddress As String
        Public RedirectStatus As Integer = -1
        ''' <summary>
        ''' Kilobytes the mailbox's folder holds on disk.
        ''' </summary>
        Public Size As Integer = -1
        Friend Password As String

        Public Function GetMailbox() As Integer
            Return FindFirst()
        End Function

        Public Shared Function ListMailboxes(postoffice As String, ByRef max As Integer) As List(Of Mailbox)
            Dim found As List(Of Mailbox) = Store.Find(New Mailbox With {.Postoffice = postoffice})
            max = found.Count
            Return found
        End Function

        Protected Friend Overrides Sub Refresh()
            Dim folder As New DirectoryInfo(Store.MailFolder(Postoffice, MailboxName))
            If folder.Exists Then Size = CInt(folder.EnumerateFiles("*", SearchOption.AllDirectories).Sum(Function(f) f.Length) \ 1024)
        End Sub
    End Class

    ''' <summary>
    ''' Maps a source address, "[SMTP:name@domain]", to a destination: "[SF:postoffice/mailbox]"
    ''' for a mailbox, group or list of the postoffice named by Account.
    ''' </summary>
    Public Class AddressMap
        Inherits StoredRecord

        Public Account As String
        Public DestinationAddress As String
        Public Scope As String
        Public SourceAddress As String
        Public Status As Integer = -1

        Public Function GetAddressMap() As Integer
            Return FindFirst()
        End Function

        ''' <summary>
        ''' 1 when added, 0 when the same map is there already.
        ''' </summary>
        Public Function AddAddressMap() As Integer
            If Status = -1 Then Status = 1
            Return If(Store.Insert(Me), 1, 0)
        End Function

        ''' <summary>
        ''' Removes every map that the fields match: 1 when one was removed, else 0.
        ''' </summary>
        Public Function RemoveAddressMap(flag As Boolean) As Integer
            Return If(Store.Delete(Me) > 0, 1, 0)
        End Function

        Public Shared Function GetMailboxAddressMaps(mailbox As String, postoffice As String) As List(Of AddressMap)
            Return Store.Find(New AddressMap With {.DestinationAddress = "[SF:" & postoffice & "/" & mailbox & "]"})
        End Function
    End Class

    Public Class Group
        Inherits StoredRecord

        Public Postoffice As String
        Public Name As String
        Public Address As String
        Public Status As Integer = -1

        Public Shared Function ValidGroupName(name As String) As Boolean
            Return Global.System.Text.RegularExpressions.Regex.IsMatch(If(name, ""), "^[A-Za-z0-9._-]+$")
        End Function

        Public Shared Function ListGroups(postoffice As String, host As String, filter As Integer) As List(Of Group)
            Return Store.Find(New Group With {.Postoffice = postoffice, .Status = filter})
        End Function
    End Class

    ''' <summary>
    ''' An address of a group: Mailbox holds the group's name.
    ''' </summary>
    Public Class GroupMember
        Inherits StoredRecord

        Public Postoffice As String
        Public Mailbox As String
        Public Address As String

        Public Function AddGroupMember() As Integer
            Return If(Store.Insert(Me), 1, 0)
        End Function

        Public Function RemoveGroupMember() As Integer
            Return If(Store.Delete(Me) > 0, 1, 0)
        End Function

        Public Shared Function ListGroupMembers(postoffice As String, group As String) As List(Of GroupMember)
            Return Store.Find(New GroupMember With {.Postoffice = postoffice, .Mailbox = group})
        End Function
    End Class

    Public Class List
        Inherits StoredRecord

        Public Postoffice As String
        Public Name As String
        Public ListType As String
        Public Address As String
        Public Moderator As String
        Public Description As String
        Public Status As Integer = -1

        ''' <summary>
        ''' The lists of a postoffice; results tells how many.
        ''' </summary>
        Public Function ListLists(postoffice As String, ByRef results As String) As Generic.List(Of List)
            Dim found As Generic.List(Of List) = Store.Find(New List With {.Postoffice = postoffice})
            results = found.Count.ToString
            Return found
        End Function
    End Class

    ''' <summary>
    ''' An address of a list: AccountName holds the postoffice.
    ''' </summary>
    Public Class ListMember
        Inherits StoredRecord

        Public AccountName As String
        Public ListName As String
        Public Address As String

        Public Function AddListMember() As Integer
            Return If(Store.Insert(Me), 1, 0)
        End Function

        Public Function RemoveListMember() As Integer
            Return If(Store.Delete(Me) > 0, 1, 0)
        End Function

        Public Shared Function ListMembers(postoffice As String, list As String) As List(Of ListMember)
            Return Store.Find(New ListMember With {.AccountName = postoffice, .ListName = list})
        End Function
    End Class

    ''' <summary>
    ''' A rule that gives an address mask a right (modConfig.GetRight) in a mode.
    ''' </summary>
    Public MustInherit Class AccessRule
        Inherits StoredRecord

        Public Account As String
        Public AddressMask As String
        Public Mode As Integer = -1
        Public Right As Integer = -1
        Public Status As Integer = -1

        ''' <summary>
        ''' 0 when added, 1 when the same rule is there already.
        ''' </summary>
        Public Function AddAccess() As Integer
            Return If(Store.Insert(Me), 0, 1)
        End Function

        ''' <summary>
        ''' 0 when removed, 1 when no rule matched.
        ''' </summary>
        Public Function RemoveAccess() As Integer
            Return If(Store.Delete(Me) > 0, 0, 1)
        End Function

        Public Function FindFirstAccess() As Integer
            Return FindFirst()
        End Function

        Public Function FindNextAccess() As Integer
            Return FindNext()
        End Function
    End Class

    Public Class POPAccess
        Inherits AccessRule
    End Class

    Public Class SMTPAccess
        Inherits AccessRule
    End Class

    Public Module modConfig

        Public Sub SetDefaultAccessAuthorization(mode As Integer, right As String, host As String)
            SystemOption.SetSystemOption(1, "DefaultAccess", right, mode, host)
        End Sub

        Public Function GetDefaultAccessAuthorization(right As String, host As String) As Integer
            Return CInt(SystemOption.GetSystemOption(1, "DefaultAccess", right, "0", host, Nothing))
        End Function

        ''' <summary>
        ''' The code of a right as access rules hold it: 0 for a name that is no right.
        ''' </summary>
        Public Function GetRight(rightName As String) As Integer
            Return Array.IndexOf({"POP", "SMTP", "RELAY"}, UCase(rightName)) + 1
        End Function

        Public Function IsValidEmail(address As String) As Boolean
            Return Global.System.Text.RegularExpressions.Regex.IsMatch(If(address, ""), "^[^@\s\[\]]+@[^@\s\[\]]+\.[^@\s\[\]]+$")
        End Function
    End Module

    Public Module modLibrary

        Public Function FormatAsExternalSMTPAddress(address As String, flag As Boolean) As String
            If address.StartsWith("[SMTP:", StringComparison.OrdinalIgnoreCase) Then Return address
            Return "[SMTP:" & address & "]"
        End Function
    End Module

    ''' <summary>
    ''' A value of the server's registry, kept in RegistryAccess.tsv, which an administrator edits.
    ''' </summary>
    Public Class RegistryAccess
        Inherits StoredRecord

        Friend Key As String
        Friend Name As String
        Friend Value As String

        Public Shared Function GetRegistryLong(key As String, valueName As String, [default] As Integer, host As String) As Integer
            Dim found As List(Of RegistryAccess) = Store.Find(New RegistryAccess With {.Key = key, .Name = valueName})
            Return If(found.Count > 0, CInt(found(0).Value), [default])
        End Function
    End Class

    ''' <summary>
    ''' Options kept by type, key and name.
    ''' </summary>
    Public Class SystemOption
        Inherits StoredRecord

        Friend OptionType As Integer = -1
        Friend Key As String
        Friend Name As String
        Friend Value As String

        Public Shared Function GetSystemOption(optionType As Integer, key As String, name As String, [default] As String, host As String, connection As Object) As String
            Dim found As List(Of SystemOption) = Store.Find(New SystemOption With {.OptionType = optionType, .Key = key, .Name = name})
            Return If(found.Count > 0, found(0).Value, [default])
        End Function

        Public Shared Sub SetSystemOption(optionType As Integer, key As String, name As String, value As String, host As String)
            Store.Delete(New SystemOption With {.OptionType = optionType, .Key = key, .Name = name})
            Store.Insert(New SystemOption With {.OptionType = optionType, .Key = key, .Name = name, .Value = value})
        End Sub
    End Class

    ''' <summary>
    ''' The server's message service: a plain stand-in, as the server itself can't be had.
    ''' </summary>
    Public Class Service
    End Class
End Namespace
