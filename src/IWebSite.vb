''' <summary>
''' A site on the server, with a name, an identifier, a running state, string-keyed applications
''' with a root application, and bindings. Bindings can be added from a protocol, port, address and
''' host header. They can also be added from a binding information string with a certificate hash
''' and store name, optionally with SSL flags. GetHttpBinding searches by protocol with optional
''' port, address and host header filters, whose defaults are 0, "any" and empty. HasHttpsBinding
''' and GetArbitraryHttpsBinding answer the https case.
''' </summary>
Public Interface IWebSite
    Inherits IWebComponent

    ReadOnly Property Name() As String
    ReadOnly Property Identifier() As String
    ReadOnly Property State() As RunningState
    ReadOnly Property Applications() As Dictionary(Of String, IApplication)
    ReadOnly Property RootApplication() As IApplication
    Function AddApplication(ByVal Path As String, ByVal PhysicalPath As String) As IApplication
    Sub RemoveApplication(ByVal Path As String)

    ReadOnly Property Bindings() As List(Of IBinding)
    Function AddBinding(ByVal Protocol As String, ByVal Port As Integer, Optional ByVal IPAddress As String = "", Optional ByVal HostHeader As String = "") As IBinding
    Function AddBinding(ByVal BindingInformation As String, ByVal CertificateHash() As Byte, ByVal CertificateStoreName As String) As IBinding
    Function AddBinding(ByVal BindingInformation As String, ByVal CertificateHash() As Byte, ByVal CertificateStoreName As String, ByVal sslFlags As Integer) As IBinding
    Sub RemoveBinding(ByVal Binding As IBinding)

    Property RequireSSL() As Boolean
    ReadOnly Property HasHttpsBinding() As Boolean

    Function GetArbitraryHttpsBinding() As IBinding
    Function GetHttpBinding(ByVal Protocol As String, _
                            Optional ByVal Port As Integer = 0, _
                            Optional ByVal IPAddress As String = "any", _
                            Optional ByVal HostHeader As String = "") As IBinding

    ReadOnly Property IsapiFilters() As List(Of IIsapiFilter)

    Sub ApplyDocumentFooterConfiguration(ByVal Config As DocumentFooterConfiguration)

End Interface
