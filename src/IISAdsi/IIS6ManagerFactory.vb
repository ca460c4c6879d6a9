' Creates IIS 6 managers, either for the local server or for a named remote server, for the shared
' ADSI factory base.
Namespace IISAdsi

    Public Class IIS6ManagerFactory

        Inherits IISAdsiManagerFactory

        Public Sub New()
        End Sub

        Public Overrides Function InstantiateManager() As Web.Servers.IWebServerManager
            Return New IIS6Manager()
        End Function

        Public Overrides Function OpenRemoteManager(ByVal ServerName As String) As Web.Servers.IWebServerManager
            Return New IIS6Manager(ServerName)
        End Function

    End Class

End Namespace
