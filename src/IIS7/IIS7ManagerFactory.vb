' Creates IIS7 managers, either local or for a named remote server, and maps each supported
' authentication method to its IIS7 configuration object.
Namespace IIS7
Public Class IIS7ManagerFactory
    Implements IWebServerManagerFactory

    Public Function InstantiateManager() As IWebServerManager Implements IWebServerManagerFactory.InstantiateManager

        Return New IIS7Manager

    End Function

    Public Function OpenRemoteManager(ByVal ServerName As String) As IWebServerManager Implements IWebServerManagerFactory.OpenRemoteManager

        ' The server name goes to ServerManager.OpenRemote in the manager's constructor.
        Return New IIS7Manager(ServerName)

    End Function

    Public Function CreateAuthenticationMethodConfiguration(ByVal Method As WebServerManagement.AuthenticationMethod) As IAuthenticationMethodConfiguration Implements IWebServerManagerFactory.CreateAuthenticationMethodConfiguration

        ' Only Anonymous, Windows and Basic are handled, and any other value throws. A new method
        ' needs both a case here and an IIS7 configuration class.
        Select Case Method
            Case WebServerManagement.AuthenticationMethod.Anonymous
                Return New IIS7AnonymousAuthenticationConfiguration
            Case WebServerManagement.AuthenticationMethod.Windows
                Return New IIS7WindowsAuthenticationConfiguration
            Case WebServerManagement.AuthenticationMethod.Basic
                Return New IIS7BasicAuthenticationConfiguration
            Case Else
                Throw New Exception("Invalid or unsupported authentication method")
        End Select

    End Function

End Class
End Namespace
