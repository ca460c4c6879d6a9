' Stand-in for IIS 7's configuration API (Microsoft.Web.Administration), written from the calls
' that src/IIS7 makes. It works on <windir>/system32/inetsrv/config/applicationHost.config and the
' web.config files in the physical folders of its sites.
Imports System.IO
Imports System.Runtime.InteropServices

Public NotInheritable Class ServerManager
    Implements IDisposable

    Private ReadOnly _Configurations As New Dictionary(Of String, Configuration)
    Private ReadOnly _ApplicationHostFile As String = Path.Combine(Environment.GetEnvironmentVariable("windir"), "system32", "inetsrv", "config", "applicationHost.config")

    ''' <summary>
    ''' Only this machine, as "localhost" or by its name, can be reached.
    ''' </summary>
    Public Shared Function OpenRemote(ByVal ServerName As String) As ServerManager
        If Not (String.Equals(ServerName, "localhost", StringComparison.OrdinalIgnoreCase) OrElse _
                String.Equals(ServerName, Environment.MachineName, StringComparison.OrdinalIgnoreCase)) Then
            Throw New COMException("The RPC server is unavailable.", &H800706BA)
        End If
        Return New ServerManager
    End Function

    Public ReadOnly Property Sites() As SiteCollection
        Get
            Return New SiteCollection(Me, ApplicationHostSection("sites"))
        End Get
    End Property

    Public ReadOnly Property ApplicationPools() As ApplicationPoolCollection
        Get
            Return New ApplicationPoolCollection(ApplicationHostSection("applicationPools"))
        End Get
    End Property

    Private Function ApplicationHostSection(ByVal Name As String) As XElement
        Return GetApplicationHostConfiguration().GetSection("system.applicationHost/" & Name).Element
    End Function

    Public Function GetApplicationHostConfiguration() As Configuration
        Return Open(_ApplicationHostFile, Nothing)
    End Function

    ''' <summary>
    ''' The web.config of the physical folder that the virtual path maps to in that site.
    ''' </summary>
    Public Function GetWebConfiguration(ByVal SiteName As String, ByVal VirtualPath As String) As Configuration
        Return Open(Path.Combine(Sites(SiteName).MapPath(VirtualPath), "web.config"), (SiteName & VirtualPath).TrimEnd("/"c))
    End Function

    ''' <summary>
    ''' The configuration levels of a path such as "Site/app/dir", outermost first: the root of
    ''' applicationHost.config, its location for each prefix of the path ("Site", "Site/app", ...),
    ''' then the web.config of each prefix's physical folder from the site root down, each folder
    ''' once. An empty path has the root alone.
    ''' </summary>
    Friend Function Levels(ByVal LocationPath As String) As List(Of XElement)
        Dim Host As XElement = GetApplicationHostConfiguration().Root
        Dim Result As New List(Of XElement) From {Host}
        If String.IsNullOrEmpty(LocationPath) Then Return Result

        Dim Names() As String = LocationPath.Split("/"c)
        Dim VirtualPaths As List(Of String) = Enumerable.Range(0, Names.Length).Select(Function(N) "/" & String.Join("/", Names, 1, N)).ToList()
        For Each VirtualPath As String In VirtualPaths
            Dim Prefix As String = (Names(0) & VirtualPath).TrimEnd("/"c)
            Result.AddRange(Host.Elements("location").Where(Function(L) String.Equals(L.@path, Prefix, StringComparison.OrdinalIgnoreCase)))
        Next
        For Each VirtualPath As String In VirtualPaths
            Dim WebConfig As XElement = GetWebConfiguration(Names(0), VirtualPath).Root
            If Not Result.Contains(WebConfig) Then Result.Add(WebConfig)
        Next
        Return Result
    End Function

    Private Function Open(ByVal File As String, ByVal LocationPath As String) As Configuration
        Dim Result As Configuration = Nothing
        If Not _Configurations.TryGetValue(File, Result) Then
            Result = New Configuration(Me, File, LocationPath)

            _Configurations.Add(File, Result)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Saves every loaded file that changed; nothing is written before.
    ''' </summary>
    Public Sub CommitChanges()
        For Each Config As Configuration In _Configurations.Values
            Config.Save()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Configurations.Clear()
    End Sub

End Class
