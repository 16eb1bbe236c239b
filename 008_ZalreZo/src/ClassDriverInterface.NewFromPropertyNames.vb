' Builds a driver-interface configuration from parallel arrays of property names and values, and
' gathers Azure settings for validation. The constructor first gives every field a default, then
' calls SetProperties so that supplied pairs override those defaults, then applies one
' oBIX-specific adjustment that depends on which names were supplied. GetAzureReviewIssues copies
' the current Azure-related fields into a name-keyed lookup and passes it to
' ClassDriverInterfaceRuntime.ValidateAzureProps, returning that call's result unchanged. Call
' order matters only inside the constructor: defaults, then SetProperties, then the oBIX check.
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports System.Collections.Concurrent
Imports System.Net.Mail
Imports System.Numerics
Imports System.Runtime.Serialization
Imports BrateRa.OasAPI

Imports System.Net.NetworkInformation
Imports ZalreZo.Classes.OASProperties
Imports System.Security.Cryptography
Imports ZalreZo.Classes
Imports Azure.Core

Partial Public Class ClassDriverInterface
    Implements ISerializable
    Implements IDriverInterface
    ''' <summary>
    ''' Reports Azure configuration issues by exposing exactly five fields to ValidateAzureProps
    ''' through a lookup function instead of passing the object itself, so the validator sees only
    ''' these names.
    ''' </summary>
    Friend Function GetAzureReviewIssues() As List(Of String())
        ' StringComparer.Ordinal makes the lookup case-sensitive, so a query for
        ' "azureiotdeviceid" finds nothing and yields Nothing rather than m_AzureIoTDeviceID.
        Dim props As New Dictionary(Of String, String)(StringComparer.Ordinal)
        props("Driver") = m_Driver
        ' The enum is stored as its ToString name so every entry in the dictionary is a String.
        props("Azure_Type") = m_Azure_Type.ToString()
        props("AzureIoTConnectionString") = m_AzureIoTConnectionString
        props("AzureIoTHubURL") = m_AzureIoTHubURL
        props("AzureIoTDeviceID") = m_AzureIoTDeviceID
        ' The lambda returns Nothing for any name outside the five keys, for example
        ' "AzureTenantId", even though a matching field exists on the class; a value of Nothing in
        ' a listed field also comes back as Nothing, so the validator cannot tell the two cases
        ' apart.
        Return ClassDriverInterfaceRuntime.ValidateAzureProps(Function(name As String) If(props.ContainsKey(name), props(name), Nothing))
    End Function
    ''' <summary>
    ''' Values are matched to PropertyNames by SetProperties, so the two arrays are expected to line
    ''' up pair by pair; every assignment before that call is only a default.
    ''' </summary>
    Public Sub New(PropertyNames() As String, Values() As Object)
        ' Each field gets an explicit starting value here so that names absent from PropertyNames
        ' still leave the object fully initialised.
        m_SystemErrorConfig04 = False
        m_SystemErrorConfig05 = False
        m_SystemErrorConfig06 = False
        m_SystemErrorConfig07 = False
        m_SystemErrorConfig08 = False
        m_SystemErrorConfig09 = False
        m_Enable = False
        m_EnableByTag = False
        m_EnableTag = ""
        m_GoodQualityWhenDisabled = False
        ' Each communication statistic is a Boolean switch paired with a tag-name string; all
        ' switches start off with empty tag names, so no statistic is mapped to a tag unless the
        ' caller supplies both.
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
        ' Failover monitoring and forced failover follow the same switch-plus-tag pattern, off by
        ' default.
        m_MonitorFailover = False
        m_FailoverStateTag = ""
        m_ForceFailoverByTag = False
        m_ForceFailoverTag = ""
        m_BACnet_LocalAddress = ""
        ' 47808 is the standard BACnet/IP UDP port.
        m_BACnet_LocalPort = 47808
        m_BACnet_UseBBMD = False
        m_BACnet_BBMDAddress = ""
        m_BACnet_BBMDTimeToLive = 60
        m_BACnet_DiscoveryCacheLifetime = 3600
        m_BACnet_EnableCOV = False
        m_BACnet_COVLifetime = 300
        m_BACnet_MaxObjectsPerRead = 20
        ' With no Driver supplied, the interface is a Modbus TCP master over Ethernet; 502 is the
        ' standard Modbus TCP port.
        m_Driver = "Modbus"
        m_Connection = ConnectionTypes.Ethernet
        m_ModbusType = ModbusTypes.Master
        m_ModbusEthernetType = SerialTypes.TCP
        m_Simulation = SimulationTypes.StaticReadWrite
        m_IPAddress = "111.111.111.111"
        m_TCPPortNumber = 502
        m_ModbusSlaveDeviceAddress = 1
        m_ModbusDelayBetweenPackets = 0
        m_UDIMachineName = "LocalMachineName"
        ' Serial defaults describe a 9600 baud, 8 data bits, no parity, one stop bit link.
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
        ' Timeout, retry count and bad-message threshold work together with OfflineOnError and
        ' CheckToReturnToOnlineRate; their units are set by the code that reads them.
        m_Timeout = 1000
        m_NumberOfRetries = 3
        m_NumberOfBadMessagesToOffline = 3
        m_OfflineOnError = True
        m_CheckToReturnToOnlineRate = 60
        ' Processor, rack and slot defaults cover the AB and Siemens families, and AB_CSP and
        ' AB_EIP keep separate port numbers so switching ABDriver needs no port change.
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
        m_AB_CSP_TCPPortNumber = 2222
        m_AB_EIP_TCPPortNumber = 44818
        m_ChannelsPerDriverInterface = 1
        ' TLS is off by default, but TLSVersion is preset to TLS13 so enabling SSL alone picks
        ' that version.
        m_SSL = False
        m_TLSVersion = ClassOASProperties.TLSVersions.TLS13
        m_UserName = ""
        m_Password = ""
        m_LastWill = ""
        m_KeepAliveTime = 60
        ' The 0UI suffix makes the literal a UInteger, matching an unsigned field.
        m_SessionExpiryInterval = 0UI
        m_ReconnectTime = 1
        m_MQTTBufferTimeout = 0
        ' MQTT buffering starts with no timeout and a ceiling of 30000 messages.
        m_MQTTMaxBufferMessages = 30000
        m_RetainMessages = False
        m_MQTTProtcolVersion = ClassOASProperties.MQTTProtcolVersions.V311
        ' Kafka points at a local broker on port 9092 unless BootstrapServers is supplied.
        m_Kafka_BootstrapServers = "localhost:9092"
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
        ' 161 and 162 are the standard SNMP agent and trap ports; v2c reads with the "public"
        ' community and has no write community set.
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
        m_SNMP_MaxRepetitions = 10
        m_SNMP_Timeout = 3000
        m_SNMP_ReceiveTraps = False
        m_SNMP_TrapPort = 162
        ' oBIX lobby URLs start empty, and version, encoding and read mode start on Auto.
        m_oBIX_LobbyUrl = ""
        m_Failover_oBIX_LobbyUrl = ""
        m_oBIX_Version = ClassOASProperties.oBIXVersions.Auto
        m_oBIX_Binding = ClassOASProperties.oBIXBindings.REST
        m_oBIX_Encoding = ClassOASProperties.oBIXEncodings.Auto
        m_oBIX_ReadMode = ClassOASProperties.oBIXReadModes.Auto
        m_oBIX_WatchLease = 60
        m_oBIX_MaxItemsPerRequest = 100
        m_oBIX_ImportAlarms = False
        m_oBIX_AlarmSubjectHref = ""
        m_oBIX_AlarmType = ClassOASProperties.AEAlarmTypes.Digital
        m_oBIX_AlarmGroupSource = ClassOASProperties.oBIXAlarmGroupSources.Static
        m_oBIX_AlarmGroup = ""
        m_oBIX_AlarmGroupChild = ""
        ' Alarm priority is read from a child named "priority", with 1 used as the fallback
        ' priority.
        m_oBIX_AlarmPriorityChild = "priority"
        m_oBIX_AlarmDefaultPriority = 1
        m_oBIX_AlarmAckRemote = False
        m_Kafka_SecurityProtocol = ClassOASProperties.KafkaSecurityProtocols.Plaintext
        m_Kafka_SaslMechanism = ClassOASProperties.KafkaSaslMechanisms.Plain
        m_Kafka_SaslUsername = ""
        m_Kafka_SaslPassword = ""
        m_Kafka_SslCaLocation = ""
        m_Kafka_SslCaPem = ""
        m_Kafka_Acks = ClassOASProperties.KafkaAcks.Leader
        m_Kafka_BatchNumMessages = 10000
        ' BatchSize and MessageMaxBytes are both 1000000, and MaxInFlight is 1000000 too.
        m_Kafka_BatchSize = 1000000
        m_Kafka_ClientId = "oas-kafka"
        m_Kafka_CompressionType = ClassOASProperties.KafkaCompressionTypes.None
        m_Kafka_LingerMs = 5
        m_Kafka_MaxInFlight = 1000000
        m_Kafka_MessageMaxBytes = 1000000
        m_Kafka_MessageTimeoutMs = 30000
        ' 1048576 kilobytes is 1024 × 1024, which is one gibibyte of producer queue.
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
        ' Failover Kafka settings repeat the primary defaults, so enabling failover without
        ' further settings targets the same local broker.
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
        ' Snowflake starts on the REST API transport with key-pair JWT authentication and all
        ' identity and target names empty.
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
        ' 3145728 bytes is 3 × 1048576, a 3 MiB request ceiling.
        m_Snowflake_MaxRequestBytes = 3145728
        m_Snowflake_MaxLatencyMs = 1000
        m_Snowflake_Compression = ClassOASProperties.SnowflakeCompressionTypes.Gzip
        m_Snowflake_RequestTimeoutMs = 30000
        m_Snowflake_MaxRetries = 3
        m_Snowflake_RetryBackoffMs = 500
        m_Snowflake_EnableValidation = False
        m_Snowflake_ValidationInterval = 300
        m_Snowflake_ValidationErrorAction = ClassOASProperties.SnowflakeValidationErrorActions.Raise_x_System_x_Error
        ' Each validation output is a switch paired with the tag name it writes to, all off with
        ' empty tags.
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
        ' Failover Snowflake identity and target names start empty, so nothing is inherited from
        ' the primary set.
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
        m_Kafka_AutomaticallyCreateTopics = True
        ' ReplicationFactor and NumberPartitions start at -1.
        m_Kafka_ReplicationFactor = -1
        m_Kafka_NumberPartitions = -1
        m_MaxTagsPerPublish = 1000
        ' Azure starts as IoT Hub over AMQP, which is the mode whose fields GetAzureReviewIssues
        ' inspects.
        m_Azure_Type = ClassOASProperties.AzureTypes.IoT_x_Hub
        m_Schema_Type = ClassOASProperties.SchemaTypes.None
        m_AzureEventHubHost = ""
        m_AzureTenantId = ""
        m_AzureClientId = ""
        m_AzureClientSecret = ""
        m_AzureSchemaGroup = ""
        m_AzureSchemaGUID = ""
        m_AzureIoTDeviceID = ""
        m_AzureIoTConnectionString = ""
        m_AzureIoTHubURL = ""
        m_AzurePartitionKey = ""
        m_AzureIoTTransport = AzureIoTTransportTypes.AMQP
        ' CreateCertificate starts True while every certificate path and password is empty.
        m_CreateCertificate = True
        m_CertificateFilePath = ""
        m_PrivateKeyFilePath = ""
        m_PFXCertificateFilePath = ""
        m_PFXCertificatePassword = ""
        m_ServerCertificateFilePath = ""
        m_ServerPFXCertificateFilePath = ""
        m_ServerPFXCertificatePassword = ""
        m_IoTEndPoint = ""
        ' 8883 and 1883 are the usual MQTT ports with and without TLS.
        m_AWSBrokerPort = 8883
        m_MQTTPort = 1883
        ' The client ID is derived from the product short name with spaces replaced, for example
        ' "Data Hub" becomes "Data_Hub_Client".
        m_ClientID = OEMSettings.OEM_Short_Product_Name.Replace(" ", "_") & "_Client"
        m_OPCUAServer = ""
        m_OPCUAEndPoint = ""
        m_OPCUAUseSecurity = False
        m_OPCUADomainNameSecurityOverride = ""
        m_OPCUADisableEndpointValidation = False
        ' OPC UA starts anonymous and without security.
        m_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
        m_OPCUAUsername = ""
        m_OPCUAPassword = ""
        m_OPCUAPFXCertificateFilePath = ""
        m_OPCUAPFXCertificatePassword = ""
        m_AllowInvalidCertificate = False
        ' OPC UA timeouts and cycle times are plain integers whose units come from where they are
        ' consumed; MaxNotificationsPerPublish is unsigned zero.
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
        ' Namespace index 2 is used when a node reference gives none.
        m_OPCUADefaultNamespaceIndex = 2
        m_MTConnect_Enable = True
        m_MTConnect_AddTagsAutomatically = True
        m_MTConnect_LiveDataUrl = "http://mtconnect.mazakcorp.com:5610"
        ' Interval is fractional, so sub-unit polling is possible.
        m_Interval = 0.5
        ' One default port per database engine is kept, so changing DBProvider selects a matching
        ' port without extra input; MySQL and MariaDB share 3306.
        m_DBProvider = ClassOASProperties.DriverDBProviderTypes.SQL_x_Server
        m_DBServerName = "localhost"
        m_UseTagValueForDBServerName = False
        m_DBEnableSSL = False
        m_DBSSLCertificate = ""
        m_DBSSLKey = ""
        m_MySQLSSLMode = ClassOASProperties.MySQLSSLModes.Preferred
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
        ' Integrated Windows authentication is on and server certificates are trusted by default,
        ' so DBUserName and DBPassword are unused until that is turned off.
        m_UseWinNTAuthentication = True
        m_DBUserName = ""
        m_DBPassword = ""
        m_TrustServerCertificate = True
        m_DBConnectTimeout = 15
        m_DBReconnectTime = 60
        m_DBTimeout = 30
        ' Writes to the database are blocked until AllowWrites is supplied as True.
        m_AllowWrites = False
        m_DisableWritingNullValues = False
        m_Host = "localhost"
        m_Failover_Host = "localhost"
        m_AddTagsAutomatically = True
        ' Sparkplug B starts as a self-hosted host application subscribing to every topic under
        ' the "spBv1.0/" namespace via the "#" wildcard.
        m_SpBMode = ClassOASProperties.SpBModes.Host_x_App
        m_SpBSCADAHostMode = ClassOASProperties.SpBSCADAHostModes.Self_x_Hosted
        ' The SCADA host ID follows the same naming rule as the client ID but with a "_Host"
        ' suffix.
        m_SpBSCADAHostID = OEMSettings.OEM_Short_Product_Name.Replace(" ", "_") & "_Host"
        m_SpBSubscribe = "spBv1.0/#"
        m_SpBVersion = ClassOASProperties.SpBVersions.V3_0
        m_SpBReorderTimeout = 5000
        ' Filter lists start as empty arrays, not Nothing, so a filter is present but matches
        ' nothing until set.
        m_SpBFilterGroups = New String() {}
        m_SpBFilterEdgeNodes = New String() {}
        m_SpBFilterDevices = New String() {}
        m_SpBExcludeMetrics = New String() {}
        ' A new dictionary per instance keeps UDI properties from being shared between interfaces.
        m_UDIProperties = New Dictionary(Of String, Object)()
        m_WriteLatestValueOnly = False
        m_ReadAfterWrite = False
        ' SingleWrite starts True here; the oBIX check after SetProperties may turn it off.
        m_SingleWrite = True
        ' Publish filters default to Group and Node ids with no device filter.
        m_Publish_SpB_Group_ID_Filter = "Group"
        m_Publish_SpB_Edge_Node_ID_Filter = "Node"
        m_Publish_SpB_Device_ID_Filter = ""
        m_Publish_Selected_Tags = False
        m_Publish_Payload_Name = ""
        m_Publish_Include_Payload_Timestamp = False
        m_Publish_Include_Payload_Timestamp_In_Each_Value = False
        m_Publish_Payload_Timestamp_Id = "timestamp"
        m_Publish_Payload_Timestamp_Type = ClassOASProperties.TimestampTypes.ISO_x_8601
        ' The format keeps six fractional second digits, for example 2024-01-02 03:04:05.123456.
        m_Publish_Payload_Timestamp_Format = "yyyy-MM-dd HH:mm:ss.ffffff"
        m_Publish_Include_Payload_Id = False
        m_Publish_Payload_Id_Name = "data"
        m_Publish_Payload_Id = "id"
        m_Publish_Values_Id = "values"
        m_Publish_Tag_Id = "id"
        m_Publish_Value_Id = "value"
        ' Quality and timestamp are included in each published value by default, under the ids
        ' "quality" and "timestamp".
        m_Publish_Include_Quality = True
        m_Publish_Quality_Id = "quality"
        m_Publish_Include_Timestamp = True
        m_Publish_Timestamp_Id = "timestamp"
        m_Publish_Timestamp_Type = ClassOASProperties.TimestampTypes.ISO_x_8601
        m_Publish_Timestamp_Format = "yyyy-MM-dd HH:mm:ss.ffffff"
        ' Publishing is continuous every 10 units, at startup and with only the latest value per
        ' tag.
        m_Publish_Interval = 10
        m_Publish_On_Startup = True
        m_Publish_Latest_Value_Only = True
        m_Publish_Boolean_As_Number = False
        ' No substitute value is applied to bad-quality data unless the override type is changed;
        ' then Value_When_Bad and the 60 hold time come into play.
        m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.None
        m_Override_Value_Hold_Time = 60
        m_Value_When_Bad = 0
        ' All tags go out under one topic named "oas_tags".
        m_Publish_All_Tags_As_One_Topic = True
        m_Publish_Topic_ID = "oas_tags"
        m_Publish_Include_Topic_Id = True
        m_Include_All_Tags_Each_Publish = False
        m_Include_Tags_For_Period = False
        m_Include_Tags_Time = 0
        m_Publish_Type = ClassOASProperties.PublishTypes.Continuous
        m_Publish_Trigger_Tag = ""
        ' Event publishing fires on a False-to-True transition of the trigger tag when that mode
        ' is chosen.
        m_Publish_Digital_Trigger_Type = ClassOASProperties.EventPublishTypes.False_x_to_x_True
        ' Zero hours is midnight for time-of-day publishing.
        m_Publish_Time_of_Day = TimeSpan.FromHours(0)
        m_EnableStoreAndForward = False
        m_LastInFirstOut = False
        ' Failover starts disabled, and its connection defaults mirror the primary ones so
        ' enabling it alone reproduces the primary endpoint settings.
        m_EnableFailover = False
        m_Failover_SerialPortNumber = 1
        m_Failover_SerialPortName = "/dev/ttyS0"
        m_Failover_BaudRate = BaudRateTypes.BaudRate_9600
        m_Failover_DataBits = DataBitsTypes.DataBits_8
        m_Failover_Parity = ParityTypes.None
        m_Failover_StopBits = StopBitsTypes.One
        m_Failover_RTSEnable = False
        m_Failover_IPAddress = "111.111.111.111"
        m_Failover_AWSBrokerPort = 8883
        m_Failover_TCPPortNumber = 502
        m_Failover_MQTTPort = 1883
        m_Failover_AB_CSP_TCPPortNumber = 2222
        m_Failover_AB_EIP_TCPPortNumber = 44818
        m_Failover_Backplane = 1
        m_Failover_Slot = 0
        m_Failover_SiemensRack = 0
        m_Failover_SiemensSlot = 1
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
        m_Failover_AzureEventHubHost = ""
        m_Failover_AzureTenantId = ""
        m_Failover_AzureClientId = ""
        m_Failover_AzureClientSecret = ""
        m_Failover_AzureSchemaGroup = ""
        m_Failover_AzureSchemaGUID = ""
        m_Failover_AzureIoTDeviceID = ""
        m_Failover_AzureIoTConnectionString = ""
        m_Failover_AzureIoTHubURL = ""
        m_Failover_AzurePartitionKey = ""
        m_Failover_AzureIoTTransport = AzureIoTTransportTypes.AMQP
        m_Failover_IoTEndPoint = ""
        m_Failover_OPCUAServer = ""
        m_Failover_OPCUAEndPoint = ""
        m_Failover_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Anonymous
        m_Failover_OPCUAUsername = ""
        m_Failover_OPCUAPassword = ""
        m_Failover_OPCUAPFXCertificateFilePath = ""
        m_Failover_OPCUAPFXCertificatePassword = ""
        m_Failover_OPCUAUseSecurity = False
        m_Failover_MTConnect_LiveDataUrl = "http://mtconnect.mazakcorp.com:5610"
        ' The changed flag is raised before applying supplied values, so a newly built object
        ' counts as changed even when PropertyNames is empty.
        m_PropertyChanged = True
        ' Supplied pairs overwrite the defaults above; this must run after them or the defaults
        ' would overwrite the caller's values.
        SetProperties(PropertyNames, Values, 2)

        ' Reads m_Driver after SetProperties, so a Driver supplied in the arrays takes effect.
        ' Array.IndexOf matches exactly, so only an entry spelled "SingleWrite" counts; for names
        ' {"Driver"} with value "oBIX", SingleWrite ends False, while for {"Driver","SingleWrite"}
        ' the supplied value is kept.
        If m_Driver = "oBIX" AndAlso Array.IndexOf(PropertyNames, "SingleWrite") < 0 Then
            m_SingleWrite = False
        End If
    End Sub
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData


    End Sub
End Class
