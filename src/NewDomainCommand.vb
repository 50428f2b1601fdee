' Adds a domain to a post office by passing both mandatory parameters straight to
' ProvisionCylaTia.CreateDomain, which is called on the type and not on an instance. The cmdlet
' makes no checks of its own and writes nothing to the pipeline.
Imports System.Management.Automation


''' <summary>
''' Cmdlet New-CylaTiaDomain. It adds a domain to a post office.
''' </summary>
<Cmdlet("New", "CylaTiaDomain")> _
Public Class NewDomainCommand

    Inherits Cmdlet

    Private _PostofficeName As String
    Private _Domain As String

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
    Public Property Domain() As String
        Get
            Return _Domain
        End Get
        Set(ByVal value As String)
            _Domain = value
        End Set
    End Property

    Protected Overrides Sub ProcessRecord()
        ProvisionCylaTia.CreateDomain(_PostofficeName, _Domain)
    End Sub

End Class
