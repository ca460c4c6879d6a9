Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Lists a web server's sites and pools, adds a site with an application in a new pool and a
''' virtual directory, and reads them back. Usage: Example.exe IIS7|IIS6 &lt;sample machine folder&gt;
''' </summary>
Module Program

    Sub Main(ByVal Args() As String)
        ' The stand-ins work on a temporary copy of the sample machine, with the chosen IIS
        ' "installed" in its registry.
        Dim Machine As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        ' Args(1) is read here before Args(0), so running with fewer than two arguments throws
        ' IndexOutOfRangeException at this line. Copying into a fresh random folder under the temp
        ' path keeps the sample folder itself unchanged by later writes.
        FileIO.FileSystem.CopyDirectory(Args(1), Machine)
        Environment.SetEnvironmentVariable("windir", Path.Combine(Machine, "Windows"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Machine, "Registry"))
        Environment.CurrentDirectory = Machine
        ' The comparison is case-sensitive, so only "IIS6" gives 6. For example, "iis6" or "IIS5"
        ' both give 7.
        Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\InetStp", "MajorVersion", If(Args(0) = "IIS6", 6, 7))

        Dim Factory As IWebServerManagerFactory = WebServerManagement.GetManagerFactory()

        ' The first manager only lists and adds. Its Using block ends after CommitChanges, and a
        ' second manager then reads the result.
        Using Manager As IWebServerManager = Factory.InstantiateManager()
            For Each Site As IWebSite In Manager.Sites.Values
                Show(Site)
            Next
            For Each Pool As IApplicationPool In Manager.ApplicationPools.Values
                Console.WriteLine("Pool {0}: {1}, runtime {2}", Pool.Name, Pool.State, Pool.ManagedRuntimeVersion)
            Next

            Dim NewSite As IWebSite = Manager.AddSite("Example", "inetpub/example", "http", 8081, "", "example.local")
            Dim NewPool As IApplicationPool = Manager.AddApplicationPool("ExamplePool")
            Dim NewApplication As IApplication = NewSite.AddApplication("/app", "inetpub/example-app")
            ' The application is tied to its pool through the pool's name.
            NewApplication.ApplicationPoolName = NewPool.Name
            NewApplication.AddVirtualDirectory("/files", "inetpub/example-files")
            Manager.CommitChanges()
        End Using

        ' The new manager comes from the same factory and is made after the first manager
        ' committed and was disposed.
        Using Manager As IWebServerManager = Factory.InstantiateManager()
            Console.WriteLine("Read back by a new manager:")
            Show(Manager.GetArbitrarySiteByName("Example"))
        End Using
    End Sub

    ''' <summary>
    ''' Prints bindings indented by two spaces under the site, and each application's virtual
    ''' directories indented by four spaces under that application.
    ''' </summary>
    Private Sub Show(ByVal Site As IWebSite)
        Console.WriteLine("Site {0} ({1}): {2}", Site.Name, Site.Identifier, Site.State)
        For Each Binding As IBinding In Site.Bindings
            Console.WriteLine("  binding {0} {1} host '{2}'", Binding.Protocol, Binding.EndPoint, Binding.Host)
        Next
        For Each Application As IApplication In Site.Applications.Values
            Console.WriteLine("  application {0} in pool {1}", Application.Path, Application.ApplicationPoolName)
            For Each Directory As IVirtualDirectory In Application.VirtualDirectories.Values
                Console.WriteLine("    virtual directory {0} at {1}", Directory.Path, Directory.PhysicalPath)
            Next
        Next
    End Sub

End Module
