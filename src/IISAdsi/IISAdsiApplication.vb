' Base class for an application node in the IIS metabase. Its virtual directories and script maps
' are loaded from the node's entry on first use and cached. Reads of the directories return a copy
' of the dictionary, while reads of the script maps return the live list, so maps are edited in
' place and directories only through Add and Remove. Removing a directory deletes its node at
' once. Script maps, directory changes and the entry's own properties wait for CommitChanges, and
' Dispose releases the loaded directories and the entry.
Imports System.Collections.Generic
Imports System.DirectoryServices

Namespace IISAdsi

    Public MustInherit Class IISAdsiApplication

        Inherits ApplicationBase

        Implements IDisposable

        Public Overrides ReadOnly Property Path() As String
            Get
                Return IISAdsiManager.GetComponentPathRelativeToSiteFromAdsiPath(Application.Path)
            End Get
        End Property

        Public MustOverride Overrides Property ApplicationPoolName() As String

#Region "  IVirtualDirectoryContainer  "

        Private _VirtualDirectories As Dictionary(Of String, IVirtualDirectory)

        ''' <summary>
        ''' Keyed by Path. The root directory, built on the application's own entry, goes in first,
        ''' followed by the nested directories. A copy is returned, so changes made to it by callers
        ''' leave the cache unchanged.
        ''' </summary>
        Public Overrides ReadOnly Property VirtualDirectories() As Dictionary(Of String, IVirtualDirectory)
            Get
                If _VirtualDirectories Is Nothing Then
                    _VirtualDirectories = New Dictionary(Of String, IVirtualDirectory)

                    Dim RootVirtualDirectory As New IISAdsiVirtualDirectory(Me, Application)

                    _VirtualDirectories.Add(RootVirtualDirectory.Path, RootVirtualDirectory)

                    ' Nested applications are skipped together with their subtrees, so their
                    ' directories never enter this application's cache.
                    FindVirtualDirectoriesFromDirectoryEntry(Application, _VirtualDirectories)
                End If

                Return New Dictionary(Of String, IVirtualDirectory)(_VirtualDirectories)
            End Get
        End Property

        ''' <summary>
        ''' Path is appended to FullPath with no separator added, e.g. FullPath "/app" and Path
        ''' "/img" give "/app/img". The new directory goes into the cache only if the cache is
        ''' already loaded; otherwise a later first load reads it from the metabase.
        ''' </summary>
        Public Overrides Function AddVirtualDirectory(ByVal Path As String, ByVal PhysicalPath As String) As IVirtualDirectory

            Dim NewEntry As DirectoryEntry = IISAdsiManager.CreateVirtualDirectory(Me, Me.FullPath & Path, PhysicalPath)

            Dim VirtualDirectory As New IISAdsiVirtualDirectory(Me, NewEntry)

            If _VirtualDirectories IsNot Nothing Then
                _VirtualDirectories.Add(VirtualDirectory.Path, VirtualDirectory)
            End If

            Return VirtualDirectory
        End Function

        Public Overrides Sub RemoveVirtualDirectory(ByVal Path As String)
            ' Reading the VirtualDirectories property loads the cache, so _VirtualDirectories is
            ' set for the loop below. An unknown path throws KeyNotFoundException here, before
            ' anything is removed.
            Dim VirtualDirectory As IISAdsiVirtualDirectory = DirectCast(VirtualDirectories(Path), IISAdsiVirtualDirectory)

            ' The directories and applications below it go with it, as its node's subtree does.
            For Each Key As String In _VirtualDirectories.Keys.Where(Function(K) K = Path OrElse K.StartsWith(Path & "/")).ToList()
                _VirtualDirectories.Remove(Key)
            Next
            ' Applications are removed from the site's cache by FullPath, while directories here
            ' are keyed by Path.
            SiteImplementation.RemoveApplicationsFromCache(VirtualDirectory.FullPath)

            ' A directory is never its own parent, as only whole-segment ancestors count.
            Dim ParentVirtualDirectoryEntry As DirectoryEntry = FindClosestParentVirtualDirectoryToComponent(VirtualDirectory.FullPath).VirtualDirectory

            ' Removing the child through its parent's Children takes effect in the metabase
            ' immediately, without CommitChanges.
            ParentVirtualDirectoryEntry.Children.Remove(VirtualDirectory.VirtualDirectory)

        End Sub

        ''' <summary>
        ''' The configuration edits the application's own entry. Its changes are written when that
        ''' entry is committed.
        ''' </summary>
        Public Overrides Sub ConfigureAuthenticationMethod(ByVal Configuration As AuthenticationMethodConfigurationBase)
            Configuration.Apply(Application)
        End Sub

#End Region

#Region "  IHttpHandlerContainer  "

        ''' <summary>
        ''' Applications on this server keep no handler mappings; each read returns a new empty
        ''' list.
        ''' </summary>
        Public Overrides ReadOnly Property HandlerMappings() As List(Of IHandlerMapping)
            Get
                Return New List(Of IHandlerMapping)
            End Get
        End Property


#End Region

