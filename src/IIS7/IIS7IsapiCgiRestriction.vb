' Wraps one IIS 7 ISAPI/CGI restriction entry. It reads the entry's description and library path,
' and reads or writes whether the entry is allowed, directly on the configuration element.
Imports System.IO

Imports Microsoft.Web.Administration

Namespace IIS7

	Public Class IIS7IsapiCgiRestriction
		Implements IIsapiCgiRestriction

		Private _Restriction As ConfigurationElement

		Public ReadOnly Property Description() As String Implements IIsapiCgiRestriction.Description
			Get
				Return CType(Restriction("description"), String)
			End Get
		End Property

		''' <summary>
		''' Passes the stored path through IIS7Manager.ResolvePathParameters and builds a new
		''' FileInfo on each read, without checking that the file exists.
		''' </summary>
		Public ReadOnly Property Library() As System.IO.FileInfo Implements IIsapiCgiRestriction.Library
			Get
				Dim Path As String = IIS7Manager.ResolvePathParameters(CType(Restriction("path"), String))
				Return New FileInfo(Path)
			End Get
		End Property

		Public Property Allowed() As Boolean Implements IIsapiCgiRestriction.Allowed
			Get
				Return CType(Restriction("allowed"), Boolean)
			End Get
			Set(ByVal value As Boolean)
				' Written to the element at once; nothing here saves the configuration.
				Restriction("allowed") = value
			End Set
		End Property

		Public Sub New(ByVal Restriction As ConfigurationElement)
			_Restriction = Restriction
		End Sub

		Private ReadOnly Property Restriction() As ConfigurationElement
			Get
				Return _Restriction
			End Get
		End Property

	End Class

End Namespace
