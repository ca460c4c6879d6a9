' IIS5 variant of the ADSI site. Its factory hooks make the base class build IIS5 applications and
' IIS5 bindings, and its process scope is fixed at out of process.
Imports System.DirectoryServices


Namespace IISAdsi
Public Class IIS5Site
    Inherits IISAdsiSite

    Protected Overrides Function CreateApplication(ByVal Site As IISAdsiSite, ByVal Application As System.DirectoryServices.DirectoryEntry) As IISAdsiApplication
        Return New IIS5Application(Site, Application)
    End Function

    ''' <summary>
    ''' The two binding overloads match the two IIS5Binding constructors, building from parts or
    ''' from the metabase string.
    ''' </summary>
    Protected Overrides Function CreateBinding(ByVal Site As IISAdsiSite, ByVal Port As Integer, Optional ByVal IPAddress As String = "", Optional ByVal HostHeader As String = "", Optional ByVal Secure As Boolean = False) As IISAdsiBinding
        Return New IIS5Binding(Site, Port, IPAddress, HostHeader, Secure)
    End Function

    Protected Overrides Function CreateBinding(ByVal Site As IISAdsiSite, ByVal BindingMetabasePropertyRepresentation As String, ByVal Secure As Boolean) As IISAdsiBinding
        Return New IIS5Binding(Site, BindingMetabasePropertyRepresentation, Secure)
    End Function

    Public Sub New(ByVal ServerManager As IISAdsiManager, ByVal Site As DirectoryEntry)

        MyBase.New(ServerManager, Site)

    End Sub

    Protected Overrides ReadOnly Property ProcessScope() As IISAdsiSite.ApplicationProcessScope
        Get
            ' Always OutOfProcess for this variant, whatever the site's settings.
            Return IISAdsiSite.ApplicationProcessScope.OutOfProcess
        End Get
    End Property

End Class
End Namespace
