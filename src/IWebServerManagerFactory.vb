''' <summary>
''' Creates a local or named remote server manager, and an authentication method setting for a
''' chosen AuthenticationMethod.
''' </summary>
Public Interface IWebServerManagerFactory

    Function InstantiateManager() As IWebServerManager
    Function OpenRemoteManager(ByVal ServerName As String) As IWebServerManager

    Function CreateAuthenticationMethodConfiguration(ByVal Method As WebServerManagement.AuthenticationMethod) As IAuthenticationMethodConfiguration

End Interface
