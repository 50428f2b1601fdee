' Runs cmdlets by name as an administrator does: each script in a new PowerShell runspace, after
' Import-Module of the built assembly, against a data folder of the test's own.

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public MustInherit Class Shell
    Implements IDisposable

    Protected ReadOnly Data As String = Directory.CreateTempSubdirectory("cylatia").FullName

    Protected Sub New()
        Environment.SetEnvironmentVariable("CYLATIA_DATA", Data)
    End Sub

    ''' <summary>
    ''' What the script writes; its first error is thrown.
    ''' </summary>
    Protected Function Run(script As String) As List(Of Object)
        Using ps As PowerShell = PowerShell.Create()
            ps.AddScript("Import-Module '" & Path.Combine(AppContext.BaseDirectory, "CylaTiaProvisionCommand.dll") & "'" & vbLf & script)
            Dim results As List(Of Object) = ps.Invoke().Select(Function(r) r?.BaseObject).ToList
            If ps.HadErrors Then Throw ps.Streams.Error(0).Exception
            Return results
        End Using
    End Function

    ''' <summary>
    ''' The message of the error that the script raises.
    ''' </summary>
    Protected Function Fails(script As String) As String
        Return Assert.ThrowsAny(Of Exception)(Sub() Run(script)).Message
    End Function

    ''' <summary>
    ''' The postoffice Sales with domains a.test and b.test, admin boss and users jo and ann.
    ''' </summary>
    Protected Sub MakeSales()
        Run("New-CylaTiaPostoffice -Domain a.test,b.test -Postoffice Sales -AdminUserName boss -AdminPassword x -UserName 'jo,ann' -Password y")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Data, True)
    End Sub
End Class
