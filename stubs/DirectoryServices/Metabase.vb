' Stand-in for the IIS metabase reached through ADSI, written from the calls that src/IISAdsi
' makes. The metabase is <windir>/system32/inetsrv/MetaBase.xml: one element a node, named by its
' schema class, with its Location ("/LM/W3SVC/1/Root") and its properties as attributes, a
' multi-valued property one value a line.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' One metabase a file in the process, so that entries opened separately share it.
''' </summary>
Friend NotInheritable Class Metabase

    Private Shared ReadOnly _Loaded As New Dictionary(Of String, Metabase)
    Private Shared ReadOnly _Classes() As String = {"IIsWebService", "IIsWebServer", "IIsWebVirtualDir", "IIsWebDirectory", _
                                                    "IIsFilters", "IIsFilter", "IIsApplicationPools", "IIsApplicationPool"}
    ''' <summary>
    ''' The properties that a node which doesn't set them takes from its nearest ancestor.
    ''' </summary>
    Private Shared ReadOnly _Inherited() As String = {"AppPoolId", "AppPoolIdentityType", "WamUserName", "WamUserPass", _
                                                      "Enable32BitAppOnWin64", "AuthFlags", "AccessSSLFlags", "ScriptMaps"}

    Private ReadOnly _File As String
    Private ReadOnly _Document As XDocument

    Private Sub New(ByVal File As String)
        _File = File
        ' XmlTextReader keeps the line breaks that separate the values of a property.
        Using Reader As New XmlTextReader(File) With {.WhitespaceHandling = WhitespaceHandling.None}
            _Document = XDocument.Load(Reader)
        End Using
    End Sub

    ''' <summary>
    ''' The metabase of this machine, as "localhost" or by its name; any other server is
    ''' unreachable.
    ''' </summary>
    Friend Shared Function Open(ByVal Server As String) As Metabase
        If Not (String.Equals(Server, "localhost", StringComparison.OrdinalIgnoreCase) OrElse _
                String.Equals(Server, Environment.MachineName, StringComparison.OrdinalIgnoreCase)) Then
            Throw New COMException("The RPC server is unavailable.", &H800706BA)
        End If
        Dim File As String = Path.GetFullPath(Path.Combine(Environment.GetEnvironmentVariable("windir"), "system32", "inetsrv", "MetaBase.xml"))
        SyncLock _Loaded
            Dim Result As Metabase = Nothing
            If Not _Loaded.TryGetValue(File, Result) Then
                Result = New Metabase(File)
                _Loaded.Add(File, Result)
            End If
            Return Result
        End SyncLock
    End Function

    ''' <summary>
    ''' A class name in the schema's own spelling.
    ''' </summary>
    Friend Shared Function SchemaClass(ByVal Name As String) As String
        Return If(_Classes.FirstOrDefault(Function(C) String.Equals(C, Name, StringComparison.OrdinalIgnoreCase)), Name)
    End Function

    Friend Function Node(ByVal Location As String) As XElement
        Return _Document.Root.Elements().FirstOrDefault(Function(E) String.Equals(E.@Location, Location, StringComparison.OrdinalIgnoreCase))
    End Function

    Friend Function Children(ByVal Location As String) As IEnumerable(Of XElement)
        Return _Document.Root.Elements().Where(Function(E) E.@Location.StartsWith(Location & "/", StringComparison.OrdinalIgnoreCase) AndAlso _
                                                   E.@Location.IndexOf("/"c, Location.Length + 1) < 0).ToList()
    End Function

    Friend Function AddNode(ByVal SchemaClassName As String, ByVal Location As String) As XElement
        Dim Result As New XElement(SchemaClassName, New XAttribute("Location", Location))
        _Document.Root.Add(Result)
        Return Result
    End Function

    ''' <summary>
    ''' Deletes the node and every node below it; a missing node fails.
    ''' </summary>
    Friend Sub Delete(ByVal Location As String)
        If Node(Location) Is Nothing Then Throw New COMException("The system cannot find the path specified.", &H80070003)
        _Document.Root.Elements().Where(Function(E) String.Equals(E.@Location, Location, StringComparison.OrdinalIgnoreCase) OrElse _
                                            E.@Location.StartsWith(Location & "/", StringComparison.OrdinalIgnoreCase)).Remove()
        Save()
    End Sub

    ''' <summary>
    ''' A property's values at a node, which need not exist yet. An inheritable property that the
    ''' node doesn't set is read from its ancestors by Location, up to /LM/W3SVC: a directory's
    ''' parent directories, the site's Root, the site, then the service.
    ''' </summary>
    Friend Function ReadValues(ByVal Location As String, ByVal Name As String) As List(Of Object)
        Dim Target As XElement = Node(Location)
        Do While (Target Is Nothing OrElse FindAttribute(Target, Name) Is Nothing) AndAlso _
                Location.Length > "/LM/W3SVC".Length AndAlso _Inherited.Contains(Name, StringComparer.OrdinalIgnoreCase)
            Location = Location.Substring(0, Location.LastIndexOf("/"c))
            Target = Node(Location)
        Loop
        Return If(Target Is Nothing, New List(Of Object), ReadValues(Target, Name))
    End Function

    Friend Shared Function ReadValues(ByVal Node As XElement, ByVal Name As String) As List(Of Object)
        Dim Values As New List(Of Object)
        Dim Attribute As XAttribute = FindAttribute(Node, Name)
        If Attribute IsNot Nothing Then
            For Each Line As String In Attribute.Value.Split(ChrW(10))
                If Line.Trim() <> "" Then Values.Add(Line.Trim())
            Next
        End If
        Return Values
    End Function

    ''' <summary>
    ''' Writes a property's values one a line, booleans as TRUE and FALSE; no value removes it.
    ''' </summary>
    Friend Shared Sub WriteValues(ByVal Node As XElement, ByVal Name As String, ByVal Values As List(Of Object))
        Dim Attribute As XAttribute = FindAttribute(Node, Name)
        If Attribute IsNot Nothing Then Name = Attribute.Name.LocalName
        Dim Lines = Values.Select(Function(V) If(TypeOf V Is Boolean, If(CBool(V), "TRUE", "FALSE"), Convert.ToString(V, CultureInfo.InvariantCulture)))
        Node.SetAttributeValue(Name, If(Values.Count = 0, Nothing, String.Join(ChrW(10), Lines)))
    End Sub

    Private Shared Function FindAttribute(ByVal Node As XElement, ByVal Name As String) As XAttribute
        Return Node.Attributes().FirstOrDefault(Function(A) String.Equals(A.Name.LocalName, Name, StringComparison.OrdinalIgnoreCase))
    End Function

    Friend Sub Save()
        _Document.Save(_File)
    End Sub

End Class
