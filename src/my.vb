' The New-CylaTiaObject cmdlet, followed by the project's My namespace support: a lazily created
' ResourceManager for the embedded resources, a synchronized default settings instance, and a
' My.Computer.FileSystem type. The cmdlet matches ObjectType case-insensitively and writes a new
' Administration.Service for "message". The My members keep shared state: resourceMan and
' defaultInstance each hold one instance for the whole assembly.
Imports System.Management.Automation

''' <summary>
''' Cmdlet New-CylaTiaObject. The only type recognised is "message". Any other value writes
''' nothing and raises no error.
''' </summary>
<Cmdlet("New", "CylaTiaObject")> _
Public Class NewCylaTiaObject
    Inherits Cmdlet

    Private _ObjectType As String

    <Parameter(Mandatory:=True)> _
    <ValidateNotNullOrEmpty()> _
    Public Property ObjectType() As String
        Get
            Return _ObjectType
        End Get
        Set(value As String)
            _ObjectType = value
        End Set
    End Property


    Protected Overloads Overrides Sub ProcessRecord()

        ' ObjectType is lower-cased first, so "Message" or "MESSAGE" also match.
        ' ValidateNotNullOrEmpty ensures it is not Nothing here.
        Dim strObjType As String = Me.ObjectType.ToLower
        Select Case strObjType
            Case "message"
                ' For "message", the object written is a newly constructed Administration.Service
                ' whose properties are not set by this cmdlet.
                Me.WriteObject(New CylaTia.Administration.Service)
        End Select
    End Sub


End Class


Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' Stays Nothing unless Culture is set. ResourceManager lookups given a Nothing culture use
        ''' the current UI culture.
        ''' </summary>
        Private resourceCulture As Global.System.Globalization.CultureInfo

        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' Created on first use and then reused. The base name must match the embedded
                ' resource's manifest name in this assembly, or resource lookups fail at run time.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("CylaTia.Provision.Command.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
    End Module
End Namespace

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' Synchronized returns a wrapper that serializes access across threads. The instance is
        ''' created once, when MySettings is first used.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace

Namespace My
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.CylaTia.Provision.Command.My.MySettings
            Get
                ' Returns the same shared instance as MySettings.Default.
                Return Global.CylaTia.Provision.Command.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace

Namespace My
    ''' <summary>
    ''' My.Computer, which the compiler supplies only for a Windows project type: here only its
    ''' FileSystem, the Visual Basic runtime's own.
    ''' </summary>
    Friend NotInheritable Class Computer

        ''' <summary>
        ''' With no members of its own, this class resolves every call to the shared methods
        ''' inherited from FileIO.FileSystem.
        ''' </summary>
        Friend NotInheritable Class FileSystem
            Inherits Global.Microsoft.VisualBasic.FileIO.FileSystem
        End Class
    End Class
End Namespace
