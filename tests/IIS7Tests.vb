Imports System.IO
Imports System.Runtime.InteropServices
Imports CylaTia.Administration.Web.Servers.IIS7
Imports CylaTia.Administration.Web.Servers.WebServerManagement

''' <summary>
''' The jobs on IIS 7, through WebServerManagement on a copy of the sample machine; results are read
''' back through a new manager or from the files that the stand-in wrote.
''' </summary>
Public Class IIS7Tests

    ''' <summary>
    ''' Four arbitrary bytes given to the https bindings in J5 and compared, after a reopen, with
    ''' the hash the written binding gives back.
    ''' </summary>
    Private Shared ReadOnly Hash As Byte() = {&H3A, &H7F, &H19, &HC2}

    ''' <summary>
    ''' Reads the sample machine's applicationHost.config, the same relative path that J4 combines
    ''' with SampleMachine.Root. It returns the one location element whose path matches exactly and
    ''' case-sensitively. Single fails the test when that location is missing or was written twice.
    ''' </summary>
    Private Shared Function Location(ByVal Path As String) As XElement
        Return ReadFile("Windows/system32/inetsrv/config/applicationHost.config").Root.Elements("location").Single(Function(E) E.@path = Path)
    End Function

    ''' <summary>
    ''' Changes made through a remote manager must reach the file on commit. Opening by machine name
    ''' works, any other server name throws the COMException that ServerManager.OpenRemote raises.
    ''' </summary>
    <Fact>
    Public Sub J2_OpensLocallyAndByServerNameCommitsAndDisposes()
        SampleMachine.Install(7)
        Dim Factory As IWebServerManagerFactory = GetManagerFactory()

        Dim Remote As IWebServerManager = Factory.OpenRemoteManager("localhost")
        Remote.ApplicationPools("ShopPool").ManagedRuntimeVersion = "v2.0"
        Remote.CommitChanges()
        Remote.Dispose()
        ' A second Dispose must not throw; at the ServerManager level it only clears the already
        ' empty cache.
        Remote.Dispose()

        Using Local As IWebServerManager = Factory.InstantiateManager()
            ' Read through a new manager, whose file cache starts empty, so the value must come
            ' from the committed file.
            Assert.Equal("v2.0", Local.ApplicationPools("ShopPool").ManagedRuntimeVersion)
        End Using
        Using ByName As IWebServerManager = Factory.OpenRemoteManager(Environment.MachineName)
            ' The sample has two sites, Default Web Site and Intranet, as J3 lists.
            Assert.Equal(2, ByName.Sites.Count)
        End Using
        Assert.Throws(Of COMException)(Function() Factory.OpenRemoteManager("elsewhere"))
    End Sub

    <Fact>
    Public Sub J3_ListsAndFindsSitesAndReadsTheirState()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(7)
            ' Keys come in the order the sites stand in the file.
            Assert.Equal({"Default Web Site", "Intranet"}, Manager.Sites.Keys)
            ' DefaultSite must give back the very wrapper that Sites holds, not an equal copy.
            Assert.Same(Manager.Sites("Default Web Site"), Manager.DefaultSite)
            ' Started here and Stopped for Intranet follow the sample's serverAutoStart values,
            ' which Site.State reads.
            Assert.Equal(RunningState.Started, Manager.DefaultSite.State)

            Dim Intranet As IWebSite = Manager.GetArbitrarySiteByName("Intranet")
            Assert.Equal("Intranet", Intranet.Name)
            Assert.Equal("Intranet", Intranet.Identifier)
            Assert.Equal("Intranet", Intranet.FullPath)
            Assert.Equal(RunningState.Stopped, Intranet.State)
            ' Site lookup by name is case-sensitive, and a miss gives Nothing rather than an
            ' exception.
            Assert.Null(Manager.GetArbitrarySiteByName("intranet"))
        End Using
    End Sub

    <Fact>
    Public Sub J4_AddsAndRemovesSites()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(7)
            Dim HostFile As String = Path.Combine(SampleMachine.Root, "Windows/system32/inetsrv/config/applicationHost.config")
            Dim Before As String = File.ReadAllText(HostFile)
            ' A duplicate site name throws a COMException, as RefuseDuplicate does for the
            ' collection.
            Assert.Throws(Of COMException)(Function() Manager.AddSite("Intranet", "inetpub/intranet2", "http", 8082))
            Manager.CommitChanges()
            ' CommitChanges saves only changed files, so identical text shows the failed add left
            ' no partial site behind.
            Assert.Equal(Before, File.ReadAllText(HostFile))
            Assert.Equal(2, Manager.Sites.Count)
            ' An empty address and a host header; J4 later reads back port 8081 and host
            ' shop.local from this binding.
            Manager.AddSite("Shop", "inetpub/shop2", "http", 8081, "", "shop.local")
            Manager.AddSite("Blog", "inetpub/blog", "https", 8443, "127.0.0.1")
            Manager.RemoveSite("Intranet")
            ' New sites are appended after the existing ones, and removing Intranet keeps the
            ' others in order.
            Assert.Equal({"Default Web Site", "Shop", "Blog"}, Manager.Sites.Keys)
            Manager.CommitChanges()
        End Using

        Using Manager As IWebServerManager = Reopen()
            Assert.Equal({"Default Web Site", "Shop", "Blog"}, Manager.Sites.Keys)
            Dim Shop As IBinding = Manager.Sites("Shop").Bindings.Single()
            Assert.Equal({"http", "8081", "shop.local"}, {Shop.Protocol, Shop.Port.ToString(), Shop.Host})
            Dim Blog As IWebSite = Manager.Sites("Blog")
            Assert.Equal("127.0.0.1", Blog.Bindings.Single().IPAddress)
            ' The root virtual directory reports its relative physical path combined with
            ' SampleMachine.Root.
            Assert.Equal(Path.Combine(SampleMachine.Root, "inetpub/blog"), Blog.RootApplication.RootVirtualDirectory.PhysicalPath)
        End Using
    End Sub

    <Fact>
    Public Sub J5_AddsChangesAndRemovesBindings()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(7)
            Dim Site As IWebSite = Manager.Sites("Intranet")
            ' Intranet starts without https, so HasHttpsBinding turns True only through the
            ' bindings added below.
            Assert.False(Site.HasHttpsBinding)
            Site.AddBinding("http", 8090, "127.0.0.1", "wiki").BindsToAllAvailableIPAddresses = False
            ' The IPv6 address is given in brackets, as in bindingInformation.
            Dim V6 As IBinding = Site.AddBinding("http", 8095, "[::1]", "v6")
            V6.Port = 8096
            ' Set without brackets, yet the last assertion expects "[::2]:8096:v6" in the file, so
            ' brackets are added when the information is rebuilt.
            V6.IPAddress = "::2"
            Site.AddBinding("*:443:intranet", Hash, "MY")
            Site.AddBinding("*:8443:secure", Hash, "WebHosting", 1)
            ' Removes the sample's net.tcp binding, which has no EndPoint and so is found here by
            ' protocol only.
            Site.RemoveBinding(Site.Bindings.Single(Function(B) B.Protocol = "net.tcp"))
            ' Protocol and port alone find the sample's 8080 binding, although it also has an
            ' address and a host.
            Dim Old As IBinding = Site.GetHttpBinding("http", 8080)
            Old.Port = 8088
            Old.Host = "intranet2"
            Old.BindsToAllAvailableIPAddresses = True
            Manager.CommitChanges()
        End Using

        Using Manager As IWebServerManager = Reopen()
            Dim Site As IWebSite = Manager.Sites("Intranet")
            ' The sample's two bindings (http on 8080 and net.tcp) plus four added, minus the
            ' net.tcp removed, give 5.
            Assert.Equal(5, Site.Bindings.Count)
            ' Looked up with the unbracketed address that was set.
            Assert.NotNull(Site.GetHttpBinding("http", 8096, "::2", "v6"))
            Assert.True(Site.HasHttpsBinding)
            Dim Https As IBinding = Site.GetArbitraryHttpsBinding()
            ' The test expects the first https binding in file order, the one on 443 added before
            ' 8443.
            Assert.Equal(443, Https.Port)
            Assert.Equal(Hash, Https.CertificateHash)
            Assert.Equal("MY", Https.CertificateStoreName)
            ' The named argument skips the address, so the "*" address of the 8443 binding does
            ' not have to be matched.
            Assert.Equal("WebHosting", Site.GetHttpBinding("https", 8443, HostHeader:="secure").CertificateStoreName)
            Assert.NotNull(Site.GetHttpBinding("http", 8090, "127.0.0.1", "wiki"))
            Dim Changed As IBinding = Site.GetHttpBinding("http", 8088, "", "intranet2")
            Assert.True(Changed.BindsToAllAvailableIPAddresses)
        End Using
        Dim Sites As XElement = ReadFile("Windows/system32/inetsrv/config/applicationHost.config").Root.<system.applicationHost>.<sites>.Single()
        ' Reads the raw file to see the bracketed form that the reopened manager hides.
        Assert.Contains("[::2]:8096:v6", Sites...<binding>.Select(Function(B) B.@bindingInformation))
    End Sub

    <Fact>
    Public Sub J6_RequiresSsl()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(7)
            ' RequireSSL is set on one site and cleared on the other, and both values are read
            ' back after a reopen.
            Manager.DefaultSite.RequireSSL = True
            Manager.Sites("Intranet").RequireSSL = False
            Manager.CommitChanges()
        End Using

        Using Manager As IWebServerManager = Reopen()
            Assert.True(Manager.DefaultSite.RequireSSL)
            Assert.False(Manager.Sites("Intranet").RequireSSL)
        End Using
        ' The flag goes to the site's location element in applicationHost.config, not to the
        ' site's web.config.
        Assert.Equal("Ssl", Location("Default Web Site").<system.webServer>.<security>.<access>.@sslFlags)

        ' With other flags beside it, as IIS Manager writes them.
        Using Admin As New Microsoft.Web.Administration.ServerManager()
            Admin.GetApplicationHostConfiguration().GetSection("system.webServer/security/access", "Intranet")("sslFlags") = "Ssl, SslNegotiateCert"
            Admin.CommitChanges()
        End Using
        Using Manager As IWebServerManager = Reopen()
            Assert.True(Manager.Sites("Intranet").RequireSSL)
        End Using
    End Sub

    <Fact>
    Public Sub J7_AddsAndRemovesApplications()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(7)
            Dim Site As IWebSite = Manager.DefaultSite
            ' The sample's default site has the root application and /shop.
            Assert.Equal({"/", "/shop"}, Site.Applications.Keys)
            Site.AddApplication("/blog", "inetpub/blog").ApplicationPoolName = "ShopPool"
            Site.AddApplication("/wiki", "inetpub/wiki")
            ' Adding the same application path twice throws a COMException from RefuseDuplicate.
            Assert.Throws(Of COMException)(Function() Site.AddApplication("/wiki", "inetpub/wiki2"))
            Site.RemoveApplication("/shop")
            Manager.CommitChanges()
        End Using

        Using Manager As IWebServerManager = Reopen()
            Dim Site As IWebSite = Manager.DefaultSite
            Assert.Equal({"/", "/blog", "/wiki"}, Site.Applications.Keys)
            ' Neither the root application nor /wiki sets a pool; both read DefaultAppPool through
            ' the applicationDefaults element that Application falls back on.
            Assert.Equal("DefaultAppPool", Site.RootApplication.ApplicationPoolName)
            ' Application keys match without regard to case, unlike site names in J3.
            Assert.Equal("ShopPool", Site.Applications("/BLOG").ApplicationPoolName)
            Assert.Equal("DefaultAppPool", Site.Applications("/wiki").ApplicationPoolName)
            ' FullPath is the site name followed by the application path.
            Assert.Equal("Default Web Site/wiki", Site.Applications("/wiki").FullPath)
        End Using
    End Sub

    <Fact>
    Public Sub J8_AddsChangesAndRemovesVirtualDirectories()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(7)
            Dim Shop As IApplication = Manager.DefaultSite.Applications("/shop")
            ' The sample's /shop has its root virtual directory and /images.
            Assert.Equal({"/", "/images"}, Shop.VirtualDirectories.Keys)
            Shop.AddVirtualDirectory("/css", "inetpub/css")
            Shop.AddVirtualDirectory("/js", "inetpub/js")
            Assert.Throws(Of COMException)(Function() Shop.AddVirtualDirectory("/js", "inetpub/js2"))
            Shop.RemoveVirtualDirectory("/images")
            ' The root virtual directory is kept, so only its folder changes.
            Shop.RootVirtualDirectory.PhysicalPath = "inetpub/shop2"
            Manager.CommitChanges()
        End Using

        Using Manager As IWebServerManager = Reopen()
            Dim Shop As IApplication = Manager.DefaultSite.Applications("/shop")
            Assert.Equal({"/", "/css", "/js"}, Shop.VirtualDirectories.Keys)
            Assert.Equal(Path.Combine(SampleMachine.Root, "inetpub/shop2"), Shop.RootVirtualDirectory.PhysicalPath)
            ' A non-root virtual directory keeps the relative path as written, unlike the root one
            ' checked just above.
            Assert.Equal("inetpub/css", Shop.VirtualDirectories("/css").PhysicalPath)
            ' FullPath joins the site name, application path and virtual directory path.
            Assert.Equal("Default Web Site/shop/css", Shop.VirtualDirectories("/css").FullPath)
        End Using
    End Sub

    <Fact>
    Public Sub J9_AddsConfiguresAndRemovesApplicationPools()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(7)
            ' The sample sets 32-bit mode on ShopPool; a new pool reads False, as BlogPool does
            ' after the reopen.
            Assert.True(Manager.ApplicationPools("ShopPool").Enable32BitMode)
            ' A pool name that already exists throws a COMException.
            Assert.Throws(Of COMException)(Function() Manager.AddApplicationPool("ShopPool"))
            Dim Blog As IApplicationPool = Manager.AddApplicationPool("BlogPool")
            Blog.ManagedRuntimeVersion = "v4.0"
            Blog.ManagedPipelineMode = ManagedPipelineMode.Classic
            Blog.ProcessModel.IdentityType = ApplicationPoolProcessModelIdentityType.SpecificUser
            Blog.ProcessModel.UserName = "blog"
            Blog.ProcessModel.Password = "secret"
            Manager.AddApplicationPool("WikiPool")
            Manager.RemoveApplicationPool("ShopPool")
            Manager.CommitChanges()
        End Using

        Using Manager As IWebServerManager = Reopen()
            Assert.Equal({"DefaultAppPool", "BlogPool", "WikiPool"}, Manager.ApplicationPools.Keys)
            Dim Blog As IApplicationPool = Manager.ApplicationPools("BlogPool")
            Assert.Equal("v4.0", Blog.ManagedRuntimeVersion)
            Assert.Equal(ManagedPipelineMode.Classic, Blog.ManagedPipelineMode)
            Assert.False(Blog.Enable32BitMode)
            Assert.Equal(ApplicationPoolProcessModelIdentityType.SpecificUser, Blog.ProcessModel.IdentityType)
            Assert.Equal({"blog", "secret"}, {Blog.ProcessModel.UserName, Blog.ProcessModel.Password})
            ' WikiPool was added with no settings, so Integrated and v4.0 are the values a new
            ' pool reads.
            Assert.Equal(ManagedPipelineMode.Integrated, Manager.ApplicationPools("WikiPool").ManagedPipelineMode)
            Assert.Equal("v4.0", Manager.ApplicationPools("WikiPool").ManagedRuntimeVersion)
        End Using
    End Sub

    <Fact>
    Public Sub J10_StartsShutsDownAndRecyclesPools()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(7)
            Dim Pool As IApplicationPool = Manager.ApplicationPools("ShopPool")
            ' ShopPool starts stopped in the sample. Each call below returns the state it leaves,
            ' and Recycle on a stopped pool starts it.
            Assert.Equal(RunningState.Stopped, Pool.State)
            Assert.Equal(RunningState.Started, Pool.Recycle())
            Assert.Equal(RunningState.Started, Pool.State)
            Assert.Equal(RunningState.Stopped, Pool.Shutdown())
            Assert.Equal(RunningState.Started, Pool.Start())
            Assert.Equal(RunningState.Started, Pool.Recycle())
            ' Shut down without a commit; the nested manager must still see it.
            Manager.ApplicationPools("DefaultAppPool").Shutdown()

            ' The running server keeps the states; a new manager sees them without a commit.
            Using Other As IWebServerManager = Reopen()
                ' Opened while the first manager is still alive, so both run at once.
                Assert.Equal(RunningState.Started, Other.ApplicationPools("ShopPool").State)
                Assert.Equal(RunningState.Stopped, Other.ApplicationPools("DefaultAppPool").State)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub J11_ConfiguresAuthenticationOnSitesApplicationsAndVirtualDirectories()
        ' Uses the factory itself, which AuthenticationMethodsConfiguration and
        ' CreateAuthenticationMethodConfiguration both need.
        SampleMachine.Install(7)
        Dim Factory As IWebServerManagerFactory = GetManagerFactory()
        Using Manager As IWebServerManager = Factory.InstantiateManager()
            ' Basic is left at its default in this set; it is still written, as enabled false, for
            ' the site.
            Dim Methods As New AuthenticationMethodsConfiguration(Factory)
            Methods.AnonymousAuthentication.Enabled = True
            Methods.AnonymousAuthentication.UserName = "guest"
            Methods.WindowsAuthentication.Enabled = True
            Manager.DefaultSite.ConfigureAuthenticationMethods(Methods)

            Dim Basic As AuthenticationMethodConfigurationBase = Factory.CreateAuthenticationMethodConfiguration(AuthenticationMethod.Basic)
            Basic.Enabled = True
            Dim Shop As IApplication = Manager.DefaultSite.Applications("/shop")
            Shop.ConfigureAuthenticationMethod(Basic)
            ' Only anonymous authentication, with its user name, goes to the images directory's
            ' own location path.
            Shop.VirtualDirectories("/images").ConfigureAuthenticationMethod(Methods.AnonymousAuthentication)
            Manager.CommitChanges()
        End Using

        ' Authentication settings go to location elements in applicationHost.config, while J16's
        ' footers go to web.config files.
        Dim Site = Location("Default Web Site").<system.webServer>.<security>.<authentication>
        Assert.Equal("true", Site.<anonymousAuthentication>.@enabled)
        Assert.Equal("guest", Site.<anonymousAuthentication>.@username)
        Assert.Equal("true", Site.<windowsAuthentication>.@enabled)
        Assert.Equal("false", Site.<basicAuthentication>.@enabled)
        Assert.Equal("true", Location("Default Web Site/shop").<system.webServer>.<security>.<authentication>.<basicAuthentication>.@enabled)
        Assert.Equal("guest", Location("Default Web Site/shop/images").<system.webServer>.<security>.<authentication>.<anonymousAuthentication>.@username)
    End Sub

    <Fact>
    Public Sub J12_ListsHandlerMappingsOfServerSiteApplicationAndVirtualDirectory()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(7)
            ' Handler mappings at server level, in the order the sample declares them.
            Assert.Equal({"ASPClassic", "PageHandlerFactory-ISAPI-2.0", "StaticFile"}, Manager.HandlerMappings.Select(Function(H) H.Name))
            Dim Asp As IHandlerMapping = Manager.HandlerMappings(0)
            Assert.Equal("*.asp", Asp.Path)
            ' The verbs attribute comes back as separate verbs.
            Assert.Equal({"GET", "HEAD", "POST"}, Asp.Verbs)
            ' The script processor keeps %windir% unexpanded.
            Assert.Equal("%windir%/system32/inetsrv/asp.dll", Asp.ScriptProcessor)

            ' Each level adds to those above it; the shop removes ASPClassic, its images clear them.
            Dim Shop As IApplication = Manager.DefaultSite.Applications("/shop")
            ' The site adds SimpleHandlerFactory after the three server mappings.
            Dim Server As String() = {"ASPClassic", "PageHandlerFactory-ISAPI-2.0", "StaticFile", "SimpleHandlerFactory"}
            Assert.Equal(Server, Manager.DefaultSite.HandlerMappings.Select(Function(H) H.Name))
            ' Skip(1) drops ASPClassic, the first entry, which the shop removes, and the shop adds
            ' WebServiceHandlerFactory last.
            Assert.Equal(Server.Skip(1).Concat({"WebServiceHandlerFactory"}), Shop.HandlerMappings.Select(Function(H) H.Name))
            Assert.Equal("StaticImage", Shop.VirtualDirectories("/images").HandlerMappings.Single().Name)
            ' /docs belongs to the root application; the manager's Levels reads the web.config of
            ' the folder that Site.MapPath gives for it, which adds StaticDocument.
            Assert.Equal(Server.Concat({"StaticDocument"}), Manager.DefaultSite.RootApplication.VirtualDirectories("/docs").HandlerMappings.Select(Function(H) H.Name))
        End Using
    End Sub

    <Fact>
    Public Sub J14_ListsIsapiFiltersAndAllowsRestrictions()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(7)
            ' The sample declares one ISAPI filter at server level.
            Dim Filter As IIsapiFilter = Manager.IsapiFilters.Single()
            Assert.Equal("ASP.Net_2.0.50727.0", Filter.Name)
            Assert.True(Filter.Enabled)
            Assert.False(Filter.EnableCache)
            ' The filter's library path is given combined with SampleMachine.Root.
            Assert.Equal(Path.Combine(SampleMachine.Root, "Windows/Microsoft.NET/Framework/v2.0.50727/aspnet_filter.dll"), Filter.Library.FullName)
            ' The site inherits the server's filter.
            Assert.Equal(Filter.Name, Manager.DefaultSite.IsapiFilters.Single().Name)

            Dim Restrictions As List(Of IIsapiCgiRestriction) = Manager.IsapiCgiRestrictions
            Assert.Equal({"ASP.NET v2.0.50727", "Active Server Pages"}, Restrictions.Select(Function(R) R.Description))
            Assert.Equal({True, False}, Restrictions.Select(Function(R) R.Allowed))
            ' The second restriction's library path is also given combined with
            ' SampleMachine.Root.
            Assert.Equal(Path.Combine(SampleMachine.Root, "Windows/system32/inetsrv/asp.dll"), Restrictions(1).Library.FullName)
            ' Allowing the ASP restriction must survive a commit and a reopen.
            Restrictions(1).Allowed = True
            Manager.CommitChanges()
        End Using

        Using Manager As IWebServerManager = Reopen()
            Assert.True(Manager.IsapiCgiRestrictions(1).Allowed)
        End Using
    End Sub

    <Fact>
    Public Sub J15_SetsRequestContentLengthLimits()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(7)
            Dim Shop As IApplication = Manager.DefaultSite.Applications("/shop")
            ' Default Web Site reads IIS's 30000000-byte default; Intranet reads the 1000000 that
            ' the sample sets for it.
            Assert.Equal(30000000, Manager.DefaultSite.RequestContentLengthLimit)
            Assert.Equal(1000000, Manager.Sites("Intranet").RequestContentLengthLimit)
            Manager.DefaultSite.RequestContentLengthLimit = 1048576
            Shop.RequestContentLengthLimit = 2097152
            Shop.VirtualDirectories("/images").RequestContentLengthLimit = 4096
            ' 3000000000 is above Int32's 2147483647, so the limit has to travel as a Long to read
            ' back unchanged.
            Manager.Sites("Intranet").RequestContentLengthLimit = 3000000000L
            Manager.CommitChanges()
        End Using

        Using Manager As IWebServerManager = Reopen()
            Dim Shop As IApplication = Manager.DefaultSite.Applications("/shop")
            Assert.Equal(1048576, Manager.DefaultSite.RequestContentLengthLimit)
            Assert.Equal(2097152, Shop.RequestContentLengthLimit)
            Assert.Equal(4096, Shop.VirtualDirectories("/images").RequestContentLengthLimit)
            Assert.Equal(3000000000L, Manager.Sites("Intranet").RequestContentLengthLimit)
        End Using
        ' The test expects the one section declared two groups deep to end with
        ' overrideModeDefault Allow.
        Dim Sections = ReadFile("Windows/system32/inetsrv/config/applicationHost.config").Root.<configSections>.<sectionGroup>.<sectionGroup>.<section>
        Assert.Equal("Allow", Sections.Single().@overrideModeDefault)
    End Sub

    <Fact>
    Public Sub J16_AppliesDocumentFooters()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(7)
            ' Inline footer text goes to the site folder's web.config with isDocFooterFileName
            ' false.
            Manager.DefaultSite.ApplyDocumentFooterConfiguration(New DocumentFooterConfiguration With {.Enabled = True, .FooterText = "(c) Shop"})
            ' A relative FileInfo; the file is expected to record that path combined with
            ' SampleMachine.Root.
            Manager.Sites("Intranet").ApplyDocumentFooterConfiguration(New DocumentFooterConfiguration With {
                .Enabled = True, .Source = DocumentFooterConfiguration.FooterSource.File, .FooterFile = New FileInfo("inetpub/footer.htm")})
            Manager.CommitChanges()
        End Using

        Dim Text = ReadFile("inetpub/wwwroot/web.config").Root.<system.webServer>.<staticContent>
        Assert.Equal({"true", "false", "(c) Shop"}, {Text.@enableDocFooter, Text.@isDocFooterFileName, Text.@defaultDocFooter})
        Dim File = ReadFile("inetpub/intranet/web.config").Root.<system.webServer>.<staticContent>
        Assert.Equal({"true", "true", Path.Combine(SampleMachine.Root, "inetpub/footer.htm")}, {File.@enableDocFooter, File.@isDocFooterFileName, File.@defaultDocFooter})
    End Sub

    <Fact>
    Public Sub GetHttpBindingAndsItsFiltersAndNeverMatchesABindingWithoutEndPoint()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(7)
            Dim Site As IWebSite = Manager.Sites("Intranet")
            Dim Http As IBinding = Site.Bindings(0)
            ' The protocol matches without regard to case, and the lookup returns the same binding
            ' object the site lists.
            Assert.Same(Http, Site.GetHttpBinding("HTTP"))
            Assert.Same(Http, Site.GetHttpBinding("http", 8080, "127.0.0.1", "intranet"))
            Assert.Null(Site.GetHttpBinding("http", 80))
            Assert.Null(Site.GetHttpBinding("http", IPAddress:=""))
            Assert.Null(Site.GetHttpBinding("http", HostHeader:="other"))
            Assert.Null(Site.GetHttpBinding("net.tcp"))
            Assert.False(Site.HasHttpsBinding)
            Assert.True(Manager.DefaultSite.HasHttpsBinding)
            Assert.Equal(443, Manager.DefaultSite.GetArbitraryHttpsBinding().Port)
        End Using
    End Sub

    <Fact>
    Public Sub ConstructHttpBindingInformationJoinsAddressPortAndHost()
        ' With only a port, the address becomes "*" and the host is empty, keeping the trailing
        ' colon.
        Assert.Equal("*:80:", IIS7Manager.ConstructHttpBindingInformation(80))
        Assert.Equal("127.0.0.1:443:shop", IIS7Manager.ConstructHttpBindingInformation(443, "127.0.0.1", "shop"))
    End Sub

    <Fact>
    Public Sub BindingChangesRewriteBindingInformation()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(7)
            Dim Bindings As List(Of IBinding) = Manager.DefaultSite.Bindings
            Bindings(0).IPAddress = "127.0.0.2"
            Bindings(0).Port = 8000
            Bindings(0).Host = "www"
            ' Whatever the invalid address does, the empty address set next writes "*", so the
            ' file shows "*:443:".
            Bindings(1).IPAddress = "not an address"
            Bindings(1).IPAddress = ""
            Manager.CommitChanges()
        End Using

        Dim Written = ReadFile("Windows/system32/inetsrv/config/applicationHost.config").Root...<site>.First().<bindings>.<binding>
        Assert.Equal({"127.0.0.2:8000:www", "*:443:"}, Written.Select(Function(B) B.@bindingInformation))
    End Sub

    <Fact>
    Public Sub ProcessModelMapsIdentityTypesBothWays()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(7)
            Dim Model As IApplicationPoolProcessModel = Manager.AddApplicationPool("New").ProcessModel
            ' A new pool reads NetworkService before any identity is set.
            Assert.Equal(ApplicationPoolProcessModelIdentityType.NetworkService, Model.IdentityType)
            For Each Type As ApplicationPoolProcessModelIdentityType In {ApplicationPoolProcessModelIdentityType.LocalSystem,
                ApplicationPoolProcessModelIdentityType.LocalService, ApplicationPoolProcessModelIdentityType.SpecificUser,
                ApplicationPoolProcessModelIdentityType.NetworkService}
                ' Each of the four identity types must read back as set.
                Model.IdentityType = Type
                Assert.Equal(Type, Model.IdentityType)
            Next
            ' ApplicationPoolIdentity is written as NetworkService, as the file check below
            ' expects.
            Model.IdentityType = ApplicationPoolProcessModelIdentityType.ApplicationPoolIdentity
            Manager.CommitChanges()
        End Using

        Dim Pool = ReadFile("Windows/system32/inetsrv/config/applicationHost.config").Root...<add>.Single(Function(A) A.@name = "New")
        Assert.Equal("NetworkService", Pool.<processModel>.@identityType)
    End Sub

    <Fact>
    Public Sub AuthenticationMethodsApplyAnonymousWindowsAndBasicInOrder()
        SampleMachine.Install(7)
        Dim Factory As IWebServerManagerFactory = GetManagerFactory()
        Using Manager As IWebServerManager = Factory.InstantiateManager()
            Dim Methods As New AuthenticationMethodsConfiguration(Factory)
            ' The methods come in the order anonymous, Windows, Basic, which is also the order
            ' they are written.
            Assert.Equal(New IAuthenticationMethodConfiguration() {Methods.AnonymousAuthentication, Methods.WindowsAuthentication, Methods.BasicAuthentication}, Methods.AuthenticationMethods)
            Manager.Sites("Intranet").ConfigureAuthenticationMethods(Methods)
            Manager.CommitChanges()
            ' xUnit's Assert.Throws checks the exact type, so the factory must throw Exception
            ' itself for a value that is not a method.
            Assert.Throws(Of Exception)(Function() Factory.CreateAuthenticationMethodConfiguration(CType(3, AuthenticationMethod)))
        End Using

        Dim Written = Location("Intranet").<system.webServer>.<security>.<authentication>.Elements()
        Assert.Equal({"anonymousAuthentication", "windowsAuthentication", "basicAuthentication"}, Written.Select(Function(E) E.Name.LocalName))
        ' Nothing was enabled on the fresh configuration, so all three are written with enabled
        ' false.
        Assert.All(Written, Sub(E) Assert.Equal("false", E.@enabled))
    End Sub

End Class
