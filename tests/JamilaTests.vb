''' <summary>
''' Tests Jamila's JSON writer and reader, its JScript-style URI escaping, CreateObject, and both
''' server calls. The call tests point Jamila at TestServer's echo server. The echo function there
''' sends back its argument in JSON mode, and each field or file's content in raw mode. Error cases
''' are checked through RaisedError, which reports the raised number and description.
''' </summary>
Public Class JamilaTests
    ''' <summary>
    ''' xUnit makes a new class instance for each test, so each test starts with a fresh Jamila.
    ''' </summary>
    Private ReadOnly jam As New Jamila()

    <Fact>
    Public Sub ToJSONWritesArraysDictionariesAndEscapedStrings()
        Dim dic = jam.CreateObject("Scripting.Dictionary")
        dic.Add("k", 5)
        ' The CR of vbCrLf is dropped and the LF written as \n, the quote and backslash are
        ' escaped, the number 5 comes out as the string "5", and array items are joined by a comma
        ' and space.
        Assert.Equal("[""a\""b\\c\n"", {""k"":""5""}]", jam.toJSON(New Object() {"a""b\c" & vbCrLf, dic}))
    End Sub

    <Fact>
    Public Sub FromJSONReadsObjectsWithArraysAndNestedObjects()
        Dim parsed = jam.fromJSON("{""list"": [""x"", ""y""], ""inner"": {""a"":""1"", ""b"":""2""}}")
        ' fromJSON returns a pair: index 0 holds the value, and index 1 holds its kind, here
        ' "Object".
        Assert.Equal("Object", parsed(1))
        Assert.Equal(New Object() {"list", "inner"}, parsed(0).Keys)
        Assert.Equal(New Object() {"x", "y"}, parsed(0)("list"))
        Assert.Equal(New Object() {"a", "b"}, parsed(0)("inner").Keys)
        Assert.Equal("2", parsed(0)("inner")("b"))
        ' Brackets and braces inside quoted strings must not end a value, and the escaped
        ' backslash must read back as one backslash.
        Dim quoted = jam.fromJSON("{""a"": ""x}]"", ""b"": [""]"", ""{""], ""c"": ""C:\\new""}")
        Assert.Equal("x}]", quoted(0)("a"))
        Assert.Equal(New Object() {"]", "{"}, quoted(0)("b"))
        Assert.Equal("C:\new", quoted(0)("c"))
    End Sub

    <Fact>
    Public Sub EscapeJSEncodesAsJScriptAndUnescapeJSDecodes()
        Dim text As String = "a b&c=d/日本"
        ' Space, &, = and / are all escaped, and each non-ASCII character becomes its UTF-8 bytes
        ' in %XX form.
        Assert.Equal("a%20b%26c%3Dd%2F%E6%97%A5%E6%9C%AC", jam.escapeJS(text))
        Assert.Equal(text, jam.unescapeJS(jam.escapeJS(text)))
    End Sub

    <Fact>
    Public Sub CreateObjectMakesKnownProgIDsAndGivesNothingForOthers()
        Assert.Equal("Dictionary", TypeName(jam.CreateObject("Scripting.Dictionary")))
        Assert.Null(jam.CreateObject("No.Such.ProgID"))
    End Sub

    <Fact>
    Public Sub CallFuncGivesTheResultWithItsFlagAndRaisesServerErrors()
        jam.initUrl(TestServer.Url)
        ' A string result comes back with flag False, while the dictionary below comes back with
        ' True and its keys in the order added.
        Assert.Equal(New Object() {False, "TESTDESU"}, jam.callFunc("echo", "TESTDESU"))
        Dim dic = jam.CreateObject("Scripting.Dictionary")
        dic("a") = "1"
        dic("b") = "2"
        Dim reply = jam.callFunc("echo", dic)
        Assert.Equal(True, reply(0))
        Assert.Equal(New Object() {"a", "b"}, reply(1).Keys)
        Assert.Equal("2", reply(1)("b"))
        ' A server error reply is raised as number 10000 with the server's message.
        Assert.Equal("10000: unknown function: nope", RaisedError(Sub() jam.callFunc("nope")))
    End Sub

    <Fact>
    Public Sub CallFuncRawSendsFieldsAndFilesAndRaisesOnAnErrorStatus()
        jam.initUrl(TestServer.Url)
        ' The file's path goes in the files dictionary, and the server sees its content under the
        ' key upload.
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, "file content")
        Dim fields = jam.CreateObject("Scripting.Dictionary")
        fields("note") = "hello"
        Dim files = jam.CreateObject("Scripting.Dictionary")
        files("upload") = file
        Assert.Equal("note=hello" & vbLf & "upload=file content" & vbLf, jam.callFuncRaw("echo", fields, files))
        ' In raw mode the server answers with status 500, which surfaces as number 10002 with
        ' "Error:" before the body.
        Assert.Equal("10002: Error:unknown function: nope", RaisedError(Sub() jam.callFuncRaw("nope", Nothing, Nothing)))
    End Sub
End Class
