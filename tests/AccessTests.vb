' Access rules, run as cmdlets, with loopback addresses.

Public Class AccessTests
    Inherits Shell

    ''' <summary>
    ''' Get-CylaTiaAccess writes its rules as one collection, not one object per rule, so
    ''' Assert.Single unwraps it. Each rule is read late-bound and flattened to "account mask mode
    ''' right status".
    ''' </summary>
    Private Function Rules(args As String) As String()
        Dim list As IEnumerable(Of Object) = CType(Assert.Single(Run("Get-CylaTiaAccess " & args)), IEnumerable(Of Object))
        Return list.Select(Function(r) String.Join(" ", r.Account, r.AddressMask, r.Mode, r.Right, r.Status)).ToArray
    End Function

    <Fact>
    Public Sub RulesAreAddedUnderTheirRightInTheGivenOrDefaultMode()
        ' Gives SMTP a default mode of 1. The SMTP rule added next without -Mode is stored under
        ' mode 1, while POP, with no such default, gets mode 0.
        Run("Set-CylaTiaAccess -Right SMTP -Mode 1")

        Run("Add-CylaTiaAccess -Right SMTP -IP 127.0.0.1")
        Run("Add-CylaTiaAccess -Right RELAY -IP 127.0.0.0/8 -Mode 1")
        Run("Add-CylaTiaAccess -Right POP -IP 127.0.0.2")
        Run("Add-CylaTiaAccess -Right POP -IP 127.0.0.3 -Mode 2")
        Assert.Equal("Unable to add access", Fails("Add-CylaTiaAccess -Right POP -IP 127.0.0.3 -Mode 2"))
        Assert.Equal("Unable to add access", Fails("Add-CylaTiaAccess -Right SMTP -IP 127.0.0.1 -Mode 1"))

        ' Right names match in any case. The fourth field is the right's code as stored: SMTP 2,
        ' RELAY 3, POP 1.
        Assert.Equal({"SYSTEM 127.0.0.1 1 2 1"}, Rules("-Right smtp"))
        Assert.Equal({"SYSTEM 127.0.0.0/8 1 3 1"}, Rules("-Right Relay -Mode 1"))
        Assert.Equal({"SYSTEM 127.0.0.2 0 1 1"}, Rules("-Right POP"))
        Assert.Equal({"SYSTEM 127.0.0.3 2 1 1"}, Rules("-Right pop -Mode 2"))
        Assert.Empty(Rules("-Right SMTP -Mode 2"))
        ' A right with no rules writes nothing at all, so Rules, whose Assert.Single needs one
        ' collection, cannot be used here.
        Assert.Empty(Run("Get-CylaTiaAccess -Right IMAP"))
    End Sub

    <Fact>
    Public Sub RulesAreRemovedWithTheSameValues()
        ' The same address and mode go under two rights, so the removal must match on the right as
        ' well.
        Run("Add-CylaTiaAccess -Right POP -IP 127.0.0.2 -Mode 1")
        Run("Add-CylaTiaAccess -Right SMTP -IP 127.0.0.2 -Mode 1")

        Run("Remove-CylaTiaAccess -Right POP -IP 127.0.0.2 -Mode 1")

        Assert.Empty(Rules("-Right POP -Mode 1"))
        Assert.Equal({"SYSTEM 127.0.0.2 1 2 1"}, Rules("-Right SMTP -Mode 1"))
        ' Removing the same rule again fails, as does removing an address that was never added.
        Assert.Equal("Unable to remove access", Fails("Remove-CylaTiaAccess -Right POP -IP 127.0.0.2 -Mode 1"))
        Assert.Equal("Unable to remove access", Fails("Remove-CylaTiaAccess -Right SMTP -IP 127.0.0.3 -Mode 1"))
    End Sub
End Class
