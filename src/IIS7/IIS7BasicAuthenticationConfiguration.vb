' Holds Basic authentication settings for IIS 7. Apply writes only the enabled flag, to the
' section named here.
Imports Microsoft.Web.Administration

Namespace IIS7

    Public Class IIS7BasicAuthenticationConfiguration
        Inherits IIS7AuthenticationMethodConfiguration

        Implements IBasicAuthenticationConfiguration

        ''' <summary>
        ''' The base Apply looks up this section at the component's path.
        ''' </summary>
        Protected Overrides ReadOnly Property ConfigurationSectionPath() As String
            Get
                Return "system.webServer/security/authentication/basicAuthentication"
            End Get
        End Property

        Protected Overrides Sub ApplySpecificConfiguration(ByVal ConfigSection As ConfigurationSection)
            'No Additional configuration needed.
        End Sub

    End Class

End Namespace
