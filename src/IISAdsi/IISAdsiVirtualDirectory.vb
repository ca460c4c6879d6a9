' Virtual directory backed by a directory-service entry, whose path, physical path, authentication
' and script maps are read from and written to that entry. Script maps load once on first use and
' are edited in memory. CommitChanges writes them back only if they were loaded, then commits the
' entry. The object owns the entry passed to its constructor and disposes it.
Imports System.DirectoryServices

Namespace IISAdsi
Public Class IISAdsiVirtualDirectory
    Inherits VirtualDirectoryBase
    Implements IDisposable

    Private _ScriptMaps As List(Of ScriptMap) = Nothing
    Private _VirtualDirectory As DirectoryEntry

    Private disposedValue As Boolean = False        ' To detect redundant calls

    Public Overrides ReadOnly Property Path() As String
        Get
            Dim ComponentPath As String = IISAdsiManager.GetComponentPathRelativeToSiteFromAdsiPath(VirtualDirectory.Path)

            ' Example: app "/app", entry "/app/images" gives "/images"; entry "/app" itself gives
            ' "/". Under the root application "/", entry "/images" gives "/images".
            If ComponentPath = ApplicationImplementation.Path Then
                ' Assigning to the property name sets the getter's return value.
                Path = "/"
            Else
                Path = ComponentPath.Substring(ApplicationImplementation.Path.TrimEnd("/"c).Length)
            End If
        End Get
    End Property

    Public Overrides Property PhysicalPath() As String
        Get
            Return CStr(VirtualDirectory.Properties("Path").Value)
        End Get
        Set(ByVal value As String)
            ' The new value stays in the entry's property cache until CommitChanges commits it.
            VirtualDirectory.Properties("Path").Value = value
        End Set
    End Property

    Public Overrides Sub ConfigureAuthenticationMethod(ByVal Configuration As AuthenticationMethodConfigurationBase)
        Configuration.Apply(VirtualDirectory)
    End Sub

    Public Overrides ReadOnly Property HandlerMappings() As List(Of IHandlerMapping)
        Get
            ' A new empty list is returned on each call, so items added to it are not kept.
            Return New List(Of IHandlerMapping)
        End Get
    End Property

    Public Overrides ReadOnly Property ScriptMaps() As List(Of ScriptMap)
        Get
            LoadScriptMaps()
            Return _ScriptMaps
        End Get
    End Property

    ''' <summary>
    ''' Loads at most once, so later calls and every script map member share the same cached list.
    ''' </summary>
    Private Sub LoadScriptMaps()
        If _ScriptMaps Is Nothing Then
            _ScriptMaps = IISAdsiManager.GetScriptMapsForComponent(VirtualDirectory)
        End If
    End Sub

    Public Overrides Sub AddScriptMap(ByVal ScriptMap As ScriptMap)
        LoadScriptMaps()

        _ScriptMaps.Add(ScriptMap)
    End Sub

    Public Overrides Sub RemoveScriptMap(ByVal ScriptMap As ScriptMap)
        LoadScriptMaps()

        ' List.Remove uses ScriptMap.Equals, so the first map that is equal by value is removed,
        ' not only the same instance.
        _ScriptMaps.Remove(ScriptMap)
    End Sub

    Public Overrides Property RequestContentLengthLimit() As Long
        Get
            Return 0
        End Get
        Set(ByVal value As Long)
        End Set
    End Property

    Public Sub New(ByVal Application As IISAdsiApplication, ByVal VirtualDirectory As DirectoryEntry)
        MyBase.New(Application)

        _VirtualDirectory = VirtualDirectory
    End Sub

    Public ReadOnly Property VirtualDirectory() As DirectoryEntry
        Get
            Return _VirtualDirectory
        End Get
    End Property

    Public ReadOnly Property ApplicationImplementation() As IISAdsiApplication
        Get
            ' The cast holds because the constructor accepts only an IISAdsiApplication.
            Return CType(Application, IISAdsiApplication)
        End Get
    End Property

    Public Sub CommitChanges()
        ' Skipping the write when the maps were never loaded leaves the entry's stored script maps
        ' untouched.
        If _ScriptMaps IsNot Nothing Then
            IISAdsiManager.SetScriptMapsForComponent(VirtualDirectory, ScriptMaps)
        End If

        VirtualDirectory.CommitChanges()
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flag makes a second Dispose do nothing, so the entry is disposed at most once.
        If Not Me.disposedValue Then
            If disposing Then
                VirtualDirectory.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
End Namespace
