' Wraps one Microsoft.Web.Administration site for the shared web site interface. Applications and
' bindings are read from the server site on first access, cached, and handed out as copies. Add
' and remove update the server object and any cache that is already filled. ISAPI filters, handler
' mappings, the document footer and the request length limit go through the site's web
' configuration, while RequireSSL uses this site's location in the applicationHost configuration.
' Every write stays pending on the owning manager's ServerManager until that manager's
' CommitChanges.
Imports System.IO
Imports Microsoft.Web.Administration

Namespace IIS7
Public Class IIS7Site
    Inherits WebSiteBase

    ''' <summary>
    ''' The wrapped server object, which all reads and writes go straight to.
    ''' </summary>
    Private Site As Microsoft.Web.Administration.Site

    Private _Applications As Dictionary(Of String, IApplication)
    Private _Bindings As List(Of IBinding)
    Private _IsapiFilters As List(Of IIsapiFilter)
    Private _HandlerMappings As List(Of IHandlerMapping) = Nothing
    Private _IIS7Server As IIS7Manager

    Public Overrides ReadOnly Property Name() As String
        Get
            Return Me.Site.Name
        End Get
    End Property

    ''' <summary>
    ''' Identifier is the site name, which is the key used by the manager's Sites cache and by
    ''' RemoveSite.
    ''' </summary>
    Public Overrides ReadOnly Property Identifier() As String
        Get
            Return Me.Site.Name
        End Get
    End Property

    Public Overrides ReadOnly Property State() As RunningState
        Get
            Dim IIS7State As ObjectState = ObjectState.Unknown
            ' Reading the state can throw, and any exception is reported as Unknown rather than
            ' passed on.
            Try
                IIS7State = Me.Site.State
            Catch ex As Exception
                IIS7State = ObjectState.Unknown
            End Try

            Return IIS7Manager.ConvertObjectStateToRunningState(IIS7State)

        End Get
    End Property

    Public Overrides ReadOnly Property Applications() As System.Collections.Generic.Dictionary(Of String, IApplication)
        Get
            If _Applications Is Nothing Then
                ' Keys are application paths compared case-insensitively, so "/Shop" and "/shop"
                ' name the same entry.
                _Applications = New Dictionary(Of String, IApplication)(StringComparer.OrdinalIgnoreCase)

                For Each SiteApp As Microsoft.Web.Administration.Application In Me.Site.Applications
                    Dim Application As New IIS7Application(Me, SiteApp)
                    _Applications.Add(Application.Path, Application)
                Next
            End If

            ' The copy keeps the case-insensitive comparer; without it, lookups on the copy would
            ' be case-sensitive.
            Return New Dictionary(Of String, IApplication)(_Applications, StringComparer.OrdinalIgnoreCase)

        End Get
    End Property

    Public Overrides Function AddApplication(ByVal Path As String, ByVal PhysicalPath As String) As IApplication

        ' A relative physical path is made absolute against the process's current directory before
        ' it goes to the server.
        Dim FullPathToApp = System.IO.Path.GetFullPath(PhysicalPath)
        Dim App As Microsoft.Web.Administration.Application
        App = Site.Applications.Add(Path, FullPathToApp)
        Dim Application As New IIS7Application(Me, App)
        If _Applications IsNot Nothing Then
            _Applications.Add(Application.Path, Application)
        End If
        Return Application

    End Function

    Public Overrides Sub RemoveApplication(ByVal Path As String)

        If _Applications IsNot Nothing AndAlso _Applications.ContainsKey(Path) Then
            _Applications.Remove(Path)
        End If

        ' Removal from the server only happens when the lookup by path yields an application.
        Dim App As Microsoft.Web.Administration.Application = Me.Site.Applications(Path)

        If Not App Is Nothing Then
            Me.Site.Applications.Remove(App)
        End If

    End Sub

    Public Overrides ReadOnly Property Bindings() As System.Collections.Generic.List(Of IBinding)
        Get
            If _Bindings Is Nothing Then
                _Bindings = New List(Of IBinding)

                For Each SiteBinding As Microsoft.Web.Administration.Binding In Me.Site.Bindings
                    Dim Binding As New IIS7Binding(Me, SiteBinding)
                    _Bindings.Add(Binding)
                Next
            End If

            Return New List(Of IBinding)(_Bindings)

        End Get
    End Property

    Public Overloads Overrides Function AddBinding(ByVal Protocol As String, ByVal Port As Integer, Optional ByVal IPAddress As String = "", Optional ByVal HostHeader As String = "") As IBinding

        Dim Binding As Microsoft.Web.Administration.Binding
        ' Uses the manager's helper, so an empty IP becomes "*". For example, port 443 with no IP
        ' and no host gives "*:443:".
        Binding = Site.Bindings.Add(IIS7Manager.ConstructHttpBindingInformation(Port, IPAddress, HostHeader), Protocol)
        Dim NewBinding As New IIS7Binding(Me, Binding)
        If _Bindings IsNot Nothing Then
            _Bindings.Add(NewBinding)
        End If
        Return NewBinding

    End Function

    Public Overloads Overrides Function AddBinding(ByVal BindingInformation As String, ByVal CertificateHash As Byte(), ByVal CertificateStoreName As String) As IBinding

        Dim Binding As Microsoft.Web.Administration.Binding
        ' Binding information is passed exactly as given, together with the certificate hash and
        ' store name.
        Binding = Site.Bindings.Add(BindingInformation, CertificateHash, CertificateStoreName)
        Dim NewBinding As New IIS7Binding(Me, Binding)
        If _Bindings IsNot Nothing Then
            _Bindings.Add(NewBinding)
        End If
        Return NewBinding

    End Function

    Public Overloads Overrides Function AddBinding(ByVal BindingInformation As String, ByVal CertificateHash As Byte(), ByVal CertificateStoreName As String, ByVal sslFlags As Integer) As IBinding

        Dim Binding As Microsoft.Web.Administration.Binding
        ' Same as the previous overload, plus an sslFlags value passed through unchanged to the
        ' server binding.
        Binding = Site.Bindings.Add(BindingInformation, CertificateHash, CertificateStoreName, sslFlags)
        Dim NewBinding As New IIS7Binding(Me, Binding)
        If _Bindings IsNot Nothing Then
            _Bindings.Add(NewBinding)
        End If
        Return NewBinding

    End Function

    Public Overrides Sub RemoveBinding(ByVal Binding As IBinding)

        If _Bindings IsNot Nothing Then
            ' The cache removal uses the binding's Equals. The server removal then needs the
            ' underlying IIS7Binding, so a binding from another implementation fails the cast
            ' below.
            _Bindings.Remove(Binding)
        End If

        Dim SiteBinding As IIS7Binding = Binding
        Site.Bindings.Remove(SiteBinding.Binding)

    End Sub

    Public Overrides Property RequireSSL() As Boolean
        Get
            ' The base Server is cast to IIS7Manager to reach the ServerManager. The section is
            ' read at this site's full path as a location in the applicationHost configuration.
            Dim IIS7Server As IIS7Manager = Me.Server
            Dim Config As Configuration = IIS7Server.IIS7Server.GetApplicationHostConfiguration
            Dim ConfigSection As ConfigurationSection = Config.GetSection("system.webServer/security/access", Me.FullPath)
            ' The flags read as a number, and Ssl is 8 in it.
            Return (CInt(ConfigSection("sslFlags")) And 8) = 8
        End Get
        Set(ByVal value As Boolean)
            Dim IIS7Server As IIS7Manager = Me.Server
            Dim Config As Configuration = IIS7Server.IIS7Server.GetApplicationHostConfiguration
            Dim ConfigSection As ConfigurationSection = Config.GetSection("system.webServer/security/access", Me.FullPath)
            ' Writes the whole flag value: true gives "Ssl" alone and false gives an empty value.
            ' Either way, any other flags held in sslFlags are replaced.
            ConfigSection("sslFlags") = IIf(value, "Ssl", String.Empty)
        End Set
    End Property

    Public Overrides Sub ConfigureAuthenticationMethod(ByVal Configuration As AuthenticationMethodConfigurationBase)

        ' Delegates to the manager, which applies the configuration to this site.
        IIS7Server.ConfigureAuthenticationMethod(Configuration, Me)

    End Sub

    Public Overrides ReadOnly Property IsapiFilters() As System.Collections.Generic.List(Of IIsapiFilter)
        Get
            If _IsapiFilters Is Nothing Then
                ' Reads the site-level web configuration, not the applicationHost configuration
                ' that the manager's IsapiFilters uses.
                _IsapiFilters = IIS7Manager.GetIsapiFiltersFromConfiguration(Site.GetWebConfiguration)
            End If

            Return New List(Of IIsapiFilter)(_IsapiFilters)

        End Get
    End Property

    Public Overrides ReadOnly Property HandlerMappings() As System.Collections.Generic.List(Of IHandlerMapping)
        Get
            If _HandlerMappings Is Nothing Then
                Dim Config As Configuration = Site.GetWebConfiguration
                ' Reads the site-level handlers section once and caches it; callers get a copy of
                ' the list.
                Dim ConfigSection As ConfigurationSection = Config.GetSection("system.webServer/handlers")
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

    Public Overrides Sub ApplyDocumentFooterConfiguration(ByVal Config As DocumentFooterConfiguration)

        Dim WebConfig As Configuration = Site.GetWebConfiguration
        Dim ConfigSection As ConfigurationSection = WebConfig.GetSection("system.webServer/staticContent")

        ' Always written, while the attributes below are only written when the footer is enabled,
        ' so disabling leaves the previous footer value stored.
        ConfigSection("enableDocFooter") = Config.Enabled

        If Config.Enabled Then
            ' With a file source, the stored value is the file's full path and isDocFooterFileName
            ' is true. Otherwise the text itself is stored and the flag is false.
            Dim IsFile As Boolean = Config.Source = DocumentFooterConfiguration.FooterSource.File

            Dim Value As String = String.Empty

            If IsFile Then
                Value = Config.FooterFile.FullName
            Else
                Value = Config.FooterText
            End If

            ConfigSection("isDocFooterFileName") = IsFile
            ConfigSection("defaultDocFooter") = Value
        End If

    End Sub

    Public Overrides Property RequestContentLengthLimit() As Long
        Get
            Return IIS7Manager.GetRequestContentLengthLimit(Site.GetWebConfiguration)
        End Get
        Set(ByVal value As Long)
            ' Goes through the manager, which also sets the requestFiltering section to allow
            ' overrides.
            Me.IIS7Server.SetRequestContentLengthLimit(Site.GetWebConfiguration, value)
        End Set
    End Property

    Public Sub New(ByVal IIS7Server As IIS7Manager, ByVal Site As Microsoft.Web.Administration.Site)

        ' The manager goes to the base, where it appears as Server, and is also kept typed as
        ' IIS7Manager for the calls that need it.
        MyBase.New(IIS7Server)
        Me.Site = Site
        _IIS7Server = IIS7Server

    End Sub

    Public ReadOnly Property IIS7Server() As IIS7Manager
        Get
            Return _IIS7Server
        End Get
    End Property

End Class
End Namespace
