' Stand-in for IIS 7's configuration API (Microsoft.Web.Administration), written from the calls
' that src/IIS7 makes. Configuration files are plain XML: a section is the element at its
' slash-separated path, at the file's root or inside <location path="...">.
Imports System.Globalization
Imports System.IO

''' <summary>
''' One configuration file, loaded once by its ServerManager and saved by CommitChanges when it
''' changed.
''' </summary>
Public Class Configuration

    Private ReadOnly _File As String
    Private ReadOnly _Document As XDocument
    Private ReadOnly _Manager As ServerManager
    ''' <summary>
    ''' The path of a web.config, such as "Site/app"; Nothing for applicationHost.config, whose
    ''' sections name their location.
    ''' </summary>
    Private ReadOnly _Path As String
    Private _Changed As Boolean

    Friend Sub New(ByVal Manager As ServerManager, ByVal File As String, ByVal Path As String)
        _Manager = Manager
        _File = File
        _Path = Path
        If IO.File.Exists(File) Then
            _Document = XDocument.Load(File)
        Else
            _Document = New XDocument(<configuration/>)
        End If
        ' The file names the document's elements for the run state that the process keeps.
        _Document.AddAnnotation(File)
        AddHandler _Document.Changed, Sub(Sender, E) _Changed = True
    End Sub

    Friend ReadOnly Property Root() As XElement
        Get
            Return _Document.Root
        End Get
    End Property

    Public Function GetSection(ByVal SectionPath As String) As ConfigurationSection
        Return GetSection(SectionPath, Nothing)
    End Function

    ''' <summary>
    ''' The section inside the location of that path, or at the root for an empty path; made
    ''' where it is missing. It reads as the effective section: what it doesn't set comes from the
    ''' levels above it (ServerManager.Levels), while writes stay in it.
    ''' </summary>
    Public Function GetSection(ByVal SectionPath As String, ByVal LocationPath As String) As ConfigurationSection
        Dim Own As XElement = _Document.Root
        If Not String.IsNullOrEmpty(LocationPath) Then
            Own = New ConfigurationElement(Own).Child("location", "path", LocationPath)
        End If
        Dim Parent As New ConfigurationElement(Own, _Manager.Levels(If(_Path, LocationPath)).TakeWhile(Function(Level) Level IsNot Own))
        For Each Name As String In SectionPath.Split("/"c)
            Parent = Parent.GetChildElement(Name)
        Next
        Return New ConfigurationSection(Parent.Element, Parent.Outer)
    End Function

    Public ReadOnly Property RootSectionGroup() As SectionGroup
        Get
            Return New SectionGroup(_Document.Root.Element("configSections"))
        End Get
    End Property

    Friend Sub Save()
        If _Changed Then
            Directory.CreateDirectory(Path.GetDirectoryName(_File))
            _Document.Save(_File)
            _Changed = False
        End If
    End Sub

End Class

''' <summary>
''' An element of a configuration file. Attributes are found ignoring case; one that it doesn't set
''' reads as the innermost outer level's that does, or Nothing, and writing Nothing removes it.
''' </summary>
Public Class ConfigurationElement

    Friend ReadOnly Element As XElement
    ''' <summary>
    ''' The same element at the outer configuration levels, outermost first.
    ''' </summary>
    Friend ReadOnly Outer As List(Of XElement)
    Private Shared ReadOnly _RunStates As New Dictionary(Of String, ObjectState)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' The flags attributes that the library reads, by element and attribute: as in IIS, they read
    ''' as the number that their named flags add up to.
    ''' </summary>
    Private Shared ReadOnly _Flags As New Dictionary(Of String, Dictionary(Of String, Integer))(StringComparer.OrdinalIgnoreCase) From {
        {"access/sslFlags", New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
            {"None", 0}, {"Ssl", 8}, {"SslNegotiateCert", 32}, {"SslRequireCert", 64}, {"SslMapCert", 128}, {"Ssl128", 256}}}}

    Friend Sub New(ByVal Element As XElement, Optional ByVal Outer As IEnumerable(Of XElement) = Nothing)
        Me.Element = Element
        Me.Outer = If(Outer, Enumerable.Empty(Of XElement)()).ToList()
    End Sub

    Default Public Property Item(ByVal AttributeName As String) As Object
        Get
            For Each Level As XElement In Enumerable.Reverse(Outer.Concat({Element}))
                Dim Attribute As XAttribute = FindAttribute(Level, AttributeName)
                If Attribute IsNot Nothing Then
                    Dim Flags As Dictionary(Of String, Integer) = Nothing
                    If _Flags.TryGetValue(Level.Name.LocalName & "/" & Attribute.Name.LocalName, Flags) Then
                        Return Attribute.Value.Split(","c).Where(Function(F) F.Trim() <> "").Sum(Function(F) Flags(F.Trim()))
                    End If
                    Return Attribute.Value
                End If
            Next
            Return Nothing
        End Get
        Set(ByVal value As Object)
            Dim Attribute As XAttribute = FindAttribute(Element, AttributeName)
            If Attribute IsNot Nothing Then AttributeName = Attribute.Name.LocalName
            If TypeOf value Is Boolean Then value = If(CBool(value), "true", "false")
            Element.SetAttributeValue(AttributeName, If(value Is Nothing, Nothing, Convert.ToString(value, CultureInfo.InvariantCulture)))
        End Set
    End Property

    Public Function GetAttributeValue(ByVal AttributeName As String) As Object
        Return Me(AttributeName)
    End Function

    Public Sub SetAttributeValue(ByVal AttributeName As String, ByVal Value As Object)
        Me(AttributeName) = Value
    End Sub

    Public Function GetChildElement(ByVal ElementName As String) As ConfigurationElement
        Return New ConfigurationElement(Child(ElementName), OuterChildren(ElementName))
    End Function

    ''' <summary>
    ''' The children of that name at the outer levels, outermost first.
    ''' </summary>
    Friend Function OuterChildren(ByVal Name As String) As IEnumerable(Of XElement)
        Return Outer.Select(Function(E) E.Element(Name)).Where(Function(E) E IsNot Nothing)
    End Function

    Private Shared Function FindAttribute(ByVal Element As XElement, ByVal AttributeName As String) As XAttribute
        Return Element.Attributes().FirstOrDefault(Function(A) String.Equals(A.Name.LocalName, AttributeName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The first child of that name, and with that key where one is given, or Nothing.
    ''' </summary>
    Friend Function FindChild(ByVal Name As String, Optional ByVal KeyName As String = Nothing, Optional ByVal Key As String = Nothing) As XElement
        Return Element.Elements(Name).FirstOrDefault(Function(E) KeyName Is Nothing OrElse _
            String.Equals(CStr(E.Attribute(KeyName)), Key, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' As FindChild, but a missing child is added.
    ''' </summary>
    Friend Function Child(ByVal Name As String, Optional ByVal KeyName As String = Nothing, Optional ByVal Key As String = Nothing) As XElement
        Dim Result As XElement = FindChild(Name, KeyName, Key)
        If Result Is Nothing Then
            Result = New XElement(Name)
            If KeyName IsNot Nothing Then Result.SetAttributeValue(KeyName, Key)
            Element.Add(Result)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Site and pool state, which the running server keeps: Started unless the auto-start
    ''' attribute is false, then whatever Start and Stop make it. Every manager in the process sees
    ''' it, by configuration file and name.
    ''' </summary>
    Friend Property RunState(ByVal AutoStartAttribute As String) As ObjectState
        Get
            Dim Result As ObjectState
            If _RunStates.TryGetValue(RunStateKey(AutoStartAttribute), Result) Then Return Result
            Return If(String.Equals(CStr(Me(AutoStartAttribute)), "false", StringComparison.OrdinalIgnoreCase), ObjectState.Stopped, ObjectState.Started)
        End Get
        Set(ByVal value As ObjectState)
            _RunStates(RunStateKey(AutoStartAttribute)) = value
        End Set
    End Property

    Private Function RunStateKey(ByVal AutoStartAttribute As String) As String
        Return String.Join("|", Element.Document?.Annotation(Of String)(), AutoStartAttribute, Me("name"))
    End Function

End Class

Public Class ConfigurationSection
    Inherits ConfigurationElement

    Friend Sub New(ByVal Element As XElement, ByVal Outer As IEnumerable(Of XElement))
        MyBase.New(Element, Outer)
    End Sub

    Public Function GetCollection() As ConfigurationElementCollection
        Return New ConfigurationElementCollection(Element, Outer)
    End Function

End Class

''' <summary>
''' Child elements of one parent, of one name (every child where the name is Nothing), looked up
''' by a key attribute ignoring case.
''' </summary>
Public MustInherit Class ConfigurationElementCollectionBase(Of T As ConfigurationElement)
    Implements IEnumerable(Of T)

    Protected ReadOnly Parent As ConfigurationElement
    Private ReadOnly _ItemName As String, _KeyName As String

    Friend Sub New(ByVal Parent As XElement, ByVal ItemName As String, ByVal KeyName As String, Optional ByVal Outer As IEnumerable(Of XElement) = Nothing)
        Me.Parent = New ConfigurationElement(Parent, Outer)
        _ItemName = ItemName
        _KeyName = KeyName
    End Sub

    Protected MustOverride Function Wrap(ByVal Item As XElement) As T

    ''' <summary>
    ''' The outer levels' entries first, then the parent's own. A clear element drops the entries
    ''' before it, and a remove element those whose attributes match its own.
    ''' </summary>
    Protected ReadOnly Property Items() As IEnumerable(Of XElement)
        Get
            Dim Result As New List(Of XElement)
            For Each Level As XElement In Parent.Outer.Concat({Parent.Element})
                For Each Entry As XElement In Level.Elements()
                    If Entry.Name = "clear" Then
                        Result.Clear()
                    ElseIf Entry.Name = "remove" Then
                        Result.RemoveAll(Function(E) Entry.Attributes().All(Function(A) String.Equals(CStr(E.Attribute(A.Name)), A.Value, StringComparison.OrdinalIgnoreCase)))
                    ElseIf _ItemName Is Nothing OrElse Entry.Name = _ItemName Then
                        Result.Add(Entry)
                    End If
                Next
            Next
            Return Result
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Key As String) As T
        Get
            Dim Found As XElement = Parent.FindChild(_ItemName, _KeyName, Key)
            Return If(Found Is Nothing, Nothing, Wrap(Found))
        End Get
    End Property

    ''' <summary>
    ''' IIS refuses an entry whose key another one has, and nothing changes.
    ''' </summary>
    Protected Sub RefuseDuplicate(ByVal Key As String)
        If Me(Key) IsNot Nothing Then Throw New System.Runtime.InteropServices.COMException("Cannot add duplicate collection entry", &H800700B7)
    End Sub

    Protected Function AddElement(ByVal Item As XElement) As T
        Parent.Element.Add(Item)
        Return Wrap(Item)
    End Function

    Public Sub Remove(ByVal Item As T)
        Item.Element.Remove()
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return Items.Select(AddressOf Wrap).ToList().GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class

Public Class ConfigurationElementCollection
    Inherits ConfigurationElementCollectionBase(Of ConfigurationElement)

    Friend Sub New(ByVal Parent As XElement, ByVal Outer As IEnumerable(Of XElement))
        MyBase.New(Parent, Nothing, Nothing, Outer)
    End Sub


    Protected Overrides Function Wrap(ByVal Item As XElement) As ConfigurationElement
        Return New ConfigurationElement(Item)
    End Function

End Class

''' <summary>
''' A sectionGroup of configSections; Nothing stands for one that isn't there.
''' </summary>
Public Class SectionGroup
    Inherits ConfigurationElement

    Friend Sub New(ByVal Element As XElement)
        MyBase.New(Element)
    End Sub

    Public ReadOnly Property SectionGroups(ByVal Name As String) As SectionGroup
        Get
            Dim Found As XElement = FindChild("sectionGroup", "name", Name)
            Return If(Found Is Nothing, Nothing, New SectionGroup(Found))
        End Get
    End Property

    Public ReadOnly Property Sections(ByVal Name As String) As SectionDefinition
        Get
            Dim Found As XElement = FindChild("section", "name", Name)
            Return If(Found Is Nothing, Nothing, New SectionDefinition(Found))
        End Get
    End Property

End Class

Public Class SectionDefinition
    Inherits ConfigurationElement

    Friend Sub New(ByVal Element As XElement)
        MyBase.New(Element)
    End Sub

    Public Property OverrideModeDefault() As String
        Get
            Return CStr(Me("overrideModeDefault"))
        End Get
        Set(ByVal value As String)
            Me("overrideModeDefault") = value
        End Set
    End Property

End Class
