Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

Public Class BridgeTests
    Private Shared Function StartBridge(port As Integer) As Process
        Dim psi As New ProcessStartInfo("dotnet") With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True, .UseShellExecute = False}
        For Each a In {Path.Combine(AppContext.BaseDirectory, "PriteRel.dll"), "--apikey", "oasmcp_test", "--host", "127.0.0.1", "--port", port.ToString()}
            psi.ArgumentList.Add(a)
        Next
        Return Process.Start(psi)
    End Function

    <Fact>
    Public Sub RelaysRequestAfterAuthenticating()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim authLine As String = Nothing
        Dim server = Task.Run(
            Sub()
                Using client = listener.AcceptTcpClient(), stream = client.GetStream(),
                      reader As New StreamReader(stream, Encoding.UTF8), writer As New StreamWriter(stream, New UTF8Encoding(False)) With {.AutoFlush = True}
                    authLine = reader.ReadLine()
                    writer.Write("{""jsonrpc"":""2.0"",""id"":-99999,""result"":{""authenticated"":true}}" & vbLf)
                    Dim request = reader.ReadLine()
                    writer.Write("{""jsonrpc"":""2.0"",""id"":7,""result"":{""echo"":" & request & "}}" & vbLf)
                    reader.ReadLine() ' hold the connection until the bridge closes it
                End Using
            End Sub)
        Using bridge = StartBridge(port)
            bridge.StandardInput.WriteLine("{""jsonrpc"":""2.0"",""id"":7,""method"":""tools/list""}")
            bridge.StandardInput.Flush()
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
        listener.Stop()
        Using bridge = StartBridge(port)
            bridge.StandardInput.WriteLine("{""jsonrpc"":""2.0"",""id"":""a-1"",""method"":""tools/list""}")
            bridge.StandardInput.Flush()
            Dim answer = bridge.StandardOutput.ReadLine()
            bridge.StandardInput.Close()
            Assert.True(bridge.WaitForExit(10000))
            Assert.StartsWith("{""jsonrpc"":""2.0"",""id"":""a-1"",""error"":{""code"":-32003,", answer)
        End Using
    End Sub
End Class
