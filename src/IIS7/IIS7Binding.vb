' Adapts an IIS 7 binding to BindingBase. IIS keeps the address, port and host as one
' colon-separated string. The base class changes the endpoint and then calls the hooks here, which
' rewrite the matching field of that string. Host is written the same way, while protocol and
' certificate values pass straight to the library binding.
Imports System.Net

Imports Microsoft.Web.Administration
Namespace IIS7

    Public Class IIS7Binding
        Inherits BindingBase

        Private _Site As IIS7Site

        ''' <summary>
        ''' Field positions in the binding string, as used by ModifyBinding: address first, then
        ''' port, then host.
        ''' </summary>
        Private Enum BindingInformationElement
            IPAddress = 0
            Port = 1
            Host = 2
        End Enum

        Private _Binding As Microsoft.Web.Administration.Binding

        Public Overrides ReadOnly Property Protocol() As String
            Get
                Return _Binding.Protocol
            End Get
        End Property

        Public Overrides ReadOnly Property EndPoint() As IPEndPoint
            Get
                Return _Binding.EndPoint
            End Get
        End Property

        Protected Overrides Sub OnIPAddressChanged(ByVal Address As System.Net.IPAddress)
            Dim IPAddressString As String = Address.ToString()
            If IPAddressString = "0.0.0.0" Then IPAddressString = "*"
            If Address.AddressFamily = Sockets.AddressFamily.InterNetworkV6 Then IPAddressString = "[" & IPAddressString & "]"
            ModifyBinding(BindingInformationElement.IPAddress, IPAddressString)
        End Sub

        ''' <summary>
        ''' Writes the new port into the port field of the binding string.
        ''' </summary>
        Protected Overrides Sub OnPortChanged(ByVal Port As Integer)
            ModifyBinding(BindingInformationElement.Port, Port)
        End Sub

        ''' <summary>
        ''' The getter reads the library's host, while the setter rewrites the binding string
        ''' without checking the value.
        ''' </summary>
        Public Overrides Property Host() As String
            Get
                Return _Binding.Host
            End Get
            Set(ByVal value As String)
                ModifyBinding(BindingInformationElement.Host, value)
            End Set
        End Property

        Public Overrides Property CertificateHash() As Byte()
            Get
                Return _Binding.CertificateHash
            End Get
            Set(ByVal value As Byte())
                _Binding.CertificateHash = value
            End Set
        End Property

        Public Overrides Property CertificateStoreName() As String
            Get
                Return _Binding.CertificateStoreName
            End Get
            Set(ByVal value As String)
                _Binding.CertificateStoreName = value
            End Set
        End Property

        Public Overrides ReadOnly Property Site() As IWebSite
            Get
                Return _Site
            End Get
        End Property

        ''' <summary>
        ''' Keeps the owning site for the Site property and the library binding that every other
        ''' member reads and writes.
        ''' </summary>
        Public Sub New(ByVal Site As IIS7Site, ByVal Binding As Microsoft.Web.Administration.Binding)
            _Site = Site
            _Binding = Binding
        End Sub

        Public ReadOnly Property Binding() As Microsoft.Web.Administration.Binding
            Get
                Return _Binding
            End Get
        End Property

        ''' <summary>
        ''' Replaces one field and joins the fields again, e.g. setting Port to 8080 on "*:80:"
        ''' gives "*:8080:". The string is split at its last two colons, as an IPv6 address, such
        ''' as "[::1]", holds colons of its own.
        ''' </summary>
        Private Sub ModifyBinding(ByVal Element As BindingInformationElement, ByVal Value As Object)
            ' The lookahead matches only a colon that has at most one more colon after it, so
            ' "[::1]:80:host" splits into "[::1]", "80" and "host". A string with fewer than two
            ' colons yields fewer fields, and writing the host then throws
            ' IndexOutOfRangeException.
            Dim BindingInformation() As String = Text.RegularExpressions.Regex.Split(_Binding.BindingInformation, ":(?=[^:]*(?::[^:]*)?$)")
            ' Value.ToString turns the integer port into text.
            BindingInformation(CInt(Element)) = Value.ToString()
            _Binding.BindingInformation = String.Join(":", BindingInformation)
        End Sub
    End Class

End Namespace
