' Holds anonymous authentication settings for IIS 7, which the inherited Apply writes to the
' anonymousAuthentication section of the server configuration. The user name and password stay in
' memory until Apply runs.
Imports Microsoft.Web.Administration

Namespace IIS7

	Public Class IIS7AnonymousAuthenticationConfiguration
		Inherits IIS7AuthenticationMethodConfiguration

		Implements IAnonymousAuthenticationConfiguration

		Private _UserName As String
		Private _Password As String

		Public Property UserName() As String Implements IAnonymousAuthenticationConfiguration.UserName
			Get
				Return _UserName
			End Get
			Set(ByVal value As String)
				_UserName = value
			End Set
		End Property

		Public Property Password() As String Implements IAnonymousAuthenticationConfiguration.Password
			Get
				Return _Password
			End Get
			Set(ByVal value As String)
				_Password = value
			End Set
		End Property

		''' <summary>
		''' Apply fetches this section at the component's full path.
		''' </summary>
		Protected Overrides ReadOnly Property ConfigurationSectionPath() As String
			Get
				Return "system.webServer/security/authentication/anonymousAuthentication"
			End Get
		End Property

		''' <summary>
		''' Called by the base Apply after it has written the enabled flag, with the same section,
		''' so both values are written together with it.
		''' </summary>
		Protected Overrides Sub ApplySpecificConfiguration(ByVal ConfigSection As ConfigurationSection)
			ConfigSection("username") = UserName
			ConfigSection("password") = Password
		End Sub

	End Class

End Namespace
