''' <summary>
''' Common contract for authentication method settings: only an Enabled flag.
''' </summary>
Public Interface IAuthenticationMethodConfiguration

    Property Enabled() As Boolean

End Interface
