Imports System.IO
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports MQTTnet
Imports MQTTnet.Protocol
Imports MQTTnet.Server
Imports System.Text
Imports ZalreZo.CalraRen
Imports Newtonsoft.Json
Imports System.Collections.Concurrent
Imports Newtonsoft.Json.Linq
Imports System.Diagnostics.Metrics

''' <summary>
''' Runs the MQTTnet broker and links it to OAS tags. Tag values arrive through m_ClientTags and
''' are coalesced, and a publish pass injects them under m_BrokerIdUsed. Client publishes are
''' not passed on but queued as tag writes. Read rights are checked per message as it is queued
''' for each client, with the answers cached per security.
''' </summary>
Public Class ClassMQTTServer

    Dim m_colNetworkNodes As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

    Private m_PropertyNames() As String = New String() {}

    ''' <summary>
    ''' One ClassClientTags serves every subscription. It reads with a single login, which
    ''' UseReaderLogin switches to the login of the latest subscribing client.
    ''' </summary>
    Private m_ClientTags As New ClassClientTags("MQTT")
    Private m_InstanceGUID As String
    Private MqttServer As MqttServer
    'These options are passed to the subscriber - this includes tcp/ip port etc.
    Private m_ServerOptions As MqttServerOptions

    ' The largest limit auto sizing sets MaxPendingMessagesPerClient to
    Private Const PendingLimitAutoCap As Integer = 50000

#Region "Messaging metrics"

    ' OpenTelemetry metrics for this broker.
    Private Shared ReadOnly s_BrokerMeter As New Meter("OAS.MqttBroker")
    Private Shared ReadOnly s_TagValuesReceived As Counter(Of Long) =
        s_BrokerMeter.CreateCounter(Of Long)("tag-values-received", "values", "Tag value changes delivered to the broker by its client-tag subscription")
    Private Shared ReadOnly s_MessagesPublished As Counter(Of Long) =
        s_BrokerMeter.CreateCounter(Of Long)("messages-published", "messages", "Tag value messages injected into the broker")
    Private Shared ReadOnly s_PublishErrors As Counter(Of Long) =
        s_BrokerMeter.CreateCounter(Of Long)("publish-errors", "messages", "Messages that failed to inject into the broker")
    Private Shared ReadOnly s_SubscriberMessagesDropped As Counter(Of Long) =
        s_BrokerMeter.CreateCounter(Of Long)("subscriber-messages-dropped", "messages", "Messages overwritten because a subscriber's queue was full")
    Private Shared ReadOnly s_PublishPassMs As Histogram(Of Double) =
        s_BrokerMeter.CreateHistogram(Of Double)("publish-pass-ms", "ms", "Time for one publish timer pass that sent messages")
    Private Shared ReadOnly s_PublishPassMessages As Histogram(Of Long) =
        s_BrokerMeter.CreateHistogram(Of Long)("publish-pass-messages", "messages", "Messages sent in one publish timer pass")

    ' Running totals read by AddDiagnostics.
    Private m_TagValuesReceivedTotal As Long
    Private m_SubscriberMessagesDroppedTotal As Long

    ' The messages injected into the broker, and the largest second's inject count
    ' seen recently (decayed slowly), used to size the pending limit when auto sizing is on.
    Private m_MessagesInjected As Long
    Private m_InjectedAtSecondStart As Long
    Private m_SecondStartTicks As Long
    Private m_PeakMessagesPerSecond As Double

    ' The larger limit last handed to the broker for a group first message or a last
    ' message delivery, and the time it was handed, so it is held for a while.
    Private m_DeliveryRoom As Integer
    Private m_DeliveryRoomTicks As Long

