Imports System.Management.Automation
Imports CylaTia.Administration

''' <summary>
''' Cmdlet Remove-CylaTiaDomain. It deletes a domain.
''' </summary>
<Cmdlet("Remove", "CylaTiaDomain")> _
Public Class RemoveDomainCommand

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
        Dim oCylaTia As New ProvisionCylaTia()

        ' The return value is ignored, so only exceptions report a failure.
        oCylaTia.DeleteDomain(_Domain, "")

    End Sub

End Class
