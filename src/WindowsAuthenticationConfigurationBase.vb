''' <summary>
''' Abstract base marking an authentication setting as the Windows method. It adds no members.
''' </summary>
Public MustInherit Class WindowsAuthenticationConfigurationBase
    Inherits AuthenticationMethodConfigurationBase
    Implements IWindowsAuthenticationConfiguration

End Class
