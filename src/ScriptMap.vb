' Value-like record for one script mapping: an extension, the processor file that handles it, two
' permission flags and an ordered list of verbs. Clone makes an independent copy and Equals
' compares every field. This lets lists of maps be copied between components and removed by value.
Imports System.IO

Public Class ScriptMap
    Private _Extension As String, _
            _ScriptProcessor As FileInfo

    Private _ExecuteWithScriptPermission As Boolean = False, _
            _CheckPathInfo As Boolean = False

    Private _IncludedVerbs As New List(Of String)

    ''' <summary>
    ''' Deep copy: the verb list and the FileInfo are new objects, so editing the copy leaves this
    ''' map unchanged. ScriptProcessor must be set, since its FullName is read.
    ''' </summary>
    Public Function Clone() As ScriptMap
        Dim Map As New ScriptMap

        Map.CheckPathInfo = CheckPathInfo
        Map.ExecuteWithScriptPermission = ExecuteWithScriptPermission
        Map.Extension = Extension
        Map.ScriptProcessor = New IO.FileInfo(ScriptProcessor.FullName)

        For Each Verb As String In IncludedVerbs
            Map.IncludedVerbs.Add(Verb)
        Next

        Return Map
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim IsEqual As Boolean = False
        Dim OtherScriptMap As ScriptMap = TryCast(obj, ScriptMap)

        If OtherScriptMap IsNot Nothing Then
            ' The field checks run first. A verb count mismatch ends the comparison before the
            ' element loop, which also keeps the indexing below in range.
            IsEqual = Not (OtherScriptMap.Extension <> Extension OrElse _
                OtherScriptMap.CheckPathInfo <> CheckPathInfo OrElse _
                OtherScriptMap.ExecuteWithScriptPermission <> ExecuteWithScriptPermission OrElse _
                OtherScriptMap.ScriptProcessor.FullName <> ScriptProcessor.FullName OrElse _
                OtherScriptMap.IncludedVerbs.Count <> IncludedVerbs.Count)

            If IsEqual Then
                Dim VerbIndex As Integer

                ' Verbs compare by position, so a map with GET, POST is not equal to one with
                ' POST, GET.
                For VerbIndex = 0 To IncludedVerbs.Count - 1
                    If OtherScriptMap.IncludedVerbs(VerbIndex) <> IncludedVerbs(VerbIndex) Then
                        IsEqual = False
                        Exit For
                    End If
                Next
            End If
        End If

        Return IsEqual
    End Function

    ''' <summary>
    ''' Built only from fields that Equals also compares, so equal maps hash alike. Extension and
    ''' ScriptProcessor must both be set.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Extension.GetHashCode Xor ScriptProcessor.FullName.GetHashCode
    End Function

    Public Property Extension() As String
        Get
            Return _Extension
        End Get
        Set(ByVal value As String)
            _Extension = value
        End Set
    End Property

    Public Property ScriptProcessor() As System.IO.FileInfo
        Get
            Return _ScriptProcessor
        End Get
        Set(ByVal value As System.IO.FileInfo)
            _ScriptProcessor = value
        End Set
    End Property


    Public Property ExecuteWithScriptPermission() As Boolean
        Get
            Return _ExecuteWithScriptPermission
        End Get
        Set(ByVal value As Boolean)
            _ExecuteWithScriptPermission = value
        End Set
    End Property


    Public Property CheckPathInfo() As Boolean
        Get
            Return _CheckPathInfo
        End Get
        Set(ByVal value As Boolean)
            _CheckPathInfo = value
        End Set
    End Property

    Public Property IncludedVerbs() As List(Of String)
        Get
            Return _IncludedVerbs
        End Get
        Set(ByVal value As List(Of String))
            _IncludedVerbs = value
        End Set
    End Property

End Class
