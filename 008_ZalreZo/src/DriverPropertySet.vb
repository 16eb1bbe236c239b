' Holds one driver's configuration as a flat set of mutable, assembly-visible fields, each with an
' initial value so a new instance is usable before anything is assigned to it. The class has no
' methods or constructors of its own: field initializers run when an instance is created, and
' callers then read and write the fields directly. Many connection settings appear twice, once
' plain and once with a Failover_ prefix, so one object carries a primary and a failover set side
' by side. A few array and Object fields start as Nothing rather than empty, and callers must
' allow for that.
Imports System.Xml.Serialization


''' <summary>
''' Every member is an instance field, so no state is shared between instances; two objects of this
''' class differ only in what is assigned after construction.
''' </summary>
Friend Class DriverPropertySet
    ''' <summary>
    ''' Scalar String fields here start as the empty string rather than Nothing, so length checks
    ''' and comparisons on a fresh instance need no null check.
    ''' </summary>
    Friend Name As String = ""
    Friend Driver As String = ""
    Friend Connection As String = ""
    Friend Simulation As String = ""
    Friend IPAddress As String = ""
    ''' <summary>
    ''' Port numbers are plain Integer starting at 0, which is outside the usable TCP range of 1 to
    ''' 65535. A port left unassigned is therefore not a valid port on its own.
    ''' </summary>
    Friend TCPPortNumber As Integer = 0
    Friend SerialPortNumber As Integer = 0
    Friend SerialType As String = ""
    ''' <summary>
    ''' BaudRate, DataBits, Parity and StopBits are stored as text rather than numbers or enums.
    ''' Turning them into serial-port values, and handling text that does not parse, falls to the
    ''' code that reads them.
    ''' </summary>
    Friend BaudRate As String = ""
    Friend DataBits As String = ""
    Friend Parity As String = ""
    Friend StopBits As String = ""
    ''' <summary>
    ''' Retry and bad-message counts start at 0. As plain Integer they can also hold negative
    ''' values, and this class enforces no range.
    ''' </summary>
    Friend NumberOfRetries As Integer = 0
    Friend NumberOfBadMessagesToOffline As Integer = 0
    ''' <summary>
    ''' Held as a Double, so a fractional rate such as 0.5 can be stored. This class does not fix a
    ''' unit for it.
    ''' </summary>
    Friend CheckToReturnToOnlineRate As Double = 0
    Friend ABLogixProcessorType As String = ""
    Friend ABClassicProcessorType As String = ""
    ''' <summary>
    ''' Backplane and Slot are unchecked Integers, so a fresh instance addresses backplane 0, slot
    ''' 0.
    ''' </summary>
    Friend Backplane As Integer = 0
    Friend Slot As Integer = 0
    Friend Simulate As Boolean = False
    Friend Gateway As Boolean = False
    Friend ABDriver As String = ""
    Friend TransactionTimeout As Integer = 0
    Friend ConnectionTimeout As Integer = 0
    Friend AB_CSP_TCPPortNumber As Integer = 0
    ''' <summary>
    ''' AB_CSP and AB_EIP ports are separate fields, and each has its own Failover_ counterpart
    ''' further down.
    ''' </summary>
    Friend AB_EIP_TCPPortNumber As Integer = 0 '''''''' left this in for backward compatibility.
    Friend ModbusEthernetType As String = ""
    Friend SiemensProcessorType As String = ""
    Friend SiemensRack As Integer = 0
    Friend SiemensSlot As Integer = 0
    Friend ChannelsPerDriverInterface As Integer = 0
    ''' <summary>
    ''' SSL starts False and TLSVersion starts empty, so a new instance carries no
    ''' transport-security choice until both are assigned.
    ''' </summary>
    Friend SSL As Boolean = False
    Friend TLSVersion As String = ""
    Friend UserName As String = ""
    Friend Password As String = ""
    Friend LastWill As String = ""
    ''' <summary>
    ''' KeepAliveTime and ReconnectTime are Doubles, so they can hold fractional values; both start
    ''' at 0.
    ''' </summary>
    Friend KeepAliveTime As Double = 0.0
    Friend ReconnectTime As Double = 0
    Friend AzureIoTDeviceID As String = ""
    Friend AzureIoTConnectionString As String = ""
    Friend AzureIoTHubURL As String = ""
    Friend AzureIoTTransport As String = ""
    Friend CertificateFilePath As String = ""
    Friend PrivateKeyFilePath As String = ""
    Friend IoTEndPoint As String = ""
    Friend AWSBrokerPort As Integer = 0
    Friend RTSEnable As Boolean = False
    Friend Timeout As Integer = 0
    Friend OPCUAServer As String = ""
    Friend OPCUADomainNameSecurityOverride As String = ""
    Friend OPCUAUseSecurity As Boolean = False
    Friend ClientID As String = ""
    ''' <summary>
    ''' Fields with a _Legacy suffix are declared and initialized like every other field, so an
    ''' instance can still hold values for them.
    ''' </summary>
    Friend AzureIoTGatewayHostName_Legacy As String = ""
    Friend OPCUAUseUsername As Boolean = False
    Friend OPCUAUsername As String = ""
    Friend OPCUAPassword As String = ""
    Friend ModbusType As String = "" '''''new
    ''' <summary>
    ''' Byte limits the slave address to 0 through 255. Converting a larger value such as 300 into
    ''' it throws an OverflowException instead of wrapping.
    ''' </summary>
    Friend ModbusSlaveDeviceAddress As Byte = 0 '''''new
    Friend SiemensLinkType As String = "" '''''new
    ''' <summary>
    ''' UDIProperties is typed Object and starts as Nothing, so a reader must test for Nothing and
    ''' cast to whatever type was stored.
    ''' </summary>
    Friend UDIProperties As Object = Nothing
    Friend UDIMachineName As String = ""
    Friend MQTTBufferTimeout As Double = 0.0
    Friend MQTTMaxBufferMessages As Integer = 0
    Friend NumberOfRetriesOnSocketFailure_Legacy As Integer = 0
    Friend ModbusDelayBetweenPackets As Double = 0.0
    Friend OPCUAEndPoint As String = ""
    Friend AllowInvalidCertificate As Boolean = False
    Friend MTConnect_Enable As Boolean = False
    Friend MTConnect_AddTagsAutomatically As Boolean = False
    Friend MTConnect_SchemaUrl_Legacy As String = ""
    Friend MTConnect_DeviceUrl_Legacy As String = ""
    Friend MTConnect_LiveDataUrl As String = ""
    Friend MQTTPort As Integer = 0
    Friend OPTOPort As Integer = 0
    ''' <summary>
    ''' The OPC UA watchdog, session and reconnect timings are Doubles starting at 0.0, independent
    ''' of the Integer Timeout field above.
    ''' </summary>
    Friend OPCUAWatchdogTimeout As Double = 0.0
    Friend OPCUASessionTimeout As Double = 0.0
    Friend OPCUAWatchdogCycleTime As Double = 0.0
    Friend OPCUAReconnectDelay As Double = 0.0
    Friend OPCUAReconnectTimeout As Double = 0.0
    Friend EnableSingleWrite As Boolean = False
    ''' <summary>
    ''' SerialPortName sits beside the numeric SerialPortNumber, so two separate fields can describe
    ''' the serial port; they start as empty and 0.
    ''' </summary>
    Friend SerialPortName As String = ""
    ''' <summary>
    ''' EnableFailover starts False. The Failover_ fields that follow pair with primary fields of
    ''' the same base name, for example Failover_BaudRate with BaudRate.
    ''' </summary>
    Friend EnableFailover As Boolean = False
    Friend Failover_SerialPortNumber As Integer = 0
    Friend Failover_SerialPortName As String = ""
    Friend Failover_BaudRate As String = ""
    Friend Failover_Parity As String = ""
    Friend Failover_DataBits As String = ""
    Friend Failover_StopBits As String = ""
    Friend Failover_RTSEnable As Boolean = False
    Friend Failover_IPAddress As String = ""
    ''' <summary>
    ''' Failover ports also start at 0. If failover is enabled without assigning them, the failover
    ''' side keeps port 0 even when the primary port is set, for example TCPPortNumber 502 while
    ''' Failover_TCPPortNumber is still 0.
    ''' </summary>
    Friend Failover_AWSBrokerPort As Integer = 0
    Friend Failover_TCPPortNumber As Integer = 0
    Friend Failover_MQTTPort As Integer = 0
    Friend Failover_OPTOPort As Integer = 0
    Friend Failover_AB_CSP_TCPPortNumber As Integer = 0 '''''''' left this in for backward compatibility.
    Friend Failover_AB_EIP_TCPPortNumber As Integer = 0
    Friend Failover_Backplane As Integer = 0
    Friend Failover_Slot As Integer = 0
    Friend Failover_SiemensRack As Integer = 0
    Friend Failover_SiemensSlot As Integer = 0
    Friend Failover_AzureIoTDeviceID As String = ""
    Friend Failover_AzureIoTConnectionString As String = ""
    Friend Failover_AzureIoTHubURL As String = ""
    Friend Failover_AzureIoTTransport As String = ""
    Friend Failover_AzureIoTGatewayHostName_Legacy As String = ""
    Friend Failover_IoTEndPoint As String = ""
    Friend Failover_OPCUAServer As String = ""
    Friend Failover_OPCUAEndPoint As String = ""
    Friend Failover_OPCUAUseUsername As Boolean = False
    Friend Failover_OPCUAUsername As String = ""
    Friend Failover_OPCUAPassword As String = ""
    Friend Failover_OPCUAUseSecurity As Boolean = False
    Friend Failover_MTConnect_LiveDataUrl As String = ""
    Friend Failover_UserName As String = ""
    Friend Failover_Password As String = ""
    Friend Failover_CertificateFilePath As String = ""
    Friend Failover_PrivateKeyFilePath As String = ""
    Friend Interval As Double = 0.0
    Friend OPCUADefaultNamespaceIndex As Integer = 0
    Friend EnableStoreAndForward As Boolean = False
    Friend CreateCertificate As Boolean = False
    Friend PFXCertificateFilePath As String = ""
    Friend Failover_CreateCertificate As Boolean = False
    Friend Failover_PFXCertificateFilePath As String = ""
    Friend WriteLatestValueOnly As Boolean = False
    Friend ReadAfterWrite As Boolean = False
    Friend SingleWrite As Boolean = False
    Friend Publish_Selected_Tags As Boolean = False
    ''' <summary>
    ''' Tags_To_Publish starts as Nothing, not as an empty array. Any loop over it or read of its
    ''' Length must check for Nothing first, even while Publish_Selected_Tags is False.
    ''' </summary>
    Friend Tags_To_Publish() As String = Nothing
    Friend Publish_Tag_Id As String = ""
    Friend Publish_Value_Id As String = ""
    Friend Publish_Include_Quality As Boolean = False
    Friend Publish_Quality_Id As String = ""
    Friend Publish_Include_Timestamp As Boolean = False
    Friend Publish_Timestamp_Id As String = ""
    Friend Publish_Timestamp_Format As String = ""
    ''' <summary>
    ''' Publish_Interval is separate from Interval; both start at 0.0, and assigning one does not
    ''' change the other.
    ''' </summary>
    Friend Publish_Interval As Double = 0.0
    Friend Publish_Latest_Value_Only As Boolean = False
    Friend Publish_All_Tags_As_One_Topic As Boolean = False
    Friend Publish_Topic_ID As String = ""
    Friend Include_All_Tags_Each_Publish As Boolean = False
    Friend Publish_Timestamp_Type As String = ""
    Friend Publish_Type As String = ""
    Friend Publish_Boolean_As_Number As Boolean = False
    Friend Publish_Trigger_Tag As String = ""
    Friend Publish_Digital_Trigger_Type As String = ""
    ''' <summary>
    ''' TimeSpan.Zero is 00:00:00, which as a time of day reads as midnight, so a fresh instance
    ''' carries midnight until assigned.
    ''' </summary>
    Friend Publish_Time_of_Day As TimeSpan = TimeSpan.Zero
    Friend OPCUAOperationTimeout As Double = 0.0 ' Timeout in seconds for the request header, 0 to use the server default. Default value is 0.
    Friend OPCUAPublishTimeout As Double = 0.0 ' Timeout in seconds when waiting for the publish response. Default value is 5 seconds.
    Friend OPCUASecureChannelTimeout As Double = 0.0 ' Lifetime of the secure channel. The security token is renewed at 75% of its lifetime. Default value is 600 s.
    Friend OPCUAMaxKeepAliveTime As Double = 0.0 ' Maximum time interval in seconds between two publish requests. Default value is 10 s.
    ''' <summary>
    ''' This class does not compute the 10.0 * Interval figure: for an Interval of 2 it would be 20,
    ''' yet this field itself starts at 0.0.
    ''' </summary>
    Friend OPCUALifetime As Double = 0.0 ' Lifetime count of a Subscription instance, this value is calculated based on the publish interval value. Default value is 10.0 * Interval.
    ''' <summary>
    ''' UInteger spans 0 to 4,294,967,295, so a negative notification count cannot be stored at all.
    ''' </summary>
    Friend OPCUAMaxNotificationsPerPublish As UInteger = 0
    ' Maximum amount of notifications to send in each publish response, 0 for unlimited. Default value is 0 to indicate unlimited.
    Friend OPCUAPriority As Byte = 0 ' Priority of the subscription. Default value is 0.

    ''' <summary>
    ''' Snowflake_ text fields start empty, but several numeric limits below start non-zero. A fresh
    ''' instance therefore already has request-size, latency, timeout and retry figures.
    ''' </summary>
    Friend Snowflake_TransportType As String = "" ' REST_OR_SNOWPIPE_STREAMING_API (Legacy)
    Friend Snowflake_AccountIdentifier As String = "" ' Snowflake data cloud
    Friend Snowflake_AccountHostOverride As String = "" ' Snowflake account host override (Legacy)
    Friend Snowflake_User As String = ""
    Friend Snowflake_AuthType As String = "" ' PASSWORD, KEY_PAIR, OAUTH (or KEYPAIR_JWT for legacy)
    Friend Snowflake_PrivateKeyPem As String = ""
    Friend Snowflake_PrivateKeyPath As String = ""
    Friend Snowflake_PrivateKeyPassphrase As String = ""
    Friend Snowflake_ProgrammaticAccessToken As String = ""
    Friend Snowflake_IngestHostOverride As String = "" ' Snowflake ingestion host override (Legacy)
    Friend Snowflake_Database As String = ""
    Friend Snowflake_SchemaName As String = ""
    Friend Snowflake_Table As String = ""
    Friend Snowflake_Pipe As String = ""
    Friend Snowflake_ChannelName As String = ""
    Friend Snowflake_CreateTableIfMissing As Boolean = False
    Friend Snowflake_FailOnUncommittedRows As Boolean = False
    Friend Snowflake_ColumnMap As String = ""
    ''' <summary>
    ''' 3145728 bytes is 3 × 1024 × 1024, that is 3 MiB per request.
    ''' </summary>
    Friend Snowflake_MaxRequestBytes As Integer = 3145728
    ''' <summary>
    ''' 1000 ms equals one second.
    ''' </summary>
    Friend Snowflake_MaxLatencyMs As Integer = 1000
    Friend Snowflake_Compression As String = "" ' GZIP
    ''' <summary>
    ''' 30000 ms is 30 seconds per request.
    ''' </summary>
    Friend Snowflake_RequestTimeoutMs As Integer = 30000
    ''' <summary>
    ''' Starts at 3 retries with 500 ms of backoff; both are plain Integers with no lower bound
    ''' enforced here.
    ''' </summary>
    Friend Snowflake_MaxRetries As Integer = 3
    Friend Snowflake_RetryBackoffMs As Integer = 500

    ''' <summary>
    ''' Validation is the one Snowflake switch that starts True. Each metric flag below starts False
    ''' with an empty tag name, so a fresh instance has validation on but no metric flag set.
    ''' </summary>
    Friend Snowflake_EnableValidation As Boolean = True
    ''' <summary>
    ''' The interval of 30 is a Double, and this class gives no unit for it.
    ''' </summary>
    Friend Snowflake_ValidationInterval As Double = 30
    Friend Snowflake_ValidationErrorAction As String = "" ' NOTHING, STOP_DRIVER
    ''' <summary>
    ''' Each validation metric pairs a Boolean flag with a String field of the same name plus Tag.
    ''' Flag and name are independent, so either can be set without the other.
    ''' </summary>
    Friend Snowflake_Validation_RowsInserted As Boolean = False
    Friend Snowflake_Validation_RowsInsertedTag As String = ""
    Friend Snowflake_Validation_RowsErrorCount As Boolean = False
    Friend Snowflake_Validation_RowsErrorCountTag As String = ""
    Friend Snowflake_Validation_LastErrorMessage As Boolean = False
    Friend Snowflake_Validation_LastErrorMessageTag As String = ""
    Friend Snowflake_Validation_LatencyMs As Boolean = False
    Friend Snowflake_Validation_LatencyMsTag As String = ""
    Friend Snowflake_Validation_LastCommittedOffset As Boolean = False
    Friend Snowflake_Validation_LastCommittedOffsetTag As String = ""

    ''' <summary>
    ''' Snowflake failover fields put Failover_ after the Snowflake_ prefix, unlike the general
    ''' Failover_ fields, so a search for names starting with Failover_ does not find them.
    ''' </summary>
    Friend Snowflake_Failover_AccountIdentifier As String = "" ' Snowflake data cloud failover
    Friend Snowflake_Failover_AccountHostOverride As String = "" ' Snowflake account host override failover
    Friend Snowflake_Failover_User As String = "" ' Snowflake user account failover
    Friend Snowflake_Failover_PrivateKeyPem As String = ""
    Friend Snowflake_Failover_PrivateKeyPath As String = ""
    Friend Snowflake_Failover_PrivateKeyPassphrase As String = ""
    Friend Snowflake_Failover_ProgrammaticAccessToken As String = ""
    Friend Snowflake_Failover_Database As String = ""
    Friend Snowflake_Failover_SchemaName As String = "" ' Schema name failover
    Friend Snowflake_Failover_Table As String = "" ' Table name failover
    Friend Snowflake_Failover_Pipe As String = ""

    ''' <summary>
    ''' Bootstrap servers are held as one string; any splitting into separate servers is left to the
    ''' code that reads it.
    ''' </summary>
    Friend Kafka_BootstrapServers As String = ""
    Friend Kafka_EnableSchemaRegistry As Boolean = False
    Friend Kafka_SchemaRegistryUrl As String = ""
    Friend Kafka_SchemaRegistryUsername As String = ""
    Friend Kafka_SchemaRegistryApiKey As String = ""
    Friend Kafka_Failover_SchemaRegistryUrl As String = ""
    Friend Kafka_Failover_SchemaRegistryUsername As String = ""
    Friend Kafka_Failover_SchemaRegistryApiKey As String = ""
    Friend Kafka_SchemaSubjectName As String = ""
    Friend OutputFormat As String = ""
    Friend AvroSchema As String = ""
    Friend AvroSchemaMap As String = ""
    Friend BatchedMessages As Boolean = False
    Friend Kafka_ForceAvroBinary As Boolean = False

    ' SNMP
    Friend SNMP_Port As Integer = 161
    ''' <summary>
    ''' SNMP_Port starts at 161 and SNMP_TrapPort at 162, the standard SNMP agent and trap ports,
    ''' while SNMP_Version starts empty.
    ''' </summary>
    Friend SNMP_Version As String = ""
    ''' <summary>
    ''' The read community starts as "public" while the write community starts empty, so a fresh
    ''' instance has a read community but no write community.
    ''' </summary>
    Friend SNMP_ReadCommunity As String = "public"
    Friend SNMP_WriteCommunity As String = ""
    Friend SNMP_V3User As String = ""
    Friend SNMP_V3AuthProtocol As String = ""
    Friend SNMP_V3AuthPassword As String = ""
    Friend SNMP_V3PrivProtocol As String = ""
    Friend SNMP_V3PrivPassword As String = ""
    Friend SNMP_V3ContextName As String = ""
    ''' <summary>
    ''' With at most 20 OIDs per request, reading 45 OIDs would take 3 requests of 20, 20 and 5.
    ''' </summary>
    Friend SNMP_MaxOidsPerRequest As Integer = 20
    Friend SNMP_MaxRepetitions As Integer = 10
    Friend SNMP_Timeout As Integer = 3000
    Friend SNMP_ReceiveTraps As Boolean = False
    Friend SNMP_TrapPort As Integer = 162

    ' oBIX Driver
    Friend oBIX_LobbyUrl As String = ""
    ''' <summary>
    ''' Among the oBIX settings, only the lobby URL has a Failover_ copy.
    ''' </summary>
    Friend Failover_oBIX_LobbyUrl As String = ""
    Friend oBIX_Version As String = ""
    Friend oBIX_Binding As String = ""
    Friend oBIX_Encoding As String = ""
    Friend oBIX_ReadMode As String = ""
    ''' <summary>
    ''' With at most 100 items per request, 250 points would need 3 requests of 100, 100 and 50; the
    ''' watch lease starts at 60.
    ''' </summary>
    Friend oBIX_WatchLease As Integer = 60
    Friend oBIX_MaxItemsPerRequest As Integer = 100
    Friend oBIX_ImportAlarms As Boolean = False
    Friend oBIX_AlarmSubjectHref As String = ""
    Friend oBIX_AlarmType As String = ""
    Friend oBIX_AlarmGroupSource As String = ""
    Friend oBIX_AlarmGroup As String = ""
    Friend oBIX_AlarmGroupChild As String = ""
    ''' <summary>
    ''' The alarm priority child starts as "priority" and the default priority as 1, so a fresh
    ''' instance already names both.
    ''' </summary>
    Friend oBIX_AlarmPriorityChild As String = "priority"
    Friend oBIX_AlarmDefaultPriority As Integer = 1
    Friend oBIX_AlarmAckRemote As Boolean = False

    ''' <summary>
    ''' The Kafka enum fields are set explicitly to named members of enums declared in
    ''' ClassOASProperties. Their initial choice therefore does not depend on the order of those
    ''' enums' members.
    ''' </summary>
    Friend Kafka_SecurityProtocol As ClassOASProperties.KafkaSecurityProtocols = ClassOASProperties.KafkaSecurityProtocols.Plaintext
    Friend Kafka_SaslMechanism As ClassOASProperties.KafkaSaslMechanisms = ClassOASProperties.KafkaSaslMechanisms.Gssapi
    Friend Kafka_SaslUsername As String = ""
    Friend Kafka_SaslPassword As String = ""
    Friend Kafka_SslCaLocation As String = ""
    Friend Kafka_SslCaPem As String = ""
    Friend Kafka_Acks As ClassOASProperties.KafkaAcks = ClassOASProperties.KafkaAcks.None
    Friend Kafka_BatchNumMessages As Integer = 0
    Friend Kafka_BatchSize As Integer = 0
    Friend Kafka_ClientId As String = ""
    Friend Kafka_CompressionType As ClassOASProperties.KafkaCompressionTypes = ClassOASProperties.KafkaCompressionTypes.None
    ''' <summary>
    ''' Kafka_LingerMs is a Double while the other Kafka millisecond fields are Integer, so only it
    ''' can hold a fractional millisecond value.
    ''' </summary>
    Friend Kafka_LingerMs As Double = 0.0
    Friend Kafka_MaxInFlight As Integer = 0
    Friend Kafka_MessageMaxBytes As Integer = 0
    Friend Kafka_MessageTimeoutMs As Integer = 0
    Friend Kafka_QueueBufferingMaxKbytes As Integer = 0
    Friend Kafka_QueueBufferingMaxMessages As Integer = 0
    Friend Kafka_RequestTimeoutMs As Integer = 0
    Friend Kafka_SocketConnectionSetupTimeoutMs As Integer = 0
    Friend Kafka_SocketKeepaliveEnable As Boolean = False
    Friend Kafka_SocketTimeoutMs As Integer = 0
    Friend Kafka_SslCertificateLocation As String = ""
    Friend Kafka_SslCertificatePem As String = ""
    Friend Kafka_SslKeyLocation As String = ""
    Friend Kafka_SslKeyPassword As String = ""
    Friend Kafka_SslKeyPem As String = ""
    Friend Kafka_SslKeystoreLocation As String = ""
    Friend Kafka_SslKeystorePassword As String = ""
    Friend Kafka_TransactionTimeoutMs As Integer = 0

    Friend Kafka_Failover_BootstrapServers As String = ""
    ''' <summary>
    ''' The failover Kafka block starts with the same Plaintext and Gssapi values as the primary
    ''' block, so an unassigned failover side matches the primary defaults.
    ''' </summary>
    Friend Kafka_Failover_SecurityProtocol As ClassOASProperties.KafkaSecurityProtocols = ClassOASProperties.KafkaSecurityProtocols.Plaintext
    Friend Kafka_Failover_SaslMechanism As ClassOASProperties.KafkaSaslMechanisms = ClassOASProperties.KafkaSaslMechanisms.Gssapi
    Friend Kafka_Failover_SaslUsername As String = ""
    Friend Kafka_Failover_SaslPassword As String = ""
    Friend Kafka_Failover_SslCaLocation As String = ""
    Friend Kafka_Failover_SslCaPem As String = ""
    Friend Kafka_Failover_SslCertificateLocation As String = ""
    Friend Kafka_Failover_SslCertificatePem As String = ""
    Friend Kafka_Failover_SslKeyLocation As String = ""
    Friend Kafka_Failover_SslKeyPassword As String = ""
    Friend Kafka_Failover_SslKeyPem As String = ""
    Friend Kafka_Failover_SslKeystoreLocation As String = ""
    Friend Kafka_Failover_SslKeystorePassword As String = ""

    Friend Kafka_AutomaticallyCreateTopics As Boolean = False ' Enable to automatically create topic if it does not exist on publish. Default is False.
    ''' <summary>
    ''' Short caps the replication factor at 32767.
    ''' </summary>
    Friend Kafka_ReplicationFactor As Short = 0 ' The number of replicas to assign to the new topic. Default value is 0 to indicate the default number of replicas is used.
    Friend Kafka_NumberPartitions As Integer = 0 ' The number of partitions to create for the new topic. Default value is 0 to indicate the default number of partitions is used.

    Friend MaxTagsPerPublish As Integer = 0
    ''' <summary>
    ''' The MQTT protocol version is also set explicitly to a named enum member, V310, rather than
    ''' left to the enum's default.
    ''' </summary>
    Friend MQTTProtcolVersion As ClassOASProperties.MQTTProtcolVersions = ClassOASProperties.MQTTProtcolVersions.V310 '''set all to MQTTv310

    Friend Azure_Type As String = ""
    ''' <summary>
    ''' Enable starts False, so a freshly created instance describes a disabled driver until Enable
    ''' is assigned.
    ''' </summary>
    Friend Enable As Boolean = False
    Friend EnableByTag As Boolean = False
    Friend EnableTag As String = ""
    Friend GoodQualityWhenDisabled As Boolean = False
    ''' <summary>
    ''' The Comm_ fields come in pairs, a Boolean switch and a String tag name formed by adding Tag,
    ''' for example Comm_BadCount with Comm_BadCountTag. Each pair starts False and empty.
    ''' </summary>
    Friend Comm_BadCount As Boolean = False
    Friend Comm_BadCountTag As String = ""
    Friend Comm_BadReadCount As Boolean = False
    Friend Comm_BadReadCountTag As String = ""
    Friend Comm_BadTime As Boolean = False
    Friend Comm_BadTimeTag As String = ""
    Friend Comm_BadWriteCount As Boolean = False
    Friend Comm_BadWriteCountTag As String = ""
    Friend Comm_GoodCount As Boolean = False
    Friend Comm_GoodCountTag As String = ""
    Friend Comm_GoodReadCount As Boolean = False
    Friend Comm_GoodReadCountTag As String = ""
    Friend Comm_GoodTime As Boolean = False
    Friend Comm_GoodTimeTag As String = ""
    Friend Comm_GoodWriteCount As Boolean = False
    Friend Comm_GoodWriteCountTag As String = ""
    Friend Comm_CountReset As Boolean = False
    Friend Comm_CountResetTag As String = ""
    Friend Comm_Bad As Boolean = False
    Friend Comm_BadTag As String = ""
    Friend Comm_Good As Boolean = False
    Friend Comm_GoodTag As String = ""
    Friend Comm_Buffering As Boolean = False
    Friend Comm_BufferingTag As String = ""
    ''' <summary>
    ''' MonitorFailover and ForceFailoverByTag pair with FailoverStateTag and ForceFailoverTag,
    ''' whose names do not follow the switch-plus-Tag pattern of the Comm_ fields.
    ''' </summary>
    Friend MonitorFailover As Boolean = False
    Friend FailoverStateTag As String = ""
    Friend ForceFailoverByTag As Boolean = False
    Friend ForceFailoverTag As String = ""

    ' BACnet Driver
    Friend BACnet_LocalAddress As String = ""
    ''' <summary>
    ''' 47808 is the standard BACnet/IP UDP port. The BACnet figures below also start non-zero: BBMD
    ''' time-to-live 60, discovery cache 3600, COV lifetime 300 and 20 objects per read.
    ''' </summary>
    Friend BACnet_LocalPort As Integer = 47808
    Friend BACnet_UseBBMD As Boolean = False
    Friend BACnet_BBMDAddress As String = ""
    Friend BACnet_BBMDTimeToLive As Integer = 60
    Friend BACnet_DiscoveryCacheLifetime As Integer = 3600
    Friend BACnet_EnableCOV As Boolean = False
    Friend BACnet_COVLifetime As Integer = 300
    Friend BACnet_MaxObjectsPerRead As Integer = 20

    Friend Host As String = ""
    Friend Failover_Host As String = ""
    Friend AddTagsAutomatically As Boolean = False
    ''' <summary>
    ''' The three SpBFilter arrays start as Nothing, like Tags_To_Publish, while the matching
    ''' Publish_SpB_*_Filter fields below are single strings that start empty.
    ''' </summary>
    Friend SpBFilterGroups() As String = Nothing
    Friend SpBFilterEdgeNodes() As String = Nothing
    Friend SpBFilterDevices() As String = Nothing
    Friend Publish_SpB_Host_Tags_Legacy As Boolean = False ''' left this in for backward compatibility.
    Friend Publish_SpB_Group_ID_Filter As String = ""
    Friend Publish_SpB_Edge_Node_ID_Filter As String = ""
    Friend Publish_SpB_Device_ID_Filter As String = ""
    Friend SpBSCADAHostMode_Legacy As String = "" ''' left this in for backward compatibility.
    Friend SpBSCADAHostID As String = ""
    Friend SpBVersion As String = ""

    Friend Publish_Payload_Name As String = ""
    Friend Publish_Include_Payload_Timestamp As Boolean = False
    Friend Publish_Payload_Timestamp_Id As String = ""
    Friend Publish_Payload_Timestamp_Type As String = ""
    Friend Publish_Payload_Timestamp_Format As String = ""
    Friend Publish_Include_Payload_Id As Boolean = False
    Friend Publish_Payload_Id_Name As String = ""
    Friend Publish_Payload_Id As String = ""
    Friend Publish_Values_Id As String = ""
    Friend SpBReorderTimeout As Integer = 0
    Friend SpBMode_Legacy As String = "" ''' left this in for backward compatibility.
    Friend PFXCertificatePassword As String = ""
    Friend Failover_PFXCertificatePassword As String = ""
    Friend Publish_On_Startup As Boolean = False
    Friend EnableMultipleWrite As Boolean = False
    Friend Schema_Type As String = "" '''new Dec 2023
    Friend AzureEventHubHost As String = "" '''new Dec 2023
    Friend AzureTenantId As String = "" '''new Dec 2023
    Friend AzureClientId As String = "" '''new Dec 2023
    Friend AzureClientSecret As String = "" '''new Dec 2023
    Friend AzureSchemaGroup As String = "" '''new Dec 2023
    Friend AzureSchemaGUID As String = "" '''new Dec 2023
    Friend Failover_AzureEventHubHost As String = "" '''new Dec 2023
    Friend Failover_AzureTenantId As String = "" '''new Dec 2023
    Friend Failover_AzureClientId As String = "" '''new Dec 2023
    Friend Failover_AzureClientSecret As String = "" '''new Dec 2023
    Friend Failover_AzureSchemaGroup As String = "" '''new Dec 2023
    Friend Failover_AzureSchemaGUID As String = "" '''new Dec 2023

    ''' <summary>
    ''' Each database engine has its own port field, all starting at 0, so a port stored for one
    ''' engine is kept apart from the others.
    ''' </summary>
    Friend DBProvider As String = "" '''new Dec 2020
    Friend DBServerName As String = "" '''new Dec 2020
    ''' <summary>
    ''' UseTagValueForDBServerName pairs with TagForDBServerName, just as UseTagValueForDatabaseName
    ''' pairs with TagForDatabaseName; both switches start False.
    ''' </summary>
    Friend UseTagValueForDBServerName As Boolean = False '''new Dec 2020
    Friend TagForDBServerName As String = "" '''new Dec 2020
    Friend DBEnableSSL As Boolean = False '''new 5/10/2022 - MySQL
    Friend DBSSLCertificate As String = "" '''new 5/10/2022 - MySQL
    Friend DBSSLKey As String = "" '''new 5/10/2022 - MySQL
    Friend MySQLSSLMode As String = "" '''new 5/10/2022 - MySQL
    Friend CassandraPort As Integer = 0 '''new Dec 2020
    Friend PostgreSQLPort As Integer = 0 '''new Dec 2020
    Friend SQLServerPort As Integer = 0 '''new Dec 2020
    Friend OraclePort As Integer = 0 '''new Dec 2020
    Friend mySQLPort As Integer = 0 '''new Dec 2020
    Friend MariaDBPort As Integer = 0 '''new Dec 2020
    Friend MongoDBPort As Integer = 0 '''new Dec 2020
    Friend InfluxDBPort As Integer = 0 '''new Dec 2020
    Friend InfluxDBVersion As String = "" '''new Dec 2020
    Friend InfluxDBUrl As String = "" '''new Dec 2020
    Friend InfluxDBBucket As String = "" '''new Dec 2020
    Friend InfluxDBOrg As String = "" '''new Dec 2020
    Friend InfluxDBToken As String = "" '''new Dec 2020
    Friend Url As String = "" '''new Dec 2020
    Friend SecretKey As String = "" '''new Dec 2020
    Friend AmazonRegion As String = "" '''new Dec 2020
    Friend Cluster As String = "" '''new Dec 2020
    Friend AccessKey As String = "" '''new Dec 2020
    Friend RedshiftPort As Integer = 0 '''new Dec 2020
    Friend OracleUseTNSNamesFile As Boolean = False '''new Dec 2020
    Friend OracleTNSNamesFolder As String = "" '''new Dec 2020
    Friend DatabaseName As String = "" '''new Dec 2020
    Friend UseTagValueForDatabaseName As Boolean = False '''new Dec 2020
    Friend TagForDatabaseName As String = "" '''new Dec 2020
    Friend UseWinNTAuthentication As Boolean = False '''new Dec 2020
    Friend DBUserName As String = "" '''new Dec 2020
    Friend DBPassword As String = "" '''new Dec 2020
    Friend TrustServerCertificate As Boolean = False '''new Dec 2020
    Friend DBConnectTimeout As Integer = 0 '''new Dec 2020
    Friend DBReconnectTime As Integer = 0 '''new Dec 2020
    Friend DBTimeout As Integer = 0 '''new Dec 2020
    Friend DisableWritingNullValues As Boolean = False '''new Jan 2021
    Friend AllowWrites As Boolean = False '''new Dec 2020
    Friend RetainMessages As Boolean = False '''new Dec 2020
    Friend AzurePartitionKey As String = "" '' new 08-2023
    Friend Failover_AzurePartitionKey As String = "" '' new 08-2023
    Friend ServerCertificateFilePath As String = "" ''new 12/16/2023
    Friend ServerPFXCertificateFilePath As String = "" ''new 12/16/2023
    Friend ServerPFXCertificatePassword As String = ""
    Friend Failover_ServerCertificateFilePath As String = ""
    Friend Failover_ServerPFXCertificateFilePath As String = ""
    Friend Failover_ServerPFXCertificatePassword As String = ""
    Friend OPCUADisableEndpointValidation As Boolean = False ''new 12/2024
    ''' <summary>
    ''' SessionExpiryInterval is UInteger, so it cannot hold a negative interval; it starts at 0.
    ''' </summary>
    Friend SessionExpiryInterval As UInteger = 0
    Friend OPCUAAuthenticationType As String = ""
    Friend OPCUAPFXCertificateFilePath As String = ""
    Friend OPCUAPFXCertificatePassword As String = ""
    Friend Failover_OPCUAAuthenticationType As String = ""
    Friend Failover_OPCUAPFXCertificateFilePath As String = ""
    Friend Failover_OPCUAPFXCertificatePassword As String = ""
    Friend OfflineOnError As Boolean = False
    Friend Include_Tags_For_Period As Boolean = False
    ''' <summary>
    ''' Include_Tags_Time is a Double paired with the Include_Tags_For_Period switch above it, which
    ''' starts False.
    ''' </summary>
    Friend Include_Tags_Time As Double = 0.0
    Friend LastInFirstOut As Boolean = False
    Friend DisableNagle As Boolean = False
    Friend Override_Value_When_Bad_Type_Legacy As String = "" ''' left this in for backward compatibility.
    ''' <summary>
    ''' Value_When_Bad is a Double, so any replacement value stored here must be numeric.
    ''' Override_Value_Hold_Time beside it also starts at 0.0.
    ''' </summary>
    Friend Value_When_Bad As Double = 0.0
    Friend Override_Value_Hold_Time As Double = 0.0
    Friend SpBSubscribe As String = ""
    ''' <summary>
    ''' SpBExcludeMetrics starts as Nothing like the other array fields, so it needs a Nothing check
    ''' before its elements are read.
    ''' </summary>
    Friend SpBExcludeMetrics() As String = Nothing
    Friend Publish_Include_Payload_Timestamp_In_Each_Value As Boolean = False
    Friend Publish_Include_Topic_Id As Boolean = False

End Class
