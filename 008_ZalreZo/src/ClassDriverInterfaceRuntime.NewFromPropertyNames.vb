' Builds a runtime driver interface from parallel arrays of property names and values. The base
' class takes both arrays first. The constructor then gives a long run of runtime fields a
' starting value and creates the dictionaries, queues, lists and lock objects that instance state
' lives in. Only after that does it call ApplyPropertySet on the set that GetPropertySet returns.
' Most collections start empty rather than Nothing, so they can be enumerated or added to straight
' after construction; the two fields set to Nothing are the exceptions.
Imports System.IO.Ports
Imports System.Collections.Concurrent
Imports System.Security
Imports System.Threading.Thread
Imports System.Net.Security
Imports BrateRa

Imports ASCommStd
Imports NormeTra.UaClient
Imports NormeTra.UaBase
Imports NormeTra.UaServer

Imports BACnet


Partial Public Class ClassDriverInterfaceRuntime

    '******************************************************************************************************
    '*                       Routines used to define this driver interface                        *
    '******************************************************************************************************

    Public Sub New(ByVal PropertyNames() As String, ByVal Values() As Object)
        ' The base configuration takes the given names and values first; every runtime field then
        ' gets its default here, before the configuration's property set is applied at the end.
        ' A default moved after that call would overwrite the value passed in.
        MyBase.New(PropertyNames, Values)
        ' Detail logging is the only Boolean in this opening group that starts True.
        m_LogDetails = True
        ' One Sparkplug B converter is created here per instance, before any of the Sparkplug
        ' state further down.
        spBConvert = New SparkplugBLibrary.convert()
        ' Each system-error flag starts cleared, so a new instance carries no error state from any
        ' earlier instance.
        m_SystemError02 = False
        m_SystemError03 = False
        m_SystemError04 = False
        m_SystemError05 = False
        m_SystemError06 = False
        m_SystemErrorModbusLicense01 = False
        m_SystemErrorModbusComm01 = False
        m_SystemErrorModbusComm02 = False
        m_SystemErrorModbusComm03 = False
        m_SystemErrorModbusComm04 = False
        m_SystemErrorModbusComm05 = False
        m_SystemErrorModbusComm06 = False
        m_SystemErrorModbusComm07 = False
        m_SystemErrorCANBusComm01 = False
        m_SystemErrorCANBusComm03 = False
        ' The three duplicate-tracking dictionaries and the last-held values start empty on every
        ' construction, so nothing carries over between instances.
        m_SpBDuplicateMetriceNameList = New Dictionary(Of String, Object)()
        m_SpBDuplicateMetriceCaseList = New Dictionary(Of String, Object)()
        m_SpBDuplicateTopicList = New Dictionary(Of String, Object)()
        m_Last_Hold_Values = New Dictionary(Of String, Object)()
        m_SystemErrorInvalidPublish_SpB_Group_ID_Filter = False
        m_SystemErrorInvalidPublish_SpB_Edge_Node_ID_Filter = False
        ' Both enable flags and m_EnableToUse start False, so the instance starts disabled; each
        ' Previous copy also starts False, so current and previous compare equal until one side is
        ' set.
        m_Enable = False
        m_EnableByTag = False
        m_EnableTag = ""
        m_GoodQualityWhenDisabled = False
        m_PreviousGoodQualityWhenDisabled = False
        m_EnableToUse = False
        m_PreviousEnableToUse = False
        m_PrevEnableToUseForCommTime = False
        ' Each Comm_* option is a pair: a Boolean switch, starting off, and the tag name it goes
        ' with, starting empty; a new option of this kind follows the same two-field pattern.
        m_Comm_BadCount = False
        m_Comm_BadCountTag = ""
        m_Comm_BadReadCount = False
        m_Comm_BadReadCountTag = ""
        m_Comm_BadTime = False
        m_Comm_BadTimeTag = ""
        m_Comm_BadWriteCount = False
        m_Comm_BadWriteCountTag = ""
        m_Comm_GoodCount = False
        m_Comm_GoodCountTag = ""
        m_Comm_GoodReadCount = False
        m_Comm_GoodReadCountTag = ""
        m_Comm_GoodTime = False
        m_Comm_GoodTimeTag = ""
        m_Comm_GoodWriteCount = False
        m_Comm_GoodWriteCountTag = ""
        m_Comm_CountReset = False
        m_Comm_CountResetTag = ""
        m_Comm_Bad = False
        m_Comm_BadTag = ""
        m_Comm_Good = False
        m_Comm_GoodTag = ""
        m_Comm_Buffering = False
        m_Comm_BufferingTag = ""
        ' Failover monitoring follows the same switch-plus-tag-name pattern, off and empty.
        m_MonitorFailover = False
        m_FailoverStateTag = ""
        m_BACnet_LocalAddress = ""
        ' 47808 is the standard BACnet/IP UDP port; the local address is left empty.
        m_BACnet_LocalPort = 47808
        m_BACnet_UseBBMD = False
        m_BACnet_BBMDAddress = ""
        ' The BBMD time-to-live takes the shared PublishTopicRefreshSeconds constant, as do
        ' m_DBReconnectTime and m_oBIX_WatchLease below, so changing that constant moves all three
        ' defaults together.
        m_BACnet_BBMDTimeToLive = PublishTopicRefreshSeconds
        m_BACnet_DiscoveryCacheLifetime = 3600
        m_BACnet_EnableCOV = False
        m_BACnet_COVLifetime = 300
        m_BACnet_MaxObjectsPerRead = 20
        ' These LastWritten and LastApplied markers start at -1, kept apart from the 0 and False
        ' used for counts and flags, while their tag-name partners start empty.
        m_FailoverStateLastWritten = -1
        m_ForceFailoverByTag = False
        m_ForceFailoverTag = ""
        m_ForceFailoverTagValue = False
        m_ForceFailoverLastApplied = -1
        m_KafkaCommBadLastTag = ""
        m_KafkaCommBadLastWritten = -1
        m_KafkaCommGoodLastTag = ""
        m_KafkaCommGoodLastWritten = -1
        m_KafkaCommBufferingLastTag = ""
        m_KafkaCommBufferingLastWritten = -1
        ' Quality counts start at 0 and the good and bad times at 0.0, with the set-once,
        ' needs-posting and time-tracking flags all False.
        m_Quality_BadReadCount = 0
        m_Quality_GoodReadCount = 0
        m_Quality_BadWriteCount = 0
        m_Quality_GoodWriteCount = 0
        m_Quality_BadCount = 0
        m_Quality_GoodCount = 0
        m_Quality_BadTime = 0.0
        m_Quality_GoodTime = 0.0
        m_Quality_SetOnce = False
        m_QualityValueNeedsPosting = False
        m_QualityTrackTime = False
        m_UDIMachineName = "LocalMachineName"
        ' The connection defaults describe a Modbus master over Ethernet; 502 is the registered
        ' Modbus/TCP port, and the Ethernet framing is chosen from the SerialTypes enum as TCP.
        m_Connection = ConnectionTypes.Ethernet
        m_ModbusType = ModbusTypes.Master
        m_Simulation = SimulationTypes.StaticReadWrite
        m_IPAddress = "111.111.111.111"
        m_TCPPortNumber = 502
        m_ModbusEthernetType = SerialTypes.TCP
        ' The serial port is given both as a number and as a device path, and the defaults are
        ' 9600 baud, 8 data bits, no parity and one stop bit with RTU framing, the common 8-N-1
        ' setting.
        m_SerialPortNumber = 1
        m_SerialPortName = "/dev/ttyS0"
        m_SerialType = SerialTypes.RTU
        m_BaudRate = BaudRateTypes.BaudRate_9600
        m_DataBits = DataBitsTypes.DataBits_8
        m_Parity = ParityTypes.None
        m_StopBits = StopBitsTypes.One
        m_RTSEnable = False
        m_DisableNagle = True
        m_EnableSingleWrite = True
        m_EnableMultipleWrite = True
        m_Timeout = 1000
        ' Slave address 1 lies in the Modbus unicast range 1 to 247; address 0 is reserved for
        ' broadcast.
        m_ModbusSlaveDeviceAddress = 1
        m_ModbusDelayBetweenPackets = 0.0
        m_NumberOfRetries = 3
        m_NumberOfBadMessagesToOffline = 3
        m_OfflineOnError = True
        m_CheckToReturnToOnlineRate = 60.0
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
        m_ABDriver = ABDriverTypes.CSP
        m_TransactionTimeout = 1000
        m_ConnectionTimeout = 2500
        ' Separate port defaults are kept for the CSP and EtherNet/IP drivers; 44818 is the
        ' registered EtherNet/IP port.
        m_AB_CSP_TCPPortNumber = 2222
        m_AB_EIP_TCPPortNumber = 44818
        m_ChannelsPerDriverInterface = 1
        m_SSL = False
        ' TLS 1.3 is preselected even though m_SSL starts False.
        m_TLSVersion = ClassOASProperties.TLSVersions.TLS13
        m_UserName = ""
        m_Password = ""
        m_LastWill = ""
        m_KeepAliveTime = 60.0
        ' Under MQTT 5 a session expiry interval of 0 ends the session when the connection closes;
        ' the default protocol version below is 3.1.1, which has no such property.
        m_SessionExpiryInterval = 0UI
        m_ReconnectTime = 1.0
        m_MQTTBufferTimeout = 0.0
        m_MQTTMaxBufferMessages = 30000
        m_RetainMessages = False
        m_MQTTProtcolVersion = ClassOASProperties.MQTTProtcolVersions.V311
        ' 9092 is the usual Kafka broker port; the failover block below repeats the same bootstrap
        ' server and security defaults, so both start identical.
        m_Kafka_BootstrapServers = "localhost:9092"
        m_Kafka_SecurityProtocol = ClassOASProperties.KafkaSecurityProtocols.Plaintext
        m_Kafka_SaslMechanism = ClassOASProperties.KafkaSaslMechanisms.Plain
        m_Kafka_SaslUsername = ""
        m_Kafka_SaslPassword = ""
        m_Kafka_SslCaLocation = ""
        m_Kafka_SslCaPem = ""
        ' With acks set to Leader, a send counts as confirmed once the partition leader has it,
        ' without waiting for replicas.
        m_Kafka_Acks = ClassOASProperties.KafkaAcks.Leader
        m_Kafka_BatchNumMessages = 10000
        m_Kafka_BatchSize = 1000000
        m_Kafka_ClientId = "oas-kafka"
        m_Kafka_CompressionType = ClassOASProperties.KafkaCompressionTypes.None
        m_Kafka_LingerMs = 5.0
        m_Kafka_MaxInFlight = 1000000
        m_Kafka_MessageMaxBytes = 1000000
        ' As worked values, 300000 ms is 5 minutes, 30000 ms is 30 seconds, 60000 ms is 60
        ' seconds, and a 1048576 KB buffering cap is 1 GiB.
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
        ' Snowflake starts with the REST API transport and key-pair JWT authentication, with every
        ' account, key and target name empty.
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
        ' 3145728 bytes is 3 MiB (3 × 1048576), and the 1000 ms latency cap is one second.
        m_Snowflake_MaxRequestBytes = 3145728
        m_Snowflake_MaxLatencyMs = 1000
        m_Snowflake_Compression = ClassOASProperties.SnowflakeCompressionTypes.Gzip
        m_Snowflake_RequestTimeoutMs = 30000
        m_Snowflake_MaxRetries = 3
        m_Snowflake_RetryBackoffMs = 500
        m_Snowflake_EnableValidation = False
        ' Validation is off, but its 300.0 interval and its raise-a-system-error action are
        ' preset; each validation output is again a switch paired with a tag name.
        m_Snowflake_ValidationInterval = 300.0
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
        ' The Snowflake failover set has no transport, auth type or tuning fields of its own here,
        ' only account, credential and target names, all empty.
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
        ' The schema registry starts disabled, with primary and failover URLs and credentials
        ' empty.
        m_Kafka_EnableSchemaRegistry = False
        m_Kafka_SchemaRegistryUrl = ""
        m_Kafka_SchemaRegistryUsername = ""
        m_Kafka_SchemaRegistryApiKey = ""
        m_Kafka_Failover_SchemaRegistryUrl = ""
        m_Kafka_Failover_SchemaRegistryUsername = ""
        m_Kafka_Failover_SchemaRegistryApiKey = ""
        m_Kafka_SchemaSubjectName = ""
        m_OutputFormat = ClassOASProperties.KafkaOutputFormats.Default
        m_AvroSchema = ""
        m_AvroSchemaMap = ""
        m_BatchedMessages = True
        m_Kafka_ForceAvroBinary = False
        ' 161 and 162 are the standard SNMP agent and trap ports; public is the conventional read
        ' community, and the write community is left empty.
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
        m_SNMP_MaxOidsPerRequest = 20
        ' With max-repetitions at 10, one GetBulk request asks for up to 10 successors per
        ' repeating variable, alongside a cap of 20 OIDs per request.
        m_SNMP_MaxRepetitions = 10
        m_SNMP_Timeout = 3000
        m_SNMP_ReceiveTraps = False
        m_SNMP_TrapPort = 162
        m_MaxTagsPerPublish = 1000
        ' Certificate creation starts on, while every certificate, key and PFX path and password
        ' is empty.
        m_CreateCertificate = True
        m_CertificateFilePath = ""
        m_PrivateKeyFilePath = ""
        m_PFXCertificateFilePath = ""
        m_PFXCertificatePassword = ""
        m_ServerCertificateFilePath = ""
        m_ServerPFXCertificateFilePath = ""
        m_ServerPFXCertificatePassword = ""
        m_IoTEndPoint = ""
        ' 8883 and 1883 are the standard MQTT ports with and without TLS.
        m_AWSBrokerPort = 8883
        m_MQTTPort = 1883
        m_OPCUAServer = ""
        m_OPCUAEndPoint = ""
        m_OPCUAUseSecurity = False
        m_OPCUADomainNameSecurityOverride = ""
        m_OPCUADisableEndpointValidation = False
        ' OPC UA starts anonymous and without security, with m_AllowInvalidCertificate False.
        m_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
        m_OPCUAUsername = ""
        m_OPCUAPassword = ""
        m_OPCUAPFXCertificateFilePath = ""
        m_OPCUAPFXCertificatePassword = ""
        m_AllowInvalidCertificate = False
        m_OPCUAWatchdogTimeout = 60.0
        m_OPCUASessionTimeout = 600.0
        m_OPCUAOperationTimeout = 120.0
        m_OPCUAPublishTimeout = 60.0
        m_OPCUASecureChannelTimeout = 120.0
        m_OPCUAMaxKeepAliveTime = 100.0
        ' The 1200.0 lifetime is twelve times the 100.0 max keep-alive, above the OPC UA rule that
        ' the lifetime count be at least three times the keep-alive count.
        m_OPCUALifetime = 1200.0
        ' Under OPC UA, 0 max notifications per publish means no limit.
        m_OPCUAMaxNotificationsPerPublish = 0UI
        m_OPCUAPriority = 0
        m_OPCUAWatchdogCycleTime = 30.0
        m_OPCUAReconnectDelay = 60.0
        m_OPCUAReconnectTimeout = 60.0
        ' Namespace index 2 is the first index after the two that OPC UA reserves: 0 for the
        ' standard namespace and 1 for the server's local one.
        m_OPCUADefaultNamespaceIndex = 2
        m_MTConnect_Enable = True
        m_MTConnect_AddTagsAutomatically = True
        m_MTConnect_LiveDataUrl = "http://mtconnect.mazakcorp.com:5610"
        m_Interval = 0.5
        ' Database defaults point at a local SQL Server with Windows authentication, empty user
        ' name and password, TrustServerCertificate True and SSL off.
        m_DBProvider = ClassOASProperties.DriverDBProviderTypes.SQL_x_Server
        m_DBServerName = "localhost"
        m_UseTagValueForDBServerName = False
        m_DBEnableSSL = False
        m_DBSSLCertificate = ""
        m_DBSSLKey = ""
        m_MySQLSSLMode = ClassOASProperties.MySQLSSLModes.Preferred
        ' Each port is that database's usual default; MySQL and MariaDB share 3306, and 5439
        ' further down is the usual Redshift port.
        m_CassandraPort = 9042
        m_PostgreSQLPort = 5432
        m_SQLServerPort = 1433
        m_OraclePort = 1521
        m_mySQLPort = 3306
        m_MariaDBPort = 3306
        m_MongoDBPort = 27017
        m_InfluxDBPort = 8086
        ' InfluxDB starts at version 1, with the URL, bucket, org and token fields used by version
        ' 2 left empty.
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
        m_UseWinNTAuthentication = True
        m_DBUserName = ""
        m_DBPassword = ""
        m_TrustServerCertificate = True
        ' 15 and 30 equal the ADO.NET defaults in seconds for the connect timeout and the command
        ' timeout.
        m_DBConnectTimeout = 15
        m_DBReconnectTime = PublishTopicRefreshSeconds
        m_DBTimeout = 30
        m_AllowWrites = False
        m_DisableWritingNullValues = False
        ' The client ID is the product short name with spaces turned into underscores, e.g. a name
        ' "A B" gives "A_B_Client"; m_SpBSCADAHostID below does the same with "_Host".
        m_ClientID = OEMSettings.OEM_Short_Product_Name.Replace(" ", "_") & "_Client"
        m_WriteLatestValueOnly = False
        m_ReadAfterWrite = False
        m_SingleWrite = True
        m_Publish_SpB_Group_ID_Filter = "Group"
        m_Publish_SpB_Edge_Node_ID_Filter = "Node"
        m_Publish_SpB_Device_ID_Filter = ""
        m_Publish_Selected_Tags = False
        ' m_LastAppliedTagsToPublish starts as Nothing rather than an empty collection, as does
        ' m_SnowflakeReportedMap at the end, so reading either before assignment yields Nothing.
        m_LastAppliedTagsToPublish = Nothing
        m_SpBTags_To_Publish = New Dictionary(Of String, Object)()
        m_SpBTags_For_Writes = New Dictionary(Of String, Object)()
        ' Topic values to write go through a ConcurrentQueue, which can be enqueued and dequeued
        ' from different threads without a lock; the plain Dictionary fields around it give no
        ' such guarantee.
        m_SpBTopicValuesToWrite = New ConcurrentQueue(Of SpBTopicAndValue)()
        m_SpBBirthTopics_To_Publish = New Dictionary(Of String, Object)()
        m_SpBDeathTopics_To_Publish = New Dictionary(Of String, Object)()
        m_SpBBirthActive = New Dictionary(Of String, Object)()
        m_SpBNodeBirthsSent = New Dictionary(Of String, Object)()
        ' Sparkplug starts with no node rebirth needed, DATA sending not yet OK and writes not
        ' ready; the last NBIRTH time starts at the moment of construction, in UTC.
        m_SpBNodeRebirthNeeded = False
        m_SpBDATASendOK = False
        m_SpBLastNBirthSentDate = DateTime.UtcNow
        m_SpBRebirthNodes = New List(Of Object)()
        m_SpBRebirthDevices = New List(Of Object)()
        m_SpBTopics_To_Publish = New Dictionary(Of String, Object)()
        m_SpBNodeSeq = New Dictionary(Of String, Object)()
        m_SpBReadyForDataWrite = False
        m_Publish_Payload_Name = ""
        m_Publish_Include_Payload_Timestamp = False
        m_Publish_Include_Payload_Timestamp_In_Each_Value = False
        m_Publish_Payload_Timestamp_Id = "timestamp"
        m_Publish_Payload_Timestamp_Type = ClassOASProperties.TimestampTypes.ISO_x_8601
        ' The custom timestamp format has six fractional-second digits and gives a 26-character
        ' string: 10 for the date, 1 space, 8 for the time and 7 for the fraction.
        m_Publish_Payload_Timestamp_Format = "yyyy-MM-dd HH:mm:ss.ffffff"
        m_Publish_Include_Payload_Id = False
        m_Publish_Payload_Id_Name = "data"
        m_Publish_Payload_Id = "id"
        m_Publish_Values_Id = "values"
        m_Publish_Tag_Id = "id"
        m_Multiple_Publish_Tag_Ids = False
        ' The list of publish tag ids starts empty while multiple tag ids are off.
        m_ListOfPublish_Tag_Ids = New List(Of String)()
        m_Publish_Value_Id = "value"
        m_Publish_Include_Quality = True
        m_Publish_Quality_Id = "quality"
        m_Publish_Include_Timestamp = True
        m_Publish_Timestamp_Id = "timestamp"
        m_Publish_Timestamp_Type = ClassOASProperties.TimestampTypes.ISO_x_8601
        m_Publish_Timestamp_Format = "yyyy-MM-dd HH:mm:ss.ffffff"
        m_Publish_Interval = 10.0
        m_Publish_On_Startup = True
        m_Publish_Latest_Value_Only = True
        m_Publish_Boolean_As_Number = False
        ' No bad-value override is selected; the 60.0 hold time and the 0.0 replacement value are
        ' preset anyway.
        m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.None
        m_Override_Value_Hold_Time = 60.0
        m_Value_When_Bad = 0.0
        m_Publish_All_Tags_As_One_Topic = True
        m_Publish_Topic_ID = "oas_tags"
        m_Publish_Include_Topic_Id = True
        m_Include_All_Tags_Each_Publish = False
        m_Include_Tags_For_Period = False
        m_Include_Tags_Time = 0.0
        ' Continuous publishing leaves the trigger tag empty; the digital trigger defaults to a
        ' False-to-True edge, and TimeSpan.FromHours(0.0) is 00:00:00, midnight.
        m_Publish_Type = ClassOASProperties.PublishTypes.Continuous
        m_Publish_Trigger_Tag = ""
        m_Publish_Digital_Trigger_Type = ClassOASProperties.EventPublishTypes.False_x_to_x_True
        m_Publish_Time_of_Day = TimeSpan.FromHours(0.0)
        ' Azure defaults to IoT Hub with no schema type and with every Event Hub, tenant, client,
        ' schema and device identifier empty.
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
        ' Each Failover_* field copies the matching primary default above, so a newly built
        ' instance has identical primary and failover connection settings.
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
        ' Sparkplug mode is Host App, self-hosted, subscribing to spBv1.0/#, where # is the MQTT
        ' multi-level wildcard that matches every topic under spBv1.0.
        m_SpBMode = ClassOASProperties.SpBModes.Host_x_App
        m_SpBSCADAHostMode = ClassOASProperties.SpBSCADAHostModes.Self_x_Hosted
        m_SpBSCADAHostID = OEMSettings.OEM_Short_Product_Name.Replace(" ", "_") & "_Host"
        m_SpBSubscribe = "spBv1.0/#"
        m_SpBVersion = ClassOASProperties.SpBVersions.V3_0
        ' The reorder timeout reuses the oBIX_ShutdownWaitMs constant rather than a value of its
        ' own.
        m_SpBReorderTimeout = oBIX_ShutdownWaitMs
        ' The filter and exclude lists are empty arrays, not Nothing, so Length and For Each work
        ' on them at once.
        m_SpBFilterGroups = New String() {}
        m_SpBFilterEdgeNodes = New String() {}
        m_SpBFilterDevices = New String() {}
        m_SpBExcludeMetrics = New String() {}
        ' The run-permission, timer and run flags start False, with the timer check count at 0.
        m_AllowedToRun = False
        TimerChangedForThreadControlForDriverInterfaces = False
        m_InTimerRoutine = False
        m_TimerCheckCount = 0
        ' -1L cannot equal any real driver count, so the first count taken differs from it; the
        ' same-count streak starts at 0.
        m_LastUDIDriverCount = -1L
        m_UDIDriverCountIsSameCount = 0
        ' Both reconnect times are set 100 years back, so the time elapsed since either is already
        ' larger than every reconnect delay set above, such as m_ReconnectTime 1.0 or
        ' m_OPCUAReconnectDelay 60.0.
        m_LastReconnectTime = DateTime.UtcNow.AddYears(-100)
        m_LastFailoverReconnectTime = DateTime.UtcNow.AddYears(-100)
        ' The failover state starts at FirstConnect, with the failover settings not in use.
        m_LastFailoverMode = FailOverState.FirstConnect
        m_UseFailOverSettings = False
        m_ModbusPacketPolls = 0
        m_ModbusPacketFailures = 0
        m_ModbusConnectTries = 0
        m_ModbusConnectFailures = 0
        ' The property-changed flags start False, so a new instance has no pending connection,
        ' publish or Sparkplug change recorded.
        m_OneOfTheConnectionPropertiesHasChanged = False
        m_OneOfPublishPropertiesHasChanged = False
        m_OneOfPublishSpBPropertiesHasChanged = False
        m_HostTagChanged = False
        m_ValuesPublishedOnce = False
        m_ResetTags = False
        m_NeedsUpdateTags = False
        ' Tag configuration and the tracking of tag adds and removes each pair an empty dictionary
        ' with a False flag.
        m_TagConfigAll = New Dictionary(Of String, Object)()
        m_TagsToRemoveFromUDI = New Dictionary(Of String, Object)()
        m_NeedsUpdateDynamicTags = False
        m_DyncamicTagConfig = New Dictionary(Of String, Object)()
        m_UDIDeviceReadTags = New Dictionary(Of String, Object)()
        m_TagsAdded = New Dictionary(Of String, Object)()
        m_TagsHaveBeenAdded = False
        m_DyncamicTagsAdded = New Dictionary(Of String, Object)()
        m_DynamicTagsHaveBeenAdded = False
        m_TagsRemoved = New Dictionary(Of String, Object)()
        m_TagsHaveBeenRemoved = False
        IsShutdown = False
        m_Run = False
        m_AddValuesPostedAsBad = False
        ' Write values and raw values each travel through a ConcurrentQueue of Object arrays, each
        ' paired with an Available flag starting False.
        m_WriteValuesQueue = New ConcurrentQueue(Of Object())()
        m_WriteValuesAvailable = False
        m_DeviceReadItems = New List(Of Object)()
        m_DeviceReadItemsAvailable = False
        m_RawValues = New ConcurrentQueue(Of Object())()
        m_RawValuesAvailable = False
        m_DriverInterfaceBadCount = 0
        m_ModbusReadWasDeviceException = False
        m_ModbusReadWasAddressError = False
        ' CAN bus receiving keeps a byte list and a dictionary of received messages, both empty.
        m_CurrentCANBusReceiveList = New List(Of Byte)()
        m_CANBusReceivedMessages = New Dictionary(Of String, Object)()
        ' The Previous* protocol flags start False, and the last Snowflake tag count starts at -1,
        ' a count no real tag list can have.
        m_PreviousMQTT = False
        m_PreviousKafka = False
        m_PreviousSnowflake = False
        m_LastSentSnowflakeTagCount = -1
        m_PreviousAWS = False
        m_PreviousOPCUA = False
        ' A dedicated Object is the lock for UDI driver properties; the oBIX client and the write
        ' counter get lock objects of their own further down.
        m_SyncLockForUDIDriverProperties = New Object()
        m_TagsMonitoredToPublish = New Dictionary(Of String, Object)()
        m_PublishTagIds = New Dictionary(Of String, String)()
        ' This dictionary names StringComparer.Ordinal, so keys compare case-sensitively and
        ' without culture, e.g. "Tag1" and "tag1" are two keys; the String-keyed dictionaries here
        ' built without a comparer get the default one, which also compares ordinally.
        m_PublishExtraTagIds = New Dictionary(Of String, List(Of String))(StringComparer.Ordinal)
        m_PublishDataQueue = New ConcurrentQueue(Of Object())()
        m_HoldPublishTagValues = New Dictionary(Of String, Object)()
        m_HoldTagsForPeriod = New Dictionary(Of String, Object)()
        ' Client tag data for publishing is queued as ClassClientTagData, while the newest values
        ' are held in a plain dictionary.
        m_PublishTagValuesQueue = New ConcurrentQueue(Of ClassClientTagData)()
        m_PublishTagValuesNewLastestValues = New Dictionary(Of String, Object)()
        m_LastPublishDateTimeIsSet = False
        m_PreviouslyOff = False
        m_NeedsPublish = False
        ' The last day executed starts at 0, outside the 1 to 31 range of DateTime.Day.
        m_LastDayExecuted = 0
        m_FakeModbusComm = False
        ' Azure write values are queued as lists of objects rather than as arrays.
        m_AzureWriteValuesQueue = New ConcurrentQueue(Of List(Of Object))()
        ' The *_Added flags start False, and the force-failover event tag name and source start
        ' empty.
        m_OPCSystemsClassDriver_EnableByTagXXXXXXX_Added = False
        m_ForceFailoverEventTagName = ""
        m_ForceFailoverEventTagSource = ""
        m_OPCSystemsClassDriver_Comm_CountResetXXX_Added = False
        m_OPCSystemsClassDriver_TagForPublishEvent_Added = False
        m_KafkaDefaultSchemaKey = ""
        m_KafkaDefaultSchemaText = ""
        m_KafkaDefaultSchemaError = ""
        m_oBIX_LobbyUrl = ""
        m_Failover_oBIX_LobbyUrl = ""
        ' oBIX starts at Auto for version, encoding and read mode over the REST binding, with up
        ' to 100 items per request.
        m_oBIX_Version = ClassOASProperties.oBIXVersions.Auto
        m_oBIX_Binding = ClassOASProperties.oBIXBindings.REST
        m_oBIX_Encoding = ClassOASProperties.oBIXEncodings.Auto
        m_oBIX_ReadMode = ClassOASProperties.oBIXReadModes.Auto
        m_oBIX_WatchLease = PublishTopicRefreshSeconds
        m_oBIX_MaxItemsPerRequest = 100
        ' Alarm import is off; its priority child name defaults to "priority", the default
        ' priority to 1, the alarm type to Digital and the group source to Static.
        m_oBIX_ImportAlarms = False
        m_oBIX_AlarmSubjectHref = ""
        m_oBIX_AlarmType = ClassOASProperties.AEAlarmTypes.Digital
        m_oBIX_AlarmGroupSource = ClassOASProperties.oBIXAlarmGroupSources.Static
        m_oBIX_AlarmGroup = ""
        m_oBIX_AlarmGroupChild = ""
        m_oBIX_AlarmPriorityChild = "priority"
        m_oBIX_AlarmDefaultPriority = 1
        m_oBIX_AlarmAckRemote = False
        m_oBIX_Tags = New List(Of ClassDriverInterfaceTagAndDelegate)()
        m_oBIX_ClientLock = New Object()
        m_oBIX_WriteCountLock = New Object()
        m_oBIX_Counters = New oBIXDriver.ObixDriverCounters()
        ' The write log gets a clock delegate that returns Environment.TickCount64, the
        ' milliseconds since system start as a 64-bit value, which does not wrap after about 24.9
        ' days as the 32-bit TickCount does.
        m_oBIX_WriteLog = New oBIXDriver.ObixWriteLog(oBIXDriver.ObixSessionLog.Engine, Function() Environment.TickCount64)
        ' Publish tag positions map a String key to an Integer; the schema-problems set keeps each
        ' entry once, because HashSet.Add on an entry already present returns False and adds
        ' nothing.
        m_PublishTagPositions = New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        m_SchemaProblemsLogged = New HashSet(Of String)(StringComparer.Ordinal)
        m_SnowflakeReportedMap = Nothing
        ' Initialize with the values from PropertyNames/Values, as the base configuration holds them
        ApplyPropertySet(GetPropertySet())
    End Sub

End Class
