Imports System.DirectoryServices
Imports System.IO
Imports System.Runtime.InteropServices
Imports CylaTia.Administration.Web.Servers.IISAdsi
Imports CylaTia.Administration.Web.Servers.WebServerManagement

''' <summary>
''' The jobs on IIS 6, and on IIS 5 where its classes differ, through WebServerManagement on a copy
''' of the sample machine; results are read back through a new manager or from MetaBase.xml.
''' </summary>
Public Class IISAdsiTests

    ''' <summary>
    ''' Certificate hash passed when adding secure bindings; J5 reads it back and compares it
    ''' element by element, and J5_IIS5 checks that IIS 5 drops it.
    ''' </summary>
    Private Shared ReadOnly Hash As Byte() = {&H1, &H2, &HAB, &HCD}

    ''' <summary>
    ''' Finds the single child of the MetaBase.xml root whose Location attribute equals the given
    ''' metabase path, or Nothing when there is none, which is what the removal checks rely on; a
    ''' duplicate Location would make SingleOrDefault throw. Attribute reads on the result yield
    ''' Nothing for an attribute that is not written.
    ''' </summary>
    Private Shared Function Node(ByVal Location As String) As XElement
        Return ReadFile("Windows/system32/inetsrv/MetaBase.xml").Root.Elements().SingleOrDefault(Function(E) E.@Location = Location)
    End Function

    ''' <summary>
    ''' Builds a script map for add, remove and copy calls; with no verbs the list is empty, which
    ''' SetScriptMapsForComponent writes as a trailing comma, for example ".e,&lt;processor&gt;,0,".
    ''' </summary>
    Private Shared Function Map(ByVal Extension As String, ByVal Processor As String, ParamArray Verbs() As String) As ScriptMap
        Return New ScriptMap With {.Extension = Extension, .ScriptProcessor = New FileInfo(Processor), .IncludedVerbs = Verbs.ToList()}
    End Function

    <Fact>
    Public Sub J2_OpensLocallyAndByServerNameCommitsAndDisposes()
        ' Works on the freshly installed IIS 6 sample so that the same factory can open both a
        ' remote and a local manager on it.
        SampleMachine.Install(6)
        Dim Factory As IWebServerManagerFactory = GetManagerFactory()

        ' A manager opened for "localhost" commits to the same metabase that the local manager and
        ' Node read afterwards.
        Using Remote As IWebServerManager = Factory.OpenRemoteManager("localhost")
            Remote.Sites("2").ApplyDocumentFooterConfiguration(New DocumentFooterConfiguration With {.Enabled = True})
            Remote.CommitChanges()
        End Using
        ' The lambda covers both the open and AddSite, so the COMException may come from either
        ' call; nothing reaches the metabase, which the count of two below confirms.
        Assert.Throws(Of COMException)(Function() Factory.OpenRemoteManager("elsewhere").AddSite("Blog", "inetpub/blog", "http", 8082))

        Using Local As IWebServerManager = Factory.InstantiateManager()
            Assert.Equal(2, Local.Sites.Count)
        End Using
        ' The footer flag set through the remote manager is stored in uppercase form in the site
        ' node.
        Assert.Equal("TRUE", Node("/LM/W3SVC/2").@EnableDocFooter)
        Assert.Throws(Of COMException)(Function() Factory.OpenRemoteManager("elsewhere").Sites)
    End Sub

    <Fact>
    Public Sub J3_ListsAndFindsSitesAndReadsTheirState()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(6)
            ' Keys are the numeric site identifiers as strings, in ascending order.
            Assert.Equal({"1", "2"}, Manager.Sites.Keys)
            Assert.Equal("Default Web Site", Manager.DefaultSite.Name)
            Assert.Equal(RunningState.Started, Manager.DefaultSite.State)
            Dim Intranet As IWebSite = Manager.GetArbitrarySiteByName("Intranet")
            Assert.Equal("2", Intranet.Identifier)
            ' For a site, FullPath is just the identifier, while components below it add their
            ' path, as "1/docs/manual" in J7 shows.
            Assert.Equal("2", Intranet.FullPath)
            Assert.Equal(RunningState.Stopped, Intranet.State)
        End Using
    End Sub

    <Fact>
    Public Sub J4_AddsAndRemovesSites()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(6)
            ' The new site receives the next free identifier, and the same instance is returned by
            ' the Sites collection before any commit.
            Dim Shop As IWebSite = Manager.AddSite("Shop", "inetpub/shop2", "http", 8081, "", "shop.local")
            Assert.Same(Shop, Manager.Sites("3"))
            ' Added after Shop and before site 2 is removed, so it becomes "4"; removing "2" below
            ' leaves a gap in the keys rather than renumbering.
            Manager.AddSite("Blog", "inetpub/blog", "http", 8082)
            Manager.RemoveSite("2")
            ' A virtual directory can be added to a site created in the same uncommitted session.
            Shop.RootApplication.AddVirtualDirectory("/files", "inetpub/files")
            Manager.CommitChanges()
        End Using

        Using Manager As IWebServerManager = Reopen()
            Assert.Equal({"1", "3", "4"}, Manager.Sites.Keys)
            Dim Shop As IWebSite = Manager.GetArbitrarySiteByName("Shop")
            ' A newly added site reads back as Started, whereas the sample's site 2 reads back as
            ' Stopped.
            Assert.Equal(RunningState.Started, Shop.State)
            ' Only port 8081 was passed, yet two bindings come back with the https one listed
            ' after the http one, so a check on the binding count would fail.
            Assert.Equal({8081, 443}, Shop.Bindings.Select(Function(B) B.Port))
            Assert.Equal("shop.local", Shop.Bindings(0).Host)
            Assert.Equal({"/", "/files"}, Shop.RootApplication.VirtualDirectories.Keys)
            ' With no pool given, the root application of a new site is placed in DefaultAppPool.
            Assert.Equal("DefaultAppPool", Shop.RootApplication.ApplicationPoolName)
        End Using
        ' Adding a site creates its physical directory under the sample root.
        Assert.True(Directory.Exists(Path.Combine(SampleMachine.Root, "inetpub/blog")))
        ' Removing a site also takes its Root node out of the metabase file, not just the site
        ' node.
        Assert.Null(Node("/LM/W3SVC/2/Root"))
    End Sub

    <Fact>
    Public Sub J5_AddsChangesAndRemovesBindings()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(6)
            Dim Site As IWebSite = Manager.Sites("2")
            Assert.False(Site.HasHttpsBinding)
            ' Binding to a concrete address and host; it is removed again before the commit, so it
            ' must not appear in the reread.
            Site.AddBinding("http", 8090, "127.0.0.1", "wiki")
            ' The secure form is "ip:port:host"; an empty IP part here means all addresses and
            ' "intranet" becomes the host of the 443 binding.
            Site.AddBinding(":443:intranet", Hash, "MY")
            Site.AddBinding(":8443:", Hash, "MY", 1)
            Dim Old As IBinding = Site.GetHttpBinding("http", 8080)
            ' The binding object is live: changing its port and address is written back on commit
            ' without another call on the site.
            Old.Port = 8088
            ' Clearing the address keeps the host, so the metabase entry becomes ":8088:intranet".
            Old.BindsToAllAvailableIPAddresses = True
            Site.RemoveBinding(Site.GetHttpBinding("http", 8090))
            Site.AddBinding("http", 8091)
            Manager.CommitChanges()
        End Using

        Using Manager As IWebServerManager = Reopen()
            Dim Site As IWebSite = Manager.Sites("2")
            ' Ports come back with http bindings first in their stored order (8088 then 8091) and
            ' secure bindings after them (443 then 8443).
            Assert.Equal({8088, 8091, 443, 8443}, Site.Bindings.Select(Function(B) B.Port))
            Dim Https As IBinding = Site.GetArbitraryHttpsBinding()
            Assert.Equal("intranet", Https.Host)
            Assert.Equal(Hash, Https.CertificateHash)
            Assert.Equal("MY", Https.CertificateStoreName)
            Assert.True(Site.GetHttpBinding("http", 8088).BindsToAllAvailableIPAddresses)
        End Using
        ' ServerBindings holds only the http bindings, one per line separated by a line feed; the
        ' secure ones are kept elsewhere.
        Assert.Equal({":8088:intranet", ":8091:"}, Node("/LM/W3SVC/2").@ServerBindings.Split(ChrW(10)))
    End Sub

    <Fact>
    Public Sub IIS5_J5_BindingsCarryNoCertificate()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(5)
            Dim Site As IWebSite = Manager.DefaultSite
            ' On IIS 5 even the sample's existing secure binding carries no certificate hash.
            Assert.Null(Site.GetArbitraryHttpsBinding().CertificateHash)
            ' Hash and store name are accepted but not stored on IIS 5, so the reread shows both
            ' as Nothing.
            Site.AddBinding(":8443:", Hash, "Other")
            Manager.CommitChanges()
        End Using

        Using Manager As IWebServerManager = Reopen()
            ' A binding added in the ":port:" secure form is found by the protocol "https".
            Dim Added As IBinding = Manager.DefaultSite.GetHttpBinding("https", 8443)
            Assert.Null(Added.CertificateHash)
            Assert.Null(Added.CertificateStoreName)
        End Using
        ' The site's store name stays "MY", so the "Other" passed above is not written on IIS 5.
        Assert.Equal("MY", Node("/LM/W3SVC/1").@SSLStoreName)
    End Sub

    <Fact>
    Public Sub J6_RequiresSsl()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(6)
            Assert.False(Manager.DefaultSite.RequireSSL)
            Manager.DefaultSite.RequireSSL = True
            Manager.CommitChanges()
        End Using

        Using Manager As IWebServerManager = Reopen()
            Assert.True(Manager.DefaultSite.RequireSSL)
            ' The flag is set per site, so site 2 keeps its own false value.
            Assert.False(Manager.Sites("2").RequireSSL)
        End Using
    End Sub

    <Fact>
    Public Sub J7_AddsAndRemovesApplications()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(6)
            Dim Site As IWebSite = Manager.DefaultSite
            ' Keys are application paths relative to the site, with the root application as "/".
            Assert.Equal({"/", "/shop"}, Site.Applications.Keys)
            ' The returned application is live, so the pool name set on it is saved by the commit
            ' that follows.
            Site.AddApplication("/app1", "inetpub/app1").ApplicationPoolName = "ShopPool"
            Site.AddApplication("/docs/manual", "inetpub/manual")
            Site.AddApplication("/shopping", "inetpub/shopping")
            ' Added under "/shop" and removed along with it below, which the reread shows.
            Site.AddApplication("/shop/cart", "inetpub/cart")
            Manager.CommitChanges()
            ' Fails because the sample root already has a "/docs" virtual directory; the plain
            ' Exception names the child and the ADSI path of its parent.
            Dim Exists As Exception = Assert.Throws(Of Exception)(Function() Site.AddApplication("/docs", "inetpub/docs"))
            Assert.Equal("Virtual directory docs already exists under IIS://localhost/W3SVC/1/Root.", Exists.Message)
            ' Removes "/shop" and everything below it, but "/shopping" stays, so the match is on
            ' path segments and not on a string prefix.
            Site.RemoveApplication("/shop")
            Manager.CommitChanges()
        End Using

        Using Manager As IWebServerManager = Reopen()
            Dim Site As IWebSite = Manager.DefaultSite
            ' The keys are not in the order the applications were added, so an order-sensitive
            ' assert here must follow the listing order.
            Assert.Equal({"/", "/docs/manual", "/app1", "/shopping"}, Site.Applications.Keys)
            ' Setting a pool on "/app1" leaves the root application in DefaultAppPool.
            Assert.Equal("DefaultAppPool", Site.RootApplication.ApplicationPoolName)
            Assert.Equal("ShopPool", Site.Applications("/app1").ApplicationPoolName)
            Assert.Equal("1/docs/manual", Site.Applications("/docs/manual").FullPath)
        End Using
        Dim Manual As XElement = Node("/LM/W3SVC/1/Root/docs/manual")
        ' On IIS 6 a new application points AppRoot at its own metabase path, is written with
        ' AppIsolated "2" and takes its site path without the leading slash as friendly name.
        Assert.Equal({"/LM/W3SVC/1/Root/docs/manual", "2", "docs/manual"}, {Manual.@AppRoot, Manual.@AppIsolated, Manual.@AppFriendlyName})
        ' The nested node below "/shop" is gone from the file, not only from the manager's lists.
        Assert.Null(Node("/LM/W3SVC/1/Root/shop/images"))
    End Sub

    <Fact>
    Public Sub IIS5_J7_ApplicationsRunOutOfProcessInTheOnePool()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(5)
            Dim Blog As IApplication = Manager.DefaultSite.AddApplication("/blog", "inetpub/blog")
            ' On IIS 5 the requested pool is not kept: the reread shows DefaultAppPool for this
            ' and for the existing "/shop".
            Blog.ApplicationPoolName = "ShopPool"
            Manager.CommitChanges()
        End Using

        Using Manager As IWebServerManager = Reopen()
            Assert.Equal("DefaultAppPool", Manager.DefaultSite.Applications("/blog").ApplicationPoolName)
            Assert.Equal("DefaultAppPool", Manager.DefaultSite.Applications("/shop").ApplicationPoolName)
        End Using
        ' IIS 5 writes AppIsolated "1" instead of the "2" seen on IIS 6, and no AppPoolId
        ' attribute at all.
        Assert.Equal("1", Node("/LM/W3SVC/1/Root/blog").@AppIsolated)
        Assert.Null(Node("/LM/W3SVC/1/Root/blog").@AppPoolId)
    End Sub

    <Fact>
    Public Sub J8_AddsChangesAndRemovesVirtualDirectories()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(6)
            Dim Root As IApplication = Manager.DefaultSite.RootApplication
            Dim Shop As IApplication = Manager.DefaultSite.Applications("/shop")
            ' The root application lists its own "/" and the sample's "/docs", but not "/shop",
            ' which is an application of its own.
            Assert.Equal({"/", "/docs"}, Root.VirtualDirectories.Keys)
            Assert.Equal("1/docs", Root.VirtualDirectories("/docs").FullPath)
            Shop.AddVirtualDirectory("/css", "inetpub/css")
            ' A two-segment path nests under the existing "/images" directory of "/shop".
            Shop.AddVirtualDirectory("/images/thumbs", "inetpub/thumbs")
            Root.AddVirtualDirectory("/files1", "inetpub/files")
            ' "/docsets" shares the prefix "/docs" and is kept when "/docs" is removed below.
            Root.AddVirtualDirectory("/docsets", "inetpub/docsets")
            Root.AddVirtualDirectory("/docs/old", "inetpub/old")
            Manager.DefaultSite.AddApplication("/docs/annual", "inetpub/annual")
            ' An application under "/docsets" is listed with the applications, not with the root's
            ' virtual directories.
            Manager.DefaultSite.AddApplication("/docsets/live", "inetpub/live")
            ' The first commit is needed so that the removal and edits below work on directories
            ' that already exist.
            Manager.CommitChanges()
            ' Removes "/docs" together with "/docs/old" and the application "/docs/annual", as the
            ' reread shows.
            Root.RemoveVirtualDirectory("/docs")
            Shop.VirtualDirectories("/images").PhysicalPath = "inetpub/pictures"
            Manager.DefaultSite.Applications("/docsets/live").ApplicationPoolName = "ShopPool"
            Manager.CommitChanges()
        End Using

        Using Manager As IWebServerManager = Reopen()
            Dim Shop As IApplication = Manager.DefaultSite.Applications("/shop")
            ' Sorted before comparing because the order of these keys is not part of what is
            ' checked.
            Assert.Equal({"/", "/css", "/images", "/images/thumbs"}, Shop.VirtualDirectories.Keys.OrderBy(Function(K) K, StringComparer.Ordinal))
            Assert.Equal("inetpub/pictures", Shop.VirtualDirectories("/images").PhysicalPath)
            Assert.Equal({"/", "/files1", "/docsets"}, Manager.DefaultSite.RootApplication.VirtualDirectories.Keys)
            Assert.Equal({"/", "/shop", "/docsets/live"}, Manager.DefaultSite.Applications.Keys)
        End Using
        Dim Thumbs As XElement = Node("/LM/W3SVC/1/Root/shop/images/thumbs")
        ' Path keeps the relative form it was given, and the access and browsing values are what a
        ' new nested directory gets.
        Assert.Equal({"inetpub/thumbs", "513", "FALSE"}, {Thumbs.@Path, Thumbs.@AccessFlags, Thumbs.@EnableDirBrowsing})
    End Sub

    <Fact>
    Public Sub J9_AddsConfiguresAndRemovesApplicationPools()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(6)
            Dim Blog As IApplicationPool = Manager.AddApplicationPool("BlogPool")
            ' Reads a property of the sample's ShopPool, which is true there.
            Assert.True(Manager.ApplicationPools("ShopPool").Enable32BitMode)
            ' Adding an existing pool name raises a COMException rather than returning the pool.
            Assert.Throws(Of COMException)(Function() Manager.AddApplicationPool("ShopPool"))
            Blog.ProcessModel.IdentityType = ApplicationPoolProcessModelIdentityType.SpecificUser
            Blog.ProcessModel.UserName = "blog"
            Blog.ProcessModel.Password = "secret"
            ' A new pool defaults to NetworkService identity; it is removed before commit, so it
            ' is absent from the reread.
            Assert.Equal(ApplicationPoolProcessModelIdentityType.NetworkService, Manager.AddApplicationPool("WikiPool").ProcessModel.IdentityType)
            ' Changing the runtime version also rewrites the script processors of applications in
            ' that pool, as checked on "/shop" after the reread.
            Manager.ApplicationPools("ShopPool").ManagedRuntimeVersion = "v4.0"
            Manager.ApplicationPools("DefaultAppPool").ManagedRuntimeVersion = "v2.0"
            Manager.RemoveApplicationPool("WikiPool")
            Manager.CommitChanges()
        End Using

        Using Manager As IWebServerManager = Reopen()
            Assert.Equal({"DefaultAppPool", "ShopPool", "BlogPool"}, Manager.ApplicationPools.Keys)
            Dim Blog As IApplicationPool = Manager.ApplicationPools("BlogPool")
            Assert.Equal(ApplicationPoolProcessModelIdentityType.SpecificUser, Blog.ProcessModel.IdentityType)
            ' User name and password of a SpecificUser identity are stored and read back as given.
            Assert.Equal({"blog", "secret"}, {Blog.ProcessModel.UserName, Blog.ProcessModel.Password})
            ' The pipeline mode of a new pool reads back as Classic.
            Assert.Equal(ManagedPipelineMode.Classic, Blog.ManagedPipelineMode)
            Assert.Equal("v4.0", Manager.ApplicationPools("ShopPool").ManagedRuntimeVersion)
            Assert.Equal("v2.0", Manager.ApplicationPools("DefaultAppPool").ManagedRuntimeVersion)
            Dim Processors = Manager.DefaultSite.Applications("/shop").ScriptMaps.Select(Function(M) M.ScriptProcessor.FullName)
            ' Of the three "/shop" script maps, the two runtime ones now point into the v4.0.30319
            ' folder and the static one stays in inetsrv.
            Assert.Equal({"v4.0.30319", "v4.0.30319", "inetsrv"}, Processors.Select(Function(P) Path.GetFileName(Path.GetDirectoryName(P))))
        End Using
    End Sub

    <Fact>
    Public Sub J10_StartsShutsDownAndRecyclesPools()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(6)
            Dim Pool As IApplicationPool = Manager.ApplicationPools("ShopPool")
            Assert.Equal(RunningState.Stopped, Pool.State)
            ' Each control call returns the resulting state: Start gives Started, Shutdown gives
            ' Stopped, and Recycle gives Started.
            Assert.Equal(RunningState.Started, Pool.Start())
            Assert.Equal(RunningState.Stopped, Pool.Shutdown())
            Assert.Equal(RunningState.Started, Pool.Recycle())
        End Using

        Using Manager As IWebServerManager = Reopen()
            ' The state left by the last call, Recycle, is what a new manager reads back.
            Assert.Equal(RunningState.Started, Manager.ApplicationPools("ShopPool").State)
        End Using
    End Sub

    <Fact>
    Public Sub IIS5_J9_J10_HasOneFixedPool()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(5)
            ' On IIS 5 adding a pool returns the one existing pool, so the collection still holds
            ' a single value.
            Dim Pool As IApplicationPool = Manager.AddApplicationPool("BlogPool")
            Assert.Same(Pool, Manager.ApplicationPools.Values.Single())
            Pool.ManagedRuntimeVersion = "v4.0"
            Pool.ProcessModel.IdentityType = ApplicationPoolProcessModelIdentityType.LocalSystem
            ' Name and runtime version ignore what was set: the name stays DefaultAppPool and the
            ' version reads as empty.
            Assert.Equal({"DefaultAppPool", ""}, {Pool.Name, Pool.ManagedRuntimeVersion})
            Assert.Equal(ApplicationPoolProcessModelIdentityType.NetworkService, Pool.ProcessModel.IdentityType)
            ' IIS 5 cannot control the pool, so both the call and the State read report Unknown.
            Assert.Equal(RunningState.Unknown, Pool.Start())
            Assert.Equal(RunningState.Unknown, Pool.State)
            ' Removing the only pool is a no-op on IIS 5.
            Manager.RemoveApplicationPool("DefaultAppPool")
            Assert.Single(Manager.ApplicationPools)
        End Using
    End Sub

    <Fact>
    Public Sub J11_ConfiguresAuthenticationOnSitesApplicationsAndVirtualDirectories()
        SampleMachine.Install(6)
        Dim Factory As IWebServerManagerFactory = GetManagerFactory()
        Using Manager As IWebServerManager = Factory.InstantiateManager()
            ' A set of methods bound to the factory; each entry is applied to the target's
            ' AuthFlags, and entries not enabled here are applied as disabled.
            Dim Methods As New AuthenticationMethodsConfiguration(Factory)
            Methods.AnonymousAuthentication.Enabled = True
            Methods.AnonymousAuthentication.UserName = "guest"
            Methods.BasicAuthentication.Enabled = True
            Manager.DefaultSite.ConfigureAuthenticationMethods(Methods)

            ' A single-method configuration changes only that method's bit and leaves the target's
            ' other bits as they are.
            Dim Windows As AuthenticationMethodConfigurationBase = Factory.CreateAuthenticationMethodConfiguration(AuthenticationMethod.Windows)
            Windows.Enabled = True
            Dim Shop As IApplication = Manager.DefaultSite.Applications("/shop")
            Shop.ConfigureAuthenticationMethod(Windows)
            ' A default anonymous configuration is not enabled, so this call clears the anonymous
            ' bit on "/shop".
            Shop.ConfigureAuthenticationMethod(Factory.CreateAuthenticationMethodConfiguration(AuthenticationMethod.Anonymous))
            Shop.VirtualDirectories("/images").ConfigureAuthenticationMethods(Methods)
            Manager.CommitChanges()
        End Using

        ' Anonymous (1) plus Basic (2) gives AuthFlags 3, and the anonymous user name is stored
        ' under its own attribute.
        Assert.Equal({"3", "guest"}, {Node("/LM/W3SVC/1").@AuthFlags, Node("/LM/W3SVC/1").@anonymoususername})
        ' Windows (4) set and anonymous (1) cleared leaves "/shop" at 4.
        Assert.Equal("4", Node("/LM/W3SVC/1/Root/shop").@AuthFlags)
        ' The same set of methods gives the nested directory 3, regardless of its application's 4.
        Assert.Equal("3", Node("/LM/W3SVC/1/Root/shop/images").@AuthFlags)

        ' A new directory is anonymous as well, whatever its parent.
        Using Manager As IWebServerManager = Reopen()
            Dim Windows As AuthenticationMethodConfigurationBase = Factory.CreateAuthenticationMethodConfiguration(AuthenticationMethod.Windows)
            Windows.Enabled = True
            Manager.DefaultSite.Applications("/shop").AddVirtualDirectory("/private", "inetpub/private").ConfigureAuthenticationMethod(Windows)
            Manager.CommitChanges()
        End Using
        ' Windows (4) plus anonymous (1) gives 5, not the 4 of "/shop" it sits under.
        Assert.Equal("5", Node("/LM/W3SVC/1/Root/shop/private").@AuthFlags)
    End Sub

    <Fact>
    Public Sub J13_EditsAndCopiesScriptMaps()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(6)
            Dim Site As IWebSite = Manager.DefaultSite
            Dim Shop As IApplication = Site.Applications("/shop")
            Dim Intranet As IApplication = Manager.Sites("2").RootApplication
            ' Site-level maps come back in stored order, and none of them has "*" as extension.
            Assert.Equal({".asp", ".aspx", ".ashx"}, Site.ScriptMaps.Select(Function(M) M.Extension))
            Assert.False(Site.HasWildcardScriptMap)
            ' "/images" has its own list including ".gif", so removing ".gif" from "/shop" below
            ' does not touch it.
            Assert.Equal({".aspx", ".asmx", ".gif"}, Shop.VirtualDirectories("/images").ScriptMaps.Select(Function(M) M.Extension))
            Site.AddScriptMap(Map("*", "Windows/wildcard.dll"))
            ' Removes ".gif" from "/shop", which the reread shows with only ".aspx" and ".asmx"
            ' left.
            Shop.RemoveScriptMap(Map(".gif", "Windows/system32/inetsrv/static.dll", "GET"))
            Shop.VirtualDirectories("/images").AddScriptMap(Map(".png", "Windows/image.dll", "GET"))
            ' Runs after the removal, so Intranet gets "/shop"'s maps without ".gif", appended
            ' after its own ".php".
            Intranet.CopyScriptMaps(Shop)
            Manager.CommitChanges()
        End Using

        Using Manager As IWebServerManager = Reopen()
            Dim Shop As IApplication = Manager.DefaultSite.Applications("/shop")
            Assert.True(Manager.DefaultSite.HasWildcardScriptMap)
            Assert.Equal({".aspx", ".asmx"}, Shop.ScriptMaps.Select(Function(M) M.Extension))
            Assert.Equal({".aspx", ".asmx", ".gif", ".png"}, Shop.VirtualDirectories("/images").ScriptMaps.Select(Function(M) M.Extension))
            ' Copying keeps the target's existing ".php" first and adds the source's maps behind
            ' it.
            Assert.Equal({".php", ".aspx", ".asmx"}, Manager.Sites("2").RootApplication.ScriptMaps.Select(Function(M) M.Extension))
        End Using
    End Sub

    <Fact>
    Public Sub J14_ListsIsapiFilters()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(6)
            ' The sample has exactly one filter, defined globally and not on any site.
            Dim Filter As IIsapiFilter = Manager.IsapiFilters.Single()
            Assert.Equal("ASP.NET_2.0.50727.0", Filter.Name)
            Assert.True(Filter.Enabled)
            Assert.False(Filter.EnableCache)
            ' The library path is resolved under the sample root.
            Assert.Equal(Path.Combine(SampleMachine.Root, "Windows/Microsoft.NET/Framework/v2.0.50727/aspnet_filter.dll"), Filter.Library.FullName)
            Assert.Empty(Manager.DefaultSite.IsapiFilters)
        End Using
    End Sub

    <Fact>
    Public Sub J16_AppliesDocumentFooters()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(6)
            Manager.DefaultSite.ApplyDocumentFooterConfiguration(New DocumentFooterConfiguration With {.Enabled = True, .FooterText = "(c) Shop"})
            ' A file footer stores the file's path resolved under the sample root, prefixed with
            ' "FILE:".
            Dim FromFile As New DocumentFooterConfiguration With {.Enabled = True, .Source = DocumentFooterConfiguration.FooterSource.File, .FooterFile = New FileInfo("inetpub/footer.htm")}
            Manager.Sites("2").ApplyDocumentFooterConfiguration(FromFile)
            ' The second apply has Enabled false, which turns the footer off; the reread shows the
            ' stored footer still pointing at the file, not at "lost".
            Manager.Sites("2").ApplyDocumentFooterConfiguration(New DocumentFooterConfiguration With {.FooterText = "lost"})
            Manager.CommitChanges()
        End Using

        Assert.Equal({"TRUE", "FALSE"}, {Node("/LM/W3SVC/1").@EnableDocFooter, Node("/LM/W3SVC/2").@EnableDocFooter})
        ' Text footers are stored with the "STRING:" prefix in DefaultDocFooter.
        Assert.Equal("STRING:(c) Shop", Node("/LM/W3SVC/1").@DefaultDocFooter)
        Assert.Equal("FILE:" & Path.Combine(SampleMachine.Root, "inetpub/footer.htm"), Node("/LM/W3SVC/2").@DefaultDocFooter)
    End Sub

    <Fact>
    Public Sub ScriptMapsAreParsedFromAndWrittenToTheMetabaseForm()
        SampleMachine.Install(6)
        Dim Entry As New DirectoryEntry("IIS://localhost/W3SVC/2/Root")
        ' Metabase form is "extension,processor,flags[,verbs]": ".c" has only three fields and is
        ' dropped, ".d" keeps an empty verb list, and ".b" has a flags field that is not a number.
        Entry.Properties("ScriptMaps").Value = {".a,Windows/a.dll,5,GET, POST", ".b,Windows/b.dll,x,GET", ".c,Windows/c.dll,4", ".d,Windows/d.dll,0,"}

        Dim Maps As List(Of ScriptMap) = IISAdsiManager.GetScriptMapsForComponent(Entry)
        Assert.Equal({".a", ".b", ".d"}, Maps.Select(Function(M) M.Extension))
        ' Flags 5 sets both properties; with ".b" checked below, CheckPathInfo is bit 4, so script
        ' permission is bit 1.
        Assert.Equal({True, True}, {Maps(0).ExecuteWithScriptPermission, Maps(0).CheckPathInfo})
        ' A flags field that is not a number reads as both false, and the entry is kept.
        Assert.Equal({False, False}, {Maps(1).ExecuteWithScriptPermission, Maps(1).CheckPathInfo})
        ' Verbs are split on commas and trimmed, so " POST" comes back as "POST".
        Assert.Equal({"GET", "POST"}, Maps(0).IncludedVerbs)
        Assert.Equal(Path.Combine(SampleMachine.Root, "Windows/a.dll"), Maps(0).ScriptProcessor.FullName)

        ' Maps(1) is ".b": with only CheckPathInfo set it is written with flags 4, and its verbs
        ' are rewritten without spaces.
        Maps(1).CheckPathInfo = True
        Maps.Add(Map(".e", "Windows/e.dll"))
        IISAdsiManager.SetScriptMapsForComponent(Entry, Maps)
        Dim Written As Object() = Entry.Properties("ScriptMaps").Value
        Assert.Equal(String.Format(".a,{0},5,GET,POST", Maps(0).ScriptProcessor.FullName), Written(0))
        Assert.Equal(String.Format(".b,{0},4,GET", Maps(1).ScriptProcessor.FullName), Written(1))
        ' ".c" was dropped on parsing, so index 3 is the added ".e"; with no verbs the line ends
        ' in a comma.
        Assert.Equal(String.Format(".e,{0},0,", Maps(3).ScriptProcessor.FullName), Written(3))

        IISAdsiManager.SetScriptMapsForComponent(Entry, New List(Of ScriptMap))
        ' An empty list clears the property to Nothing rather than writing an empty array, and
        ' reading it back gives an empty list.
        Assert.Null(Entry.Properties("ScriptMaps").Value)
        Assert.Empty(IISAdsiManager.GetScriptMapsForComponent(Entry))
    End Sub

    <Fact>
    Public Sub IsApplicationComparesAppRootWithTheEntrysOwnPath()
        SampleMachine.Install(6)
        Assert.True(IISAdsiManager.IsApplication(New DirectoryEntry("IIS://localhost/W3SVC/1/Root/shop")))
        ' "/shop/images" has no AppRoot of its own pointing at itself, so it is not an
        ' application.
        Assert.False(IISAdsiManager.IsApplication(New DirectoryEntry("IIS://localhost/W3SVC/1/Root/shop/images")))
        Dim Child As New DirectoryEntry("IIS://localhost/W3SVC/1/ROOT/shop/images")
        ' An AppRoot naming the parent's path means the entry belongs to the parent's application.
        Child.Properties("AppRoot").Value = "/LM/W3SVC/1/Root/shop"
        Assert.False(IISAdsiManager.IsApplication(Child))
        ' Matches despite the missing leading slash and the different case of "ROOT", "Shop" and
        ' "Images", so both are ignored in the comparison.
        Child.Properties("AppRoot").Value = "LM/W3SVC/1/Root/Shop/Images"
        Assert.True(IISAdsiManager.IsApplication(Child))
    End Sub

    <Fact>
    Public Sub ComponentPathIsWhatFollowsTheSiteRoot()
        Assert.Equal("/app/img", IISAdsiManager.GetComponentPathRelativeToSiteFromAdsiPath("IIS://localhost/W3SVC/1/Root/app/img"))
        ' The service and root names match in any case, and site identifiers can have more than
        ' one digit.
        Assert.Equal("/app", IISAdsiManager.GetComponentPathRelativeToSiteFromAdsiPath("IIS://localhost/w3svc/12/ROOT/app"))
        Assert.Equal("/", IISAdsiManager.GetComponentPathRelativeToSiteFromAdsiPath("IIS://localhost/W3SVC/1/Root"))
        ' A path with no site root in it yields "/" as well.
        Assert.Equal("/", IISAdsiManager.GetComponentPathRelativeToSiteFromAdsiPath("IIS://localhost/W3SVC/Filters"))
    End Sub

    <Fact>
    Public Sub AuthenticationMethodsToggleTheirOwnAuthFlagsBit()
        SampleMachine.Install(6)
        Dim Entry As New DirectoryEntry("IIS://localhost/W3SVC/1")
        Dim Anonymous As New IISAdsiAnonymousAuthenticationConfiguration With {.Enabled = False}
        Dim Windows As New IISAdsiWindowsAuthenticationConfiguration With {.Enabled = True}
        Dim Basic As New IISAdsiBasicAuthenticationConfiguration With {.Enabled = True}

        ' Basic sets bit 2; the site's existing flags give 7.
        Basic.Apply(Entry)
        Assert.Equal(7, Entry.Properties("AuthFlags").Value)
        ' Disabled anonymous clears bit 1: 7 becomes 6.
        Anonymous.Apply(Entry)
        Assert.Equal(6, Entry.Properties("AuthFlags").Value)
        Windows.Apply(Entry)
        ' Windows is bit 4, already set in 6, so enabling it changes nothing.
        Assert.Equal(6, Entry.Properties("AuthFlags").Value)
        Windows.Enabled = False
        Windows.Apply(Entry)
        ' Clearing bit 4 leaves only Basic at 2; the anonymous user name is not written.
        Assert.Equal(2, Entry.Properties("AuthFlags").Value)
        Assert.Null(Entry.Properties("AnonymousUserName").Value)

        Dim Unset As New DirectoryEntry("IIS://localhost/W3SVC/2/Root")
        Windows.Enabled = True
        Windows.Apply(Unset)
        ' On an entry with no AuthFlags set, enabling Windows gives 5, that is 4 plus the
        ' anonymous bit 1.
        Assert.Equal(5, Unset.Properties("AuthFlags").Value)
    End Sub

    <Fact>
    Public Sub BindingsRefuseABadRepresentationOrAddress()
        Using Manager As IWebServerManager = SampleMachine.OpenManager(6)
            Dim Site As IWebSite = Manager.DefaultSite
            ' A port that is not a number rejects the whole representation, and the message quotes
            ' it as given.
            Assert.Equal("Invalid binding representation: :x:", Assert.Throws(Of Exception)(Function() Site.AddBinding(":x:", Hash, "MY")).Message)
            ' With only two parts, the host part is missing and the representation is rejected.
            Assert.Equal("Invalid binding representation: :443", Assert.Throws(Of Exception)(Function() Site.AddBinding(":443", Hash, "MY")).Message)
            ' The IP part must be an address or empty; "*" is reported as an invalid address.
            Assert.Equal("Invalid IP address: *", Assert.Throws(Of Exception)(Function() Site.AddBinding("*:443:", Hash, "MY")).Message)
            Assert.Equal("Invalid IP address: web", Assert.Throws(Of Exception)(Function() Site.AddBinding("http", 80, "web")).Message)
            ' None of the rejected calls left a binding behind, so the site still has its two.
            Assert.Equal(2, Site.Bindings.Count)
        End Using
    End Sub

End Class
