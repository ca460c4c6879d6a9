' Base for a web application within a site, taking its server from that site. Subclasses supply
' the path, pool name and virtual directories keyed by path, and this class derives the full path
' and the root directory from them.
Imports System.Collections.Generic

Public MustInherit Class ApplicationBase
	Inherits WebComponentBase

	Implements IApplication

	Protected _Site As IWebSite

	Public MustOverride ReadOnly Property Path() As String Implements IApplication.Path

	Public MustOverride Property ApplicationPoolName() As String Implements IApplication.ApplicationPoolName

	Public MustOverride ReadOnly Property VirtualDirectories() As Dictionary(Of String, IVirtualDirectory) Implements IApplication.VirtualDirectories

	Public MustOverride Function AddVirtualDirectory(ByVal Path As String, ByVal PhysicalPath As String) As IVirtualDirectory Implements IApplication.AddVirtualDirectory

	Public MustOverride Sub RemoveVirtualDirectory(ByVal Path As String) Implements IApplication.RemoveVirtualDirectory

	''' <summary>
	''' The root application, whose Path is "/", shares the site's full path. Any other adds its
	''' own, so Path "/shop" gives the site path followed by "/shop".
	''' </summary>
	Public Overrides ReadOnly Property FullPath() As String
		Get
			Dim SiteFullPath = Site.FullPath
			If Path <> "/" Then
				SiteFullPath += Path
			End If
			Return SiteFullPath
		End Get
	End Property

	''' <summary>
	''' Throws KeyNotFoundException when no directory is keyed "/".
	''' </summary>
	Public ReadOnly Property RootVirtualDirectory() As IVirtualDirectory Implements IApplication.RootVirtualDirectory
		Get
			Return VirtualDirectories("/")
		End Get
	End Property

	Protected ReadOnly Property Site() As IWebSite
		Get
			Return _Site
		End Get
	End Property

	Public Sub New(ByVal Site As IWebSite)
		MyBase.New(Site.Server)
		_Site = Site
	End Sub

End Class
