Imports System.Collections.Concurrent
Imports MQTTnet
Imports Xunit
Imports ZalreZo

''' <summary>
''' Jobs that only the stand-ins' own tests showed, on the engine started in this process
''' (EngineFixture: licence scanned, runtime on): a driver is set through the engine's config queue
''' as DriverTestsA does.
''' </summary>
<Collection("Engine")>
Public Class StandInJobTests
    Implements IClassFixture(Of EngineFixture)

    ' Job 22: a Sparkplug B driver (host application, version 3.0, the defaults) connects through the
    ' managed MQTT client, subscribes its STATE topic and namespace, and announces itself online with a
    ' retained STATE message. What it receives then meets the channel's MQTT licence check (DriverTestsA).
    <Fact>
    Public Async Function SparkplugBHostAnnouncesItselfOnlineAtTheLoopbackBroker() As Task
        Dim port = EngineFixture.FreePort()
        Dim broker = New MQTTnet.Server.MqttServerFactory().CreateMqttServer(New MQTTnet.Server.MqttServerOptionsBuilder().WithDefaultEndpoint().WithDefaultEndpointPort(port).Build())
        Dim subscribed As New ConcurrentQueue(Of String)
        Dim online As New TaskCompletionSource(Of MqttApplicationMessage)
        AddHandler broker.ClientSubscribedTopicAsync, Function(e)
                                                          subscribed.Enqueue(e.TopicFilter.Topic)
                                                          Return Task.CompletedTask
                                                      End Function
        AddHandler broker.InterceptingPublishAsync, Function(e)
                                                        If e.ApplicationMessage.Topic = "spBv1.0/STATE/SJ_Host" Then online.TrySetResult(e.ApplicationMessage)
                                                        Return Task.CompletedTask
                                                    End Function
        Await broker.StartAsync()
        Try
            Assert.Equal("Success", OASDrivers.localSetDriverInterfaceProperties(New Object() {True, New String() {"Name", "Driver", "Connection", "IPAddress", "MQTTPort", "ClientID", "SpBSCADAHostID", "Enable"},
                                                                                  New Object() {"SJ_SpB", "SparkplugB", "Ethernet", "127.0.0.1", port, "SJ_SpB_Client", "SJ_Host", True}}, 2, "SJ_SpB")(0))
            Assert.Same(online.Task, Await Task.WhenAny(online.Task, Task.Delay(20000)))
            Assert.True(online.Task.Result.Retain)
            Assert.True(CBool(Newtonsoft.Json.Linq.JObject.Parse(online.Task.Result.ConvertPayloadToString())("online")))
            ' The managed client may send the second subscription after the online message.
            Dim waited = Stopwatch.StartNew()
            Do While subscribed.Count < 2 AndAlso waited.ElapsedMilliseconds < 20000
                Await Task.Delay(50)
            Loop
            Assert.Equal({"spBv1.0/#", "spBv1.0/STATE/SJ_Host"}, subscribed.Order())
        Finally
            OASDrivers.localRemoveDriverInterface("SJ_SpB")
            broker.Dispose()
        End Try
    End Function

    ' Job 35: an InfluxDB 1.x logging group's bulk write (the multiple-write path) over the
    ' stand-in client sends a boolean field as a line-protocol boolean, as InsertRecord does, so the
    ' measurement's field keeps one type.
    <Fact>
    Public Sub InfluxBulkInsertWritesBooleanFieldAsBoolean()
        Dim port = EngineFixture.FreePort()
        Dim writes As New ConcurrentQueue(Of String)
        Using stopServer As New Threading.CancellationTokenSource()
            Dim http = DriverTestsB.Serve(port, Function(m, p, b)
                                                    If p.StartsWith("/write") Then writes.Enqueue(b)
                                                    Return "{""results"":[{""statement_id"":0}]}"
                                                End Function, stopServer.Token)
            Try
                Dim conn As New ClassInfluxDBDatabaseConnection_45()
                conn.Connect(New ClassDBConnectionProperties() With {.Host = "127.0.0.1", .Port = port, .Database = "plant", .RetentionTime = "INF"})
                conn.DBTable = New Data.DataTable("Readings")
                Assert.True(conn.InsertManyRecords(New List(Of TableColumn) From {New TableColumn("Running", "Running", ClassOASProperties.DataTypeDBTypes.BooleanData)},
                                                   New List(Of List(Of Object)) From {New List(Of Object) From {True}}))
            Finally
                stopServer.Cancel()
                http.Close()
            End Try
        End Using
        Assert.Equal("Readings Running=true", Assert.Single(writes).Trim())
    End Sub
End Class
