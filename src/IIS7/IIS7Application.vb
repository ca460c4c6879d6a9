' Wraps one IIS 7 application from Microsoft.Web.Administration for the server-neutral
' ApplicationBase. Virtual directories and handler mappings are read once and cached, and callers
' get copies of those collections. Adding or removing a directory changes both the IIS element
' collection and the cache. Authentication and request-size settings go through the IIS7Manager
' reached via the owning site, and script maps are not used here.
Imports System.Collections.Generic

Imports Microsoft.Web.Administration

Namespace IIS7

	Public Class IIS7Application
		Inherits ApplicationBase

		''' <summary>
		''' Stays Nothing until VirtualDirectories is first read. After that, it must be kept in
		''' step with the IIS collection.
		''' </summary>
		Private _VirtualDirectories As Dictionary(Of String, IVirtualDirectory)
		Private _HandlerMappings As List(Of IHandlerMapping) = Nothing

		Private Application As Application

		Public Overrides ReadOnly Property Path() As String
			Get
				Return Application.Path
			End Get
		End Property

		Public Overrides Property ApplicationPoolName() As String
			Get
				Return Application.ApplicationPoolName
			End Get
			Set(ByVal value As String)
				Application.ApplicationPoolName = value
			End Set
		End Property

		''' <summary>
		''' Builds the cache from IIS on first read, keyed by each directory's path, and returns a
		''' new dictionary each time. Adding to the returned dictionary changes neither the cache
		''' nor IIS, so use AddVirtualDirectory instead. Two IIS directories with the same path
		''' would make Add throw.
		''' </summary>
		Public Overrides ReadOnly Property VirtualDirectories() As Dictionary(Of String, IVirtualDirectory)
			Get
				If _VirtualDirectories Is Nothing Then
					_VirtualDirectories = New Dictionary(Of String, IVirtualDirectory)()
					For Each DirectoryElement As VirtualDirectory In Application.VirtualDirectories
						Dim CurrentDirectory As New IIS7VirtualDirectory(Me, DirectoryElement)
						_VirtualDirectories.Add(CurrentDirectory.Path, CurrentDirectory)
					Next
				End If
				Return New Dictionary(Of String, IVirtualDirectory)(_VirtualDirectories)
			End Get
		End Property

		''' <summary>
		''' IIS creates the element first. The cache is updated only if it is already built, because
		''' a later first read picks the new directory up from IIS.
		''' </summary>
		Public Overrides Function AddVirtualDirectory(ByVal Path As String, ByVal PhysicalPath As String) As IVirtualDirectory
			Dim NewVirtualDirectory As New IIS7VirtualDirectory(Me, Application.VirtualDirectories.Add(Path, PhysicalPath))
			If _VirtualDirectories IsNot Nothing Then
				_VirtualDirectories.Add(NewVirtualDirectory.Path, NewVirtualDirectory)
			End If
			Return NewVirtualDirectory
		End Function

		''' <summary>
		''' Drops the cache entry if there is one, then removes the IIS element only when the lookup
		''' by path returns one, so an unknown path does nothing.
		''' </summary>
		Public Overrides Sub RemoveVirtualDirectory(ByVal Path As String)
			If _VirtualDirectories IsNot Nothing AndAlso _VirtualDirectories.ContainsKey(Path) Then
				_VirtualDirectories.Remove(Path)
			End If
			Dim DirectoryToRemove As VirtualDirectory = Application.VirtualDirectories(Path)
			If DirectoryToRemove IsNot Nothing Then
				Application.VirtualDirectories.Remove(DirectoryToRemove)
			End If
		End Sub

		''' <summary>
		''' Passes itself to the manager so the settings are written at this application's path.
		''' </summary>
		Public Overrides Sub ConfigureAuthenticationMethod(ByVal Configuration As AuthenticationMethodConfigurationBase)
			IIS7Server.ConfigureAuthenticationMethod(Configuration, Me)
		End Sub

		''' <summary>
		''' Reads the handlers section of this application's web configuration once. Later calls
		''' copy the cached list, so changes made in IIS after the first read are not seen.
		''' </summary>
		Public Overrides ReadOnly Property HandlerMappings() As System.Collections.Generic.List(Of IHandlerMapping)
			Get
				If _HandlerMappings Is Nothing Then
					Dim SiteConfiguration = Application.GetWebConfiguration()
					_HandlerMappings = IIS7Manager.GetHandlerMappings(SiteConfiguration.GetSection("system.webServer/handlers"))
				End If
				Return New List(Of IHandlerMapping)(_HandlerMappings)
			End Get
		End Property

		''' <summary>
		''' Always returns a new empty list, and the add and remove calls below do nothing.
		''' </summary>
		Public Overrides ReadOnly Property ScriptMaps() As List(Of ScriptMap)
			Get
				Return New List(Of ScriptMap)
			End Get
		End Property

		Public Overrides Sub AddScriptMap(ByVal ScriptMap As ScriptMap)
			'Ignore this, not needed in IIS7
		End Sub

		Public Overrides Sub RemoveScriptMap(ByVal ScriptMap As ScriptMap)
			'Ignore this, not needed in IIS7
		End Sub

		''' <summary>
		''' Each get and set loads this application's web configuration afresh and hands it to the
		''' manager.
		''' </summary>
		Public Overrides Property RequestContentLengthLimit() As Long
			Get
				Return IIS7Manager.GetRequestContentLengthLimit(Application.GetWebConfiguration())
			End Get
			Set(ByVal value As Long)
				IIS7Server.SetRequestContentLengthLimit(Application.GetWebConfiguration(), value)
			End Set
		End Property

		Public Sub New(ByVal Site As IIS7Site, ByVal Application As Application)
			MyBase.New(Site)
			Me.Application = Application
		End Sub

		''' <summary>
		''' The constructor accepts only an IIS7Site, which this cast relies on.
		''' </summary>
		Public ReadOnly Property SiteImplementation() As IIS7Site
			Get
				Return CType(Site, IIS7Site)
			End Get
		End Property

		Public ReadOnly Property IIS7Server() As IIS7Manager
			Get
				Return SiteImplementation.IIS7Server
			End Get
		End Property
	End Class

End Namespace
