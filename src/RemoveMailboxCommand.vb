Imports System.Management.Automation
Imports CylaTia.Administration

''' <summary>
''' Cmdlet Remove-CylaTiaMailbox. It deletes a mailbox from a post office.
''' </summary>
<Cmdlet("Remove", "CylaTiaMailbox")> _
Public Class RemoveMailboxCommand

    Inherits Cmdlet

    Private _PostofficeName As String
    Private _MailboxName As String

    <Parameter(Mandatory:=True)> _
    Public Property Postoffice() As String
        Get
            Return _PostofficeName
        End Get
        Set(ByVal value As String)
            _PostofficeName = value
        End Set
    End Property

    <Parameter()> _
    Public Property Mailbox() As String
        Get
            Return _MailboxName
        End Get
        Set(ByVal value As String)
            _MailboxName = value
        End Set
    End Property

    Protected Overrides Sub ProcessRecord()
        ' Mailbox is optional, but without it nothing is removed and an error is raised.
        If Not String.IsNullOrEmpty(_MailboxName) And Not String.IsNullOrEmpty(_PostofficeName) Then
            ' The mailbox name comes first, then the post office.
            ProvisionCylaTia.RemoveMailbox(_MailboxName, _PostofficeName)
        Else
            Throw New Exception("Need to specify postoffice and mailbox")
        End If
    End Sub

End Class
