Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports MQTTnet
Imports MQTTnet.Extensions.ManagedClient
Imports MQTTnet.Protocol
Imports MQTTnet.Server
Imports Xunit

Public Class ManagedMqttClientTests

    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ' A message queued before the client is connected reaches an MQTTnet 5 broker once the
    ' managed client connects, and comes back to the client on its subscription.
    <Fact>
    Public Async Function QueuedMessageIsPublishedAndReceivedOnSubscription() As Task
        Dim port = FreePort()
        Dim serverOptions = New MqttServerOptionsBuilder().WithDefaultEndpoint() _
            .WithDefaultEndpointBoundIPAddress(IPAddress.Loopback).WithDefaultEndpointPort(port).Build()
        Using server = New MqttServerFactory().CreateMqttServer(serverOptions)
            Dim atBroker As New TaskCompletionSource(Of String)(TaskCreationOptions.RunContinuationsAsynchronously)
            AddHandler server.InterceptingPublishAsync,
                Function(e)
                    atBroker.TrySetResult(e.ApplicationMessage.Topic & "=" & e.ApplicationMessage.ConvertPayloadToString())
                    Return Task.CompletedTask
                End Function
            Await server.StartAsync()

            Using client = New MqttClientFactory().CreateManagedMqttClient()
                Dim received As New TaskCompletionSource(Of String)(TaskCreationOptions.RunContinuationsAsynchronously)
                AddHandler client.ApplicationMessageReceivedAsync, Sub(e) received.TrySetResult(e.ApplicationMessage.ConvertPayloadToString())
                Await client.SubscribeAsync("plant/line1/#", MqttQualityOfServiceLevel.AtLeastOnce)
                Await client.EnqueueAsync(New MqttApplicationMessageBuilder().WithTopic("plant/line1/temp").WithPayload("21.5") _
                    .WithQualityOfServiceLevel(MqttQualityOfServiceLevel.AtLeastOnce).Build())
                Assert.Equal(1, client.PendingApplicationMessagesCount)

                Dim options = New ManagedMqttClientOptionsBuilder().WithAutoReconnectDelay(TimeSpan.FromSeconds(1)) _
                    .WithClientOptions(New MqttClientOptionsBuilder().WithClientId("managed-test").WithTcpServer("127.0.0.1", port).Build()).Build()
                Await client.StartAsync(options)

                Dim timeout = Task.Delay(TimeSpan.FromSeconds(10))
                Assert.Same(atBroker.Task, Await Task.WhenAny(atBroker.Task, timeout))
                Assert.Equal("plant/line1/temp=21.5", atBroker.Task.Result)
                Assert.Same(received.Task, Await Task.WhenAny(received.Task, timeout))
                Assert.Equal("21.5", received.Task.Result)
                Await client.StopAsync()
            End Using
        End Using
    End Function

End Class
