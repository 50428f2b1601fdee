' Stand-in for the mail server's administration libraries, which can't be had here: the rights on
' mailbox folders and the users' connections to shared folders, kept by Store.vb.

Namespace CylaTia

    ''' <summary>
    ''' A right on a folder of a mailbox: User holds ACL, "F" full or "R" read, on Path.
    ''' </summary>
    Friend Class FolderGrant
        Inherits StoredRecord

        Friend Postoffice As String
        Friend Mailbox As String
        Friend Path As String
        Friend User As String
        Friend ACL As String
    End Class

    ''' <summary>
    ''' A shared folder, by its resource, that a user of a postoffice has connected to.
    ''' </summary>
    Friend Class Connection
        Inherits StoredRecord

        Friend Postoffice As String
        Friend User As String
        Friend Resource As String
    End Class

    Public Class UserBase
        Friend ReadOnly Mailbox As String
        Friend ReadOnly Account As String

        Public Sub New(mailbox As String, account As String)
            Me.Mailbox = mailbox
            Me.Account = account
        End Sub
    End Class

    Public Class ResourceSharing

        Public Shared Sub GrantAccess(owner As UserBase, path As String, user As String, acl As String)
            Store.Insert(New FolderGrant With {.Postoffice = owner.Account, .Mailbox = owner.Mailbox, .Path = path, .User = user, .ACL = acl})
        End Sub
    End Class

    ''' <summary>
    ''' Acts for CurrentUser, a mailbox of CurrentPostoffice.
    ''' </summary>
    Public Class Security
        Public CurrentPostoffice As String
        Public CurrentUser As String

        Public Shared Function BuildURI(account As String, mailbox As String, path As String) As String
            Return "SF:" & account.ToUpperInvariant & "/" & mailbox.ToUpperInvariant & "/" & path.ToUpperInvariant
        End Function

        Private Shared Function Grants() As IEnumerable(Of FolderGrant)
            Return Store.Load(GetType(FolderGrant)).Cast(Of FolderGrant)
        End Function

        ''' <summary>
        ''' The rights on one folder of the current user's mailbox: columns USER and ACL.
        ''' </summary>
        Public Function GetAccess(path As String, host As String) As DataView
            Dim table As New DataTable
            table.Columns.Add("USER")
            table.Columns.Add("ACL")
            For Each grant As FolderGrant In Grants().Where(Function(g) BuildURI(g.Postoffice, g.Mailbox, g.Path) = BuildURI(CurrentPostoffice, CurrentUser, path))
                table.Rows.Add(grant.User, grant.ACL)
            Next
            Return table.DefaultView
        End Function

        ''' <summary>
        ''' The folder on disk of a path in a mailbox of the current postoffice.
        ''' </summary>
        Public Function GetStorePathFromResource(path As String, mailbox As String) As String
            Return IO.Path.Combine(Store.MailFolder(CurrentPostoffice, mailbox), path)
        End Function

        ''' <summary>
        ''' Whether the current user holds the right on the resource; full access allows reading.
        ''' </summary>
        Public Function HasAccess(resource As String, acl As String) As Boolean
            Return Grants().Any(Function(g) BuildURI(g.Postoffice, g.Mailbox, g.Path) = resource.ToUpperInvariant _
                AndAlso Store.Same(g.User, CurrentUser) AndAlso (Store.Same(g.ACL, acl) OrElse g.ACL = "F"))
        End Function

        Public Sub AddConnection(resource As String, host As String)
            Store.Insert(New Connection With {.Postoffice = CurrentPostoffice, .User = CurrentUser, .Resource = resource})
        End Sub
    End Class
End Namespace

Namespace CylaTia.Configuration.Providers

    Public Class Login

        Public Class UserDetails
            Public Mailbox As String
            Public Account As String

            ''' <summary>
            ''' Reads a mailbox address, "[SF:postoffice/mailbox]".
            ''' </summary>
            Public Sub ResolveUserFromAddress(address As String)
                Dim names As String() = address.Trim("["c, "]"c).Substring(3).Split("/"c)
                Account = names(0)
                Mailbox = names(1)
            End Sub
        End Class
    End Class
End Namespace
