' Gives a read-only view of one IIS 7 ISAPI filter entry. Each property reads an attribute of the
' configuration element on demand, so the values reflect the element as it is at that moment.
Imports System.IO

Imports Microsoft.Web.Administration

Namespace IIS7

	Public Class IIS7IsapiFilter
		Implements IIsapiFilter

		Private _Filter As ConfigurationElement

		Public ReadOnly Property Name() As String Implements IIsapiFilter.Name
			Get
				Return CType(Filter("name"), String)
			End Get
		End Property

		Public ReadOnly Property Enabled() As Boolean Implements IIsapiFilter.Enabled
			Get
				Return CType(Filter("enabled"), Boolean)
			End Get
		End Property

		Public ReadOnly Property EnableCache() As Boolean Implements IIsapiFilter.EnableCache
			Get
				Return CType(Filter("enableCache"), Boolean)
			End Get
		End Property

		''' <summary>
		''' Passes the path attribute through IIS7Manager.ResolvePathParameters and wraps it in a
		''' new FileInfo on each read, without checking that the file exists.
		''' </summary>
		Public ReadOnly Property Library() As System.IO.FileInfo Implements IIsapiFilter.Library
			Get
				Dim Path As String = IIS7Manager.ResolvePathParameters(CType(Filter("path"), String))
				Return New FileInfo(Path)
			End Get
		End Property

		Public Sub New(ByVal Filter As ConfigurationElement)
			_Filter = Filter
		End Sub

		Private ReadOnly Property Filter() As ConfigurationElement
			Get
				Return _Filter
			End Get
		End Property

	End Class

End Namespace
