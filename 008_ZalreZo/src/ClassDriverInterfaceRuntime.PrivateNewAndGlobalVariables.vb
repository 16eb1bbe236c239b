' Sets up the starting state of one driver-interface runtime. The private constructor assigns
' defaults for the communication, broker, cloud, database, publishing and failover settings, and
' creates the empty dictionaries, lists and concurrent queues that hold tag and message state
' while the runtime works. The fields declared with initializers after the constructor get their
' values right after the base constructor call and before the constructor body runs, so every
' member has a defined value once New returns. Because the constructor is Private, instances can
' only be created by code inside this class.
Imports Google.Protobuf
Imports System.Collections.Concurrent
Imports System.Net.Security
Imports MongoDB.Bson

Partial Public Class ClassDriverInterfaceRuntime
    Inherits ClassDriverInterface

#Region " Global Declarations - ClassDriverInterfaceRuntime "

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub New()
        ' The base call must be the first statement in a Visual Basic constructor. It passes empty
        ' name and value arrays. This class's field initializers run right after it and before any
        ' assignment below.
        MyBase.New(New String() {}, New Object() {})

        m_LogDetails = True

        ' Each Kafka communication-status pair starts with an empty tag name and -1 as the last
        ' written value. -1 is the same nothing-written-yet marker used by
        ' m_FailoverStateLastWritten and m_ForceFailoverLastApplied.
        m_KafkaCommBadLastTag = ""
        m_KafkaCommBadLastWritten = -1
        m_KafkaCommGoodLastTag = ""
        m_KafkaCommGoodLastWritten = -1
        m_KafkaCommBufferingLastTag = ""
        m_KafkaCommBufferingLastWritten = -1
        ' All read, write and overall quality counters and timers start at zero. SetOnce and
        ' NeedsPosting start False, so no quality value counts as posted at construction.
        m_Quality_BadReadCount = 0
        m_Quality_GoodReadCount = 0
        m_Quality_BadWriteCount = 0
        m_Quality_GoodWriteCount = 0
        m_Quality_BadCount = 0
        m_Quality_GoodCount = 0
        m_Quality_BadTime = 0
        m_Quality_GoodTime = 0
        m_Quality_SetOnce = False
        m_QualityValueNeedsPosting = False
        m_QualityTrackTime = False
        m_UDIMachineName = "LocalMachineName"
        ' Modbus defaults to an Ethernet master on TCP port 502, the standard Modbus/TCP port. The
        ' serial settings below still get values, so switching m_Connection to serial starts from
        ' a complete configuration.
        m_Connection = ConnectionTypes.Ethernet
        m_ModbusType = ModbusTypes.Master
        m_Simulation = SimulationTypes.StaticReadWrite
        m_IPAddress = "111.111.111.111"
        m_TCPPortNumber = 502
        ' m_ModbusEthernetType and m_SerialType share the SerialTypes enum. The Ethernet side
        ' starts as TCP and the serial side as RTU.
        m_ModbusEthernetType = SerialTypes.TCP
        m_SerialPortNumber = 1
        m_SerialPortName = "/dev/ttyS0"
        m_SerialType = SerialTypes.RTU
        ' Together with the next three lines this gives the common 9600 baud, 8 data bits, no
        ' parity, 1 stop bit serial framing.
        m_BaudRate = BaudRateTypes.BaudRate_9600
        m_DataBits = DataBitsTypes.DataBits_8
        m_Parity = ParityTypes.None
        m_StopBits = StopBitsTypes.One
        m_RTSEnable = False
        m_DisableNagle = True
        m_EnableSingleWrite = True
        m_EnableMultipleWrite = True
        m_Timeout = 1000
        m_ModbusSlaveDeviceAddress = 1
        m_ModbusDelayBetweenPackets = 0
        ' A failed request is retried up to 3 times, and 3 bad messages take the device offline,
        ' because m_OfflineOnError starts True. m_CheckToReturnToOnlineRate sets how often an
        ' offline device is checked again.
        m_NumberOfRetries = 3
        m_NumberOfBadMessagesToOffline = 3
        m_OfflineOnError = True
        m_CheckToReturnToOnlineRate = 60
        ' Processor defaults for the Logix, classic and Siemens families are all set here,
        ' whichever family is used. The backplane/slot and rack/slot pairs below belong to them.
        m_ABLogixProcessorType = ABlogixProcessorTypes.ControlLogix
        m_ABClassicProcessorType = ABProcessorTypes.PLC5
        m_SiemensProcessorType = SiemensProcessorTypes.S7_1500
        m_SiemensLinkType = SiemensLinkTypes.PC
        m_Backplane = 1
        m_Slot = 0
        m_SiemensRack = 0
        m_SiemensSlot = 1
        m_Simulate = False
        m_Gateway = False
        ' The CSP and EIP drivers each keep their own port field. 44818 is the standard
        ' EtherNet/IP TCP port.
        m_ABDriver = ABDriverTypes.CSP
        m_TransactionTimeout = 1000
        m_ConnectionTimeout = 2500
        m_AB_CSP_TCPPortNumber = 2222
        m_AB_EIP_TCPPortNumber = 44818
        m_ChannelsPerDriverInterface = 1
        m_SSL = False
        ' TLS 1.3 is preselected but has no effect on its own, because m_SSL starts False.
        m_TLSVersion = ClassOASProperties.TLSVersions.TLS13
        m_UserName = ""
        m_Password = ""
        m_LastWill = ""
        m_KeepAliveTime = 60
        ' 0UI is an unsigned literal, matching a UInteger session-expiry field.
        m_SessionExpiryInterval = 0UI
        m_ReconnectTime = 1
        m_MQTTBufferTimeout = 0
        ' Up to 30000 MQTT messages can be buffered. A buffer timeout of 0 goes with it.
        m_MQTTMaxBufferMessages = 30000
        m_RetainMessages = False
        m_MQTTProtcolVersion = ClassOASProperties.MQTTProtcolVersions.V311
        ' The primary and failover Kafka bootstrap servers both default to localhost on port 9092.
        ' The failover security, SASL and SSL fields that follow start with the same values as
        ' their primary counterparts.
        m_Kafka_BootstrapServers = "localhost:9092"
        m_Kafka_SecurityProtocol = ClassOASProperties.KafkaSecurityProtocols.Plaintext
        m_Kafka_SaslMechanism = ClassOASProperties.KafkaSaslMechanisms.Plain
        m_Kafka_SaslUsername = ""
        m_Kafka_SaslPassword = ""
        m_Kafka_SslCaLocation = ""
        m_Kafka_SslCaPem = ""
        m_Kafka_Acks = ClassOASProperties.KafkaAcks.Leader
        ' Batch size 1000000 and the other Kafka limits below are plain numeric defaults. They are
        ' kept as separate fields so each can be overridden on its own.
        m_Kafka_BatchNumMessages = 10000
        m_Kafka_BatchSize = 1000000
        m_Kafka_ClientId = "oas-kafka"
        m_Kafka_CompressionType = ClassOASProperties.KafkaCompressionTypes.None
        m_Kafka_LingerMs = 5
        m_Kafka_MaxInFlight = 1000000
        m_Kafka_MessageMaxBytes = 1000000
        m_Kafka_MessageTimeoutMs = 300000
        m_Kafka_QueueBufferingMaxKbytes = 1048576
        m_Kafka_QueueBufferingMaxMessages = 100000
        m_Kafka_RequestTimeoutMs = 30000
        m_Kafka_SocketConnectionSetupTimeoutMs = 30000
        m_Kafka_SocketKeepaliveEnable = False
        m_Kafka_SocketTimeoutMs = 60000
        m_Kafka_SslCertificateLocation = ""
        m_Kafka_SslCertificatePem = ""
        m_Kafka_SslKeyLocation = ""
        m_Kafka_SslKeyPassword = ""
        m_Kafka_SslKeyPem = ""
        m_Kafka_SslKeystoreLocation = ""
        m_Kafka_SslKeystorePassword = ""
        m_Kafka_TransactionTimeoutMs = 60000
        m_Kafka_Failover_BootstrapServers = "localhost:9092"
        m_Kafka_Failover_SecurityProtocol = ClassOASProperties.KafkaSecurityProtocols.Plaintext
        m_Kafka_Failover_SaslMechanism = ClassOASProperties.KafkaSaslMechanisms.Plain
        m_Kafka_Failover_SaslUsername = ""
        m_Kafka_Failover_SaslPassword = ""
        m_Kafka_Failover_SslCaLocation = ""
        m_Kafka_Failover_SslCaPem = ""
        m_Kafka_Failover_SslCertificateLocation = ""
        m_Kafka_Failover_SslCertificatePem = ""
        m_Kafka_Failover_SslKeyLocation = ""
        m_Kafka_Failover_SslKeyPassword = ""
        m_Kafka_Failover_SslKeyPem = ""
        m_Kafka_Failover_SslKeystoreLocation = ""
        m_Kafka_Failover_SslKeystorePassword = ""
        m_Kafka_AutomaticallyCreateTopics = True
        m_Kafka_ReplicationFactor = -1
        m_Kafka_NumberPartitions = -1
        m_Snowflake_TransportType = ClassOASProperties.SnowflakeTransportTypes.REST_x_API
        m_Snowflake_AccountIdentifier = ""
        m_Snowflake_AccountHostOverride = ""
        m_Snowflake_User = ""
        m_Snowflake_AuthType = ClassOASProperties.SnowflakeAuthTypes.Key_x_Pair_x_JWT
        m_Snowflake_PrivateKeyPem = ""
        m_Snowflake_PrivateKeyPath = ""
        m_Snowflake_PrivateKeyPassphrase = ""
        m_Snowflake_ProgrammaticAccessToken = ""
        m_Snowflake_IngestHostOverride = ""
        m_Snowflake_Database = ""
        m_Snowflake_SchemaName = ""
        m_Snowflake_Table = ""
        m_Snowflake_Pipe = ""
        m_Snowflake_ChannelName = ""
        m_Snowflake_CreateTableIfMissing = False
        m_Snowflake_FailOnUncommittedRows = False
        m_Snowflake_ColumnMap = ""
        ' 3145728 is 3 × 1024 × 1024, so a single Snowflake request is capped at 3 MiB by default.
        m_Snowflake_MaxRequestBytes = 3145728
        m_Snowflake_MaxLatencyMs = 1000
        m_Snowflake_Compression = ClassOASProperties.SnowflakeCompressionTypes.Gzip
        m_Snowflake_RequestTimeoutMs = 30000
        m_Snowflake_MaxRetries = 3
        m_Snowflake_RetryBackoffMs = 500
        m_Snowflake_EnableValidation = False
        m_Snowflake_ValidationInterval = 300
        m_Snowflake_ValidationErrorAction = ClassOASProperties.SnowflakeValidationErrorActions.Raise_x_System_x_Error
        m_Snowflake_Validation_RowsInserted = False
        m_Snowflake_Validation_RowsInsertedTag = ""
        m_Snowflake_Validation_RowsErrorCount = False
        m_Snowflake_Validation_RowsErrorCountTag = ""
        m_Snowflake_Validation_LastErrorMessage = False
        m_Snowflake_Validation_LastErrorMessageTag = ""
        m_Snowflake_Validation_LatencyMs = False
        m_Snowflake_Validation_LatencyMsTag = ""
        m_Snowflake_Validation_LastCommittedOffset = False
        m_Snowflake_Validation_LastCommittedOffsetTag = ""
        ' The Snowflake failover account fields start empty, unlike Kafka's failover server, which
        ' starts with a concrete default.
        m_Snowflake_Failover_AccountIdentifier = ""
        m_Snowflake_Failover_AccountHostOverride = ""
        m_Snowflake_Failover_User = ""
        m_Snowflake_Failover_PrivateKeyPem = ""
        m_Snowflake_Failover_PrivateKeyPath = ""
        m_Snowflake_Failover_PrivateKeyPassphrase = ""
        m_Snowflake_Failover_ProgrammaticAccessToken = ""
        m_Snowflake_Failover_Database = ""
        m_Snowflake_Failover_SchemaName = ""
        m_Snowflake_Failover_Table = ""
        m_Snowflake_Failover_Pipe = ""
        m_Kafka_EnableSchemaRegistry = False
        m_Kafka_SchemaRegistryUrl = ""
        m_Kafka_SchemaRegistryUsername = ""
        m_Kafka_SchemaRegistryApiKey = ""
        m_Kafka_Failover_SchemaRegistryUrl = ""
        m_Kafka_Failover_SchemaRegistryUsername = ""
        m_Kafka_Failover_SchemaRegistryApiKey = ""
        m_Kafka_SchemaSubjectName = ""
        ' Output format Default with empty Avro schema and schema map fields.
        ' m_Kafka_ForceAvroBinary stays False, so Avro-specific settings stay inactive.
        m_OutputFormat = ClassOASProperties.KafkaOutputFormats.Default
        m_AvroSchema = ""
        m_AvroSchemaMap = ""
        m_BatchedMessages = True
        m_Kafka_ForceAvroBinary = False
        ' SNMP uses the standard ports 161 for requests and 162 for traps. It defaults to v2c with
        ' read community "public" and an empty write community.
        m_SNMP_Port = 161
        m_SNMP_Version = ClassOASProperties.SNMPVersions.v2c
        m_SNMP_ReadCommunity = "public"
        m_SNMP_WriteCommunity = ""
        m_SNMP_V3User = ""
        m_SNMP_V3AuthProtocol = ClassOASProperties.SNMPAuthProtocols.SHA1
        m_SNMP_V3AuthPassword = ""
        m_SNMP_V3PrivProtocol = ClassOASProperties.SNMPPrivProtocols.AES128
        m_SNMP_V3PrivPassword = ""
        m_SNMP_V3ContextName = ""
        ' At most 20 OIDs go into one request. 10 is the repetition count for bulk retrieval.
        m_SNMP_MaxOidsPerRequest = 20
        m_SNMP_MaxRepetitions = 10
        m_SNMP_Timeout = 3000
        m_SNMP_ReceiveTraps = False
        m_SNMP_TrapPort = 162
        m_MaxTagsPerPublish = 1000
        ' Certificate creation starts enabled while every certificate and PFX path stays empty.
        m_CreateCertificate = True
        m_CertificateFilePath = ""
        m_PrivateKeyFilePath = ""
        m_PFXCertificateFilePath = ""
        m_PFXCertificatePassword = ""
        m_ServerCertificateFilePath = ""
        m_ServerPFXCertificateFilePath = ""
        m_ServerPFXCertificatePassword = ""
        m_IoTEndPoint = ""
        ' 8883 is the standard MQTT-over-TLS port and 1883 the standard plain MQTT port.
        m_AWSBrokerPort = 8883
        m_MQTTPort = 1883
        m_OPCUAServer = ""
        m_OPCUAEndPoint = ""
        m_OPCUAUseSecurity = False
        m_OPCUADomainNameSecurityOverride = ""
        m_OPCUADisableEndpointValidation = False
        m_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
        m_OPCUAUsername = ""
        m_OPCUAPassword = ""
        m_OPCUAPFXCertificateFilePath = ""
        m_OPCUAPFXCertificatePassword = ""
        m_AllowInvalidCertificate = False
        ' OPC UA session, watchdog, publish and reconnect timings start at fixed numbers. Their
        ' units are set by whatever code consumes them, not here.
        m_OPCUAWatchdogTimeout = 60
        m_OPCUASessionTimeout = 600
        m_OPCUAOperationTimeout = 120
        m_OPCUAPublishTimeout = 60
        m_OPCUASecureChannelTimeout = 120
        m_OPCUAMaxKeepAliveTime = 100
        m_OPCUALifetime = 1200
        m_OPCUAMaxNotificationsPerPublish = 0UI
        m_OPCUAPriority = 0
        m_OPCUAWatchdogCycleTime = 30
        m_OPCUAReconnectDelay = 60
        m_OPCUAReconnectTimeout = 60
        ' Namespace index 2 is preset as the default OPC UA namespace.
        m_OPCUADefaultNamespaceIndex = 2
        m_MTConnect_Enable = True
        m_MTConnect_AddTagsAutomatically = True
        m_MTConnect_LiveDataUrl = "http://mtconnect.mazakcorp.com:5610"
        m_Interval = 0.5
        ' Database settings default to the SQL Server provider on localhost, with SSL off.
        m_DBProvider = ClassOASProperties.DriverDBProviderTypes.SQL_x_Server
        m_DBServerName = "localhost"
        m_UseTagValueForDBServerName = False
        m_DBEnableSSL = False
        m_DBSSLCertificate = ""
        m_DBSSLKey = ""
        m_MySQLSSLMode = ClassOASProperties.MySQLSSLModes.Preferred
        ' Each database engine has its own port field holding that engine's customary listening
        ' port. The MySQL and MariaDB fields share 3306.
        m_CassandraPort = 9042
        m_PostgreSQLPort = 5432
        m_SQLServerPort = 1433
        m_OraclePort = 1521
        m_mySQLPort = 3306
        m_MariaDBPort = 3306
        m_MongoDBPort = 27017
        m_InfluxDBPort = 8086
        m_InfluxDBVersion = ClassOASProperties.VersionTypes.V1
        m_InfluxDBUrl = ""
        m_InfluxDBBucket = ""
        m_InfluxDBOrg = ""
        m_InfluxDBToken = ""
        m_Url = ""
        m_SecretKey = ""
        m_AmazonRegion = "us-east-2"
        m_Cluster = ""
        m_AccessKey = ""
        m_RedshiftPort = 5439
        m_OracleUseTNSNamesFile = False
        m_OracleTNSNamesFolder = ""
        m_DatabaseName = ""
        m_UseTagValueForDatabaseName = False
        ' Windows integrated authentication starts enabled, which fits the empty database user
        ' name and password below.
        m_UseWinNTAuthentication = True
        m_DBUserName = ""
        m_DBPassword = ""
        m_TrustServerCertificate = True
        m_DBConnectTimeout = 15
        ' Reuses PublishTopicRefreshSeconds, the same constant behind m_oBIX_WatchLease and
        ' m_BACnet_BBMDTimeToLive. Changing that constant moves all three defaults together.
        m_DBReconnectTime = PublishTopicRefreshSeconds
        m_DBTimeout = 30
        m_AllowWrites = False
        m_DisableWritingNullValues = False
        m_ClientID = OEMSettings.OEM_Short_Product_Name.Replace(" ", "_") & "_Client"
        m_WriteLatestValueOnly = False
        m_ReadAfterWrite = False
        m_SingleWrite = True
        ' Sparkplug B publishing starts with group filter "Group", edge-node filter "Node" and no
        ' device filter.
        m_Publish_SpB_Group_ID_Filter = "Group"
        m_Publish_SpB_Edge_Node_ID_Filter = "Node"
        m_Publish_SpB_Device_ID_Filter = ""
        m_Publish_Selected_Tags = False
        m_LastAppliedTagsToPublish = Nothing
        ' These Sparkplug B dictionaries use the default string comparer, which is ordinal and
        ' case-sensitive. "Pump" and "pump" are therefore separate keys.
        m_SpBTags_To_Publish = New Dictionary(Of String, Object)
        m_SpBTags_For_Writes = New Dictionary(Of String, Object)
        ' Sparkplug B write requests go into a ConcurrentQueue, so they can be enqueued and
        ' dequeued from different threads without an outer lock.
        m_SpBTopicValuesToWrite = New ConcurrentQueue(Of SpBTopicAndValue)
        m_SpBBirthTopics_To_Publish = New Dictionary(Of String, Object)
        m_SpBDeathTopics_To_Publish = New Dictionary(Of String, Object)
        m_SpBBirthActive = New Dictionary(Of String, Object)
        m_SpBNodeBirthsSent = New Dictionary(Of String, Object)
        m_SpBNodeRebirthNeeded = False
        m_SpBDATASendOK = False
        ' The last node-birth time starts at construction time in UTC rather than at a sentinel.
        m_SpBLastNBirthSentDate = DateTime.UtcNow
        m_SpBRebirthNodes = New List(Of Object)
        m_SpBRebirthDevices = New List(Of Object)
        m_SpBTopics_To_Publish = New Dictionary(Of String, Object)
        m_SpBNodeSeq = New Dictionary(Of String, Object)
        m_SpBReadyForDataWrite = False
        m_Publish_Payload_Name = ""
        m_Publish_Include_Payload_Timestamp = False
        m_Publish_Include_Payload_Timestamp_In_Each_Value = False
        m_Publish_Payload_Timestamp_Id = "timestamp"
        m_Publish_Payload_Timestamp_Type = ClassOASProperties.TimestampTypes.ISO_x_8601
        m_Publish_Payload_Timestamp_Format = "yyyy-MM-dd HH:mm:ss.ffffff"
        m_Publish_Include_Payload_Id = False
        m_Publish_Payload_Id_Name = "data"
        m_Publish_Payload_Id = "id"
        m_Publish_Values_Id = "values"
        m_Publish_Tag_Id = "id"
        m_Multiple_Publish_Tag_Ids = False
        ' Extra publish tag IDs start as an empty list, and m_Multiple_Publish_Tag_Ids is False,
        ' so a single "id" key is used.
        m_ListOfPublish_Tag_Ids = New List(Of String)
        m_Publish_Value_Id = "value"
        m_Publish_Include_Quality = True
        m_Publish_Quality_Id = "quality"
        m_Publish_Include_Timestamp = True
        m_Publish_Timestamp_Id = "timestamp"
        m_Publish_Timestamp_Type = ClassOASProperties.TimestampTypes.ISO_x_8601
        m_Publish_Timestamp_Format = "yyyy-MM-dd HH:mm:ss.ffffff"
        m_Publish_Interval = 10
        m_Publish_On_Startup = True
        m_Publish_Latest_Value_Only = True
        m_Publish_Boolean_As_Number = False
        ' No bad-quality override is applied by default. The 60 hold time and replacement value 0
        ' only matter once an override type is chosen.
        m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.None
        m_Override_Value_Hold_Time = 60
        m_Value_When_Bad = 0
        ' All tags go out under one topic named "oas_tags", and the topic ID is included in the
        ' payload.
        m_Publish_All_Tags_As_One_Topic = True
        m_Publish_Topic_ID = "oas_tags"
        m_Publish_Include_Topic_Id = True
        m_Include_All_Tags_Each_Publish = False
        m_Include_Tags_For_Period = False
        m_Include_Tags_Time = 0
        ' Publishing is continuous, so the empty trigger tag and the False-to-True digital trigger
        ' stay unused until the publish type changes.
        m_Publish_Type = ClassOASProperties.PublishTypes.Continuous
        m_Publish_Trigger_Tag = ""
        m_Publish_Digital_Trigger_Type = ClassOASProperties.EventPublishTypes.False_x_to_x_True
        ' TimeSpan.FromHours(0) is 00:00:00, so a time-of-day publish defaults to midnight.
        m_Publish_Time_of_Day = TimeSpan.FromHours(0)
        m_Azure_Type = ClassOASProperties.AzureTypes.IoT_x_Hub
        m_Schema_Type = ClassOASProperties.SchemaTypes.None
        m_AzureEventHubHost = ""
        m_AzureTenantId = ""
        m_AzureClientId = ""
        m_AzureClientSecret = ""
        m_AzureSchemaGroup = ""
        m_AzureSchemaGUID = ""
        m_AzureIoTDeviceID = ""
        ' Store-and-forward, last-in-first-out ordering and failover all start off.
        m_EnableStoreAndForward = False
        m_LastInFirstOut = False
        m_EnableFailover = False
        m_Failover_IPAddress = "111.111.111.111"
        m_Failover_TCPPortNumber = 502
        m_Failover_SerialPortNumber = 1
        m_Failover_SerialPortName = "/dev/ttyS0"
        m_Failover_BaudRate = BaudRateTypes.BaudRate_9600
        m_Failover_DataBits = DataBitsTypes.DataBits_8
        m_Failover_Parity = ParityTypes.None
        m_Failover_StopBits = StopBitsTypes.One
        m_Failover_RTSEnable = False
        m_Failover_Backplane = 1
        m_Failover_Slot = 0
        m_Failover_SiemensRack = 0
        m_Failover_SiemensSlot = 1
        m_Failover_AB_CSP_TCPPortNumber = 2222
        m_Failover_AB_EIP_TCPPortNumber = 44818
        m_Failover_UserName = ""
        m_Failover_Password = ""
        m_Failover_CreateCertificate = True
        m_Failover_CertificateFilePath = ""
        m_Failover_PrivateKeyFilePath = ""
        m_Failover_PFXCertificateFilePath = ""
        m_Failover_PFXCertificatePassword = ""
        m_Failover_ServerCertificateFilePath = ""
        m_Failover_ServerPFXCertificateFilePath = ""
        m_Failover_ServerPFXCertificatePassword = ""
        m_Failover_IoTEndPoint = ""
        m_Failover_AWSBrokerPort = 8883
        m_Failover_MQTTPort = 1883
        m_Failover_OPCUAServer = ""
        m_Failover_OPCUAEndPoint = ""
        m_Failover_OPCUAUseSecurity = False
        m_Failover_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
        m_Failover_OPCUAUsername = ""
        m_Failover_OPCUAPassword = ""
        m_Failover_OPCUAPFXCertificateFilePath = ""
        m_Failover_OPCUAPFXCertificatePassword = ""
        m_Failover_MTConnect_LiveDataUrl = "http://mtconnect.mazakcorp.com:5610"
        m_Host = "localhost"
        m_Failover_Host = "localhost"
        m_AddTagsAutomatically = True
        m_SpBMode = ClassOASProperties.SpBModes.Host_x_App
        m_SpBSCADAHostMode = ClassOASProperties.SpBSCADAHostModes.Self_x_Hosted
        m_SpBSCADAHostID = OEMSettings.OEM_Short_Product_Name.Replace(" ", "_") & "_Host"
        ' In MQTT the "#" wildcard matches every level below it, so this subscribes to all topics
        ' under spBv1.0.
        m_SpBSubscribe = "spBv1.0/#"
        m_SpBVersion = ClassOASProperties.SpBVersions.V3_0
        ' Reuses oBIX_ShutdownWaitMs as the Sparkplug B reorder timeout, so both share that
        ' constant's value.
        m_SpBReorderTimeout = oBIX_ShutdownWaitMs
        ' The filter and exclude arrays start empty rather than Nothing, so they can be enumerated
        ' without a null check.
        m_SpBFilterGroups = New String() {}
        m_SpBFilterEdgeNodes = New String() {}
        m_SpBFilterDevices = New String() {}
        m_SpBExcludeMetrics = New String() {}
        m_InTimerRoutine = False
        m_TimerCheckCount = 0
        ' -1L is a Long literal. It cannot equal a real driver count, so the first count seen is
        ' treated as a change.
        m_LastUDIDriverCount = -1L
        m_UDIDriverCountIsSameCount = 0
        ' Setting the last reconnect times about a century back means any elapsed-time check
        ' against them sees roughly 100 years on the first pass.
        m_LastReconnectTime = DateTime.UtcNow.AddYears(-100)
        m_LastFailoverReconnectTime = DateTime.UtcNow.AddYears(-100)
        m_LastFailoverMode = FailOverState.FirstConnect
        m_UseFailOverSettings = False
        m_ModbusPacketPolls = 0
        m_ModbusPacketFailures = 0
        m_ModbusConnectTries = 0
        m_ModbusConnectFailures = 0
        ' Change flags start False, so nothing is rebuilt until a property change sets one of
        ' them.
        m_OneOfTheConnectionPropertiesHasChanged = False
        m_OneOfPublishPropertiesHasChanged = False
        m_OneOfPublishSpBPropertiesHasChanged = False
        m_HostTagChanged = False
        m_ValuesPublishedOnce = False
        m_ResetTags = False
        m_NeedsUpdateTags = False
        ' Tag bookkeeping pairs each dictionary with a HaveBeen/Needs flag. Both parts start empty
        ' or False.
        m_TagConfigAll = New Dictionary(Of String, Object)
        m_TagsToRemoveFromUDI = New Dictionary(Of String, Object)
        m_NeedsUpdateDynamicTags = False
        m_DyncamicTagConfig = New Dictionary(Of String, Object)
        m_UDIDeviceReadTags = New Dictionary(Of String, Object)
        m_TagsAdded = New Dictionary(Of String, Object)
        m_TagsHaveBeenAdded = False
        m_DyncamicTagsAdded = New Dictionary(Of String, Object)
        m_DynamicTagsHaveBeenAdded = False
        m_TagsRemoved = New Dictionary(Of String, Object)
        m_TagsHaveBeenRemoved = False
        IsShutdown = False
        m_Run = False
        m_AddValuesPostedAsBad = False
        ' Each work queue or list below is paired with an Available flag that starts False.
        m_WriteValuesQueue = New ConcurrentQueue(Of Object())
        m_WriteValuesAvailable = False
        m_DeviceReadItems = New List(Of Object)
        m_DeviceReadItemsAvailable = False
        m_RawValues = New ConcurrentQueue(Of Object())
        m_RawValuesAvailable = False
        m_DriverInterfaceBadCount = 0
        m_ModbusReadWasDeviceException = False
        m_ModbusReadWasAddressError = False
        ' Holds the bytes of the CAN bus message currently being received, starting empty.
        m_CurrentCANBusReceiveList = New List(Of Byte)
        m_CANBusReceivedMessages = New Dictionary(Of String, Object)
        ' The Previous flags for MQTT, Kafka, Snowflake, AWS and OPC UA all start False. The
        ' Snowflake tag count starts at -1, which no real count can equal.
        m_PreviousMQTT = False
        m_PreviousKafka = False
        m_PreviousSnowflake = False
        m_LastSentSnowflakeTagCount = -1
        m_PreviousAWS = False
        m_PreviousOPCUA = False
        ' SyncLock needs a reference-type target. A private object created once per instance
        ' serves that purpose.
        m_SyncLockForUDIDriverProperties = New Object
        m_TagsMonitoredToPublish = New Dictionary(Of String, Object)
        m_PublishTagIds = New Dictionary(Of String, String)
        m_PublishExtraTagIds = New Dictionary(Of String, List(Of String))(StringComparer.Ordinal)
        m_PublishDataQueue = New ConcurrentQueue(Of Object())
        m_HoldPublishTagValues = New Dictionary(Of String, Object)
        m_HoldTagsForPeriod = New Dictionary(Of String, Object)
        ' Tag values waiting to be published are held in a thread-safe ClassClientTagData queue.
        m_PublishTagValuesQueue = New ConcurrentQueue(Of ClassClientTagData)
        m_PublishTagValuesNewLastestValues = New Dictionary(Of String, Object)
        m_LastPublishDateTimeIsSet = False
        m_PreviouslyOff = False
        m_NeedsPublish = False
        m_LastDayExecuted = 0
        m_FakeModbusComm = False
        m_AzureWriteValuesQueue = New ConcurrentQueue(Of List(Of Object))
        m_OPCSystemsClassDriver_EnableByTagXXXXXXX_Added = False
        m_oBIX_LobbyUrl = ""
        m_Failover_oBIX_LobbyUrl = ""
        m_oBIX_Version = ClassOASProperties.oBIXVersions.Auto
        m_oBIX_Binding = ClassOASProperties.oBIXBindings.REST
        m_oBIX_Encoding = ClassOASProperties.oBIXEncodings.Auto
        m_oBIX_ReadMode = ClassOASProperties.oBIXReadModes.Auto
        m_oBIX_WatchLease = PublishTopicRefreshSeconds
        m_oBIX_MaxItemsPerRequest = 100
        m_oBIX_ImportAlarms = False
        m_oBIX_AlarmSubjectHref = ""
        m_oBIX_AlarmType = ClassOASProperties.AEAlarmTypes.Digital
        m_oBIX_AlarmGroupSource = ClassOASProperties.oBIXAlarmGroupSources.Static
        m_oBIX_AlarmGroup = ""
        m_oBIX_AlarmGroupChild = ""
        ' Alarm priority is read from a child named "priority", with a default priority of 1 and
        ' static alarm grouping.
        m_oBIX_AlarmPriorityChild = "priority"
        m_oBIX_AlarmDefaultPriority = 1
        m_oBIX_AlarmAckRemote = False
        m_oBIX_Tags = New List(Of ClassDriverInterfaceTagAndDelegate)
        ' oBIX client access and write counting each get their own lock object, so the two can be
        ' held independently.
        m_oBIX_ClientLock = New Object
        m_oBIX_WriteCountLock = New Object
        m_oBIX_Counters = New oBIXDriver.ObixDriverCounters()
        ' The write log gets a clock function rather than a single reading, so every invocation
        ' returns the current Environment.TickCount64. That value is a 64-bit millisecond count
        ' since system start.
        m_oBIX_WriteLog = New oBIXDriver.ObixWriteLog(oBIXDriver.ObixSessionLog.Engine, Function() Environment.TickCount64)
        m_PublishTagPositions = New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        m_SchemaProblemsLogged = New HashSet(Of String)(StringComparer.Ordinal)
        ' No Snowflake reported map exists yet, and schema handling starts in formatter-only mode.
        m_SnowflakeReportedMap = Nothing
        m_SchemaFormatterOnly = True
    End Sub

    ''' <summary>
    ''' Has no initializer, so it stays Nothing until assigned outside the constructor.
    ''' </summary>
    Private m_DriverInterfaceDictionaryKey As String

    ''' <summary>
    ''' A field initializer creates one Sparkplug B converter per runtime instance, before the
    ''' constructor body runs.
    ''' </summary>
    Private spBConvert As New SparkplugBLibrary.convert
#End Region

#Region "Global Variables"
    ''' <summary>
    ''' System error flags start False, meaning none of these errors has been raised yet.
    ''' </summary>
    Private m_SystemError02 As Boolean = False
    Private m_SystemError03 As Boolean = False
    Private m_SystemError04 As Boolean = False
    Private m_SystemError05 As Boolean = False
    Private m_SystemError06 As Boolean = False

    Private m_SystemErrorModbusLicense01 As Boolean = False
    Private m_SystemErrorModbusComm01 As Boolean = False
    Private m_SystemErrorModbusComm02 As Boolean = False
    Private m_SystemErrorModbusComm03 As Boolean = False
    Private m_SystemErrorModbusComm04 As Boolean = False
    Private m_SystemErrorModbusComm05 As Boolean = False
    Private m_SystemErrorModbusComm06 As Boolean = False
    Private m_SystemErrorModbusComm07 As Boolean = False

    Private m_SystemErrorCANBusComm01 As Boolean = False
    Private m_SystemErrorCANBusComm03 As Boolean = False

    ''' <summary>
    ''' Duplicate-tracking dictionaries for Sparkplug B metric names, name casing and topics are
    ''' created by field initializers, not by the constructor.
    ''' </summary>
    Private m_SpBDuplicateMetriceNameList As New Dictionary(Of String, Object)
    Private m_SpBDuplicateMetriceCaseList As New Dictionary(Of String, Object)
    Private m_SpBDuplicateTopicList As New Dictionary(Of String, Object)
    Private m_Last_Hold_Values As New Dictionary(Of String, Object)
    Private m_SystemErrorInvalidPublish_SpB_Group_ID_Filter As Boolean = False
    Private m_SystemErrorInvalidPublish_SpB_Edge_Node_ID_Filter As Boolean = False

