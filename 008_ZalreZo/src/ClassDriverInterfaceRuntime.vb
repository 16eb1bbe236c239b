' Holds the per-instance state of one driver interface runtime as fields only. The fields cover
' configuration for Modbus, Allen-Bradley, Siemens, MQTT, Kafka, Snowflake, SNMP, OPC UA,
' MTConnect, database, Sparkplug B and oBIX connections, alongside the live connection objects,
' counters and flags. Many settings come in pairs: a primary field and a m_Failover_ counterpart,
' so the same interface can hold two endpoints. Data crossing threads is held in ConcurrentQueue
' fields, each usually beside a Boolean that marks availability. The ReadOnly lock objects and
' collections can only be set in a constructor, so other parts of this partial class must assign
' them.
Imports ModbusIPSlave
Imports NModbus
Imports System.Threading
Imports UAOOIClientVB
Imports System.Net.Sockets
Imports System.IO.Ports
Imports BrateRa
Imports Microsoft.Azure.Devices
Imports Microsoft.Azure.Devices.Client
Imports M2Mqtt
Imports M2Mqtt.Messages
Imports EvviRen
Imports NormeTra.UaClient
Imports NormeTra.UaBase
Imports SparkplugBLibrary
Imports System.Text
Imports System.Net
Imports Newtonsoft.Json.Linq
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports Avro.Generic
Imports SparkplugBLibrary.metric
Imports NormeTra.UaServer
Imports System.Runtime.InteropServices
Imports Confluent.Kafka
Imports Avro

