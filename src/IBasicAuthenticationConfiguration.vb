''' <summary>
''' Settings for basic authentication; it has none beyond Enabled.
''' </summary>
Public Interface IBasicAuthenticationConfiguration
    Inherits IAuthenticationMethodConfiguration

End Interface
