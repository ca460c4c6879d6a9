' Windows authentication settings for IIS7. Names the windowsAuthentication section and adds no
' settings of its own beyond what the base class applies.
Imports Microsoft.Web.Administration

Namespace IIS7
Public Class IIS7WindowsAuthenticationConfiguration
    Inherits IIS7AuthenticationMethodConfiguration
    Implements IWindowsAuthenticationConfiguration

    Protected Overrides ReadOnly Property ConfigurationSectionPath() As String
        Get
            Return "system.webServer/security/authentication/windowsAuthentication"
        End Get
    End Property

    Protected Overrides Sub ApplySpecificConfiguration(ByVal ConfigSection As Microsoft.Web.Administration.ConfigurationSection)

    End Sub

End Class
End Namespace
