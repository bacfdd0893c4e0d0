' Replacement for the Jamila CGI server (a script such as testJamila.pl): an HttpListener on one
' port that answers for any host name, so that a proxy setting can send Jamila's requests to it.
' It has one function, echo, in JSON mode (what callFunc sends) and in raw mode (what callFuncRaw
' sends). Start it with the port: JamilaServer.exe 8765
Imports System.Net
Imports System.Text
Imports System.Web
Imports System.Web.Script.Serialization

Public Module JamilaServer

    Sub Main(ByVal args() As String)
        Start(CInt(args(0))).Join()
    End Sub

    ' Listens on the port and answers each request in turn on a background thread.
    Public Function Start(ByVal port As Integer) As Threading.Thread
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://+:" & port & "/")
        listener.Start()
        Console.WriteLine("Jamila server replacement on port " & port)
        Dim serving As New Threading.Thread(Sub()
                                                Do
                                                    Answer(listener.GetContext())
                                                Loop
                                            End Sub)
        serving.IsBackground = True
        serving.Start()
        Return serving
    End Function

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim body() As Byte
        Using buffer As New IO.MemoryStream()
            context.Request.InputStream.CopyTo(buffer)
            body = buffer.ToArray()
        End Using
        Dim status As Integer = 200
        Dim text As String
        If context.Request.ContentType.StartsWith("multipart/form-data") Then
            Dim parts = ReadParts(body, context.Request.ContentType.Split("="c)(1))
            If parts("_method") = "echo" Then
                Dim echoed As New StringBuilder()
                For Each part In parts
                    If Not part.Key.StartsWith("_") Then echoed.Append(part.Key & "=" & part.Value & vbLf)
                Next
                text = echoed.ToString()
            Else
                status = 500
                text = "unknown function: " & parts("_method")
            End If
        Else
            Dim serializer As New JavaScriptSerializer()
            Dim prm As Object() = serializer.DeserializeObject(HttpUtility.ParseQueryString(Encoding.ASCII.GetString(body))("_prm"))
            Dim reply As New Dictionary(Of String, Object)
            If CStr(prm(0)) = "echo" Then
                reply("error") = ""
                reply("result") = prm(1)
            Else
                reply("error") = "unknown function: " & CStr(prm(0))
                reply("result") = ""
            End If
            text = serializer.Serialize(reply)
        End If
        Dim answer() As Byte = Encoding.UTF8.GetBytes(text)
        context.Response.StatusCode = status
        context.Response.ContentType = "text/plain; charset=utf-8"
        context.Response.OutputStream.Write(answer, 0, answer.Length)
        context.Response.Close()
    End Sub

    ' The parts of a multipart/form-data body by name, a file's part holding its content.
    Private Function ReadParts(ByVal body() As Byte, ByVal boundary As String) As Dictionary(Of String, String)
        Dim parts As New Dictionary(Of String, String)
        Dim raw As String = Encoding.UTF8.GetString(body)
        For Each part In raw.Split(New String() {"--" & boundary}, StringSplitOptions.None)
            Dim headerEnd As Integer = part.IndexOf(vbCrLf & vbCrLf)
            If headerEnd < 0 Then Continue For
            Dim header As String = part.Substring(0, headerEnd)
            Dim nameStart As Integer = header.IndexOf("name=""") + 6
            Dim name As String = header.Substring(nameStart, header.IndexOf("""", nameStart) - nameStart)
            Dim value As String = part.Substring(headerEnd + 4)
            parts(name) = value.Substring(0, value.Length - 2)
        Next
        Return parts
    End Function

End Module
