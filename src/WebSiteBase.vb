' Shared site logic over abstract members that subclasses supply: the root application lookup, the
' site's full path, and binding search by protocol, port, address and host header. GetHttpBinding
' scans Bindings in order and returns the first match. GetArbitraryHttpsBinding and
' HasHttpsBinding are thin wrappers over it.
Imports System.Net

Public MustInherit Class WebSiteBase
    Inherits WebComponentBase
    Implements IWebSite

    Public MustOverride ReadOnly Property Name() As String Implements IWebSite.Name
    Public MustOverride ReadOnly Property Identifier() As String Implements IWebSite.Identifier
    Public MustOverride ReadOnly Property State() As RunningState Implements IWebSite.State
    Public MustOverride ReadOnly Property Applications() As Dictionary(Of String, IApplication) Implements IWebSite.Applications
    Public ReadOnly Property RootApplication() As IApplication Implements IWebSite.RootApplication
        Get
            ' The Dictionary indexer throws KeyNotFoundException if no application is keyed "/".
            Return Applications("/")
        End Get
    End Property
    Public MustOverride Function AddApplication(ByVal Path As String, ByVal PhysicalPath As String) As IApplication Implements IWebSite.AddApplication
    Public MustOverride Sub RemoveApplication(ByVal Path As String) Implements IWebSite.RemoveApplication

    Public MustOverride ReadOnly Property Bindings() As List(Of IBinding) Implements IWebSite.Bindings
    Public MustOverride Function AddBinding(ByVal Protocol As String, ByVal Port As Integer, Optional ByVal IPAddress As String = "", Optional ByVal HostHeader As String = "") As IBinding Implements IWebSite.AddBinding
    Public MustOverride Function AddBinding(ByVal BindingInformation As String, ByVal CertificateHash() As Byte, ByVal CertificateStoreName As String) As IBinding Implements IWebSite.AddBinding
    Public MustOverride Function AddBinding(ByVal BindingInformation As String, ByVal CertificateHash() As Byte, ByVal CertificateStoreName As String, ByVal sslFlags As Integer) As IBinding Implements IWebSite.AddBinding
    Public MustOverride Sub RemoveBinding(ByVal Binding As IBinding) Implements IWebSite.RemoveBinding

    Public MustOverride Property RequireSSL() As Boolean Implements IWebSite.RequireSSL
    Public ReadOnly Property HasHttpsBinding() As Boolean Implements IWebSite.HasHttpsBinding
        Get
            ' True exactly when some binding passes the https search below.
            Return Not GetArbitraryHttpsBinding() Is Nothing
        End Get
    End Property

    Public Function GetArbitraryHttpsBinding() As IBinding Implements IWebSite.GetArbitraryHttpsBinding
        ' There is no port, address or host filter, so the first https binding that has an
        ' endpoint wins.
        Return GetHttpBinding("https")
    End Function

    Public Function GetHttpBinding(ByVal Protocol As String, _
                                   Optional ByVal Port As Integer = 0, _
                                   Optional ByVal IPAddress As String = "any", _
                                   Optional ByVal HostHeader As String = "") As IBinding Implements IWebSite.GetHttpBinding
        ' Each filter is active only when its argument differs from its default: a Port above 0,
        ' an address other than "any", or a non-empty host header.
        Dim MatchOnPort As Boolean = (Port > 0)
        Dim MatchOnIPAddress As Boolean = (IPAddress <> "any")
        Dim MatchOnHostHeader As Boolean = Not String.IsNullOrEmpty(HostHeader)

        Dim FoundBinding As IBinding = Nothing

        For Each TestBinding As IBinding In Bindings
            ' The protocol must always match, ignoring case, so "HTTPS" matches a search for
            ' "https".
            Dim ProtocolMatches As Boolean = (String.Compare(TestBinding.Protocol, Protocol, True) = 0)
            Dim HostHeaderMatches, PortMatches, IPAddressMatches As Boolean

            HostHeaderMatches = Not MatchOnHostHeader Or TestBinding.Host = HostHeader
            PortMatches = False
            IPAddressMatches = False

            ' A binding without an endpoint never matches, even when neither port nor address is
            ' filtered, because both flags stay False.
            If TestBinding.EndPoint IsNot Nothing Then
                PortMatches = Not MatchOnPort Or TestBinding.EndPoint.Port = Port
                ' Addresses compare as strings against the binding's IPAddress, not against the
                ' endpoint's address.
                IPAddressMatches = Not MatchOnIPAddress Or TestBinding.IPAddress = IPAddress
            End If

            ' Example: GetHttpBinding("http", 80) skips the address and host checks and returns
            ' the first http binding whose endpoint port is 80.
            If ProtocolMatches And PortMatches And IPAddressMatches And HostHeaderMatches Then

                FoundBinding = TestBinding

                Exit For

            End If
        Next

        Return FoundBinding
    End Function

    Public MustOverride ReadOnly Property IsapiFilters() As List(Of IIsapiFilter) Implements IWebSite.IsapiFilters
    Public MustOverride Sub ApplyDocumentFooterConfiguration(ByVal Config As DocumentFooterConfiguration) Implements IWebSite.ApplyDocumentFooterConfiguration

    Public Overrides ReadOnly Property FullPath() As String
        Get
            ' A site's full path is just its identifier.
            Return Me.Identifier
        End Get
    End Property

    Public Sub New(ByVal Server As IWebServerManager)
        MyBase.New(Server)
    End Sub

End Class
