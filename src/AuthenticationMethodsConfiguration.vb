''' <summary>
''' Holds the anonymous, Windows and Basic authentication settings, each created once by the server
''' factory in the constructor and kept for the life of this object.
''' </summary>
Public Class AuthenticationMethodsConfiguration

	Private _AnonymousAuthentication As IAnonymousAuthenticationConfiguration
	Private _WindowsAuthentication As IWindowsAuthenticationConfiguration
	Private _BasicAuthentication As IBasicAuthenticationConfiguration

	Public ReadOnly Property AnonymousAuthentication() As IAnonymousAuthenticationConfiguration
		Get
			Return _AnonymousAuthentication
		End Get
	End Property

	Public ReadOnly Property WindowsAuthentication() As IWindowsAuthenticationConfiguration
		Get
			Return _WindowsAuthentication
		End Get
	End Property

	Public ReadOnly Property BasicAuthentication() As IBasicAuthenticationConfiguration
		Get
			Return _BasicAuthentication
		End Get
	End Property

	''' <summary>
	''' Builds a new list on each call, always in the order anonymous, Windows, Basic. The list
	''' holds the same objects, so edits to an entry reach the properties above, while adding or
	''' removing entries changes nothing here.
	''' </summary>
	Public ReadOnly Property AuthenticationMethods() As List(Of IAuthenticationMethodConfiguration)
		Get
			Dim Methods As New List(Of IAuthenticationMethodConfiguration)()
			Methods.Add(AnonymousAuthentication)
			Methods.Add(WindowsAuthentication)
			Methods.Add(BasicAuthentication)
			Return Methods
		End Get
	End Property

	''' <summary>
	''' The factory chooses the concrete type for each method.
	''' </summary>
	Public Sub New(ByVal ServerFactory As IWebServerManagerFactory)
		_AnonymousAuthentication = ServerFactory.CreateAuthenticationMethodConfiguration(WebServerManagement.AuthenticationMethod.Anonymous)
		_WindowsAuthentication = ServerFactory.CreateAuthenticationMethodConfiguration(WebServerManagement.AuthenticationMethod.Windows)
		_BasicAuthentication = ServerFactory.CreateAuthenticationMethodConfiguration(WebServerManagement.AuthenticationMethod.Basic)
	End Sub

End Class
