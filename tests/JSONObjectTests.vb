''' <summary>
''' Exercises JSONObject end to end. It parses nested objects and lists, and reads items by key, by
''' position and by enumeration. It adds values, collections and lists, and removes entries by name
''' or index. It also writes the tree back as a JSON line and in two XML-like forms. Each test
''' builds its own object, from text in the constructor, through Parse after an empty constructor,
''' or by indexed assignment, so no state passes between tests.
''' </summary>
Public Class JSONObjectTests

    ''' <summary>
    ''' One object holding another with a string and a number, plus a three-number list; several
    ''' tests parse it.
    ''' </summary>
    Private Const Sample As String = "{""a"":{""b"":""x"",""c"":3},""l"":[1,2,3]}"

    <Fact>
    Public Sub ParseReadsNestedItemsAndAList()
        Dim json As New JSONObject("")
        json.Parse(Sample)
        Assert.True(json.ContainsKey("a"))
        Assert.False(json.ContainsKey("b"))
        Assert.Equal("x", json.Item("a").Item("b").Value)
        ' The number 3 comes back as an integer value, not as text.
        Assert.Equal(3, json.Item("a").Item("c").Value)
        Dim list = json.Item("l")
        Assert.Equal(3.0, list.Count)
        ' List elements are reached by their position given as a string: "1" is the second
        ' element, 2.
        Assert.Equal(2, list.Item("1").Value)
        Dim seen As New List(Of Object)
        For Each value In list
            seen.Add(value)
        Next
        Assert.Equal(New Object() {1, 2, 3}, seen.ToArray())
        ' An object node gives its entries in order.
        Dim keys As New List(Of String)
        For Each entry In json.Item("a")
            keys.Add(entry.Key)
        Next
        Assert.Equal(New String() {"b", "c"}, keys.ToArray())
    End Sub

    <Fact>
    Public Sub AddedValuesAndListSerializeBack()
        Dim json As New JSONObject("")
        json("name") = "x"
        json("n") = 5
        json("d") = 1.5
        json.AddList("l")
        CType(json.Items()("l"), ArrayList).Add("y")
        json.AddCollection("c")
        json("b") = True
        json("s") = CShort(7)
        ' StringJSonLine wraps this in two hidden strings, so only the body is checked.
        Assert.Contains("""name"":""x"",""n"":5,""d"":""1.5"",""l"":[""y""],""c"":{},""b"":true,""s"":""7""", json.StringJSonLine())
        ' Unlike the JSON line, the XML line writes the Short 7 bare rather than quoted.
        Assert.Equal("<JsonObject>""name"":""x""name""""n"":5""n""""d"":""1.5""d""""l""y""l""""c"":""c""""b"":true""b""""s"":7""s""</JsonObject>", json.StringXmlLine())
    End Sub

    <Fact>
    Public Sub XmlFormsWriteListsOfObjectsEmptyListsAndEscapedText()
        ' The \" escape inside q is read as a quote, which the XML forms write back as &quot;,
        ' with < written as &lt;.
        Dim json As New JSONObject("{""o"":[{""k"":1},{""k"":2}],""e"":[],""q"":""a\""<b""}")
        ' The empty list "e" has no values, so it writes nothing.
        Assert.Equal("<JsonObject>""o""""o""""k"":1""k""""o""""o""""k"":2""k""""o""""o""""q"":""a&quot;&lt;b""q""</JsonObject>", json.StringXmlLine())
        Dim lines As String = json.StringXmlFormat()
        ' StringXmlFormat indents nested entries with tabs, one per level, and ends each line with
        ' a bare carriage return.
        Assert.StartsWith("<JsonObject>" & vbTab & """o""""o""" & vbTab & vbTab & """k"":1""k""" & vbCr, lines)
        Assert.EndsWith("""q"":""a&quot;&lt;b""q""" & vbCr & "</JsonObject>", lines)
    End Sub

    <Fact>
    Public Sub AddCollectionAndAddListReplaceAnExistingValue()
        Dim json As New JSONObject("")
        json("c") = "old"
        json("l") = "old"
        json.AddCollection("c")
        json.AddList("l")
        ' The count stays at two: AddCollection and AddList replace the old string values under
        ' the same keys, and both start empty.
        Assert.Equal(2.0, json.Count)
        Assert.Equal(0.0, json.Item("c").Count)
        Assert.Equal(0.0, json.Item("l").Count)
    End Sub

    <Fact>
    Public Sub ANodeAddsAnEmptyCollectionAndList()
        Dim json As New JSONObject("")
        json.Parse(Sample)
        Dim node = json.Item("a")
        node.AddCollection("x")
        node.AddList("y")
        ' AddList on a list node appends an empty list as a new element, shown as the trailing []
        ' inside l.
        json.Item("l").AddList("z")
        Assert.Contains("""a"":{""b"":""x"",""c"":3,""x"":{},""y"":[]},""l"":[1,2,3,[]]", json.StringJSonLine())
    End Sub

    <Fact>
    Public Sub NodesWriteTheirJsonLineAndXml()
        Dim json As New JSONObject(Sample)
        json("s") = "<a&b>"
        ' A node's own JSON line is its key and value pair, without the outer braces of the whole
        ' object.
        Assert.Equal("""b"":""x""", json.Item("a").Item("b").StringJSonLine())
        Assert.Equal("""c"":3", json.Item("a").Item("c").StringJSonLine())
        Assert.Equal("""a"":{""b"":""x"",""c"":3}", json.Item("a").StringJSonLine())
        Assert.Equal("""l"":[1,2,3]", json.Item("l").StringJSonLine())
        Assert.Equal("<c type=""number"">3</c>", json.Item("a").Item("c").StringXmlFormat())
        ' Text values are XML-escaped, and a node's XML form is an element named by its key with a
        ' type attribute.
        Assert.Equal("<s type=""string"">&lt;a&amp;b&gt;</s>", json.Item("s").StringXmlLine())
    End Sub

    <Fact>
    Public Sub IsJsonRules()
        Dim json As New JSONObject("")
        Assert.True(json.isJson("{ ""a"" : [ 1 ] }"))
        Assert.True(json.isJson("{""salt"":""x""}"))
        ' A top-level array, a broken text and a bare object without "[" are refused.
        Assert.False(json.isJson("[ 1, 2 ]"))
        Assert.False(json.isJson("{ ""a"" : [ 1 }"))
        Assert.False(json.isJson("{ ""a"" : 1 }"))
        ' A text ending in a quote loses its first 13 characters and the last one.
        Assert.True(json.isJson("0123456789abc{ ""a"" : 1 }"""))
        ' A three-character quoted text is too short for those cuts, so the substring throws.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() json.isJson("""a"""))
    End Sub

    <Fact>
    Public Sub RemoveByNameAndByIndex()
        Dim json As New JSONObject(Sample)
        json("s") = "t"
        json.Remove("a")
        ' Removing a name that is not present is silently ignored.
        json.Remove("missing")
        Assert.False(json.ItemExists("a"))
        Assert.Equal(2.0, json.Count)
        ' With a gone, index 0 is l, the first entry left; index 5 is past the end and removes
        ' nothing.
        json.Remove(0)
        Assert.False(json.ItemExists("l"))
        json.Remove(5)
        Assert.Equal(1.0, json.Count)
        Assert.Equal("t", json.Item("s").Value)
    End Sub

End Class
