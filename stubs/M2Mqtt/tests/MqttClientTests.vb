Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports MQTTnet
Imports MQTTnet.Server
Imports uPLibrary.Networking.M2Mqtt
Imports uPLibrary.Networking.M2Mqtt.Messages
Imports Xunit

Public Class MqttClientTests

    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Private Shared Function SelfSigned(name As String) As X509Certificate2
        Using key = RSA.Create(2048)
            Dim request As New CertificateRequest("CN=" & name, key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Dim san As New SubjectAlternativeNameBuilder
            san.AddIpAddress(IPAddress.Loopback)
            request.CertificateExtensions.Add(san.Build())
            Using cert = request.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddDays(1))
                Return X509CertificateLoader.LoadPkcs12(cert.Export(X509ContentType.Pfx), Nothing)
            End Using
        End Using
    End Function

    ' The AWS IoT gateway's use: connect over TLS 1.2 with a client certificate, subscribe, publish;
    ' an MQTTnet 5 broker gets the value and sends it back on the subscription.
    <Fact>
    Public Sub ConnectsOverTlsSubscribesAndPublishes()
        Dim port = FreePort()
        Dim serverCert = SelfSigned("127.0.0.1")
        Dim serverOptions = New MqttServerOptionsBuilder().WithoutDefaultEndpoint().WithEncryptedEndpoint() _
            .WithEncryptedEndpointBoundIPAddress(IPAddress.Loopback).WithEncryptedEndpointPort(port) _
            .WithEncryptionCertificate(serverCert).Build()
        Using server = New MqttServerFactory().CreateMqttServer(serverOptions)
            Dim atBroker As New TaskCompletionSource(Of String)(TaskCreationOptions.RunContinuationsAsynchronously)
            AddHandler server.InterceptingPublishAsync,
                Function(e)
                    atBroker.TrySetResult(e.ClientId & ":" & e.ApplicationMessage.Topic & "=" & e.ApplicationMessage.ConvertPayloadToString())
                    Return Task.CompletedTask
                End Function
            server.StartAsync().GetAwaiter().GetResult()

            Dim caCert = X509CertificateLoader.LoadCertificate(serverCert.Export(X509ContentType.Cert))
            Dim client As New uPLibrary.Networking.M2Mqtt.MqttClient("127.0.0.1", port, True, caCert, SelfSigned("gateway"), MqttSslProtocols.TLSv1_2)
            Dim received As New TaskCompletionSource(Of String)(TaskCreationOptions.RunContinuationsAsynchronously)
            AddHandler client.MqttMsgPublishReceived, Sub(sender, e) received.TrySetResult(e.Topic & "=" & Text.Encoding.UTF8.GetString(e.Message))

            Assert.Equal(0, client.Connect("gateway-1"))
            Assert.True(client.IsConnected)
            client.Subscribe({"site/#"}, {MqttMsgBase.QOS_LEVEL_AT_LEAST_ONCE})
            client.Publish("site/tank/level", Text.Encoding.UTF8.GetBytes("42"), MqttMsgBase.QOS_LEVEL_AT_LEAST_ONCE, False)

            Assert.True(atBroker.Task.Wait(TimeSpan.FromSeconds(10)))
            Assert.Equal("gateway-1:site/tank/level=42", atBroker.Task.Result)
            Assert.True(received.Task.Wait(TimeSpan.FromSeconds(10)))
            Assert.Equal("site/tank/level=42", received.Task.Result)
            client.Disconnect()
            Assert.False(client.IsConnected)
        End Using
    End Sub

End Class
