' Starts the engine as its own dotnet process from the build output and waits up to 90 seconds for
' three listening ports: 58727 for the binary TCP API, 58725 for REST and 58730 for the MCP
' bridge. It then checks each interface in turn: a protobuf version request over TCP, an anonymous
' REST sign-in that must return a token, and a bridge process whose sign-in the unlicensed engine
' refuses. The Finally block sends SIGTERM. The engine must then exit within 60 seconds, and
' afterwards none of the three ports may accept connections.
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text
Imports BrilaRel.OASTCP
Imports Xunit

''' <summary>
''' The engine as its user starts it: the start program FENREVELEngine from the build output,
''' stopped with SIGTERM.
''' </summary>
<Collection("Engine")>
Public Class StartTests
    <Fact>
    Public Async Function EngineAnswersOnTcpRestAndMcpThenStops() As Task
        ' Output and error are redirected and drained asynchronously at the next lines, so the
        ' engine cannot stall on a full pipe.
        Dim psi As New ProcessStartInfo("dotnet") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = AppContext.BaseDirectory}
        psi.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "FENREVELEngine.dll"))
        Using engine = Process.Start(psi)
            engine.BeginOutputReadLine()
            engine.BeginErrorReadLine()
            Try
                Dim started = Stopwatch.StartNew()
                ' The loop ends when all three ports answer or after 90 seconds. The timeout alone
                ' fails nothing; the connects below would. HasExited makes a start-up crash fail
                ' at once.
                Do Until (EngineFixture.PortOpen(58727) AndAlso EngineFixture.PortOpen(58725) AndAlso EngineFixture.PortOpen(58730)) OrElse started.Elapsed.TotalSeconds > 90
                    Assert.False(engine.HasExited)
                    Await Task.Delay(500)
                Loop

                ' Binary TCP API: the version request (command 300) that the engine's own self-test sends.
                Dim client As New OASTCPClient()
                client.Connect("127.0.0.1", 58727)
                Dim arg As New MemoryStream()
                ' The request has two protobuf layers: the argument bytes go into the packet's
                ' DataAsBytes, and the serialized packet is what is sent.
                ProtoBuf.Serializer.Serialize(arg, 6)
                Dim packet As New BrilaRel.OASPacket With {.Version = 1, .CommandNumber = 300, .DataAsBytes = arg.ToArray()}
                Dim request As New MemoryStream()
                ProtoBuf.Serializer.Serialize(request, packet)
                Dim reply = client.SecureBrilaRel(request.ToArray(), "", "", False)
                client.Close()
                Dim version = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Response_GetVersion_6)(New MemoryStream(reply))
                ' The engine must report the same version as the client library used here.
                Assert.Equal(client.OASVersion(), version.OASVersion)

                ' REST API: an anonymous sign-in gets a session token.
                Using http As New HttpClient()
                    ' Empty user name and password make the anonymous sign-in. Only status 200 and
                    ' a "token" key are checked, not the token's value.
                    Dim answer = Await http.PostAsync("http://127.0.0.1:58725/ZALTAREN/v2/authenticate", New StringContent("{""username"":"""",""password"":""""}", Encoding.UTF8, "application/json"))
                    Dim body = Await answer.Content.ReadAsStringAsync()
                    Assert.Equal(HttpStatusCode.OK, answer.StatusCode)
                    Assert.Contains("""token"":", body)
                End Using

                ' MCP through the bridge: without a licence the engine refuses the bridge's sign-in.
                Dim bpsi As New ProcessStartInfo("dotnet") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
                For Each a In {Path.Combine(AppContext.BaseDirectory, "PriteRel.dll"), "--apikey", "oasmcp_test", "--host", "127.0.0.1", "--port", "58730", "--debug"}
                    bpsi.ArgumentList.Add(a)
                Next
                Using bridge = Process.Start(bpsi)
                    ' Reading stderr starts before any request, so the bridge cannot block on it.
                    ' The log is awaited only after the bridge exits.
                    Dim log = bridge.StandardError.ReadToEndAsync()
                    bridge.StandardInput.WriteLine("{""jsonrpc"":""2.0"",""id"":1,""method"":""tools/list""}")
                    Dim line = bridge.StandardOutput.ReadLine()
                    ' Closing input ends the request stream, so the bridge can finish within the
                    ' 30-second wait.
                    bridge.StandardInput.Close()
                    Assert.True(bridge.WaitForExit(30000))
                    ' The reply must carry id 1 even though sign-in failed. The refusal itself
                    ' shows only in the --debug log on stderr.
                    Assert.Contains("""id"":1", line)
                    Assert.Contains("MCP feature is not licensed", Await log)
                End Using
            Finally
                ' The signal comes from the external kill command because Process.Kill sends
                ' SIGKILL on Unix, which would skip the engine's shutdown.
                Process.Start("kill", {"-TERM", engine.Id.ToString()}).WaitForExit()
            End Try
            Assert.True(engine.WaitForExit(60000))
        End Using
        Assert.False(EngineFixture.PortOpen(58727) OrElse EngineFixture.PortOpen(58725) OrElse EngineFixture.PortOpen(58730))
    End Function
End Class
