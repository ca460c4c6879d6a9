Imports System.DirectoryServices
Imports System.Text.RegularExpressions
Imports System.Collections.Generic
Imports System.IO

Namespace IISAdsi
    Public MustInherit Class IISAdsiManager
        Inherits WebServerManagerBase

        ''' <summary>
        ''' Nothing until Sites is first read, and keyed by each site's Identifier, which is its
        ''' node name under W3SVC. AddSite and RemoveSite change it only after it has been loaded.
        ''' </summary>
        Private _Sites As Dictionary(Of String, IWebSite)
        ''' <summary>
        ''' Set only on the first read of IsapiFilters and not refreshed after that.
        ''' </summary>
        Private _IsapiFilters As List(Of IIsapiFilter)

        ''' <summary>
        ''' These bits match the third field of a ScriptMaps entry, as GetScriptMapsForComponent reads
        ''' it and SetScriptMapsForComponent writes it.
        ''' </summary>
        <Flags()> _
        Private Enum ScriptMapFlags
            None = 0
            Script = &H1
            CheckPathInfo = &H4
        End Enum

        ''' <summary>
        ''' The first read walks W3SVC's children and wraps only the IIsWebServer nodes, skipping
        ''' children of any other schema class. Each call returns a new dictionary over the same
        ''' site objects, so the sites are shared but the key set is not.
        ''' </summary>
        Public Overrides ReadOnly Property Sites() As System.Collections.Generic.Dictionary(Of String, IWebSite)
            Get

                If _Sites Is Nothing Then
                    _Sites = New Dictionary(Of String, IWebSite)

                    For Each SiteEntry As DirectoryEntry In WebService.Children
                        If SiteEntry.SchemaClassName = "IIsWebServer" Then
                            Dim Site As IISAdsiSite = CreateSite(Me, SiteEntry)
                            _Sites.Add(Site.Identifier, Site)
                        End If
                    Next
                End If

                Return New Dictionary(Of String, IWebSite)(_Sites)

            End Get
        End Property

        ''' <summary>
        ''' This is also the id AddSite starts from when W3SVC has no site yet.
        ''' </summary>
        Protected Overrides ReadOnly Property DefaultSiteId() As String
            Get
                Return "1"
            End Get
        End Property

        Public Overrides Function AddSite(ByVal Name As String, ByVal PhysicalPath As String, ByVal Protocol As String, ByVal Port As Integer, Optional ByVal IPAddress As String = "", Optional ByVal HostHeader As String = "") As IWebSite
            ' We are assuming the site does not exist. At this point we have no way to check unless
            ' we create the site and then set the name and then rebind after enumerating IIS
            If Not IO.Directory.Exists(PhysicalPath) Then
                ' CreateDirectory also creates any missing parent folders of PhysicalPath.
                IO.Directory.CreateDirectory(PhysicalPath)
            End If

            Dim IIsWebServerCompliantPath As String
            Dim MachineName As String = Me.TargetServer

            ' IIsWebServer compliant path, not ADSI! (because IIsWebServer is a superset of it!)
            IIsWebServerCompliantPath = "IIS://" & MachineName & "/W3SVC"
            ' This is a separate entry from WebService, and it is disposed before the method
            ' returns.
            Dim SiteRoot As New System.DirectoryServices.DirectoryEntry(IIsWebServerCompliantPath)

            ' Set the next ID
            Dim SiteId As Short = 1

            ' The new id is one past the highest existing id, not the first free one. With sites
            ' 1, 2 and 5 the new id is 6. Each child is disposed once its name has been read.
            For Each SiteEntry As DirectoryEntry In SiteRoot.Children
                ' Find the highest numbered web site
                If SiteEntry.SchemaClassName = "IIsWebServer" Then
                    ' A site whose node name is not numeric makes Convert.ToInt32 throw
                    ' FormatException.
                    Dim ID As Integer = Convert.ToInt32(SiteEntry.Name)
                    If ID >= SiteId Then
                        ' CShort throws OverflowException once ID + 1 passes 32767.
                        SiteId = CShort(ID + 1)
                    End If
                End If
                SiteEntry.Dispose()
            Next

            ' Create a new Web Server
            Dim WebSite As DirectoryEntry
            ' The ADSI Create call builds the node in memory only, and nothing exists in the
            ' metabase until SetInfo runs below.
            WebSite = CType(SiteRoot.Invoke("Create", "IISWebServer", SiteId), System.DirectoryServices.DirectoryEntry)

            ' Set all of the site parameters
            WebSite.Invoke("Put", "ServerComment", Name)
            WebSite.Invoke("Put", "KeyType", "IIsWebServer")

            ' Set the Port
            ' The format is IP:Port:HostHeader with the IP field left empty. Port 80 with no host
            ' header gives ":80:".
            WebSite.Invoke("Put", "ServerBindings", ":" & Port & ":" & HostHeader)
            ' 2 is the value ConvertMetabaseStateToRunningState reads as Started.
            WebSite.Invoke("Put", "ServerState", 2)
            WebSite.Invoke("Put", "FrontPageWeb", 1)
            WebSite.Invoke("Put", "DefaultDoc", "default.htm,default.asp,default.aspx")
            WebSite.Invoke("Put", "SecureBindings", ":443:")
            WebSite.Invoke("Put", "ServerSize", 1)

            ' Save this object
            WebSite.Invoke("SetInfo")

            'Setup the Virtual Directory
            Dim VirtualRoot As DirectoryEntry = WebSite.Children.Add("Root", "IISWebVirtualDir")
            VirtualRoot.Properties("AppIsolated")(0) = 2
            VirtualRoot.Properties("Path")(0) = PhysicalPath
            VirtualRoot.Properties("AccessFlags")(0) = 1 + 512
            VirtualRoot.Properties("FrontPageWeb")(0) = 1
            VirtualRoot.Properties("AppRoot")(0) = "LM/W3SVC/" & CInt(SiteId) & "/Root"
            VirtualRoot.Properties("AppFriendlyName")(0) = "Root"
            VirtualRoot.CommitChanges()

            WebSite.CommitChanges()
            SiteRoot.Dispose()

            ' The site is written, so a cache loaded now holds it; one loaded before takes it here.
            If _Sites Is Nothing Then
                ' Reading Sites loads the whole cache from the metabase, and the cache then
                ' already holds the new node. Adding the site here as well would throw on the
                ' duplicate key.
                Return Me.Sites(WebSite.Name)
            End If

            ' This branch runs only when the cache was loaded before the site was written, so the
            ' cache does not yet hold the new site.
            Dim Site As IISAdsiSite = CreateSite(Me, WebSite)
            _Sites.Add(Site.Identifier, Site)
            Return Site

        End Function

        ''' <summary>
        ''' The cache entry goes first, then the site's node under W3SVC, if there is one.
        ''' </summary>
        Public Overrides Sub RemoveSite(ByVal Identifier As String)
            RemoveCachedNode(_Sites, WebService, Identifier)
        End Sub

        ''' <summary>
        ''' Drops Name from the cache, if it is loaded, then removes Parent's child node of that
        ''' name, if there is one.
        ''' </summary>
        Protected Shared Sub RemoveCachedNode(Of T)(ByVal Cache As Dictionary(Of String, T), ByVal Parent As DirectoryEntry, ByVal Name As String)
            If Cache IsNot Nothing Then
                Cache.Remove(Name)
            End If

            Dim Node As DirectoryEntry = FindChild(Parent, Name)

            If Node IsNot Nothing Then
                Parent.Children.Remove(Node)
            End If
        End Sub

        ''' <summary>
        ''' Parent's child node of that name, or Nothing where there is none; ADSI's Find fails then.
        ''' </summary>
        Private Shared Function FindChild(ByVal Parent As DirectoryEntry, ByVal Name As String) As DirectoryEntry
            Try
                Return Parent.Children.Find(Name)
            Catch ex As Runtime.InteropServices.COMException When ex.ErrorCode = &H80070003
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Filters are read from the service node's own Filters child. Each call returns a copy of
        ''' the cached list.
        ''' </summary>
        Public Overrides ReadOnly Property IsapiFilters() As System.Collections.Generic.List(Of IIsapiFilter)
            Get
                If _IsapiFilters Is Nothing Then
                    _IsapiFilters = GetIsapiFiltersForComponent(WebService)
                End If

                Return New List(Of IIsapiFilter)(_IsapiFilters)
            End Get
        End Property

        ''' <summary>
        ''' Each call returns a new empty list, and nothing is read from the metabase.
        ''' </summary>
        Public Overrides ReadOnly Property IsapiCgiRestrictions() As System.Collections.Generic.List(Of IIsapiCgiRestriction)
            Get
                Return New List(Of IIsapiCgiRestriction)
            End Get
        End Property

        Public Overrides ReadOnly Property HandlerMappings() As System.Collections.Generic.List(Of IHandlerMapping)
            Get
                Return New List(Of IHandlerMapping)
            End Get
        End Property

        ''' <summary>
        ''' Only sites already loaded into the cache are committed. The service node is committed
        ''' after them.
        ''' </summary>
        Public Overrides Sub CommitChanges()
            If _Sites IsNot Nothing Then
                Dim Site As IISAdsiSite
                For Each Site In _Sites.Values
                    Site.CommitChanges()
                Next
            End If

            WebService.CommitChanges()

        End Sub

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The parameterless constructor keeps this default, and the other constructor overwrites
        ''' it after the initializer has run.
        ''' </summary>
        Protected _TargetServer As String = "localhost"

        Public Sub New(ByVal RemoteServerName As String)
            MyBase.New()
            _TargetServer = RemoteServerName
        End Sub

        Public Shared Function IsApplication(ByVal Directory As DirectoryEntry) As Boolean
            Dim IsApp As Boolean = False

            ' When AppRoot is absent the value is Nothing, and IsNullOrEmpty then gives False
            ' without any matching.
            Dim AppRoot As String = CType(Directory.Properties("AppRoot").Value, String)
            If Not String.IsNullOrEmpty(AppRoot) Then
                Dim ServicePathPattern As New Regex("/w3svc/(.*)$", RegexOptions.IgnoreCase)
                Dim AppRootMatch As Match = ServicePathPattern.Match(AppRoot)
                Dim PathMatch As Match = ServicePathPattern.Match(Directory.Path)

                If AppRootMatch.Success And PathMatch.Success Then
                    If String.Compare(AppRootMatch.Groups(1).Value, PathMatch.Groups(1).Value, True) = 0 Then
                        IsApp = True
                    End If
                End If
            End If

            Return IsApp

        End Function

        ''' <summary>
        ''' Maps the metabase's ServerState and AppPoolState (1 starting, 2 started, 3 stopping,
        ''' 4 stopped) to RunningState. Any other value, or none, is Unknown.
        ''' </summary>
        Public Shared Function ConvertMetabaseStateToRunningState(ByVal State As Object) As RunningState
            Select Case CInt(State)
                Case 1
                    Return RunningState.Starting
                Case 2
                    Return RunningState.Started
                Case 3
                    Return RunningState.Stopping
                Case 4
                    Return RunningState.Stopped
                Case Else
                    Return RunningState.Unknown
            End Select
        End Function

        Public Shared Function GetComponentPathRelativeToSiteFromAdsiPath(ByVal AdsiPath As String) As String
            Dim RelativePath As String = String.Empty
            Dim SitePathPattern As New Regex("/w3svc/\d+/root(.*)$", RegexOptions.IgnoreCase)
            Dim Match As Match

            Match = SitePathPattern.Match(AdsiPath)
            If Match.Success Then
                RelativePath = Match.Groups(1).Value
            End If

            If String.IsNullOrEmpty(RelativePath) Then
                RelativePath = "/"
            End If

            Return RelativePath
        End Function

        ''' <summary>
        ''' This is the first step of three. It resolves FullPath to its closest enclosing
        ''' application, then the next overload picks that application's closest virtual directory,
        ''' and the last overload adds the node.
        ''' </summary>
        Public Shared Function CreateVirtualDirectory(ByVal Site As IISAdsiSite, ByVal FullPath As String, ByVal PhysicalPath As String) As DirectoryEntry
            Dim Application As IISAdsiApplication = Site.FindClosestParentApplicationToComponent(FullPath)
            If Application Is Nothing Then
                Throw New Exception(String.Format("No application exists under which a virtual directory could be created at the path {0}", FullPath))
            End If

            Return CreateVirtualDirectory(Application, FullPath, PhysicalPath)
        End Function

        Public Shared Function CreateVirtualDirectory(ByVal Application As IISAdsiApplication, ByVal FullPath As String, ByVal PhysicalPath As String) As DirectoryEntry
            Dim VirtualDirectory As IISAdsiVirtualDirectory = Application.FindClosestParentVirtualDirectoryToComponent(FullPath)

            If VirtualDirectory Is Nothing Then
                Throw New Exception(String.Format("No virtual directory exists under which a virtual directory could be created at the path {0}", FullPath))
            End If

            ' The parent directory's full path is cut off the front to leave a relative path. With
            ' "/app/data" under "/app" this gives "/data", which becomes the child name "data".
            Dim Path As String = FullPath.Substring(VirtualDirectory.FullPath.Length)

            Return CreateVirtualDirectory(VirtualDirectory.VirtualDirectory, Path, PhysicalPath)
        End Function

        ''' <summary>
        ''' Throws if Parent already has a child with the derived name. Nothing here commits the new
        ''' node, so it and the values set below are written only when the returned entry is
        ''' committed.
        ''' </summary>
        Public Shared Function CreateVirtualDirectory(ByVal Parent As DirectoryEntry, ByVal Path As String, ByVal PhysicalPath As String) As DirectoryEntry
            Dim Exists As Boolean = False
            Dim VirtualDirectoryName As String = GetVirtualDirectoryNameFromPath(Path)

            For Each Child As DirectoryEntry In Parent.Children
                If Child.Name = VirtualDirectoryName Then
                    Exists = True
                    Exit For
                End If
            Next

            If Exists Then
                Throw New Exception(String.Format("Virtual directory {0} already exists under {1}.", VirtualDirectoryName, Parent.Path))
            End If

            ' The new node gets anonymous access, read and script access, no directory browsing,
            ' and the same default document list that AddSite gives a site.
            Dim VirtualDirectory As DirectoryEntry = Parent.Children.Add(VirtualDirectoryName, "IIsWebVirtualDir")
            VirtualDirectory.Properties("Path").Value = PhysicalPath

            VirtualDirectory.Properties("AuthAnonymous")(0) = True
            VirtualDirectory.Properties("EnableDirBrowsing")(0) = False
            ' 1 Read 
            VirtualDirectory.Properties("AccessRead")(0) = True
            VirtualDirectory.Properties("AccessExecute")(0) = False
            VirtualDirectory.Properties("AccessWrite")(0) = False
            VirtualDirectory.Properties("AccessScript")(0) = True
            VirtualDirectory.Properties("AuthNTLM")(0) = False
            VirtualDirectory.Properties("EnableDefaultDoc")(0) = True
            VirtualDirectory.Properties("AspEnableParentPaths")(0) = True
            VirtualDirectory.Properties("DefaultDoc")(0) = "default.htm,default.asp,default.aspx"
            VirtualDirectory.UsePropertyCache = True

            Return VirtualDirectory
        End Function

        ''' <summary>
        ''' Strips at most one leading slash. "/data" gives "data", "data" stays as it is, and "//x"
        ''' gives "/x".
        ''' </summary>
        Public Shared Function GetVirtualDirectoryNameFromPath(ByVal Path As String) As String
            Dim VirtualDirectoryName As String = Path
            If Path.StartsWith("/") Then
                VirtualDirectoryName = Path.Substring(1)
            End If

            Return VirtualDirectoryName
        End Function

        ''' <summary>
        ''' Wraps each child of Component's Filters node. A Component with no Filters child gives an
        ''' empty list rather than an error.
        ''' </summary>
        Public Shared Function GetIsapiFiltersForComponent(ByVal Component As DirectoryEntry) As List(Of IIsapiFilter)
            Dim Filters As New List(Of IIsapiFilter)
            Dim FiltersEntry As DirectoryEntry = FindChild(Component, "Filters")

            If FiltersEntry IsNot Nothing Then
                For Each FilterEntry As DirectoryEntry In FiltersEntry.Children
                    Dim Filter As New IISAdsiIsapiFilter(FilterEntry)
                    Filters.Add(Filter)
                Next
            End If

            Return Filters
        End Function

        ''' <summary>
        ''' Each entry is split on commas into extension, processor path, flags and then one or more
        ''' verbs, and entries with fewer than four fields are skipped. For example,
        ''' ".ext,C:\p\proc.dll,5,GET,POST" gives flags 5, which sets both Script and CheckPathInfo,
        ''' and the verbs GET and POST.
        ''' </summary>
        Public Shared Function GetScriptMapsForComponent(ByVal Component As DirectoryEntry) As List(Of ScriptMap)
            Dim ScriptMaps As New List(Of ScriptMap)
            Dim MetabaseValue As Object() = Component.Properties("ScriptMaps").Cast(Of Object)().ToArray()

            If MetabaseValue IsNot Nothing Then
                For Each ScriptMap As String In MetabaseValue
                    Dim ScriptMapTokens As String() = ScriptMap.Split(","c)

                    If ScriptMapTokens.Length >= 4 Then
                        Dim Flags As Integer
                        Dim CurrentToken As Integer
                        Dim Verb As String
                        Dim Map As ScriptMap

                        Map = New ScriptMap()
                        Map.Extension = ScriptMapTokens(0).Trim()
                        Map.ScriptProcessor = New FileInfo(ScriptMapTokens(1).Trim())
                        Flags = 0
                        ' When the flags field is not numeric, both flag properties keep the
                        ' values ScriptMap was created with.
                        If Integer.TryParse(ScriptMapTokens(2).Trim(), Flags) Then
                            Map.ExecuteWithScriptPermission = (Flags And ScriptMapFlags.Script) = ScriptMapFlags.Script
                            Map.CheckPathInfo = (Flags And ScriptMapFlags.CheckPathInfo) = ScriptMapFlags.CheckPathInfo
                        End If

                        For CurrentToken = 3 To ScriptMapTokens.Length - 1
                            Verb = ScriptMapTokens(CurrentToken).Trim()
                            Map.IncludedVerbs.Add(Verb)
                        Next

                        ScriptMaps.Add(Map)
                    End If
                Next
            End If

            Return ScriptMaps
        End Function

        ''' <summary>
        ''' Rebuilds every entry in the form extension,processor full path,flags,verbs and replaces
        ''' the whole property, so entries not in ScriptMaps are dropped. A map with
        ''' ExecuteWithScriptPermission and the verbs GET and HEAD is written as ".ext,&lt;full
        ''' path&gt;,1,GET,HEAD". The value reaches the metabase only when Component is committed.
        ''' </summary>
        Public Shared Sub SetScriptMapsForComponent(ByVal Component As DirectoryEntry, ByVal ScriptMaps As List(Of ScriptMap))
            Dim ScriptMapsStrings As New List(Of String)

            For Each ScriptMap As ScriptMap In ScriptMaps
                Dim Verbs As New Text.StringBuilder()
                Dim IsFirst As Boolean = True

                For Each Verb As String In ScriptMap.IncludedVerbs
                    If Not IsFirst Then
                        Verbs.Append(",")
                    End If

                    Verbs.Append(Verb)

                    IsFirst = False
                Next

                Dim Flags As Integer = 0
                If ScriptMap.ExecuteWithScriptPermission Then
                    Flags = Flags Or ScriptMapFlags.Script
                End If
                If ScriptMap.CheckPathInfo Then
                    Flags = Flags Or ScriptMapFlags.CheckPathInfo
                End If

                ' FullName turns a relative processor path into an absolute one, based on the
                ' current directory.
                Dim MetabaseValue As String = String.Format("{0},{1},{2},{3}", ScriptMap.Extension, ScriptMap.ScriptProcessor.FullName, Flags, Verbs)

                ScriptMapsStrings.Add(MetabaseValue)
            Next

            Component.Properties("ScriptMaps").Value = ScriptMapsStrings.ToArray()
        End Sub

        Protected _WebService As DirectoryEntry

        ''' <summary>
        ''' Created on first read and reused after that by Sites, RemoveSite, IsapiFilters and
        ''' CommitChanges. It is disposed in DisposeManagedState.
        ''' </summary>
        Public ReadOnly Property WebService() As DirectoryEntry
            Get
                If _WebService Is Nothing Then
                    _WebService = New DirectoryEntry(Me.AdsiWebServicePath)
                End If

                Return _WebService
            End Get
        End Property

        Public ReadOnly Property AdsiWebServicePath() As String
            Get
                Return String.Format("IIS://{0}/W3SVC", Me.TargetServer)
            End Get
        End Property

        Public ReadOnly Property TargetServer() As String
            Get
                Return _TargetServer
            End Get
        End Property

        ''' <summary>
        ''' Only sites that were loaded into the cache are disposed, and the service entry is
        ''' disposed after them.
        ''' </summary>
        Protected Overrides Sub DisposeManagedState()

            If _Sites IsNot Nothing Then
                Dim Site As IISAdsiSite
                For Each Site In _Sites.Values
                    Site.Dispose()
                Next
            End If

            WebService.Dispose()
        End Sub

        ''' <summary>
        ''' Called for each IIsWebServer node when Sites is first read, and by AddSite for a newly
        ''' written site when the cache is already loaded.
        ''' </summary>
        Protected MustOverride Function CreateSite(ByVal ServerManager As IISAdsiManager, ByVal Site As DirectoryEntry) As IISAdsiSite
    End Class

End Namespace
