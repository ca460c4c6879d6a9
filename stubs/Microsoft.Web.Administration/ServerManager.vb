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
        Return Open(_ApplicationHostFile)
    End Function

    ''' <summary>
    ''' The web.config of the physical folder that the virtual path maps to in that site.
    ''' </summary>
    Public Function GetWebConfiguration(ByVal SiteName As String, ByVal VirtualPath As String) As Configuration
        Return Open(Path.Combine(Sites(SiteName).MapPath(VirtualPath), "web.config"))
    End Function

    Private Function Open(ByVal File As String) As Configuration
        Dim Result As Configuration = Nothing
        If Not _Configurations.TryGetValue(File, Result) Then
            Result = New Configuration(File)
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
