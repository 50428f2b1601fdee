' Registers the cmdlets of this assembly as a PowerShell snap-in. RunInstaller lets the installer
' tool pick up the class, and the three properties give the snap-in's name, vendor and
' description.
Imports System.Management.Automation
Imports System.ComponentModel


<RunInstaller(True)>
Public Class Installer

    Inherits PSSnapIn

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "CylaTia.Provision.Command"
        End Get
    End Property

    Public Overrides ReadOnly Property Vendor() As String
        Get
            Return "CylaTia"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "CylaTia Powershell Commands"
        End Get
    End Property

End Class
