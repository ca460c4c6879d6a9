' Makes an ADSI site produce IIS 6 applications and bindings through the base class's factory
' methods, and reports a pooled process scope for its applications. A binding comes either from a
' port with an optional address and host, or from the metabase "address:port:host" string.
Imports System.DirectoryServices

Namespace IISAdsi

    Public Class IIS6Site

        Inherits IISAdsiSite

        Protected Overrides Function CreateApplication(ByVal Site As IISAdsiSite, ByVal Application As System.DirectoryServices.DirectoryEntry) As IISAdsiApplication
            Return New IIS6Application(Site, Application)
        End Function

        Protected Overrides Function CreateBinding(ByVal Site As IISAdsiSite, ByVal Port As Integer, Optional ByVal IPAddress As String = "", Optional ByVal HostHeader As String = "", Optional ByVal Secure As Boolean = False) As IISAdsi.IISAdsiBinding
            Return New IIS6Binding(Site, Port, IPAddress, HostHeader, Secure)
        End Function

        ''' <summary>
        ''' The string is parsed by the IISAdsiBinding constructor. That constructor throws unless
        ''' the string splits into exactly three parts with a numeric port.
        ''' </summary>
        Protected Overrides Function CreateBinding(ByVal Site As IISAdsiSite, ByVal BindingMetabasePropertyRepresentation As String, ByVal Secure As Boolean) As IISAdsiBinding
            Return New IIS6Binding(Site, BindingMetabasePropertyRepresentation, Secure)
        End Function

        Public Sub New(ByVal ServerManager As IISAdsiManager, ByVal Site As DirectoryEntry)
            MyBase.New(ServerManager, Site)
        End Sub

        ''' <summary>
        ''' A fixed value: every IIS 6 site reports Pooled.
        ''' </summary>
        Protected Overrides ReadOnly Property ProcessScope() As ApplicationProcessScope
            Get
                Return ApplicationProcessScope.Pooled
            End Get
        End Property

    End Class

End Namespace
