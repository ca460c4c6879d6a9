''' <summary>
''' Base for anonymous authentication settings, adding a user name and password, which subclasses
''' store, to the inherited Enabled flag and Apply step.
''' </summary>
Public MustInherit Class AnonymousAuthenticationConfigurationBase
    Inherits AuthenticationMethodConfigurationBase

    Implements IAnonymousAuthenticationConfiguration

    Protected Sub New()
    End Sub

    Public MustOverride Property UserName() As String Implements IAnonymousAuthenticationConfiguration.UserName

    Public MustOverride Property Password() As String Implements IAnonymousAuthenticationConfiguration.Password

End Class
