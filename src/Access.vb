' Four PowerShell cmdlets manage address-based access entries for POP and SMTP. Set stores only a
' right's default mode. Add, Remove and Get read that default back through
' GetDefaultAccessAuthorization whenever Mode is left at its sentinel of -1, so the value Set
' stores decides which entries the others act on. Add and Remove fill one POPAccess or SMTPAccess
' object with the SYSTEM account, the given mask, the mode and status 1, then call AddAccess or
' RemoveAccess and treat any nonzero return as failure. Get instead leaves account and mask empty
' with status -1, walks FindFirstAccess, FindNextAccess and FindClose, and copies each match into
' a list.
Imports System.Management.Automation
Imports CylaTia.Administration

''' <summary>
''' Set-CylaTiaAccess changes only the default mode stored for a right. It does not add or
''' remove any address.
''' </summary>
<Cmdlet("Set", "CylaTiaAccess")> _
Public Class SetAccessCommand
    Inherits System.Management.Automation.Cmdlet

    Private _Right As String
    Private _Mode As Long

    <Parameter(Mandatory:=True)> _
    Public Property Right() As String
        Get
            Return _Right
        End Get
        Set(value As String)
            _Right = value
        End Set
    End Property


    <Parameter(Mandatory:=True)> _
    Public Property Mode() As Long
        Get
            Return _Mode
        End Get
        Set(value As Long)
            _Mode = value
        End Set
    End Property


    ''' <summary>
    ''' Mode is passed first and the right second. This is the reverse of the
    ''' GetDefaultAccessAuthorization calls in the other cmdlets, which take the right first. Both
    ''' end with an empty string.
    ''' </summary>
    Protected Overloads Overrides Sub ProcessRecord()

        'Simply to set the default access rights
        CylaTia.Administration.modConfig.SetDefaultAccessAuthorization(_Mode, _Right, "")

    End Sub
End Class

''' <summary>
''' Add-CylaTiaAccess grants a right to an address mask for the SYSTEM account. POP is handled
''' separately, and any other Right value goes to SMTP access.
''' </summary>
<Cmdlet("Add", "CylaTiaAccess")> _
Public Class SetAccessAddCommand
    Inherits System.Management.Automation.Cmdlet

    Private _Right As String
    ''' <summary>
    ''' -1 means Mode was not supplied. Mode is optional, so an unbound parameter keeps this value
    ''' and ProcessRecord looks up the stored default instead. Passing -1 explicitly has the same
    ''' effect.
    ''' </summary>
    Private _Mode As Long = -1
    Private _IP As String

    <Parameter(Mandatory:=True)> _
    Public Property Right() As String
        Get
            Return _Right
        End Get
        Set(value As String)
            _Right = value
        End Set
    End Property

    <Parameter()> _
    Public Property Mode() As Long
        Get
            Return _Mode
        End Get
        Set(value As Long)
            _Mode = value
        End Set
    End Property

    <Parameter(Mandatory:=True)> _
    Public Property IP() As String
        Get
            Return _IP
        End Get
        Set(value As String)
            _IP = value
        End Set
    End Property

    Protected Overloads Overrides Sub ProcessRecord()

        Dim intMode As Integer = 0
        'Get the default mode if it is not provided
        If Me.Mode = -1 Then
            ' With no Mode given, the stored default for the right is used, which is the value
            ' Set-CylaTiaAccess writes.
            intMode = modConfig.GetDefaultAccessAuthorization(_Right, "")
        Else
            intMode = _Mode
        End If

        'Command assumes that all i/p format checking has occurred
        If Not String.IsNullOrEmpty(_IP) Then

            ' The comparison is exact and case-sensitive. Only "POP" uses POPAccess; "pop",
            ' "SMTP", "RELAY" and any other text all take the SMTPAccess branch. GetRight turns
            ' the text into the right value the access object stores.
            If _Right = "POP" Then
                ' The Using block disposes the access object even when AddAccess fails and the
                ' exception below is thrown.
                Using oPop3Access As New CylaTia.Administration.POPAccess
                    With oPop3Access
                        .Host = ""
                        .SetHost()
                        .Account = "SYSTEM"
                        .AddressMask = _IP
                        .Mode = intMode
                        .Right = modConfig.GetRight(_Right)
                        .Status = 1

                        ' AddAccess reports success with 0. Any other return becomes a generic
                        ' exception, so the numeric code itself does not reach the caller.
                        If oPop3Access.AddAccess() <> 0 Then
                            Throw New Exception("Unable to add access")
                        End If
                    End With
                End Using
            Else
                Using oSMTPAccess As New CylaTia.Administration.SMTPAccess
                    With oSMTPAccess
                        .Host = ""
                        .SetHost()
                        .Account = "SYSTEM"
                        .AddressMask = _IP
                        .Mode = intMode
                        .Right = modConfig.GetRight(_Right)
                        .Status = 1

                        If oSMTPAccess.AddAccess() <> 0 Then
                            Throw New Exception("Unable to add access")
                        End If
                    End With
                End Using
            End If

        End If
    End Sub
