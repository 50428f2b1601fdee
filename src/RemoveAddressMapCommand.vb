' Removes the address map from an external address to a mailbox. ProcessRecord fills one
' AddressMap with the account, a destination built as "[SF:POSTOFFICE/MAILBOX]" and the formatted
' source address. It then calls RemoveAddressMap with False, and any result other than 1 raises an
' error.
Imports System.Management.Automation
Imports CylaTia.Administration

''' <summary>
''' Cmdlet Remove-CylaTiaAddressMap. It removes the mapping from an external address to a post
''' office mailbox.
''' </summary>
<Cmdlet("Remove", "CylaTiaAddressMap")> _
Public Class RemoveAddressMapCommand

    Inherits Cmdlet

    Private _PostofficeName As String
    Private _MailboxName As String
    Private _EMailAddress As String


    <Parameter(Mandatory:=True)> _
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

    <Parameter(Mandatory:=True)> _
    Public Property EMailAddress() As String
        Get
            Return _EMailAddress
        End Get
        Set(ByVal value As String)
            _EMailAddress = value
        End Set
    End Property


    Protected Overrides Sub ProcessRecord()
        Dim oAddressMap As New AddressMap

        ' All three parameters are mandatory, but an empty string can still reach this check and
        ' is rejected with an exception.
        If Not String.IsNullOrEmpty(EMailAddress) And Not String.IsNullOrEmpty(Postoffice) And Not String.IsNullOrEmpty(Mailbox) Then
            With oAddressMap
                ' The host is set to an empty string before SetHost is called, the same order the
                ' other AddressMap cmdlets use.
                .Host = ""
                .SetHost()
                .Account = Postoffice
                ' Both names are upper-cased here, so post office PO1 and mailbox Box1 give
                ' "[SF:PO1/BOX1]". New-CylaTiaAddressMap keeps the case it was given.
                .DestinationAddress = "[SF:" & _PostofficeName.ToUpper & "/" & _MailboxName.ToUpper & "]"
                .Scope = ""
                ' The source address is formatted with the same call New-CylaTiaAddressMap
                ' uses.
                .SourceAddress = modLibrary.FormatAsExternalSMTPAddress(_EMailAddress, False)

                If .RemoveAddressMap(False) <> 1 Then
                    Throw New Exception("Unable to Remove AddressMap")
                End If

            End With
        Else
            Throw New Exception("Need to supply EmailAddress, Postoffice and Mailbox (or Group/List) name")
        End If
    End Sub

End Class
