' Writes one authentication method's settings to IIS 7. Apply opens the server's applicationHost
' configuration and takes the subclass's section at the target component's full path. It then sets
' enabled and lets the subclass write its own attributes.
Imports Microsoft.Web.Administration

Namespace IIS7

	Public MustInherit Class IIS7AuthenticationMethodConfiguration
		Inherits AuthenticationMethodConfigurationBase

		Protected MustOverride Sub ApplySpecificConfiguration(ByVal ConfigSection As ConfigurationSection)

		Protected MustOverride ReadOnly Property ConfigurationSectionPath() As String

		Protected Sub New()
		End Sub

		''' <summary>
		''' Data must be an IWebComponent whose Server is an IIS7Manager, otherwise CType throws
		''' InvalidCastException. A Data of Nothing fails when Server is read.
		''' </summary>
		Public Overrides Sub Apply(ByVal Data As Object)
			Dim ApplicationConfiguration As Microsoft.Web.Administration.Configuration

			Dim SiteComponent As IWebComponent = CType(Data, IWebComponent)
			Dim ConfigSection As ConfigurationSection
			Dim Server As IIS7Manager = CType(SiteComponent.Server, IIS7Manager)
			ApplicationConfiguration = Server.IIS7Server.GetApplicationHostConfiguration()
			ConfigSection = ApplicationConfiguration.GetSection(ConfigurationSectionPath, SiteComponent.FullPath)
			ConfigSection("enabled") = Me.Enabled
			ApplySpecificConfiguration(ConfigSection)
		End Sub

	End Class
End Namespace
