Option Explicit On
Option Infer Off

Imports Confluent.Kafka
Imports Confluent.SchemaRegistry
Imports Avro
Imports Avro.Generic
Imports Avro.IO
Imports System.Net.Security
Imports System.Text.Json
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Threading
Imports ZalreZo.ClassOASProperties
Imports System.Threading.Channels

Partial Public Class ClassKafkaChannel_45
    Implements IDriverChannel
    ''' <summary>
    ''' The string-valued and byte-valued producers are separate clients, each with its own
    ''' connection and queue.
    ''' </summary>
    Private m_producer As IProducer(Of String, String)
    Private m_producerBytes As IProducer(Of String, Byte())
    Private m_consumer As IConsumer(Of String, Byte())
    Private m_consumerToken As CancellationTokenSource
    Private m_TopicConsumerList As New Dictionary(Of String, Object)
    Private m_RefreshConsumer As Boolean = False

    Private m_adminClient As IAdminClient
    Private m_TopicsChecked As New Dictionary(Of String, Object)
    Private m_TopicsFailedCreation As New Dictionary(Of String, DateTime)
    Private Const TOPIC_CREATION_RETRY_SECONDS As Integer = 60
    Private Const CONNECT_VERIFY_TIMEOUT_MS As Integer = 5000


    ''' <summary>
    ''' With a 100 ms slice this allows up to 10000 / 100 = 100 cancel checks before giving up.
    ''' </summary>
    Private Const QueueFullWaitMs As Integer = 10000     ' total time to wait when the local producer queue is full
    Private Const QueueFullPollSliceMs As Integer = 100  ' check the cancel signal this often
    ' Per-thread reusable SHA-256 instance.
    <ThreadStatic> Private Shared m_MessageIdHash As Security.Cryptography.SHA256
    ''' <summary>
    ''' A non-generic Queue is not thread-safe, so access from both timer callbacks needs external
    ''' locking.
    ''' </summary>
    Private m_StoreAndForwardQueue As New Queue 'items to be stored before sending
    ' Entries handed to the producer whose delivery has not completed, keyed by a monotonic id
    Private m_InFlightSends As New Dictionary(Of Long, Object())
    ''' <summary>
    ''' Starts at 0 and only grows. As a Long it will not wrap at any realistic message rate.
    ''' </summary>
    Private m_InFlightNextId As Long = 0
    Private m_DeliveryLogging As New System.Text.StringBuilder
    ''' <summary>
    ''' StringBuilder is not thread-safe, so appends to m_DeliveryLogging go through this lock.
    ''' </summary>
    Private ReadOnly m_DeliveryLoggingLock As New Object
    ''' <summary>
    ''' Starts at construction time, not at the first buffer write.
    ''' </summary>
    Private m_LastWriteToBufferTime As DateTime = DateTime.UtcNow
    Private BufferredFileNames As New List(Of Object)
    Private m_checkForBufferFiles As Boolean = True


    ' In-doubt state of the store and forward buffer after a communication error
    Private m_StoreAndForwardHasInDoubt As Boolean = False
    Private m_BrokerAnsweredUtc As DateTime = DateTime.MinValue
    Private m_BrokerAnswered As Boolean = False
    Private m_InDoubtScanSpentMs As Long = 0
    Private m_InDoubtHoldSinceUtc As DateTime = DateTime.MinValue
    Private m_TopicReadable As New Dictionary(Of String, Boolean)
    ' Dedicated consumer config for the verify probe, built lazily at first use.
    Private m_VerifyConsumerConfig As ConsumerConfig = Nothing
    Private Const VerifyProbeTimeoutMs As Integer = 5000
    Private Const VerifyScanMaxRecords As Integer = 5000
    Private Const BrokerLivenessTimeoutMs As Integer = 1500
    Private Const BrokerLivenessRetryMs As Integer = 5000
    ''' <summary>
    ''' 60000 ms is one minute of recovery budget; VerifyHoldMaxMs below is 300000 ms, five minutes.
    ''' </summary>
    Private Const VerifyRecoveryBudgetMs As Integer = 60000
    Private Const VerifyHoldMaxMs As Integer = 300000

    ' ── Latch error contexture ────────────────────────────────────────────────
    Private m_SystemErrorKafkaConfig01 As Boolean = False  ' Cannot create client (init parameters)
    Private m_SystemErrorKafkaConfig02 As Boolean = False  ' Unable to read from remote device
    Private m_SystemErrorABConfig03 As Boolean = False     ' Device does not respond
    Private m_SystemErrorConfig04 As Boolean = False
    Private m_SystemErrorConfig05 As Boolean = False
    Private m_SystemErrorConfig06 As Boolean = False
    Private m_SystemErrorChannel01 As Boolean = False
    Private m_SystemErrorItem01List As New Dictionary(Of String, Object)
    Private m_SystemErrorClientConnectedList As New Dictionary(Of String, Object)
    Private m_SystemErrorKafkaComm01 As Boolean = False
    Private m_SystemErrorKafkaComm02 As Boolean = False
    Private m_SystemErrorKafkaComm03 As Boolean = False
    Private m_SystemErrorKafkaComm04 As Boolean = False  ' Publish error
    Private m_SystemErrorKafkaComm05 As Boolean = False  ' Producer error
    ' Timestamps of the most recent producer / consumer errors. Zero means "never errored".
    Private m_LastProducerErrorTime As DateTime = DateTime.MinValue
    Private m_SystemErrorKafkaComm06 As Boolean = False  ' Consumer error
    Private m_LastConsumerErrorTime As DateTime = DateTime.MinValue
    Private m_SystemErrorKafkaComm07 As Boolean = False
    Private m_SystemErrorKafkaComm08 As Boolean = False

    ' Last Kafka client log line cached from the client's handlers.
    Private ReadOnly m_LastKafkaClientLogLock As New Object
    Private m_LastKafkaClientLog As String = ""
    Private m_LastKafkaClientLogTime As DateTime = DateTime.MinValue
    ' Dedupe cache for repeated client build / connect errors.
    Private m_LastClientBuildError As String = ""
    Private m_LastBootstrapServersError As String = ""
    Private m_LastConnectFailureLogged As String = ""
    Private m_LastConnectFailureLogTime As DateTime = DateTime.MinValue
    Private m_SystemError003IsDisconnect As Boolean = False
    Private Const CONNECT_FAILURE_RELOG_SECONDS As Integer = 30
    Private m_SystemErrorKafkaLicense01 As Boolean = False   ' Driver license is invalid
    Private m_SystemErrorKafkaConfig04 As Boolean = False
    Private m_SystemErrorKafkaConfig05 As Boolean = False
    Private m_SystemErrorKafkaConfig06 As Boolean = False
    Private m_SystemErrorKafkaConfig07 As Boolean = False
    Private m_SystemErrorKafkaConfig08 As Boolean = False

    ''' <summary>
    ''' m_Name is assigned in New after every field initializer has run, including both timers.
    ''' </summary>
    Private m_Name As String

    '=======================================================================
    'Indicates whether the calls to setup Tags will be done in parallel or in sequence
    '=======================================================================
    Private RunSetupTagDelegatesInGroupAsync As Boolean


    'Simulation mode
    Private m_Simulate As Boolean = False

    'PRIMARY
    'Bootstrap Manager
    Private m_BootstrapServers As String = "localhost:9092"
    Private m_SecurityProtocol As KafkaSecurityProtocols = KafkaSecurityProtocols.Plaintext
    Private m_SaslMechanism As KafkaSaslMechanisms = KafkaSaslMechanisms.Plain
    Private m_SaslUsername As String = ""
    Private m_SaslPassword As String = ""
    Private m_SslCaLocation As String = ""
    Private m_SslCaPem As String = ""

    'Producer Tuning
    Private m_Acks As KafkaAcks = KafkaAcks.Leader
    ''' <summary>
    ''' 10000 messages per batch, with m_BatchSize capping a batch at 1,000,000 bytes.
    ''' </summary>
    Private m_BatchNumMessages As Integer = 10000
    Private m_BatchSize As Integer = 1000000
    Private m_ClientId As String = "oas-kafka"
    Private m_CompressionType As KafkaCompressionTypes = KafkaCompressionTypes.None
    Private m_LingerMs As Double = 5D
    Private m_MaxInFlight As Integer = 1000000
    Private m_MessageMaxBytes As Integer = 1000000
    Private m_MessageTimeoutMs As Integer = 30000
    ''' <summary>
    ''' The value is in kilobytes: 1024 * 1024 KB = 1,048,576 KB, about 1 GiB of local queue.
    ''' </summary>
    Private m_QueueBufferingMaxKbytes As Integer = 1024 * 1024
    Private m_QueueBufferingMaxMessages As Integer = 100000
    Private m_RequestTimeoutMs As Integer = 30000
    Private m_SocketConnectionSetupTimeoutMs As Integer = 30000
    Private m_SocketKeepaliveEnable As Boolean = False
    Private m_SocketTimeoutMs As Integer = 60000
    Private m_SslCertificateLocation As String = ""
    Private m_SslCertificatePem As String = ""
    Private m_SslKeyLocation As String = ""
    Private m_SslKeyPassword As String = ""
    Private m_SslKeyPem As String = ""
    Private m_SslKeystoreLocation As String = ""
    Private m_SslKeystorePassword As String = ""
    Private m_TransactionTimeoutMs As Integer = 60000

    ' Tracks whether the broker rejected idempotent production.
    Private m_IdempotenceRejected As Boolean = False
    ' Fingerprint of the producer-affecting configuration currently active on m_producer. Empty string
    ' means no producer has been built yet.
    Private m_ProducerConfigSignature As String = ""
    ' Latched when an unrecoverable producer error is detected.
    Private m_ProducerFatal As Boolean = False
    ' Idempotent producer caps max.in.flight at 5.
    Private Const IdempotentMaxInFlight As Integer = 5

    'FAILOVER
    'Bootstrap Manager
    Private m_Failover_BootstrapServers As String = "localhost:9092"
    Private m_Failover_SecurityProtocol As KafkaSecurityProtocols = KafkaSecurityProtocols.Plaintext
    Private m_Failover_SaslMechanism As KafkaSaslMechanisms = KafkaSaslMechanisms.Plain
    Private m_Failover_SaslUsername As String = ""
    Private m_Failover_SaslPassword As String = ""
    Private m_Failover_SslCaLocation As String = ""
    Private m_Failover_SslCaPem As String = ""
    'Producer Tuning
    Private m_Failover_SslCertificateLocation As String = ""
    Private m_Failover_SslCertificatePem As String = ""
    Private m_Failover_SslKeyLocation As String = ""
    Private m_Failover_SslKeyPassword As String = ""
    Private m_Failover_SslKeyPem As String = ""
    Private m_Failover_SslKeystoreLocation As String = ""
    Private m_Failover_SslKeystorePassword As String = ""

    'Schema Registry Configuration
    Private m_AutomaticallyCreateTopics As Boolean = True
    Private m_ReplicationFactor As Short = -1
    Private m_NumberPartitions As Integer = -1
    ' Primary Schema Registry Configuration
    Private m_EnableSchemaRegistry As Boolean = False
    Private m_ForceAvroBinary As Boolean = False
    Private m_SchemaRegistryUrl As String = ""
    Private m_SchemaRegistryUsername As String = ""
    Private m_SchemaRegistryApiKey As String = ""
    'FAILOVER
    ' Schema Registry Configuration
    Private m_Failover_SchemaRegistryUrl As String = ""
    Private m_Failover_SchemaRegistryUsername As String = ""
    Private m_Failover_SchemaRegistryApiKey As String = ""
    Private m_SchemaSubjectName As String = ""
    Private m_OutputFormat As KafkaOutputFormats = KafkaOutputFormats.Default ' Format of the message published to the broker
    Private m_AvroSchema As String = ""
    Private m_DefaultFormatSchema As String = ""
    Private m_DefaultFormatSchemaError As String = ""
    ''' <summary>
    ''' Held at -1 until a schema id is stored.
    ''' </summary>
    Private m_RegisteredSchemaId As Integer = -1
    Private m_SchemaSubject As String = ""
    ' Cached between publishes.
    Private m_ParsedAvroSchema As Avro.Schema = Nothing
    Private m_CachedSchemaRegistryClient As ISchemaRegistryClient = Nothing
    Private m_AvroWirePrefix As Byte()
    Private m_SchemaFingerprint As String = ""
    Private m_SchemaStateSite As Integer = -1
    Private m_SchemaStateShape As String = ""
    Private m_SchemaRetryPending As Boolean = False
    Private m_LastSchemaRetryTime As DateTime = DateTime.MinValue
    Private m_SystemErrorSchemaSite As Boolean = False
    Private m_SystemErrorAvroEncode As Boolean = False
    Private m_PublishTopicID As String = "oas_tags"
    Private m_PublishAllTagsAsOneTopic As Boolean = True
    ' Schema decode state used by the consumer.
    Private m_ConsumerRegistryClient As KafkaSchemaRegistryClient = Nothing
    Private ReadOnly m_ConsumerSchemaLock As New Object
    Private ReadOnly m_ConsumerSchemaCache As New Dictionary(Of Integer, Avro.Schema)
    Private m_ConsumerSchemaCacheEndpoint As String = ""
    Private m_SystemErrorSchemaDecode As Boolean = False
    private m_LocalFingerprint As Byte() = Nothing
    private m_FingerprintedSchema As Avro.Schema = Nothing
    ' Most recent Avro encode failure.
    Private m_LastAvroEncodeFailure As String = ""

    'Store and Forward Configuration
    Private m_EnableStoreAndForward As Boolean
    Private m_LastInFirstOut As Boolean
    'Failover logic
    Private m_EnableFailover As Boolean = False
    Private m_UseFailoverSettings As Boolean = False
    Private m_ForceFailover As Boolean = False
    Private m_ForcePrimary As Boolean = False
    ''' <summary>
    ''' Starting a century back means any elapsed-time comparison against these values is already
    ''' overdue on the first check.
    ''' </summary>
    Private m_LastReconnectTime As DateTime = DateTime.UtcNow.AddYears(-100)
    Private m_LastFailoverReconnectTime As DateTime = DateTime.UtcNow.AddYears(-100)
    Private m_CheckToReturnToOnlineRate As Double = 60D
    Private m_NeedsRestart As Boolean = False

    Private m_LastFailoverMode As FailOverState = FailOverState.FirstConnect ' This value stores the mode that was in use

    ' ── Lifecycle & configuration comparison ─────────────────────────────────
    Private m_Driver As DriverTypes = DriverTypes.Modbus
    Private m_ClientConnected As Boolean = False
    ' True once any caller has requested a connection.
    Private m_ConnectAttempted As Boolean = False

    ' ── Communication status ─────────────────────────────
    Private m_CommStatusReady As Boolean = False
    Private m_CommStatusConnected As Boolean = False
    Private m_CommStatusBuffering As Boolean = False
    ' ── Timers ───────────────────────────────────────────────────────────────
    Private localTimer As New System.Threading.Timer(AddressOf TimerRoutine, Nothing, 30, 30)
    ''' <summary>
    ''' localTimer is created by a field initializer, so it starts before the constructor body runs.
    ''' It first fires after 30 ms, then every 30 ms on thread-pool threads, and callbacks can
    ''' overlap when a pass takes longer than 30 ms.
    ''' </summary>
    Private m_InTimerRoutine As Integer = 0
    Private m_ShuttingDown As Boolean = False
    Private Const ShutdownWaitMs As Integer = 10000
    Private m_PendingDisconnect As Boolean = False
    ' localConsuerTimer drives the consumer polling loop in ConsumerTimerRoutine.
    Private localConsuerTimer As New System.Threading.Timer(AddressOf ConsumerTimerRoutine, Nothing, 30, 30)
    ''' <summary>
    ''' Plays the same role for localConsuerTimer, which also fires every 30 ms from construction.
    ''' </summary>
    Private m_ConsumerPolling As Integer = 0
    Private m_ConsumerClosing As Boolean = False
    ''' <summary>
    ''' Consume() can block for up to ConsumerPollTimeout (1000 ms), so this 2000 ms wait leaves
    ''' room for one full poll to return.
    ''' </summary>
    Private Const ConsumerCloseWaitMs As Integer = 2000
    ' Consumers whose Close() did not complete within ConsumerCloseWaitMs.
    Private ReadOnly m_OrphanedConsumers As New List(Of OrphanedConsumer)
    ''' <summary>
    ''' 60000 ms is one minute, 30 times ConsumerCloseWaitMs.
    ''' </summary>
    Private Const OrphanReportAfterMs As Integer = 60000 ' report if still pending after 60s
    ' ── Routing state ────────────────────────────────────────────────────────
    Private m_LastStep As Integer = 0
    Private m_DriverInterfaceParameterHasChanged As Boolean
    Private m_DriverInterfaceParameterHaveBeenSetOnce As Boolean
    Private m_HasBeenShutdown As Boolean
    Private m_TagsHaveChanged As Boolean
    Private m_ResetStoreAndForward As Boolean = False
    ' ── Permanent Tag List ────────────────────────────
    Private PollingList As New Dictionary(Of String, Object)
    Private m_AddressesAndDelegates As New Dictionary(Of String, Object) 'This is the list with Address and Delegate for the interface
    Private m_SetAllAsBad As Boolean = False ' Flag that indicates that the all tags must be set as bad
    Private m_DataQueue As New Queue  'Original Messages to be Processed and sent back to the interface level used by ProcessMEssages
    Private m_WriteValuesQueue As New Queue ' These messages are only used by WriteTagValues
    ' ── Device access state ───────────────────────────────────────────────────
    Private m_DeviceReadTags As New Dictionary(Of String, Object) 'List of Tags to be Read from the device
    Private m_TagsAndAddressesThatHaveBeenAddedBefore As New Dictionary(Of String, Object)
    Private m_DeviceReadItems As New List(Of Object)
    Private m_DeviceReadItemsAvailable As Boolean = False
    ' ── Simulation tags ─────────────
    Private m_SimulationTags As New Dictionary(Of String, Object)
    ' ── Polling consumer ─────────────────────────────────────────────────────
    Private m_ConnectedCalledAtLeastOnce As Boolean = False
    Private m_CheckBufferedState As Boolean = True
    '=======================================================================
    ' Possible duplicate logging
    '=======================================================================
    Private Const PossibleDuplicateTopicsListed As Integer = 10
    ''' <summary>
    ''' 300000 ms lets the possible-duplicate message appear at most once every five minutes.
    ''' </summary>
    Private Const PossibleDuplicateLogIntervalMs As Integer = 300000
    Private ReadOnly m_PossibleDuplicateLogLock As New Object
    Private m_PossibleDuplicateLoggedUtc As DateTime = DateTime.MinValue
    Private m_PossibleDuplicateLoggedCause As String = Nothing
    Private m_PossibleDuplicateSuppressed As Integer = 0
    ''' <summary>
    ''' 120 seconds is two minutes.
    ''' </summary>
    Private Const TransientFailureEscalationSeconds As Integer = 120
    Private m_FirstSendFailureUtc As DateTime = DateTime.MinValue
    Private m_SendFailureReported As New HashSet(Of Integer)
    '=======================================================================
    ' Delivered-id tracking for content-derived Message IDs
    '=======================================================================
    Private Const DeliveredIdWindowMax As Integer = 1000000
    Private Const DrainStallPassLimit As Integer = 10
    Private m_DrainStallFile As String = ""
    Private m_DrainStallCount As Integer = 0
    Private m_DeliveredIds As New HashSet(Of Guid)
    ''' <summary>
    ''' Holds the same ids as m_DeliveredIds, in the order they were added.
    ''' </summary>
    Private m_DeliveredIdOrder As New Queue(Of Guid)
    Private m_RewriteFailureReported As New HashSet(Of String)
    ' Avro Binary single-object encoding markers
    Private Const AVRO_WIRE_MAGIC_BYTE As Byte = 0
    ''' <summary>
    ''' The wire header is the magic byte plus a 4-byte schema id: 1 + 4 = 5 bytes.
    ''' </summary>
    Private Const AVRO_WIRE_HEADER_LENGTH As Integer = 5
    ''' <summary>
    ''' The Avro single-object encoding starts with the two marker bytes 0xC3 (195) and 0x01.
    ''' </summary>
    Private Const AVRO_SINGLE_OBJECT_MARKER_0 As Byte = 195
    Private Const AVRO_SINGLE_OBJECT_MARKER_1 As Byte = 1
    ''' <summary>
    ''' Two marker bytes plus an 8-byte schema fingerprint: 2 + 8 = 10 bytes.
    ''' </summary>
    Private Const AVRO_SINGLE_OBJECT_HEADER_LENGTH As Integer = 10

    ' ConsumerPollTimeout is the ceiling on a single blocking Consume() call.
    Shared ReadOnly ConsumerPollTimeout As TimeSpan = TimeSpan.FromMilliseconds(1000)

    Friend ReadOnly Property IsUsingFailoverParameters() As Boolean
        Get
            Return m_UseFailoverSettings
        End Get
    End Property

    Friend Property ForceFailover() As Boolean
        Get
            Return m_ForceFailover
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change does anything, so assigning the current value again never forces
            ' a reconnect. With failover disabled the value is stored but no reconnect is
            ' requested.
            If value <> m_ForceFailover Then
                m_ForceFailover = value
                If m_EnableFailover Then
                    ' Clearing the force resets the mode to FirstConnect, so the next connect
                    ' picks primary or failover from scratch rather than resuming the forced mode.
                    ' Setting it leaves the mode alone.
                    If Not value Then m_LastFailoverMode = FailOverState.FirstConnect
                    m_DriverInterfaceParameterHasChanged = True
                End If
            End If
        End Set
    End Property

    ''' <summary>Force the driver to the primary parameter set.</summary>
    Friend Property ForcePrimary() As Boolean
        Get
            Return m_ForcePrimary
        End Get
        Set(ByVal value As Boolean)
            ' A repeated assignment of the same value is ignored, as in ForceFailover.
            If value <> m_ForcePrimary Then
                m_ForcePrimary = value
                ' A reconnect is requested only when the force is switched on while the failover
                ' set is in use. Clearing it just stores False: no reconnect happens, and
                ' FailoverAllowed becomes true again for later decisions.
                If value AndAlso m_EnableFailover AndAlso m_UseFailoverSettings Then
                    m_LastFailoverMode = FailOverState.FirstConnect
                    m_DriverInterfaceParameterHasChanged = True
                End If
            End If
        End Set
    End Property

    ''' <summary>Effective failover eligibility — false when ForcePrimary knocks
    ''' the driver back to the primary parameter set.</summary>
    Private ReadOnly Property FailoverAllowed() As Boolean
        Get
            ' ForcePrimary overrides m_EnableFailover, so failover stays off while it is set even
            ' if it is configured.
            Return m_EnableFailover AndAlso Not m_ForcePrimary
        End Get
    End Property


    Friend ReadOnly Property HasCommError() As Boolean
        Get
            ' Only Comm01 through Comm07 count here; Comm08 and the config, license, schema and
            ' Avro latches do not make this true.
            Return m_SystemErrorKafkaComm01 OrElse m_SystemErrorKafkaComm02 OrElse m_SystemErrorKafkaComm03 OrElse m_SystemErrorKafkaComm04 OrElse m_SystemErrorKafkaComm05 OrElse m_SystemErrorKafkaComm06 OrElse m_SystemErrorKafkaComm07
        End Get
    End Property
    '==========================================================================
    ' Communication-layer health.
    ' Nothing is reported while shutting down or before m_CommStatusReady is set.
    '==========================================================================
    Friend ReadOnly Property ClientConnected() As Boolean
        Get
            Return m_ClientConnected
        End Get
    End Property
    Friend Function GetCommStatus(ByRef Connected As Boolean, ByRef Buffering As Boolean) As Boolean
        ' When this returns False, Connected and Buffering are left untouched, so callers must
        ' check the result before using them. This holds during shutdown, after shutdown, and
        ' before the first status is ready.
        If m_ShuttingDown OrElse m_HasBeenShutdown OrElse Not m_CommStatusReady Then Return False
        Connected = m_CommStatusConnected
        Buffering = m_CommStatusBuffering
        Return True
    End Function

    '=========================================================================
    ' Establish the parameters for this channel
    '=========================================================================
    Public Sub New(ByVal NewName As String)
        'Set the name anyway
        m_Name = NewName
    End Sub


    'this routine receives the message from the Interface
    Friend Sub UpateDeviceReadItems(ByVal localArrayOfItems() As ClassDriverInterfaceTagAndDelegate_45)
        ' The list itself is the lock, so every other reader or writer of m_DeviceReadItems must
        ' lock it too. Items are appended, not replaced, and duplicates are kept. A Nothing array
        ' makes AddRange throw before the flag is set.
        SyncLock m_DeviceReadItems
            m_DeviceReadItems.AddRange(localArrayOfItems)
        End SyncLock
        ' Set after the items are in the list and outside the lock. This method only ever sets it
        ' and never clears it.
        m_DeviceReadItemsAvailable = True
    End Sub

End Class
