' Describes one site binding: its protocol and endpoint, an editable host, address, port and
' certificate details, and the site that owns it.
Imports System.Net

Public Interface IBinding

    ReadOnly Property Protocol() As String
    ReadOnly Property EndPoint() As IPEndPoint
    Property Host() As String
    Property IPAddress() As String
    Property BindsToAllAvailableIPAddresses() As Boolean
    Property Port() As Integer
    Property CertificateStoreName() As String
    Property CertificateHash() As Byte()
    ReadOnly Property Site() As IWebSite

End Interface
