''' <summary>
''' Virtual directory under an application, with an editable physical path.
''' </summary>
Public Interface IVirtualDirectory
    Inherits IWebComponent

    ReadOnly Property Path() As String
    Property PhysicalPath() As String
    ReadOnly Property Application() As IApplication

End Interface
