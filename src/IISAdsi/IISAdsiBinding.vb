' Base class for a site binding held in memory: its protocol, IP endpoint, host header and owning
' site. It is built either from a port with an optional address and host, or by parsing the
' metabase form "address:port:host". MetabasePropertyRepresentation writes it back in that same
' form. Only Host can change after construction.
Imports System.Net
Imports System.DirectoryServices

Namespace IISAdsi

    Public MustInherit Class IISAdsiBinding

        Inherits BindingBase

        Private _Protocol As String
        Public Overrides ReadOnly Property Protocol() As String
            Get
                Return _Protocol
            End Get
        End Property


        Private _EndPoint As IPEndPoint
        Public Overrides ReadOnly Property EndPoint() As System.Net.IPEndPoint
            Get
                Return _EndPoint
            End Get
        End Property


        Private _Host As String
        Public Overrides Property Host() As String
            Get
                Return _Host
            End Get
            Set(ByVal value As String)
                _Host = value
            End Set
        End Property

        Private _Site As IISAdsiSite
        Public Overrides ReadOnly Property Site() As IWebSite
            Get
                Return _Site
            End Get
        End Property

        Public ReadOnly Property MetabasePropertyRepresentation() As String
            Get
                ' The port comes from the endpoint and the host from Host. For example, port 443
                ' with host "shop" ends in ":443:shop".
                Return String.Format("{0}:{1}:{2}", IPAddress, EndPoint.Port, Host)
            End Get
        End Property

        Protected ReadOnly Property SiteImplementation() As DirectoryEntry
            Get
                Return _Site.Site
            End Get
        End Property


        Public Sub New(ByVal Site As IISAdsiSite, ByVal BindingMetabasePropertyRepresentation As String, ByVal Secure As Boolean)
            ' Exactly three parts are required, so a value with more colons, such as an IPv6
            ' address, is rejected.
            Dim Components() As String = BindingMetabasePropertyRepresentation.Split(":".ToCharArray)
            Dim SuccessfulParse As Boolean = False
            Dim Port As Integer

            If (Components.Length = 3) Then
                ' A non-numeric port such as ":web:" is rejected in the same way, by the exception
                ' below.
                If (Integer.TryParse(Components(1), Port)) Then
                    SuccessfulParse = True
                    Initialise(Site, Port, Components(0), Components(2), Secure)
                End If
            End If

            If (Not SuccessfulParse) Then
                Throw New Exception(String.Format("Invalid binding representation: {0}", BindingMetabasePropertyRepresentation))
            End If

        End Sub

        Public Sub New(ByVal Site As IISAdsiSite, ByVal Port As Integer, Optional ByVal IPAddress As String = "", Optional ByVal HostHeader As String = "", Optional ByVal Secure As Boolean = False)
            Initialise(Site, Port, IPAddress, HostHeader, Secure)
        End Sub

        Private Sub Initialise(ByVal Site As IISAdsiSite, ByVal Port As Integer, Optional ByVal IPAddress As String = "", Optional ByVal HostHeader As String = "", Optional ByVal Secure As Boolean = False)

            ' If the address cannot be parsed, the result is Nothing and the constructor throws
            ' before any field is set.
            Dim Address As System.Net.IPAddress = ParseIPAddress(IPAddress)

            If (Address Is Nothing) Then
                Throw New Exception(String.Format("Invalid IP address: {0}", IPAddress))
            End If

            _Site = Site
            ' Secure selects https; otherwise the protocol is http.
            _Protocol = IIf(Secure, "https", "http")
            ' IPEndPoint throws ArgumentOutOfRangeException for a port outside 0 to 65535.
            _EndPoint = New IPEndPoint(Address, Port)
            _Host = HostHeader
        End Sub

    End Class

End Namespace
