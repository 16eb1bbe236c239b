' Runs the PriteRel bridge as a child dotnet process pointed at a loopback TcpListener. Each test
' writes JSON-RPC lines to the bridge's stdin and reads its answers from stdout. Meanwhile a
' server task plays the remote end: it reads the bridge's authenticate line, replies with id
' -99999 and authenticated true, then answers forwarded requests. Closing stdin must make the
' bridge exit within 10 s.
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

Public Class BridgeTests
    Private Shared Function StartBridge(port As Integer) As Process
        ' Redirecting the standard streams requires UseShellExecute to be False.
        Dim psi As New ProcessStartInfo("dotnet") With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True, .UseShellExecute = False}
        ' PriteRel.dll is expected in the test output directory next to the test assembly.
        For Each a In {Path.Combine(AppContext.BaseDirectory, "PriteRel.dll"), "--apikey", "oasmcp_test", "--host", "127.0.0.1", "--port", port.ToString()}
            psi.ArgumentList.Add(a)
        Next
        Return Process.Start(psi)
    End Function

    <Fact>
    Public Sub RelaysRequestAfterAuthenticating()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' Port 0 lets the OS pick a free port, which is read back here and passed to the bridge.
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim authLine As String = Nothing
        Dim server = Task.Run(
            Sub()
                Using client = listener.AcceptTcpClient(), stream = client.GetStream(),
                      reader As New StreamReader(stream, Encoding.UTF8), writer As New StreamWriter(stream, New UTF8Encoding(False)) With {.AutoFlush = True}
                    authLine = reader.ReadLine()
                    writer.Write("{""jsonrpc"":""2.0"",""id"":-99999,""result"":{""authenticated"":true}}" & vbLf)
                    Dim request = reader.ReadLine()
                    ' The raw request line is echoed inside the result, so the equality check on
                    ' the answer proves the request was forwarded unchanged.
                    writer.Write("{""jsonrpc"":""2.0"",""id"":7,""result"":{""echo"":" & request & "}}" & vbLf)
                    reader.ReadLine() ' hold the connection until the bridge closes it
                End Using
            End Sub)
        Using bridge = StartBridge(port)
            bridge.StandardInput.WriteLine("{""jsonrpc"":""2.0"",""id"":7,""method"":""tools/list""}")
            bridge.StandardInput.Flush()
            ' This ReadLine has no timeout, unlike ReadAnswer.
            Dim answer = bridge.StandardOutput.ReadLine()
            bridge.StandardInput.Close()
            Assert.True(bridge.WaitForExit(10000))
            Assert.Contains("""apiKey"":""oasmcp_test""", authLine)
            Assert.Contains("""method"":""authenticate""", authLine)
            Assert.Equal("{""jsonrpc"":""2.0"",""id"":7,""result"":{""echo"":{""jsonrpc"":""2.0"",""id"":7,""method"":""tools/list""}}}", answer)
        End Using
        listener.Stop()
    End Sub

    <Fact>
    Public Sub AnswersUnavailableWhenNoServerListens()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        ' Stopping the listener at once leaves a port with nobody listening, so the bridge's
        ' connection attempt is refused.
        listener.Stop()
        Using bridge = StartBridge(port)
            bridge.StandardInput.WriteLine("{""jsonrpc"":""2.0"",""id"":""a-1"",""method"":""tools/list""}")
            bridge.StandardInput.Flush()
            Dim answer = bridge.StandardOutput.ReadLine()
            bridge.StandardInput.Close()
            Assert.True(bridge.WaitForExit(10000))
            ' Only the prefix is checked: the string id "a-1" has to come back as-is, with error
            ' code -32003.
            Assert.StartsWith("{""jsonrpc"":""2.0"",""id"":""a-1"",""error"":{""code"":-32003,", answer)
        End Using
    End Sub

    ' One stdout line, or Nothing when none comes within 20 s.
    Private Shared Function ReadAnswer(bridge As Process) As String
        ' ReadLineAsync with Wait gives the read a timeout, so a silent bridge fails the assertion
        ' instead of hanging the test.
        Dim line = bridge.StandardOutput.ReadLineAsync()
        Return If(line.Wait(20000), line.Result, Nothing)
    End Function

    <Fact>
    Public Sub ReconnectsWhenTheServerClosedTheIdleConnection()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim server = Task.Run(
            Sub()
                ' The server takes one connection per id and closes the first after replying. The
                ' second request can only be answered if the bridge connects and authenticates
                ' again.
                For Each id In {"1", "2"}
                    Using client = listener.AcceptTcpClient(), stream = client.GetStream(),
                          reader As New StreamReader(stream, Encoding.UTF8), writer As New StreamWriter(stream, New UTF8Encoding(False)) With {.AutoFlush = True}
                        reader.ReadLine()
                        writer.Write("{""jsonrpc"":""2.0"",""id"":-99999,""result"":{""authenticated"":true}}" & vbLf)
                        reader.ReadLine()
                        writer.Write("{""jsonrpc"":""2.0"",""id"":" & id & ",""result"":{}}" & vbLf)
                        ' Only the second connection is held open until the bridge closes it.
                        If id = "2" Then reader.ReadLine()
                    End Using
                Next
            End Sub)
        Using bridge = StartBridge(port)
            Try
                bridge.StandardInput.WriteLine("{""jsonrpc"":""2.0"",""id"":1,""method"":""tools/list""}")
                bridge.StandardInput.Flush()
                Assert.Equal("{""jsonrpc"":""2.0"",""id"":1,""result"":{}}", ReadAnswer(bridge))
                ' The pause gives the server time to close the first connection before the second
                ' request is sent.
                Threading.Thread.Sleep(500)
                bridge.StandardInput.WriteLine("{""jsonrpc"":""2.0"",""id"":2,""method"":""tools/list""}")
                bridge.StandardInput.Flush()
                Assert.Equal("{""jsonrpc"":""2.0"",""id"":2,""result"":{}}", ReadAnswer(bridge))
                bridge.StandardInput.Close()
                Assert.True(bridge.WaitForExit(10000))
            Finally
                ' Kill in Finally so a bridge that failed to exit does not outlive the test.
                If Not bridge.HasExited Then bridge.Kill()
                listener.Stop()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ForwardsRepliesAfterAResultThatMentionsNotAuthenticated()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        ' A successful result whose text contains "Not authenticated". It has to be relayed
        ' unchanged, and the reply after it must still arrive.
        Const first As String = "{""jsonrpc"":""2.0"",""id"":1,""result"":{""content"":[{""type"":""text"",""text"":""Pump1.Value: Not authenticated""}]}}"
        Dim server = Task.Run(
            Sub()
                Using client = listener.AcceptTcpClient(), stream = client.GetStream(),
                      reader As New StreamReader(stream, Encoding.UTF8), writer As New StreamWriter(stream, New UTF8Encoding(False)) With {.AutoFlush = True}
                    reader.ReadLine()
                    writer.Write("{""jsonrpc"":""2.0"",""id"":-99999,""result"":{""authenticated"":true}}" & vbLf)
                    ' Both requests are read before either reply is written, and the replies are
                    ' then sent 300 ms apart.
                    reader.ReadLine()
                    reader.ReadLine()
                    writer.Write(first & vbLf)
                    Threading.Thread.Sleep(300)
                    writer.Write("{""jsonrpc"":""2.0"",""id"":2,""result"":{}}" & vbLf)
                    reader.ReadLine()
                End Using
            End Sub)
        Using bridge = StartBridge(port)
            Try
                bridge.StandardInput.WriteLine("{""jsonrpc"":""2.0"",""id"":1,""method"":""tools/call""}")
                bridge.StandardInput.WriteLine("{""jsonrpc"":""2.0"",""id"":2,""method"":""tools/list""}")
                bridge.StandardInput.Flush()
                Assert.Equal(first, ReadAnswer(bridge))
                Assert.Equal("{""jsonrpc"":""2.0"",""id"":2,""result"":{}}", ReadAnswer(bridge))
                bridge.StandardInput.Close()
                Assert.True(bridge.WaitForExit(10000))
            Finally
                If Not bridge.HasExited Then bridge.Kill()
                listener.Stop()
            End Try
        End Using
    End Sub
End Class
