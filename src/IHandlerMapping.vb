''' <summary>
''' Read-only handler mapping: name, path, verb list and script processor.
''' </summary>
Public Interface IHandlerMapping

    ReadOnly Property Name() As String
    ReadOnly Property Path() As String
    ReadOnly Property Verbs() As List(Of String)
    ReadOnly Property ScriptProcessor() As String

End Interface
