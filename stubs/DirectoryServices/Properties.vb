' Stand-in for the IIS metabase reached through ADSI: an entry's property cache.

''' <summary>
''' Properties by name, ignoring case as ADSI does; each is read from the node on first use. A named
''' flag, such as AuthAnonymous, is a bit of another property, such as AuthFlags.
''' </summary>
Public Class PropertyCollection

    Private Shared ReadOnly _Flags As New Dictionary(Of String, Tuple(Of String, Integer))(StringComparer.OrdinalIgnoreCase) From {
        {"AuthAnonymous", Tuple.Create("AuthFlags", 1)}, {"AuthBasic", Tuple.Create("AuthFlags", 2)}, {"AuthNTLM", Tuple.Create("AuthFlags", 4)},
        {"AccessSSL", Tuple.Create("AccessSSLFlags", 8)}, {"AccessRead", Tuple.Create("AccessFlags", 1)}, {"AccessWrite", Tuple.Create("AccessFlags", 2)},
        {"AccessExecute", Tuple.Create("AccessFlags", 4)}, {"AccessScript", Tuple.Create("AccessFlags", 512)}}

    Private ReadOnly _Entry As DirectoryEntry
    Private ReadOnly _Cache As New Dictionary(Of String, PropertyValueCollection)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(ByVal Entry As DirectoryEntry)
        _Entry = Entry
    End Sub

    Default Public ReadOnly Property Item(ByVal PropertyName As String) As PropertyValueCollection
        Get
            Dim Result As PropertyValueCollection = Nothing
            Dim Flag As Tuple(Of String, Integer) = Nothing
            If _Flags.TryGetValue(PropertyName, Flag) Then
                Return New FlagValueCollection(Item(Flag.Item1), Flag.Item2)
            End If
            If Not _Cache.TryGetValue(PropertyName, Result) Then
                _Entry.Node()
                Result = New PropertyValueCollection(_Entry.Metabase.ReadValues(_Entry.Location, PropertyName))
                _Cache.Add(PropertyName, Result)
            End If
            Return Result
        End Get
    End Property

    Friend Sub Forget(ByVal PropertyName As String)
        _Cache.Remove(PropertyName)
    End Sub

    ''' <summary>
    ''' Writes the changed properties to the node.
    ''' </summary>
    Friend Sub Write(ByVal Node As XElement)
        For Each Cached As KeyValuePair(Of String, PropertyValueCollection) In _Cache
            If Cached.Value.Changed Then
                Metabase.WriteValues(Node, Cached.Key, Cached.Value.Values)
                Cached.Value.Changed = False
            End If
        Next
    End Sub

End Class

''' <summary>
''' Value is Nothing for no value, the value itself for one and an Object() for several.
''' </summary>
Public Class PropertyValueCollection
    Implements IEnumerable

    Friend ReadOnly Values As List(Of Object)
    Friend Changed As Boolean

    Friend Sub New(ByVal Values As List(Of Object))
        Me.Values = Values
    End Sub

    Public Overridable Property Value() As Object
        Get
            Select Case Values.Count
                Case 0
                    Return Nothing
                Case 1
                    Return Values(0)
                Case Else
                    Return Values.ToArray()
            End Select
        End Get
        Set(ByVal value As Object)
            Values.Clear()
            If TypeOf value Is Array Then
                Values.AddRange(CType(value, IEnumerable).Cast(Of Object)())
            ElseIf value IsNot Nothing Then
                Values.Add(value)
            End If
            Changed = True
        End Set
    End Property

    ''' <summary>
    ''' Setting the item just past the last adds it.
    ''' </summary>
    Default Public Overridable Property Item(ByVal Index As Integer) As Object
        Get
            Return Values(Index)
        End Get
        Set(ByVal value As Object)
            If Index = Values.Count Then Values.Add(value) Else Values(Index) = value
            Changed = True
        End Set
    End Property

    Public Sub Add(ByVal Value As Object)
        Values.Add(Value)
        Changed = True
    End Sub

    Public Sub Clear()
        Values.Clear()
        Changed = True
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Values.GetEnumerator()
    End Function

End Class

''' <summary>
''' A named flag: True when its bit is set in the value of the property that holds it, and set by
''' setting or clearing that bit there.
''' </summary>
Friend Class FlagValueCollection
    Inherits PropertyValueCollection

    Private ReadOnly _Holder As PropertyValueCollection
    Private ReadOnly _Bit As Integer

    Friend Sub New(ByVal Holder As PropertyValueCollection, ByVal Bit As Integer)
        MyBase.New(New List(Of Object))
        _Holder = Holder
        _Bit = Bit
    End Sub

    Public Overrides Property Value() As Object
        Get
            Return (CInt(_Holder.Value) And _Bit) <> 0
        End Get
        Set(ByVal value As Object)
            _Holder.Value = If(CBool(value), CInt(_Holder.Value) Or _Bit, CInt(_Holder.Value) And Not _Bit)
        End Set
    End Property

    Default Public Overrides Property Item(ByVal Index As Integer) As Object
        Get
            Return Value
        End Get
        Set(ByVal value As Object)
            Me.Value = value
        End Set
    End Property

End Class
