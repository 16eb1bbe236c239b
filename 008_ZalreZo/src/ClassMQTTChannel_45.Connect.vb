' Builds the MQTTnet managed-client options for one channel, replaces any earlier client, starts
' the new one and waits briefly for it to report a connection. Plain MQTT and Sparkplug B channels
' take the same path; Sparkplug B adds a last-will message, clean-session settings, topic
' subscriptions and, for a host, a retained online-state publish. The method reads the channel's
' settings fields and a set of latched m_SystemError flags, which it sets or clears so that each
' error and each recovery is logged once. It only ever sets m_ClientConnected to False, so the
' wait for a connection can end early only if other code sets the flag while the wait runs.
' Transaction log lines collect in a StringBuilder and are written once at the end when MQTT
' transaction logging is on.
#If TOOLBOX_TARGET <> "SM-GATEWAY" Then

Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json.Serialization
Imports System.Threading
Imports System.Xml.Serialization
Imports AutomatedSolutions.ASCommStd
Imports CIPLibrary

Imports Google.Protobuf
Imports MQTTnet
Imports MQTTnet.Client
Imports MQTTnet.Extensions.ManagedClient
Imports MQTTnet.Formatter
Imports MQTTnet.Protocol
Imports MQTTnet.Server
Imports MongoDB.Bson
Imports MongoDB.Bson.Serialization.Attributes
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports NModbus
Imports protobuf_net
Imports Toolbox

Imports NormeTra.UaBase
Imports NormeTra.UaClient
Imports NormeTra.UaServer

