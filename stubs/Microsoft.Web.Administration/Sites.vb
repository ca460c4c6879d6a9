' Stand-in for IIS 7's configuration API (Microsoft.Web.Administration): sites, their
' applications, virtual directories and bindings, as the elements of
' system.applicationHost/sites in applicationHost.config.
Imports System.IO
Imports System.Net

''' <summary>
''' Wraps the elements under system.applicationHost/sites as sites, applications, virtual
''' directories and bindings, each object reading and writing attributes of the XElement it holds,
''' so edits stay in the loaded document until the manager commits. Every collection property builds
''' a new collection over its parent element, and each Add builds the new element and appends it,
''' refusing a duplicate key where RefuseDuplicate is called. Site.MapPath turns a virtual path into
''' a folder through the closest application and then its closest virtual directory, and the manager
''' uses that folder to find a web.config.
''' </summary>
Public Class SiteCollection
    Inherits ConfigurationElementCollectionBase(Of Site)

    Private ReadOnly _Manager As ServerManager

    Friend Sub New(ByVal Manager As ServerManager, ByVal Parent As XElement)
        MyBase.New(Parent, "site", "name")
        _Manager = Manager
    End Sub

    Protected Overrides Function Wrap(ByVal Item As XElement) As Site
        Return New Site(_Manager, Item)
    End Function

    ''' <summary>
    ''' The new site takes the id after the highest one, with a root application and its root
    ''' virtual directory.
    ''' </summary>
    Public Function Add(ByVal Name As String, ByVal BindingProtocol As String, ByVal BindingInformation As String, ByVal PhysicalPath As String) As Site
        RefuseDuplicate(Name)
        Dim Id As Long = 1
        For Each Existing As XElement In Items
            Id = Math.Max(Id, CLng(Existing.@id) + 1)
        Next
        Return AddElement(<site name=<%= Name %> id=<%= Id %>>
                              <application path="/">
                                  <virtualDirectory path="/" physicalPath=<%= PhysicalPath %>/>
                              </application>
                              <bindings>
                                  <binding protocol=<%= BindingProtocol %> bindingInformation=<%= BindingInformation %>/>
                              </bindings>
                          </site>)
    End Function

End Class

Public Class Site
    Inherits ConfigurationElement

    Private ReadOnly _Manager As ServerManager

    Friend Sub New(ByVal Manager As ServerManager, ByVal Element As XElement)
        MyBase.New(Element)
        _Manager = Manager
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return CStr(Me("name"))
        End Get
    End Property

    Public ReadOnly Property State() As ObjectState
        Get
            ' Here the state follows the serverAutoStart attribute of the configuration, while the
            ' library reports the state the running server holds for the site.
            Return RunState("serverAutoStart")
        End Get
    End Property

    Public ReadOnly Property Applications() As ApplicationCollection
        Get
            Return New ApplicationCollection(Me)
        End Get
    End Property

    Public ReadOnly Property Bindings() As BindingCollection
        Get
            Return New BindingCollection(Child("bindings"))
        End Get
    End Property

    Public Function GetWebConfiguration() As Configuration
        Return _Manager.GetWebConfiguration(Name, "/")
    End Function

    Friend ReadOnly Property Manager() As ServerManager
        Get
            Return _Manager
        End Get
    End Property

    ''' <summary>
    ''' The physical folder of a virtual path: the closest application, then its closest virtual
    ''' directory, then the rest of the path below that directory's folder.
    ''' </summary>
    Friend Function MapPath(ByVal VirtualPath As String) As String
        Dim App As Application = Closest(Applications, Function(A) A.Path, VirtualPath)
        VirtualPath = VirtualPath.Substring(App.Path.TrimEnd("/"c).Length)
        Dim Directory As VirtualDirectory = Closest(App.VirtualDirectories, Function(D) D.Path, VirtualPath)
        VirtualPath = VirtualPath.Substring(Directory.Path.TrimEnd("/"c).Length)
        Dim Folder As String = Environment.ExpandEnvironmentVariables(Directory.PhysicalPath)
        Return Path.GetFullPath(Path.Combine(Folder, VirtualPath.TrimStart("/"c)))
    End Function

    Private Shared Function Closest(Of T)(ByVal Items As IEnumerable(Of T), ByVal PathOf As Func(Of T, String), ByVal VirtualPath As String) As T
        Return Items.Where(Function(I) PathOf(I) = "/" OrElse String.Equals(PathOf(I), VirtualPath, StringComparison.OrdinalIgnoreCase) OrElse _
                               VirtualPath.StartsWith(PathOf(I) & "/", StringComparison.OrdinalIgnoreCase)) _
                    .OrderByDescending(Function(I) PathOf(I).Length).First()
    End Function

End Class

Public Class ApplicationCollection
    Inherits ConfigurationElementCollectionBase(Of Application)

    Private ReadOnly _Site As Site

    Friend Sub New(ByVal Site As Site)
        MyBase.New(Site.Element, "application", "path")
        _Site = Site
    End Sub

    Protected Overrides Function Wrap(ByVal Item As XElement) As Application
        Return New Application(_Site, Item)
    End Function

    Public Function Add(ByVal Path As String, ByVal PhysicalPath As String) As Application
        RefuseDuplicate(Path)
        Return AddElement(<application path=<%= Path %>>
                              <virtualDirectory path="/" physicalPath=<%= PhysicalPath %>/>
                          </application>)
    End Function

End Class

''' <summary>
''' What an application doesn't set, such as its pool, it reads from sites/applicationDefaults.
''' </summary>
Public Class Application
    Inherits ConfigurationElement

    Private ReadOnly _Site As Site

    Friend Sub New(ByVal Site As Site, ByVal Element As XElement)
        MyBase.New(Element, Site.Element.Parent.Elements("applicationDefaults"))
        _Site = Site
    End Sub

    Public ReadOnly Property Path() As String
        Get
            Return CStr(Me("path"))
        End Get
    End Property

    Public Property ApplicationPoolName() As String
        Get
            Return CStr(Me("applicationPool"))
        End Get
        Set(ByVal value As String)
            Me("applicationPool") = value
        End Set
    End Property

    Public ReadOnly Property VirtualDirectories() As VirtualDirectoryCollection
        Get
            Return New VirtualDirectoryCollection(Element)
        End Get
    End Property

    Public Function GetWebConfiguration() As Configuration
        Return _Site.Manager.GetWebConfiguration(_Site.Name, Path)
    End Function

