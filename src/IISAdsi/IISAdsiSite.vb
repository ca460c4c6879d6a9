' Wraps one IIsWebServer node as a web site. The name, id and state are read straight from the
' node, while applications, bindings, ISAPI filters and script maps are loaded into private caches
' on first use. Changes to bindings and script maps stay in those caches until CommitChanges
' rewrites ServerBindings, SecureBindings and ScriptMaps from them, commits each cached
' application, and then commits the node. Applications are found by a recursive walk over the
' virtual directories, and new ones are made with IISAdsiManager.CreateVirtualDirectory followed
' by AppCreate2. Subclasses choose the application and binding types and the process scope.
Imports System.Collections.Generic
Imports System.DirectoryServices
Namespace IISAdsi
    ''' <summary>
    ''' Adapter for IIS ADSI site
    ''' </summary>
    Public MustInherit Class IISAdsiSite
        Inherits WebSiteBase
        Implements IDisposable

        ''' <summary>
        ''' Keyed by application Path, ignoring case. It stays Nothing until Applications is first
        ''' read.
        ''' </summary>
        Private _Applications As Dictionary(Of String, IApplication)
        ''' <summary>
        ''' Nothing until LoadBindings runs. Once loaded, this list is the only source CommitChanges
        ''' uses to rewrite both bindings properties.
        ''' </summary>
        Private _Bindings As List(Of IBinding)
        Private _IsapiFilters As List(Of IIsapiFilter)
        Private _ScriptMaps As List(Of ScriptMap) = Nothing
        ''' <summary>
        ''' The site node, which this object owns and disposes in Dispose.
        ''' </summary>
        Private _Site As DirectoryEntry

        Protected Enum ApplicationProcessScope
            InProcess
            OutOfProcess
            Pooled
        End Enum

        Protected MustOverride Function CreateApplication(ByVal Site As IISAdsiSite, ByVal Application As DirectoryEntry) As IISAdsiApplication
        Protected MustOverride Function CreateBinding(ByVal Site As IISAdsiSite, ByVal Port As Integer, _
            Optional ByVal IPAddress As String = "", Optional ByVal HostHeader As String = "", Optional ByVal Secure As Boolean = False) As IISAdsiBinding
        ''' <summary>
        ''' Builds a binding from one stored metabase value, such as ":80:host".
        ''' </summary>
        Protected MustOverride Function CreateBinding(ByVal Site As IISAdsiSite, ByVal BindingMetabasePropertyRepresentation As String, ByVal Secure As Boolean) As IISAdsiBinding
        ''' <summary>
        ''' The numeric value (0, 1 or 2, in declaration order) is passed to AppCreate2, so the
        ''' members must not be reordered.
        ''' </summary>
        Protected MustOverride ReadOnly Property ProcessScope() As ApplicationProcessScope

        ''' <summary>
        ''' Reads ServerComment, which AddSite sets to the site name.
        ''' </summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                Return CStr(Me.Site.Properties("ServerComment").Value)
            End Get
        End Property

        ''' <summary>
        ''' Numeric id used to identify a site to IIS
        ''' </summary>
        Public Overrides ReadOnly Property Identifier() As String
            Get
                ' The node name under W3SVC, such as "1". It is also the key in the manager's site
                ' cache.
                Return Me.Site.Name
            End Get
        End Property

        Public Overrides ReadOnly Property State() As RunningState
            Get
                Return IISAdsiManager.ConvertMetabaseStateToRunningState(Me.Site.Properties("ServerState").Value)
            End Get
        End Property

        Public Overrides ReadOnly Property Applications() As Dictionary(Of String, IApplication)

            Get
                ' Performs a recursive scan to find all directories flagged as an application
                If _Applications Is Nothing Then
                    _Applications = New Dictionary(Of String, IApplication)(StringComparer.OrdinalIgnoreCase)
                    FindApplicationsFromDirectoryEntry(Me.Site, _Applications)
                End If

                ' The copy keeps the case-insensitive key comparison, so lookups such as the one
                ' in RemoveApplication ignore case.
                Return New Dictionary(Of String, IApplication)(_Applications, StringComparer.OrdinalIgnoreCase)

            End Get
        End Property

        ''' <summary>
        ''' Path is relative to the site, and FullPath is the site's FullPath followed by Path. The
        ''' new directory goes under the closest existing virtual directory, and AppCreate2 receives
        ''' the numeric value of ProcessScope.
        ''' </summary>
        Public Overrides Function AddApplication(ByVal Path As String, ByVal PhysicalPath As String) As IApplication
            Dim FullPath As String = Me.FullPath & Path
            Dim VirtualDirectory As DirectoryEntry = IISAdsiManager.CreateVirtualDirectory(Me, FullPath, PhysicalPath)
            VirtualDirectory.Properties("AppFriendlyName")(0) = IISAdsiManager.GetVirtualDirectoryNameFromPath(Path)
            VirtualDirectory.Invoke("AppCreate2", New Object() {Me.ProcessScope})

            Dim NewApplication As IISAdsiApplication = Me.CreateApplication(Me, VirtualDirectory)

            If _Applications IsNot Nothing Then
                ' The new application is added only to a cache that is already loaded. Add throws
                ' ArgumentException if an application with the same Path is already cached.
                _Applications.Add(NewApplication.Path, NewApplication)
            End If

            Return NewApplication
        End Function

        Public Overrides Sub RemoveApplication(ByVal Path As String)
            ' Reading Applications first makes sure _Applications is loaded before the Remove
            ' below. An unknown path throws KeyNotFoundException. Applications below it go with it,
            ' as its node's subtree does.
            Dim Application As IISAdsiApplication = CType(Me.Applications(Path), IISAdsiApplication)
            RemoveApplicationsFromCache(Application.FullPath)

            ' The class name is read before the node is removed below, so the Delete call can
            ' still name it.
            Dim ApplicationSchemaClassName As String = Application.Application.SchemaClassName
            ' The parent is the closest virtual directory that encloses this application's
            ' FullPath.
            Dim Parent As DirectoryEntry = Me.FindClosestParentVirtualDirectoryToComponent(Application.FullPath).VirtualDirectory
            Parent.Children.Remove(Application.Application)
            Try
                Parent.Invoke("Delete", New String() {ApplicationSchemaClassName, IISAdsiManager.GetVirtualDirectoryNameFromPath(Path)})
            Catch ex As Exception
                ' Ignore not found exceptions if the object is lazily removed before property cache is flushed
            End Try
            ' Disposed only after the node has been removed from its parent.
            Application.Dispose()

        End Sub

        ''' <summary>
        ''' Drops from the cache, if it is loaded, the applications at or below the given FullPath by
        ''' whole segments, as their nodes go with a removed subtree.
        ''' </summary>
        Friend Sub RemoveApplicationsFromCache(ByVal ComponentFullPath As String)
            If _Applications Is Nothing Then Return
            ' ToList copies the matching keys first, because removing from a Dictionary while
            ' enumerating its Keys throws. With "/app", the entry "/app/sub" is removed but
            ' "/apps" stays.
            For Each Key As String In _Applications.Keys.Where(Function(K) _Applications(K).FullPath.Equals(ComponentFullPath, StringComparison.OrdinalIgnoreCase) OrElse _Applications(K).FullPath.StartsWith(ComponentFullPath & "/", StringComparison.OrdinalIgnoreCase)).ToList()
                _Applications.Remove(Key)
            Next
        End Sub

        ''' <summary>
        ''' Each call returns a copy of the loaded list.
        ''' </summary>
        Public Overrides ReadOnly Property Bindings() As List(Of IBinding)
            Get
                Me.LoadBindings()
                Return New List(Of IBinding)(_Bindings)
            End Get
        End Property

        Public Overrides Function AddBinding(ByVal Protocol As String, ByVal Port As Integer, Optional ByVal IPAddress As String = "", Optional ByVal HostHeader As String = "") As IBinding
            ' Only the protocol "https" makes a secure binding, and it then goes to SecureBindings
            ' at commit.
            Dim NewBinding As IISAdsiBinding = Me.CreateBinding(Me, Port, IPAddress, HostHeader, Protocol = "https")
            ' The existing bindings are loaded before the Add because CommitChanges rewrites both
            ' properties from this list alone. Without this step, the stored bindings would be
            ' dropped.
            Me.LoadBindings()
            _Bindings.Add(NewBinding)
            Return NewBinding
        End Function

        ''' <summary>
        ''' BindingInformation is in the metabase form, such as ":443:host". The binding reaches the
        ''' metabase only at CommitChanges.
        ''' </summary>
        Public Overrides Function AddBinding(ByVal BindingInformation As String, ByVal CertificateHash As Byte(), ByVal CertificateStoreName As String) As IBinding
            Dim NewBinding As IISAdsiBinding = Me.CreateBinding(Me, BindingInformation, Secure:=True)
            NewBinding.CertificateHash = CertificateHash
            NewBinding.CertificateStoreName = CertificateStoreName
            Me.LoadBindings()
            _Bindings.Add(NewBinding)
            Return NewBinding
        End Function

        ''' <summary>
        ''' SNI flags don't exist on IIS 5/6, so sslFlags is not used.
        ''' </summary>
        Public Overrides Function AddBinding(ByVal BindingInformation As String, ByVal CertificateHash As Byte(), ByVal CertificateStoreName As String, ByVal sslFlags As Integer) As IBinding
            Return AddBinding(BindingInformation, CertificateHash, CertificateStoreName)
        End Function

        Public Overrides Sub RemoveBinding(ByVal Binding As IBinding)
            Me.LoadBindings()
            ' A binding that is not in the list is ignored. A removal reaches the metabase only at
            ' CommitChanges.
            _Bindings.Remove(Binding)
        End Sub

        ''' <summary>
        ''' The site node's AccessSSL flag; a change is written at CommitChanges.
        ''' </summary>
        Public Overrides Property RequireSSL() As Boolean
            Get
                Return CBool(Me.Site.Properties("AccessSSL").Value)
            End Get
            Set(ByVal value As Boolean)
                Me.Site.Properties("AccessSSL").Value = value
            End Set
        End Property

        ''' <summary>
        ''' Configuration writes into the site node's property cache, so the change is saved by
        ''' CommitChanges.
        ''' </summary>
        Public Overrides Sub ConfigureAuthenticationMethod(ByVal Configuration As AuthenticationMethodConfigurationBase)
            Configuration.Apply(Me.Site)
        End Sub

        Public Overrides ReadOnly Property IsapiFilters() As System.Collections.Generic.List(Of IIsapiFilter)
            Get
                If _IsapiFilters Is Nothing Then
                    _IsapiFilters = IISAdsiManager.GetIsapiFiltersForComponent(Me.Site)
                End If

                Return New List(Of IIsapiFilter)(_IsapiFilters)
            End Get
        End Property

        Public Overrides ReadOnly Property HandlerMappings() As System.Collections.Generic.List(Of IHandlerMapping)
            Get
                Return New List(Of IHandlerMapping)
            End Get
        End Property

        ''' <summary>
        ''' Returns the cached list itself rather than a copy, so edits made through it are written
        ''' by CommitChanges.
        ''' </summary>
        Public Overrides ReadOnly Property ScriptMaps() As System.Collections.Generic.List(Of ScriptMap)
            Get
                Me.LoadScriptMaps()
                Return _ScriptMaps
            End Get
        End Property

        Private Sub LoadScriptMaps()
            If _ScriptMaps Is Nothing Then
                _ScriptMaps = IISAdsiManager.GetScriptMapsForComponent(Me.Site)
            End If
        End Sub

        Public Overrides Sub AddScriptMap(ByVal ScriptMap As ScriptMap)
            Me.LoadScriptMaps()
            _ScriptMaps.Add(ScriptMap)
        End Sub

        Public Overrides Sub RemoveScriptMap(ByVal ScriptMap As ScriptMap)
            Me.LoadScriptMaps()
            _ScriptMaps.Remove(ScriptMap)
        End Sub

        Public Overrides Sub ApplyDocumentFooterConfiguration(ByVal Config As DocumentFooterConfiguration)
            ' The property is written as the strings "TRUE" or "FALSE". When disabled,
            ' DefaultDocFooter keeps its earlier value.
            Me.Site.Properties("EnableDocFooter").Value = IIf(Config.Enabled, "TRUE", "FALSE")

            If Config.Enabled Then
                ' "FILE:" and the file's full path, or "STRING:" and the footer text.
                If Config.Source = DocumentFooterConfiguration.FooterSource.File Then
                    Me.Site.Properties("DefaultDocFooter").Value = "FILE:" & Config.FooterFile.FullName
                Else
                    Me.Site.Properties("DefaultDocFooter").Value = "STRING:" & Config.FooterText
                End If
            End If
        End Sub

        Public Overrides Property RequestContentLengthLimit() As Long
            Get
                Return 0
            End Get
            Set(ByVal Value As Long)
            End Set
        End Property

        ''' <summary>
        ''' Each value of the multi-valued property becomes one binding, in stored order.
        ''' </summary>
        Private Sub AddBindingsFromProperty(ByVal PropertyName As String, ByVal Secure As Boolean, ByVal Bindings As List(Of IBinding))
            Dim MetabaseProperty As PropertyValueCollection = Me.Site.Properties(PropertyName)
            For Each PropertyValue As String In MetabaseProperty
                Dim Binding As IISAdsiBinding = Me.CreateBinding(Me, PropertyValue, Secure)
                Bindings.Add(Binding)
            Next
        End Sub

        ''' <summary>
        ''' Server bindings are loaded before secure ones, so the list holds the non-secure bindings
        ''' first.
        ''' </summary>
        Private Sub LoadBindings()
            If _Bindings Is Nothing Then
                _Bindings = New List(Of IBinding)
                Me.AddBindingsFromProperty("ServerBindings", False, _Bindings)
                Me.AddBindingsFromProperty("SecureBindings", True, _Bindings)
            End If
        End Sub

        ''' <summary>
        ''' Only IIsWebVirtualDir children are checked and descended into, and children of any other
        ''' class are skipped together with their subtrees. The walk continues below an application,
        ''' so nested applications are found as well.
        ''' </summary>
        Private Sub FindApplicationsFromDirectoryEntry(ByVal Component As DirectoryEntry, ByVal Applications As Dictionary(Of String, IApplication))
            For Each ChildEntry As DirectoryEntry In Component.Children
                Dim Application As IISAdsiApplication = Nothing
                If ChildEntry.SchemaClassName = "IIsWebVirtualDir" Then
                    If IISAdsiManager.IsApplication(ChildEntry) Then
                        Application = Me.CreateApplication(Me, ChildEntry)
                        ' Add throws if two applications share a Path, ignoring case.
                        Applications.Add(Application.Path, Application)
                    End If

                    FindApplicationsFromDirectoryEntry(ChildEntry, Applications)
                End If

                ' Only an application keeps its entry.
                If Application Is Nothing Then ChildEntry.Dispose()
            Next

        End Sub

        Private disposedValue As Boolean = False        ' To detect redundant calls

        ''' <summary>
        ''' Takes ownership of the Site entry, which Dispose later releases.
        ''' </summary>
        Public Sub New(ByVal ServerManager As IISAdsiManager, ByVal Site As DirectoryEntry)
            MyBase.New(ServerManager)
            _Site = Site
        End Sub

        Public ReadOnly Property Site() As DirectoryEntry
            Get
                Return _Site
            End Get
        End Property

        Public ReadOnly Property ServerManager() As IISAdsiManager
            Get
                ' We know that this is correct as the site manager created us
                Return CType(MyBase.Server, IISAdsiManager)
            End Get
        End Property

        ''' <summary>
        ''' Each bindings property is cleared and then refilled from Me.Bindings, with https
        ''' bindings going to SecureBindings and all others to ServerBindings. Script maps and
        ''' applications are written only if they were loaded, and the site node is committed last.
        ''' </summary>
        Public Sub CommitChanges()
            Dim Binding As IISAdsiBinding
            Dim PropertyName As String
            If _Bindings IsNot Nothing Then
                ' Flush the old Bindings
                Me.Site.Properties("ServerBindings").Clear()
                Me.Site.Properties("SecureBindings").Clear()

                For Each Binding In Me.Bindings
                    PropertyName = CStr(IIf(Binding.Protocol = "https", "SecureBindings", "ServerBindings"))
                    Me.Site.Properties(PropertyName).Add(Binding.MetabasePropertyRepresentation)
                Next
            End If

            If _ScriptMaps IsNot Nothing Then
                IISAdsiManager.SetScriptMapsForComponent(Me.Site, Me.ScriptMaps)
            End If

            If _Applications IsNot Nothing Then
                Dim Application As IISAdsiApplication
                For Each Application In _Applications.Values
                    Application.CommitChanges()
                Next
            End If

            Me.Site.CommitChanges()
        End Sub

        ''' <summary>
        ''' The longest FullPath that is a whole-segment ancestor wins, starting from
        ''' RootApplication. With applications "/app" and "/app/sub", the component "/app/sub/img"
        ''' resolves to "/app/sub", and "/apps" to the root.
        ''' </summary>
        Public Function FindClosestParentApplicationToComponent(ByVal ComponentFullPath As String) As IISAdsiApplication
            Dim Application As IISAdsiApplication = CType(Me.RootApplication, IISAdsiApplication)
            For Each App As IApplication In Me.Applications.Values
                If ComponentFullPath.StartsWith(App.FullPath & "/") And _
                        App.FullPath.Length() > Application.FullPath.Length() Then
                    Application = CType(App, IISAdsiApplication)
                End If
            Next

            Return Application
        End Function

        ''' <summary>
        ''' Returns Nothing when no enclosing application is found, or when that application finds
        ''' no enclosing virtual directory.
        ''' </summary>
        Public Function FindClosestParentVirtualDirectoryToComponent(ByVal ComponentFullPath As String) As IISAdsiVirtualDirectory
            Dim Application As IISAdsiApplication = Me.FindClosestParentApplicationToComponent(ComponentFullPath)
            Dim VirtualDirectory As IISAdsiVirtualDirectory = Nothing

            If Application IsNot Nothing Then
                VirtualDirectory = Application.FindClosestParentVirtualDirectoryToComponent(ComponentFullPath)
            End If

            Return VirtualDirectory
        End Function

        ''' <summary>
        ''' Cached applications and the site node are disposed only on the first call with disposing
        ''' True. After any call, disposedValue is True.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If _Applications IsNot Nothing Then
                        Dim App As IISAdsiApplication
                        For Each App In _Applications.Values
                            App.Dispose()
                        Next
                    End If

                    Me.Site.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' Do not change or add Overridable to these methods.
        ' Put cleanup code in Dispose(ByVal disposing As Boolean).
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Namespace
