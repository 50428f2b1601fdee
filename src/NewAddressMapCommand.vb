' Creates an address map that sends an external email address to a mailbox. ProcessRecord fills
' one AddressMap with the account, a destination in the form "[SF:postoffice/mailbox]" and the
' formatted source address. It asks GetAddressMap whether that mapping exists and calls
' AddAddressMap only if it does not. A return of 1 from either call is the success value.
Imports System.Management.Automation
Imports CylaTia.Administration

''' <summary>
''' Cmdlet New-CylaTiaAddressMap. It maps an external email address to a mailbox in a post
''' office. It fails if the same mapping already exists.
''' </summary>
<Cmdlet("New", "CylaTiaAddressMap")> _
Public Class NewAddressMapCommand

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

        If Not String.IsNullOrEmpty(EMailAddress) And Not String.IsNullOrEmpty(Postoffice) And Not String.IsNullOrEmpty(Mailbox) Then
            With oAddressMap
                .Host = ""
                .SetHost()
                .Account = Postoffice
                ' For post office PO1 and mailbox Box1 the destination becomes "[SF:PO1/Box1]".
                ' The case is kept as given, unlike Remove-CylaTiaAddressMap, which upper-cases
                ' both names.
                .DestinationAddress = "[SF:" & _PostofficeName & "/" & _MailboxName & "]"
                .Scope = ""
                .SourceAddress = modLibrary.FormatAsExternalSMTPAddress(_EMailAddress, False)

                ' A return of 1 from GetAddressMap means the same mapping was found, so the cmdlet
                ' stops with an error instead of adding a duplicate.
                If .GetAddressMap() <> 1 Then
                    ' The four fields are set again, with the same values, before AddAddressMap
                    ' runs.
                    .Account = Postoffice
                    .DestinationAddress = "[SF:" & _PostofficeName & "/" & _MailboxName & "]"
                    .Scope = ""
                    .SourceAddress = modLibrary.FormatAsExternalSMTPAddress(_EMailAddress, False)
                    If .AddAddressMap() <> 1 Then
                        Throw New Exception("Unable to Add AddressMap")
                    End If
                Else
                    Throw New Exception("AddressMap already exists")
                End If

            End With
        Else
            Throw New Exception("Need to supply EmailAddress, Postoffice and Mailbox (or Group/List) name")
        End If
    End Sub

End Class