#Region "  IScriptMapContainer  "

        Private _ScriptMaps As List(Of ScriptMap) = Nothing
        ''' <summary>
        ''' Returns the cached list itself, not a copy, so changes to the list or to its maps are
        ''' written by CommitChanges.
        ''' </summary>
        Public Overrides ReadOnly Property ScriptMaps() As List(Of ScriptMap)
            Get
                LoadScriptMaps()
                Return _ScriptMaps
            End Get
        End Property

        ''' <summary>
        ''' Loads only once. Add and Remove call this first, so they always work on the full list.
        ''' </summary>
        Private Sub LoadScriptMaps()
            If _ScriptMaps Is Nothing Then
                _ScriptMaps = IISAdsiManager.GetScriptMapsForComponent(Application)
            End If
        End Sub

        Public Overrides Sub AddScriptMap(ByVal ScriptMap As ScriptMap)
            LoadScriptMaps()
            _ScriptMaps.Add(ScriptMap)
        End Sub

        Public Overrides Sub RemoveScriptMap(ByVal ScriptMap As ScriptMap)
            LoadScriptMaps()
            ' Uses the list's own equality and removes the first map that equals the argument. If
            ' no map matches, nothing changes.
            _ScriptMaps.Remove(ScriptMap)
        End Sub

#End Region

#Region "  IRequestLimitsContainer  "

        ''' <summary>
        ''' Reads always return 0 for applications on this server.
        ''' </summary>
        Public Overrides Property RequestContentLengthLimit() As Long
            Get
                Return 0
            End Get
            Set(ByVal value As Long)

            End Set
        End Property


#End Region

        ''' <summary>
        ''' Walks child entries depth-first. Each IIsWebVirtualDir that is not an application is
        ''' added, and the walk then descends into it. Children of any other schema class are not
        ''' searched.
        ''' </summary>
        Private Sub FindVirtualDirectoriesFromDirectoryEntry(ByVal Component As DirectoryEntry, ByVal VirtualDirectories As Dictionary(Of String, IVirtualDirectory))
            For Each ChildEntry As DirectoryEntry In Component.Children
                If (ChildEntry.SchemaClassName = "IIsWebVirtualDir") Then
                    If (Not IISAdsiManager.IsApplication(ChildEntry)) Then
                        Dim VirtualDirectory As New IISAdsiVirtualDirectory(Me, ChildEntry)
                        VirtualDirectories.Add(VirtualDirectory.Path, VirtualDirectory)

                        FindVirtualDirectoriesFromDirectoryEntry(ChildEntry, VirtualDirectories)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns the virtual directory with the longest FullPath that is a whole-segment ancestor
        ''' of the given path, or the root if none is longer. For "/a/b/c" with "/a" and "/a/b"
        ''' present, the result is "/a/b"; for "/ab" it is the root.
        ''' </summary>
        Public Function FindClosestParentVirtualDirectoryToComponent(ByVal ComponentFullPath As String) As IISAdsiVirtualDirectory
            Dim Result As IISAdsiVirtualDirectory = DirectCast(Me.RootVirtualDirectory, IISAdsiVirtualDirectory)

            For Each VirtualDirectory As IVirtualDirectory In Me.VirtualDirectories.Values
                ' The length test keeps the deepest match whatever the order of the dictionary.
                If (ComponentFullPath.StartsWith(VirtualDirectory.FullPath & "/") And VirtualDirectory.FullPath.Length > Result.FullPath.Length) Then
                    Result = DirectCast(VirtualDirectory, IISAdsiVirtualDirectory)
                End If
            Next

            Return Result
        End Function

        Private _Application As DirectoryEntry

        Public Sub New(ByVal Site As IISAdsiSite, ByVal Application As DirectoryEntry)
            MyBase.New(Site)
            _Application = Application
        End Sub

        Public ReadOnly Property SiteImplementation() As IISAdsiSite
            Get
                Return DirectCast(Me.Site, IISAdsiSite)
            End Get
        End Property

        Public ReadOnly Property Application() As DirectoryEntry
            Get
                Return _Application
            End Get
        End Property

        Public ReadOnly Property AppFriendlyName() As String
            Get
                Return Application.Properties("AppFriendlyName").Value
            End Get
        End Property

        ''' <summary>
        ''' Script maps and directories are written only if they were loaded. The application's
        ''' entry is committed last.
        ''' </summary>
        Public Sub CommitChanges()
            If _ScriptMaps IsNot Nothing Then
                IISAdsiManager.SetScriptMapsForComponent(Application, ScriptMaps)
            End If

            If _VirtualDirectories IsNot Nothing Then
                For Each VirtualDirectory As IISAdsiVirtualDirectory In _VirtualDirectories.Values
                    VirtualDirectory.CommitChanges()
                Next
            End If

            Application.CommitChanges()
        End Sub

        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' A second call does nothing. Loaded directories are disposed before the application's
            ' entry.
            If Not Me.disposedValue Then
                If disposing Then
                    ' Dispose of Child Virtual Directories
                    If _VirtualDirectories IsNot Nothing Then
                        For Each VirtualDirectory As IISAdsiVirtualDirectory In _VirtualDirectories.Values
                            VirtualDirectory.Dispose()
                        Next
                    End If
                    Application.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Namespace
