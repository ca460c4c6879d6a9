''' <summary>
''' Authentication method setting that also carries a user name and password.
''' </summary>
Public Interface IAnonymousAuthenticationConfiguration
    Inherits IAuthenticationMethodConfiguration

    Property UserName As String
    Property Password As String

End Interface
