''' <summary>
''' Settings for Windows authentication; it has none beyond Enabled.
''' </summary>
Public Interface IWindowsAuthenticationConfiguration
    Inherits IAuthenticationMethodConfiguration

End Interface
