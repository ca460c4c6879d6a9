' Wraps one Microsoft.Web.Administration virtual directory under an IIS7 application. Handler
' mappings and the request length limit come from the web configuration for the site name and this
' directory's site-relative path, which is fetched once and cached. Authentication and limit
' writes go through the IIS7 manager, reached via the owning application.
Imports Microsoft.Web.Administration

Namespace IIS7
Public Class IIS7VirtualDirectory
    Inherits VirtualDirectoryBase

    Private VirtualDirectory As Microsoft.Web.Administration.VirtualDirectory

    Private _HandlerMappings As List(Of IHandlerMapping) = Nothing
    Private _WebConfiguration As Configuration = Nothing

    Public Overrides ReadOnly Property Path() As String
        Get
            Return Me.VirtualDirectory.Path
        End Get
    End Property

    Public Overrides Property PhysicalPath() As String
        Get
            Return Me.VirtualDirectory.PhysicalPath
        End Get
        Set(ByVal value As String)
            ' Empty values and values starting with "%" are dropped and leave the path unchanged.
            ' Other values are made absolute, so "bin" becomes a full path under the process's
            ' current directory.
            If value.Length > 0 AndAlso Not value.StartsWith("%") Then
                Dim FullPhysicalPath = System.IO.Path.GetFullPath(value)
                Me.VirtualDirectory.PhysicalPath = FullPhysicalPath
            End If
        End Set
    End Property

    Public Overrides Sub ConfigureAuthenticationMethod(ByVal Configuration As AuthenticationMethodConfigurationBase)

        IIS7Server.ConfigureAuthenticationMethod(Configuration, Me)

    End Sub

    Public Overrides ReadOnly Property HandlerMappings() As System.Collections.Generic.List(Of IHandlerMapping)
        Get
            If _HandlerMappings Is Nothing Then
                ' Reads the handlers section at this directory's own configuration level.
                Dim ConfigSection = WebConfiguration.GetSection("system.webServer/handlers")
                _HandlerMappings = IIS7Manager.GetHandlerMappings(ConfigSection)
            End If
            Return New List(Of IHandlerMapping)(_HandlerMappings)
        End Get
    End Property

    Public Overrides ReadOnly Property ScriptMaps() As List(Of ScriptMap)
        Get
            Return New List(Of ScriptMap)
        End Get
    End Property

    Public Overrides Sub AddScriptMap(ByVal ScriptMap As ScriptMap)

    End Sub

    Public Overrides Sub RemoveScriptMap(ByVal ScriptMap As ScriptMap)

    End Sub

    Public Overrides Property RequestContentLengthLimit() As Long
        Get
            Return IIS7Manager.GetRequestContentLengthLimit(WebConfiguration)
        End Get
        Set(ByVal value As Long)
            ' Writes into this directory's configuration, and the manager then allows
            ' requestFiltering overrides below the server level.
            Me.IIS7Server.SetRequestContentLengthLimit(WebConfiguration, value)
        End Set
    End Property

    Public Sub New(ByVal Application As IIS7Application, ByVal VirtualDirectory As Microsoft.Web.Administration.VirtualDirectory)

        MyBase.New(Application)
        Me.VirtualDirectory = VirtualDirectory

    End Sub

    Public ReadOnly Property ApplicationImplementation() As IIS7Application
        Get
            ' The base Application is implicitly cast to IIS7Application, which is what the
            ' constructor requires.
            Return Application
        End Get
    End Property

    Public ReadOnly Property IIS7Server() As IIS7Manager
        Get
            Return ApplicationImplementation.IIS7Server
        End Get
    End Property

    Public ReadOnly Property WebConfiguration() As Configuration
        Get
            If _WebConfiguration Is Nothing Then
                ' Fetched once per object, using the site name and the site-relative path to pick
                ' the configuration level.
                _WebConfiguration = IIS7Server.IIS7Server.GetWebConfiguration(Me.ApplicationImplementation.SiteImplementation.Name, Me.SiteRelativeVirtualPath)
            End If
            Return _WebConfiguration
        End Get
    End Property

End Class
End Namespace
