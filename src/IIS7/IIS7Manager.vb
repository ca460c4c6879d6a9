' Wraps a Microsoft.Web.Administration ServerManager, local or remote, behind the shared web
' server manager interface. Sites, application pools, ISAPI filters, ISAPI/CGI restrictions and
' handler mappings are each read from the server on first access and then cached in a field. The
' add and remove methods change the server collection and also update a cache that is already
' filled. Nothing is written until CommitChanges, which commits every pending change held by the
' one ServerManager. The shared helpers read configuration sections and are also called by the
' site and virtual directory classes.
Imports Microsoft.Web.Administration
Imports System.IO

Namespace IIS7
Public Class IIS7Manager
    Inherits WebServerManagerBase

    ''' <summary>
    ''' Cache keyed by site name (the site's Identifier) and filled on the first read of Sites.
    ''' Nothing means not yet loaded, so add and remove skip it.
    ''' </summary>
    Private _Sites As Dictionary(Of String, IWebSite)
    Private _ApplicationPools As Dictionary(Of String, IApplicationPool)
    Private _IsapiFilters As List(Of IIsapiFilter)
    Private _IsapiCgiRestrictions As List(Of IIsapiCgiRestriction)
    Private _HandlerMappings As List(Of IHandlerMapping) = Nothing

    ''' <summary>
    ''' One ServerManager for the life of this object. Every site, pool and section obtained here
    ''' shares its pending changes, and it is disposed in DisposeManagedState.
    ''' </summary>
    Private _IIS7Server As ServerManager

    Public Overrides ReadOnly Property Sites() As System.Collections.Generic.Dictionary(Of String, IWebSite)
        Get
            ' Loaded only once, because nothing resets the field, so a later read does not show
            ' server changes made outside this object.
            If _Sites Is Nothing Then
                _Sites = New Dictionary(Of String, IWebSite)

                For Each Site As Microsoft.Web.Administration.Site In IIS7Server.Sites
                    Dim WebSite As New IIS7Site(Me, Site)
                    _Sites.Add(WebSite.Identifier, WebSite)
                Next
            End If

            ' Returns a copy, so callers adding or removing entries do not alter the cache. The
            ' IWebSite objects inside are the same instances.
            Return New Dictionary(Of String, IWebSite)(_Sites)

        End Get
    End Property

    Protected Overrides ReadOnly Property DefaultSiteId As String
        Get
            Return "Default Web Site"
        End Get
    End Property

    Public Overrides Function AddSite(ByVal Name As String, ByVal PhysicalPath As String, ByVal Protocol As String, ByVal Port As Integer, Optional ByVal IPAddress As String = "", Optional ByVal HostHeader As String = "") As IWebSite

        Dim FullPathToSite = Path.GetFullPath(PhysicalPath)
        Dim Site As Microsoft.Web.Administration.Site
        ' The server site is created before the cache is touched. Binding information comes from
        ' ConstructHttpBindingInformation, so port 8080 with no IP or host gives "*:8080:".
        Site = IIS7Server.Sites.Add(Name, Protocol, ConstructHttpBindingInformation(Port, IPAddress, HostHeader), FullPathToSite)
        Dim WebSite As New IIS7Site(Me, Site)
        ' An unloaded cache is left alone, because the first read of Sites will pick the new site
        ' up from the server.
        If _Sites IsNot Nothing Then
            _Sites.Add(WebSite.Identifier, WebSite)
        End If
        Return WebSite

    End Function

    Public Overrides Sub RemoveSite(ByVal Identifier As String)

        ' Removes from the cache first, then from the server. The server removal only happens when
        ' the lookup by name yields a site.
        If _Sites IsNot Nothing AndAlso _Sites.ContainsKey(Identifier) Then
            _Sites.Remove(Identifier)
        End If

        Dim Site As Microsoft.Web.Administration.Site = IIS7Server.Sites(Identifier)

        If Not Site Is Nothing Then
            IIS7Server.Sites.Remove(Site)
        End If

    End Sub

    Public Overrides ReadOnly Property ApplicationPools() As System.Collections.Generic.Dictionary(Of String, IApplicationPool)
        Get
            If _ApplicationPools Is Nothing Then
                _ApplicationPools = New Dictionary(Of String, IApplicationPool)

                For Each AppPoolObject As Microsoft.Web.Administration.ApplicationPool In IIS7Server.ApplicationPools
                    Dim ApplicationPool As New IIS7ApplicationPool(AppPoolObject)
                    _ApplicationPools.Add(ApplicationPool.Name, ApplicationPool)
                Next
            End If

            ' Unlike Sites, this hands out the cached dictionary itself, so a caller's edits
            ' change what later reads return.
            Return _ApplicationPools

        End Get
    End Property

    Public Overrides Function AddApplicationPool(ByVal Name As String) As IApplicationPool

        ' Pools are keyed by name, matching the key that RemoveApplicationPool uses.
        Dim AppPoolObject As Microsoft.Web.Administration.ApplicationPool = IIS7Server.ApplicationPools.Add(Name)
        Dim ApplicationPool As New IIS7ApplicationPool(AppPoolObject)

        If _ApplicationPools IsNot Nothing Then
            _ApplicationPools.Add(ApplicationPool.Name, ApplicationPool)
        End If

        Return ApplicationPool

    End Function

    Public Overrides Sub RemoveApplicationPool(ByVal Name As String)

        If _ApplicationPools IsNot Nothing AndAlso _ApplicationPools.ContainsKey(Name) Then
            _ApplicationPools.Remove(Name)
        End If

        Dim AppPoolObject As Microsoft.Web.Administration.ApplicationPool = IIS7Server.ApplicationPools(Name)

        If Not AppPoolObject Is Nothing Then
            IIS7Server.ApplicationPools.Remove(AppPoolObject)
        End If

    End Sub

    Public Overrides ReadOnly Property IsapiFilters() As System.Collections.Generic.List(Of IIsapiFilter)
        Get
            If _IsapiFilters Is Nothing Then
                ' Read from the applicationHost configuration, i.e. the server level, whereas
                ' IIS7Site reads the same section from the site's web configuration.
                _IsapiFilters = GetIsapiFiltersFromConfiguration(IIS7Server.GetApplicationHostConfiguration)
            End If

            Return New List(Of IIsapiFilter)(_IsapiFilters)

        End Get
    End Property

    Public Overrides ReadOnly Property IsapiCgiRestrictions() As System.Collections.Generic.List(Of IIsapiCgiRestriction)
        Get
            If _IsapiCgiRestrictions Is Nothing Then
                _IsapiCgiRestrictions = GetIsapiCgiRestrictionsFromConfiguration(IIS7Server)
            End If

            Return New List(Of IIsapiCgiRestriction)(_IsapiCgiRestrictions)

        End Get
    End Property

    Public Overrides ReadOnly Property HandlerMappings() As System.Collections.Generic.List(Of IHandlerMapping)
        Get
            If _HandlerMappings Is Nothing Then
                Dim Config As Configuration = IIS7Server.GetApplicationHostConfiguration
                ' The empty location path selects the server-level handlers section.
                Dim ConfigSection = Config.GetSection("system.webServer/handlers", "")
                _HandlerMappings = IIS7Manager.GetHandlerMappings(ConfigSection)
            End If
            ' Returned without copying, unlike IsapiFilters.
            Return _HandlerMappings
        End Get
    End Property

    Public Overrides Sub CommitChanges()

        ' Writes every change pending on the shared ServerManager, including changes made through
        ' sites, applications and configuration sections obtained from it.
        IIS7Server.CommitChanges()

    End Sub

    Public Sub New()
        _IIS7Server = New ServerManager
    End Sub

    Public Sub New(ByVal RemoteServerName As String)
        ' Connects to the named server, so all later reads and writes go to that machine's
        ' configuration.
        _IIS7Server = ServerManager.OpenRemote(RemoteServerName)
    End Sub

    ''' <summary>
    ''' Builds the "IP:port:host" string used for IIS binding information, where an empty or null IP
    ''' becomes the wildcard "*". For example, port 80 with no IP and no host gives "*:80:".
    ''' </summary>
    Public Shared Function ConstructHttpBindingInformation(ByVal Port As Integer, Optional ByVal IPAddress As String = "", Optional ByVal HostHeader As String = "") As String

        If String.IsNullOrEmpty(IPAddress) Then
            IPAddress = "*"
        End If
        Return String.Format("{0}:{1}:{2}", IPAddress, Port, HostHeader)

    End Function

    Public Shared Function ConvertObjectStateToRunningState(ByVal State As ObjectState) As RunningState

        ' Starts at Unknown, so any state value not listed below maps to Unknown.
        Dim Result As RunningState = RunningState.Unknown
        Select Case State
            Case ObjectState.Started
                Result = RunningState.Started
            Case ObjectState.Starting
                Result = RunningState.Starting
            Case ObjectState.Stopped
                Result = RunningState.Stopped
            Case ObjectState.Stopping
                Result = RunningState.Stopping
            Case ObjectState.Unknown
                Result = RunningState.Unknown
        End Select
        Return Result

    End Function

    ''' <summary>
    ''' Wraps each element of the isapiFilters collection of the given configuration, in collection
    ''' order. An empty section yields an empty list.
    ''' </summary>
    Public Shared Function GetIsapiFiltersFromConfiguration(ByVal Config As Configuration) As List(Of IIsapiFilter)

        Dim Filters As List(Of IIsapiFilter) = New List(Of IIsapiFilter)

        Dim IsapiFiltersConfigSection As ConfigurationSection = Config.GetSection("system.webServer/isapiFilters")
        Dim FiltersCollection As ConfigurationElementCollection = IsapiFiltersConfigSection.GetCollection
        For Each FilterElement As ConfigurationElement In FiltersCollection
            Dim Filter As IIS7IsapiFilter = New IIS7IsapiFilter(FilterElement)
            Filters.Add(Filter)
        Next

        Return Filters

    End Function

    ''' <summary>
    ''' Same pattern as GetIsapiFiltersFromConfiguration, but it always reads the server-level
    ''' applicationHost configuration.
    ''' </summary>
    Public Shared Function GetIsapiCgiRestrictionsFromConfiguration(ByVal IIS7Server As ServerManager) As List(Of IIsapiCgiRestriction)

        Dim Restrictions As List(Of IIsapiCgiRestriction) = New List(Of IIsapiCgiRestriction)

        Dim Config As Configuration = IIS7Server.GetApplicationHostConfiguration
        Dim RestrictionsConfigSection As ConfigurationSection = Config.GetSection("system.webServer/security/isapiCgiRestriction")

        Dim RestrictionsCollection As ConfigurationElementCollection = RestrictionsConfigSection.GetCollection
        For Each RestrictionElement As ConfigurationElement In RestrictionsCollection
            Dim Restriction As IIS7IsapiCgiRestriction = New IIS7IsapiCgiRestriction(RestrictionElement)
            Restrictions.Add(Restriction)
        Next

        Return Restrictions

    End Function

    ''' <summary>
    ''' Wraps each element of a handlers section that the caller has already fetched, so the caller
    ''' chooses the level: server, site or virtual directory.
    ''' </summary>
    Public Shared Function GetHandlerMappings(ByVal HandlerMappingsConfigSection As ConfigurationSection) As List(Of IHandlerMapping)

        Dim HandlerMappings As List(Of IHandlerMapping) = New List(Of IHandlerMapping)

        Dim HandlerMappingsCollection As ConfigurationElementCollection = HandlerMappingsConfigSection.GetCollection
        For Each HandlerMappingElement As ConfigurationElement In HandlerMappingsCollection
            Dim HandlerMapping As IIS7HandlerMapping = New IIS7HandlerMapping(HandlerMappingElement)
            HandlerMappings.Add(HandlerMapping)
        Next

        Return HandlerMappings

    End Function

    Public Shared Function GetRequestContentLengthLimit(ByVal Config As Configuration) As Long
        Dim Section As ConfigurationSection = Config.GetSection("system.webServer/security/requestFiltering")

        Dim LimitsElement As ConfigurationElement = Section.GetChildElement("requestLimits")

        ' The attribute value comes back as Object and is converted to Long on return.
        Return LimitsElement.GetAttributeValue("maxAllowedContentLength")
    End Function

    ''' <summary>
    ''' Sets the limit on the given configuration, then sets the requestFiltering section to allow
    ''' overrides below the server level, so a value written into a site or directory web
    ''' configuration is accepted. Both changes stay pending until CommitChanges.
    ''' </summary>
    Public Sub SetRequestContentLengthLimit(ByVal Config As Configuration, ByVal Value As Long)

        Dim Section As ConfigurationSection = Config.GetSection("system.webServer/security/requestFiltering")

        Dim LimitsElement As ConfigurationElement = Section.GetChildElement("requestLimits")

        LimitsElement.SetAttributeValue("maxAllowedContentLength", Value)

        'Unlock section
        Dim ApplicationHostConfig As Configuration = IIS7Server.GetApplicationHostConfiguration
        ' The section definition is always changed in the applicationHost configuration, whichever
        ' configuration received the value.
        Dim RequestFilteringDefinition As SectionDefinition = ApplicationHostConfig.RootSectionGroup.SectionGroups("system.webServer").SectionGroups("security").Sections("requestFiltering")
        RequestFilteringDefinition.OverrideModeDefault = "Allow"

    End Sub

    ''' <summary>
    ''' Replaces only the exact lower-case token "%windir%" with the windir environment variable.
    ''' Other variables and other casings pass through unchanged.
    ''' </summary>
    Public Shared Function ResolvePathParameters(ByVal Path As String) As String

        Return Path.Replace("%windir%", Environ("windir"))

    End Function

    Public Sub ConfigureAuthenticationMethod(ByVal Configuration As AuthenticationMethodConfigurationBase, ByVal Component As IWebComponent)

        ' This is an implicit narrowing cast, so a configuration that is not an
        ' IIS7AuthenticationMethodConfiguration throws InvalidCastException here.
        Dim IIS7Configuration As IIS7AuthenticationMethodConfiguration = Configuration

        IIS7Configuration.Apply(Component)

    End Sub

    Public ReadOnly Property IIS7Server() As ServerManager
        Get
            Return _IIS7Server
        End Get
    End Property

    Protected Overrides Sub DisposeManagedState()

        ' Releases the ServerManager that every site and configuration object handed out by this
        ' manager relies on.
        Me.IIS7Server.Dispose()

    End Sub


End Class
End Namespace
