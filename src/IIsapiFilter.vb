' Read-only filter entry: its name, its enabled and cache flags, and its library file.
Imports System.IO

Public Interface IIsapiFilter
    ReadOnly Property Name() As String
    ReadOnly Property Enabled() As Boolean
    ReadOnly Property EnableCache() As Boolean
    ReadOnly Property Library() As FileInfo
End Interface
