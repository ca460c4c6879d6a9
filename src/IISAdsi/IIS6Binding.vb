' Adds the IIS 6 certificate settings to a site binding. The hash and store name are read from and
' written to the site's own entry, not kept per binding, so every binding of a site sees the same
' values.
Imports System.Net
Imports System.DirectoryServices

Namespace IISAdsi

    Public Class IIS6Binding

        Inherits IISAdsiBinding

        Public Overrides Property CertificateHash() As Byte()
            Get
                ' SSLCertHash holds hex-digit strings, each turned into one byte, e.g. "1F"
                ' becomes 31. If the property is unset, HashDigits is Nothing and reading Length
                ' throws.
                Dim HashDigits As Object() = SiteImplementation.Properties("SSLCertHash").Value
                ' The upper bound is Length - 1, so an empty digit list gives an empty byte array.
                Dim Hash(HashDigits.Length - 1) As Byte

                Dim Index As Integer = 0

                For Each Digit As String In HashDigits
                    Hash(Index) = Convert.ToByte(Digit, 16)

                    Index += 1
                Next

                Return Hash
            End Get
            Set(ByVal value As Byte())
                ' Each byte becomes two upper-case hex digits, e.g. 31 becomes "1F". This is the
                ' reverse of the getter, so a value that is written and then read back comes out
                ' the same.
                SiteImplementation.Properties("SSLCertHash").Value = Array.ConvertAll(value, Function(b) b.ToString("X2"))
            End Set
        End Property

        Public Overrides Property CertificateStoreName() As String
            Get
                Return SiteImplementation.Properties("SSLStoreName").Value
            End Get
            Set(ByVal value As String)
                SiteImplementation.Properties("SSLStoreName").Value = value
            End Set
        End Property

        Public Sub New(ByVal Site As IISAdsiSite, ByVal BindingMetabasePropertyRepresentation As String, ByVal Secure As Boolean)
            MyBase.New(Site, BindingMetabasePropertyRepresentation, Secure)
        End Sub

        Public Sub New(ByVal Site As IISAdsiSite, ByVal Port As Integer, Optional ByVal IPAddress As String = "", Optional ByVal HostHeader As String = "", Optional ByVal Secure As Boolean = False)
            MyBase.New(Site, Port, IPAddress, HostHeader, Secure)
        End Sub

    End Class

End Namespace