Partial Public Class ClassMQTTChannel_45
    Implements ZalreZo.IDriverChannel

    ''' <summary>
    ''' Although declared Async, this blocks its thread in Thread.Sleep: up to about ten seconds
    ''' while polling for the connection, then one more second after a Sparkplug B state publish, on
    ''' top of the awaited network calls.
    ''' </summary>
    Private Async Function Connect() As Task
        ' m_FirstConnectTime records the first attempt only. Later calls leave it unchanged, and
        ' only m_LastConnectTime, set just before StartAsync, moves with each attempt.
        If Me.m_ConnectedCalledAtLeastOnce = False Then
            Me.m_FirstConnectTime = System.DateTime.UtcNow
        End If
        Me.m_ConnectedCalledAtLeastOnce = True
        ' The builder is created even when logging is off, but every AppendLine is guarded by
        ' m_LogTransactionsMQTT. When logging is off it stays empty and nothing is written at the
        ' end.
        Dim log As System.Text.StringBuilder = New System.Text.StringBuilder
        Try
            ' Each m_SystemError flag latches: it is set when an error is logged and cleared here
            ' with a follow-up entry. A run of failed attempts therefore produces one error line
            ' and one recovery line, not one per attempt.
            If Me.m_SystemErrorChannel01 = True Then
                Me.m_SystemErrorChannel01 = False
                LogSystemError(0, False, "MQTT", Me.m_Name, "Channel - 001", 1, "Channel: Trying New Connection", False, False, "")
            End If
            ' Per-item errors are keyed by item name, and each key gets its own "Trying New
            ' Connection" entry. The whole list is cleared after the loop, not inside it, so
            ' enumerating Keys stays valid and the next failure re-adds only the items that fail
            ' again.
            If Me.m_SystemErrorItem01List.Count > 0 Then
                For Each key In Me.m_SystemErrorItem01List.Keys
                    LogSystemError(0, False, "MQTT", Me.m_Name, "Item - 001", 1, key & ": Trying New Connection", False, True, key)
                Next
                Me.m_SystemErrorItem01List.Clear()
            End If

            If OASLogs.m_LogTransactionsMQTT = True Then
                log.AppendLine("Connect")
            End If

            ' This runs on every attempt, including simulated MQTT channels that skip the rest of
            ' the setup.
            OASDrivers.m_DriverInterfacesRuntimeAll.CheckForDuplicateMQTTClientIDs()

            ' Only a live MQTT channel or any Sparkplug B channel goes on to connect. For example,
            ' DriverTypes.MQTT with m_Simulate True never creates a client and falls through to
            ' the Comm02 recovery check.
            If (Me.m_Driver = DriverTypes.MQTT And Me.m_Simulate = False) Or (Me.m_Driver = DriverTypes.SparkplugB) Then

                'Get MQTT Info
                Dim IPAddress As String
                Dim Port As Integer
                ' The failover settings replace both the address and the port together, never one
                ' without the other.
                If Me.m_UseFailoverSettings = True Then
                    IPAddress = Me.m_Failover_IPAddress
                    Port = Me.m_Failover_Port
                Else
                    IPAddress = Me.m_IPAddress
                    Port = Me.m_Port
                End If

                ' Converts seconds to timer milliseconds, so 5 becomes 5000. Zero or a negative
                ' value leaves the timer's existing Interval unchanged.
                If Me.m_MQTTBufferTimeout > 0 Then
                    Me.BufferTimer.Interval = Me.m_MQTTBufferTimeout * 1000
                End If

                ' This 60-second limit is passed to WithTimeout in both option builders. It is
                ' separate from the 10-second wait loop below, which only bounds how long this
                ' method itself waits.
                Dim connectionTimeSpan As TimeSpan = New TimeSpan(0, 0, 0, 60, 0)


                If Me.m_Driver = DriverTypes.SparkplugB Then
                    If OASLogs.m_LogTransactionsMQTT = True Then
                        log.AppendLine("MQTT Protocol Version: " & Me.m_MQTTProtcolVersion.ToString)
                        log.AppendLine("SSL: " & Me.m_SSL.ToString)
                        log.AppendLine("TLS Version: " & Me.m_TLSVersion.ToString)
                        log.AppendLine("SpB Version: " & Me.m_SpBVersion.ToString)
                        log.AppendLine("Mode: " & Me.m_SpBMode.ToString)
                        log.AppendLine("SCADA Host ID: " & Me.m_SpBSCADAHostID)
                        log.AppendLine("Subscribe: " & Me.m_SpBSubscribe)
                        log.AppendLine("Host Mode: " & Me.m_SpBSCADAHostMode.ToString)
                    End If

                    'Force Version 3.1.1
                    If Me.m_MQTTProtcolVersion = ClassOASProperties.MQTTProtcolVersions.V310 Or Me.m_MQTTProtcolVersion = ClassOASProperties.MQTTProtcolVersions.Unknown Then 'Warning only Version 3.1.1 is supported 
                        Me.m_MQTTProtcolVersion = ClassOASProperties.MQTTProtcolVersions.V311
                    End If
                End If
                ' Maps the channel's enum one-to-one onto MQTTnet's; all four values have a case.
                ' After the rewrite above, a Sparkplug B channel only ever reaches this with V311
                ' or V500.
                Dim ProtocolVersion As MQTTnet.Formatter.MqttProtocolVersion
                Select Case Me.m_MQTTProtcolVersion
                    Case ClassOASProperties.MQTTProtcolVersions.V310
                        ProtocolVersion = MqttProtocolVersion.V310
                    Case ClassOASProperties.MQTTProtcolVersions.V311
                        ProtocolVersion = MqttProtocolVersion.V311
                    Case ClassOASProperties.MQTTProtcolVersions.V500
                        ProtocolVersion = MqttProtocolVersion.V500
                    Case ClassOASProperties.MQTTProtcolVersions.Unknown
                        ProtocolVersion = MqttProtocolVersion.Unknown
                End Select

                If OASLogs.m_LogTransactionsMQTT = True Then
                    log.AppendLine("SSL: " & Me.m_SSL.ToString)
                End If

                Dim options As ManagedMqttClientOptions
                ' The SSL and plain branches build the same client options except for
                ' WithTlsOptions, and each repeats the same Sparkplug B will setup. A change to
                ' the will or session settings in one branch needs the same change in the other.
                If Me.m_SSL = True Then

                    'Check to see if Certificate needs to be created
                    Me.CreateOrLoadCertificate()

                    If Me.m_CertificateReady = True Then
                        If OASLogs.m_LogTransactionsMQTT = True Then
                            log.AppendLine("Certificate is ready")
                        End If
                        If Me.m_SystemErrorMQTTComm04 = True Then
                            Me.m_SystemErrorMQTTComm04 = False
                            LogSystemError(0, False, "MQTT", Me.m_Name, "Communications - 004", 4, "MQTT: Connect: Certificate is ready", False, False, "")
                        End If
                    Else
                        ' When the certificate is not ready, there are two outcomes. If no path is
                        ' configured for the chosen mode (a creation path when creating, a PFX
                        ' path otherwise), the attempt continues with TLS but no client
                        ' certificates and only clears a pending Comm04 error. If a path is
                        ' configured, the attempt is abandoned.
                        If (Me.m_CreateCertificate = True AndAlso Me.m_CertificateFilePath = "") Or (Me.m_CreateCertificate = False AndAlso Me.m_PFXCertificateFilePath = "") Then
                            If Me.m_SystemErrorMQTTComm04 = True Then
                                Me.m_SystemErrorMQTTComm04 = False
                                LogSystemError(0, False, "MQTT", Me.m_Name, "Communications - 004", 4, "MQTT: Connect: Certificate is not specified", False, False, "")
                            End If
                        Else
                            If OASLogs.m_LogTransactionsMQTT = True Then
                                log.AppendLine("*** Certificate is not ready")
                            End If
                            ' Marks the channel down and tells the parent interface the connection
                            ' is lost before leaving, so callers see the same state as after a
                            ' dropped link.
                            Me.m_ClientConnected = False
                            Me.UpdateCommState(False)
                            Me.m_ParentDriverInterfaceRuntime.ConnectionLost()
                            ' Only Sparkplug B stops an existing client here. A plain MQTT
                            ' channel's old client stays running until a later attempt reaches the
                            ' teardown below.
                            If Me.m_Driver = DriverTypes.SparkplugB Then
                                If Me.m_client IsNot Nothing Then
                                    Await Me.m_client.StopAsync(False)
                                End If
                            End If
                            If Me.m_SystemErrorMQTTComm04 = False Then
                                Me.m_SystemErrorMQTTComm04 = True
                                LogSystemErrorWithStack(0, True, "MQTT", Me.m_Name, "Communications - 004", 4, "MQTT: Connect: Certificate is not ready", False, False, "", New StackFrame(0, True))
                            End If
                            ' Returns before the log flush at the end of the method, so the lines
                            ' gathered so far in log are not written for this attempt.
                            Exit Function
                        End If

                    End If

                    'Set MQTT Options for SSL
                    Dim tlsOptions2 As MqttClientTlsOptions = New MqttClientTlsOptions
                    ' Only TLS12 and TLS13 are mapped. SSLProtocol is passed to both forms of TLS
                    ' options below.
                    Dim SSLProtocol As System.Security.Authentication.SslProtocols
                    Select Case Me.m_TLSVersion
                        Case ClassOASProperties.TLSVersions.TLS12
                            SSLProtocol = SslProtocols.Tls12
                        Case ClassOASProperties.TLSVersions.TLS13
                            SSLProtocol = SslProtocols.Tls13
                    End Select

                    ' With a ready certificate, the builder form attaches whichever of the client
                    ' and server certificates are loaded. Either, both or neither may be present,
                    ' giving a list of zero to two entries.
                    If Me.m_CertificateReady = True Then

                        'Setup Webserver options
                        Dim certificates As New List(Of X509Certificate2)
                        If Me.m_clientCertReady = True Then
                            certificates.Add(Me.m_clientCert)
                        End If
                        If Me.m_serverCertReady = True Then
                            certificates.Add(Me.m_serverCert)
                        End If

                        Dim optionsTLS As New MqttClientTlsOptionsBuilder()
                        optionsTLS.UseTls(True)
                        optionsTLS.WithClientCertificates(certificates)
                        ' certValidate is set as the validation callback in both forms. The
                        ' untrusted-certificate and chain-error switches both follow
                        ' m_AllowInvalidCertificate, and revocation errors are always ignored.
                        optionsTLS.WithCertificateValidationHandler(AddressOf Me.certValidate)
                        optionsTLS.WithAllowUntrustedCertificates(Me.m_AllowInvalidCertificate)
                        optionsTLS.WithSslProtocols(SSLProtocol)
                        optionsTLS.WithIgnoreCertificateChainErrors(Me.m_AllowInvalidCertificate)
                        optionsTLS.WithIgnoreCertificateRevocationErrors(True)
                        tlsOptions2 = optionsTLS.Build
                    Else

                        ' Without a ready certificate, the TLS options are set field by field and
                        ' carry no client certificates.
                        tlsOptions2 = New MqttClientTlsOptions
                        tlsOptions2.UseTls = True
                        tlsOptions2.SslProtocol = SSLProtocol
                        tlsOptions2.AllowUntrustedCertificates = Me.m_AllowInvalidCertificate 'Will allow self-signed certificates
                        tlsOptions2.IgnoreCertificateChainErrors = Me.m_AllowInvalidCertificate 'Will allow self-signed certificates
                        tlsOptions2.IgnoreCertificateRevocationErrors = True
                        tlsOptions2.CertificateValidationHandler = AddressOf Me.certValidate
                    End If


                    ' m_KeepAliveTime is in seconds. For Sparkplug B, the session expiry set here
                    ' is overridden with 0 further down.
                    Dim optionsMQTT2 As MqttClientOptionsBuilder = New MqttClientOptionsBuilder() _
                    .WithClientId(Me.m_ClientID) _
                    .WithTcpServer(IPAddress, Port) _
                    .WithTlsOptions(tlsOptions2) _
                    .WithCredentials(Me.m_UserName, Me.m_Password) _
                    .WithKeepAlivePeriod(TimeSpan.FromSeconds(Me.m_KeepAliveTime)) _
                    .WithProtocolVersion(ProtocolVersion) _
                    .WithTimeout(connectionTimeSpan) _
                    .WithSessionExpiryInterval(Me.m_SessionExpiryInterval)

                    Dim protoBufPayload As Com.Cirruslink.Sparkplug.Protobuf.Payload

                    If Me.m_Driver = DriverTypes.SparkplugB Then

                        ' m_SpBConnectTime is the number of milliseconds elapsed since
                        ' OASTime.dt1970, converted to ULong with the fraction rounded. The same
                        ' value stamps the will payload and the later online-state message, so the
                        ' offline and online messages carry matching timestamps.
                        Dim dtConnect As DateTime = System.DateTime.UtcNow
                        Dim ConnectDiffDate As TimeSpan = dtConnect.Subtract(OASTime.dt1970)
                        Dim ConnectTime As ULong = ConnectDiffDate.TotalMilliseconds
                        Me.m_SpBConnectTime = ConnectTime

                        ' Host apps get a retained STATE will whose topic depends on the version;
                        ' its payload is set in the second Select below. Edge nodes get a
                        ' non-retained NDEATH will carrying a protobuf bdSeq metric.
                        Select Case Me.m_SpBMode
                            Case ClassOASProperties.SpBModes.Host_x_App

                                ' Only V2_2 and V3_0 are handled here; any other version leaves
                                ' the host with no will topic.
                                Select Case Me.m_SpBVersion
                                    Case ClassOASProperties.SpBVersions.V2_2
                                        optionsMQTT2.WithWillTopic("STATE/" & Me.m_SpBSCADAHostID)
                                        If OASLogs.m_LogTransactionsMQTT = True Then
                                            log.AppendLine("Will Topic: STATE/" & Me.m_SpBSCADAHostID)
                                        End If
                                    Case ClassOASProperties.SpBVersions.V3_0
                                        optionsMQTT2.WithWillTopic("spBv1.0/STATE/" & Me.m_SpBSCADAHostID)
                                        If OASLogs.m_LogTransactionsMQTT = True Then
                                            log.AppendLine("Will Topic: spBv1.0/STATE/" & Me.m_SpBSCADAHostID)
                                        End If
                                End Select

                                optionsMQTT2.WithWillRetain(True)

                            Case ClassOASProperties.SpBModes.Edge_x_Node

                                optionsMQTT2.WithWillTopic("spBv1.0/" & Me.m_Publish_SpB_Group_ID_Filter & "/NDEATH/" & Me.m_Publish_SpB_Edge_Node_ID_Filter)
                                If OASLogs.m_LogTransactionsMQTT = True Then
                                    log.AppendLine("Will Topic: spBv1.0/" & Me.m_Publish_SpB_Group_ID_Filter & "/NDEATH/" & Me.m_Publish_SpB_Edge_Node_ID_Filter)
                                End If
                                ' The next bdSeq is this channel name's stored sequence plus one,
                                ' wrapping after 255: 254 gives 255, and 255 gives 0. It is
                                ' written back only after a successful connection, so repeated
                                ' failed attempts reuse the same number.
                                Me.SpBWillSeq = Module_Sparkplug.GetSpBSeq(Me.m_Name)
                                Me.SpBWillSeq += 1
                                If Me.SpBWillSeq > 255 Then
                                    Me.SpBWillSeq = 0
                                End If

                                protoBufPayload = New Com.Cirruslink.Sparkplug.Protobuf.Payload

                                ' The payload and its single metric share the connect timestamp,
                                ' and the metric carries the sequence in LongValue.
                                protoBufPayload.Timestamp = Me.m_SpBConnectTime
                                Dim SpB_Metrics As New Google.Protobuf.Collections.RepeatedField(Of Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric)
                                Dim SpB_Metric As Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric

                                SpB_Metric = New Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric
                                SpB_Metric.Datatype = 4
                                SpB_Metric.Name = "bdSeq"
                                SpB_Metric.Timestamp = Me.m_SpBConnectTime
                                SpB_Metric.LongValue = Me.SpBWillSeq
                                SpB_Metric.IsNull = False
                                SpB_Metrics.Add(SpB_Metric)

                                ' Adds the one-element collection to the payload's Metrics, so the
                                ' will carries exactly one metric, named bdSeq.
                                protoBufPayload.Metrics.Add(SpB_Metrics)

                                optionsMQTT2.WithWillPayload(protoBufPayload.ToByteArray)
                                optionsMQTT2.WithWillRetain(False)

                        End Select
                        ' These settings apply to every Sparkplug B will: QoS 1 and a clean
                        ' session that ends with the network connection. No earlier subscriptions
                        ' or queued session state carry over between attempts.
                        optionsMQTT2.WithWillQualityOfServiceLevel(MqttQualityOfServiceLevel.AtLeastOnce)
                        optionsMQTT2.WithCleanStart(True)
                        optionsMQTT2.WithSessionExpiryInterval(0) 'When set to 0 the Session Expires when the Network Connection is closed.
                        optionsMQTT2.WithCleanSession(True)

                        ' This second pass sets the host will payload to match the topic chosen
                        ' above. V2_2 sends the text OFFLINE; V3_0 sends JSON such as {"online":
                        ' false, "timestamp": <connect ms>}.
                        Select Case Me.m_SpBMode
                            Case ClassOASProperties.SpBModes.Host_x_App
                                Select Case Me.m_SpBVersion
                                    Case ClassOASProperties.SpBVersions.V2_2
                                        optionsMQTT2.WithWillPayload(Encoding.UTF8.GetBytes("OFFLINE")) 'Offline
                                        If OASLogs.m_LogTransactionsMQTT = True Then
                                            log.AppendLine("Will Payload: OFFLINE")
                                        End If
                                    Case ClassOASProperties.SpBVersions.V3_0
                                        Dim o As JObject = New JObject
                                        Dim p1 As JProperty = New JProperty("online", False)
                                        o.Add(p1)

                                        Dim p2 As JProperty = New JProperty("timestamp", Me.m_SpBConnectTime)
                                        o.Add(p2)

                                        optionsMQTT2.WithWillPayload(Encoding.UTF8.GetBytes(o.ToString)) 'Offline
                                        If OASLogs.m_LogTransactionsMQTT = True Then
                                            log.AppendLine("Will Payload: online = false")
                                        End If
                                End Select
                        End Select

                    End If

                    ' The managed client retries after m_ReconnectTime seconds and buffers up to
                    ' m_MQTTMaxBufferMessages outgoing messages, dropping the oldest when full.
                    ' For example, with a limit of 100, the 101st queued message pushes out the
                    ' first.
                    options = New ManagedMqttClientOptionsBuilder().WithAutoReconnectDelay(TimeSpan.FromSeconds(Me.m_ReconnectTime)) _
                    .WithMaxPendingMessages(Me.m_MQTTMaxBufferMessages) _
                    .WithPendingMessagesOverflowStrategy(MqttPendingMessagesOverflowStrategy.DropOldestQueuedMessage) _
                    .WithClientOptions(optionsMQTT2.Build()).Build()

                Else

                    ' Plain TCP form of the same options, without TLS. The Sparkplug B will setup
                    ' that follows mirrors the SSL branch step for step.
                    Dim optionsMQTT As MqttClientOptionsBuilder = New MqttClientOptionsBuilder() _
                    .WithClientId(Me.m_ClientID) _
                    .WithTcpServer(IPAddress, Port) _
                    .WithCredentials(Me.m_UserName, Me.m_Password) _
                    .WithKeepAlivePeriod(TimeSpan.FromSeconds(Me.m_KeepAliveTime)) _
                    .WithProtocolVersion(ProtocolVersion) _
                    .WithTimeout(connectionTimeSpan) _
                    .WithSessionExpiryInterval(Me.m_SessionExpiryInterval)

                    Dim protoBufPayload As Com.Cirruslink.Sparkplug.Protobuf.Payload

                    If Me.m_Driver = DriverTypes.SparkplugB Then

                        Dim dtConnect As DateTime = System.DateTime.UtcNow
                        Dim ConnectDiffDate As TimeSpan = dtConnect.Subtract(OASTime.dt1970)
                        Dim ConnectTime As ULong = ConnectDiffDate.TotalMilliseconds
                        Me.m_SpBConnectTime = ConnectTime

                        Select Case Me.m_SpBMode
                            Case ClassOASProperties.SpBModes.Host_x_App
                                Select Case Me.m_SpBVersion
                                    Case ClassOASProperties.SpBVersions.V2_2
                                        optionsMQTT.WithWillTopic("STATE/" & Me.m_SpBSCADAHostID)
                                        If OASLogs.m_LogTransactionsMQTT = True Then
                                            log.AppendLine("Will Topic: STATE/" & Me.m_SpBSCADAHostID)
                                        End If
                                    Case ClassOASProperties.SpBVersions.V3_0
                                        optionsMQTT.WithWillTopic("spBv1.0/STATE/" & Me.m_SpBSCADAHostID)
                                        If OASLogs.m_LogTransactionsMQTT = True Then
                                            log.AppendLine("Will Topic: spBv1.0/STATE/" & Me.m_SpBSCADAHostID)
                                        End If
                                End Select
                                optionsMQTT.WithWillRetain(True)
                            Case ClassOASProperties.SpBModes.Edge_x_Node

                                optionsMQTT.WithWillTopic("spBv1.0/" & Me.m_Publish_SpB_Group_ID_Filter & "/NDEATH/" & Me.m_Publish_SpB_Edge_Node_ID_Filter)
                                If OASLogs.m_LogTransactionsMQTT = True Then
                                    log.AppendLine("Will Topic: spBv1.0/" & Me.m_Publish_SpB_Group_ID_Filter & "/NDEATH/" & Me.m_Publish_SpB_Edge_Node_ID_Filter)
                                End If

                                ' Same bdSeq derivation and wrap after 255 as in the SSL branch.
                                Me.SpBWillSeq = Module_Sparkplug.GetSpBSeq(Me.m_Name)
                                Me.SpBWillSeq += 1
                                If Me.SpBWillSeq > 255 Then
                                    Me.SpBWillSeq = 0
                                End If

                                protoBufPayload = New Com.Cirruslink.Sparkplug.Protobuf.Payload

                                protoBufPayload.Timestamp = Me.m_SpBConnectTime
                                Dim SpB_Metrics As New Google.Protobuf.Collections.RepeatedField(Of Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric)
                                Dim SpB_Metric As Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric

                                SpB_Metric = New Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric
                                SpB_Metric.Datatype = 4
                                SpB_Metric.Name = "bdSeq"
                                SpB_Metric.Timestamp = Me.m_SpBConnectTime
                                SpB_Metric.LongValue = Me.SpBWillSeq
                                SpB_Metric.IsNull = False
                                SpB_Metrics.Add(SpB_Metric)

                                protoBufPayload.Metrics.Add(SpB_Metrics)

                                optionsMQTT.WithWillPayload(protoBufPayload.ToByteArray)
                                optionsMQTT.WithWillRetain(False)

                        End Select
                        optionsMQTT.WithWillQualityOfServiceLevel(MqttQualityOfServiceLevel.AtLeastOnce)
                        optionsMQTT.WithCleanStart(True)
                        ' Overrides the m_SessionExpiryInterval given to the builder above, as in
                        ' the SSL branch.
                        optionsMQTT.WithSessionExpiryInterval(0) 'When set to 0 the Session Expires when the Network Connection is closed.
                        optionsMQTT.WithCleanSession(True)

                        Select Case Me.m_SpBMode
                            Case ClassOASProperties.SpBModes.Host_x_App
                                Select Case Me.m_SpBVersion
                                    Case ClassOASProperties.SpBVersions.V2_2
                                        optionsMQTT.WithWillPayload(Encoding.UTF8.GetBytes("OFFLINE")) 'Offline
                                        If OASLogs.m_LogTransactionsMQTT = True Then
                                            log.AppendLine("Will Payload: OFFLINE")
                                        End If
                                    Case ClassOASProperties.SpBVersions.V3_0
                                        Dim o As JObject = New JObject
                                        Dim p1 As JProperty = New JProperty("online", False)
                                        o.Add(p1)

                                        Dim p2 As JProperty = New JProperty("timestamp", Me.m_SpBConnectTime)
                                        o.Add(p2)

                                        optionsMQTT.WithWillPayload(Encoding.UTF8.GetBytes(o.ToString)) 'Offline
                                        If OASLogs.m_LogTransactionsMQTT = True Then
                                            log.AppendLine("Will Payload: online = false")
                                        End If
                                End Select
                        End Select

                    End If

                    ' Same reconnect delay, buffer limit and drop-oldest strategy as the SSL
                    ' branch.
                    options = New ManagedMqttClientOptionsBuilder().WithAutoReconnectDelay(TimeSpan.FromSeconds(Me.m_ReconnectTime)) _
                    .WithMaxPendingMessages(Me.m_MQTTMaxBufferMessages) _
                    .WithPendingMessagesOverflowStrategy(MqttPendingMessagesOverflowStrategy.DropOldestQueuedMessage) _
                    .WithClientOptions(optionsMQTT.Build()).Build()

                End If

                ' Close Old Client if it is already open
                If Me.m_client IsNot Nothing Then
                    ' Handlers are removed before StopAsync, so events raised while the old client
                    ' shuts down do not reach this channel's handlers and mix with the new
                    ' client's state. Any failure during teardown is ignored.
                    Try
                        RemoveHandler Me.m_client.ConnectedAsync, AddressOf Me.Client_Connected
                        RemoveHandler Me.m_client.DisconnectedAsync, AddressOf Me.mqttClient_DisconnectedAsync
                        RemoveHandler Me.m_client.ConnectingFailedAsync, AddressOf Me.mqttClient_ConnectingFailed
                        RemoveHandler Me.m_client.ApplicationMessageReceivedAsync, AddressOf Me.client_PublishArrived
                        RemoveHandler Me.m_client.ApplicationMessageProcessedAsync, AddressOf Me.mqttClient_ApplicationMessageProcessed
                        RemoveHandler Me.m_client.SynchronizingSubscriptionsFailedAsync, AddressOf Me.SynchronizingSubscriptionsFailed
                        Await Me.m_client.StopAsync(False)
                        Me.m_client.Dispose()
                    Catch ex As Exception
                    End Try
                    ' The reference is dropped even if teardown threw, so the new client below
                    ' always replaces it.
                    Me.m_client = Nothing
                End If

                ' Create the client.
                Me.m_client = New MqttClientFactory().CreateManagedMqttClient
                ' Register callback - when the
                ' client receives a message.
                ' Set up handler for incoming messages
                AddHandler Me.m_client.ConnectedAsync, AddressOf Me.Client_Connected
                AddHandler Me.m_client.DisconnectedAsync, AddressOf Me.mqttClient_DisconnectedAsync
                AddHandler Me.m_client.ConnectingFailedAsync, AddressOf Me.mqttClient_ConnectingFailed
                AddHandler Me.m_client.ApplicationMessageReceivedAsync, AddressOf Me.client_PublishArrived
                AddHandler Me.m_client.ApplicationMessageProcessedAsync, AddressOf Me.mqttClient_ApplicationMessageProcessed
                AddHandler Me.m_client.SynchronizingSubscriptionsFailedAsync, AddressOf Me.SynchronizingSubscriptionsFailed


                ' Connect to the MQTT Client
                Me.m_LastConnectTime = System.DateTime.UtcNow
                ' StartAsync hands the options to the managed client, which connects and
                ' reconnects in the background. All six handlers are attached before it begins, so
                ' the first connected event is not missed. Each handler must also be removed in
                ' the teardown above using the same AddressOf target.
                Await Me.m_client.StartAsync(options)

                ' Polls m_ClientConnected every 100 ms for at most about 10 seconds, roughly 100
                ' checks. The sleep blocks the thread rather than yielding.
                Dim timer As Stopwatch = New Stopwatch
                timer.Start()
                Do
                    If Me.m_ClientConnected = True Then
                        Exit Do
                    End If
                    If timer.ElapsedMilliseconds > 10000 Then
                        'Timeout after 10 Seconds
                        Exit Do
                    End If
                    System.Threading.Thread.Sleep(100)
                Loop

                ' When the wait times out, this method neither marks the comm state down nor logs
                ' an error. The managed client keeps retrying in the background with the
                ' configured reconnect delay.
                If Me.m_ClientConnected = True Then

                    'Connected

                    Me.UpdateCommState(True)
                    If OASLogs.m_LogTransactionsMQTT = True Then
                        log.AppendLine("Client Connected")
                    End If

                    If Me.m_Driver = DriverTypes.SparkplugB Then

                        ' Stores the bdSeq sent in this connection's will as the channel's current
                        ' sequence, so the next Connect starts from that value plus one.
                        If Me.m_SpBMode = ClassOASProperties.SpBModes.Edge_x_Node Then
                            'Set the BD_SEQ to the value passed in on the Birth Certificate.
                            Call Module_Sparkplug.SetSpBSeq(Me.m_Name, Me.SpBWillSeq)
                        End If

                        ' Host apps subscribe to their own STATE topic at QoS 1 and to the
                        ' m_SpBSubscribe filter at QoS 0. Edge nodes subscribe to the host's STATE
                        ' topic plus the node and device command topics for their group and edge
                        ' node, where /# matches any deeper levels.
                        Select Case Me.m_SpBMode
                            Case ClassOASProperties.SpBModes.Host_x_App
                                Select Case Me.m_SpBVersion
                                    Case ClassOASProperties.SpBVersions.V2_2
                                        Await Me.m_client.SubscribeAsync("STATE/" & Me.m_SpBSCADAHostID, MqttQualityOfServiceLevel.AtLeastOnce)
                                        Await Me.m_client.SubscribeAsync(Me.m_SpBSubscribe, MqttQualityOfServiceLevel.AtMostOnce)
                                    Case ClassOASProperties.SpBVersions.V3_0
                                        Await Me.m_client.SubscribeAsync("spBv1.0/STATE/" & Me.m_SpBSCADAHostID, MqttQualityOfServiceLevel.AtLeastOnce)
                                        Await Me.m_client.SubscribeAsync(Me.m_SpBSubscribe, MqttQualityOfServiceLevel.AtMostOnce)
                                End Select
                            Case ClassOASProperties.SpBModes.Edge_x_Node
                                Select Case Me.m_SpBVersion
                                    Case ClassOASProperties.SpBVersions.V2_2
                                        Await Me.m_client.SubscribeAsync("STATE/" & Me.m_SpBSCADAHostID, MqttQualityOfServiceLevel.AtLeastOnce)
                                    Case ClassOASProperties.SpBVersions.V3_0
                                        Await Me.m_client.SubscribeAsync("spBv1.0/STATE/" & Me.m_SpBSCADAHostID, MqttQualityOfServiceLevel.AtLeastOnce)
                                End Select

                                Await Me.m_client.SubscribeAsync("spBv1.0/" & Me.m_Publish_SpB_Group_ID_Filter & "/NCMD/" & Me.m_Publish_SpB_Edge_Node_ID_Filter & "/#", MqttQualityOfServiceLevel.AtMostOnce)
                                Await Me.m_client.SubscribeAsync("spBv1.0/" & Me.m_Publish_SpB_Group_ID_Filter & "/DCMD/" & Me.m_Publish_SpB_Edge_Node_ID_Filter & "/#", MqttQualityOfServiceLevel.AtMostOnce)

                        End Select

                        ' Publishes the retained online state for a host app, or for an edge node
                        ' in self-hosted mode. It reuses m_SpBConnectTime, so its timestamp
                        ' matches the will registered for this connection.
                        If Me.m_SpBMode = ClassOASProperties.SpBModes.Host_x_App Or (Me.m_SpBMode = ClassOASProperties.SpBModes.Edge_x_Node And Me.m_SpBSCADAHostMode = ClassOASProperties.SpBSCADAHostModes.Self_x_Hosted) Then 'SCADA Host
                            'SpB Publish
                            'This is only required if this node is a Host.

                            Dim message As MqttApplicationMessage = New MqttApplicationMessage
                            ' Retained at QoS 1, like the will, so the broker keeps the last
                            ' published state for subscribers that join later.
                            With message
                                .QualityOfServiceLevel = MqttQualityOfServiceLevel.AtLeastOnce
                                .Retain = True
                            End With

                            Select Case Me.m_SpBVersion
                                Case ClassOASProperties.SpBVersions.V2_2
                                    message.Topic = "STATE/" & Me.m_SpBSCADAHostID
                                    If OASLogs.m_LogTransactionsMQTT = True Then
                                        log.AppendLine("Publish to topic: STATE/" & Me.m_SpBSCADAHostID)
                                    End If
                                    message.PayloadSegment = Encoding.UTF8.GetBytes("ONLINE") 'Online
                                    If OASLogs.m_LogTransactionsMQTT = True Then
                                        log.AppendLine(" payload: ONLINE")
                                    End If
                                Case ClassOASProperties.SpBVersions.V3_0
                                    'JSON Topic spBv1.0/STATE/<Host ID>	{"online" : true, "timestamp" : 1494936744076}
                                    message.Topic = "spBv1.0/STATE/" & Me.m_SpBSCADAHostID
                                    If OASLogs.m_LogTransactionsMQTT = True Then
                                        log.AppendLine("Publish to topic: spBv1.0/STATE/" & Me.m_SpBSCADAHostID)
                                    End If
                                    Dim o As JObject = New JObject
                                    Dim p1 As JProperty = New JProperty("online", True)
                                    o.Add(p1)

                                    Dim p2 As JProperty = New JProperty("timestamp", Me.m_SpBConnectTime)
                                    o.Add(p2)

                                    message.PayloadSegment = Encoding.UTF8.GetBytes(o.ToString) 'Online
                                    If OASLogs.m_LogTransactionsMQTT = True Then
                                        log.AppendLine(" payload: online = true")
                                    End If
                            End Select

                            ' Sent through this class's Publish, after which the thread sleeps one
                            ' second before the recovery checks run.
                            Me.Publish(message)
                            System.Threading.Thread.Sleep(1000)
                        End If


                    End If


                    ' A successful connection clears any of three latched communication errors,
                    ' logging one recovery entry for each.
                    If Me.m_SystemErrorMQTTComm03 = True Then
                        Me.m_SystemErrorMQTTComm03 = False
                        LogSystemError(0, False, "MQTT", Me.m_Name, "Communications - 003", 3, "MQTT Client Connected", False, False, "")
                    End If
                    If Me.m_SystemErrorMQTTComm05 = True Then
                        Me.m_SystemErrorMQTTComm05 = False
                        LogSystemError(0, False, "MQTT", Me.m_Name, "Communications - 005", 3, "MQTT Client Connected", False, False, "")
                    End If
                    If Me.m_SystemErrorMQTTComm06 = True Then
                        Me.m_SystemErrorMQTTComm06 = False
                        LogSystemError(0, False, "MQTT", Me.m_Name, "Communications - 006", 3, "MQTT Client Connected", False, False, "")
                    End If

                End If

            End If

            ' Reached on every non-exception path that gets this far, including simulated channels
            ' and timed-out waits. A pending Comm02 exception error is therefore cleared even when
            ' no client connected.
            If Me.m_SystemErrorMQTTComm02 = True Then
                Me.m_SystemErrorMQTTComm02 = False
                LogSystemError(0, False, "MQTT", Me.m_Name, "Communications - 002", 2, "MQTTChannel: Connect: OK", False, False, "")
            End If

        Catch ex As Exception
            ' Any exception during setup, teardown, start or subscription lands here. The comm
            ' state goes down, and the message is logged once until a later attempt reaches the
            ' Comm02 clear above.
            Me.UpdateCommState(False)
            If OASLogs.m_LogTransactionsMQTT = True Then
                log.AppendLine("Exception: " & ex.Message)
            End If
            If Me.m_SystemErrorMQTTComm02 = False Then
                Me.m_SystemErrorMQTTComm02 = True
                LogSystemErrorWithStack(0, True, "MQTT", Me.m_Name, "Communications - 002", 2, "MQTTChannel: Connect: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End If
        End Try

        ' Written as one entry under the channel's name, and only when logging is on and something
        ' was collected. The early return for a certificate that is not ready skips this step.
        If OASLogs.m_LogTransactionsMQTT = True Then
            If log.Length > 0 Then
                LogCustomString("Driver-" & Me.m_Name, log.ToString)
            End If
        End If

    End Function

End Class
#End If
