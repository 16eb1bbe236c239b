Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports Vibrant.InfluxDB.Client
Imports Vibrant.InfluxDB.Client.Rows
Imports Xunit

Public Class InfluxClientTests

    ''' <summary>
    ''' As the data logger uses it against a small InfluxDB 1.x stand-in on loopback: one point
    ''' written with a tag, typed fields and a timestamp; then a query whose JSON answer is read
    ''' back into rows, and a statement the server refuses.
    ''' </summary>
    <Fact>
    Public Async Function WritesLineProtocolAndReadsQueryResults() As Task
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim requests As New List(Of String)
        Using server As New HttpListener()
            server.Prefixes.Add("http://127.0.0.1:" & port & "/")
            server.Start()
            Dim serve = Task.Run(Sub()
                                     For n = 1 To 3
                                         Dim ctx = server.GetContext()
                                         Dim body = New StreamReader(ctx.Request.InputStream).ReadToEnd()
                                         requests.Add(ctx.Request.Url.PathAndQuery & " " & WebUtility.UrlDecode(body))
                                         Dim answer = ""
                                         If ctx.Request.Url.AbsolutePath = "/write" Then
                                             ctx.Response.StatusCode = 204
                                         ElseIf body.Contains("bogus") Then
                                             answer = "{""results"":[{""statement_id"":0,""error"":""error parsing query""}]}"
                                         Else
                                             answer = "{""results"":[{""statement_id"":0,""series"":[{""name"":""Tank"",""tags"":{""site"":""North""},""columns"":[""time"",""Level"",""Count"",""Running""],""values"":[[""2026-01-02T03:04:05Z"",12.5,7,true],[""2026-01-02T03:04:06Z"",null,8,false]]}]}]}"
                                         End If
                                         Dim bytes = Text.Encoding.UTF8.GetBytes(answer)
                                         ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                         ctx.Response.Close()
                                     Next
                                 End Sub)

            Using client As New InfluxClient(New Uri("http://127.0.0.1:" & port), "", "")
                Dim point As New DynamicInfluxRow
                point.Timestamp = New DateTime(2026, 1, 2, 3, 4, 5, DateTimeKind.Utc)
                point.Tags.Add("site", "North")
                point.Fields.Add("Level", 12.5)
                point.Fields.Add("Count", 7)
                Await client.WriteAsync("plant", "Tank", {point})

                Dim result = (Await client.ReadAsync(Of DynamicInfluxRow)("plant", "SELECT * FROM Tank GROUP BY site")).Results(0)
                Dim rows = result.Series(0).Rows
                Assert.Equal(2, rows.Count)
                Assert.Equal(New DateTime(2026, 1, 2, 3, 4, 5, DateTimeKind.Utc), rows(0).Timestamp.Value)
                Assert.Equal(12.5, rows(0).GetField("Level"))
                Assert.Equal(7L, rows(0).GetField("Count"))
                Assert.Equal(True, rows(0).GetField("Running"))
                Assert.Equal("North", rows(1).GetTag("site"))
                Assert.Null(rows(1).GetField("Level"))

                Dim refused = Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() client.ReadAsync(Of DynamicInfluxRow)("plant", "bogus"))
                Assert.Contains("error parsing query", refused.Message)
            End Using
            Await serve
        End Using
        Assert.Equal("/write?precision=ns&db=plant Tank,site=North Count=7i,Level=12.5 1767323045000000000" & vbLf, requests(0))
        Assert.Equal("/query q=SELECT * FROM Tank GROUP BY site&db=plant", requests(1))
    End Function

End Class
