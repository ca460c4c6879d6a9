''' <summary>
''' Settings for Basic authentication, which has only the inherited Enabled flag and Apply.
''' </summary>
Public MustInherit Class BasicAuthenticationConfigurationBase
    Inherits AuthenticationMethodConfigurationBase

    Implements IBasicAuthenticationConfiguration

    Protected Sub New()
    End Sub

End Class
