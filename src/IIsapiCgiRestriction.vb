' An allow-or-deny entry for a library file, with a description.
Imports System.IO

Public Interface IIsapiCgiRestriction

    ReadOnly Property Description() As String
    ReadOnly Property Library() As FileInfo
    Property Allowed() As Boolean

End Interface
