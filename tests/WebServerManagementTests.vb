Imports CylaTia.Administration.Web.Servers.WebServerManagement

Public Class WebServerManagementTests

    ''' <summary>
    ''' Each row writes one major version to the sample registry and expects that single type to be
    ''' detected, with the same factory class from all five lookup routes.
    ''' </summary>
    <Theory>
    <InlineData(7, WebServerType.IIS7, GetType(IIS7.IIS7ManagerFactory))>
    <InlineData(6, WebServerType.IIS6, GetType(IISAdsi.IIS6ManagerFactory))>
    <InlineData(5, WebServerType.IIS5, GetType(IISAdsi.IIS5ManagerFactory))>
    Public Sub J1_DetectsTheInstalledServerAndGivesItsFactory(ByVal MajorVersion As Integer, ByVal Type As WebServerType, ByVal FactoryType As Type)
        ' Every test installs first because the registry persists across the run and still holds
        ' the previous test's version.
        SampleMachine.Install(MajorVersion)

        Assert.Equal(Type, GetInstalledServerTypes().Keys.Single())
        Assert.True(IsServerTypeInstalled(Type))
        Assert.IsType(FactoryType, GetManagerFactory())
        Assert.IsType(FactoryType, GetManagerFactory(Type))
        Assert.IsType(FactoryType, GetManagerFactory(New List(Of WebServerType) From {Type}))
        Assert.IsType(FactoryType, InstantiateManagerFactory(Type))
    End Sub

    <Fact>
    Public Sub NothingInstalledThrows()
        SampleMachine.Install(0)

        Assert.Empty(GetInstalledServerTypes())
        Assert.False(IsServerTypeInstalled(WebServerType.IIS7))
        ' With nothing installed, both lookups throw a plain Exception, whereas with some other
        ' server installed an unmatched type gives Nothing.
        Assert.Equal("No web servers are installed.", Assert.Throws(Of Exception)(Function() GetManagerFactory()).Message)
        Assert.Equal("No web servers are installed.", Assert.Throws(Of Exception)(Function() GetManagerFactory(WebServerType.IIS7)).Message)
    End Sub

    <Fact>
    Public Sub LaterVersionsGiveIIS7ButNineGivesNone()
        ' Versions 8 and 10 both map to IIS7, yet 9 maps to nothing, so detection is not a simple
        ' at-least-7 check.
        For Each MajorVersion As Integer In {8, 10}
            SampleMachine.Install(MajorVersion)
            Assert.Equal(WebServerType.IIS7, GetInstalledServerTypes().Keys.Single())
        Next

        SampleMachine.Install(9)
        Assert.Empty(GetInstalledServerTypes())
    End Sub

    <Fact>
    Public Sub PreferencesTakeTheFirstInstalledTypeInListOrder()
        SampleMachine.Install(6)

        ' With only IIS6 installed, the list's IIS7 is skipped and IIS6 is taken before IIS5,
        ' while a list naming no installed type gives Nothing.
        Assert.IsType(Of IISAdsi.IIS6ManagerFactory)(GetManagerFactory(New List(Of WebServerType) From {WebServerType.IIS7, WebServerType.IIS6, WebServerType.IIS5}))
        Assert.Null(GetManagerFactory(New List(Of WebServerType) From {WebServerType.IIS5, WebServerType.IIS7}))
        Assert.Null(GetManagerFactory(WebServerType.IIS7))
    End Sub

End Class