End Class

''' <summary>
''' Remove-CylaTiaAccess builds the entry with the same fields as Add-CylaTiaAccess (SYSTEM
''' account, mask, mode, right, status 1) and then calls RemoveAccess.
''' </summary>
<Cmdlet("Remove", "CylaTiaAccess")> _
Public Class SetAccessRemoveCommand
    Inherits System.Management.Automation.Cmdlet

    Private _Right As String
    ''' <summary>
    ''' Same -1 sentinel as in Add-CylaTiaAccess.
    ''' </summary>
    Private _Mode As Long = -1
    Private _IP As String

    <Parameter(Mandatory:=True)> _
    Public Property Right() As String
        Get
            Return _Right
        End Get
        Set(value As String)
            _Right = value
        End Set
    End Property

    <Parameter()> _
    Public Property Mode() As Long
        Get
            Return _Mode
        End Get
        Set(value As Long)
            _Mode = value
        End Set
    End Property

    <Parameter(Mandatory:=True)> _
    Public Property IP() As String
        Get
            Return _IP
        End Get
        Set(value As String)
            _IP = value
        End Set
    End Property

    Protected Overloads Overrides Sub ProcessRecord()

        'Get the default mode if it is not provided
        Dim intMode As Integer = 0
        If Me.Mode = -1 Then
            ' Same default-mode rule as in Add-CylaTiaAccess: -1 means the stored default for
            ' the right.
            intMode = modConfig.GetDefaultAccessAuthorization(_Right, "")
        Else
            intMode = _Mode
        End If


        'Command assumes that all format checking has occurred
        If Not String.IsNullOrEmpty(_IP) Then

            ' The same exact, case-sensitive "POP" test as in Add-CylaTiaAccess. Every other Right
            ' value is handled by SMTPAccess.
            If _Right = "POP" Then
                Using oPop3Access As New CylaTia.Administration.POPAccess
                    With oPop3Access
                        .Host = ""
                        .SetHost()
                        .Account = "SYSTEM"
                        .AddressMask = _IP
                        .Mode = intMode
                        .Right = modConfig.GetRight(_Right)
                        .Status = 1

                        ' As with AddAccess, only 0 counts as success, and any other return
                        ' becomes an exception. Because of the Using block, the object is still
                        ' disposed when that happens.
                        If oPop3Access.RemoveAccess() <> 0 Then
                            Throw New Exception("Unable to remove access")
                        End If
                    End With
                End Using
            Else
                Using oSMTPAccess As New CylaTia.Administration.SMTPAccess
                    With oSMTPAccess
                        .Host = ""
                        .SetHost()
                        .Account = "SYSTEM"
                        .AddressMask = _IP
                        .Mode = intMode
                        .Right = modConfig.GetRight(_Right)
                        .Status = 1

                        If oSMTPAccess.RemoveAccess() <> 0 Then
                            Throw New Exception("Unable to remove access")
                        End If
                    End With
                End Using
            End If

        End If
    End Sub
End Class

''' <summary>
''' Get-CylaTiaAccess writes the access entries that match a right and a mode. POP entries are found
''' through POPAccess, and SMTP or RELAY entries through SMTPAccess.
''' </summary>
<Cmdlet("Get", "CylaTiaAccess")> _
Public Class GetAccessCommand
  Inherits Cmdlet

  Private _Right As String
  Private _Mode As Long = -1

  Private Class Access
    Public Mode As Long
    Public AddressMask As String
    Public Status As Long
    Public Account As String
    Public Right As String
  End Class
  <Parameter(Mandatory:=True)> _
  Public Property Right() As String
    Get
      Return _Right
    End Get
    Set(ByVal value As String)
      ' Right is upper-cased on assignment, so "pop" or "relay" still match the tests in
      ' ProcessRecord. Add-CylaTiaAccess and Remove-CylaTiaAccess compare the text exactly as
      ' given.
      _Right = value.ToUpper
    End Set
  End Property
  <Parameter()> _
  Public Property Mode() As Long
    Get
      Return _Mode
    End Get
    Set(ByVal value As Long)
      _Mode = value
    End Set
  End Property

  Protected Overrides Sub ProcessRecord()
    ' Right is mandatory, but this guard still returns without output if the value is empty.
    If Not String.IsNullOrEmpty(_Right) Then
      Dim intMode As Integer
      Dim lstSMTPAccess As New List(Of Administration.SMTPAccess)
      Dim lstPOPAccess As New List(Of Administration.POPAccess)
      If Mode = -1 Then
        intMode = modConfig.GetDefaultAccessAuthorization(_Right, "")
      Else
        intMode = _Mode
      End If

      ' The POP test and the SMTP/RELAY test are separate Ifs. A Right that matches neither, such
      ' as "IMAP", writes nothing and raises no error.
      If _Right = "POP" Then
        Using pop As New Administration.POPAccess

          With pop
            .Host = ""
            .SetHost()
            .Account = ""
            .AddressMask = ""
            .Mode = intMode
            .Right = modConfig.GetRight(_Right)
            ' Before FindFirstAccess the finder holds an empty account and mask, Status -1, the
            ' resolved mode and the right from GetRight.
            .Status = -1

            ' A return of 1 from FindFirstAccess or FindNextAccess means a match. After each
            ' match, the found values are read from pop's own fields into a new POPAccess. Those
            ' fields are then reset to the search values before the next FindNextAccess call.
            ' Without the reset, that call would run with the previous match's fields still set.
            If .FindFirstAccess() = 1 Then
              Do
                Dim popEntry As New Administration.POPAccess
                With popEntry
                  .Account = pop.Account
                  .AddressMask = pop.AddressMask
                  .Mode = pop.Mode
                  .Right = pop.Right
                  .Status = pop.Status
                End With
                lstPOPAccess.Add(popEntry)
                pop.Account = ""
                pop.AddressMask = ""
                pop.Mode = intMode
                pop.Right = modConfig.GetRight(_Right)
                pop.Status = -1
              Loop While pop.FindNextAccess() = 1
            End If

            ' FindClose runs whether or not FindFirstAccess found anything.
            .FindClose()
          End With

        End Using

        ' WriteObject without the enumerate flag emits the whole list as one object. The caller
        ' therefore receives a single list, possibly empty, rather than separate entries.
        Me.WriteObject(lstPOPAccess)
      End If
      ' "SMTP" and "RELAY" both use SMTPAccess; only the value GetRight returns tells them apart.
      If _Right = "SMTP" Or _Right = "RELAY" Then
        'SMTP Send and SMTP Relays
        Using smtp As New Administration.SMTPAccess

          With smtp
            .Host = ""
            .SetHost()
            .Account = ""
            .AddressMask = ""
            .Mode = intMode
            .Right = modConfig.GetRight(_Right)
            .Status = -1

            ' This is the same search, copy and reset loop as the POP branch, and FindClose below
            ' is again called whether or not there was a first match.
            If smtp.FindFirstAccess() = 1 Then

              Do
                Dim smtpEntry As New Administration.SMTPAccess
                With smtpEntry
                  .Account = smtp.Account
                  .AddressMask = smtp.AddressMask
                  .Mode = smtp.Mode
                  .Right = smtp.Right
                  .Status = smtp.Status
                End With
                lstSMTPAccess.Add(smtpEntry)

                smtp.Account = ""
                smtp.AddressMask = ""
                smtp.Mode = intMode
                smtp.Right = modConfig.GetRight(_Right)
                smtp.Status = -1
              Loop While smtp.FindNextAccess() = 1
            End If

            smtp.FindClose()
          End With
        End Using

        ' Like the POP result, the SMTP list is written as one object.
        Me.WriteObject(lstSMTPAccess)
      End If
    End If
  End Sub

End Class
