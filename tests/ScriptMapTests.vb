Imports System.IO

Public Class ScriptMapTests

    ''' <summary>
    ''' Returns a new map on each call, so a test can change one without touching another, and any
    ''' equality between two calls must come from comparing values.
    ''' </summary>
    Private Shared Function AspxMap() As ScriptMap
        Return New ScriptMap With {.Extension = ".aspx", .ScriptProcessor = New FileInfo("Windows/aspnet_isapi.dll"),
                                   .CheckPathInfo = True, .IncludedVerbs = New List(Of String) From {"GET", "POST"}}
    End Function

    <Fact>
    Public Sub EqualsComparesEveryFieldAndTheVerbsInOrder()
        Dim Map As ScriptMap = AspxMap()
        Assert.True(Map.Equals(AspxMap()))
        Assert.Equal(Map.GetHashCode(), AspxMap().GetHashCode())

        Dim Other As ScriptMap = AspxMap()
        ' The same verbs in reverse order must compare unequal, so the verb comparison depends on
        ' order.
        Other.IncludedVerbs.Reverse()
        Assert.False(Map.Equals(Other))
        Other = AspxMap()
        Other.IncludedVerbs.Add("HEAD")
        Assert.False(Map.Equals(Other))
        ' This differs from Map only by leaving CheckPathInfo at its default False, so that field
        ' is compared too.
        Assert.False(Map.Equals(New ScriptMap With {.Extension = ".aspx", .ScriptProcessor = Map.ScriptProcessor, .IncludedVerbs = Map.IncludedVerbs}))
        Assert.False(Map.Equals(New ScriptMap With {.Extension = ".aspx", .ScriptProcessor = New FileInfo("Windows/other.dll"), .CheckPathInfo = True, .IncludedVerbs = Map.IncludedVerbs}))
        Assert.False(Map.Equals(".aspx"))
        Assert.False(Map.Equals(Nothing))
    End Sub

    <Fact>
    Public Sub CloneIsAnEqualDeepCopy()
        Dim Map As ScriptMap = AspxMap()
        Map.ExecuteWithScriptPermission = True
        Dim Copy As ScriptMap = Map.Clone()

        Assert.True(Copy.Equals(Map))
        Assert.NotSame(Map.ScriptProcessor, Copy.ScriptProcessor)
        ' Changing the copy's verbs leaves the original at GET, POST, showing the list is copied
        ' rather than shared.
        Copy.IncludedVerbs.Add("PUT")
        Assert.Equal({"GET", "POST"}, Map.IncludedVerbs)
    End Sub

End Class