#End Region
#Region "Communications"
#Region "Preamble"
    'Connection : Ethernet or Serial
    'Modbus Type : Master or Slave. A Slave is a server.
    'Simulation : Simulates modbus simulation from current registers or static values a user can write too.

#End Region



    ''' <summary>
    ''' Starts disabled, with no enable-by-tag and no enable tag name. The current and previous
    ''' EnableToUse values both start False.
    ''' </summary>
    Private m_Enable As Boolean = False
    Private m_EnableByTag As Boolean = False
    Private m_EnableTag As String = ""
    Private m_GoodQualityWhenDisabled As Boolean = False
    Private m_EnableToUse As Boolean = False
    Private m_PreviousEnableToUse As Boolean = False
    Private m_PrevEnableToUseForCommTime As Boolean = False

    ''' <summary>
    ''' Each communication statistic is a Boolean switch paired with the name of the tag it writes
    ''' to. All start off with empty names.
    ''' </summary>
    Private m_Comm_BadCount As Boolean = False
    Private m_Comm_BadCountTag As String = ""
    Private m_Comm_BadReadCount As Boolean = False
    Private m_Comm_BadReadCountTag As String = ""
    Private m_Comm_BadTime As Boolean = False
    Private m_Comm_BadTimeTag As String = ""
    Private m_Comm_BadWriteCount As Boolean = False
    Private m_Comm_BadWriteCountTag As String = ""
    Private m_Comm_GoodCount As Boolean = False
    Private m_Comm_GoodCountTag As String = ""
    Private m_Comm_GoodReadCount As Boolean = False
    Private m_Comm_GoodReadCountTag As String = ""
    Private m_Comm_GoodTime As Boolean = False
    Private m_Comm_GoodTimeTag As String = ""
    Private m_Comm_GoodWriteCount As Boolean = False
    Private m_Comm_GoodWriteCountTag As String = ""
    Private m_Comm_CountReset As Boolean = False
    Private m_Comm_CountResetTag As String = ""
    Private m_Comm_Bad As Boolean = False
    Private m_Comm_BadTag As String = ""
    Private m_Comm_Good As Boolean = False
    Private m_Comm_GoodTag As String = ""
    Private m_Comm_Buffering As Boolean = False
    Private m_Comm_BufferingTag As String = ""
    ''' <summary>
    ''' Failover monitoring starts off, with no failover state tag.
    ''' </summary>
    Private m_MonitorFailover As Boolean = False
    Private m_FailoverStateTag As String = ""

    Private m_BACnet_LocalAddress As String = ""
    Private m_BACnet_LocalPort As Integer = 47808
    Private m_BACnet_UseBBMD As Boolean = False
    Private m_BACnet_BBMDAddress As String = ""
    Private m_BACnet_BBMDTimeToLive As Integer = PublishTopicRefreshSeconds
    Private m_BACnet_DiscoveryCacheLifetime As Integer = 3600
    Private m_BACnet_EnableCOV As Boolean = False
    Private m_BACnet_COVLifetime As Integer = 300
    Private m_BACnet_MaxObjectsPerRead As Integer = 20

    Private m_FailoverStateLastWritten As Integer = -1 'Track what was last writtent to the tag.

    ''' <summary>
    ''' Forcing failover by tag starts off. m_ForceFailoverLastApplied starts at -1, so a first
    ''' applied value always differs from it.
    ''' </summary>
    Private m_ForceFailoverByTag As Boolean = False
    Private m_ForceFailoverTag As String = ""
    Private m_ForceFailoverTagValue As Boolean = False
    Private m_ForceFailoverLastApplied As Integer = -1
    Private m_ForceFailoverEventTagName As String = ""
    Private m_ForceFailoverEventTagSource As String = ""

    Private m_OPCSystemsClassDriver_Comm_CountResetXXX_Added As Boolean = False

    Private m_OPCSystemsClassDriver_TagForPublishEvent_Added As Boolean = False

    ''' <summary>
    ''' The default Kafka schema key, text and error message start empty.
    ''' </summary>
    Private m_KafkaDefaultSchemaKey As String = ""
    Private m_KafkaDefaultSchemaText As String = ""
    Private m_KafkaDefaultSchemaError As String = ""
#End Region

#Region "Timer Control Properties"


    ''' <summary>
    ''' State flag which indicates the timer routine is running to prevent reentry into the timer routine until completed
    ''' by Thread 
    ''' </summary>
    ''' <remarks></remarks>
    Private m_AllowedToRun As Boolean = False

    ''' <summary>
    ''' Stops this timer routine from running in the thread scheduler when set True.
    ''' </summary>
    ''' <remarks></remarks>
    Private TimerChangedForThreadControlForDriverInterfaces As Boolean = False

#End Region
End Class
