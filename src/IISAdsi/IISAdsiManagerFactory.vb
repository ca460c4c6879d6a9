Namespace IISAdsi
    ''' <summary>
    ''' Leaves building local and remote web-server managers to derived classes, but supplies one
    ''' shared mapping from an authentication method to a new configuration object. Because that
    ''' mapping is not overridable, every derived factory hands out the same three configuration
    ''' types.
    ''' </summary>
    Public MustInherit Class IISAdsiManagerFactory
        Implements IWebServerManagerFactory

        Public MustOverride Function InstantiateManager() As IWebServerManager Implements IWebServerManagerFactory.InstantiateManager
        ''' <summary>
        ''' The base class places no check on ServerName; derived classes decide how the connection
        ''' is made.
        ''' </summary>
        Public MustOverride Function OpenRemoteManager(ByVal ServerName As String) As IWebServerManager Implements IWebServerManagerFactory.OpenRemoteManager

        ''' <summary>
        ''' Only Anonymous, Windows and Basic are supported. Any other method throws.
        ''' </summary>
        Public Function CreateAuthenticationMethodConfiguration(ByVal Method As WebServerManagement.AuthenticationMethod) As IAuthenticationMethodConfiguration Implements IWebServerManagerFactory.CreateAuthenticationMethodConfiguration
            ' Each call builds a new instance, so separate callers never share one configuration
            ' object.
            Select Case Method
                Case WebServerManagement.AuthenticationMethod.Anonymous
                    Return New IISAdsiAnonymousAuthenticationConfiguration()

                Case WebServerManagement.AuthenticationMethod.Windows
                    Return New IISAdsiWindowsAuthenticationConfiguration()

                Case WebServerManagement.AuthenticationMethod.Basic
                    Return New IISAdsiBasicAuthenticationConfiguration()

                ' Any other value, including an integer cast to the enum that names no member,
                ' ends up here and raises a general Exception rather than returning Nothing.
                Case Else
                    Throw New Exception("Invalid or unsupported authentication method")
            End Select

        End Function

    End Class

End Namespace
