' A read-only view of an ISAPI filter node in the metabase: its node name, its enabled and cache
' flags, and its DLL path as a FileInfo.
Imports System.DirectoryServices
Imports System.IO

Namespace IISAdsi

    Public Class IISAdsiIsapiFilter

        Implements IIsapiFilter

        Private _Filter As DirectoryEntry

        Public Sub New(ByVal Filter As DirectoryEntry)
            _Filter = Filter
        End Sub

        Public ReadOnly Property Name() As String Implements IIsapiFilter.Name
            Get
                Return Filter.Name
            End Get
        End Property

        Public ReadOnly Property Enabled() As Boolean Implements IIsapiFilter.Enabled
            Get
                ' CBool turns an unset value (Nothing) into False.
                Return CBool(Filter.Properties("FilterEnabled").Value)
            End Get
        End Property

        Public ReadOnly Property EnableCache() As Boolean Implements IIsapiFilter.EnableCache
            Get
                Return CBool(Filter.Properties("FilterEnableCache").Value)
            End Get
        End Property

        Public ReadOnly Property Library() As FileInfo Implements IIsapiFilter.Library
            Get
                ' A new FileInfo is built on each read. FileInfo throws if FilterPath is unset or
                ' empty.
                Return New FileInfo(Filter.Properties("FilterPath").Value)
            End Get
        End Property

        Public ReadOnly Property Filter() As DirectoryEntry
            Get
                Return _Filter
            End Get
        End Property

    End Class

End Namespace
