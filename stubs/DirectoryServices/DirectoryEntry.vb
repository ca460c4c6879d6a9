' Stand-in for the IIS metabase reached through ADSI (System.DirectoryServices on
' "IIS://server/W3SVC/..." paths), written from the calls that src/IISAdsi makes.
Imports System.Runtime.InteropServices

''' <summary>
''' One metabase node. Property changes stay in the entry's cache until CommitChanges, which also
''' writes a new entry's node.
''' </summary>
Public Class DirectoryEntry
    Implements IDisposable

    Private ReadOnly _Path As String
    Private ReadOnly _Server As String
    Private ReadOnly _Location As String
    Private _NewClass As String
    Private ReadOnly _Properties As New PropertyCollection(Me)

    ''' <summary>
    ''' "IIS://localhost/W3SVC/1" is the node "/LM/W3SVC/1" of that server.
    ''' </summary>
    Public Sub New(ByVal Path As String)
        _Path = Path
        Dim Rest As String = Path.Substring("IIS://".Length)
        _Server = Rest.Substring(0, Rest.IndexOf("/"c))
        _Location = "/LM" & Rest.Substring(_Server.Length)
    End Sub

    Friend Sub New(ByVal Parent As DirectoryEntry, ByVal Name As String, ByVal NewClass As String)
        Me.New(Parent.Path & "/" & Name)
        _NewClass = NewClass
    End Sub

    Public ReadOnly Property Path() As String
        Get
            Return _Path
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _Path.Substring(_Path.LastIndexOf("/"c) + 1)
        End Get
    End Property

    Public ReadOnly Property SchemaClassName() As String
        Get
            Return If(_NewClass, Node().Name.LocalName)
        End Get
    End Property

    Public ReadOnly Property Children() As DirectoryEntries
        Get
            Return New DirectoryEntries(Me)
        End Get
    End Property

    Public ReadOnly Property Properties() As PropertyCollection
        Get
            Return _Properties
        End Get
    End Property

    Public Property UsePropertyCache() As Boolean = True

    Friend ReadOnly Property Metabase() As Metabase
        Get
            Return Metabase.Open(_Server)
        End Get
    End Property

    Friend ReadOnly Property Location() As String
        Get
            Return _Location
        End Get
    End Property

    ''' <summary>
    ''' The entry's node; Nothing for a new entry not yet committed, and a missing one fails.
    ''' </summary>
    Friend Function Node() As XElement
        Dim Result As XElement = Metabase.Node(_Location)
        If Result Is Nothing AndAlso _NewClass Is Nothing Then
            Throw New COMException("The system cannot find the path specified.", &H80070003)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' The ADSI methods that the library calls: Create, Put, SetInfo, AppCreate2, Delete, start and
    ''' stop.
    ''' </summary>
    Public Function Invoke(ByVal MethodName As String, ByVal ParamArray Args() As Object) As Object
        Select Case MethodName.ToLowerInvariant()
            Case "create"
                Return Children.Add(CStr(Args(1)), CStr(Args(0)))
            Case "put"
                Properties(CStr(Args(0))).Value = Args(1)
            Case "setinfo"
                CommitChanges()
            Case "appcreate2"
                ' The mode: 0 in process, 1 out of process, 2 pooled.
                Properties("AppRoot").Value = _Location
                Properties("AppIsolated").Value = CInt(Args(0))
            Case "delete"
                Metabase.Delete(_Location & "/" & CStr(Args(1)))
            Case "start", "stop"
                ' The service changes the state at once: 2 started, 4 stopped.
                Dim StateName As String = If(SchemaClassName = "IIsApplicationPool", "AppPoolState", "ServerState")
                Metabase.WriteValues(Node(), StateName, New List(Of Object) From {If(MethodName.ToLowerInvariant() = "start", 2, 4)})
                Metabase.Save()
                Properties.Forget(StateName)
            Case Else
                Throw New COMException("Unknown name.", &H80020006)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' A new entry whose name is taken fails and writes nothing, as ADSI does.
    ''' </summary>
    Public Sub CommitChanges()
        Dim Target As XElement = Node()
        If _NewClass IsNot Nothing Then
            If Target IsNot Nothing Then Throw New COMException("Cannot create a file when that file already exists.", &H800700B7)
            Target = Metabase.AddNode(_NewClass, _Location)
            _NewClass = Nothing
        End If
        _Properties.Write(Target)
        Metabase.Save()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

Public Class DirectoryEntries
    Implements IEnumerable

    Private ReadOnly _Parent As DirectoryEntry

    Friend Sub New(ByVal Parent As DirectoryEntry)
        _Parent = Parent
    End Sub

    ''' <summary>
    ''' A new child, written when it is committed.
    ''' </summary>
    Public Function Add(ByVal Name As String, ByVal SchemaClassName As String) As DirectoryEntry
        Return New DirectoryEntry(_Parent, Name, Metabase.SchemaClass(SchemaClassName))
    End Function

    ''' <summary>
    ''' Deletes the child and everything below it at once.
    ''' </summary>
    Public Sub Remove(ByVal Entry As DirectoryEntry)
        _Parent.Metabase.Delete(Entry.Location)
    End Sub

    ''' <summary>
    ''' A missing child fails, as ADSI does.
    ''' </summary>
    Public Function Find(ByVal Name As String) As DirectoryEntry
        For Each Child As DirectoryEntry In Me
            If String.Equals(Child.Name, Name, StringComparison.OrdinalIgnoreCase) Then Return Child
        Next
        Throw New COMException("The system cannot find the path specified.", &H80070003)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        _Parent.Node()
        Dim Children As New List(Of DirectoryEntry)
        For Each Child As XElement In _Parent.Metabase.Children(_Parent.Location)
            Children.Add(New DirectoryEntry(_Parent.Path & Child.@Location.Substring(_Parent.Location.Length)))
        Next
        Return Children.GetEnumerator()
    End Function

End Class
