' IIS5 variant of the ADSI binding. The certificate hash and store name always read as Nothing and
' writes to them are dropped, and both constructors pass straight through to the base.
Imports System.DirectoryServices

Namespace IISAdsi
Public Class IIS5Binding
    Inherits IISAdsiBinding

    Public Overrides Property CertificateHash() As Byte()
        Get
            Return Nothing
        End Get
        Set(ByVal value As Byte())

        End Set
    End Property

    Public Overrides Property CertificateStoreName() As String
        Get
            Return Nothing
        End Get
        Set(ByVal value As String)

        End Set
    End Property
    ''' <summary>
    ''' Builds the binding from its metabase representation string.
    ''' </summary>
    Public Sub New(ByVal Site As IISAdsiSite, ByVal BindingMetabasePropertyRepresentation As String, ByVal Secure As Boolean)
        MyBase.New(Site, BindingMetabasePropertyRepresentation, Secure)
    End Sub

    ''' <summary>
    ''' Builds the binding from parts, defaulting to empty IP and host and not secure.
    ''' </summary>
    Public Sub New(ByVal Site As IISAdsiSite, ByVal Port As Integer, Optional ByVal IPAddress As String = "", Optional ByVal HostHeader As String = "", Optional ByVal Secure As Boolean = False)
        MyBase.New(Site, Port, IPAddress, HostHeader, Secure)
    End Sub
End Class
End Namespace
