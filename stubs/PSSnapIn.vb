' Plain stand-in for Windows PowerShell's snap-in base class, which PowerShell 7 no longer has and
' no served package holds. It lets Installer.vb build; in PowerShell 7 the assembly is loaded with
' Import-Module instead.

Namespace System.Management.Automation

    Public MustInherit Class PSSnapIn

        Public MustOverride ReadOnly Property Name As String

        Public MustOverride ReadOnly Property Vendor As String

        Public MustOverride ReadOnly Property Description As String
    End Class
End Namespace
