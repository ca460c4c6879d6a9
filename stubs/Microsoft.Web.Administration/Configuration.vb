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
    Private _Changed As Boolean

    Friend Sub New(ByVal File As String)
        _File = File
        If IO.File.Exists(File) Then
            _Document = XDocument.Load(File)
        Else
            _Document = New XDocument(<configuration/>)
        End If
        AddHandler _Document.Changed, Sub(Sender, E) _Changed = True
    End Sub

    Public Function GetSection(ByVal SectionPath As String) As ConfigurationSection
        Return GetSection(SectionPath, Nothing)
    End Function

    ''' <summary>
    ''' The section inside the location of that path, or at the root for an empty path; made
    ''' where it is missing.
    ''' </summary>
    Public Function GetSection(ByVal SectionPath As String, ByVal LocationPath As String) As ConfigurationSection
        Dim Parent As New ConfigurationElement(_Document.Root)
        If Not String.IsNullOrEmpty(LocationPath) Then
            Parent = New ConfigurationElement(Parent.Child("location", "path", LocationPath))
        End If
        For Each Name As String In SectionPath.Split("/"c)
            Parent = Parent.GetChildElement(Name)
        Next
        Return New ConfigurationSection(Parent.Element)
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
''' An element of a configuration file. Attributes are found ignoring case; a missing one reads as
''' Nothing, and writing Nothing removes it.
''' </summary>
Public Class ConfigurationElement

    Friend ReadOnly Element As XElement

    Friend Sub New(ByVal Element As XElement)
        Me.Element = Element
    End Sub

    Default Public Property Item(ByVal AttributeName As String) As Object
        Get
            Dim Attribute As XAttribute = FindAttribute(AttributeName)
            Return If(Attribute Is Nothing, Nothing, Attribute.Value)
        End Get
        Set(ByVal value As Object)
            Dim Attribute As XAttribute = FindAttribute(AttributeName)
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
        Return New ConfigurationElement(Child(ElementName))
    End Function

    Private Function FindAttribute(ByVal AttributeName As String) As XAttribute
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
    ''' Site and pool state: Started unless the auto-start attribute is false, then whatever
    ''' Start and Stop make it, for as long as the element is loaded.
    ''' </summary>
    Friend Property RunState(ByVal AutoStartAttribute As String) As ObjectState
        Get
            Dim Holder As StateHolder = Element.Annotation(Of StateHolder)()
            If Holder IsNot Nothing Then Return Holder.State
            Return If(String.Equals(CStr(Me(AutoStartAttribute)), "false", StringComparison.OrdinalIgnoreCase), ObjectState.Stopped, ObjectState.Started)
        End Get
        Set(ByVal value As ObjectState)
            Element.RemoveAnnotations(Of StateHolder)()
            Element.AddAnnotation(New StateHolder With {.State = value})
        End Set
    End Property

    Private Class StateHolder
        Public State As ObjectState
    End Class

End Class

Public Class ConfigurationSection
    Inherits ConfigurationElement

    Friend Sub New(ByVal Element As XElement)
        MyBase.New(Element)
    End Sub

    Public Function GetCollection() As ConfigurationElementCollection
        Return New ConfigurationElementCollection(Element)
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

    Friend Sub New(ByVal Parent As XElement, ByVal ItemName As String, ByVal KeyName As String)
        Me.Parent = New ConfigurationElement(Parent)
        _ItemName = ItemName
        _KeyName = KeyName
    End Sub

    Protected MustOverride Function Wrap(ByVal Item As XElement) As T

    Protected ReadOnly Property Items() As IEnumerable(Of XElement)
        Get
            Return If(_ItemName Is Nothing, Parent.Element.Elements(), Parent.Element.Elements(_ItemName))
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Key As String) As T
        Get
            Dim Found As XElement = Parent.FindChild(_ItemName, _KeyName, Key)
            Return If(Found Is Nothing, Nothing, Wrap(Found))
        End Get
    End Property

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

    Friend Sub New(ByVal Parent As XElement)
        MyBase.New(Parent, Nothing, Nothing)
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
