''' <summary>
''' A site's application: its path, an editable pool name, and string-keyed virtual directories,
''' with calls to add or remove one.
''' </summary>
Public Interface IApplication
    Inherits IWebComponent

    ReadOnly Property Path() As String
    Property ApplicationPoolName() As String
    ReadOnly Property VirtualDirectories() As Dictionary(Of String, IVirtualDirectory)
    ReadOnly Property RootVirtualDirectory() As IVirtualDirectory
    Function AddVirtualDirectory(ByVal Path As String, ByVal PhysicalPath As String) As IVirtualDirectory
    Sub RemoveVirtualDirectory(ByVal Path As String)

End Interface
