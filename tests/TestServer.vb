' The Jamila server replacement, started once for the tests on a free port, and what a call raised.
Friend Module TestServer
    Friend ReadOnly Port As Integer = StartServer()
    Friend ReadOnly Url As String = "http://127.0.0.1:" & Port & "/cgi-bin/jamila/testJamila.pl"

    Private Function StartServer() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim free As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        JamilaServer.Start(free)
        Return free
    End Function

    Friend Function RaisedError(ByVal action As Action) As String
        Try
            action()
        Catch
            Return Err.Number & ": " & Err.Description
        End Try
        Return "nothing raised"
    End Function
End Module