Partial Public Class ClassDriverInterfaceRuntime
    ''' <summary>
    ''' Starts False, as every Boolean field in this class does until it is assigned.
    ''' </summary>
    Private m_LogDetails As Boolean

    Private m_Name As String
    Private m_Driver As DriverTypes
    ''' <summary>
    ''' A Boolean tied to the disabled state; its False default cannot be told apart from a stored
    ''' False.
    ''' </summary>
    Private m_PreviousGoodQualityWhenDisabled As Boolean

    'Enable/Disable making failedover for the primary work

    'Failover Stuff

    'BACnet Interface Variables

    'Kafka Runtime persistent variables

    Private m_KafkaCommBadLastTag As String
    ''' <summary>
    ''' The Kafka status fields form three String/Integer pairs, one each for bad, good and
    ''' buffering. Each String starts as Nothing and each Integer starts at 0, so a fresh instance
    ''' holds no previous tag name.
    ''' </summary>
    Private m_KafkaCommBadLastWritten As Integer

    Private m_KafkaCommGoodLastTag As String
    Private m_KafkaCommGoodLastWritten As Integer

    Private m_KafkaCommBufferingLastTag As String
    Private m_KafkaCommBufferingLastWritten As Integer

	''' <summary>
	''' Reads and writes are counted separately from each other. With VB's default integer overflow
	''' checking, adding past Integer.MaxValue (2,147,483,647) raises an OverflowException instead
	''' of wrapping, so long-running counts must be reset before that point.
	''' </summary>
	Private m_Quality_BadReadCount As Integer
	Private m_Quality_GoodReadCount As Integer
	Private m_Quality_BadWriteCount As Integer
	Private m_Quality_GoodWriteCount As Integer

	''' <summary>
	''' These combined bad/good counts are separate fields, not sums of the read and write counters
	''' above, so keeping them consistent depends on every update touching both.
	''' </summary>
	Private m_Quality_BadCount As Integer
	Private m_Quality_GoodCount As Integer

	''' <summary>
	''' The accumulated bad and good times are Doubles, not TimeSpans, so their unit is fixed only
	''' by the code that adds to them.
	''' </summary>
	Private m_Quality_BadTime As Double
	Private m_Quality_GoodTime As Double
    Private m_Quality_Prev As Boolean
    ''' <summary>
    ''' A lone Boolean such as m_Quality_Prev starts False, which looks the same as a real previous
    ''' bad quality. m_Quality_SetOnce is the companion flag able to mark whether a first quality
    ''' has been recorded.
    ''' </summary>
    Private m_Quality_SetOnce As Boolean
    ''' <summary>
    ''' Until assigned, this Date holds Date.MinValue. An elapsed time measured from it before the
    ''' first assignment therefore spans almost two thousand years.
    ''' </summary>
    Private m_Quality_LastTime As Date

    Private m_QualityValueNeedsPosting As Boolean
    Private m_QualityTrackTime As Boolean

    Private m_UDIType As String
    Private m_UDIMachineName As String

    Private m_Connection As ConnectionTypes

    'Modbus Variables
    Private m_ModbusType As ModbusTypes
    ''' <summary>
    ''' The Modbus variant and the simulation mode are separate enums, so each is chosen
    ''' independently of the connection type above.
    ''' </summary>
    Private m_Simulation As SimulationTypes

    Private m_IPAddress As String              '//For Primary and Failover ModbusIP  
    Private m_TCPPortNumber As Integer         '//For Primary and Failover ModbusIP
    Private m_ModbusEthernetType As SerialTypes
    ''' <summary>
    ''' The serial port is held both as a number and as a name. The serial settings in this block
    ''' have m_Failover_ counterparts in the failover block further down.
    ''' </summary>
    Private m_SerialPortNumber As Integer      '//For Primary and Failover Modbus Serial
    Private m_SerialPortName As String         '//For Primary and Failover Modbus Serial
    Private m_SerialType As SerialTypes
    ''' <summary>
    ''' Baud rate, data bits, parity and stop bits are project enums rather than the System.IO.Ports
    ''' types, so building a SerialPort needs a conversion from each one.
    ''' </summary>
    Private m_BaudRate As BaudRateTypes        '//For Primary and Failover Modbus Serial
    Private m_DataBits As DataBitsTypes        '//For Primary and Failover Modbus Serial
    Private m_Parity As ParityTypes            '//For Primary and Failover Modbus Serial
    Private m_StopBits As StopBitsTypes        '//For Primary and Failover Modbus Serial
    Private m_RTSEnable As Boolean
    Private m_DisableNagle As Boolean
    Private m_EnableSingleWrite As Boolean     '// adding capability to use single write
    Private m_EnableMultipleWrite As Boolean     '// adding capability to use single write
    Private m_Timeout As Integer
    ''' <summary>
    ''' Held as a Byte, so the slave address can only range from 0 to 255.
    ''' </summary>
    Private m_ModbusSlaveDeviceAddress As Byte
    Private m_ModbusDelayBetweenPackets As Double
    Private m_NumberOfRetries As Integer
    ''' <summary>
    ''' Together with m_OfflineOnError and m_CheckToReturnToOnlineRate, this sets the count of bad
    ''' messages after which the device can be treated as offline and how often it is retried.
    ''' </summary>
    Private m_NumberOfBadMessagesToOffline As Integer '//For Primary and Failover Modbus
    Private m_OfflineOnError As Boolean        '//For Primary and Failover Modbus
    Private m_CheckToReturnToOnlineRate As Double

    'Allen-Bradley driver
    Private m_ABLogixProcessorType As ABlogixProcessorTypes
    ''' <summary>
    ''' The Logix and classic processor types are separate enums, and Siemens has its own processor
    ''' and link types. Only the fields that match the chosen driver carry meaning.
    ''' </summary>
    Private m_ABClassicProcessorType As ABProcessorTypes
    Private m_SiemensProcessorType As SiemensProcessorTypes
    Private m_SiemensLinkType As SiemensLinkTypes
    ''' <summary>
    ''' The Allen-Bradley backplane and slot are separate from the Siemens rack and slot. Each pair
    ''' has its own m_Failover_ counterpart.
    ''' </summary>
    Private m_Backplane As Integer
    Private m_Slot As Integer
    Private m_SiemensRack As Integer
    Private m_SiemensSlot As Integer
    Private m_Simulate As Boolean
    Private m_Gateway As Boolean

    Private m_ABDriver As ABDriverTypes
    Private m_TransactionTimeout As Integer
    Private m_ConnectionTimeout As Integer
    ''' <summary>
    ''' The CSP and EIP TCP ports are kept apart, so each protocol can use a port other than its
    ''' default.
    ''' </summary>
    Private m_AB_CSP_TCPPortNumber As Integer
    Private m_AB_EIP_TCPPortNumber As Integer
    ''' <summary>
    ''' An Integer of channels per driver interface, with no range enforced by its declaration.
    ''' </summary>
    Private m_ChannelsPerDriverInterface As Integer

    'MQTT variables
    Private m_SSL As Boolean
    Private m_TLSVersion As ClassOASProperties.TLSVersions
    Private m_UserName As String
    Private m_Password As String
    Private m_LastWill As String
    Private m_KeepAliveTime As Double
    ''' <summary>
    ''' A UInteger, so it cannot be negative. It ranges from 0 to 4,294,967,295, unlike the Double
    ''' keep-alive and reconnect times beside it.
    ''' </summary>
    Private m_SessionExpiryInterval As UInteger
    Private m_ReconnectTime As Double
    Private m_MQTTBufferTimeout As Double
    ''' <summary>
    ''' Sets the upper limit on messages held for buffering, while m_MQTTBufferTimeout is a separate
    ''' Double for time.
    ''' </summary>
    Private m_MQTTMaxBufferMessages As Integer
    Private m_RetainMessages As Boolean
    Private m_MQTTProtcolVersion As ClassOASProperties.MQTTProtcolVersions

    'Kafka variables
    Private m_Kafka_BootstrapServers As String
    ''' <summary>
    ''' The Kafka connection settings follow. Security protocol, SASL mechanism, acks and
    ''' compression are enums of ClassOASProperties, while the rest are plain values.
    ''' </summary>
    Private m_Kafka_SecurityProtocol As ClassOASProperties.KafkaSecurityProtocols
    ' Security/authentication
    Private m_Kafka_SaslMechanism As ClassOASProperties.KafkaSaslMechanisms
    Private m_Kafka_SaslUsername As String
    Private m_Kafka_SaslPassword As String
    ''' <summary>
    ''' Each CA, certificate and key is held both as a file location and as PEM text. Both Strings
    ''' can be set at once, so the code that builds the client decides which one wins.
    ''' </summary>
    Private m_Kafka_SslCaLocation As String
    Private m_Kafka_SslCaPem As String
    ' Producer performance & reliability
    Private m_Kafka_Acks As ClassOASProperties.KafkaAcks
    Private m_Kafka_BatchNumMessages As Integer
    Private m_Kafka_BatchSize As Integer
    Private m_Kafka_ClientId As String
    Private m_Kafka_CompressionType As ClassOASProperties.KafkaCompressionTypes
    ''' <summary>
    ''' Linger is a Double while the other millisecond settings here are Integers, so it can hold
    ''' fractional milliseconds.
    ''' </summary>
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
    ' ============================================================================
    ' KAFKA  FAILOVER - Backup Kafka broker/cluster endpoint
    '       Used only if Enable Failover is enabled. The failover client will have
    '       its own Kafka connection settings so you can target a different Kafka
    '       cluster for backup/redundancy purposes.
    ' ============================================================================
    Private m_Kafka_Failover_BootstrapServers As String
    ''' <summary>
    ''' The failover Kafka fields repeat only the bootstrap, security, SASL and SSL settings. Acks,
    ''' batching, timeouts and client id have no m_Failover_ field, so both clusters share those
    ''' values.
    ''' </summary>
    Private m_Kafka_Failover_SecurityProtocol As ClassOASProperties.KafkaSecurityProtocols
    ' Failover security/authentication (backup Kafka broker)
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

    '// --- TOPIC AUTOMATION - Auto create topics on startup ---
    Private m_Kafka_AutomaticallyCreateTopics As Boolean
    ''' <summary>
    ''' A Short, so the replication factor is capped at 32,767 by its type. The partition count
    ''' beside it is an Integer.
    ''' </summary>
    Private m_Kafka_ReplicationFactor As Short
    Private m_Kafka_NumberPartitions As Integer

    'Snowflake Variables
    Private m_Snowflake_TransportType As ClassOASProperties.SnowflakeTransportTypes
    ''' <summary>
    ''' The Snowflake account can be set by identifier and also by host override. The ingest host
    ''' has its own override field.
    ''' </summary>
    Private m_Snowflake_AccountIdentifier As String
    Private m_Snowflake_AccountHostOverride As String
    Private m_Snowflake_User As String
    Private m_Snowflake_AuthType As ClassOASProperties.SnowflakeAuthTypes
    ''' <summary>
    ''' The private key can come as PEM text, a file path or with a passphrase, and a programmatic
    ''' access token is a separate String. m_Snowflake_AuthType selects between them.
    ''' </summary>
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
    ''' <summary>
    ''' The request-size, latency, timeout, retry and backoff limits are Integers. The validation
    ''' interval below is a Double.
    ''' </summary>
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
    ''' Five Boolean/String pairs follow, covering rows inserted, error count, last error message,
    ''' latency and last committed offset. Each Boolean switches one statistic, and its String names
    ''' the tag for it.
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
    ''' The failover Snowflake fields cover account, user, key, token, database, schema, table and
    ''' pipe. Auth type, channel name and the tuning values have no failover copy, so they are
    ''' shared.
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

    'The following schema URL, key, and secret ares used in Kafka, but not for binary avro.. in this case they DB's vs user options
    Private m_Kafka_EnableSchemaRegistry As Boolean '// enables secure connection to schema registry
    Private m_Kafka_SchemaRegistryUrl As String '// For the secure connection this has to be a https address
    Private m_Kafka_SchemaRegistryUsername As String  '// registry key
    Private m_Kafka_SchemaRegistryApiKey As String      '//secret
    Private m_Kafka_Failover_SchemaRegistryUrl As String '// For the secure connection this has to be a https address
    Private m_Kafka_Failover_SchemaRegistryUsername As String  '// registry key
    Private m_Kafka_Failover_SchemaRegistryApiKey As String      '//secret
    Private m_Kafka_SchemaSubjectName As String
    ''' <summary>
    ''' The output format enum is paired with m_AvroSchema and m_AvroSchemaMap as Strings, and
    ''' m_Kafka_ForceAvroBinary is a separate switch.
    ''' </summary>
    Private m_OutputFormat As ClassOASProperties.KafkaOutputFormats
    Private m_AvroSchema As String
    Private m_AvroSchemaMap As String
    Private m_BatchedMessages As Boolean
    Private m_Kafka_ForceAvroBinary As Boolean

    'SNMP for UPS Device Driver
    Private m_SNMP_Port As Integer
    Private m_SNMP_Version As ClassOASProperties.SNMPVersions
    ''' <summary>
    ''' The read and write communities serve versions 1 and 2c, while the V3 user, auth, privacy and
    ''' context fields serve version 3. m_SNMP_Version decides which set applies.
    ''' </summary>
    Private m_SNMP_ReadCommunity As String
    Private m_SNMP_WriteCommunity As String
    Private m_SNMP_V3User As String
    Private m_SNMP_V3AuthProtocol As ClassOASProperties.SNMPAuthProtocols
    Private m_SNMP_V3AuthPassword As String
    Private m_SNMP_V3PrivProtocol As ClassOASProperties.SNMPPrivProtocols
    Private m_SNMP_V3PrivPassword As String
    Private m_SNMP_V3ContextName As String
    ''' <summary>
    ''' The OID count per request and the repetition count bound the size of each SNMP request. The
    ''' trap port is separate from m_SNMP_Port because traps are received on their own port.
    ''' </summary>
    Private m_SNMP_MaxOidsPerRequest As Integer
    Private m_SNMP_MaxRepetitions As Integer
    Private m_SNMP_Timeout As Integer
    Private m_SNMP_ReceiveTraps As Boolean
    Private m_SNMP_TrapPort As Integer

    Private m_MaxTagsPerPublish As Integer

    ''' <summary>
    ''' The certificate settings come as PEM file paths, PFX paths with passwords, and server-side
    ''' copies of each. m_CreateCertificate is a separate switch, and each path has an m_Failover_
    ''' counterpart.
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

    ''' <summary>
    ''' The AWS broker port and the MQTT port are separate Integers. Each is 0 until assigned.
    ''' </summary>
    Private m_AWSBrokerPort As Integer
    Private m_MQTTPort As Integer

    'OPCUA Variables
    Private m_OPCUAServer As String
    Private m_OPCUAEndPoint As String
    Private m_OPCUAUseSecurity As Boolean
    ''' <summary>
    ''' An override for the domain name checked during security, next to a switch that turns
    ''' endpoint validation off.
    ''' </summary>
    Private m_OPCUADomainNameSecurityOverride As String
    Private m_OPCUADisableEndpointValidation As Boolean
    Private m_OPCUAAuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes
    Private m_OPCUAUsername As String
    Private m_OPCUAPassword As String
    Private m_OPCUAPFXCertificateFilePath As String
    Private m_OPCUAPFXCertificatePassword As String
    Private m_AllowInvalidCertificate As Boolean

    'Session Timeouts (ms)
    Private m_OPCUAWatchdogTimeout As Double
    Private m_OPCUASessionTimeout As Double
    Private m_OPCUAOperationTimeout As Double
    Private m_OPCUAPublishTimeout As Double
    Private m_OPCUASecureChannelTimeout As Double
    Private m_OPCUAMaxKeepAliveTime As Double
    Private m_OPCUALifetime As Double

    'Publish Parameters
    Private m_OPCUAMaxNotificationsPerPublish As UInt32
    ''' <summary>
    ''' A Byte, so the priority ranges from 0 to 255. The notifications-per-publish limit above is
    ''' an unsigned 32-bit value.
    ''' </summary>
    Private m_OPCUAPriority As Byte
    ''' <summary>
    ''' The watchdog cycle and the reconnect delay and timeout are Doubles, like the session
    ''' timeouts above.
    ''' </summary>
    Private m_OPCUAWatchdogCycleTime As Double
    Private m_OPCUAReconnectDelay As Double
    Private m_OPCUAReconnectTimeout As Double

    Private m_OPCUADefaultNamespaceIndex As Integer '// allows you to select an alternate namespace. in a OPCUA multiserver (1500) this was the 12 namespace

    'MTConnect runtime variables
    Private m_MTConnect_Enable As Boolean
    ''' <summary>
    ''' MTConnect has its own auto-add switch, separate from the general m_AddTagsAutomatically
    ''' further down.
    ''' </summary>
    Private m_MTConnect_AddTagsAutomatically As Boolean
    Private m_MTConnect_LiveDataUrl As String

    'Query interval for polled drivers (OPC UA, BACnet, MTConnect, ABClassic, ABLogix, etc.)
    Private m_Interval As Double

    ' =========================================================================
    '  Database Variables
    ' =========================================================================

    Private m_DBProvider As ClassOASProperties.DriverDBProviderTypes
    Private m_DBServerName As String
    ''' <summary>
    ''' The server name can be taken from a tag value instead of the literal String. The same
    ''' pattern repeats for the database name with m_UseTagValueForDatabaseName and
    ''' m_TagForDatabaseName.
    ''' </summary>
    Private m_UseTagValueForDBServerName As Boolean
    Private m_TagForDBServerName As String
    Private m_DBEnableSSL As Boolean
    Private m_DBSSLCertificate As String
    Private m_DBSSLKey As String
    Private m_MySQLSSLMode As ClassOASProperties.MySQLSSLModes
    ''' <summary>
    ''' Each database provider has its own port field, so changing the provider does not overwrite
    ''' another provider's port.
    ''' </summary>
    Private m_CassandraPort As Integer

    ' =========================================================================
    '  PostgreSQL Variables
    ' =========================================================================
    Private m_PostgreSQLPort As Integer

    ' =========================================================================
    '  MS SQL Server Variables
    ' =========================================================================
    Private m_SQLServerPort As Integer
    ' =========================================================================
    '  Oracle  Variables
    ' =========================================================================
    Private m_OraclePort As Integer

    Private m_mySQLPort As Integer
    Private m_MariaDBPort As Integer
    Private m_MongoDBPort As Integer
    Private m_InfluxDBPort As Integer
    ''' <summary>
    ''' The InfluxDB version enum sits beside both a port and URL/bucket/org/token fields, so which
    ''' ones apply depends on the version chosen.
    ''' </summary>
    Private m_InfluxDBVersion As ClassOASProperties.VersionTypes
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
    ''' <summary>
    ''' Oracle can use a TNS names folder in place of host and port. The Boolean selects that path.
    ''' </summary>
    Private m_OracleUseTNSNamesFile As Boolean
    Private m_OracleTNSNamesFolder As String
    Private m_DatabaseName As String
    Private m_UseTagValueForDatabaseName As Boolean
    Private m_TagForDatabaseName As String
    ''' <summary>
    ''' Windows authentication is a separate switch from m_DBUserName and m_DBPassword, so the
    ''' credentials can be set while still unused.
    ''' </summary>
    Private m_UseWinNTAuthentication As Boolean
    Private m_DBUserName As String
    Private m_DBPassword As String
    Private m_TrustServerCertificate As Boolean
    Private m_DBConnectTimeout As Integer
    ''' <summary>
    ''' The connect timeout, reconnect time and command timeout are separate Integers.
    ''' </summary>
    Private m_DBReconnectTime As Integer
    Private m_DBTimeout As Integer
    Private m_AllowWrites As Boolean
    ''' <summary>
    ''' These write switches are independent Booleans, so any combination of writes allowed, nulls
    ''' skipped, latest-only, read-after-write and single-write can be set.
    ''' </summary>
    Private m_DisableWritingNullValues As Boolean
    Private m_ClientID As String
    Private m_WriteLatestValueOnly As Boolean
    Private m_ReadAfterWrite As Boolean
    Private m_SingleWrite As Boolean

    'Sparkplug-b topic issue
    Private m_Publish_SpB_Group_ID_Filter As String
    ''' <summary>
    ''' Sparkplug B publishing can be narrowed by group, edge node and device through these three
    ''' String filters.
    ''' </summary>
    Private m_Publish_SpB_Edge_Node_ID_Filter As String
    Private m_Publish_SpB_Device_ID_Filter As String

    'Publish Tab variables
    Private m_Publish_Selected_Tags As Boolean
    ''' <summary>
    ''' An array that is Nothing until assigned. Iterating it before then throws
    ''' NullReferenceException, and m_LastAppliedTagsToPublish is a String kept beside it.
    ''' </summary>
    Private m_Tags_To_Publish() As ClassTagNamesWithAlias
    Private m_LastAppliedTagsToPublish As String
    Private m_SpBTags_To_Publish As Dictionary(Of String, Object)
    Private m_SpBTags_For_Writes As Dictionary(Of String, Object)

    ''' <summary>
    ''' A ConcurrentQueue, so topic/value pairs for Sparkplug B writes can be enqueued and dequeued
    ''' from different threads without a lock.
    ''' </summary>
    Private m_SpBTopicValuesToWrite As System.Collections.Concurrent.ConcurrentQueue(Of SpBTopicAndValue)
    ''' <summary>
    ''' The birth, death, active-birth and node-birth records are Dictionary(Of String, Object) with
    ''' no locking of their own. Access from more than one thread needs outside synchronization.
    ''' </summary>
    Private m_SpBBirthTopics_To_Publish As Dictionary(Of String, Object)
    Private m_SpBDeathTopics_To_Publish As Dictionary(Of String, Object)
    Private m_SpBBirthActive As Dictionary(Of String, Object)
    Private m_SpBNodeBirthsSent As Dictionary(Of String, Object)
    Private m_SpBNodeRebirthNeeded As Boolean
    Private m_SpBDATASendOK As Boolean
    ''' <summary>
    ''' Holds Date.MinValue until the first assignment, so a time since the last NBIRTH measured
    ''' before then is very large.
    ''' </summary>
    Private m_SpBLastNBirthSentDate As Date
    Private m_SpBRebirthNodes As List(Of Object)
    Private m_SpBRebirthDevices As List(Of Object)

    Private m_SpBTopics_To_Publish As Dictionary(Of String, Object)
    ''' <summary>
    ''' Sequence values are stored as Object per key, so reading them as numbers needs a conversion.
    ''' </summary>
    Private m_SpBNodeSeq As Dictionary(Of String, Object)

    Private m_SpBReadyForDataWrite As Boolean

    Private m_Publish_Payload_Name As String

    Private m_Publish_Include_Payload_Timestamp As Boolean
    ''' <summary>
    ''' The payload timestamp can be included once per payload or in each value. Its id, type and
    ''' format are separate fields from the per-tag timestamp settings below.
    ''' </summary>
    Private m_Publish_Include_Payload_Timestamp_In_Each_Value As Boolean
    Private m_Publish_Payload_Timestamp_Id As String
    Private m_Publish_Payload_Timestamp_Type As ClassOASProperties.TimestampTypes
    Private m_Publish_Payload_Timestamp_Format As String

    Private m_Publish_Include_Payload_Id As Boolean
    Private m_Publish_Payload_Id_Name As String

    Private m_Publish_Payload_Id As String '// Before (13.0), the Payload ID property was updated when a tag was selected from the UDT, -> this was added to handle multiple UDT's
    Private m_Publish_Values_Id As String
    Private m_Publish_Tag_Id As String

    ''' <summary>
    ''' When this is True, the list of ids takes the place of the single m_Publish_Tag_Id String.
    ''' The list is Nothing until assigned.
    ''' </summary>
    Private m_Multiple_Publish_Tag_Ids As Boolean
    Private m_ListOfPublish_Tag_Ids As List(Of String)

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
    ''' Chooses how a value is replaced when quality is bad. m_Value_When_Bad is a Double, so the
    ''' substitute value is numeric.
    ''' </summary>
    Private m_Override_Value_When_Bad_Type As ClassOASProperties.OverrideValueTypes
    Private m_Override_Value_Hold_Time As Double
    Private m_Value_When_Bad As Double
    Private m_Publish_All_Tags_As_One_Topic As Boolean
    Private m_Publish_Topic_ID As String
    Private m_Publish_Include_Topic_Id As Boolean
    Private m_Include_All_Tags_Each_Publish As Boolean
    ''' <summary>
    ''' Including tags for a period uses m_Include_Tags_Time, a Double, next to the switch to
    ''' include all tags in each publish.
    ''' </summary>
    Private m_Include_Tags_For_Period As Boolean
    Private m_Include_Tags_Time As Double
    ''' <summary>
    ''' The publish type picks between the interval, the trigger tag with its digital trigger type,
    ''' and m_Publish_Time_of_Day, a TimeSpan within a day.
    ''' </summary>
    Private m_Publish_Type As ClassOASProperties.PublishTypes
    Private m_Publish_Trigger_Tag As String
    Private m_Publish_Digital_Trigger_Type As ClassOASProperties.EventPublishTypes
    Private m_Publish_Time_of_Day As TimeSpan
    ''' <summary>
    ''' The Azure fields cover Event Hub host, tenant, client id and secret, schema group and GUID,
    ''' and IoT device id. m_Azure_Type and m_Schema_Type select among them.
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

    ' =========================================================================
    '  Store and Forward Variables
    ' =========================================================================
    Private m_EnableStoreAndForward As Boolean
    ''' <summary>
    ''' Only has meaning with store and forward enabled. When True, the newest stored entries are
    ''' sent first.
    ''' </summary>
    Private m_LastInFirstOut As Boolean

    ' =========================================================================
    '  Failover Variables
    ' =========================================================================
    Private m_EnableFailover As Boolean
    ''' <summary>
    ''' The failover block copies the primary's IP, serial, rack/slot, port, credential,
    ''' certificate, OPC UA and MTConnect settings field by field. Adding a primary setting that
    ''' needs a standby value means adding a matching field here.
    ''' </summary>
    Private m_Failover_IPAddress As String
    Private m_Failover_TCPPortNumber As Integer
    Private m_Failover_SerialPortNumber As Integer
    Private m_Failover_SerialPortName As String
    Private m_Failover_BaudRate As BaudRateTypes
    Private m_Failover_DataBits As DataBitsTypes
    Private m_Failover_Parity As ParityTypes
    Private m_Failover_StopBits As StopBitsTypes
    Private m_Failover_RTSEnable As Boolean
    Private m_Failover_Backplane As Integer
    Private m_Failover_Slot As Integer
    Private m_Failover_SiemensRack As Integer
    Private m_Failover_SiemensSlot As Integer
    Private m_Failover_AB_CSP_TCPPortNumber As Integer
    Private m_Failover_AB_EIP_TCPPortNumber As Integer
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
    Private m_Failover_IoTEndPoint As String
    Private m_Failover_AWSBrokerPort As Integer
    Private m_Failover_MQTTPort As Integer
    Private m_Failover_OPCUAServer As String
    Private m_Failover_OPCUAEndPoint As String
    Private m_Failover_OPCUAUseSecurity As Boolean
    Private m_Failover_OPCUAAuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes
    Private m_Failover_OPCUAUsername As String
    Private m_Failover_OPCUAPassword As String
    Private m_Failover_OPCUAPFXCertificateFilePath As String
    Private m_Failover_OPCUAPFXCertificatePassword As String
    Private m_Failover_MTConnect_LiveDataUrl As String

    ' Primary and standby IP address or DSN Name or Url
    Private m_Host As String
    ''' <summary>
    ''' A primary and a standby host, each of which holds an IP address, DSN name or URL depending
    ''' on the driver.
    ''' </summary>
    Private m_Failover_Host As String
    '  Listbox for Tags
    Private m_AddTagsAutomatically As Boolean
    '  Sparkplug-b Variables
    Private m_SpBMode As ClassOASProperties.SpBModes
    Private m_SpBSCADAHostMode As ClassOASProperties.SpBSCADAHostModes
    Private m_SpBSCADAHostID As String
    Private m_SpBSubscribe As String
    Private m_SpBVersion As ClassOASProperties.SpBVersions
    ''' <summary>
    ''' The reorder timeout is an Integer, 0 until assigned.
    ''' </summary>
    Private m_SpBReorderTimeout As Integer '// making timeout configurable
    ''' <summary>
    ''' These filter and exclude arrays are Nothing until assigned, so any loop over them needs a
    ''' Nothing check first.
    ''' </summary>
    Private m_SpBFilterGroups() As String
    Private m_SpBFilterEdgeNodes() As String
    Private m_SpBFilterDevices() As String
    Private m_SpBExcludeMetrics() As String


    ''' <summary>
    ''' A Boolean that marks entry into the timer routine. As a plain field, it does not by itself
    ''' stop two threads from entering at once.
    ''' </summary>
    Private m_InTimerRoutine As Boolean
    Private m_TimerCheckCount As Integer
    ''' <summary>
    ''' A Long last count with an Integer counting how many times it stayed the same, so repeated
    ''' identical counts can be detected.
    ''' </summary>
    Private m_LastUDIDriverCount As Long
    Private m_UDIDriverCountIsSameCount As Integer
    ''' <summary>
    ''' Primary and failover reconnect times are kept apart, so each endpoint's retry timing runs on
    ''' its own clock.
    ''' </summary>
    Private m_LastReconnectTime As Date
    Private m_LastFailoverReconnectTime As Date
    Private m_LastFailoverMode As FailOverState
    ''' <summary>
    ''' Together with m_LastFailoverMode, selects whether the m_Failover_ settings are in use. The
    ''' resolved address and port are then held in m_IPAddressToUse and m_PortToUse.
    ''' </summary>
    Private m_UseFailOverSettings As Boolean

    ' Add the following to handle failovers
    Private m_IPAddressToUse As String
    Private m_PortToUse As Integer
    Private m_TCPClient As TcpClient
    ''' <summary>
    ''' Each connection object below has a Boolean Connected companion. The object being non-Nothing
    ''' and the flag being True are tracked separately.
    ''' </summary>
    Private m_TCPClientConnected As Boolean
    Private m_ModbusIpMaster As NModbus.IModbusMaster
    Private m_ModbusIpMasterConnected As Boolean
    Private m_Port As SerialPort '//add for modbus serial and modbus ip
    Private m_PortConnected As Boolean
    Private m_ModbusSerialMaster As NModbus.IModbusSerialMaster
    Private m_ModbusSerialMasterConnected As Boolean
    ''' <summary>
    ''' Counts Modbus polls and failures, plus connection tries and failures, as Integers subject to
    ''' VB overflow checking.
    ''' </summary>
    Private m_ModbusPacketPolls As Integer
    Private m_ModbusPacketFailures As Integer
    Private m_ModbusConnectTries As Integer
    Private m_ModbusConnectFailures As Integer

    ''' <summary>
    ''' For Modbus server mode, a TcpListener together with an NModbus slave and slave network
    ''' object.
    ''' </summary>
    Private m_TCPListener As TcpListener '//added for modbus server
    Private m_TCPListenerConnected As Boolean
    Private m_ModbusTcpSlave As NModbus.IModbusSlave '//used for Modbus TCP Slave
    Private m_ModbusTcpSlaveNetwork As NModbus.IModbusSlaveNetwork
    Private m_ModbusTcpSlaveConnected As Boolean

    Private m_ModbusSerialSlave As NModbus.IModbusSlave '// used For Modbus Serial Slave
    Private m_ModbusSerialSlaveNetwork As NModbus.IModbusSlaveNetwork
    ''' <summary>
    ''' The CancellationTokenSource and the Task form a pair. Cancelling the source signals the
    ''' listening task, and the Task reference allows waiting for it to end.
    ''' </summary>
    Private m_ModbusSlaveSerialListenCts As System.Threading.CancellationTokenSource
    Private m_ModbusSlaveSerialListenTask As System.Threading.Tasks.Task
    Private m_ModbusSerialSlaveConnected As Boolean

    'Allen-Bradley driver variables
    Private m_AutomatedSolutionsChannel As ClassAutomatedSolutionsChannel
    ''' <summary>
    ''' One field per channel or driver type. Only the one matching m_Driver is expected to be
    ''' non-Nothing, and the others stay Nothing.
    ''' </summary>
    Private m_ABSmartChannel As ClassABSmartChannel
    Private m_SNMPChannel As ClassSNMPChannel
    Private m_DatabaseDriver As ClassDatabaseDriver
    Private m_MTConnectDriver As ZalreZo.MTConnectDriver.DriverInterface
    Private m_BACnetDriver As ZalreZo.BACnetDriver.DriverInterface

    Private m_GPIODriver As PiInterface

    ''' <summary>
    ''' A single flag covering any connection property. Once set, it does not record which property
    ''' changed.
    ''' </summary>
    Private m_OneOfTheConnectionPropertiesHasChanged As Boolean 'Added to track if a connection property has been changed and reset channel

    Private m_OneOfPublishPropertiesHasChanged As Boolean
    Private m_OneOfPublishSpBPropertiesHasChanged As Boolean
    Private m_HostTagChanged As Boolean
    Private m_ValuesPublishedOnce As Boolean
    Private m_ResetTags As Boolean
    Private m_NeedsUpdateTags As Boolean
    ''' <summary>
    ''' The tag configuration, removals, dynamic tags and added/removed tags are each a Dictionary
    ''' paired with a Boolean. The Boolean records a pending change apart from the dictionary's
    ''' Count.
    ''' </summary>
    Private m_TagConfigAll As Dictionary(Of String, Object)
    Private m_TagsToRemoveFromUDI As Dictionary(Of String, Object)

    Private m_NeedsUpdateDynamicTags As Boolean
    Private m_DyncamicTagConfig As Dictionary(Of String, Object)
    Private m_UDIDeviceReadTags As Dictionary(Of String, Object)
    Private m_TagsAdded As Dictionary(Of String, Object)
    Private m_TagsHaveBeenAdded As Boolean
    Private m_DyncamicTagsAdded As Dictionary(Of String, Object)
    Private m_DynamicTagsHaveBeenAdded As Boolean
    Private m_TagsRemoved As Dictionary(Of String, Object)
    Private m_TagsHaveBeenRemoved As Boolean


    ''' <summary>
    ''' Friend, so other code in the same assembly can read or set the shutdown state directly.
    ''' </summary>
    Friend IsShutdown As Boolean

    Private m_ModbusDriverInterface As ClassDriverInterfaceModbusRuntime
    Private m_CANBusDriverInterface As ClassDriverInterfaceCANBusRuntime

    Private m_Run As Boolean
    Private m_AddValuesPostedAsBad As Boolean

    ''' <summary>
    ''' A ConcurrentQueue of Object() rows, safe for concurrent enqueue and dequeue.
    ''' m_WriteValuesAvailable beside it is a plain Boolean.
    ''' </summary>
    Private m_WriteValuesQueue As System.Collections.Concurrent.ConcurrentQueue(Of Object())
    Private m_WriteValuesAvailable As Boolean

    ''' <summary>
    ''' A plain List(Of Object), unlike the concurrent queues around it, with its own availability
    ''' flag.
    ''' </summary>
    Private m_DeviceReadItems As List(Of Object)
    Private m_DeviceReadItemsAvailable As Boolean

    Private m_RawValues As System.Collections.Concurrent.ConcurrentQueue(Of Object())
    Private m_RawValuesAvailable As Boolean

    Private m_DriverInterfaceBadCount As Integer '// peformance data
    ''' <summary>
    ''' Tells apart a Modbus read that failed with a device exception from one that failed on an
    ''' address error.
    ''' </summary>
    Private m_ModbusReadWasDeviceException As Boolean
    Private m_ModbusReadWasAddressError As Boolean

    ''' <summary>
    ''' Received CAN bytes build up in a List(Of Byte). Messages kept for mapping are held by String
    ''' key in the dictionary.
    ''' </summary>
    Private m_CurrentCANBusReceiveList As List(Of Byte) '//For CAN bus
    Private m_CANBusReceivedMessages As Dictionary(Of String, Object) '// to hold data for mapping

    ' These are for TCP/IP channel mapping
    Private m_PreviousMQTT As Boolean
    ''' <summary>
    ''' Remembers the previous MQTT, Kafka, Snowflake, AWS and OPC UA state, so a change can be
    ''' detected between passes.
    ''' </summary>
    Private m_PreviousKafka As Boolean
    Private m_PreviousSnowflake As Boolean
    Private m_LastSentSnowflakeTagCount As Integer
    Private m_PreviousAWS As Boolean
    Private m_PreviousOPCUA As Boolean

    ''' <summary>
    ''' Paired with m_SyncLockForUDIDriverProperties, an Object usable as a SyncLock target.
    ''' SyncLock on Nothing throws ArgumentNullException, so that Object must be assigned first.
    ''' </summary>
    Private m_UDIDriverProperties As List(Of BrateRa.ClassProperty)
    Private m_SyncLockForUDIDriverProperties As Object

    'For publish
    Private m_TagsMonitoredToPublish As Dictionary(Of String, Object)
    ''' <summary>
    ''' Maps each tag to one publish id, while m_PublishExtraTagIds holds any further ids per tag as
    ''' a list.
    ''' </summary>
    Private m_PublishTagIds As Dictionary(Of String, String)
    Private m_PublishExtraTagIds As Dictionary(Of String, List(Of String))
    Private m_PublishDistinctTags As ClassTagNamesWithAlias()
    ''' <summary>
    ''' Publish data flows through two ConcurrentQueues, one of Object() and one of
    ''' ClassClientTagData. The hold dictionaries beside them are not thread-safe.
    ''' </summary>
    Private m_PublishDataQueue As System.Collections.Concurrent.ConcurrentQueue(Of Object())
    Private m_HoldPublishTagValues As Dictionary(Of String, Object)
    Private m_HoldTagsForPeriod As Dictionary(Of String, Object)
    Private m_PublishTagValuesQueue As System.Collections.Concurrent.ConcurrentQueue(Of ClassClientTagData)
    Private m_PublishTagValuesNewLastestValues As Dictionary(Of String, Object)

    ''' <summary>
    ''' A Date cannot be Nothing, so this flag records whether m_LastPublishDateTime holds a real
    ''' time or still its default.
    ''' </summary>
    Private m_LastPublishDateTimeIsSet As Boolean
    Private m_LastPublishDateTime As Date

    ''' <summary>
    ''' The previous trigger value is an Object, so comparing it with the current value needs care
    ''' with types and Nothing.
    ''' </summary>
    Private m_PreviousEventDrivenTagValue As Object
    Private m_PreviouslyOff As Boolean
    Private m_NeedsPublish As Boolean
    Private m_PublishEventTimestamp As Date
    ''' <summary>
    ''' Stored as an Integer day, so a time-of-day publish can be limited to once per day.
    ''' </summary>
    Private m_LastDayExecuted As Integer
    Private m_PublishTriggerTimestamp As Date

    Private m_FakeModbusComm As Boolean

    Private m_AzureIoT_45 As ClassAzureIoT_45 '10/28/2024
    ''' <summary>
    ''' A ConcurrentQueue of List(Of Object). Each entry groups several values for an Azure write.
    ''' </summary>
    Private m_AzureWriteValuesQueue As System.Collections.Concurrent.ConcurrentQueue(Of List(Of Object))

    Private m_OPCSystemsClassDriver_EnableByTagXXXXXXX_Added As Boolean

    ' MQTT variables
    Private m_MQTTChannel As ClassMQTTChannel_45

    ' Driver scope variables
    Private m_KafkaTagIdMappingCheckedFormat As ClassOASProperties.KafkaOutputFormats '// Avro format property change this value to false so it will  get checked
    ''' <summary>
    ''' The format and the JSON last checked for Kafka tag-id mapping are kept, so a later change to
    ''' either can call for a new check.
    ''' </summary>
    Private m_KafkaTagIdMappingCheckedJson As String
    Private m_KafkaTagIdMappingIsUsed As Boolean
    Private m_KafkaTopicMappingIsUsed As Boolean
    Private m_KafkaTagIdMappingIsChecked As Boolean

    '// oBIX
    Private m_oBIX_LobbyUrl As String
    ''' <summary>
    ''' The oBIX lobby URL and its failover copy are the entry points for the primary and standby
    ''' servers.
    ''' </summary>
    Private m_Failover_oBIX_LobbyUrl As String

    Private m_oBIX_Version As ClassOASProperties.oBIXVersions
    Private m_oBIX_Binding As ClassOASProperties.oBIXBindings
    Private m_oBIX_Encoding As ClassOASProperties.oBIXEncodings
    Private m_oBIX_ReadMode As ClassOASProperties.oBIXReadModes

    ''' <summary>
    ''' The watch lease and the items-per-request limit are Integers, 0 until assigned.
    ''' </summary>
    Private m_oBIX_WatchLease As Integer
    Private m_oBIX_MaxItemsPerRequest As Integer

    ' oBIX Alarm settings
    Private m_oBIX_ImportAlarms As Boolean
    Private m_oBIX_AlarmSubjectHref As String
    Private m_oBIX_AlarmType As ClassOASProperties.AEAlarmTypes
    Private m_oBIX_AlarmGroupSource As ClassOASProperties.oBIXAlarmGroupSources '10.0.4675
    ''' <summary>
    ''' Declares two Strings on one line, and the line below pairs a String with an Integer default
    ''' priority.
    ''' </summary>
    Private m_oBIX_AlarmGroup As String, m_oBIX_AlarmGroupChild As String
    Private m_oBIX_AlarmPriorityChild As String, m_oBIX_AlarmDefaultPriority As Integer
    Private m_oBIX_AlarmAckRemote As Boolean

    '//  License seat validation + enforcement
    Private m_oBIX_LicenseGate As ZalreZo.oBIXDriver.ObixLicenseGate

    '/// oBIX Variables
    Private m_oBIX_RoutedLicensed As Boolean
    Private m_oBIX_Tags As List(Of ClassDriverInterfaceTagAndDelegate)
    ''' <summary>
    ''' 5,000 ms, which is five seconds.
    ''' </summary>
    Private Const oBIX_ShutdownWaitMs As Integer = 5000

    ''' <summary>
    ''' Friend, so other code in the assembly can match against this exact String.
    ''' </summary>
    Friend Const oBIX_InterfaceChanged As String = "Driver Interface Changed"

    ' oBIX session state
    Private ReadOnly m_oBIX_ClientLock As Object
    ''' <summary>
    ''' ReadOnly with no initializer, so only a constructor of this class can assign these lock
    ''' objects. Until then they are Nothing and cannot be used with SyncLock.
    ''' </summary>
    Private ReadOnly m_oBIX_WriteCountLock As Object

    'Use extracted counter and write log models/services ---
    Private ReadOnly m_oBIX_Counters As ZalreZo.oBIXDriver.ObixDriverCounters
    ''' <summary>
    ''' The counters and write log are ReadOnly, so their references are fixed after construction
    ''' even though their contents can change.
    ''' </summary>
    Private ReadOnly m_oBIX_WriteLog As ZalreZo.oBIXDriver.ObixWriteLog
    Private m_oBIX_Client As ZalreZo.oBIXDriver.ObixClientSession
    ''' <summary>
    ''' m_oBIX_HadClient, m_oBIX_ShutDown and m_oBIX_TagsChanged are plain Booleans kept beside the
    ''' session object.
    ''' </summary>
    Private m_oBIX_HadClient As Boolean
    Private m_oBIX_ShutDown As Boolean
    Private m_oBIX_TagsChanged As Boolean
    ''' <summary>
    ''' Compared with =, a value of Nothing yields Nothing, which an If treats as False. Testing
    ''' HasValue is the way to tell unknown apart from a real False.
    ''' </summary>
    Private m_oBIX_Comm As Boolean?         ' comm bit state (Nothing = unknown)

    ' Alarm state
    Private m_oBIX_AlarmTracker As ZalreZo.oBIXDriver.ObixAlarmTracker
    ''' <summary>
    ''' The tracker, the queue and the Friend queue engine hold alarm state across passes.
    ''' </summary>
    Private m_oBIX_AlarmQueue As ZalreZo.oBIXDriver.ObixAlarmQueue
    Friend m_oBIX_AlarmQueueEngine As ZalreZo.oBIXDriver.ObixAlarmQueueEngine
    ' Session factory  creates HTTP or WebSocket sessions polymorphically ---
    Friend m_oBIX_SessionFactory As Func(Of ZalreZo.oBIXDriver.ObixSessionSettings, ZalreZo.oBIXDriver.ObixHttpSession)
    ''' <summary>
    ''' Friend delegates, so other code in the assembly can swap how HTTP and WebSocket sessions are
    ''' created from the same settings.
    ''' </summary>
    Friend m_oBIX_WsFactory As Func(Of ZalreZo.oBIXDriver.ObixSessionSettings, ZalreZo.oBIXDriver.ObixWsSession)

    '// Publish Topic tree
    Private m_PublishTopicState As PublishTopicState
    Private m_PublishTopicPreviewOptions As SchemaMessageOptions
    ''' <summary>
    ''' The refresh period for the publish topic tree, 60 seconds.
    ''' </summary>
    Private Const PublishTopicRefreshSeconds As Integer = 60

    ''' <summary>
    ''' Maps each tag name to an Integer position.
    ''' </summary>
    Private m_PublishTagPositions As Dictionary(Of String, Integer)

    Private m_SchemaFormatterOnly As Boolean
    Private m_SchemaPreviewNotes As List(Of String) '// preview messages for schema issues

    ''' <summary>
    ''' A ReadOnly HashSet, so each distinct problem String is stored once. MaxSchemaProblemsLogged
    ''' of 200 is the matching limit, and the set itself has no size cap.
    ''' </summary>
    Private ReadOnly m_SchemaProblemsLogged As HashSet(Of String)
    Private Const MaxSchemaProblemsLogged As Integer = 200
    ''' <summary>
    ''' Holds the Snowflake map as a String, so it can be compared with the current
    ''' m_Snowflake_ColumnMap.
    ''' </summary>
    Private m_SnowflakeReportedMap As String

End Class
