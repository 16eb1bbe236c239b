' Holds the configuration of one driver interface: its name, the driver type string, enable and
' communication-status tag bindings, and settings for serial, Modbus, PLC, MQTT, Kafka, SNMP,
' oBIX, Snowflake, Azure, OPC UA, database and publish options, many with a failover copy. The
' members shown expose a subset of these fields through Friend properties, most read-only, and
' read every other field directly. GetSecurityAudit and GetTransportSecuritySnapshot copy selected
' connection and security fields into new dictionaries. DefaultFormatAvroSchema hands the
' publish-naming fields to KafkaDefaultSchema.ForDriver, so those fields must be filled before it
' is called. Because the class implements ISerializable, its state moves through GetObjectData and
' a serialization constructor rather than through automatic field-by-field serialization.
Option Explicit On
Option Strict On

Imports NormeTra.UaClient
Imports System.Text.Json.Serialization
Imports System.Text.Json
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Threading.Thread
Imports M2Mqtt.Messages

' ********************************************************************************************
' CLASS: ClassDriverInterface ** Driver Interface for Communication Ports
' Handles the drivers for the communication ports that the OAS uses to connect to

<Serializable> Partial Public Class ClassDriverInterface : Implements System.Runtime.Serialization.ISerializable, IDriverInterface

    ''' <summary>
    ''' Six numbered Boolean flags; none of the members shown reads them, so their meaning comes
    ''' only from the code that uses them.
    ''' </summary>
    Private m_SystemErrorConfig04 As Boolean
    Private m_SystemErrorConfig05 As Boolean
    Private m_SystemErrorConfig06 As Boolean
    Private m_SystemErrorConfig07 As Boolean
    Private m_SystemErrorConfig08 As Boolean
    Private m_SystemErrorConfig09 As Boolean
    ''' <summary>
    ''' Interface name, returned by Name and written as "name" in both snapshot dictionaries, where
    ''' Nothing becomes an empty string.
    ''' </summary>
    Private m_Name As String
    ''' <summary>
    ''' The enable state can be a fixed Boolean or, when m_EnableByTag is set, driven by the tag
    ''' named in m_EnableTag.
    ''' </summary>
    Private m_Enable As Boolean
    Private m_EnableByTag As Boolean
    Private m_EnableTag As String
    Private m_GoodQualityWhenDisabled As Boolean
    ''' <summary>
    ''' Communication-status outputs come in pairs: a Boolean switch followed by a String field with
    ''' the same name plus "Tag". A new status item needs both fields, and the serialization code
    ''' must carry both.
    ''' </summary>
    Private m_Comm_BadCount As Boolean
    Private m_Comm_BadCountTag As String
    Private m_Comm_BadReadCount As Boolean
    Private m_Comm_BadReadCountTag As String
    Private m_Comm_BadTime As Boolean
    Private m_Comm_BadTimeTag As String
    Private m_Comm_BadWriteCount As Boolean
    Private m_Comm_BadWriteCountTag As String
    Private m_Comm_GoodCount As Boolean
    Private m_Comm_GoodCountTag As String
    Private m_Comm_GoodReadCount As Boolean
    Private m_Comm_GoodReadCountTag As String
    Private m_Comm_GoodTime As Boolean
    Private m_Comm_GoodTimeTag As String
    Private m_Comm_GoodWriteCount As Boolean
    Private m_Comm_GoodWriteCountTag As String
    Private m_Comm_CountReset As Boolean
    Private m_Comm_CountResetTag As String
    Private m_Comm_Bad As Boolean
    Private m_Comm_BadTag As String
    Private m_Comm_Good As Boolean
    Private m_Comm_GoodTag As String
    Private m_Comm_Buffering As Boolean
    Private m_Comm_BufferingTag As String
    ''' <summary>
    ''' Failover monitoring and forced failover follow the same switch-plus-tag pattern as the
    ''' communication-status fields above.
    ''' </summary>
    Private m_MonitorFailover As Boolean
    Private m_FailoverStateTag As String
    Private m_ForceFailoverByTag As Boolean
    Private m_ForceFailoverTag As String
    ''' <summary>
    ''' Settings used only when the driver type is BACnet; the port, lifetimes and batch size are
    ''' plain Integers with no range checks here.
    ''' </summary>
    Private m_BACnet_LocalAddress As String
    Private m_BACnet_LocalPort As Integer
    Private m_BACnet_UseBBMD As Boolean
    Private m_BACnet_BBMDAddress As String
    Private m_BACnet_BBMDTimeToLive As Integer
    Private m_BACnet_DiscoveryCacheLifetime As Integer
    Private m_BACnet_EnableCOV As Boolean
    Private m_BACnet_COVLifetime As Integer
    Private m_BACnet_MaxObjectsPerRead As Integer
    ''' <summary>
    ''' Driver type as free text. DriverTypeAsString returns it as stored, and the transport
    ''' snapshot reports it as "driver", with Nothing mapped to an empty string.
    ''' </summary>
    Private m_Driver As String
    ''' <summary>
    ''' Connection, Modbus and simulation modes are enums, so an invalid numeric value can still be
    ''' stored and appears as its number when converted to text.
    ''' </summary>
    Private m_Connection As ConnectionTypes
    Private m_ModbusType As ModbusTypes
    Private m_ModbusEthernetType As SerialTypes
    Private m_Simulation As SimulationTypes
    Private m_IPAddress As String
    Private m_TCPPortNumber As Integer
    ''' <summary>
    ''' Being a Byte, the Modbus slave address can only hold 0 to 255; a larger value fails on
    ''' conversion before it reaches this field.
    ''' </summary>
    Private m_ModbusSlaveDeviceAddress As Byte
    Private m_ModbusDelayBetweenPackets As Double
    Private m_UDIMachineName As String
    ''' <summary>
    ''' Serial line settings; the failover block further down keeps a parallel copy of each so the
    ''' backup port can differ from the primary one.
    ''' </summary>
    Private m_SerialPortNumber As Integer
    Private m_SerialPortName As String
    Private m_SerialType As SerialTypes
    Private m_BaudRate As BaudRateTypes
    Private m_DataBits As DataBitsTypes
    Private m_Parity As ParityTypes
    Private m_StopBits As StopBitsTypes
    Private m_RTSEnable As Boolean
    Private m_DisableNagle As Boolean
    Private m_EnableSingleWrite As Boolean
    Private m_EnableMultipleWrite As Boolean
    Private m_Timeout As Integer
    Private m_NumberOfRetries As Integer
    Private m_NumberOfBadMessagesToOffline As Integer
    Private m_OfflineOnError As Boolean
    Private m_CheckToReturnToOnlineRate As Double
    ''' <summary>
    ''' Processor and link types for the PLC driver families; only the Logix type has a property
    ''' here, through ABlogixProcessorType.
    ''' </summary>
    Private m_ABLogixProcessorType As ABlogixProcessorTypes
    Private m_ABClassicProcessorType As ABProcessorTypes
    Private m_SiemensProcessorType As SiemensProcessorTypes
    Private m_SiemensLinkType As SiemensLinkTypes
    Private m_Backplane As Integer
    Private m_Slot As Integer
    Private m_SiemensRack As Integer
    Private m_SiemensSlot As Integer
    Private m_Simulate As Boolean
    Private m_Gateway As Boolean
    Private m_ABDriver As ABDriverTypes
    Private m_TransactionTimeout As Integer
    Private m_ConnectionTimeout As Integer
    Private m_AB_CSP_TCPPortNumber As Integer
    Private m_AB_EIP_TCPPortNumber As Integer
    Private m_ChannelsPerDriverInterface As Integer
    ''' <summary>
    ''' MQTT transport switch, reported by the transport snapshot as "mqttSsl".
    ''' </summary>
    Private m_SSL As Boolean
    Private m_TLSVersion As ClassOASProperties.TLSVersions
    Private m_UserName As String
    Private m_Password As String
    Private m_LastWill As String
    Private m_KeepAliveTime As Double
    ''' <summary>
    ''' UInteger, so the session expiry interval cannot be negative, unlike the Double timing fields
    ''' around it.
    ''' </summary>
    Private m_SessionExpiryInterval As UInteger
    Private m_ReconnectTime As Double
    Private m_MQTTBufferTimeout As Double
    Private m_MQTTMaxBufferMessages As Integer
    Private m_RetainMessages As Boolean
    Private m_MQTTProtcolVersion As ClassOASProperties.MQTTProtcolVersions
    ''' <summary>
    ''' Schema-registry endpoint, user and key for the primary connection and for the failover
    ''' connection, plus the subject name.
    ''' </summary>
    Private m_Kafka_BootstrapServers As String
    Private m_Kafka_EnableSchemaRegistry As Boolean
    Private m_Kafka_SchemaRegistryUrl As String
    Private m_Kafka_SchemaRegistryUsername As String
    Private m_Kafka_SchemaRegistryApiKey As String
    Private m_Kafka_Failover_SchemaRegistryUrl As String
    Private m_Kafka_Failover_SchemaRegistryUsername As String
    Private m_Kafka_Failover_SchemaRegistryApiKey As String
    Private m_Kafka_SchemaSubjectName As String
    ''' <summary>
    ''' Output format, schema text and schema map for Kafka publishing; DefaultFormatAvroSchema
    ''' builds a default schema without reading m_AvroSchema.
    ''' </summary>
    Private m_OutputFormat As ClassOASProperties.KafkaOutputFormats
    Private m_AvroSchema As String
    Private m_AvroSchemaMap As String
    Private m_BatchedMessages As Boolean
    Private m_Kafka_ForceAvroBinary As Boolean
    ''' <summary>
    ''' SNMP settings. The version and both v3 protocol enums are reported as text in the transport
    ''' snapshot, while the community strings and passwords are not reported.
    ''' </summary>
    Private m_SNMP_Port As Integer
    Private m_SNMP_Version As ClassOASProperties.SNMPVersions
    Private m_SNMP_ReadCommunity As String
    Private m_SNMP_WriteCommunity As String
    Private m_SNMP_V3User As String
    Private m_SNMP_V3AuthProtocol As ClassOASProperties.SNMPAuthProtocols
    Private m_SNMP_V3AuthPassword As String
    Private m_SNMP_V3PrivProtocol As ClassOASProperties.SNMPPrivProtocols
    Private m_SNMP_V3PrivPassword As String
    Private m_SNMP_V3ContextName As String
    Private m_SNMP_MaxOidsPerRequest As Integer
    Private m_SNMP_MaxRepetitions As Integer
    Private m_SNMP_Timeout As Integer
    Private m_SNMP_ReceiveTraps As Boolean
    Private m_SNMP_TrapPort As Integer
    ''' <summary>
    ''' oBIX endpoint, read mode, batching and alarm-import settings; the alarm child and group
    ''' fields only matter when m_oBIX_ImportAlarms is set.
    ''' </summary>
    Private m_oBIX_LobbyUrl As String
    Private m_Failover_oBIX_LobbyUrl As String
    Private m_oBIX_Version As ClassOASProperties.oBIXVersions
    Private m_oBIX_Binding As ClassOASProperties.oBIXBindings
    Private m_oBIX_Encoding As ClassOASProperties.oBIXEncodings
    Private m_oBIX_ReadMode As ClassOASProperties.oBIXReadModes
    Private m_oBIX_WatchLease As Integer
    Private m_oBIX_MaxItemsPerRequest As Integer
    Private m_oBIX_ImportAlarms As Boolean
    Private m_oBIX_AlarmSubjectHref As String
    Private m_oBIX_AlarmType As ClassOASProperties.AEAlarmTypes
    Private m_oBIX_AlarmGroupSource As ClassOASProperties.oBIXAlarmGroupSources
    Private m_oBIX_AlarmGroup As String
    Private m_oBIX_AlarmGroupChild As String
    Private m_oBIX_AlarmPriorityChild As String
    Private m_oBIX_AlarmDefaultPriority As Integer
    Private m_oBIX_AlarmAckRemote As Boolean
    ''' <summary>
    ''' Kafka client security, producer and socket settings for the primary cluster. The two
    ''' security-protocol enums are the only Kafka fields the transport snapshot reads, and it
    ''' converts them to Integers.
    ''' </summary>
    Private m_Kafka_SecurityProtocol As ClassOASProperties.KafkaSecurityProtocols
    Private m_Kafka_SaslMechanism As ClassOASProperties.KafkaSaslMechanisms
    Private m_Kafka_SaslUsername As String
    Private m_Kafka_SaslPassword As String
    Private m_Kafka_SslCaLocation As String
    Private m_Kafka_SslCaPem As String
    Private m_Kafka_Acks As ClassOASProperties.KafkaAcks
    Private m_Kafka_BatchNumMessages As Integer
    Private m_Kafka_BatchSize As Integer
    Private m_Kafka_ClientId As String
    Private m_Kafka_CompressionType As ClassOASProperties.KafkaCompressionTypes
    Private m_Kafka_LingerMs As Double
    Private m_Kafka_MaxInFlight As Integer
    Private m_Kafka_MessageMaxBytes As Integer
    Private m_Kafka_MessageTimeoutMs As Integer
    Private m_Kafka_QueueBufferingMaxKbytes As Integer
    Private m_Kafka_QueueBufferingMaxMessages As Integer
    Private m_Kafka_RequestTimeoutMs As Integer
    Private m_Kafka_SocketConnectionSetupTimeoutMs As Integer
    Private m_Kafka_SocketKeepaliveEnable As Boolean
    Private m_Kafka_SocketTimeoutMs As Integer
    Private m_Kafka_SslCertificateLocation As String
    Private m_Kafka_SslCertificatePem As String
    Private m_Kafka_SslKeyLocation As String
    Private m_Kafka_SslKeyPassword As String
    Private m_Kafka_SslKeyPem As String
    Private m_Kafka_SslKeystoreLocation As String
    Private m_Kafka_SslKeystorePassword As String
    Private m_Kafka_TransactionTimeoutMs As Integer
    ''' <summary>
    ''' Failover copy of the bootstrap servers and security block above, kept field for field so
    ''' switching clusters does not reuse primary credentials.
    ''' </summary>
    Private m_Kafka_Failover_BootstrapServers As String
    Private m_Kafka_Failover_SecurityProtocol As ClassOASProperties.KafkaSecurityProtocols
    Private m_Kafka_Failover_SaslMechanism As ClassOASProperties.KafkaSaslMechanisms
    Private m_Kafka_Failover_SaslUsername As String
    Private m_Kafka_Failover_SaslPassword As String
    Private m_Kafka_Failover_SslCaLocation As String
    Private m_Kafka_Failover_SslCaPem As String
    Private m_Kafka_Failover_SslCertificateLocation As String
    Private m_Kafka_Failover_SslCertificatePem As String
    Private m_Kafka_Failover_SslKeyLocation As String
    Private m_Kafka_Failover_SslKeyPassword As String
    Private m_Kafka_Failover_SslKeyPem As String
    Private m_Kafka_Failover_SslKeystoreLocation As String
    Private m_Kafka_Failover_SslKeystorePassword As String
    ''' <summary>
    ''' Snowflake transport, authentication, target object and batching settings for the primary
    ''' account.
    ''' </summary>
    Private m_Snowflake_TransportType As ClassOASProperties.SnowflakeTransportTypes
    Private m_Snowflake_AccountIdentifier As String
    Private m_Snowflake_AccountHostOverride As String
    Private m_Snowflake_User As String
    Private m_Snowflake_AuthType As ClassOASProperties.SnowflakeAuthTypes
    Private m_Snowflake_PrivateKeyPem As String
    Private m_Snowflake_PrivateKeyPath As String
    Private m_Snowflake_PrivateKeyPassphrase As String
    Private m_Snowflake_ProgrammaticAccessToken As String
    Private m_Snowflake_IngestHostOverride As String
    Private m_Snowflake_Database As String
    Private m_Snowflake_SchemaName As String
    Private m_Snowflake_Table As String
    Private m_Snowflake_Pipe As String
    Private m_Snowflake_ChannelName As String
    Private m_Snowflake_CreateTableIfMissing As Boolean
    Private m_Snowflake_FailOnUncommittedRows As Boolean
    Private m_Snowflake_ColumnMap As String
    Private m_Snowflake_MaxRequestBytes As Integer
    Private m_Snowflake_MaxLatencyMs As Integer
    Private m_Snowflake_Compression As ClassOASProperties.SnowflakeCompressionTypes
    Private m_Snowflake_RequestTimeoutMs As Integer
    Private m_Snowflake_MaxRetries As Integer
    Private m_Snowflake_RetryBackoffMs As Integer
    Private m_Snowflake_EnableValidation As Boolean
    Private m_Snowflake_ValidationInterval As Double
    Private m_Snowflake_ValidationErrorAction As ClassOASProperties.SnowflakeValidationErrorActions
    ''' <summary>
    ''' Validation outputs, again as Boolean switch plus "Tag" name pairs, used together with
    ''' m_Snowflake_EnableValidation and its interval.
    ''' </summary>
    Private m_Snowflake_Validation_RowsInserted As Boolean
    Private m_Snowflake_Validation_RowsInsertedTag As String
    Private m_Snowflake_Validation_RowsErrorCount As Boolean
    Private m_Snowflake_Validation_RowsErrorCountTag As String
    Private m_Snowflake_Validation_LastErrorMessage As Boolean
    Private m_Snowflake_Validation_LastErrorMessageTag As String
    Private m_Snowflake_Validation_LatencyMs As Boolean
    Private m_Snowflake_Validation_LatencyMsTag As String
    Private m_Snowflake_Validation_LastCommittedOffset As Boolean
    Private m_Snowflake_Validation_LastCommittedOffsetTag As String
    ''' <summary>
    ''' Failover Snowflake account and target; no failover copies exist for transport type, auth
    ''' type or batching, so those settings are shared with the primary account.
    ''' </summary>
    Private m_Snowflake_Failover_AccountIdentifier As String
    Private m_Snowflake_Failover_AccountHostOverride As String
    Private m_Snowflake_Failover_User As String
    Private m_Snowflake_Failover_PrivateKeyPem As String
    Private m_Snowflake_Failover_PrivateKeyPath As String
    Private m_Snowflake_Failover_PrivateKeyPassphrase As String
    Private m_Snowflake_Failover_ProgrammaticAccessToken As String
    Private m_Snowflake_Failover_Database As String
    Private m_Snowflake_Failover_SchemaName As String
    Private m_Snowflake_Failover_Table As String
    Private m_Snowflake_Failover_Pipe As String
    Private m_Kafka_AutomaticallyCreateTopics As Boolean
    ''' <summary>
    ''' Short, so the replication factor is limited to 32767, while the partition count is an
    ''' Integer.
    ''' </summary>
    Private m_Kafka_ReplicationFactor As Short
    Private m_Kafka_NumberPartitions As Integer
    Private m_MaxTagsPerPublish As Integer
    ''' <summary>
    ''' Azure and schema selection enums, followed by the Event Hub, schema registry and IoT Hub
    ''' identity fields. Only the IoT connection string feeds the transport snapshot.
    ''' </summary>
    Private m_Azure_Type As ClassOASProperties.AzureTypes
    Private m_Schema_Type As ClassOASProperties.SchemaTypes
    Private m_AzureEventHubHost As String
    Private m_AzureTenantId As String
    Private m_AzureClientId As String
    Private m_AzureClientSecret As String
    Private m_AzureSchemaGroup As String
    Private m_AzureSchemaGUID As String
    Private m_AzureIoTDeviceID As String
    Private m_AzureIoTConnectionString As String
    Private m_AzureIoTHubURL As String
    Private m_AzurePartitionKey As String
    Private m_AzureIoTTransport As AzureIoTTransportTypes
    ''' <summary>
    ''' Certificate and key paths with PFX passwords. The transport snapshot sets "awsCertPresent"
    ''' only when both m_CertificateFilePath and m_PrivateKeyFilePath are non-empty.
    ''' </summary>
    Private m_CreateCertificate As Boolean
    Private m_CertificateFilePath As String
    Private m_PrivateKeyFilePath As String
    Private m_PFXCertificateFilePath As String
    Private m_PFXCertificatePassword As String
    Private m_ServerCertificateFilePath As String
    Private m_ServerPFXCertificateFilePath As String
    Private m_ServerPFXCertificatePassword As String
    Private m_IoTEndPoint As String
    Private m_AWSBrokerPort As Integer
    Private m_MQTTPort As Integer
    Private m_ClientID As String
    ''' <summary>
    ''' OPC UA client settings. Server, endpoint, security flag, domain override, validation switch
    ''' and authentication type are all copied into GetSecurityAudit.
    ''' </summary>
    Private m_OPCUAServer As String
    Private m_OPCUAEndPoint As String
    Private m_OPCUAUseSecurity As Boolean
    Private m_OPCUADomainNameSecurityOverride As String
    Private m_OPCUADisableEndpointValidation As Boolean
    Private m_OPCUAAuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes
    Private m_OPCUAUsername As String
    Private m_OPCUAPassword As String
    Private m_OPCUAPFXCertificateFilePath As String
    Private m_OPCUAPFXCertificatePassword As String
    Private m_AllowInvalidCertificate As Boolean
    Private m_OPCUAWatchdogTimeout As Double
    Private m_OPCUASessionTimeout As Double
    Private m_OPCUAOperationTimeout As Double
    Private m_OPCUAPublishTimeout As Double
    Private m_OPCUASecureChannelTimeout As Double
    Private m_OPCUAMaxKeepAliveTime As Double
    Private m_OPCUALifetime As Double
    ''' <summary>
    ''' UInteger and Byte respectively, so notifications per publish cannot be negative and priority
    ''' is limited to 0 to 255.
    ''' </summary>
    Private m_OPCUAMaxNotificationsPerPublish As UInteger
    Private m_OPCUAPriority As Byte
    Private m_OPCUAWatchdogCycleTime As Double
    Private m_OPCUAReconnectDelay As Double
    Private m_OPCUAReconnectTimeout As Double
    Private m_OPCUADefaultNamespaceIndex As Integer
    ''' <summary>
    ''' The MTConnect live data URL is reported as "mtconnectUrl" in the transport snapshot; Nothing
    ''' becomes an empty string.
    ''' </summary>
    Private m_MTConnect_Enable As Boolean
    Private m_MTConnect_AddTagsAutomatically As Boolean
    Private m_MTConnect_LiveDataUrl As String
    Private m_Interval As Double
    ''' <summary>
    ''' Database provider, server and SSL settings. The provider enum, m_DBEnableSSL and
    ''' m_TrustServerCertificate feed the transport snapshot; certificate paths and credentials do
    ''' not.
    ''' </summary>
    Private m_DBProvider As ClassOASProperties.DriverDBProviderTypes
    Private m_DBServerName As String
    Private m_UseTagValueForDBServerName As Boolean
    Private m_TagForDBServerName As String
    Private m_DBEnableSSL As Boolean
    Private m_DBSSLCertificate As String
    Private m_DBSSLKey As String
    Private m_MySQLSSLMode As ClassOASProperties.MySQLSSLModes
    ''' <summary>
    ''' One port field per database family; the field that applies depends on m_DBProvider, and the
    ''' others stay stored but unused for that provider.
    ''' </summary>
    Private m_CassandraPort As Integer
    Private m_PostgreSQLPort As Integer
    Private m_SQLServerPort As Integer
    Private m_OraclePort As Integer
    Private m_mySQLPort As Integer
    Private m_MariaDBPort As Integer
    Private m_MongoDBPort As Integer
    Private m_InfluxDBPort As Integer
    Private m_InfluxDBVersion As ClassOASProperties.VersionTypes
    ''' <summary>
    ''' InfluxDB connection values, followed by cloud URL, region, cluster and keys used by other
    ''' database providers.
    ''' </summary>
    Private m_InfluxDBUrl As String
    Private m_InfluxDBBucket As String
    Private m_InfluxDBOrg As String
    Private m_InfluxDBToken As String
    Private m_Url As String
    Private m_SecretKey As String
    Private m_AmazonRegion As String
    Private m_Cluster As String
    Private m_AccessKey As String
    Private m_RedshiftPort As Integer
    Private m_OracleUseTNSNamesFile As Boolean
    Private m_OracleTNSNamesFolder As String
    Private m_DatabaseName As String
    Private m_UseTagValueForDatabaseName As Boolean
    Private m_TagForDatabaseName As String
    Private m_UseWinNTAuthentication As Boolean
    Private m_DBUserName As String
    Private m_DBPassword As String
    Private m_TrustServerCertificate As Boolean
    Private m_DBConnectTimeout As Integer
    Private m_DBReconnectTime As Integer
    Private m_DBTimeout As Integer
    Private m_AllowWrites As Boolean
    Private m_DisableWritingNullValues As Boolean
    ''' <summary>
    ''' Host and failover host strings, followed by the Sparkplug B mode, host and subscription
    ''' settings.
    ''' </summary>
    Private m_Host As String
    Private m_Failover_Host As String
    Private m_AddTagsAutomatically As Boolean
    Private m_SpBMode As ClassOASProperties.SpBModes
    Private m_SpBSCADAHostMode As ClassOASProperties.SpBSCADAHostModes
    Private m_SpBSCADAHostID As String
    Private m_SpBSubscribe As String
    Private m_SpBVersion As ClassOASProperties.SpBVersions
    Private m_SpBReorderTimeout As Integer
    ''' <summary>
    ''' Sparkplug B filter lists are String arrays and may be Nothing until assigned, so readers
    ''' must check before iterating.
    ''' </summary>
    Private m_SpBFilterGroups As String()
    Private m_SpBFilterEdgeNodes As String()
    Private m_SpBFilterDevices As String()
    Private m_SpBExcludeMetrics As String()
    ''' <summary>
    ''' Free-form properties keyed by name; values are typed only as Object, so readers must cast
    ''' them.
    ''' </summary>
    Private m_UDIProperties As Dictionary(Of String, Object)
    Private m_WriteLatestValueOnly As Boolean
    Private m_ReadAfterWrite As Boolean
    Private m_SingleWrite As Boolean
    ''' <summary>
    ''' Publish options. Many String fields name the JSON keys written for values, tags, quality and
    ''' timestamps, and DefaultFormatAvroSchema reads several of them.
    ''' </summary>
    Private m_Publish_SpB_Group_ID_Filter As String
    Private m_Publish_SpB_Edge_Node_ID_Filter As String
    Private m_Publish_SpB_Device_ID_Filter As String
    Private m_Publish_Selected_Tags As Boolean
    ''' <summary>
    ''' Selected tags with aliases, used with m_Publish_Selected_Tags; the array may be Nothing.
    ''' </summary>
    Private m_Tags_To_Publish As ClassTagNamesWithAlias()
    Private m_Publish_Payload_Name As String
    Private m_Publish_Include_Payload_Timestamp As Boolean
    Private m_Publish_Include_Payload_Timestamp_In_Each_Value As Boolean
    Private m_Publish_Payload_Timestamp_Id As String
    Private m_Publish_Payload_Timestamp_Type As ClassOASProperties.TimestampTypes
    Private m_Publish_Payload_Timestamp_Format As String
    Private m_Publish_Include_Payload_Id As Boolean
    Private m_Publish_Payload_Id_Name As String
    Private m_Publish_Payload_Id As String
    Private m_Publish_Values_Id As String
    Private m_Publish_Tag_Id As String
    Private m_Publish_Value_Id As String
    Private m_Publish_Include_Quality As Boolean
    Private m_Publish_Quality_Id As String
    Private m_Publish_Include_Timestamp As Boolean
    Private m_Publish_Timestamp_Id As String
    Private m_Publish_Timestamp_Type As ClassOASProperties.TimestampTypes
    Private m_Publish_Timestamp_Format As String
    Private m_Publish_Interval As Double
    Private m_Publish_On_Startup As Boolean
    Private m_Publish_Latest_Value_Only As Boolean
    Private m_Publish_Boolean_As_Number As Boolean
    ''' <summary>
    ''' Replacement-value settings for bad quality, holding the type of override, how long it is
    ''' held and the Double value used.
    ''' </summary>
    Private m_Override_Value_When_Bad_Type As ClassOASProperties.OverrideValueTypes
    Private m_Override_Value_Hold_Time As Double
    Private m_Value_When_Bad As Double
    Private m_Publish_All_Tags_As_One_Topic As Boolean
    Private m_Publish_Topic_ID As String
    Private m_Publish_Include_Topic_Id As Boolean
    Private m_Include_All_Tags_Each_Publish As Boolean
    Private m_Include_Tags_For_Period As Boolean
    Private m_Include_Tags_Time As Double
    ''' <summary>
    ''' Publish trigger choice: a trigger tag and digital trigger type, or a time of day stored as a
    ''' TimeSpan offset from midnight.
    ''' </summary>
    Private m_Publish_Type As ClassOASProperties.PublishTypes
    Private m_Publish_Trigger_Tag As String
    Private m_Publish_Digital_Trigger_Type As ClassOASProperties.EventPublishTypes
    Private m_Publish_Time_of_Day As TimeSpan
    ''' <summary>
    ''' Store-and-forward switch and ordering; m_LastInFirstOut selects newest-first rather than
    ''' oldest-first replay.
    ''' </summary>
    Private m_EnableStoreAndForward As Boolean
    Private m_LastInFirstOut As Boolean
    ''' <summary>
    ''' Master failover switch, reported as "failoverEnabled" by GetSecurityAudit. The m_Failover_
    ''' fields below mirror their primary counterparts for serial, network, PLC, credentials,
    ''' certificates, Azure, OPC UA and MTConnect.
    ''' </summary>
    Private m_EnableFailover As Boolean
    Private m_Failover_SerialPortNumber As Integer
    Private m_Failover_SerialPortName As String
    Private m_Failover_BaudRate As BaudRateTypes
    Private m_Failover_DataBits As DataBitsTypes
    Private m_Failover_Parity As ParityTypes
    Private m_Failover_StopBits As StopBitsTypes
    Private m_Failover_RTSEnable As Boolean
    Private m_Failover_IPAddress As String
    Private m_Failover_AWSBrokerPort As Integer
    Private m_Failover_TCPPortNumber As Integer
    Private m_Failover_MQTTPort As Integer
    Private m_Failover_AB_CSP_TCPPortNumber As Integer
    Private m_Failover_AB_EIP_TCPPortNumber As Integer
    Private m_Failover_Backplane As Integer
    Private m_Failover_Slot As Integer
    Private m_Failover_SiemensRack As Integer
    Private m_Failover_SiemensSlot As Integer
    Private m_Failover_UserName As String
    Private m_Failover_Password As String
    Private m_Failover_CreateCertificate As Boolean
    Private m_Failover_CertificateFilePath As String
    Private m_Failover_PrivateKeyFilePath As String
    Private m_Failover_PFXCertificateFilePath As String
    Private m_Failover_PFXCertificatePassword As String
    Private m_Failover_ServerCertificateFilePath As String
    Private m_Failover_ServerPFXCertificateFilePath As String
    Private m_Failover_ServerPFXCertificatePassword As String
    Private m_Failover_AzureEventHubHost As String
    Private m_Failover_AzureTenantId As String
    Private m_Failover_AzureClientId As String
    Private m_Failover_AzureClientSecret As String
    Private m_Failover_AzureSchemaGroup As String
    Private m_Failover_AzureSchemaGUID As String
    Private m_Failover_AzureIoTDeviceID As String
    Private m_Failover_AzureIoTConnectionString As String
    Private m_Failover_AzureIoTHubURL As String
    Private m_Failover_AzurePartitionKey As String
    Private m_Failover_AzureIoTTransport As AzureIoTTransportTypes
    Private m_Failover_IoTEndPoint As String
    Private m_Failover_OPCUAServer As String
    Private m_Failover_OPCUAEndPoint As String
    Private m_Failover_OPCUAAuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes
    Private m_Failover_OPCUAUsername As String
    Private m_Failover_OPCUAPassword As String
    Private m_Failover_OPCUAPFXCertificateFilePath As String
    Private m_Failover_OPCUAPFXCertificatePassword As String
    Private m_Failover_OPCUAUseSecurity As Boolean
    Private m_Failover_MTConnect_LiveDataUrl As String
    ''' <summary>
    ''' Change flag; nothing in the members shown sets it, so callers are responsible for raising
    ''' and clearing it.
    ''' </summary>
    Private m_PropertyChanged As Boolean

    ''' <summary>
    ''' Plain read/write access to the change flag, with no side effects when set.
    ''' </summary>
    Friend Property PropertyChanged As Boolean
        Get
            Return m_PropertyChanged
        End Get
        Set(value As Boolean)
            m_PropertyChanged = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only through the interface. The name is only set from within the class, for example
    ''' while deserializing.
    ''' </summary>
    Friend ReadOnly Property Name As String Implements IDriverInterface.Name
        Get
            Return m_Name
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored driver text unchanged, so callers comparing driver types must match its
    ''' exact spelling and case.
    ''' </summary>
    Friend ReadOnly Property DriverTypeAsString As String Implements IDriverInterface.DriverTypeAsString
        Get
            Return m_Driver
        End Get
    End Property

    ''' <summary>
    ''' Builds a new dictionary on each call, so callers may change it freely. Null strings become
    ''' "" and enums become their member names via ToString; a value not defined in the enum, such
    ''' as 7, yields "7". "connected" is the constant False because this class holds no live session
    ''' to report.
    ''' </summary>
    Friend Function GetSecurityAudit() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"name", If(m_Name, "")},
            {"server", If(m_OPCUAServer, "")},
            {"securityProfile", If(m_OPCUAEndPoint, "")},
            {"bestSecurity", m_OPCUAUseSecurity},
            {"connected", False},
            {"allowInvalidCert", m_AllowInvalidCertificate},
            {"disableEndpointValidation", m_OPCUADisableEndpointValidation},
            {"domainOverride", If(m_OPCUADomainNameSecurityOverride, "")},
            {"authType", m_OPCUAAuthenticationType.ToString()},
            {"failoverEnabled", m_EnableFailover},
            {"failoverServer", If(m_Failover_OPCUAServer, "")},
            {"failoverBestSecurity", m_Failover_OPCUAUseSecurity},
            {"failoverProfile", If(m_Failover_OPCUAEndPoint, "")},
            {"failoverAuthType", m_Failover_OPCUAAuthenticationType.ToString()}
        }
    End Function

    ''' <summary>
    ''' Builds a new flat dictionary each call. Kafka protocols are sent as Integers while SNMP and
    ''' database enums are sent as names, so consumers must read the two kinds differently.
    ''' "azureConfigured" tests only the connection string: a hub URL set with an empty connection
    ''' string still gives False.
    ''' </summary>
    Friend Function GetTransportSecuritySnapshot() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"driver", If(m_Driver, "")},
            {"name", If(m_Name, "")},
            {"mqttSsl", m_SSL},
            {"kafkaProtocol", CInt(m_Kafka_SecurityProtocol)},
            {"kafkaFailoverProtocol", CInt(m_Kafka_Failover_SecurityProtocol)},
            {"azureConfigured", Not String.IsNullOrEmpty(m_AzureIoTConnectionString)},
            {"awsCertPresent", Not String.IsNullOrEmpty(m_CertificateFilePath) AndAlso Not String.IsNullOrEmpty(m_PrivateKeyFilePath)},
            {"mtconnectUrl", If(m_MTConnect_LiveDataUrl, "")},
            {"snmpVersion", m_SNMP_Version.ToString()},
            {"snmpAuth", m_SNMP_V3AuthProtocol.ToString()},
            {"snmpPriv", m_SNMP_V3PrivProtocol.ToString()},
            {"dbSsl", m_DBEnableSSL},
            {"dbProvider", m_DBProvider.ToString()},
            {"dbTrustCert", m_TrustServerCertificate}
        }
    End Function

    ''' <summary>
    ''' Primary address only; the failover address in m_Failover_IPAddress has no property here.
    ''' </summary>
    Friend ReadOnly Property IPAddress As String
        Get
            Return m_IPAddress
        End Get
    End Property

    ''' <summary>
    ''' Backplane and CPU slot return the primary values; the failover values are kept separately in
    ''' m_Failover_Backplane and m_Failover_Slot.
    ''' </summary>
    Friend ReadOnly Property BackPlane As Integer
        Get
            Return m_Backplane
        End Get
    End Property

    Friend ReadOnly Property CPUSlot As Integer
        Get
            Return m_Slot
        End Get
    End Property

    Friend ReadOnly Property ABlogixProcessorType As ABlogixProcessorTypes
        Get
            Return m_ABLogixProcessorType
        End Get
    End Property

    Friend ReadOnly Property Connection As ConnectionTypes
        Get
            Return m_Connection
        End Get
    End Property

    Friend ReadOnly Property SerialPortNumber As Integer
        Get
            Return m_SerialPortNumber
        End Get
    End Property

    Friend ReadOnly Property SerialPortName As String
        Get
            Return m_SerialPortName
        End Get
    End Property

    ''' <summary>
    ''' The Modbus variant is exposed through IDriverInterface, while the slave address and packet
    ''' delay below are only visible inside the assembly.
    ''' </summary>
    Friend ReadOnly Property ModbusType As ModbusTypes Implements IDriverInterface.ModbusType
        Get
            Return m_ModbusType
        End Get
    End Property

    Friend ReadOnly Property ModbusSlaveDeviceAddress As Byte
        Get
            Return m_ModbusSlaveDeviceAddress
        End Get
    End Property

    ''' <summary>
    ''' Returned as stored; the unit of the delay is set by the code that reads it.
    ''' </summary>
    Friend ReadOnly Property ModbusDelayBetweenPackets As Double
        Get
            Return m_ModbusDelayBetweenPackets
        End Get
    End Property

    ''' <summary>
    ''' Exposes the configured Kafka output format and custom schema text for the publishing code.
    ''' </summary>
    Friend ReadOnly Property OutputFormat As ClassOASProperties.KafkaOutputFormats
        Get
            Return m_OutputFormat
        End Get
    End Property

    Friend ReadOnly Property AvroSchema As String
        Get
            Return m_AvroSchema
        End Get
    End Property

    ''' <summary>
    ''' Passes eleven publish fields to KafkaDefaultSchema.ForDriver, along with errorText. The
    ''' per-value timestamp flag is combined first, so it is True only when both payload-timestamp
    ''' flags are True: Include_Payload_Timestamp True with In_Each_Value False passes False. The
    ''' result does not depend on m_AvroSchema.
    ''' </summary>
    Friend Function DefaultFormatAvroSchema(ByRef errorText As String) As String
        Return KafkaDefaultSchema.ForDriver(m_Publish_All_Tags_As_One_Topic, m_Kafka_EnableSchemaRegistry, m_Publish_Values_Id, m_Publish_Tag_Id, m_Publish_Value_Id, m_Publish_Include_Quality, m_Publish_Quality_Id, m_Publish_Include_Payload_Timestamp AndAlso m_Publish_Include_Payload_Timestamp_In_Each_Value, m_Publish_Payload_Timestamp_Id, m_Publish_Include_Timestamp, m_Publish_Timestamp_Id, errorText)
    End Function

    ''' <summary>
    ''' These setters only store the value. None of them sets m_PropertyChanged, so a caller that
    ''' edits certificates, OPC UA settings or certificate validation must mark the change itself.
    ''' </summary>
    Friend Property CreateCertificate As Boolean
        Get
            Return m_CreateCertificate
        End Get
        Set(value As Boolean)
            m_CreateCertificate = value
        End Set
    End Property

    Friend Property CertificateFilePath As String
        Get
            Return m_CertificateFilePath
        End Get
        Set(value As String)
            m_CertificateFilePath = value
        End Set
    End Property

    Friend Property PrivateKeyFilePath As String
        Get
            Return m_PrivateKeyFilePath
        End Get
        Set(value As String)
            m_PrivateKeyFilePath = value
        End Set
    End Property

    ''' <summary>
    ''' PFX path and password are stored as given; nothing here checks that the file exists or that
    ''' the password opens it.
    ''' </summary>
    Friend Property PFXCertificateFilePath As String
        Get
            Return m_PFXCertificateFilePath
        End Get
        Set(value As String)
            m_PFXCertificateFilePath = value
        End Set
    End Property

    Friend Property PFXCertificatePassword As String
        Get
            Return m_PFXCertificatePassword
        End Get
        Set(value As String)
            m_PFXCertificatePassword = value
        End Set
    End Property

    ''' <summary>
    ''' Primary OPC UA server and endpoint. Their failover counterparts are read only by
    ''' GetSecurityAudit and have no property here.
    ''' </summary>
    Friend Property OPCUAServer As String
        Get
            Return m_OPCUAServer
        End Get
        Set(value As String)
            m_OPCUAServer = value
        End Set
    End Property

    Friend Property OPCUAEndPoint As String
        Get
            Return m_OPCUAEndPoint
        End Get
        Set(value As String)
            m_OPCUAEndPoint = value
        End Set
    End Property

    Friend Property OPCUAUseSecurity As Boolean
        Get
            Return m_OPCUAUseSecurity
        End Get
        Set(value As Boolean)
            m_OPCUAUseSecurity = value
        End Set
    End Property

    Friend Property OPCUADomainNameSecurityOverride As String
        Get
            Return m_OPCUADomainNameSecurityOverride
        End Get
        Set(value As String)
            m_OPCUADomainNameSecurityOverride = value
        End Set
    End Property

    ''' <summary>
    ''' Authentication type, user name and password are independent fields; setting the type does
    ''' not clear credentials left over from another type.
    ''' </summary>
    Friend Property OPCUAAuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes
        Get
            Return m_OPCUAAuthenticationType
        End Get
        Set(value As ClassOASProperties.OPCUAAuthenticationTypes)
            m_OPCUAAuthenticationType = value
        End Set
    End Property

    Friend Property OPCUAUsername As String
        Get
            Return m_OPCUAUsername
        End Get
        Set(value As String)
            m_OPCUAUsername = value
        End Set
    End Property

    Friend Property OPCUAPassword As String
        Get
            Return m_OPCUAPassword
        End Get
        Set(value As String)
            m_OPCUAPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given and also reported as "allowInvalidCert" by GetSecurityAudit.
    ''' </summary>
    Friend Property AllowInvalidCertificate As Boolean
        Get
            Return m_AllowInvalidCertificate
        End Get
        Set(value As Boolean)
            m_AllowInvalidCertificate = value
        End Set
    End Property

#Region "******************************************** DRIVER INTERFACE - SUPPORTING SUBROUTINES AND FUNCTIONS **********************************************"

    ''' <summary>
    ''' Reads no instance fields, so the list depends only on OASDrivers and not on this object's
    ''' driver type or settings.
    ''' </summary>
    Friend Function GetPropertyNames() As String() Implements IDriverInterface.GetPropertyNames
        Return OASDrivers.GetDriverInterface_ParameterType_Strings
    End Function

#End Region

End Class
