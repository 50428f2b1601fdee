' Looks up the address maps of one mailbox and writes each one to the pipeline. PowerShell binds
' Mailbox and Postoffice before ProcessRecord runs. ProcessRecord passes both, mailbox first, to
' AddressMap.GetMailboxAddressMaps and emits the returned list item by item.
Imports System.Management.Automation
Imports CylaTia.Administration

''' <summary>
''' Cmdlet Get-CylaTiaAddressMap. It writes each address map of one mailbox to the pipeline.
''' </summary>
<Cmdlet("Get", "CylaTiaAddressMap")> _
Public Class GetAddressMapCommand

    Inherits Cmdlet

    Private _PostofficeName As String
    Private _MailboxName As String


    <Parameter()> _
    Public Property Postoffice() As String
        Get
            Return _PostofficeName
        End Get
        Set(ByVal value As String)
            _PostofficeName = value
        End Set
    End Property

    <Parameter(Mandatory:=True)> _
    Public Property Mailbox() As String
        Get
            Return _MailboxName
        End Get
        Set(ByVal value As String)
            _MailboxName = value
        End Set
    End Property

    Protected Overrides Sub ProcessRecord()
        Dim lstAddressMaps As System.Collections.Generic.List(Of AddressMap)
        Dim oAddressMap As AddressMap

        ' Postoffice is optional as a parameter, but when it or Mailbox is null or empty nothing
        ' is looked up and nothing is written, and no error is raised.
        If Not String.IsNullOrEmpty(Postoffice) And Not String.IsNullOrEmpty(Mailbox) Then
            lstAddressMaps = AddressMap.GetMailboxAddressMaps(_MailboxName, _PostofficeName)
            For Each oAddressMap In lstAddressMaps
                WriteObject(oAddressMap)
            Next
        End If

    End Sub

End Class
