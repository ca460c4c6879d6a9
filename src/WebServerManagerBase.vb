''' <summary>
''' Abstract server manager. Subclasses supply the sites, pools, filters, restrictions, handler
''' mappings, saving and cleanup, and this class adds site lookup and disposal. DefaultSite indexes
''' Sites with the subclass's DefaultSiteId, so an identifier missing from the dictionary raises
''' KeyNotFoundException. GetArbitrarySiteByName returns the first site, in Sites enumeration order,
''' whose Name matches, or Nothing if none does. Dispose calls DisposeManagedState on the first call
''' only, and later calls do nothing. Dispose(False) skips DisposeManagedState but still marks the
''' object disposed.
''' </summary>
Public MustInherit Class WebServerManagerBase
    Implements IWebServerManager

    Public MustOverride ReadOnly Property Sites() As System.Collections.Generic.Dictionary(Of String, IWebSite) Implements IWebServerManager.Sites
    Public MustOverride Function AddSite(ByVal Name As String, ByVal PhysicalPath As String, Protocol As String, Port As Integer, Optional ByVal IPAddress As String = "", Optional ByVal HostHeader As String = "") As IWebSite Implements IWebServerManager.AddSite
    Public MustOverride Sub RemoveSite(ByVal Identifier As String) Implements IWebServerManager.RemoveSite
    Public MustOverride ReadOnly Property ApplicationPools() As Dictionary(Of String, IApplicationPool) Implements IWebServerManager.ApplicationPools
    Public MustOverride Function AddApplicationPool(ByVal Name As String) As IApplicationPool Implements IWebServerManager.AddApplicationPool
    Public MustOverride Sub RemoveApplicationPool(ByVal Name As String) Implements IWebServerManager.RemoveApplicationPool
    Public MustOverride ReadOnly Property IsapiFilters() As List(Of IIsapiFilter) Implements IWebServerManager.IsapiFilters
    Public MustOverride ReadOnly Property IsapiCgiRestrictions() As List(Of IIsapiCgiRestriction) Implements IWebServerManager.IsapiCgiRestrictions
    Public MustOverride ReadOnly Property HandlerMappings() As List(Of IHandlerMapping) Implements IWebServerManager.HandlerMappings

    Protected Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property DefaultSite() As IWebSite Implements IWebServerManager.DefaultSite
        Get
            Return Sites(DefaultSiteId)
        End Get
    End Property
    Public Function GetArbitrarySiteByName(ByVal Name As String) As IWebSite Implements IWebServerManager.GetArbitrarySiteByName
        Dim Site As IWebSite = Nothing

        For Each TestSite As IWebSite In Sites.Values
            If TestSite.Name = Name Then
                Site = TestSite
                Exit For
            End If
        Next

        Return Site
    End Function

    Public MustOverride Sub CommitChanges() Implements IWebServerManager.CommitChanges
    Protected MustOverride ReadOnly Property DefaultSiteId() As String

    Protected MustOverride Sub DisposeManagedState()

#Region " IDisposable support "

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                DisposeManagedState()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