End Class

Public Class VirtualDirectoryCollection
    Inherits ConfigurationElementCollectionBase(Of VirtualDirectory)

    Friend Sub New(ByVal Parent As XElement)
        MyBase.New(Parent, "virtualDirectory", "path")
    End Sub

    Protected Overrides Function Wrap(ByVal Item As XElement) As VirtualDirectory
        Return New VirtualDirectory(Item)
    End Function

    Public Function Add(ByVal Path As String, ByVal PhysicalPath As String) As VirtualDirectory
        RefuseDuplicate(Path)
        Return AddElement(<virtualDirectory path=<%= Path %> physicalPath=<%= PhysicalPath %>/>)

    End Function

End Class

Public Class VirtualDirectory
    Inherits ConfigurationElement

    Friend Sub New(ByVal Element As XElement)
        MyBase.New(Element)
    End Sub

    Public ReadOnly Property Path() As String
        Get
            Return CStr(Me("path"))
        End Get
    End Property

    Public Property PhysicalPath() As String
        Get
            Return CStr(Me("physicalPath"))
        End Get
        Set(ByVal value As String)
            Me("physicalPath") = value
        End Set
    End Property

End Class

Public Class BindingCollection
    Inherits ConfigurationElementCollectionBase(Of Binding)

    Friend Sub New(ByVal Parent As XElement)
        MyBase.New(Parent, "binding", "bindingInformation")
    End Sub

    Protected Overrides Function Wrap(ByVal Item As XElement) As Binding
        Return New Binding(Item)
    End Function

    Public Function Add(ByVal BindingInformation As String, ByVal BindingProtocol As String) As Binding
        Return AddElement(<binding protocol=<%= BindingProtocol %> bindingInformation=<%= BindingInformation %>/>)
    End Function

    ''' <summary>
    ''' An https binding with its server certificate.
    ''' </summary>
    Public Function Add(ByVal BindingInformation As String, ByVal CertificateHash As Byte(), ByVal CertificateStoreName As String) As Binding
        Dim Result As Binding = Add(BindingInformation, "https")
        Result.CertificateHash = CertificateHash
        Result.CertificateStoreName = CertificateStoreName
        Return Result
    End Function

    Public Function Add(ByVal BindingInformation As String, ByVal CertificateHash As Byte(), ByVal CertificateStoreName As String, ByVal SslFlags As Integer) As Binding
        Dim Result As Binding = Add(BindingInformation, CertificateHash, CertificateStoreName)
        Result("sslFlags") = SslFlags
        Return Result
    End Function

End Class

''' <summary>
''' bindingInformation is "address:port:host", the address "*" or empty for every address, and an
''' IPv6 address in brackets, such as "[::1]:80:".
''' </summary>
Public Class Binding
    Inherits ConfigurationElement

    Friend Sub New(ByVal Element As XElement)
        MyBase.New(Element)
    End Sub

    Public ReadOnly Property Protocol() As String
        Get
            Return CStr(Me("protocol"))
        End Get
    End Property

    Public Property BindingInformation() As String
        Get
            Return CStr(Me("bindingInformation"))
        End Get
        Set(ByVal value As String)
            Me("bindingInformation") = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing for protocols other than http and https.
    ''' </summary>
    Public ReadOnly Property EndPoint() As IPEndPoint
        Get
            If Not (String.Equals(Protocol, "http", StringComparison.OrdinalIgnoreCase) OrElse _
                    String.Equals(Protocol, "https", StringComparison.OrdinalIgnoreCase)) Then Return Nothing
            Dim Fields() As String = SplitInformation()
            Dim Address As IPAddress = IPAddress.Any
            If Fields(0) <> "*" AndAlso Fields(0) <> "" Then Address = IPAddress.Parse(Fields(0).Trim("["c, "]"c))
            Return New IPEndPoint(Address, Integer.Parse(Fields(1)))
        End Get
    End Property

    Public ReadOnly Property Host() As String
        Get
            Dim Fields() As String = SplitInformation()
            Return If(Fields.Length > 2, Fields(2), String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' Split at the last two colons, as the address may hold colons of its own.
    ''' </summary>
    Private Function SplitInformation() As String()
        Return Text.RegularExpressions.Regex.Split(BindingInformation, ":(?=[^:]*(?::[^:]*)?$)")
    End Function

    ''' <summary>
    ''' Kept as hexadecimal text in certificateHash.
    ''' </summary>
    Public Property CertificateHash() As Byte()
        Get
            Dim Text As String = CStr(Me("certificateHash"))
            If Text Is Nothing Then Return Nothing
            Return Enumerable.Range(0, Text.Length \ 2).Select(Function(I) Convert.ToByte(Text.Substring(I * 2, 2), 16)).ToArray()
        End Get
        Set(ByVal value As Byte())
            Me("certificateHash") = If(value Is Nothing, Nothing, BitConverter.ToString(value).Replace("-", ""))
        End Set
    End Property

    Public Property CertificateStoreName() As String
        Get
            Return CStr(Me("certificateStoreName"))
        End Get
        Set(ByVal value As String)
            Me("certificateStoreName") = value
        End Set
    End Property

End Class
