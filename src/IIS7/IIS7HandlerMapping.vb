' Gives a read-only view of one handlers entry in the IIS 7 configuration, reading its name, path,
' verbs and script processor from the element's attributes.
Imports Microsoft.Web.Administration

Namespace IIS7

	Public Class IIS7HandlerMapping
		Implements IHandlerMapping

		Private _Verbs As List(Of String) = Nothing
		Private _HandlerMapping As ConfigurationElement

		Public ReadOnly Property Name() As String Implements IHandlerMapping.Name
			Get
				Return CType(HandlerMapping("name"), String)
			End Get
		End Property

		Public ReadOnly Property Path() As String Implements IHandlerMapping.Path
			Get
				Return CType(HandlerMapping("path"), String)
			End Get
		End Property

		''' <summary>
		''' Splits the verb attribute on commas once and keeps the result, so "GET,HEAD,POST" gives
		''' three entries, with spaces left untrimmed. The same list object is returned each time,
		''' so a caller's edits stay in this object and are not written back to the element.
		''' </summary>
		Public ReadOnly Property Verbs() As List(Of String) Implements IHandlerMapping.Verbs
			Get
				If _Verbs Is Nothing Then
					_Verbs = New List(Of String)(HandlerMapping("verb").ToString().Split(","c))
				End If
				Return _Verbs
			End Get
		End Property

		Public ReadOnly Property ScriptProcessor() As String Implements IHandlerMapping.ScriptProcessor
			Get
				Return CType(HandlerMapping("scriptProcessor"), String)
			End Get
		End Property

		Public Sub New(ByVal HandlerMapping As ConfigurationElement)
			_HandlerMapping = HandlerMapping
		End Sub

		Private ReadOnly Property HandlerMapping() As ConfigurationElement
			Get
				Return _HandlerMapping
			End Get
		End Property

	End Class

End Namespace
