''' <summary>
''' Root of one server's configuration. It holds sites in a string-keyed dictionary, a default site,
''' and application pools keyed by name. It also exposes server-wide filters, restrictions and
''' handler mappings, add and remove calls, and a CommitChanges call, and it must be disposed.
''' </summary>
Public Interface IWebServerManager
    Inherits IDisposable

    ReadOnly Property Sites() As Dictionary(Of String, IWebSite)
    ReadOnly Property DefaultSite() As IWebSite
    Function GetArbitrarySiteByName(ByVal Name As String) As IWebSite
    Function AddSite(ByVal Name As String, ByVal PhysicalPath As String, ByVal Protocol As String, ByVal Port As Integer, Optional ByVal IPAddress As String = "", Optional ByVal HostHeader As String = "") As IWebSite
    Sub RemoveSite(ByVal Identifier As String)

    ReadOnly Property ApplicationPools() As Dictionary(Of String, IApplicationPool)
    Function AddApplicationPool(ByVal Name As String) As IApplicationPool
    Sub RemoveApplicationPool(ByVal Name As String)

    ReadOnly Property IsapiFilters() As List(Of IIsapiFilter)
    ReadOnly Property IsapiCgiRestrictions() As List(Of IIsapiCgiRestriction)

    ReadOnly Property HandlerMappings() As List(Of IHandlerMapping)

    Sub CommitChanges()

End Interface
