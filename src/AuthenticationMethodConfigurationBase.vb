''' <summary>
''' Holds one authentication method's Enabled flag, which stays false until set, and leaves Apply,
''' which pushes the settings to a target, to subclasses.
''' </summary>
Public MustInherit Class AuthenticationMethodConfigurationBase
	Implements IAuthenticationMethodConfiguration

	Private _Enabled As Boolean = False

	Public Property Enabled() As Boolean Implements IAuthenticationMethodConfiguration.Enabled
		Get
			Return _Enabled
		End Get
		Set(ByVal value As Boolean)
			_Enabled = value
		End Set
	End Property

	Public MustOverride Sub Apply(ByVal Data As Object)

End Class