#End Region

    ''' <summary>
    ''' Reused by every serialisation in the publish pass.
    ''' </summary>
    Private ReadOnly m_pubTag As New PublishTag(), m_pubSb As New System.Text.StringBuilder(256), m_pubSerializer As JsonSerializer = JsonSerializer.CreateDefault()

    Dim m_MessageCount As ULong
    ''' <summary>
    ''' The timer has a 1 ms interval. Passes run close together and coalesce whatever changed
    ''' between them.
    ''' </summary>
    Dim m_PublishTimer As New Timers.Timer(1)
    Dim m_InPublishTimer As Boolean
    Private m_lock As New Object 'used to ensure thread safety of primary route critical sections

    ''' <summary>
    ''' These dictionaries are used as sets, with each key mapped to itself.
    ''' </summary>
    Dim m_MonitoredTags As New Dictionary(Of String, Object)
    Dim m_TagsToAdd As New Dictionary(Of String, Object)
    Dim m_ValueOnlyList As New Dictionary(Of String, Object)
    Dim m_PrevValues As New Dictionary(Of String, Object)
    ''' <summary>
    ''' m_PrevValues is swapped for a new dictionary in each publish pass, so it is guarded by
    ''' this separate object rather than by itself.
    ''' </summary>
    Private ReadOnly m_PrevValuesLock As New Object

    '************************************************************************
    ' These variables are for handling the retained messages for last values.
    ' Each entry keeps the last message the broker sent on a topic, so a client
    ' that subscribes is sent it.
    '************************************************************************
    Private ReadOnly m_LastMessages As New Dictionary(Of String, TopicState)(StringComparer.Ordinal)
    Private m_LastMessagesStored As Integer
    Private m_LastMessagesDelivered As Long
    Private m_SystemErrorMessageReceived As Boolean

    ' The message as the broker last sent it, replaced each time the topic is written
    Private NotInheritable Class TopicState

        Friend Message As MqttApplicationMessage

        ' The tag on the topic, and for a group topic every tag in it
        Friend ReadTag As String
        Friend ReadTags() As String
    End Class

    '************************************************************************

    Dim optionsBuilder As New MqttServerOptionsBuilder

    Dim currentPath As String
    Dim certificate As X509Certificate2

    Private m_BrokerIdUsed As String = OASMQTTBrokerID & "_" & InstanceGUID
    '**************************************************
    ' These variables used to set up security
    '************************************
    Private m_requireClientCert As Boolean = False
    ''' <summary>
    ''' Compared without case, since a thumbprint can be written in either case.
    ''' </summary>
    Private m_trustedClientThumbprints As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    '*******

    Dim m_ValuesSent As Long = 0

    ''' <summary>
    ''' The values are ClassMQTTClientInfo. Entries are removed on disconnect, except on a
    ''' takeover.
    ''' </summary>
    Dim m_ClientIds As New Dictionary(Of String, Object) 'the client IDs connected, with the user and password each logged in with
    Private m_AnySparkplugDenied As Boolean

    '************************************************

    Dim m_ListOfWildcardParameters As New Dictionary(Of String, Object)
    Private m_WildCardEnabled As Boolean 'a wildcard subscription with a variable name is enabled
    Private m_AllValuesEnabled As Boolean

    Private Class WildCard
        Friend VarName As String
        Friend VarLength As Integer
        Friend RepChar As String
        Friend VarWithPeriod As String

        ''' <summary>
        ''' Example: the variable Value gives VarWithPeriod .Value and VarLength 5.
        ''' </summary>
        Public Sub New(NewVarName As String, NewRepChar As String)
            Try
                VarName = NewVarName
                If VarName.StartsWith(".") Then
                    VarWithPeriod = VarName
                Else
                    VarWithPeriod = "." & VarName
                End If
                VarLength = VarName.Length
                RepChar = NewRepChar

            Catch ex As Exception
                Return
            End Try

        End Sub
    End Class

    '**********************************************
    ' Lock used while the user of a client is set as the reader user.
    '**********************************************
    Private ReadOnly m_ReaderUserLock As New Object
    '**********************************************
    ' Message Schema topics - a tag is written, in the format of a Message
    ' Schema, on the schema topic under the tag's topic. The payload is kept
    ' in the broker with retain. Group topics deliver the same messages with
    ' the tags of one group together.
    '**********************************************
    ' one schema topic a tag is written to.
    Private NotInheritable Class SchemaTopic

        Friend ReadOnly Topic As String       ' Full schema topic name - Plant/Line1/json or a group topic
        Friend ReadOnly TagTopic As String    ' the tag's own topic
        Friend ReadOnly TagName As String     ' the tag
        Friend ReadOnly SchemaKey As String   ' Message Schema topic key holding the schema and mappings
        Friend ReadOnly IsGroup As Boolean    ' on a group topic - $group/ and $schema/{name}/$group/
        ' Whether it is on a group's message topic, one message for the tags of a group,
        ' or on the topic of a tag it carries the payload for.
        Friend ReadOnly IsGroupMessage As Boolean

        Friend Sub New(localTopic As String, localTagTopic As String, localTagName As String, localSchemaKey As String, Optional localIsGroup As Boolean = False, Optional localIsGroupMessage As Boolean = False)
            Topic = localTopic
            TagTopic = localTagTopic
            TagName = localTagName
            SchemaKey = localSchemaKey
            ' A group message topic is always a group topic.
            IsGroup = If(localIsGroup, True, localIsGroupMessage)
            IsGroupMessage = localIsGroupMessage
        End Sub

    End Class

    ' The schema, mappings and group support of a Message Schema topic key
    Private NotInheritable Class SchemaFormat

        Friend Name As String = ""      ' the schema's name in the Message Schema library
        Friend Schema As String = ""
        Friend Mappings As String = ""
        Friend Problem As String = ""   ' why the schema topics cannot be published, or nothing
        Friend GroupProblem As String = ""  ' why the group topics cannot be published, or nothing
        Friend ManyTags As Boolean ' The schema handles a tag array or a single tag per message

    End Class

    ' A group topic filter, like $group/Plant/Line1/+
    Private NotInheritable Class GroupFilter

        Friend ReadOnly Filter As String    ' the full filter, $group/Plant/Line1/+
        Friend ReadOnly Prefix As String    ' $group/, or $schema/{name}/$group/
        Friend ReadOnly SchemaKey As String ' the Message Schema, nothing for the JSON topic
        Friend ReadOnly Levels() As String  ' the filter levels after the prefix
        Friend ReadOnly HasWildcard As Boolean
        Friend ReadOnly Clients As New HashSet(Of String)(StringComparer.Ordinal) ' the MQTT clients subscribed to it

        Friend Sub New(localPrefix As String, localSchemaKey As String, localLevels() As String, localHasWildcard As Boolean)
            Prefix = localPrefix
            SchemaKey = localSchemaKey
            Levels = localLevels
            HasWildcard = localHasWildcard
            ' Filter is rebuilt from the prefix and levels, so every spelling that parses to
            ' the same levels gives the same key.
            Filter = localPrefix & String.Join("/", localLevels)
        End Sub

    End Class

    '**********************************************
    ' These variables are for handling Message Schema topics. Each entry in
    ' m_SchemaTopics is one schema topic a tag is written to. Each schema topic
    ' key has one schema format, held in m_SchemaFormats.
    '**********************************************
    Private ReadOnly m_SchemaTopics As New Dictionary(Of String, List(Of SchemaTopic))      ' schema topics per tag
    Private ReadOnly m_SchemaTopicNames As New HashSet(Of String)                          ' the schema topic names
    Private ReadOnly m_SchemaTagsToRefresh As New HashSet(Of String)                       ' the tags needing a read
    Private ReadOnly m_SchemaFormats As New Dictionary(Of String, SchemaFormat)            ' the schema format per schema topic key
    Private m_SchemaLibraryChangeCount As Integer                                          ' the schema library version checked
    Private m_SchemaLibraryCheckedTicks As Long                                            ' the time of the check
    Private m_SchemaFormatter As ClassDriverInterfaceRuntime                               ' used to format schema messages
    Private Const SchemaLibraryRecheckMs As Long = 10000                                   ' the longest time between checks for an edited schema
    Private Const SchemaFormatsUnusedLimit As Integer = 256                                ' the most formats held that no schema topic uses

    '**********************************************
    ' These variables are for handling group topics, $group/.
    ' A group topic holds the messages of the tags of its group - one message per
    ' group where the format holds many tags, or one message per tag otherwise.
    '**********************************************
    Private ReadOnly m_GroupFilters As New Dictionary(Of String, GroupFilter)(StringComparer.Ordinal) ' the group filters clients have subscribed to, the key is the filter
    Private m_GroupFilterCount As Integer                                                  ' the number of group filters subscribed
    Private m_GroupResolveNow As Boolean                                                   ' the group topics need resolving at once
    Private m_GroupResolveSoon As Boolean                                                  ' the groups may have changed since the last resolve
    Private m_GroupTopics As New Dictionary(Of String, List(Of SchemaTopic))(StringComparer.Ordinal) ' the group topics of each tag
    Private m_GroupTopicNames As New HashSet(Of String)(StringComparer.Ordinal)            ' the group topic names
    Private m_GroupTagSetCount As Integer                                                  ' the version of the OAS tags resolved
    Private m_GroupResolvedTicks As Long                                                   ' the time of the last resolve
    Private m_GroupResolveCount As Integer                                                 ' how often the groups have been resolved
    Private ReadOnly m_GroupTagValues As New Dictionary(Of String, ClassClientTagData)(StringComparer.Ordinal) ' the latest values of the tags in group messages
    Private ReadOnly m_GroupFirstRequests As New List(Of GroupFirstRequest)                ' held first group messages
    Private m_GroupFirstCount As Integer                                                   ' the number of held first group messages

    ' A group first message held until its tags have their values, so it lists every tag at once
    Private NotInheritable Class GroupFirstRequest

        Friend ReadOnly ClientId As String
        Friend ReadOnly Filter As GroupFilter
        Friend ReadOnly StartedMs As Long   ' environment milliseconds when requested
        ''' <summary>
        ''' Stays at Integer.MaxValue until GroupFilterSubscribed stamps the resolve count. No
        ''' resolve count exceeds it, so an unstamped request keeps waiting.
        ''' </summary>
        Friend ResolveCount As Integer = Integer.MaxValue
        ''' <summary>
        ''' Keyed by message topic. Each list holds the tag keys, with .Value, that the first
        ''' message waits for.
        ''' </summary>
        Friend Needed As Dictionary(Of String, List(Of String)) ' message topic to the group tags in it, once worked out
        ''' <summary>
        ''' The resolve count at which Needed was worked out.
        ''' </summary>
        Friend NeededAt As Integer
        Friend Sub New(localClientId As String, localFilter As GroupFilter)
            ClientId = localClientId
            Filter = localFilter
            StartedMs = Environment.TickCount64
        End Sub

    End Class

    Private Const GroupFirstWaitMs As Long = 5000         ' the longest wait before the tags are sent without all having values
    Private Const GroupResolveNowMs As Long = 50          ' the shortest time between resolves once a filter changed
    Private Const GroupResolveSoonMs As Long = 500        ' the shortest time between resolves of the groups
    Private Const GroupPrefix As String = "$group/"       ' the group topic prefix without a schema in it
    Private Const GroupSchemaPrefix As String = "$schema/" ' the group topic prefix with the name of the Message Schema

    ' Characters that a tag name on a group topic may not hold
    Private Shared ReadOnly GroupTopicReserved As Char() = {"/"c, "+"c, "#"c}
    ''' <summary>
    ''' A single shared empty map, passed as TagPositions for every group message.
    ''' </summary>
    Private Shared ReadOnly s_NoTagPositions As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

    Public Property DefaultNamespaceIndex() As UShort
        Get
            Return _DefaultNamespaceIndex
        End Get
        Set
            _DefaultNamespaceIndex = Value
        End Set
    End Property
    Private _DefaultNamespaceIndex As UShort

    '*********************************************************************
    '  These are the handlers for the MQTT Server Control elements
    '*********************************************************************
    Public Sub New()

        Try

            ' This GUID is passed with every AddRefreshTags call of this instance.
            m_InstanceGUID = Guid.NewGuid().ToString()
            m_ClientTags.RuntimeActive = True

            AddHandler m_ClientTags.ValuesChanged, AddressOf m_ClientTags_ValuesChanged
            AddHandler m_PublishTimer.Elapsed, AddressOf m_PublishTimer_Elapsed
            m_PublishTimer.Enabled = True
            ' The held writes are flushed every few milliseconds
            m_WriteTimer = New Threading.Timer(AddressOf WriteTimerTick, Nothing, WriteTimerMs, WriteTimerMs)

            If OASMQTTBrokerEnableSSL = True Then
                ' pick up the certificate file for the broker
                If Not String.IsNullOrEmpty(MQTTCertFile) AndAlso IO.File.Exists(MQTTCertFile) Then
                    Try
                        ' Exportable is needed because the certificate is exported with its
                        ' private key for the endpoint below.
                        certificate = New X509Certificate2(
                    MQTTCertFile,
                    MQTTPrivateKeyPassword,
                    X509KeyStorageFlags.Exportable)
                        Call LogSystemError(0, False, "Service", "MQTT Broker", "TLS", 1, "MQTT Broker Certificate created", False, False, "")
                        If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Construction - TLS - MQTT Broker Certificate created")
                    Catch ex As Exception
                        Call LogSystemErrorWithStack(0, True, "Service", "MQTT Broker", "TLS", 1, ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                        If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Construction - TLS - ERROR " & ex.Message)
                    End Try
                End If

                ' If no certificate file, fall back to this node's server certificate.
                ' This is a fallback, it never overrides the certificate file.
                If certificate Is Nothing Then
                    Try
                        Dim nodeCert As X509Certificate2 = RESTAPI.GetNodeServerCert()
                        If nodeCert IsNot Nothing Then
                            certificate = nodeCert
                            Call LogSystemError(0, False, "Service", "MQTT Broker", "TLS", 1,
                            "MQTT Broker using the OAS node certificate (no certificate file configured).",
                            False, False, "")
                            If m_LogTransactionsMQTT Then
                                LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker",
                                "MQTT Construction - TLS - using the OAS node certificate")
                            End If
                        End If
                    Catch ex As Exception
                        ' A failure here leaves TLS without a certificate.
                        certificate = Nothing
                    End Try
                End If

                If certificate IsNot Nothing Then
                    Dim thumbprint As String = certificate.Thumbprint
                    Call LogSystemError(0, False, "Service", "MQTT Broker", "TLS", 1, "MQTT Broker Certificate Thumbprint created", False, False, "")
                    If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Construction - TLS - Certificate Thumbprint created")
                Else
                    If m_LogErrors Then LogSystemErrorWithStack(0, True, "Service", "MQTT Broker", "TLS", 1, "MQTT Broker cannot resolve SSL Certificate", False, False, "", New System.Diagnostics.StackFrame(0, True))
                    If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Construction - TLS - ERROR cannot resolve SSL Certificate")
                End If
            End If

            With optionsBuilder
                .WithConnectionBacklog(100)

                ' the pending messages per client are kept at a floor of 250,
                ' OASMQTTBrokerMaxPendingMessages raises it and auto sizing tracks the load.
                .WithMaxPendingMessagesPerClient(Math.Max(250, OASMQTTBrokerMaxPendingMessages))

                If OASMQTTBrokerEnableSSL = True Then
                    ' We are using SSL
                    .WithoutDefaultEndpoint()
                    .WithEncryptedEndpoint()
                    .WithEncryptedEndpointPort(OASMQTTBrokerSSLPortNumber)

                    If certificate IsNot Nothing Then
                        ' Give to the server the certificate exported with its private key
                        .WithEncryptionCertificate(certificate.Export(X509ContentType.Pfx), Nothing)
                        ' Only TLS 1.2 and TLS 1.3 are accepted.
                        .WithEncryptionSslProtocol(SslProtocols.Tls12 Or SslProtocols.Tls13)
                    Else
                        ' If the certificate is invalid or not usable, log it.
                        Call LogSystemErrorWithStack(0, True, "Service", "MQTT Broker", "TLS", 1, "MQTT Broker Certificate not valid", False, False, "", New System.Diagnostics.StackFrame(0, True))
                        If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Construction - TLS - ERROR Certificate not valid")
                    End If
                Else
                    .WithDefaultEndpoint()
                    .WithDefaultEndpointPort(OASMQTTBrokerPortNumber)
                    .WithoutEncryptedEndpoint()

                End If

            End With

            ' Now we build the Options of the MQTT Server

            Dim LocOptions As MqttServerOptions = optionsBuilder.Build()

            ' Server-side trust: when trusted client certificates are listed, clients must present
            ' one of them, checked by thumbprint. Mutual TLS is turned on only where trusted
            ' certificates are present. The broker's own certificate is always accepted.
            Try
                If OASMQTTBrokerEnableSSL AndAlso certificate IsNot Nothing Then

                    m_trustedClientThumbprints = MqttBrokerClientTrust.TrustedThumbprints()
                    ' Whether client certificates are required is decided once, here. If the
                    ' trust list is empty at construction, none is asked for, and a list
                    ' filled later takes effect only when the broker is built again.
                    m_requireClientCert = (m_trustedClientThumbprints.Count > 0)

                    If m_requireClientCert AndAlso LocOptions.TlsEndpointOptions IsNot Nothing Then
                        Dim brokerThumbprint As String = ""
                        Try
                            brokerThumbprint = If(certificate.Thumbprint, "")
                        Catch
                        End Try

                        LocOptions.TlsEndpointOptions.ClientCertificateRequired = True
                        LocOptions.TlsEndpointOptions.RemoteCertificateValidationCallback =
                        Function(sender As Object,
                                 cert As X509Certificate,
                                 chain As X509Chain,
                                 errs As SslPolicyErrors) As Boolean
                            Try
                                If cert Is Nothing Then
                                    Return False
                                End If
                                Dim cert2 As X509Certificate2 = TryCast(cert, X509Certificate2)
                                If cert2 Is Nothing Then
                                    cert2 = New X509Certificate2(cert)
                                End If

                                ' The trust list is read again at every handshake, so a
                                ' thumbprint added or removed takes effect without a restart.
                                Dim latestTrusted As HashSet(Of String) = MqttBrokerClientTrust.TrustedThumbprints()
                                If brokerThumbprint <> "" Then
                                    ' never refuse the certificate the broker's own connections present
                                    latestTrusted.Add(brokerThumbprint)
                                End If

                                ' A certificate with no thumbprint is refused, as is any
                                ' failure above.
                                Return Not String.IsNullOrEmpty(cert2.Thumbprint) AndAlso latestTrusted.Contains(cert2.Thumbprint)
                            Catch
                                Return False
                            End Try
                        End Function

                        Call LogSystemError(0, False, "Service", "MQTT Broker", "TLS", 2,
                        "Mutual TLS enabled — " & m_trustedClientThumbprints.Count.ToString() & " trusted client certificate(s)",
                        False, False, "")
                    End If
                End If
            Catch ex As Exception
                ' If setup fails, no client certificate is required.
                m_requireClientCert = False
                If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "*** Mutual TLS setup skipped: " & ex.Message)
            End Try

            m_ServerOptions = LocOptions

            ' We build the MQTT server itself here. This is done so that we can stop / restart it etc as well as add its start / stop status etc
            'Otherwise the server can't be control any time after it is given the order to start.
            MqttServer = New MqttServerFactory().CreateMqttServer(LocOptions)
            ' This is the sender id of injected messages. The validator and interceptors use
            ' it to recognise this service's own traffic.
            m_BrokerIdUsed = OASMQTTBrokerID & "_" & InstanceGUID
            Call LogSystemError(0, False, "Service", "MQTT Broker", "Broker", 1, "MQTT Broker Options built", False, False, "")
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Construction - Options built")

        Catch ex As Exception
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "*** MQTT Construction Exception: " & ex.Message)
        End Try

    End Sub

    Public Async Function BeginStartDataMonitoring() As Task
        Try
            If OASMQTTBrokerEnable Then
                ' The handlers are attached before StartAsync is called.
                AddHandler MqttServer.ClientConnectedAsync, AddressOf ClientConnectedAsync
                AddHandler MqttServer.ValidatingConnectionAsync, AddressOf ConnectionStateValidator
                AddHandler MqttServer.ClientSubscribedTopicAsync, AddressOf ClientSubscribedTopicAsync
                AddHandler MqttServer.ClientUnsubscribedTopicAsync, AddressOf ClientUnsubscribedTopicAsync
                AddHandler MqttServer.InterceptingPublishAsync, AddressOf InterceptingPublishAsync
                AddHandler MqttServer.InterceptingSubscriptionAsync, AddressOf InterceptingSubscriptionAsync
                AddHandler MqttServer.InterceptingClientEnqueueAsync, AddressOf InterceptingClientEnqueueAsync
                AddHandler MqttServer.ClientDisconnectedAsync, AddressOf ClientDisconnectedAsync
                AddHandler MqttServer.StartedAsync, AddressOf MQTTServerStartedHandler
                AddHandler MqttServer.QueuedApplicationMessageOverwrittenAsync, AddressOf CountSubscriberMessageDropped

                Await MqttServer.StartAsync()

                Call LogSystemError(0, False, "Service", "MQTT Broker", "Broker", 1, "MQTT Broker BeginStartDataMonitoring", False, False, "")
                If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Broker BeginStartDataMonitoring")
            Else
                Call LogSystemError(0, False, "Service", "MQTT Broker", "Broker", 1, "MQTT Broker server disabled", False, False, "")
                If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Broker server disabled")
            End If
        Catch ex As Exception
            Call LogSystemErrorWithStack(0, True, "Service", "MQTT Broker", "Broker", 1, "MQTT Broker server failed to start," & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "*** MQTT Broker server failed to start," & ex.Message)
        End Try
    End Function

    Friend Sub StopMonitoring()
        Try
            ' The publish timer is stopped first, so no pass injects into a stopping broker.
            m_PublishTimer.Enabled = False
            RemoveHandler m_PublishTimer.Elapsed, AddressOf m_PublishTimer_Elapsed
            m_PublishTimer.Dispose()

        Catch ex As Exception
        End Try

        Try
            ' FlushPendingWrites takes m_WriteFlushLock. A tick still running when the timer
            ' is disposed therefore finishes before or after this flush, not alongside it.
            m_WriteTimer?.Dispose()
            ' Write what is left on the queue, so a tag written just before the service stops is still sent.
            FlushPendingWrites()
        Catch ex As Exception
        End Try

        Try
            RemoveHandler m_ClientTags.ValuesChanged, AddressOf m_ClientTags_ValuesChanged
            m_ClientTags.Shutdown()
        Catch ex As Exception
        End Try

        Try
            If MqttServer IsNot Nothing Then
                ' Stops and waits for the broker to be fully stopped, or 10 seconds pass
                If Not MqttServer.StopAsync().Wait(TimeSpan.FromSeconds(10)) Then
                    Call LogSystemError(0, True, "Service", "MQTT Broker", "Broker", 1, "MQTT Broker did not stop within 10 seconds", False, False, "")
                End If
                MqttServer.Dispose()
            End If

        Catch ex As Exception
        End Try
    End Sub

    ' A subscriber's queue was full and a message was overwritten
    Private Function CountSubscriberMessageDropped() As Task
        ' Interlocked, because the broker raises this from its own threads.
        Interlocked.Increment(m_SubscriberMessagesDroppedTotal)
        s_SubscriberMessagesDropped.Add(1)
        Return Task.CompletedTask
    End Function

    Friend Sub StopRuntime()

        Try
            SyncLock m_MonitoredTags
                ' With m_MonitoredTags empty, incoming values are ignored until tags are added
                ' again.
                m_MonitoredTags.Clear()
            End SyncLock
            m_ClientTags.StopAllTagClientData()
        Catch ex As Exception
        End Try

    End Sub

    Friend Sub UpdateUser()
        Try
            m_ClientTags.EncrPassword = EncryptedServicePassword
            m_ClientTags.UserName = ServiceUserName

            SyncLock m_MonitoredTags
                ' Clearing the monitored tags makes every subscribed tag be added and read
                ' again with the new login.
                m_MonitoredTags.Clear()
            End SyncLock
            ' the group topics are worked out afresh
            m_GroupResolveSoon = True

        Catch ex As Exception
        End Try
    End Sub

    Private Function MQTTServerStartedHandler() As Task

        Try
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Broker Started")
        Catch ex As Exception
        End Try
        Return Task.CompletedTask

    End Function

    Private Function ClientSubscribedTopicAsync(Context As ClientSubscribedTopicEventArgs) As Task

        Try
            Dim LocTopic As String = Context.TopicFilter.Topic

            ' Sparkplug B topics are gated per client at the interception hooks, and
            ' are not published to by this broker, so nothing is added for them here.
            If IsSparkplugTopic(LocTopic) Then
                If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker",
                    "MQTT Subscription - ClientID - " & Context.ClientId & " Topic - " & Context.TopicFilter.Topic)
                Return Task.CompletedTask
            End If

            ' a group topic's tags are added by the group resolver
            If IsGroupTopicPrefix(LocTopic) Then
                Dim LocProblem As String = Nothing
                Dim LocFilter As GroupFilter = ParseGroupFilter(LocTopic, LocProblem)
                If LocFilter IsNot Nothing Then
                    GroupFilterSubscribed(Context.ClientId, LocFilter)
                    Return Task.CompletedTask
                End If
                ' A faulty group filter was already refused by InterceptGroupSubscription, so
                ' nothing is added here. A group-prefixed topic that is not a filter is
                ' handled below as an ordinary topic.
                If LocProblem IsNot Nothing Then
                    Return Task.CompletedTask
                End If
            End If

            If MQTTBrokerTopicAliases.Count > 0 AndAlso LocTopic <> "" Then
                SyncLock MQTTBrokerTopicAliases
                    If MQTTBrokerTopicAliases.ContainsKey(LocTopic) Then
                        LocTopic = MQTTBrokerTopicAliases(LocTopic)
                    End If
                End SyncLock
            End If

            ' These are the OAS tags this subscription adds to the publishing list
            Dim LocReadTags As New List(Of String)

            ' The schema topic the client subscribed to, if any, registered below once the client may read its tag.
            Dim LocSchemaTopic As SchemaTopic = Nothing

            If LocTopic = "#" Or LocTopic.StartsWith("+") Then
                ' topic with a wildcard
                Dim LocvarVal As String = ""
                ' # reads every tag's .Value and turns on m_AllValuesEnabled, so AddTags adds
                ' .Value for tags created later.
                If LocTopic = "#" Then
                    LocvarVal = ".Value"
                    m_AllValuesEnabled = True
                ElseIf LocTopic.Length >= 3 Then
                    ' Example: +/Value gives the RepChar / and the variable Value, and every
                    ' tag's .Value is then read.
                    Dim LocRepChar As String = LocTopic.Substring(1, 1)
                    LocvarVal = LocTopic.Remove(0, 2)
                    If LocRepChar <> "." AndAlso LocvarVal <> "" Then
                        SyncLock m_ListOfWildcardParameters
                            If Not m_ListOfWildcardParameters.ContainsKey(LocvarVal) Then
                                m_ListOfWildcardParameters.Add(LocvarVal, New WildCard(LocvarVal, LocRepChar))
                                m_WildCardEnabled = True
                            End If
                        End SyncLock
                        m_WildCardEnabled = True
                        If LocvarVal.StartsWith(".") = False Then
                            LocvarVal = "." & LocvarVal
                        End If
                    End If
                End If
                ' a wildcard topic receives the values of every tag
                SyncLock OASTags.m_Tags
                    For Each Tagnamekey As String In OASTags.m_Tags.Keys
                        LocReadTags.Add(Tagnamekey & LocvarVal)
                    Next
                End SyncLock
            Else
                ' a Message Schema topic is read as the tag under it
                LocSchemaTopic = ParseSchemaTopic(Context.TopicFilter.Topic)
                If LocSchemaTopic IsNot Nothing Then
                    LocReadTags.Add(LocSchemaTopic.TagName)
                Else
                    LocReadTags.Add(LocTopic)
                End If
            End If

            If LocReadTags.Count > 0 Then

                ' make sure the client can read all the tags in which we want to add, otherwise it will not be added
                Dim locMQTTClientInfo As ClassMQTTClientInfo
                ' A client not in m_ClientIds adds no tags.
                locMQTTClientInfo = GetGroupClient(Context.ClientId)
                If locMQTTClientInfo IsNot Nothing Then
                    ' Get the username and encrypted password ready for authentication check
                    Dim ListOfTagDataSource() As ClassClientTagDataSource
                    Dim NoAccess As Boolean = False

                    OASSecurity.Securities.CheckReadTags(locMQTTClientInfo.UserName, locMQTTClientInfo.EncryptedPassword, LocReadTags.ToArray(), ListOfTagDataSource, "", False, False, NoAccess)

                    ' Missing read rights on any tag disconnect the client, rather than
                    ' refusing just this subscription.
                    If NoAccess Then
                        ' Block user from subscribing to tags, no read access
                        Call MqttServer.DisconnectClientAsync(Context.ClientId, MqttDisconnectReasonCode.NotAuthorized)
                        ' Don't add tags to be subscribed if the user has no permission
                        Return Task.CompletedTask

                    Else
                        ' The tags are read with the login of this client
                        UseReaderLogin(locMQTTClientInfo)

                        ' The schema topic is registered, once the client may read its tag
                        If LocSchemaTopic IsNot Nothing Then RegisterSchemaTopic(LocSchemaTopic)

                        SyncLock m_TagsToAdd
                            SyncLock m_ValueOnlyList
                                For Each TagName As String In LocReadTags
                                    If TagName.EndsWith(".ValueOnly") Then
                                        ' It is a valueonly tag, which will have a matching value and valueonly tag - what is added is the value tag
                                        TagName = TagName.Remove(TagName.Length - 4, 4)
                                        If Not m_ValueOnlyList.ContainsKey(TagName) Then
                                            m_ValueOnlyList.Add(TagName, TagName)
                                        End If
                                    End If
                                    If Not m_TagsToAdd.ContainsKey(TagName) Then
                                        m_TagsToAdd.Add(TagName, TagName)
                                    End If
                                Next
                            End SyncLock
                        End SyncLock
                    End If

                End If
            End If

            ' Not awaited. Last messages go out even for a topic that added no tags, and each
            ' still passes the read check.
            DeliverLastMessagesAsync(Context.ClientId, Context.TopicFilter.Topic)

            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Subscription - ClientID - " & Context.ClientId & " Topic - " & Context.TopicFilter.Topic)
        Catch ex As Exception
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "*** MQTT Subscribe Exception: " & ex.Message)
        End Try
        Return Task.CompletedTask
    End Function

    ' Changes the user and password used to log in to OAS, and refreshes the
    ' client tags when they change, so what was authorised before cannot
    ' give a later reader the same right.
    Private Sub UseReaderLogin(locMQTTClientInfo As ClassMQTTClientInfo)
        SyncLock m_ReaderUserLock
            Dim OldUserName As String = m_ClientTags.UserName
            Dim OldEncrPassword As String = m_ClientTags.EncrPassword
            m_ClientTags.MasterOverride = True
            m_ClientTags.UserName = locMQTTClientInfo.UserName
            m_ClientTags.EncrPassword = locMQTTClientInfo.EncryptedPassword
            ' if the login changes, the tags are refreshed with the new one
            If OldUserName <> m_ClientTags.UserName OrElse OldEncrPassword <> m_ClientTags.EncrPassword Then
                ' The tags are refreshed only when the login actually changed.
                m_ClientTags.RefreshAllClients(False)
            End If
        End SyncLock
    End Sub

    ' Sparkplug B topics, which the group and tag topic handling does not apply to
    Private Shared Function IsSparkplugTopic(topic As String) As Boolean
        Return topic.StartsWith("spBv1.0", StringComparison.Ordinal) _
            OrElse topic.StartsWith("STATE/", StringComparison.Ordinal)
    End Function

    ' A Sparkplug B topic is only enabled for a client whose user has the right
    Private Function IsSparkplugAllowed(clientId As String) As Boolean
        If clientId Is Nothing Then Return False
        SyncLock m_ClientIds
            Dim locClientInfo As Object = Nothing
            If m_ClientIds.TryGetValue(clientId, locClientInfo) Then
                Return CType(locClientInfo, ClassMQTTClientInfo).SparkplugAllowed
            End If
        End SyncLock
        Return False
    End Function

    Private Sub LogSparkplugDenied(action As String, clientId As String, detail As String)
        Try
            Call LogSystemError(0, True, "Security", "MQTT Broker", "Sparkplug B", 1,
                action & " denied - client " & clientId & " did not log in", False, False, "")
            If m_LogTransactionsMQTT Then
                LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker",
                    "MQTT Sparkplug B " & action & " denied - ClientID - " & clientId & " did not log in - " & detail)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' Group filter subscriptions and Sparkplug B subscriptions are checked before the broker takes them
    Private Function InterceptingSubscriptionAsync(args As InterceptingSubscriptionEventArgs) As Task
        Try
            If IsGroupTopicPrefix(args.TopicFilter.Topic) Then
                If InterceptGroupSubscription(args) Then Return Task.CompletedTask
            End If

            ' A Sparkplug B client id which has not logged in is refused all
            ' Sparkplug B topics. A wildcard subscription which covers any is
            ' given no retained messages rather than being refused, as MQTTnet
            ' will fail the whole subscription with the client otherwise.
            If Not m_AnySparkplugDenied Then Return Task.CompletedTask
            Dim topic = args.TopicFilter.Topic
            If String.IsNullOrEmpty(topic) Then Return Task.CompletedTask
            Dim isWildcard = topic.StartsWith("#", StringComparison.Ordinal) OrElse topic.StartsWith("+", StringComparison.Ordinal)
            If Not isWildcard AndAlso Not IsSparkplugTopic(topic) Then Return Task.CompletedTask
            If IsSparkplugAllowed(args.ClientId) Then Return Task.CompletedTask
            If isWildcard Then
                ' The refused Sparkplug B topics get no retained messages
                args.TopicFilter.RetainHandling = MqttRetainHandling.DoNotSendOnSubscribe
            Else
                args.Response.ReasonCode = MqttSubscribeReasonCode.NotAuthorized
                args.ProcessSubscription = False
                LogSparkplugDenied("Subscription", args.ClientId, topic)
            End If
        Catch ex As Exception
            args.ProcessSubscription = False
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "*** MQTT Intercepting Subscription Exception: " & ex.Message)
        End Try
        Return Task.CompletedTask
    End Function

    ' Decides whether a message is queued for a client. The work here only filters
    ' messages away, cheaply and without waiting.
    Private Function InterceptingClientEnqueueAsync(args As InterceptingClientApplicationMessageEnqueueEventArgs) As Task

        ' m_ReadCheckOn starts as True, and only RefreshReadEpoch lowers it, when no read is
        ' restricted.
        Dim checkRead = m_ReadCheckOn
        Dim holdGroupMessages = Volatile.Read(m_GroupFirstCount) > 0
        ' The common case returns here without taking any lock.
        If checkRead = False AndAlso m_AnySparkplugDenied = False AndAlso Not holdGroupMessages Then Return Task.CompletedTask

        Try
            ' Messages to this service's own client id are left alone
            If args.ReceiverClientId = m_BrokerIdUsed Then
                Return Task.CompletedTask
            End If

            Dim topic As String = args.ApplicationMessage.Topic

            ' A Sparkplug B client id which has not logged in has no Sparkplug B
            ' message delivered to it.
            If IsSparkplugTopic(topic) Then
                If m_AnySparkplugDenied AndAlso IsSparkplugAllowed(args.ReceiverClientId) = False Then
                    args.AcceptEnqueue = False
                End If
            Else
                ' A group first message due is held, it is sent with its group whole later.
                If holdGroupMessages AndAlso IsHeldForFirstMessage(args.ReceiverClientId, topic) Then
                    args.AcceptEnqueue = False
                Else
                    ' A message is stopped from being sent if this user has no
                    ' authorisation to read its tags now. Test is made at delivery,
                    ' so authorisation can change without restarting the broker
                    If checkRead AndAlso Not MayBeSent(args.ReceiverClientId, topic) Then
                        args.AcceptEnqueue = False
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure keeps the message from being queued.
            args.AcceptEnqueue = False
        End Try

        Return Task.CompletedTask

    End Function

    '****************************************************************
    ' Read security for the messages delivered to clients. The
    ' authorisation works against the tags of the message, not the
    ' topic names, as topics are created by the user.
    '****************************************************************
    ' An answer set: the read answers are cached per read group and are
    ' made afresh when the security version changes or the set is too old.
    Private NotInheritable Class ReadEpoch

        ' the security version the answers were given with
        Friend ReadOnly Version As Integer
        Friend ReadOnly StartedMs As Long

        ' the read groups, one per security the clients log in with
        Friend ReadOnly Groups As New ConcurrentDictionary(Of ClassSecurity, ClassMQTTReadGroup)

        ' whether any read is restricted, otherwise no check is needed
        Friend ReadOnly Restricted As Boolean

        Friend Sub New(localVersion As Integer, localRestricted As Boolean)
            Version = localVersion
            StartedMs = Environment.TickCount64
            Restricted = localRestricted
        End Sub

    End Class

    ' the current answer set
    Private m_ReadEpoch As ReadEpoch

    ' false while no read is restricted
    Private m_ReadCheckOn As Boolean = True

    ' the next read check must make a fresh answer set
    Private m_ReadEpochRoll As Boolean

    ' lock used when making a new answer set
    Private ReadOnly m_ReadEpochLock As New Object

    ' the answer sets made
    Private m_ReadEpochsStarted As Long

    ' an answer set is made afresh at least this often
    Private Const ReadEpochMaxAgeMs As Long = 60000

    ' the most denied reads logged per connection
    Private Const ReadDeniedLogLimit As Integer = 20

    ' A write from a client, held until the next write timer tick
    Private NotInheritable Class PendingWrite

        Friend ReadOnly Client As ClassMQTTClientInfo
        Friend ReadOnly Tag As String
        Friend ReadOnly Value As Object

        Friend Sub New(localClient As ClassMQTTClientInfo, localTag As String, localValue As Object)
            Client = localClient
            Tag = localTag
            Value = localValue
        End Sub

    End Class

    Private ReadOnly m_PendingWrites As New ConcurrentQueue(Of PendingWrite)
    ' Timer flushing m_PendingWrites every few milliseconds, so writes are not delayed
    Private m_WriteTimer As Threading.Timer
    ''' <summary>
    ''' 0 when idle, 1 while a tick is flushing.
    ''' </summary>
    Private m_InWriteFlush As Integer
    Private ReadOnly m_WriteFlushLock As New Object

    ' Writes flushed in one timer tick, bigger batches stay queued until the next tick
    Private Const WriteTimerMs As Integer = 2
    Private Const WriteBatchMax As Integer = 50000

    ' the variable of a tag published on a group topic
    Private Const GroupTagVariable As String = ".Value"

    ''' <summary>
    ''' Makes a fresh answer set when the security ReadAccessVersion has moved, when a roll was
    ''' asked for, or when the set is 60 seconds old. Cached read answers are therefore dropped
    ''' on a security change, and at least once a minute.
    ''' </summary>
    Private Sub RefreshReadEpoch()
        Try
            Dim epoch = Volatile.Read(m_ReadEpoch)
            ' The common path checks the set without taking the lock.
            If epoch IsNot Nothing AndAlso
                    Not m_ReadEpochRoll AndAlso
                    epoch.Version = OASSecurity.ReadAccessVersion AndAlso
                    Environment.TickCount64 - epoch.StartedMs < ReadEpochMaxAgeMs Then
                ' valid
                Return
            End If

            SyncLock m_ReadEpochLock
                ' The roll flag is cleared before the new set is made, so a roll asked for
                ' after this point makes yet another set.
                m_ReadEpochRoll = False
                ' The version is read before the securities, so a change between the two
                ' makes the answers afresh again on the next check.
                Dim version = OASSecurity.ReadAccessVersion
                Dim localSecurities = OASSecurity.Securities
                ' With no securities loaded, reads count as restricted and every message is
                ' checked.
                Dim restricted = (localSecurities Is Nothing OrElse localSecurities.ReadTagsRestricted())
                ' The set is fully built before Volatile.Write makes it visible to other
                ' threads.
                Volatile.Write(m_ReadEpoch, New ReadEpoch(version, restricted))
                m_ReadCheckOn = restricted
                Interlocked.Increment(m_ReadEpochsStarted)
            End SyncLock
        Catch ex As Exception
            ' If this fails, the read check stays on.
            m_ReadCheckOn = True
        End Try
    End Sub

    ''' <summary>
    ''' Decides, per client and topic, whether a message may be queued. The answers are cached
    ''' on the read group of the client's user.
    ''' </summary>
    Private Function MayBeSent(clientId As String, topic As String) As Boolean
        Dim localEpoch = Volatile.Read(m_ReadEpoch)
        ' With no answer set yet nothing is known, so the message is refused.
        If localEpoch Is Nothing OrElse clientId Is Nothing OrElse topic Is Nothing Then Return False
        If localEpoch.Restricted = False Then Return True

        Dim localInfo As ClassMQTTClientInfo = Nothing
        SyncLock m_ClientIds
            Dim clientObj As Object = Nothing
            If m_ClientIds.TryGetValue(clientId, clientObj) Then
                localInfo = TryCast(clientObj, ClassMQTTClientInfo)
            End If
        End SyncLock

        ' The read group holds the answers, shared between the clients with the same security.
        Dim localGroup As ClassMQTTReadGroup = GetReadGroup(localEpoch, localInfo)
        If localGroup Is Nothing Then Return False

        Dim localAnswer As Boolean
        ' Answers are cached per topic. A group topic is not cached this way, because each
        ' message on it can carry different tags.
        If localGroup.Answers.TryGetValue(topic, localAnswer) = False Then

            Dim localName As String = Nothing
            Dim localNames() As String = Nothing
            SyncLock m_LastMessages
                Dim localState As TopicState = Nothing
                If m_LastMessages.TryGetValue(topic, localState) Then
                    localName = localState.ReadTag
                    localNames = localState.ReadTags
                End If
            End SyncLock

            ' a group topic is read as a whole, every tag in it must be readable
            If localNames IsNot Nothing Then
                Return MayReadAll(localGroup, localInfo, clientId, topic, localNames)
            End If
            ' A topic with no read tag on record is refused.
            If String.IsNullOrEmpty(localName) Then Return False

            localAnswer = AskReadTag(localGroup.Security, localName)
            localGroup.Answers(topic) = localAnswer
        End If

        If localAnswer = False Then NoteReadDenied(localInfo, clientId, topic)
        Return localAnswer
    End Function

    ' Whether every tag of a message may be read
    Private Function MayReadAll(group As ClassMQTTReadGroup, info As ClassMQTTClientInfo, clientId As String, topic As String, tags() As String) As Boolean
        ' Empty names are skipped. Every other tag must be readable, and the first denied tag
        ' is logged.
        For Each TagName As String In tags
            If String.IsNullOrEmpty(TagName) Then Continue For
            Dim TagAnswer As Boolean
            ' Per-tag answers are cached on the read group separately from the per-topic ones,
            ' so a tag shared by several group messages is checked only once.
            If group.TagAnswers.TryGetValue(TagName, TagAnswer) = False Then
                TagAnswer = AskReadTag(group.Security, TagName)
                group.TagAnswers(TagName) = TagAnswer
            End If
            If TagAnswer = False Then
                NoteReadDenied(info, clientId, topic, TagName)
                Return False
            End If
        Next
        Return True
    End Function

    ' Whether a message may be sent when its tags are known, like those of a group message.
    Private Function MayBeSentTags(clientId As String, topic As String, tags() As String) As Boolean
        Dim localEpoch = Volatile.Read(m_ReadEpoch)
        If localEpoch Is Nothing OrElse clientId Is Nothing OrElse tags Is Nothing Then Return False
        If localEpoch.Restricted = False Then Return True

        Dim locInfo As ClassMQTTClientInfo = GetGroupClient(clientId)
        Dim locGroup As ClassMQTTReadGroup = GetReadGroup(localEpoch, locInfo)
        If locGroup Is Nothing Then Return False

        Return MayReadAll(locGroup, locInfo, clientId, topic, tags)
    End Function

    ' The read group of the client's user for this answer set, shared by the clients which log in with the same security.
    Private Function GetReadGroup(epoch As ReadEpoch, info As ClassMQTTClientInfo) As ClassMQTTReadGroup
        Try
            If info Is Nothing Then Return ResolveReadGroup(epoch, "", "")
            Dim group = info.ReadGroup
            ' A cached group counts only if it belongs to the current answer set. A new set
            ' forces a fresh resolve.
            If group IsNot Nothing AndAlso ReferenceEquals(group.Epoch, epoch) Then Return group
            ' ReadLock keeps this resolve and store in step with the connection validator,
            ' which clears ReadGroup under the same lock.
            SyncLock info.ReadLock
                group = ResolveReadGroup(epoch, info.UserName, info.EncryptedPassword)
                info.ReadGroup = group
            End SyncLock
            Return group
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function ResolveReadGroup(epoch As ReadEpoch, userName As String, encryptedPassword As String) As ClassMQTTReadGroup
        Dim locSecurities = OASSecurity.Securities
        If locSecurities Is Nothing Then Return Nothing
        ' the security of the user and password
        Dim security = locSecurities.GetReadSecurity(userName, encryptedPassword)
        ' A login that the security does not know gets no group, and MayBeSent then refuses
        ' the message.
        If security Is Nothing Then Return Nothing
        Dim group As ClassMQTTReadGroup = Nothing
        ' TryGetValue is tried first so a new group is not built on every call. GetOrAdd keeps
        ' one group per security when two threads race.
        If epoch.Groups.TryGetValue(security, group) = False Then
            group = epoch.Groups.GetOrAdd(security, New ClassMQTTReadGroup(epoch, security))
        End If
        Return group
    End Function

    Private Shared Function AskReadTag(security As ClassSecurity, tagName As String) As Boolean
        Try
            Dim locSecurities = OASSecurity.Securities
            ' While security is not ready, every read is refused.
            If locSecurities Is Nothing OrElse locSecurities.Ready() = False Then Return False
            Dim names() As String = {tagName}
            Dim sources() As ClassClientTagDataSource = Nothing
            Dim denied = False
            ' The tag is readable only when the check returns a result and reports nothing
            ' denied.
            Return security.CheckReadTags(names, sources, "", False, denied) IsNot Nothing AndAlso denied = False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Logs that a message could not be sent for lack of authorisation to read the tags in
    ' it, the first 20 topics for each client
    Private Sub NoteReadDenied(info As ClassMQTTClientInfo, clientId As String, topic As String, Optional deniedTag As String = Nothing)
        ' The flag is tested before the lock and again inside it. When the log is already
        ' full, this costs no lock.
        If info Is Nothing OrElse info.ReadDeniedLogFull Then Return
        Dim last As Boolean
        SyncLock info.ReadLock
            If info.ReadDeniedLogFull Then Return
            If info.ReadDeniedLogged Is Nothing Then info.ReadDeniedLogged = New System.Collections.Generic.HashSet(Of String)(StringComparer.Ordinal)
            ' Each topic is logged once per connection.
            If info.ReadDeniedLogged.Add(topic) = False Then Return
            ' The 20th distinct topic is logged with a note that no more follow. The
            ' connection validator clears this log when the client connects again.
            last = (info.ReadDeniedLogged.Count >= ReadDeniedLogLimit)
            If last Then info.ReadDeniedLogFull = True
        End SyncLock
        ' Logged outside the lock.
        LogReadDenied(clientId, info.UserName, topic, last, deniedTag)
    End Sub

    Private Sub LogReadDenied(clientId As String, userName As String, topic As String, last As Boolean, Optional deniedTag As String = Nothing)
        Try
            Dim message As String
            If deniedTag Is Nothing Then
                message = "Message not sent - user " & userName & " (client " & clientId & ") may not read the tag of topic " & topic
            Else
                message = "Message not sent - user " & userName & " (client " & clientId & ") may not read tag " & deniedTag & " in the message on topic " & topic
            End If
            If last Then message = message & ". No more are logged for this connection"
            Call LogSystemError(0, True, "Security", "MQTT Broker", "Read Tags", 1, message, False, False, "")
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Read Tags - " & message)
        Catch ex As Exception
        End Try
    End Sub

    Private Function ConnectionStateValidator(args As ValidatingConnectionEventArgs) As Task
        Try
            ' An empty client id is refused.
            If args.ClientId = "" Then
                args.ReasonCode = MqttConnectReasonCode.ClientIdentifierNotValid
                Return Task.CompletedTask
            End If

            ' The service's own sender id skips every check.
            If args.ClientId = m_BrokerIdUsed Then
                args.ReasonCode = MqttConnectReasonCode.Success
                Return Task.CompletedTask
            End If

            ' Check that Client has been sent, otherwise no security clearance will be allowed for publishing to broker

            Dim locUserName As String = ""

            locUserName = args.UserName

            '*******************************************************

            Dim locPassword As String = ""

            Dim SecurityEncrypt As New ClassSecEncrypt(ClassSecurities.PasswordEncryptionKey)

            ' Encrypt the password the way the security holds it
            locPassword = SecurityEncrypt.EncryptData(args.Password)

            ' locPassword, not the raw password, is what the security checks take and what is
            ' stored as EncryptedPassword.
            locPassword = BrilaRel.ABFunctions.ComputeABAsString(locUserName, locPassword)

            '*****************************
            ' We do a username check for the connection first

            If MQTTClientUsername <> "" Then

                ' When a broker-wide user name is set, it must match exactly.
                If args.UserName <> MQTTClientUsername Then
                    ' Block user from connecting, username incorrect
                    args.ReasonCode = MqttConnectReasonCode.BadUserNameOrPassword

                    If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Connection - ClientID - " & args.ClientId & " - Invalid Username")

                    Return Task.CompletedTask
                Else
                    If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Connection - ClientID - " & args.ClientId & " - Username Validated")
                End If
            End If

            '*****************************
            ' We do a password check for the connection next

            If MQTTClientPassword <> "" Then

                ' When a broker-wide password is set, it is compared with the raw password.
                If args.Password <> MQTTClientPassword Then
                    ' Block user from connecting, password incorrect
                    args.ReasonCode = MqttConnectReasonCode.BadUserNameOrPassword

                    If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Connection - ClientID - " & args.ClientId & " - Invalid Password")

                    Return Task.CompletedTask
                Else
                    If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Connection - ClientID - " & args.ClientId & " - Password Validated")
                End If
            End If

            ' When default reads are disabled, only a known user may connect. When only
            ' default writes are disabled, anyone may connect, but only a known user
            ' is given Sparkplug B access.
            Dim AccessAvailable As Boolean = True

            ' With default reads disabled, only a user that exists may connect, and both a
            ' user name and a password are required.
            If OASSecurity.Securities.CheckIfDefaultReadDisabled() = True Then

                If args.Password = "" Then
                    args.ReasonCode = MqttConnectReasonCode.BadUserNameOrPassword
                    Return Task.CompletedTask
                End If
                If args.UserName = "" Then
                    args.ReasonCode = MqttConnectReasonCode.BadUserNameOrPassword
                    Return Task.CompletedTask
                End If
                If OASSecurity.Securities.CheckIfUserExists(locUserName, locPassword)(0) = "Success" Then
                    ' then this client is logged on!
                Else
                    args.ReasonCode = MqttConnectReasonCode.BadUserNameOrPassword
                    Return Task.CompletedTask
                End If
            ElseIf OASSecurity.Securities.CheckIfDefaultReadOrWriteDisabled() = True Then
                ' With only default writes disabled, the client connects anyway, but only a
                ' known user gets Sparkplug B access.
                AccessAvailable = False

                If args.UserName <> "" AndAlso args.Password <> "" Then
                    ' then this client is logged on!
                    AccessAvailable = OASSecurity.Securities.CheckIfUserExists(locUserName, locPassword)(0) = "Success"
                End If
            End If

            SyncLock m_ClientIds

                Dim LocClientInfo As ClassMQTTClientInfo

                If m_ClientIds.ContainsKey(args.ClientId) Then
                    ' we keep track of the client ID and EncryptedPassword whenever we log on
                    LocClientInfo = m_ClientIds.Item(args.ClientId)

                    ' A connection without a known login cannot take a client id whose current
                    ' holder has Sparkplug B access.
                    If LocClientInfo.SparkplugAllowed AndAlso AccessAvailable = False Then
                        args.ReasonCode = MqttConnectReasonCode.NotAuthorized
                        Call LogSparkplugDenied("Connection", args.ClientId, "client id is in use by a logged-in client")
                        Return Task.CompletedTask
                    End If

                    ' a previously seen client ID, the most recent connection's user and
                    ' password are stored
                    SyncLock LocClientInfo.ReadLock
                        ' The latest login replaces the stored one under ReadLock, so
                        ' GetReadGroup never pairs a new user with an old password.
                        LocClientInfo.UserName = locUserName
                        LocClientInfo.Password = args.Password
                        LocClientInfo.EncryptedPassword = locPassword
                        ' The read group of this user is worked out again,
                        ' in case it can now read tags which it could not read before
                        LocClientInfo.ReadGroup = Nothing
                        ' The denied-read log starts over for the new connection.
                        LocClientInfo.ReadDeniedLogged = Nothing
                        LocClientInfo.ReadDeniedLogFull = False
                    End SyncLock
                Else
                    ' a new client ID, add it so that we can keep track of it
                    LocClientInfo = New ClassMQTTClientInfo(args.ClientId, locUserName, args.Password, locPassword)
                    m_ClientIds.Add(args.ClientId, LocClientInfo)
                End If

                LocClientInfo.SparkplugAllowed = AccessAvailable
                ' Nothing in this class sets m_AnySparkplugDenied back to False, so the
                ' Sparkplug B checks stay on once any client has been denied.
                If AccessAvailable = False Then m_AnySparkplugDenied = True
            End SyncLock

            args.ReasonCode = MqttConnectReasonCode.Success

            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Connection - ClientID - " & args.ClientId & " - Connection Validated")

            Call LogSystemError(0, False, "Service", "MQTT Broker", "Connection", 1, "Client Connection " & args.ClientId, False, False, "")

        Catch ex As Exception
            args.ReasonCode = MqttConnectReasonCode.UnspecifiedError
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "*** MQTT Connection State Validator Exception: " & ex.Message)
        End Try
        Return Task.CompletedTask

    End Function

    Private Function InterceptingPublishAsync(args As InterceptingPublishEventArgs) As Task

        Try
            ' This service's own messages are passed on as they are
            If args.ClientId = m_BrokerIdUsed Then
                Return Task.CompletedTask
            End If

            If IsSparkplugTopic(args.ApplicationMessage.Topic) Then
                ' A Sparkplug B client id which has not logged in may not publish
                ' Sparkplug B messages.
                If m_AnySparkplugDenied AndAlso IsSparkplugAllowed(args.ClientId) = False Then
                    args.ProcessPublish = False
                    args.Response.ReasonCode = MqttPubAckReasonCode.NotAuthorized
                    LogSparkplugDenied("Publish", args.ClientId, args.ApplicationMessage.Topic)
                Else
                    args.ProcessPublish = True
                End If
                Return Task.CompletedTask
            End If

            ' The broker does not pass a client's message on; it is written to the OAS tag instead.
            args.ProcessPublish = False

            ' Group topics and Message Schema Topics are read-only, OAS publishes
            If IsGroupTopicPrefix(args.ApplicationMessage.Topic) Then
                Dim LocWriteTag As String = Nothing
                If IsGroupTopicForWrite(args.ApplicationMessage.Topic, LocWriteTag) Then
                    LogGroupTopic(True,
                            "Write ignored - " & args.ApplicationMessage.Topic & " is a group topic and is read-only." &
                            If(LocWriteTag Is Nothing, "", " Write to " & LocWriteTag & " instead.") &
                            " ClientID - " & args.ClientId)
                    Return Task.CompletedTask
                End If
            End If
            Dim SchemaTagTopic As String = Nothing
            ' A schema topic is read-only, whether it is registered or named after a usable
            ' schema.
            If IsSchemaTopicForWrite(args.ApplicationMessage.Topic, SchemaTagTopic) Then
                LogSchemaTopic(True, "Write ignored - " & args.ApplicationMessage.Topic &
                        " is a schema topic and is read-only. Write to " & SchemaTagTopic &
                        " instead. ClientID - " & args.ClientId)
                Return Task.CompletedTask
            End If

            Dim Tagnames(0) As String
            Dim values(0) As Object

            ' The tag name written can differ from the topic due to aliasing
            Dim LocTopic As String = args.ApplicationMessage.Topic

            If MQTTBrokerTopicAliases.Count > 0 AndAlso LocTopic <> "" Then
                SyncLock MQTTBrokerTopicAliases
                    If MQTTBrokerTopicAliases.ContainsKey(LocTopic) Then
                        LocTopic = MQTTBrokerTopicAliases(LocTopic)
                    End If
                End SyncLock
            End If

            Tagnames(0) = LocTopic

            Dim readprocessedokay As Boolean = False

            ' A missing payload is logged. If the client is known, it is still queued below as
            ' a write of Nothing.
            If args.ApplicationMessage.Payload.IsEmpty Then
                values(0) = Nothing
                m_SystemErrorMessageReceived = True
                Call LogSystemErrorWithStack(0, True, "Service", "MQTT Broker", "Message Received", 1, "Empty Payload ", False, False, "", New System.Diagnostics.StackFrame(0, True))
                If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Message - ClientID - " & args.ClientId & "Empty Payload")
            Else
                ' The payload is read as UTF-8. The text is
                ' then trimmed.
                values(0) = System.Text.Encoding.UTF8.GetString(args.ApplicationMessage.Payload).Trim()
                readprocessedokay = True
            End If

            ' A client not in m_ClientIds has no login to check the write with, so nothing is
            ' written.
            If m_ClientIds.ContainsKey(args.ClientId) Then
                Dim locwriteclient As ClassMQTTClientInfo = Nothing
                SyncLock m_ClientIds
                    If m_ClientIds.ContainsKey(args.ClientId) Then
                        locwriteclient = m_ClientIds.Item(args.ClientId)
                    End If
                End SyncLock

                ' The write is held until the next write timer tick, where the tags
                ' this client's user may write are checked and written together.
                If locwriteclient IsNot Nothing Then
                    ' The write is queued with the client info object, so the check at flush
                    ' time uses the login that object holds then.
                    m_PendingWrites.Enqueue(New PendingWrite(locwriteclient, LocTopic, values(0)))

                End If
            End If


            If readprocessedokay = True Then

                If values IsNot Nothing Then
                    If values.Length > 0 Then
                        If values(0) IsNot Nothing Then
                            Try
                                If m_SystemErrorMessageReceived = True Then
                                    m_SystemErrorMessageReceived = False
                                    Call LogSystemError(0, False, "Service", "MQTT Broker", "Message Received", 1, "Message Received OK", False, False, "")
                                End If
                                If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Message - ClientID - " & args.ClientId & " - Message Received " & CStr(values(0)))

                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "*** MQTT Intercepting Publish Async Exception: " & ex.Message)
        End Try

        Return Task.CompletedTask

    End Function

    Private Function ClientConnectedAsync(args As ClientConnectedEventArgs) As Task
        Try
            If args.UserName <> "" Then
            End If

            ' Group subscriptions and held first group messages do not survive a break in the connection.
            If m_GroupFilterCount > 0 Then RemoveGroupClient(args.ClientId, Nothing)

            Call LogSystemError(0, False, "Service", "MQTT Broker", "Client", 1, "Client Connected " & args.ClientId, False, False, "")

            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Connection - ClientID - " & args.ClientId & " - Client Connected")
        Catch ex As Exception
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "*** MQTT Client Connected Async Exception: " & ex.Message)
        End Try

        Return Task.CompletedTask

    End Function

    Private Function ClientDisconnectedAsync(args As ClientDisconnectedEventArgs) As Task
        Try
            ' Clear out the client ID so that next time it logs on it has to resend creds,
            ' unless another connection has taken the session over
            If args.DisconnectType <> MqttClientDisconnectType.Takeover Then
                ' The entry is kept on a takeover, because the taking connection uses the same
                ' client id and the validator has just stored its login.
                SyncLock m_ClientIds
                    If m_ClientIds.ContainsKey(args.ClientId) Then
                        m_ClientIds.Remove(args.ClientId)
                    End If
                End SyncLock
                ' The group subscriptions of the client go with it
                If m_GroupFilterCount > 0 Then RemoveGroupClient(args.ClientId, Nothing)
            End If

            Call LogSystemError(0, False, "Service", "MQTT Broker", "Client", 1, "Client Disconnected " & args.ClientId, False, False, "")

            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Disconnect - ClientID - " & args.ClientId & " - Client Disconnected")

        Catch ex As Exception
        End Try

        Return Task.CompletedTask
    End Function

    ' Flushed to the client tags on a timer, so the writes are not made on the thread receiving the message
    Private Sub WriteTimerTick(state As Object)
        ' Exchange returns the previous flag. When a flush is already running, this tick does
        ' nothing.
        If Interlocked.Exchange(m_InWriteFlush, 1) <> 1 Then
            Try
                FlushPendingWrites()
            Catch ex As Exception
                If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "*** MQTT Write Exception: " & ex.Message)
            Finally
                Interlocked.Exchange(m_InWriteFlush, 0)
            End Try
        End If
    End Sub

    ' The held writes, written together after checking which of them each writing user may write
    Private Sub FlushPendingWrites()
        ' The lock is shared with StopMonitoring, so two flushes never interleave.
        SyncLock m_WriteFlushLock
            Dim localDequeued As New List(Of PendingWrite)
            Dim localByClient As New Dictionary(Of ClassMQTTClientInfo, HashSet(Of String))

            Dim localWrite As PendingWrite = Nothing
            ' A flush takes at most 50000 writes. The rest wait for the next tick.
            While localDequeued.Count < WriteBatchMax AndAlso m_PendingWrites.TryDequeue(localWrite)
                localDequeued.Add(localWrite)
                Dim localTags As HashSet(Of String) = Nothing
                ' Writes are grouped by client, so each login is checked once per flush for
                ' all of its tags.
                If localByClient.TryGetValue(localWrite.Client, localTags) = False Then
                    localTags = New HashSet(Of String)(StringComparer.Ordinal)
                    localByClient.Add(localWrite.Client, localTags)
                End If
                localTags.Add(localWrite.Tag)
            End While

            If localDequeued.Count = 0 Then Return

            Dim localWritable As New Dictionary(Of ClassMQTTClientInfo, HashSet(Of String))
            For Each LocPair As KeyValuePair(Of ClassMQTTClientInfo, HashSet(Of String)) In localByClient
                Dim localNames(LocPair.Value.Count - 1) As String
                LocPair.Value.CopyTo(localNames)
                Dim localData(localNames.Length - 1) As Object
                OASSecurity.Securities.CheckWriteTags(LocPair.Key.UserName, LocPair.Key.EncryptedPassword, "", localNames, localData, False)
                ' The writable set is built from localNames after CheckWriteTags, so only
                ' names left in it after the check are written.
                localWritable.Add(LocPair.Key, New HashSet(Of String)(localNames, StringComparer.Ordinal))
            Next

            Dim localWriteTags As New List(Of String)(localDequeued.Count)
            Dim localWriteData As New List(Of Object)(localDequeued.Count)
            For Each LocWrite As PendingWrite In localDequeued
                ' Each write is checked against its own client's set, so a tag one user may
                ' write is not written on behalf of another. Queue order is kept.
                If localWritable(LocWrite.Client).Contains(LocWrite.Tag) Then
                    localWriteTags.Add(LocWrite.Tag)
                    localWriteData.Add(LocWrite.Value)
                End If
            Next

            If localWriteTags.Count > 0 Then
                ' Written together in one call
                m_ClientTags.WriteValues(localWriteTags.ToArray(), localWriteData.ToArray())
                If TrackTagUsage Then
                    For Each LocName As String In localWriteTags
                        RecordWrite(LocName, ClientType.Mqtt)
                    Next
                End If
            End If
        End SyncLock
    End Sub

    ' Whether the broker monitors the tag, by its name or with .Value appended
    Friend Function IsTagMonitored(tagBase As String) As Boolean
        If String.IsNullOrEmpty(tagBase) Then Return False
        Try
            SyncLock m_MonitoredTags
                ' Example: Pump1 counts as monitored when either Pump1 or Pump1.Value is.
                Return m_MonitoredTags.ContainsKey(tagBase) OrElse
                       m_MonitoredTags.ContainsKey(tagBase & GroupTagVariable)
            End SyncLock
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' The names of tags being monitored by the MQTT broker.
    ' The subscription watches each tag with .Value appended, so each is counted once.
    Friend Function GetMqttWatchedTags() As List(Of String)
        Dim LocTagSet As New HashSet(Of String)(StringComparer.Ordinal)
        Try
            SyncLock m_MonitoredTags
                For Each LocKey As String In m_MonitoredTags.Keys
                    If String.IsNullOrEmpty(LocKey) Then Continue For
                    Dim LocBase As String = LocKey
                    ' Example: Pump1.Value and Pump1 both count as Pump1. The suffix test
                    ' ignores case, and a key that is just .Value is kept whole.
                    If LocBase.Length > GroupTagVariable.Length AndAlso LocBase.EndsWith(GroupTagVariable, StringComparison.OrdinalIgnoreCase) Then
                        LocBase = LocBase.Substring(0, LocBase.Length - GroupTagVariable.Length)
                    End If
                    LocTagSet.Add(LocBase)
                Next
            End SyncLock
        Catch ex As Exception
        End Try
        Return New List(Of String)(LocTagSet)
    End Function

    ' The messages injected per second, measured once a second, and the pending limit
    ' of each client sized from them.
    Private Sub UpdatePendingLimit()
        Dim NowTicks As Long = Stopwatch.GetTimestamp()
        ' Measured at most once a second, and only from publish passes that had values. A
        ' measured interval can therefore be longer than a second.
        If NowTicks - m_SecondStartTicks >= Stopwatch.Frequency Then
            Dim Injected As Long = Interlocked.Read(m_MessagesInjected)
            ' Example: with a peak of 3000, 100 messages this second gives max(100, 2940) =
            ' 2940, while 5000 gives 5000.
            Dim PerSecond As Long = Injected - m_InjectedAtSecondStart
            ' The first measurement has no start time, so it only sets one.
            If m_SecondStartTicks <> 0 Then
                ' The peak of messages per second, decaying by 2% each second
                m_PeakMessagesPerSecond = Math.Max(CDbl(PerSecond), m_PeakMessagesPerSecond * 0.98)
            End If
            m_InjectedAtSecondStart = Injected
            m_SecondStartTicks = NowTicks
            ApplyPendingLimit()
        End If
    End Sub

    ' Applies the larger of OASMQTTBrokerMaxPendingMessages and, when auto sizing, the room
    ' for twice the peak rate and for the last delivery handed out.
    Friend Sub ApplyPendingLimit()
        If m_ServerOptions Is Nothing Then Return
        ' The same floor of 250 used when the broker was built.
        Dim Queue As Integer = Math.Max(250, OASMQTTBrokerMaxPendingMessages)
        If OASMQTTBrokerAutoSizePendingMessages Then
            ' Example: a peak of 3000 a second leaves room for 6000. The room never exceeds
            ' 50000.
            Dim Room As Integer = CInt(Math.Min(PendingLimitAutoCap, 2.0 * m_PeakMessagesPerSecond))
            ' the room of a delivery is held for 30 seconds
            If Stopwatch.GetTimestamp() - m_DeliveryRoomTicks < 30 * Stopwatch.Frequency Then
                Room = Math.Max(Room, m_DeliveryRoom)
            End If
            Queue = Math.Max(Queue, Room)
        End If
        m_ServerOptions.MaxPendingMessagesPerClient = Queue
    End Sub

    ' Adds the broker's counters to the diagnostics
    Friend Sub AddDiagnostics(d As Dictionary(Of String, Long))
        d("mqttBroker_tagValuesReceived") = Interlocked.Read(m_TagValuesReceivedTotal)
        d("mqttBroker_messagesInjected") = Interlocked.Read(m_MessagesInjected)
        d("mqttBroker_subscriberMessagesDropped") = Interlocked.Read(m_SubscriberMessagesDroppedTotal)
        d("mqttBroker_peakMessagesPerSecond") = CLng(m_PeakMessagesPerSecond)
        d("mqttBroker_lastMessagesDelivered") = Interlocked.Read(m_LastMessagesDelivered)
        SyncLock m_LastMessages
            d("mqttBroker_lastMessagesStored") = m_LastMessagesStored
        End SyncLock
        If m_ServerOptions IsNot Nothing Then d("mqttBroker_maxPendingPerClient") = m_ServerOptions.MaxPendingMessagesPerClient
        SyncLock m_MonitoredTags
            d("mqttBroker_monitoredTags") = m_MonitoredTags.Count
        End SyncLock
        SyncLock m_GroupFilters
            d("mqttBroker_groupFilters") = m_GroupFilters.Count
        End SyncLock
        d("mqttBroker_groupTopics") = m_GroupTopicNames.Count
        d("mqttBroker_readAnswerSets") = Interlocked.Read(m_ReadEpochsStarted)
    End Sub

    ''' <summary>
    ''' Every message this service publishes passes through here. It records the topic's read
    ''' tag or tags and its last message, then injects the message under the broker's own sender
    ''' id.
    ''' </summary>
    Private Sub SendToBroker(message As MqttApplicationMessage, readTag As String, Optional readTags() As String = Nothing)
        ' The answer set is made afresh when due before anything cached on it is used
        Try
            ' The answer set is brought up to date before anything cached on it is used.
            RefreshReadEpoch()
            ' A topic state is needed to keep a retained message, or for MayBeSent to find the
            ' tag to check. Otherwise no state is made.
            If message.Retain OrElse m_ReadCheckOn Then

                ' A retained message becomes the last one sent on the topic, delivered
                ' to a client when it subscribes.
                Dim LocStateChanged As Boolean
                SyncLock m_LastMessages
                    Dim LocState As TopicState = Nothing
                    If m_LastMessages.TryGetValue(message.Topic, LocState) = False Then
                        LocState = New TopicState
                        m_LastMessages.Add(message.Topic, LocState)
                    End If

                    If message.Retain Then
                        If LocState.Message Is Nothing Then
                            ' m_LastMessagesStored counts the states that hold a message. It
                            ' rises only when a state gets its first one.
                            m_LastMessagesStored += 1
                        End If
                        LocState.Message = message
                    End If

                    ' The tag of the topic changed, the cached answers for it no longer hold
                    If String.Equals(LocState.ReadTag, readTag, StringComparison.Ordinal) = False Then
                        ' The first tag recorded on a topic is not a change. A later,
                        ' different tag makes the answers cached for this topic invalid.
                        LocStateChanged = (LocState.ReadTag IsNot Nothing)
                        LocState.ReadTag = readTag
                    End If
                    ' The tags of the message, for a group message
                    LocState.ReadTags = readTags
                End SyncLock

                ' The broker does not keep it, the last message is delivered from m_LastMessages instead
                message.Retain = False

                ' The answers are made afresh
                If LocStateChanged Then
                    ' The roll makes a new answer set at once, so no answer cached for the old
                    ' tag is used.
                    m_ReadEpochRoll = True
                    RefreshReadEpoch()
                End If

            End If

            Dim injectedMessage = New InjectedMqttApplicationMessage(message)
            injectedMessage.SenderClientId = m_BrokerIdUsed

            ' Waits on the caller's thread until the broker has taken the message.
            MqttServer.InjectApplicationMessage(injectedMessage, CancellationToken.None).GetAwaiter().GetResult()
            Interlocked.Increment(m_MessagesInjected)
            s_MessagesPublished.Add(1)

        Catch ex As Exception
            ' A failed inject is counted and logged, and the caller carries on.
            s_PublishErrors.Add(1)
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "*** MQTT Inject Exception: " & ex.Message)
        End Try
    End Sub

    Public Sub Publish(Topic As String, Payload As String, Optional ReadTag As String = Nothing)
        ' ReadTag is the tag whose read right decides whether the message may be sent, the topic by default.
        Try
            ' ReadTag is taken before aliasing, so the read check uses the tag name even when
            ' the topic is an alias.
            If ReadTag Is Nothing Then ReadTag = Topic
            If MQTTBrokerTagAliases.Count > 0 AndAlso Topic <> "" Then
                SyncLock MQTTBrokerTopicAliases
                    If MQTTBrokerTagAliases.ContainsKey(Topic) Then
                        Topic = MQTTBrokerTagAliases(Topic)
                    End If
                End SyncLock
            End If

            If m_WildCardEnabled Then

                SyncLock m_ListOfWildcardParameters
                    For Each Wildcard As WildCard In m_ListOfWildcardParameters.Values
                        If Topic.EndsWith(Wildcard.VarWithPeriod) Then
                            Dim LocBaseTag As String = ""
                            LocBaseTag = Topic.Remove(Topic.Length - Wildcard.VarLength, Wildcard.VarLength)
                            LocBaseTag = Topic & Wildcard.RepChar & Wildcard.VarName

                            Dim message = New MqttApplicationMessageBuilder().
                                WithTopic(LocBaseTag).
                                WithPayload(Payload).
                                Build()
                            ' Retain follows OASMQTTBrokerDisableRetain. A retained message is
                            ' kept in m_LastMessages, not in the broker.
                            message.Retain() = Not OASMQTTBrokerDisableRetain
                            SendToBroker(message, ReadTag)
                            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Publish - Topic - " & LocBaseTag & " - Payload " & Payload)
                        End If
                    Next
                End SyncLock
            End If
            Dim message2 = New MqttApplicationMessageBuilder().
                WithTopic(Topic).
                WithPayload(Payload).
                Build()
            message2.Retain() = Not OASMQTTBrokerDisableRetain
            SendToBroker(message2, ReadTag)

            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Publish - Topic - " & Topic & " - Payload " & Payload)
        Catch ex As Exception
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "*** MQTT Publish Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The values changed of the tags the broker monitors, kept until the
    ''' publish timer sends the latest value of each.
    ''' </summary>
    Private Sub m_ClientTags_ValuesChanged(values() As Object, UserNameAndPasswordKey As String)

        Try
            ' Each value comes as five entries: tag name, value, quality, time stamp and extension data.
            Dim ValuesCount = CInt(values.GetLength(0) / 5)
            If ValuesCount > 0 Then
                Interlocked.Add(m_TagValuesReceivedTotal, ValuesCount)
                s_TagValuesReceived.Add(ValuesCount)

                SyncLock m_MonitoredTags
                    SyncLock m_PrevValuesLock

                        For LoopCounter As Integer = 0 To ValuesCount - 1

                            Dim LocClientTagName As String = CStr(values(LoopCounter * 5))
                            Dim LocTagValue As Object = values(LoopCounter * 5 + 1)
                            Dim LocTagQuality As Boolean = CBool(values(LoopCounter * 5 + 2))
                            Dim LocTimeStamp As Date = CDate(values(LoopCounter * 5 + 3))
                            Dim LocExtensionData As Short = CShort(values(LoopCounter * 5 + 4))

                            ' Only monitored tags are kept, the latest value of each
                            If m_MonitoredTags.ContainsKey(LocClientTagName) Then

                                ' Only the newest value of each tag is kept until the next
                                ' pass. Values in between are never published.
                                If m_PrevValues.ContainsKey(LocClientTagName) Then
                                    m_PrevValues(LocClientTagName) = New ClassClientTagData(LocClientTagName, LocTagValue, LocTagQuality, LocTimeStamp, LocExtensionData)
                                Else
                                    m_PrevValues.Add(LocClientTagName, New ClassClientTagData(LocClientTagName, LocTagValue, LocTagQuality, LocTimeStamp, LocExtensionData))
                                End If
                            End If
                        Next
                    End SyncLock
                End SyncLock
            End If

        Catch ex As Exception
        End Try

    End Sub

    Friend Sub AddTags(TagNamesToAdd() As String)
        Try
            If m_GroupFilterCount > 0 Then
                ' changed tag names may bring a new tag into the group of a filter
                m_GroupResolveSoon = True
            End If

            If m_AllValuesEnabled = False And m_WildCardEnabled = False Then Exit Sub

            SyncLock m_ListOfWildcardParameters
                SyncLock m_TagsToAdd
                    SyncLock m_ValueOnlyList

                        For Each TagName As String In TagNamesToAdd
                            If TagName.EndsWith(".ValueOnly") Then
                                ' It is a valueonly tag, which will have a matching value and valueonly tag - what is added is the value tag
                                TagName = TagName.Remove(TagName.Length - 4, 4)
                                If m_ValueOnlyList.ContainsKey(TagName) = False Then
                                    m_ValueOnlyList.Add(TagName, TagName)
                                End If
                            End If
                            If m_AllValuesEnabled Then
                                If m_TagsToAdd.ContainsKey(TagName & GroupTagVariable) = False Then
                                    m_TagsToAdd.Add(TagName & GroupTagVariable, TagName & GroupTagVariable)
                                End If
                            End If

                            If m_WildCardEnabled Then
                                For Each Wildcard As WildCard In m_ListOfWildcardParameters.Values
                                    If m_TagsToAdd.ContainsKey(TagName & Wildcard.VarWithPeriod) = False Then
                                        m_TagsToAdd.Add(TagName & Wildcard.VarWithPeriod, TagName & Wildcard.VarWithPeriod)
                                    End If
                                Next
                            End If
                        Next
                    End SyncLock
                End SyncLock
            End SyncLock

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs on the 1 ms timer and publishes what changed since the last pass. It first resolves
    ''' group topics, then adds newly subscribed tags, then sends the coalesced values.
    ''' </summary>
    Private Sub m_PublishTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs)

        If ModuleCommon.OASMQTTBrokerEnableTags = False Then
            Exit Sub
        End If
        ' Elapsed can fire again while a pass is running. A later firing returns at once.
        SyncLock m_lock
            If m_InPublishTimer = True Then
                Exit Sub
            End If
            m_InPublishTimer = True
        End SyncLock


        Try
            ' Groups are resolved first, a tag only gets into a group topic as
            ' it is added to the publishing list.
            If m_GroupFilterCount > 0 OrElse m_GroupTopics.Count > 0 Then ResolveGroupTopicsWhenDue()

            If m_TagsToAdd.Count > 0 Then
                Dim LocTagsToAdd() As String = {}
                SyncLock m_TagsToAdd
                    ReDim LocTagsToAdd(m_TagsToAdd.Count - 1)
                    m_TagsToAdd.Keys.CopyTo(LocTagsToAdd, 0)
                    ' The names are copied and cleared under the lock. Tags queued while the
                    ' additions below run wait for the next pass.
                    m_TagsToAdd.Clear()
                End SyncLock
                ' The tags which are not already monitored are added to those being monitored
                Dim LocNewTags As New List(Of String)
                SyncLock m_MonitoredTags
                    For Each TagName As String In LocTagsToAdd
                        ' Only tags new to m_MonitoredTags are refreshed, so a tag added twice
                        ' is not read twice.
                        If Not m_MonitoredTags.ContainsKey(TagName) Then
                            m_MonitoredTags.Add(TagName, TagName)
                            LocNewTags.Add(TagName)
                        End If
                    Next
                End SyncLock
                If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Number Subscribed: " & m_MonitoredTags.Count.ToString())
                ' The tags of schema topics needing a read are included in the refresh list
                TakeSchemaTagsToRefresh(LocNewTags)
                If LocNewTags.Count > 0 Then m_ClientTags.AddRefreshTags(LocNewTags.ToArray(), False, m_InstanceGUID, "")
            ElseIf m_SchemaTagsToRefresh.Count > 0 Then
                ' An existing tag gaining a schema topic or format needs the same read
                Dim LocSchemaTags As New List(Of String)
                TakeSchemaTagsToRefresh(LocSchemaTags)
                If LocSchemaTags.Count > 0 Then m_ClientTags.AddRefreshTags(LocSchemaTags.ToArray(), False, m_InstanceGUID, "")
            End If

            ' Edited schemas are picked up
            If m_SchemaFormats.Count > 0 Then RefreshSchemaFormats()

            ' The values changed since the timer last ran
            Dim locPrevValues As Dictionary(Of String, Object) = Nothing

            SyncLock m_PrevValuesLock
                If m_PrevValues.Count > 0 Then
                    ' The dictionary is swapped rather than copied. Value changes go on
                    ' arriving in a fresh dictionary while this pass publishes.
                    locPrevValues = m_PrevValues
                    m_PrevValues = New Dictionary(Of String, Object)
                End If
            End SyncLock

            If locPrevValues Is Nothing Then
                ' Nothing has changed since the timer last ran, held group first messages may still be due
                If m_GroupFirstCount > 0 Then SendGroupFirstMessages()
                m_InPublishTimer = False
                Exit Sub
            End If

            ' Tags with Message Schema topics or group topics have those messages
            ' made from the same values, formatted together after the loop.
            Dim locSchemaPublish As List(Of SchemaPublish) = Nothing
            Dim locGroupTopics As Dictionary(Of String, List(Of SchemaTopic)) = Nothing
            ' Read once, so a resolve that replaces m_GroupTopics does not change the set used
            ' in this pass.
            If m_GroupTopics.Count > 0 Then locGroupTopics = m_GroupTopics
            If m_SchemaTopics.Count > 0 OrElse locGroupTopics IsNot Nothing Then locSchemaPublish = New List(Of SchemaPublish)
            Dim LocPass As Long = Stopwatch.GetTimestamp()
            Dim LocSent As Long = m_ValuesSent

            For Each LocItem As ClassClientTagData In locPrevValues.Values
                Try
                    Dim LocValueOnly As Boolean
                    SyncLock m_ValueOnlyList
                        LocValueOnly = m_ValueOnlyList.ContainsKey(LocItem.TagName)
                    End SyncLock
                    Dim topic As String = LocItem.TagName
                    Dim LocPayload As String

                    If LocItem.Value IsNot Nothing Then
                        ' A string that is already a JSON object or array is sent as it is.
                        ' Any other value is wrapped together with its quality and time stamp.
                        If LocItem.Value.GetType Is GetType(String) AndAlso IsValidJson(CStr(LocItem.Value)) Then
                            LocPayload = CStr(LocItem.Value)
                        Else
                            m_pubTag.Value = LocItem.Value
                            m_pubTag.Quality = LocItem.Quality
                            m_pubTag.TimeStamp = LocItem.TimeStamp

                            LocPayload = SerializePublishTagReusable()
                        End If
                    Else
                        ' A value of Nothing is sent with bad quality.
                        m_pubTag.Value = Nothing
                        m_pubTag.Quality = False
                        m_pubTag.TimeStamp = LocItem.TimeStamp

                        LocPayload = SerializePublishTagReusable()
                    End If

                    Publish(topic, LocPayload)
                    m_ValuesSent += 1

                    ' The same message on any group topic which carries the tag
                    If locGroupTopics IsNot Nothing Then
                        Dim LocGroupList As List(Of SchemaTopic) = Nothing
                        If locGroupTopics.TryGetValue(LocItem.TagName, LocGroupList) Then
                            Dim LocGroupValueTaken As Boolean = False
                            For Each LocGroupTopic As SchemaTopic In LocGroupList
                                ' The value is kept once per tag, for the first group message
                                ' topic that carries it, so first messages can list it.
                                If LocGroupTopic.IsGroupMessage AndAlso LocGroupValueTaken = False Then
                                    m_GroupTagValues(LocItem.TagName) = LocItem
                                    LocGroupValueTaken = True
                                End If
                                ' A $group/ topic without a schema gets the same payload as
                                ' the tag's own topic.
                                If LocGroupTopic.SchemaKey = "" Then
                                    PublishSchemaTopic(LocGroupTopic.Topic, LocPayload, LocItem.TagName)
                                    m_ValuesSent += 1
                                Else
                                    ' A schema formatted message, formatted together
                                    ' with all other messages of its schema
                                    locSchemaPublish.Add(New SchemaPublish With {.Topic = LocGroupTopic, .Data = LocItem})
                                End If
                            Next
                        End If
                    End If

                    ' For a .ValueOnly subscription, the bare value goes out on the tag name
                    ' plus Only. Example: Pump1.Value is also sent on Pump1.ValueOnly. Bad
                    ' quality or no value sends the text Bad Quality.
                    If LocValueOnly Then
                        topic = LocItem.TagName & "Only"
                        If LocItem.Value IsNot Nothing Then
                            If LocItem.Quality Then
                                LocPayload = CStr(LocItem.Value)
                            Else
                                LocPayload = "Bad Quality"
                            End If
                        Else
                            LocPayload = "Bad Quality"
                        End If
                        ' The read check uses the .Value tag, not the ValueOnly topic.
                        Publish(topic, LocPayload, LocItem.TagName)
                        m_ValuesSent += 1
                    End If

                    If locSchemaPublish IsNot Nothing Then CollectSchemaTopics(LocItem, locSchemaPublish)

                Catch ex As Exception
                    If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "Publish Exception: " & ex.Message)
                End Try
            Next
            ' Schema messages are formatted once for the whole pass, grouped by schema key,
            ' after every plain message has been sent.
            If locSchemaPublish IsNot Nothing AndAlso locSchemaPublish.Count > 0 Then
                PublishSchemaTopics(locSchemaPublish)
            End If

            ' Group first messages held since before, after the values sent this pass
            If m_GroupFirstCount > 0 Then SendGroupFirstMessages()

            ' Only a publish pass which sent messages is recorded, so the idle timer elapses do not weigh the histograms down
            If m_ValuesSent > LocSent Then
                s_PublishPassMs.Record(Stopwatch.GetElapsedTime(LocPass).TotalMilliseconds)
                s_PublishPassMessages.Record(m_ValuesSent - LocSent)
            End If

            ' The limit on the pending messages of each client
            UpdatePendingLimit()

            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Values Sent: " & m_ValuesSent.ToString)

        Catch ex As Exception
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "*** Publish Routine Exception: " & ex.Message)
        End Try
        ' The flag is cleared after a failed pass too, so later passes still run.
        m_InPublishTimer = False
    End Sub

    ''' <summary>
    ''' m_pubTag and m_pubSb are reused for every value, so the string is taken before the next
    ''' value overwrites them.
    ''' </summary>
    Private Function SerializePublishTagReusable() As String
        ' Serializes m_pubTag into the reused StringBuilder
        m_pubSb.Length = 0
        Using localWriter As New IO.StringWriter(m_pubSb)
            Using json_writer As New JsonTextWriter(localWriter)
                json_writer.Formatting = m_pubSerializer.Formatting
                m_pubSerializer.Serialize(json_writer, m_pubTag)
            End Using
        End Using
        Return m_pubSb.ToString
    End Function

    ''' <summary>
    ''' The bracket test runs first, so plain strings are not parsed. A string that fails to
    ''' parse is sent wrapped, like any other value.
    ''' </summary>
    Private Shared Function IsValidJson(strInput As String) As Boolean
        Try
            If strInput Is Nothing Then
                Return False
            End If

            strInput = strInput.Trim()

            If (strInput.StartsWith("{") AndAlso strInput.EndsWith("}")) OrElse 'For object
               (strInput.StartsWith("[") AndAlso strInput.EndsWith("]")) Then 'For array

                Try
                    JToken.Parse(strInput)
                    Return True
                Catch jex As JsonReaderException
                    Console.WriteLine(jex.Message)
                    Return False
                Catch ex As Exception
                    Console.WriteLine(ex.ToString())
                    Return False
                End Try

            Else
                Return False
            End If
        Catch ex As Exception
        End Try

    End Function

    '**********************************************************************
    ' Message Schema topics. A tag is written, in the format of a Message
    ' Schema, on the schema topic under the tag's topic. The payload is
    ' kept in the broker, as retained. The schema topic is never written
    ' to by clients.
    '**********************************************************************

    ' Reads a topic name under which a Message Schema topic is published, the schema
    ' topic key being its last level. A topic of a tag or an alias is not a Message Schema topic.
    Private Function ParseSchemaTopic(localTopic As String) As SchemaTopic
        ' Example: Area/Pump1.Value/myschema gives the tag topic Area/Pump1.Value and the
        ' schema key myschema.
        If String.IsNullOrEmpty(localTopic) Then Return Nothing
        ' A topic with no slash, a slash in first place, or a trailing slash leaves no tag
        ' topic or no key.
        Dim localLastSlash As Integer = localTopic.LastIndexOf("/"c)
        ' A Message Schema Topic needs a tag topic above it.
        If localLastSlash < 1 OrElse localLastSlash = localTopic.Length - 1 Then Return Nothing
        ' Wildcard filters are not schema topics.
        If localTopic.IndexOf("#"c) >= 0 OrElse localTopic.IndexOf("+"c) >= 0 Then Return Nothing

        Dim localTagTopic As String = localTopic.Substring(0, localLastSlash)
        Dim localTagName As String = localTagTopic
        If MQTTBrokerTopicAliases.Count > 0 Then
            SyncLock MQTTBrokerTopicAliases
                ' The topic of an aliased tag serves the tag, not a schema.
                If MQTTBrokerTopicAliases.ContainsKey(localTopic) Then Return Nothing
                If MQTTBrokerTopicAliases.ContainsKey(localTagTopic) Then
                    localTagName = MQTTBrokerTopicAliases(localTagTopic)
                End If
            End SyncLock
        End If
        ' A last level holding a tag's variable, like Tag.Value, is the topic of that tag.
        Dim localLastPeriod As Integer = localTopic.LastIndexOf("."c)
        ' Example: Area/Pump1.Value is the topic of the tag Area/Pump1 when that tag exists,
        ' so its last level is not read as a schema key.
        If localLastPeriod > localLastSlash AndAlso Tags_TagExists(localTopic.Substring(0, localLastPeriod)) Then
            Return Nothing
        End If
        ' ValueOnly is reserved by OAS.

        If localTagName.EndsWith(".ValueOnly") Then Return Nothing

        ' The key is trimmed and lowered, so /JSON and /json share one key.
        Dim localLevel As String = localTopic.Substring(localLastSlash + 1).Trim().ToLowerInvariant()
        If localLevel = "" Then Return Nothing

        Return New SchemaTopic(localTopic, localTagTopic, localTagName, localLevel)

    End Function

    ' Registers a schema topic a client subscribed to
    Private Sub RegisterSchemaTopic(localSchemaTopic As SchemaTopic)
        SyncLock m_SchemaTopics
            ' Only the first registration of a topic name adds it and asks for a read. Later
            ' subscribers to the same topic get its last message instead.
            If m_SchemaTopicNames.Add(localSchemaTopic.Topic) Then
                Dim localList As List(Of SchemaTopic) = Nothing
                If m_SchemaTopics.TryGetValue(localSchemaTopic.TagName, localList) = False Then
                    localList = New List(Of SchemaTopic)
                    m_SchemaTopics.Add(localSchemaTopic.TagName, localList)
                End If
                localList.Add(localSchemaTopic)
                ' The message is worked out by the next timer interval,
                ' rather than waiting for a value change.
                m_SchemaTagsToRefresh.Add(localSchemaTopic.TagName)
            End If
        End SyncLock
        ' A schema that cannot be served is logged, nothing is published to its topics.
        Dim localFormat As SchemaFormat = GetSchemaFormat(localSchemaTopic.SchemaKey, True)
        ' The problem is logged on every subscription, not only the first.
        If localFormat.Problem <> "" Then
            LogSchemaTopic(True, "Nothing is published to " & localSchemaTopic.Topic & " - " & localFormat.Problem)
        End If
    End Sub

    ' Whether a write to a topic is ignored as the write of a Message Schema topic.
    ' The tag topic under it is returned for the log.
    Private Function IsSchemaTopicForWrite(localTopic As String, ByRef tagTopic As String) As Boolean
        Dim localSchemaTopic As SchemaTopic = ParseSchemaTopic(localTopic)
        If localSchemaTopic Is Nothing Then Return False
        tagTopic = localSchemaTopic.TagTopic
        SyncLock m_SchemaTopics
            ' A registered schema topic is always read-only.
            If m_SchemaTopicNames.Contains(localTopic) Then Return True
        End SyncLock
        ' An unregistered topic is also read-only when its last level names a usable schema,
        ' so a write there is refused even before anyone subscribes. inUse is False, so this
        ' lookup does not grow the cache past its limit of unused formats.
        Return GetSchemaFormat(localSchemaTopic.SchemaKey, False).Problem = ""
    End Function

    ' The schema format of a schema topic key, loaded and kept in m_SchemaFormats. A format
    ' not in use is kept only while fewer than SchemaFormatsUnusedLimit are held.
    Private Function GetSchemaFormat(localSchemaKey As String, inUse As Boolean) As SchemaFormat
        SyncLock m_SchemaFormats
            Dim localFormat As SchemaFormat = Nothing
            If m_SchemaFormats.TryGetValue(localSchemaKey, localFormat) Then
                Return localFormat
            End If
            localFormat = LoadSchemaFormat(localSchemaKey)
            ' A format in use is always kept. One looked up only for a write check is kept
            ' while fewer than 256 are held, and is loaded again on each lookup after that.
            If inUse OrElse m_SchemaFormats.Count < SchemaFormatsUnusedLimit Then
                m_SchemaFormats.Add(localSchemaKey, localFormat)
            End If
            Return localFormat
        End SyncLock
    End Function

    Private Shared Function LoadSchemaFormat(localSchemaKey As String) As SchemaFormat
        Dim localResult As New SchemaFormat
        ' Set only in the Default branch, so the group problem set there is not overwritten by
        ' the schema problem at the end.
        Dim localBuiltInDefault As Boolean = False
        Try
            Dim localEntry As MessageSchemaLibrary.Entry = MessageSchemaLibrary.GetEntryForTopic(localSchemaKey)
            If localEntry Is Nothing Then
                localResult.Problem = "there is no Message Schema named '" & localSchemaKey & "'."
            ElseIf localEntry.BuiltIn AndAlso localEntry.Name = "Default" Then
                ' The default schema as a schema topic repeats what the topic of the tag gives.
                localResult.Problem = "the Default schema is not served as a schema topic. The tag's own topic carries the default payload."
                localResult.Name = localEntry.Name
                localResult.Schema = localEntry.Schema
                localResult.Mappings = localEntry.Mappings
                localResult.ManyTags = localEntry.ManyTags
                localBuiltInDefault = True
                ' The default schema may still serve group topics when it holds many tags
                If localEntry.ErrorText <> "" Then
                    localResult.GroupProblem = "the Default schema is not valid: " & localEntry.ErrorText
                ElseIf localEntry.ManyTags = False Then
                    localResult.GroupProblem = localResult.Problem
                End If
            ElseIf localEntry.ErrorText <> "" Then
                localResult.Problem = "Message Schema '" & localEntry.Name & "' is not valid: " & localEntry.ErrorText
            Else
                localResult.Name = localEntry.Name
                localResult.Schema = localEntry.Schema
                localResult.Mappings = localEntry.Mappings
                localResult.ManyTags = localEntry.ManyTags
            End If
        Catch ex As Exception
            localResult.Problem = "Message Schema '" & localSchemaKey & "' could not be read: " & ex.Message
            localBuiltInDefault = False
        End Try
        ' A schema which cannot serve schema topics cannot serve group topics either
        If localBuiltInDefault = False Then localResult.GroupProblem = localResult.Problem
        Return localResult
    End Function

    ' The held schema formats are loaded again when the library changed, or at least once in a while
    Private Sub RefreshSchemaFormats()
        Dim localChangeCount As Integer = MessageSchemaLibrary.ChangeCount
        Dim localTicks As Long = Environment.TickCount64
        ' Reloads when the library's change count has moved, or every 10 seconds.
        If localChangeCount = m_SchemaLibraryChangeCount AndAlso
           localTicks - m_SchemaLibraryCheckedTicks < SchemaLibraryRecheckMs Then
            Exit Sub
        End If
        m_SchemaLibraryChangeCount = localChangeCount
        m_SchemaLibraryCheckedTicks = localTicks
        ' First the Message Schema topics in use, grouped by their schema topic keys
        Dim localTopicKeys As New Dictionary(Of String, List(Of SchemaTopic))
        SyncLock m_SchemaTopics
            For Each localList As List(Of SchemaTopic) In m_SchemaTopics.Values
                For Each localSchemaTopic As SchemaTopic In localList
                    Dim localGroupList As List(Of SchemaTopic) = Nothing
                    If localTopicKeys.TryGetValue(localSchemaTopic.SchemaKey, localGroupList) = False Then
                        localGroupList = New List(Of SchemaTopic)
                        localTopicKeys.Add(localSchemaTopic.SchemaKey, localGroupList)
                    End If
                    localGroupList.Add(localSchemaTopic)
                Next
            Next
        End SyncLock
        ' Also the schema keys of the group filters and their group topics
        Dim LocGroupKeys As HashSet(Of String) = Nothing
        If m_GroupFilterCount > 0 Then
            LocGroupKeys = New HashSet(Of String)(StringComparer.Ordinal)
            SyncLock m_GroupFilters
                For Each localFilter As GroupFilter In m_GroupFilters.Values
                    If localFilter.SchemaKey <> "" Then LocGroupKeys.Add(localFilter.SchemaKey)
                Next
            End SyncLock
            ' A group key with no schema topic still gets an entry, so its format is kept and
            ' checked again.
            For Each LocKey As String In LocGroupKeys
                If localTopicKeys.ContainsKey(LocKey) = False Then
                    localTopicKeys.Add(LocKey, New List(Of SchemaTopic))
                End If
            Next
            ' Group topics are added to their key's list, so a changed schema causes their
            ' tags to be read again too.
            For Each LocTopics As List(Of SchemaTopic) In m_GroupTopics.Values
                For Each LocTopic As SchemaTopic In LocTopics
                    Dim LocMessageList As List(Of SchemaTopic) = Nothing
                    If LocTopic.SchemaKey <> "" AndAlso localTopicKeys.TryGetValue(LocTopic.SchemaKey, LocMessageList) Then
                        LocMessageList.Add(LocTopic)
                    End If
                Next
            Next
        End If

        Dim localRebound As New List(Of String)   ' tags which need a read again
        Dim localProblems As New List(Of String)  ' schema keys whose schema topics cannot be published
        Dim localFaults As New List(Of String)    ' schema keys whose schema topics are published again
        Dim localManyTagsChanged As Boolean = False ' a schema changed whether it holds many tags
        Dim localGroupProblems As New List(Of String) ' schema keys whose group topics cannot be published
        Dim localGroupFaults As New List(Of String)   ' schema keys whose group topics are published again
        SyncLock m_SchemaFormats
            ' Formats no longer in use are dropped
            For Each localSchemaKey As String In New List(Of String)(m_SchemaFormats.Keys)
                ' Formats cached only for write checks are also dropped here.
                If localTopicKeys.ContainsKey(localSchemaKey) = False Then
                    m_SchemaFormats.Remove(localSchemaKey)
                End If
            Next
            For Each localKeyEntry As KeyValuePair(Of String, List(Of SchemaTopic)) In localTopicKeys
                Dim localOldFormat As SchemaFormat = Nothing
                m_SchemaFormats.TryGetValue(localKeyEntry.Key, localOldFormat)
                Dim localNewFormat As SchemaFormat = LoadSchemaFormat(localKeyEntry.Key)
                m_SchemaFormats(localKeyEntry.Key) = localNewFormat
                ' Whether the key serves group filters, and whether it serves tag schema topics
                Dim localGroupKey As Boolean = (LocGroupKeys IsNot Nothing AndAlso LocGroupKeys.Contains(localKeyEntry.Key))
                ' A key used by no group filter serves schema topics only. A group key serves
                ' schema topics as well when one of its topics is not a group topic.
                Dim localTopicForSchema As Boolean = (localGroupKey = False)
                If localGroupKey Then
                    For Each LocTopic As SchemaTopic In localKeyEntry.Value
                        If LocTopic.IsGroup = False Then
                            localTopicForSchema = True
                            Exit For
                        End If
                    Next
                End If
                If localTopicForSchema Then
                    Dim localPreviouslyPublished As Boolean = (localOldFormat IsNot Nothing AndAlso localOldFormat.Problem = "")
                    If localNewFormat.Problem <> "" Then
                        ' The schema cannot be published, nothing is published to any of its schema topics
                        If localOldFormat Is Nothing OrElse localOldFormat.Problem <> localNewFormat.Problem Then
                            localProblems.Add("Schema topics ending /" & localKeyEntry.Key & " are not published - " & localNewFormat.Problem)
                        End If
                    ElseIf Not localPreviouslyPublished OrElse
                            localOldFormat.Schema <> localNewFormat.Schema OrElse
                            localOldFormat.Mappings <> localNewFormat.Mappings Then
                        ' New or changed, the tags in the topics are read again
                        If localPreviouslyPublished = False Then
                            ' A key that starts being published is logged once.
                            localFaults.Add("Schema topics ending /" & localKeyEntry.Key & " are published.")
                        End If
                        For Each localSchemaTopic As SchemaTopic In localKeyEntry.Value
                            If localSchemaTopic.IsGroup = False Then localRebound.Add(localSchemaTopic.TagName)
                        Next
                    End If
                End If
                ' The group topics of the key
                If localGroupKey Then
                    ' A change in ManyTags switches the group topics between one per tag and
                    ' one per group, so they are resolved again at once.
                    If localOldFormat IsNot Nothing AndAlso localOldFormat.ManyTags <> localNewFormat.ManyTags Then
                        ' the group topics change shape, they are resolved again
                        localManyTagsChanged = True
                    End If
                    ' The same rule as for schema topics, judged on GroupProblem.
                    Dim localGroupPublished As Boolean = (localOldFormat IsNot Nothing AndAlso localOldFormat.GroupProblem = "")
                    If localNewFormat.GroupProblem <> "" Then
                        If localOldFormat Is Nothing OrElse localOldFormat.GroupProblem <> localNewFormat.GroupProblem Then
                            localGroupProblems.Add("Group topics under $schema/" & localKeyEntry.Key & "/ are not published - " & localNewFormat.GroupProblem)
                        End If
                    ElseIf Not localGroupPublished OrElse
                            localOldFormat.Schema <> localNewFormat.Schema OrElse
                            localOldFormat.Mappings <> localNewFormat.Mappings Then
                        If localGroupPublished = False Then
                            localGroupFaults.Add("Group topics under $schema/" & localKeyEntry.Key & "/ are published.")
                        End If
                        For Each localSchemaTopic As SchemaTopic In localKeyEntry.Value
                            If localSchemaTopic.IsGroup Then localRebound.Add(localSchemaTopic.TagName)
                        Next
                    End If
                End If
            Next
        End SyncLock

        ' The tags of new or changed schema topics are read again
        If localRebound.Count > 0 Then
            SyncLock m_SchemaTopics
                For Each localTagName As String In localRebound
                    m_SchemaTagsToRefresh.Add(localTagName)
                Next
            End SyncLock
        End If

        ' The group topics are made again at the next resolve
        If localManyTagsChanged Then
            SyncLock m_GroupFilters
                m_GroupResolveNow = True
            End SyncLock
        End If

        ' Schema topic problems
        For Each localMessage As String In localProblems
            LogSchemaTopic(True, localMessage)
        Next
        ' Schema topics published again
        For Each localMessage As String In localFaults
            LogSchemaTopic(False, localMessage)
        Next
        ' Group topic problems
        For Each localMessage As String In localGroupProblems
            LogGroupTopic(True, localMessage)
        Next
        ' Group topics published again
        For Each localMessage As String In localGroupFaults
            LogGroupTopic(False, localMessage)
        Next
    End Sub

    ' Adds to target the monitored tags of schema topics that need a read, each once.
    Private Sub TakeSchemaTagsToRefresh(target As List(Of String))
        If m_SchemaTagsToRefresh.Count = 0 Then Exit Sub
        Dim localNames() As String
        SyncLock m_SchemaTopics
            ReDim localNames(m_SchemaTagsToRefresh.Count - 1)
            m_SchemaTagsToRefresh.CopyTo(localNames)
            m_SchemaTagsToRefresh.Clear()
        End SyncLock
        ' Seeded with target, so a tag already in the list is not added twice.
        Dim localInTarget As New HashSet(Of String)(target)
        SyncLock m_MonitoredTags
            For Each localTagName As String In localNames
                ' A tag that is not monitored yet is dropped from the request here.
                If m_MonitoredTags.ContainsKey(localTagName) AndAlso localInTarget.Add(localTagName) Then
                    target.Add(localTagName)
                End If
            Next
        End SyncLock
    End Sub

    ' Adds every schema topic message the tag of localItem is written to.
    Private Sub CollectSchemaTopics(localItem As ClassClientTagData, pending As List(Of SchemaPublish))
        SyncLock m_SchemaTopics
            Dim localList As List(Of SchemaTopic) = Nothing
            If m_SchemaTopics.TryGetValue(localItem.TagName, localList) = False Then Exit Sub
            For Each localSchemaTopic As SchemaTopic In localList
                pending.Add(New SchemaPublish With {.Topic = localSchemaTopic, .Data = localItem})
            Next
        End SyncLock
    End Sub

    ' Formats all the values just sent and publishes the messages into the broker,
    ' with retain as the messages hold the last values of the tags.
    Private Sub PublishSchemaTopics(pending As List(Of SchemaPublish))
        Try
            Dim localGroups As New Dictionary(Of String, List(Of SchemaPublish))
            For Each localItem As SchemaPublish In pending
                Dim localGroup As List(Of SchemaPublish) = Nothing
                If localGroups.TryGetValue(localItem.Topic.SchemaKey, localGroup) = False Then
                    localGroup = New List(Of SchemaPublish)
                    localGroups.Add(localItem.Topic.SchemaKey, localGroup)
                End If
                localGroup.Add(localItem)
            Next

            For Each localKeyEntry As KeyValuePair(Of String, List(Of SchemaPublish)) In localGroups
                ' The format is taken again, for any schema changed since the values were sent
                Dim localFormat As SchemaFormat = GetSchemaFormat(localKeyEntry.Key, True)

                ' The schema topic messages of a format which can be published
                Dim localOutput As New List(Of SchemaPublish)(localKeyEntry.Value.Count)
                ' The group message topics, each published as one group of tags
                Dim localManyGroups As Dictionary(Of String, List(Of SchemaPublish)) = Nothing
                For Each LocPend As SchemaPublish In localKeyEntry.Value
                    If LocPend.Topic.IsGroupMessage Then
                        ' A group message topic is sent only by a many-tag format with no
                        ' group problem. Its tags are gathered per topic into one set of
                        ' messages.
                        If localFormat.GroupProblem = "" AndAlso localFormat.ManyTags Then
                            If localManyGroups Is Nothing Then
                                localManyGroups = New Dictionary(Of String, List(Of SchemaPublish))(StringComparer.Ordinal)
                            End If
                            Dim LocManyGroup As List(Of SchemaPublish) = Nothing
                            If localManyGroups.TryGetValue(LocPend.Topic.Topic, LocManyGroup) = False Then
                                LocManyGroup = New List(Of SchemaPublish)
                                localManyGroups.Add(LocPend.Topic.Topic, LocManyGroup)
                            End If
                            LocManyGroup.Add(LocPend)
                        End If
                    ElseIf LocPend.Topic.IsGroup Then
                        ' A group topic of a single tag just publishes the tag's own message
                        If localFormat.GroupProblem = "" AndAlso localFormat.ManyTags = False Then
                            localOutput.Add(LocPend)
                        End If
                    ElseIf localFormat.Problem = "" Then
                        localOutput.Add(LocPend)
                    End If
                Next

                ' Created once and reused.
                If m_SchemaFormatter Is Nothing Then
                    m_SchemaFormatter = ClassDriverInterfaceRuntime.CreateSchemaFormatter("MQTT Broker")
                End If

                ' The messages of each group message topic
                If localManyGroups IsNot Nothing Then
                    For Each LocManyGroup As KeyValuePair(Of String, List(Of SchemaPublish)) In localManyGroups
                        Dim LocManyData As New List(Of ClassClientTagData)(LocManyGroup.Value.Count)
                        For Each LocPend As SchemaPublish In LocManyGroup.Value
                            LocManyData.Add(LocPend.Data)
                        Next
                        PublishGroupMessages(LocManyGroup.Key, LocManyData, localFormat)
                    Next
                End If

                If localOutput.Count = 0 Then Continue For

                ' One value per schema topic message, all messages formatted together
                Dim localTagData As New List(Of Object)(localOutput.Count)
                For Each localPend As SchemaPublish In localOutput
                    localTagData.Add(New ClassKafkaPublishTagData(localPend.Data, localPend.Data.TagName, localPend.Topic.Topic))
                Next
                ' The formatter returns one message per value, in the order given. The index
                ' ties each message back to its topic.
                Dim localMessages() As String = m_SchemaFormatter.FormatSchemaRecords(localTagData, localFormat.Schema, localFormat.Mappings)

                ' A format which cannot be published at all gives no messages.
                If localMessages Is Nothing OrElse localMessages.Length <> localTagData.Count Then Continue For

                For LoopCounter As Integer = 0 To localMessages.Length - 1
                    ' A value the schema could not format gives no message.
                    If localMessages(LoopCounter) Is Nothing Then Continue For
                    PublishSchemaTopic(localOutput(LoopCounter).Topic.Topic, localMessages(LoopCounter), localOutput(LoopCounter).Topic.TagName)
                    m_ValuesSent += 1
                Next
            Next
        Catch ex As Exception
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "*** MQTT Schema Topic Publish Exception: " & ex.Message)
        End Try
    End Sub

    Private Sub PublishSchemaTopic(localTopic As String, localPayload As String, localReadTag As String)
        Dim localMessage As MqttApplicationMessage = New MqttApplicationMessageBuilder().
            WithTopic(localTopic).
            WithPayload(localPayload).
            Build()
        localMessage.Retain = Not OASMQTTBrokerDisableRetain
        ' The read right of the tag decides whether the message may be sent
        SendToBroker(localMessage, localReadTag)
        If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Publish - Topic - " & localTopic & " - Payload " & localPayload)
    End Sub

    ' Formats the tags of a group together and returns, message by message, its
    ' payload and the tags in it.
    Private Function BuildGroupMessages(localTopic As String, localData As List(Of ClassClientTagData), localFormat As SchemaFormat) As List(Of KeyValuePair(Of String, String()))
        Dim localMessages As New List(Of KeyValuePair(Of String, String()))
        If localData.Count = 0 Then Return localMessages

        If m_SchemaFormatter Is Nothing Then
            m_SchemaFormatter = ClassDriverInterfaceRuntime.CreateSchemaFormatter("MQTT Broker")
        End If
        Dim localTagData As New List(Of Object)(localData.Count)
        For Each localItem As ClassClientTagData In localData
            localTagData.Add(New ClassKafkaPublishTagData(localItem, localItem.TagName, localTopic))
        Next

        ' With Batched set and MaxTagsPerMessage applied, a large group can give several
        ' messages on the same topic.
        Dim localOptions As New ClassDriverInterfaceRuntime.SchemaMessageOptions With {
            .Batched = True,
            .MaxTagsPerMessage = OASMQTTBrokerGroupMaxTagsPerMessage,
            .Topic = localTopic, .SchemaName = localFormat.Name, .DriverName = "", .TagPositions = s_NoTagPositions}

        Dim localError As String = ""
        For Each localMessage As ClassDriverInterfaceRuntime.SchemaMessage In m_SchemaFormatter.FormatSchemaMessages(localTagData, localFormat.Schema, localFormat.Mappings, localOptions, localError)
            ' An empty message, or one with no tags, is not sent
            If String.IsNullOrEmpty(localMessage.Json) OrElse localMessage.TagIndexes.Count = 0 Then Continue For
            Dim LocMessageTags(localMessage.TagIndexes.Count - 1) As String
            For LocPositionCounter As Integer = 0 To LocMessageTags.Length - 1
                ' TagIndexes point into localData and give the tags of each message for the
                ' read check.
                LocMessageTags(LocPositionCounter) = localData(localMessage.TagIndexes(LocPositionCounter)).TagName
            Next
            localMessages.Add(New KeyValuePair(Of String, String())(localMessage.Json, LocMessageTags))
        Next

        Return localMessages
    End Function

    ' Publishes the group messages of one group topic into the broker, not retained.
    ' Each message is checked by read security against the tags it carries.
    Private Sub PublishGroupMessages(localTopic As String, localData As List(Of ClassClientTagData), localFormat As SchemaFormat)
        For Each LocMessage As KeyValuePair(Of String, String()) In BuildGroupMessages(localTopic, localData, localFormat)
            Dim localMessage As MqttApplicationMessage = New MqttApplicationMessageBuilder().
                WithTopic(localTopic).
                WithPayload(LocMessage.Key).
                Build()
            ' Not retained. A new subscriber gets its group's messages from
            ' SendGroupFirstMessage instead.
            localMessage.Retain = False
            ' readTag is Nothing and the tags go as readTags, so MayBeSent requires every tag
            ' in the message to be readable.
            SendToBroker(localMessage, Nothing, LocMessage.Value)
            m_ValuesSent += 1
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Publish - Topic - " & localTopic & " - " & LocMessage.Value.Length.ToString & " tags - Payload " & LocMessage.Key)
        Next
    End Sub

    Private Shared Sub LogSchemaTopic(isError As Boolean, localMessage As String)
        Call LogSystemError(0, isError, "Service", "MQTT Broker", "Schema Topic", 1, localMessage, False, False, "")
        If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Schema Topic - " & localMessage)
    End Sub

    ''' <summary>
    ''' A group topic holds the messages of the tags of its group, one message
    ''' for every group where the schema format holds many tags, and one
    ''' message for each tag otherwise. Written with /+ as the last level for
    ''' the tags of a group, or ending in a tag, such as $group/Group/Tag.Value.
    ''' </summary>
    Private Shared Function IsGroupTopicPrefix(localTopic As String) As Boolean
        Return localTopic IsNot Nothing AndAlso
            (localTopic.StartsWith(GroupPrefix, StringComparison.Ordinal) OrElse
             localTopic.StartsWith(GroupSchemaPrefix, StringComparison.Ordinal))
    End Function

    ' A group filter can be written with the name of a Message Schema:
    ' $schema/{schema name}/Plant/Line1/+
    Private Function ParseGroupFilter(localTopic As String, ByRef problem As String) As GroupFilter
        ' Returns Nothing with problem Nothing for a topic that is not a group filter, and
        ' Nothing with problem set for a faulty one. Callers tell these two cases apart.
        problem = Nothing
        If Not IsGroupTopicPrefix(localTopic) Then Return Nothing
        If MQTTBrokerTopicAliases.Count > 0 Then
            SyncLock MQTTBrokerTopicAliases
                ' An aliased topic serves its tag, even under a group prefix.
                If MQTTBrokerTopicAliases.ContainsKey(localTopic) Then Return Nothing
            End SyncLock
        End If

        ' A topic naming an existing tag is the topic of that tag
        Dim localLastPeriod As Integer = localTopic.LastIndexOf("."c)
        ' Example: a tag named $group/X makes $group/X.Value its topic, not a group filter.
        If localLastPeriod > 0 AndAlso Tags_TagExists(localTopic.Substring(0, localLastPeriod)) Then
            Return Nothing
        End If

        Dim localPrefix As String = GroupPrefix
        Dim localSchemaKey As String = ""
        Dim localPath As String
        If localTopic.StartsWith(GroupSchemaPrefix, StringComparison.Ordinal) Then
            Dim localSchemaPart As String = localTopic.Substring(GroupSchemaPrefix.Length)
            Dim localSchemaSlash As Integer = localSchemaPart.IndexOf("/"c)
            Dim localSchemaName As String = If(localSchemaSlash < 0, localSchemaPart, localSchemaPart.Substring(0, localSchemaSlash))
            If localSchemaName.Trim() = "" OrElse localSchemaName.IndexOf("+"c) >= 0 OrElse localSchemaName.IndexOf("#"c) >= 0 Then
                problem = "the schema must be named: $schema/[schema name]/[group filter]."
                Return Nothing
            End If
            ' The prefix is rebuilt from the schema's topic name, so Filter is the normal form
            ' the subscription is stored under.
            localSchemaKey = MessageSchemaLibrary.TopicName(localSchemaName)
            localPrefix = GroupSchemaPrefix & localSchemaKey & "/"
            localPath = If(localSchemaSlash < 0, "", localSchemaPart.Substring(localSchemaSlash + 1))
        Else
            localPath = localTopic.Substring(GroupPrefix.Length)
        End If
        If localPath = "" Then
            problem = "nothing follows " & localPrefix & " Write a group filter after it, such as Plant/Line1/+."
            Return Nothing
        End If

        Dim localLevels() As String = localPath.Split("/"c)
        Dim localHasWildcard As Boolean = False
        For localLevelIndex As Integer = 0 To localLevels.Length - 1
            Dim localLevel As String = localLevels(localLevelIndex)
            Dim localLast As Boolean = (localLevelIndex = localLevels.Length - 1)
            If localLevel = "" Then
                problem = "it has an empty level."
                Return Nothing
            End If
            If localLevel = "+" OrElse localLevel = "#" Then
                If localLevel = "#" AndAlso localLast = False Then
                    problem = "# must be the last level."
                    Return Nothing
                End If
                localHasWildcard = True
                Continue For
            End If
            ' + and # are whole levels only. A dot can be in the last level only,
            ' where it names a tag's Value.
            If localLevel.IndexOf("+"c) >= 0 OrElse localLevel.IndexOf("#"c) >= 0 Then
                problem = "+ and # must each be a whole level."
                Return Nothing
            End If
            Dim localDot As Integer = localLevel.IndexOf("."c)
            If localDot >= 0 Then
                If localLast = False Then
                    problem = "every group is a level of its own: Plant/Line1, not Plant.Line1."
                    Return Nothing
                End If
                ' The first period must be the one of the trailing .Value. Pump1.Value passes,
                ' while Pump.1.Value and .Value on its own are refused.
                If localDot = 0 OrElse localDot <> localLevel.Length - GroupTagVariable.Length OrElse
                   Not localLevel.EndsWith(GroupTagVariable, StringComparison.Ordinal) Then
                    problem = "the last level is a group, + or #, or a tag name ending .Value - every group is a level of its own, and only a tag's Value is published on a group topic."
                    Return Nothing
                End If
            End If
        Next

        Return New GroupFilter(localPrefix, localSchemaKey, localLevels, localHasWildcard)

    End Function

    ' Whether a tag path, with . between its groups, matches the levels of a group
    ' filter. A # level matches anything below, a + level matches one group, and
    ' the last level matches the tag (+ or Tag.Value).
    Private Shared Function GroupFilterMatches(localLevels() As String, localTagPath As String) As Boolean
        ' Walks the filter levels along the tag path one group at a time. Example: levels
        ' Plant, + and Pump1.Value against the tag Plant.Line1.Pump1. Plant matches, + takes
        ' Line1, and the last level matches as Pump1 followed by .Value. A # level returns
        ' True at once, so Plant/# matches every tag below Plant.
        Dim localOffset As Integer = 0
        For Counter As Integer = 0 To localLevels.Length - 1
            Dim localLevel As String = localLevels(Counter)
            If localLevel.Length = 1 AndAlso localLevel(0) = "#"c Then Return True
            Dim localWildcard As Boolean = (localLevel.Length = 1 AndAlso localLevel(0) = "+"c)
            Dim localStop As Integer = localTagPath.IndexOf("."c, localOffset)
            Dim localEnd As Integer = If(localStop < 0, localTagPath.Length, localStop)
            Dim localIndex As Integer = localEnd - localOffset
            ' The tag path must end at this level. A further period means the tag sits in a
            ' deeper group than the filter reaches, so the match fails.
            If Counter = localLevels.Length - 1 Then
                ' The last level matches the tag itself, not a group
                If localStop >= 0 Then Return False
                If localWildcard Then Return True
                ' The last filter level must be exactly the tag's own name plus .Value.
                ' Pump1.Value matches Pump1 but not Pump10.
                Return ((localLevel.Length = localIndex + GroupTagVariable.Length) AndAlso
                        (String.CompareOrdinal(localLevel, 0, localTagPath, localOffset, localIndex) = 0) AndAlso
                        (localLevel.EndsWith(GroupTagVariable, StringComparison.Ordinal)))
            End If
            ' A group level before the last level
            If localStop < 0 Then Return False
            If Not localWildcard Then
                If localLevel.Length <> localIndex OrElse String.CompareOrdinal(localLevel, 0, localTagPath, localOffset, localIndex) <> 0 Then Return False
            End If
            localOffset = localStop + 1
        Next
        Return False
    End Function

    ' Whether the group filter levels match the group part of a tag path, the first
    ' groupLength characters, ending at exactly the last group level.
    Private Shared Function GroupLevelsMatch(localLevels() As String, localTagPath As String, groupLength As Integer) As Boolean
        ' Used when one message holds a whole group. Example: the tag Plant.Line1.Pump1 has a
        ' group length of 11, which is Plant.Line1. Levels Plant, Line1 match it, and so do
        ' Plant, +. Plant alone does not, because it stops above the group.
        Dim localOffset As Integer = 0
        For Counter As Integer = 0 To localLevels.Length - 1
            Dim localLevel As String = localLevels(Counter)
            If localLevel.Length = 1 AndAlso localLevel(0) = "#"c Then Return True
            ' The group part ran out while filter levels remain, so the filter names a deeper
            ' group than the tag is in.
            If localOffset > groupLength Then Return False
            ' The search is bounded by groupLength, so the tag's own name after the last
            ' period is never read as a group.
            Dim localStop As Integer = localTagPath.IndexOf("."c, localOffset, groupLength - localOffset)
            If localStop < 0 Then localStop = groupLength
            Dim localIndex As Integer = localStop - localOffset
            If Not (localLevel.Length = 1 AndAlso localLevel(0) = "+"c) Then
                If localLevel.Length <> localIndex Then Return False
                If String.CompareOrdinal(localLevel, 0, localTagPath, localOffset, localIndex) <> 0 Then Return False
            End If
            localOffset = localStop + 1
        Next
        ' The filter ends at the last group level, not at a sub group
        Return (localOffset > groupLength)
    End Function

    ' The length of the group part of a tag path, or -1 when the tag is in no group
    ' or its groups hold a character a topic cannot.
    Private Shared Function GroupMessageLength(localTagPath As String) As Integer
        ' Example: Plant.Line1.Pump1 gives 11. Pump1, which has no group, gives -1. A group
        ' part holding /, + or # also gives -1, because it would split or widen the topic.
        Dim localLastPeriod As Integer = localTagPath.LastIndexOf("."c)
        If localLastPeriod <= 0 Then Return -1
        If localTagPath.IndexOfAny(GroupTopicReserved, 0, localLastPeriod) >= 0 Then Return -1
        Return localLastPeriod
    End Function

    ' Whether a message for the client is held, as its group first message is still due.
    Private Function IsHeldForFirstMessage(clientId As String, localTopic As String) As Boolean
        ' Only $schema/ topics can be held. A first request is made only for a many-tag
        ' format, and a format is only found through a schema key.
        If localTopic Is Nothing OrElse Not localTopic.StartsWith(GroupSchemaPrefix, StringComparison.Ordinal) Then Return False
        SyncLock m_GroupFirstRequests
            For Each localRequest As GroupFirstRequest In m_GroupFirstRequests
                If String.Equals(localRequest.ClientId, clientId, StringComparison.Ordinal) AndAlso
                    MqttTopicFilterComparer.Compare(localTopic, localRequest.Filter.Filter) = MqttTopicFilterCompareResult.IsMatch Then
                    Return True
                End If
            Next
        End SyncLock
        Return False
    End Function

    Private Sub AddGroupFirstRequest(clientId As String, localFilter As GroupFilter)
        SyncLock m_GroupFirstRequests
            m_GroupFirstRequests.Add(New GroupFirstRequest(clientId, localFilter))
            ' m_GroupFirstCount mirrors the list size, so the enqueue interceptor can test for
            ' held requests without taking the lock.
            Volatile.Write(m_GroupFirstCount, m_GroupFirstRequests.Count)
        End SyncLock
    End Sub

    ' The request waits for the resolve after the one counted now
    Private Sub GroupFirstRequestHeld(clientId As String, localFilterName As String, localResolveCount As Integer)
        SyncLock m_GroupFirstRequests
            For Each localRequest As GroupFirstRequest In m_GroupFirstRequests
                ' Every unstamped request of this client and filter is stamped. A request
                ' stamped earlier keeps its own count.
                If localRequest.ResolveCount = Integer.MaxValue AndAlso
                        String.Equals(localRequest.ClientId, clientId, StringComparison.Ordinal) AndAlso
                        String.Equals(localRequest.Filter.Filter, localFilterName, StringComparison.Ordinal) Then
                    localRequest.ResolveCount = localResolveCount
                End If
            Next
        End SyncLock
    End Sub

    ' The held first messages of a client, for one filter or all of them, are dropped
    Private Sub RemoveGroupFirstRequests(clientId As String, localFilterName As String)
        ' No lock is taken when nothing is held
        If Volatile.Read(m_GroupFirstCount) = 0 Then Exit Sub
        SyncLock m_GroupFirstRequests
            m_GroupFirstRequests.RemoveAll(Function(localRequest As GroupFirstRequest) As Boolean
                                               Return (String.Equals(localRequest.ClientId, clientId, StringComparison.Ordinal) AndAlso
                                                       (localFilterName Is Nothing OrElse String.Equals(localRequest.Filter.Filter, localFilterName, StringComparison.Ordinal)))
                                           End Function)
            Volatile.Write(m_GroupFirstCount, m_GroupFirstRequests.Count)
        End SyncLock
    End Sub

    Private Sub ReleaseGroupFirstRequest(localRequest As GroupFirstRequest)
        SyncLock m_GroupFirstRequests
            m_GroupFirstRequests.Remove(localRequest)
            Volatile.Write(m_GroupFirstCount, m_GroupFirstRequests.Count)
        End SyncLock
    End Sub

    ' Sends the held group first messages whose tags all have values, or whose wait is over.
    Private Sub SendGroupFirstMessages()

        Dim localRequests() As GroupFirstRequest
        SyncLock m_GroupFirstRequests
            ' Taken as a snapshot, because requests are released inside the loop.
            localRequests = m_GroupFirstRequests.ToArray()
        End SyncLock
        Dim localNow As Long = Environment.TickCount64
        ' m_GroupTopics is replaced when the groups are resolved again
        Dim localTopics As Dictionary(Of String, List(Of SchemaTopic)) = m_GroupTopics

        For Each localRequest As GroupFirstRequest In localRequests
            Try
                Dim localWait As Long = localNow - localRequest.StartedMs
                ' The filter has not been resolved into the groups yet
                If m_GroupResolveCount <= localRequest.ResolveCount Then
                    ' Given up after a long wait
                    If localWait >= SchemaLibraryRecheckMs Then ReleaseGroupFirstRequest(localRequest)
                    Continue For
                End If
                ' The tags needed are worked out again after each resolve
                If localRequest.Needed Is Nothing OrElse localRequest.NeededAt <> m_GroupResolveCount Then
                    localRequest.Needed = GroupMessageTopicsReached(localRequest.Filter, localTopics)
                    localRequest.NeededAt = m_GroupResolveCount
                End If
                ' The first message waits up to 5 seconds for every needed tag to have a
                ' value. After that it goes out with the values that have arrived.
                If localWait < GroupFirstWaitMs AndAlso GroupValuesArrived(localRequest.Needed) = False Then
                    Continue For
                End If
                ' The request is released before sending, so the client's live group messages
                ' stop being held once its first message is on its way.
                ReleaseGroupFirstRequest(localRequest)
                SendGroupFirstMessage(localRequest)
            Catch ex As Exception
                ' A request that fails is released as well, so it cannot go on holding the
                ' client's messages.
                ReleaseGroupFirstRequest(localRequest)
                If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "*** MQTT Group First Message Exception: " & ex.Message)
            End Try
        Next

    End Sub

    ' The group message topics the filter reaches, with the tags each holds
    Private Shared Function GroupMessageTopicsReached(localFilter As GroupFilter, localTopics As Dictionary(Of String, List(Of SchemaTopic))) As Dictionary(Of String, List(Of String))
        Dim localResult As New Dictionary(Of String, List(Of String))(StringComparer.Ordinal)
        For Each localEntry As KeyValuePair(Of String, List(Of SchemaTopic)) In localTopics
            For Each localSchemaTopic As SchemaTopic In localEntry.Value
                If localSchemaTopic.IsGroupMessage AndAlso
                        String.Equals(localSchemaTopic.SchemaKey, localFilter.SchemaKey, StringComparison.Ordinal) AndAlso
                        MqttTopicFilterComparer.Compare(localSchemaTopic.Topic, localFilter.Filter) = MqttTopicFilterCompareResult.IsMatch Then
                    Dim localTags As List(Of String) = Nothing
                    If localResult.TryGetValue(localSchemaTopic.Topic, localTags) = False Then
                        localTags = New List(Of String)
                        localResult.Add(localSchemaTopic.Topic, localTags)
                    End If
                    localTags.Add(localEntry.Key)
                End If
            Next
        Next
        Return localResult
    End Function

    ' Whether every group tag which a first message waits for has had a value arrive
    Private Function GroupValuesArrived(localNeeded As Dictionary(Of String, List(Of String))) As Boolean
        For Each localTags As List(Of String) In localNeeded.Values
            For Each TagName As String In localTags
                ' m_GroupTagValues is used only by the publish pass, its group resolve and
                ' these first messages. All of them run on the publish timer, so it has no
                ' lock.
                If m_GroupTagValues.ContainsKey(TagName) = False Then Return False
            Next
        Next
        Return True
    End Function

    ' Sends a held group first message, with the values of the group tags which have arrived.
    Private Sub SendGroupFirstMessage(localRequest As GroupFirstRequest)
        If MqttServer Is Nothing OrElse localRequest.Needed Is Nothing OrElse localRequest.Needed.Count = 0 Then Exit Sub
        Dim LocFormat As SchemaFormat = GetSchemaFormat(localRequest.Filter.SchemaKey, True)
        ' Only many-tag formats need a first message, because their group messages are not
        ' retained. Single-tag group topics are retained and reach a new subscriber through
        ' DeliverLastMessagesAsync.
        If LocFormat.GroupProblem <> "" OrElse LocFormat.ManyTags = False Then Exit Sub

        ' The group messages are built first, then checked against the user's read right.
        Dim localMessages As New List(Of MqttApplicationMessage)
        Dim localTagNames As New List(Of String())
        For Each LocNeeded As KeyValuePair(Of String, List(Of String)) In localRequest.Needed
            Dim LocData As New List(Of ClassClientTagData)(LocNeeded.Value.Count)
            For Each TagName As String In LocNeeded.Value
                Dim LocItem As ClassClientTagData = Nothing
                If m_GroupTagValues.TryGetValue(TagName, LocItem) Then LocData.Add(LocItem)
            Next
            For Each LocMessage As KeyValuePair(Of String, String()) In BuildGroupMessages(LocNeeded.Key, LocData, LocFormat)
                Dim message As MqttApplicationMessage = New MqttApplicationMessageBuilder().
                    WithTopic(LocNeeded.Key).
                    WithPayload(LocMessage.Key).
                    Build()
                message.Retain = False
                localMessages.Add(message)
                localTagNames.Add(LocMessage.Value)
            Next
        Next
        If localMessages.Count = 0 Then Exit Sub

        ' The group messages which the user may not read are not sent
        RefreshReadEpoch()
        If m_ReadCheckOn Then
            Dim localReadable As New List(Of MqttApplicationMessage)(localMessages.Count)
            For LoopCounter As Integer = 0 To localMessages.Count - 1
                If MayBeSentTags(localRequest.ClientId, localMessages(LoopCounter).Topic, localTagNames(LoopCounter)) Then
                    localReadable.Add(localMessages(LoopCounter))
                End If
            Next
            localMessages = localReadable
            If localMessages.Count = 0 Then Exit Sub
        End If

        ' The group first message is sent to the subscriber's session only
        Dim localSession As MqttSessionStatus = Nothing
        ' Blocks the publish timer thread until the session list is read.
        For Each LocSession As MqttSessionStatus In MqttServer.GetSessionsAsync().GetAwaiter().GetResult()
            If LocSession.Id = localRequest.ClientId Then
                localSession = LocSession
                Exit For
            End If
        Next
        ' A client that has gone in the meantime is sent nothing.
        If localSession Is Nothing Then Exit Sub

        ' The delivery gets room in the client's queue for twice its size.
        If OASMQTTBrokerAutoSizePendingMessages Then
            ' Example: 800 messages ask for 1600 places. The larger request of the last 30
            ' seconds is kept, up to 50000.
            Dim LocRoom As Integer = CInt(Math.Min(50000L, 2L * localMessages.Count))
            m_DeliveryRoom = Math.Max(LocRoom, If(Stopwatch.GetTimestamp() - m_DeliveryRoomTicks < 30 * Stopwatch.Frequency, m_DeliveryRoom, 0))
            m_DeliveryRoomTicks = Stopwatch.GetTimestamp()
            ApplyPendingLimit()
        End If

        For Each LocMessage As MqttApplicationMessage In localMessages
            ' Enqueued into this client's session only, so other subscribers of the filter are
            ' not sent the whole group again.
            localSession.EnqueueApplicationMessageAsync(LocMessage).GetAwaiter().GetResult()
            m_ValuesSent += 1
        Next
        If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Group first messages sent - ClientID - " & localRequest.ClientId & " Topic - " & localRequest.Filter.Filter & " - " & localMessages.Count.ToString & " messages")

    End Sub

    ' The client info of a connected MQTT client, nothing once it is disconnected
    Private Function GetGroupClient(clientId As String) As ClassMQTTClientInfo
        If clientId Is Nothing Then Return Nothing
        SyncLock m_ClientIds
            Dim ClientObj As Object = Nothing
            If m_ClientIds.TryGetValue(clientId, ClientObj) Then
                Return TryCast(ClientObj, ClassMQTTClientInfo)
            End If
        End SyncLock
        Return Nothing
    End Function

    ' A group filter subscription is checked against the read right of every tag it
    ' reaches, and the subscription is given the filter's normal form.
    ' Returns True when the subscription was handled as a group filter.
    Private Function InterceptGroupSubscription(args As InterceptingSubscriptionEventArgs) As Boolean
        Dim LocTopic As String = args.TopicFilter.Topic
        Dim localProblem As String = Nothing

        Dim localFilter As GroupFilter = ParseGroupFilter(LocTopic, localProblem)
        If localFilter Is Nothing Then
            ' A faulty group filter is refused, anything else is not a group filter
            If localProblem IsNot Nothing Then
                args.Response.ReasonCode = MqttSubscribeReasonCode.TopicFilterInvalid
                args.ProcessSubscription = False
                LogGroupTopic(True, "Subscription refused - " & LocTopic & " - " & localProblem & " ClientID - " & args.ClientId)
                Return True
            End If
            Return False
        End If

        Dim localInfo As ClassMQTTClientInfo = GetGroupClient(args.ClientId)
        Dim localSecurities = OASSecurity.Securities
        ' A client that was not validated, or missing security, gets its subscription refused.
        If localInfo Is Nothing OrElse localSecurities Is Nothing Then
            args.Response.ReasonCode = MqttSubscribeReasonCode.NotAuthorized
            args.ProcessSubscription = False
            Return True
        End If

        ' Whether the schema format holds many tags, a group topic then holds
        ' the tags of one group in each message.
        Dim LocFormat As SchemaFormat = Nothing
        ' inUse is False, so a refused subscription does not keep a format cached.
        If localFilter.SchemaKey <> "" Then LocFormat = GetSchemaFormat(localFilter.SchemaKey, False)
        Dim LocManyTags As Boolean = (LocFormat IsNot Nothing AndAlso LocFormat.ManyTags)

        ' The tags this subscription would read
        Dim locGroupTagNames As New List(Of String)
        SyncLock OASTags.m_Tags
            For Each LocTagName As String In OASTags.m_Tags.Keys
                If LocManyTags Then
                    Dim LocTagLength As Integer = GroupMessageLength(LocTagName)
                    If LocTagLength > 0 AndAlso GroupLevelsMatch(localFilter.Levels, LocTagName, LocTagLength) Then
                        locGroupTagNames.Add(LocTagName & GroupTagVariable)
                    End If
                ElseIf GroupFilterMatches(localFilter.Levels, LocTagName) AndAlso
                           LocTagName.IndexOfAny(GroupTopicReserved) < 0 Then
                    locGroupTagNames.Add(LocTagName & GroupTagVariable)
                End If
            Next
        End SyncLock

        ' The user must be able to read every tag the subscription reaches
        If locGroupTagNames.Count > 0 Then
            Dim localNames() As String = locGroupTagNames.ToArray()
            Dim localData() As ClassClientTagDataSource = Nothing
            Dim localRestricted As Boolean = False
            localSecurities.CheckReadTags(localInfo.UserName, localInfo.EncryptedPassword,
                                                    localNames, localData, "", False, False, localRestricted)
            If localRestricted Then
                ' The first tag denied is named in the log
                Dim LocDeniedTagName As String = ""
                ' The denied tag is taken as the first entry that CheckReadTags left empty.
                For LoopCounter As Integer = 0 To localNames.Length - 1
                    If String.IsNullOrEmpty(localNames(LoopCounter)) Then
                        LocDeniedTagName = locGroupTagNames(LoopCounter)
                        Exit For
                    End If
                Next
                args.Response.ReasonCode = MqttSubscribeReasonCode.NotAuthorized
                args.ProcessSubscription = False
                LogGroupReadDenied(args.ClientId, localInfo.UserName, localFilter.Filter, LocDeniedTagName)
                Return True
            End If
        End If

        ' The subscription is given the filter's normal form
        args.TopicFilter.Topic = localFilter.Filter

        Dim localGroupProblem As String = ""
        If LocFormat IsNot Nothing Then localGroupProblem = LocFormat.GroupProblem
        Dim LocGroupLevel As String = localFilter.Levels(localFilter.Levels.Length - 1)
        If localGroupProblem <> "" Then
            ' Nothing is published to a group topic whose schema format cannot serve it
            LogGroupTopic(True, "Nothing is published to " & localFilter.Filter & " - " & localGroupProblem)
        ElseIf LocManyTags Then
            ' The first message is held until the group's tags have their values
            AddGroupFirstRequest(args.ClientId, localFilter)
            If locGroupTagNames.Count = 0 Then
                If LocGroupLevel.EndsWith(GroupTagVariable, StringComparison.Ordinal) Then
                    LogGroupTopic(True, "Nothing is published to " & localFilter.Filter &
                                    " - a schema with a tag array or tag map publishes one message per group. Subscribe to the group, such as Plant/Line1, not to a tag.")
                ElseIf localFilter.HasWildcard Then
                    LogGroupTopic(False, "No tag is under " & localFilter.Filter & " yet. Its topics start when one is added.")
                Else
                    LogGroupTopic(False, "No tag is in group " & String.Join(".", localFilter.Levels) & " yet. Its topic " & localFilter.Filter & " starts when one is added.")
                End If
            End If
        ElseIf locGroupTagNames.Count = 0 Then
            ' A filter which reaches no tag yet is still subscribed
            If localFilter.HasWildcard Then
                LogGroupTopic(False, "No tag is under " & localFilter.Filter & " yet. Its topics start when one is added.")
            ElseIf LocGroupLevel.EndsWith(GroupTagVariable, StringComparison.Ordinal) Then
                Dim localTagPath As String = String.Join(".", localFilter.Levels)
                LogGroupTopic(True, "Nothing is published to " & localFilter.Filter &
                                    " - there is no tag " & localTagPath.Substring(0, localTagPath.Length - GroupTagVariable.Length) &
                                    ". The topic starts when the tag is added.")
            Else
                ' The filter names a group rather than a tag, it would never be published
                LogGroupTopic(True, "Nothing is published to " & localFilter.Filter &
                                    " - it names a group, not a tag. Add /+ for the tags in that group, or /# for those in the groups below it as well.")
            End If
        End If
        Return True

    End Function

    Private Sub GroupFilterSubscribed(clientId As String, localFilter As GroupFilter)
        Dim localInfo As ClassMQTTClientInfo = GetGroupClient(clientId)
        If localInfo Is Nothing Then Exit Sub

        ' The client tags then read with this client's login.
        UseReaderLogin(localInfo)

        Dim LocResolveCount As Integer
        SyncLock m_GroupFilters
            Dim localRegistered As GroupFilter = Nothing
            ' There is one GroupFilter per normal form, shared by every client subscribed to
            ' it.
            If m_GroupFilters.TryGetValue(localFilter.Filter, localRegistered) = False Then
                localRegistered = localFilter
                m_GroupFilters.Add(localFilter.Filter, localFilter)
            End If
            localRegistered.Clients.Add(clientId)
            m_GroupFilterCount = m_GroupFilters.Count
            ' The groups are resolved again at once
            m_GroupResolveNow = True
            ' The count is read under the same lock the filter is added under, so the held
            ' request waits for a resolve that includes the filter.
            LocResolveCount = m_GroupResolveCount
        End SyncLock
        ' The held first message waits for the next resolve
        GroupFirstRequestHeld(clientId, localFilter.Filter, LocResolveCount)

        ' A client which disconnected meanwhile keeps no subscription
        If GetGroupClient(clientId) Is Nothing Then RemoveGroupClient(clientId, Nothing)

        ' The schema format of the filter is held as in use
        If localFilter.SchemaKey <> "" Then GetSchemaFormat(localFilter.SchemaKey, True)

        ' The last messages on the normal form, such as those of single-tag group topics, are
        ' delivered.
        DeliverLastMessagesAsync(clientId, localFilter.Filter)
        If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Subscription - ClientID - " & clientId & " Topic - " & localFilter.Filter)
    End Sub

    ' A group filter which is unsubscribed is taken out of the client's group filters.
    Private Function ClientUnsubscribedTopicAsync(args As ClientUnsubscribedTopicEventArgs) As Task
        Try
            If m_GroupFilterCount = 0 OrElse IsGroupTopicPrefix(args.TopicFilter) = False Then
                Return Task.CompletedTask
            End If
            Dim localProblem As String = Nothing
            Dim localFilter As GroupFilter = ParseGroupFilter(args.TopicFilter, localProblem)
            If localFilter Is Nothing Then
                Return Task.CompletedTask
            End If
            If RemoveGroupClient(args.ClientId, localFilter.Filter) = False Then
                ' The filter was not subscribed to by this client
                Return Task.CompletedTask
            End If

            ' The subscription held under the filter's normal form is removed too
            If String.Equals(localFilter.Filter, args.TopicFilter, StringComparison.Ordinal) = False AndAlso MqttServer IsNot Nothing AndAlso
                    GetGroupClient(args.ClientId) IsNot Nothing Then
                ' When the client wrote a different spelling, the subscription stored under
                ' the normal form is removed too. This call is not awaited.
                MqttServer.UnsubscribeAsync(args.ClientId, New String() {localFilter.Filter})
            End If
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Unsubscribe - ClientID - " & args.ClientId & " Topic - " & localFilter.Filter)
        Catch ex As Exception
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "*** MQTT Unsubscribe Exception: " & ex.Message)
        End Try
        Return Task.CompletedTask
    End Function

    ' Removes the client from one group filter, or from all of them when localFilterName is Nothing.
    Private Function RemoveGroupClient(clientId As String, localFilterName As String) As Boolean
        If clientId Is Nothing Then Return False
        Dim LocRemoved As Boolean = False
        SyncLock m_GroupFilters
            If localFilterName IsNot Nothing Then
                Dim LocFilter As GroupFilter = Nothing
                If m_GroupFilters.TryGetValue(localFilterName, LocFilter) AndAlso
                        LocFilter.Clients.Remove(clientId) Then
                    LocRemoved = True
                    ' A filter is dropped together with its last client.
                    If LocFilter.Clients.Count = 0 Then m_GroupFilters.Remove(localFilterName)
                End If
            Else
                Dim LocWhole As List(Of String) = Nothing
                For Each LocEntry As KeyValuePair(Of String, GroupFilter) In m_GroupFilters
                    If LocEntry.Value.Clients.Remove(clientId) Then
                        LocRemoved = True
                        If LocEntry.Value.Clients.Count = 0 Then
                            If LocWhole Is Nothing Then LocWhole = New List(Of String)
                            LocWhole.Add(LocEntry.Key)
                        End If
                    End If
                Next
                If LocWhole IsNot Nothing Then
                    For Each LocName As String In LocWhole
                        m_GroupFilters.Remove(LocName)
                    Next
                End If
            End If
            If LocRemoved Then
                m_GroupFilterCount = m_GroupFilters.Count
                ' The groups are resolved again
                m_GroupResolveNow = True
            End If
        End SyncLock
        ' Held first requests are dropped too, for one filter or for all of them.
        RemoveGroupFirstRequests(clientId, localFilterName)
        Return LocRemoved

    End Function

    ' Whether a write to a group topic is ignored. A group topic ending in a tag
    ' (such as $group/Group/Tag.Value) returns that tag name for the log.
    Private Function IsGroupTopicForWrite(localTopic As String, ByRef tagName As String) As Boolean
        tagName = Nothing
        Dim localProblem As String = Nothing
        Dim localFilter As GroupFilter = ParseGroupFilter(localTopic, localProblem)
        ' A faulty group filter is still read-only. A group-prefixed topic that is an alias or
        ' a tag's own topic is not.
        If localFilter Is Nothing Then Return (localProblem IsNot Nothing)
        ' Example: $group/Plant/Line1/Pump1.Value names Plant.Line1.Pump1.Value in the log.
        If localFilter.HasWildcard = False AndAlso localFilter.Levels(localFilter.Levels.Length - 1).EndsWith(GroupTagVariable, StringComparison.Ordinal) Then
            tagName = String.Join(".", localFilter.Levels)
        End If
        Return True
    End Function

    ' The group topics are kept up to date with the group filters and the OAS tags.
    Private Sub ResolveGroupTopicsWhenDue()
        Dim localSetCount As Integer = OASTags.m_TagSetChangeCount
        Dim localNow As Long = Environment.TickCount64
        ' A changed filter is resolved quickly, a change of the tags less often.
        If m_GroupResolveNow Then
            If localNow - m_GroupResolvedTicks < GroupResolveNowMs Then Exit Sub
        ElseIf Not m_GroupResolveSoon AndAlso localSetCount = m_GroupTagSetCount OrElse
                localNow - m_GroupResolvedTicks < GroupResolveSoonMs Then
            Exit Sub
        End If
        m_GroupResolvedTicks = localNow
        m_GroupTagSetCount = localSetCount
        m_GroupResolveSoon = False

        ' The group filters, and whether each one's schema format holds many tags
        Dim LocFilters() As GroupFilter
        Dim LocManyTags() As Boolean
        SyncLock m_GroupFilters
            ' m_GroupResolveNow is cleared under the same lock the filters are copied under. A
            ' filter added after the copy sets the flag again and gets a resolve of its own.
            m_GroupResolveNow = False
            ReDim LocFilters(m_GroupFilters.Count - 1)
            m_GroupFilters.Values.CopyTo(LocFilters, 0)
            ' The resolve count rises under the filter lock. A first request stamped with an
            ' earlier count is therefore released only by a resolve whose copy includes its
            ' filter.
            m_GroupResolveCount += 1
        End SyncLock

        ReDim LocManyTags(LocFilters.Length - 1)
        For LoopCounter As Integer = 0 To LocFilters.Length - 1
            ' A format that holds many tags puts a group's tags in one message. Its filters
            ' are therefore matched on the group part of the tag name, not on the tag.
            LocManyTags(LoopCounter) = (LocFilters(LoopCounter).SchemaKey <> "" AndAlso
                GetSchemaFormat(LocFilters(LoopCounter).SchemaKey, True).ManyTags)
        Next

        Dim localTopics As New Dictionary(Of String, List(Of SchemaTopic))(StringComparer.Ordinal)
        Dim localNames As New HashSet(Of String)(StringComparer.Ordinal)

        If LocFilters.Length > 0 Then

            Dim LocTagNames() As String
            SyncLock OASTags.m_Tags
                ReDim LocTagNames(OASTags.m_Tags.Count - 1)
                OASTags.m_Tags.Keys.CopyTo(LocTagNames, 0)
            End SyncLock

            For Each TagNamekey As String In LocTagNames

                Dim localTagTopics As List(Of SchemaTopic) = Nothing
                Dim localTagKey As String = Nothing
                Dim localValueTopic As String = Nothing
                Dim localMessageTopic As String = Nothing

                ' -2 means the group length has not been worked out for this tag yet, and -1
                ' means the tag is in no usable group. The length is computed at most once per
                ' tag, and only when a many-tag filter needs it.
                Dim locGroupTagLength As Integer = -2

                For LoopCounter As Integer = 0 To LocFilters.Length - 1

                    Dim localFilter As GroupFilter = LocFilters(LoopCounter)
                    If LocManyTags(LoopCounter) Then
                        ' The group part of the tag is matched
                        If locGroupTagLength = -2 Then locGroupTagLength = GroupMessageLength(TagNamekey)
                        If locGroupTagLength < 0 Then Continue For
                        If GroupLevelsMatch(localFilter.Levels, TagNamekey, locGroupTagLength) = False Then
                            Continue For
                        End If
                    ElseIf GroupFilterMatches(localFilter.Levels, TagNamekey) = False OrElse
                            TagNamekey.IndexOfAny(GroupTopicReserved) >= 0 Then
                        Continue For
                    End If

                    If localTagTopics Is Nothing Then
                        localTagTopics = New List(Of SchemaTopic)(1)
                        ' The key is the tag name plus .Value, the name the client tags
                        ' deliver values under. This lets the publish pass look the topics up
                        ' by LocItem.TagName.
                        localTagKey = TagNamekey & GroupTagVariable
                        localTopics.Add(localTagKey, localTagTopics)
                    End If

                    ' One group topic per schema key for each tag
                    Dim LocAdded As Boolean = False
                    ' A tag reached by several filters with the same schema key still gets one
                    ' topic for that key, so its message is not sent twice.
                    For Each LocTopic As SchemaTopic In localTagTopics
                        If String.Equals(LocTopic.SchemaKey, localFilter.SchemaKey, StringComparison.Ordinal) Then
                            LocAdded = True
                            Exit For
                        End If
                    Next
                    If LocAdded = False Then
                        Dim LocTopicName As String
                        If LocManyTags(LoopCounter) Then
                            If localMessageTopic Is Nothing Then
                                ' Example: Plant.Line1.Pump1 gives the message topic
                                ' Plant/Line1. With the $group/ or $schema/{key}/ prefix in
                                ' front, every tag of the group shares that one topic.
                                localMessageTopic = TagNamekey.Substring(0, locGroupTagLength).Replace("."c, "/"c)
                            End If
                            LocTopicName = localFilter.Prefix & localMessageTopic
                        Else
                            If localValueTopic Is Nothing Then
                                ' Example: Plant.Line1.Pump1 gives Plant/Line1/Pump1.Value,
                                ' one topic per tag.
                                localValueTopic = TagNamekey.Replace("."c, "/"c) & GroupTagVariable
                            End If
                            LocTopicName = localFilter.Prefix & localValueTopic
                        End If
                        localTagTopics.Add(New SchemaTopic(LocTopicName, localTagKey, localTagKey, localFilter.SchemaKey, True, LocManyTags(LoopCounter)))
                        localNames.Add(LocTopicName)
                    End If
                Next
            Next

        End If

        ' The tags of the group topics which are not monitored yet, and the tags
        ' with a group topic that is new
        Dim localAddTags As New List(Of String)
        Dim localNeedMeta As New List(Of String)
        If localTopics.Count > 0 Then
            SyncLock m_MonitoredTags
                For Each localTagName As String In localTopics.Keys
                    If m_MonitoredTags.ContainsKey(localTagName) = False Then
                        localAddTags.Add(localTagName)
                    End If
                Next
            End SyncLock
            ' The new topics are compared with the previous m_GroupTopics. A tag whose topic
            ' is new is queued for a read, so the new topic gets a message without waiting for
            ' the value to change.
            Dim localFormatTopics = m_GroupTopics
            For Each LocEntry As KeyValuePair(Of String, List(Of SchemaTopic)) In localTopics
                Dim localFormatGroups As List(Of SchemaTopic) = Nothing
                localFormatTopics.TryGetValue(LocEntry.Key, localFormatGroups)
                For Each LocTopic As SchemaTopic In LocEntry.Value
                    Dim localTopicSame As Boolean = False
                    If localFormatGroups IsNot Nothing Then
                        For Each LocSame As SchemaTopic In localFormatGroups
                            If String.Equals(LocSame.Topic, LocTopic.Topic, StringComparison.Ordinal) Then
                                localTopicSame = True
                                Exit For
                            End If
                        Next
                    End If
                    If localTopicSame = False Then
                        localNeedMeta.Add(LocEntry.Key)
                        ' One entry per tag is enough to queue its read.
                        Exit For
                    End If
                Next
            Next
        End If

        ' The values of tags no longer on any group message topic are dropped.
        If m_GroupTagValues.Count > 0 Then
            Dim localRemove As List(Of String) = Nothing
            For Each tagName As String In m_GroupTagValues.Keys
                Dim localOldList As List(Of SchemaTopic) = Nothing
                Dim localStillCovered As Boolean = False
                If localTopics.TryGetValue(tagName, localOldList) Then
                    For Each LocOld As SchemaTopic In localOldList
                        If LocOld.IsGroupMessage Then
                            localStillCovered = True
                            Exit For
                        End If
                    Next
                End If
                If localStillCovered = False Then
                    If localRemove Is Nothing Then localRemove = New List(Of String)
                    localRemove.Add(tagName)
                End If
            Next
            If localRemove IsNot Nothing Then
                For Each tagName As String In localRemove
                    m_GroupTagValues.Remove(tagName)
                Next
            End If
        End If

        ' The last messages of group topics which no longer exist are dropped
        Dim localRemoveTopics As List(Of String) = Nothing
        ' Last messages of group topics that no longer exist are dropped, and
        ' m_LastMessagesStored is lowered for each one that held a message. A later subscriber
        ' is then not sent a value from a topic that is gone.
        For Each localOldName As String In m_GroupTopicNames
            If localNames.Contains(localOldName) = False Then
                If localRemoveTopics Is Nothing Then localRemoveTopics = New List(Of String)
                localRemoveTopics.Add(localOldName)
            End If
        Next
        If localRemoveTopics IsNot Nothing Then
            SyncLock m_LastMessages
                For Each localOldName As String In localRemoveTopics
                    Dim localState As TopicState = Nothing
                    If m_LastMessages.TryGetValue(localOldName, localState) Then
                        If localState.Message IsNot Nothing Then m_LastMessagesStored -= 1
                        m_LastMessages.Remove(localOldName)
                    End If
                Next
            End SyncLock
        End If

        ' m_GroupTopics and m_GroupTopicNames are replaced, never changed in place. A reader
        ' holding the old dictionary therefore keeps a consistent set.
        m_GroupTopics = localTopics
        m_GroupTopicNames = localNames

        ' The publish pass reads m_TagsToAdd after this resolve, so these tags start being
        ' monitored in the same pass that found them.
        If localAddTags.Count > 0 Then
            SyncLock m_TagsToAdd
                For Each localTagName As String In localAddTags
                    If m_TagsToAdd.ContainsKey(localTagName) = False Then
                        m_TagsToAdd.Add(localTagName, localTagName)
                    End If
                Next
            End SyncLock
        End If
        If localNeedMeta.Count > 0 Then
            SyncLock m_SchemaTopics
                For Each localTagName As String In localNeedMeta
                    m_SchemaTagsToRefresh.Add(localTagName)
                Next
            End SyncLock
        End If

        If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Group Topics - " & LocFilters.Length.ToString & " filters, " & localNames.Count.ToString & " topics, " & localTopics.Count.ToString & " tags")
    End Sub

    Private Shared Sub LogGroupTopic(isError As Boolean, localMessage As String)
        Try
            Call LogSystemError(0, isError, "Service", "MQTT Broker", "Group Topic", 1, localMessage, False, False, "")
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Group Topic - " & localMessage)
        Catch ex As Exception
        End Try
    End Sub

    ' A group subscription is refused to a user who cannot read every tag of the group
    Private Shared Sub LogGroupReadDenied(clientId As String, userName As String, localFilterName As String, localDeniedTag As String)
        Try
            Dim localMessage As String = "Subscription refused - user " & userName & " (client " & clientId & ") may not read every tag " & localFilterName & " reaches"
            If localDeniedTag <> "" Then localMessage = localMessage & ": " & localDeniedTag
            Call LogSystemError(0, True, "Security", "MQTT Broker", "Read Tags", 1, localMessage, False, False, "")
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Read Tags - " & localMessage)
        Catch ex As Exception
        End Try
    End Sub

    ' Delivers the last messages the filter reaches to the client which subscribed,
    ' retained, where its user may read them.
    Private Async Function DeliverLastMessagesAsync(clientId As String, topicFilter As String) As Task
        Try
            ' With retain disabled, nothing is stored to deliver.
            If OASMQTTBrokerDisableRetain OrElse MqttServer Is Nothing Then Return

            Dim LocMessages As New List(Of MqttApplicationMessage)
            SyncLock m_LastMessages
                For Each LocEntry As KeyValuePair(Of String, TopicState) In m_LastMessages
                    ' Only states that hold a retained message are delivered. States kept only
                    ' for the read check have no message.
                    If LocEntry.Value.Message IsNot Nothing AndAlso
                            MqttTopicFilterComparer.Compare(LocEntry.Key, topicFilter) = MqttTopicFilterCompareResult.IsMatch Then
                        LocMessages.Add(LocEntry.Value.Message)
                    End If
                Next
            End SyncLock
            If LocMessages.Count = 0 Then Return

            RefreshReadEpoch()
            If m_ReadCheckOn Then
                Dim LocReadable As New List(Of MqttApplicationMessage)(LocMessages.Count)
                For Each LocCandidate As MqttApplicationMessage In LocMessages
                    If MayBeSent(clientId, LocCandidate.Topic) Then
                        LocReadable.Add(LocCandidate)
                    End If
                Next
                LocMessages = LocReadable
                If LocMessages.Count = 0 Then Return
            End If

            Dim LocClientSession As MqttSessionStatus = Nothing
            For Each LocStatus As MqttSessionStatus In Await MqttServer.GetSessionsAsync()
                If LocStatus.Id = clientId Then
                    LocClientSession = LocStatus
                    Exit For
                End If
            Next
            If LocClientSession Is Nothing Then Return

            ' The delivery gets room in the client's queue for twice its size.
            If OASMQTTBrokerAutoSizePendingMessages Then
                Dim LocRoom As Integer = CInt(Math.Min(50000L, 2L * LocMessages.Count))
                m_DeliveryRoom = Math.Max(LocRoom, If(Stopwatch.GetTimestamp() - m_DeliveryRoomTicks < 30 * Stopwatch.Frequency, m_DeliveryRoom, 0))
                m_DeliveryRoomTicks = Stopwatch.GetTimestamp()
                ApplyPendingLimit()
            End If

            For Each LocLast As MqttApplicationMessage In LocMessages
                ' A new message with Retain set is built for each, so the client receives it
                ' as a retained value.
                Dim LocRetained As New MqttApplicationMessage With {
                    .Topic = LocLast.Topic,
                    .Payload = LocLast.Payload,
                    .QualityOfServiceLevel = LocLast.QualityOfServiceLevel,
                    .ContentType = LocLast.ContentType,
                    .PayloadFormatIndicator = LocLast.PayloadFormatIndicator,
                    .UserProperties = LocLast.UserProperties,
                    .Retain = True}
                Await LocClientSession.EnqueueApplicationMessageAsync(LocRetained)
            Next

            Interlocked.Add(m_LastMessagesDelivered, CLng(LocMessages.Count))
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "MQTT Last values sent - ClientID - " & clientId & " Topic - " & topicFilter & " - " & LocMessages.Count.ToString() & " messages")
        Catch ex As Exception
            If m_LogTransactionsMQTT Then LogCustomString(OEM_Short_Product_Name & "-MQTT-Broker", "*** MQTT Last values Exception: " & ex.Message)
        End Try
    End Function

    ' A schema topic message to publish, with the tag value it is made from.
    Private Structure SchemaPublish

        Friend Topic As SchemaTopic
        Friend Data As ClassClientTagData

    End Structure

End Class
