' Stands in for M2Mqtt's uPLibrary.Networking.M2Mqtt.MqttClient, handing the work on to an
' MQTTnet 5 client: a blocking Connect (MQTT 3.1.1, clean session, 60 s keep-alive), Subscribe,
' Publish that returns once the message is handed to the client, Disconnect, and the events for
' received messages and a closed connection. With secure set it connects over TLS with the
' client certificate; the broker's certificate is checked by the system, or against caCert when
' one is given.
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports MQTTnet
Imports MQTTnet.Protocol
Imports uPLibrary.Networking.M2Mqtt.Messages

Namespace uPLibrary.Networking.M2Mqtt

    Public Enum MqttSslProtocols
        None
        SSLv3
        TLSv1_0
        TLSv1_1
        TLSv1_2
    End Enum

    Public Class MqttClient

        Public Delegate Sub MqttMsgPublishEventHandler(sender As Object, e As MqttMsgPublishEventArgs)
        Public Delegate Sub MqttMsgUnsubscribedEventHandler(sender As Object, e As MqttMsgUnsubscribedEventArgs)
        Public Delegate Sub ConnectionClosedEventHandler(sender As Object, e As EventArgs)

        Public Event MqttMsgPublishReceived As MqttMsgPublishEventHandler
        ' Raised by M2Mqtt when an unsubscribe is acknowledged; nothing here unsubscribes.
        Public Event MqttMsgUnsubscribed As MqttMsgUnsubscribedEventHandler
        Public Event ConnectionClosed As ConnectionClosedEventHandler

        ReadOnly m_Client As IMqttClient = New MqttClientFactory().CreateMqttClient()
        ReadOnly m_Host As String
        ReadOnly m_Port As Integer
        ReadOnly m_Tls As MqttClientTlsOptions

        Public Sub New(brokerHostName As String, brokerPort As Integer, secure As Boolean, caCert As X509Certificate, clientCert As X509Certificate, sslProtocol As MqttSslProtocols)
            m_Host = brokerHostName
            m_Port = brokerPort
            If secure Then
                Dim tls As New MqttClientTlsOptionsBuilder
                tls.UseTls(True).WithTargetHost(brokerHostName)
                Select Case sslProtocol
                    Case MqttSslProtocols.TLSv1_2 : tls.WithSslProtocols(SslProtocols.Tls12)
                    Case MqttSslProtocols.None : tls.WithSslProtocols(SslProtocols.None)
                    Case Else : Throw New ArgumentException("SSL/TLS protocol version not supported: " & sslProtocol.ToString)
                End Select
                If clientCert IsNot Nothing Then
                    tls.WithClientCertificates({If(TryCast(clientCert, X509Certificate2), New X509Certificate2(clientCert))})
                End If
                If caCert IsNot Nothing Then
                    tls.WithTrustChain(New X509Certificate2Collection(If(TryCast(caCert, X509Certificate2), New X509Certificate2(caCert))))
                End If
                m_Tls = tls.Build()
            End If
            AddHandler m_Client.ApplicationMessageReceivedAsync, AddressOf OnMessageReceived
            AddHandler m_Client.DisconnectedAsync, AddressOf OnDisconnected
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return m_Client.IsConnected
            End Get
        End Property

        ''' <summary>Connects and returns the broker's CONNACK return code (0 when accepted).</summary>
        Public Function Connect(clientId As String) As Byte
            Dim options As New MqttClientOptionsBuilder
            options.WithClientId(clientId).WithTcpServer(m_Host, m_Port).WithProtocolVersion(Formatter.MqttProtocolVersion.V311) _
                .WithCleanSession(True).WithKeepAlivePeriod(TimeSpan.FromSeconds(60))
            If m_Tls IsNot Nothing Then options.WithTlsOptions(m_Tls)
            Dim result = m_Client.ConnectAsync(options.Build(), CancellationToken.None).GetAwaiter().GetResult()
            Return CByte(result.ResultCode)
        End Function

        Public Function Subscribe(topics As String(), qosLevels As Byte()) As UShort
            Dim options As New MqttClientSubscribeOptionsBuilder
            For i = 0 To topics.Length - 1
                options.WithTopicFilter(topics(i), CType(qosLevels(i), MqttQualityOfServiceLevel))
            Next
            Return m_Client.SubscribeAsync(options.Build(), CancellationToken.None).GetAwaiter().GetResult().PacketIdentifier
        End Function

        Public Function Publish(topic As String, message As Byte()) As UShort
            Return Publish(topic, message, MqttMsgBase.QOS_LEVEL_AT_MOST_ONCE, False)
        End Function

        ''' <summary>Hands the message to the client and returns without waiting for the broker's
        ''' acknowledgement; an error the client reports at once (not connected) is thrown.</summary>
        Public Function Publish(topic As String, message As Byte(), qosLevel As Byte, retain As Boolean) As UShort
            Dim applicationMessage = New MqttApplicationMessageBuilder().WithTopic(topic).WithPayload(message) _
                .WithQualityOfServiceLevel(CType(qosLevel, MqttQualityOfServiceLevel)).WithRetainFlag(retain).Build()
            Dim sending = m_Client.PublishAsync(applicationMessage, CancellationToken.None)
            If sending.IsFaulted Then sending.GetAwaiter().GetResult()
            Return 0
        End Function

        Public Sub Disconnect()
            m_Client.DisconnectAsync(New MqttClientDisconnectOptions, CancellationToken.None).GetAwaiter().GetResult()
        End Sub

        Private Function OnMessageReceived(e As MqttApplicationMessageReceivedEventArgs) As Task
            Dim m = e.ApplicationMessage
            RaiseEvent MqttMsgPublishReceived(Me, New MqttMsgPublishEventArgs(m.Topic, Buffers.BuffersExtensions.ToArray(m.Payload), m.Dup, CByte(m.QualityOfServiceLevel), m.Retain))
            Return Task.CompletedTask
        End Function

        Private Function OnDisconnected(e As MqttClientDisconnectedEventArgs) As Task
            If e.ClientWasConnected Then RaiseEvent ConnectionClosed(Me, EventArgs.Empty)
            Return Task.CompletedTask
        End Function

    End Class

End Namespace
