' Supplies the fixed lists of names used for driver interface configuration: the parameter keys,
' the selectable data sources and the driver types. It also answers client requests for the names
' and types of the driver interfaces currently loaded. A names-and-types request first passes two
' permission checks in SecureGetDriverInterfaceNamesAndTypes, then either runs at once or is
' posted to DriverInterfaceManager's config queue under a fresh GUID request id and awaited with a
' timeout. The work itself is done by the methods ending in Process; the names-and-types one
' copies the live interface collection under its lock, and both sort their output. Failures come
' back as a two-element array whose first entry is "Error", or as a Strings_2_Result carrying
' ErrorString when the caller asked for protobuf.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Threading
Imports BrateRa
Imports BrilaRel

Partial Friend Class OASDrivers

    ''' <summary>
    ''' Set when GetAvailableDataSources catches an exception and logs it with a stack frame. The
    ''' next call that gets through its Try clears the flag and writes one follow-up system-error
    ''' entry, so the recovery is logged once rather than on every call.
    ''' </summary>
    Private Shared m_SystemErrorGetNames As Boolean

#Region "Driver Management Functions"

    ''' <summary>
    ''' Builds a new list on each call and returns it as an array in exactly the order of the Add
    ''' calls below. Nothing here sorts the keys or removes duplicates. Appending a new key at the
    ''' end leaves every existing key at its current index, while inserting one in the middle moves
    ''' every later key up by one.
    ''' </summary>
    Friend Shared Function GetDriverInterface_ParameterType_Strings() As String()
        Dim paramTypes As New List(Of String)

        paramTypes.Add("Name")
        paramTypes.Add("Driver")
        paramTypes.Add("Connection")
        paramTypes.Add("Simulation")
        paramTypes.Add("IPAddress")
        paramTypes.Add("TCPPortNumber")
        paramTypes.Add("SerialPortNumber")
        paramTypes.Add("SerialType")
        paramTypes.Add("BaudRate")
        paramTypes.Add("DataBits")
        paramTypes.Add("Parity")
        paramTypes.Add("StopBits")
        paramTypes.Add("NumberOfRetries")
        paramTypes.Add("NumberOfBadMessagesToOffline")
        paramTypes.Add("CheckToReturnToOnlineRate")
        paramTypes.Add("ABLogixProcessorType")
        paramTypes.Add("ABClassicProcessorType")
        paramTypes.Add("Backplane")
        paramTypes.Add("Slot")
        paramTypes.Add("Simulate")
        paramTypes.Add("Gateway")
        paramTypes.Add("ABDriver")
        paramTypes.Add("TransactionTimeout")
        paramTypes.Add("ConnectionTimeout")
        paramTypes.Add("AB_CSP_TCPPortNumber")
        paramTypes.Add("AB_EIP_TCPPortNumber")
        paramTypes.Add("ModbusEthernetType")
        paramTypes.Add("SiemensProcessorType")
        paramTypes.Add("SiemensRack")
        paramTypes.Add("SiemensSlot")
        paramTypes.Add("ChannelsPerDriverInterface")
        paramTypes.Add("SSL")
        paramTypes.Add("UserName")
        paramTypes.Add("Password")
        paramTypes.Add("LastWill")
        paramTypes.Add("KeepAliveTime")
        paramTypes.Add("ReconnectTime")
        paramTypes.Add("AzureIoTDeviceID")
        paramTypes.Add("AzureIoTConnectionString")
        paramTypes.Add("AzureIoTHubURL")
        paramTypes.Add("AzureIoTTransport")
        paramTypes.Add("CertificateFilePath")
        paramTypes.Add("PrivateKeyFilePath")
        paramTypes.Add("IoTEndPoint")
        paramTypes.Add("AWSBrokerPort")
        paramTypes.Add("RTSEnable")
        paramTypes.Add("Timeout")
        paramTypes.Add("OPCUAServer")
        paramTypes.Add("OPCUADomainNameSecurityOverride")
        paramTypes.Add("OPCUAUseSecurity")
        paramTypes.Add("ClientID")
        paramTypes.Add("AzureIoTGatewayHostName")
        paramTypes.Add("OPCUAUseUsername")
        paramTypes.Add("OPCUAUsername")
        paramTypes.Add("OPCUAPassword")
        paramTypes.Add("ModbusType")
        paramTypes.Add("ModbusSlaveDeviceAddress")
        paramTypes.Add("SiemensLinkType")
        paramTypes.Add("UDIProperties")
        paramTypes.Add("MachineName")
        paramTypes.Add("MQTTBufferTimeout")
        paramTypes.Add("MQTTMaxBufferMessages")
        paramTypes.Add("NumberOfRetriesOnSocketFailure")
        paramTypes.Add("ModbusDelayBetweenPackets")
        paramTypes.Add("OPCUAEndPoint")
        paramTypes.Add("AllowInvalidCertificate")
        paramTypes.Add("MTConnect_Enable")
        paramTypes.Add("MTConnect_AddTagsAutomatically")
        paramTypes.Add("MTConnect_SchemaUrl")
        paramTypes.Add("MTConnect_DeviceUrl")
        paramTypes.Add("MTConnect_LiveDataUrl")
        paramTypes.Add("MQTTPort")
        paramTypes.Add("OPTOPort")
        paramTypes.Add("OPCUAWatchdogTimeout")
        paramTypes.Add("OPCUASessionTimeout")
        paramTypes.Add("OPCUAWatchdogCycleTime")
        paramTypes.Add("OPCUAReconnectDelay")
        paramTypes.Add("OPCUAReconnectTimeout")
        paramTypes.Add("EnableSingleWrite")
        paramTypes.Add("SerialPortName")
        paramTypes.Add("EnableFailover")
        ' Keys with a Failover_ prefix (and, further down, Kafka_Failover_ and
        ' Snowflake_Failover_) repeat the name of a primary key. Each one is a separate string in
        ' this list, and nothing here links a pair, so a new primary key gets no failover partner
        ' unless that partner is added as well.
        paramTypes.Add("Failover_SerialPortNumber")
        paramTypes.Add("Failover_SerialPortName")
        paramTypes.Add("Failover_BaudRate")
        paramTypes.Add("Failover_Parity")
        paramTypes.Add("Failover_DataBits")
        paramTypes.Add("Failover_StopBits")
        paramTypes.Add("Failover_RTSEnable")
        paramTypes.Add("Failover_IPAddress")
        paramTypes.Add("Failover_AWSBrokerPort")
        paramTypes.Add("Failover_TCPPortNumber")
        paramTypes.Add("Failover_MQTTPort")
        paramTypes.Add("Failover_OPTOPort")
        paramTypes.Add("Failover_AB_CSP_TCPPortNumber")
        paramTypes.Add("Failover_AB_EIP_TCPPortNumber")
        paramTypes.Add("Failover_Backplane")
        paramTypes.Add("Failover_Slot")
        paramTypes.Add("Failover_SiemensRack")
        paramTypes.Add("Failover_SiemensSlot")
        paramTypes.Add("Failover_AzureIoTDeviceID")
        paramTypes.Add("Failover_AzureIoTConnectionString")
        paramTypes.Add("Failover_AzureIoTHubURL")
        paramTypes.Add("Failover_AzureIoTTransport")
        paramTypes.Add("Failover_AzureIoTGatewayHostName")
        paramTypes.Add("Failover_IoTEndPoint")
        paramTypes.Add("Failover_OPCUAServer")
        paramTypes.Add("Failover_OPCUAEndPoint")
        paramTypes.Add("Failover_OPCUAUseUsername")
        paramTypes.Add("Failover_OPCUAUsername")
        paramTypes.Add("Failover_OPCUAPassword")
        paramTypes.Add("Failover_OPCUAUseSecurity")
        paramTypes.Add("Failover_MTConnect_LiveDataUrl")
        paramTypes.Add("Failover_UserName")
        paramTypes.Add("Failover_Password")
        paramTypes.Add("Failover_CertificateFilePath")
        paramTypes.Add("Failover_PrivateKeyFilePath")
        paramTypes.Add("Interval")
        paramTypes.Add("OPCUADefaultNamespaceIndex")
        paramTypes.Add("EnableStoreAndForward")
        paramTypes.Add("CreateCertificate")
        paramTypes.Add("PFXCertificateFilePath")
        paramTypes.Add("Failover_CreateCertificate")
        paramTypes.Add("Failover_PFXCertificateFilePath")
        paramTypes.Add("WriteLatestValueOnly")
        paramTypes.Add("ReadAfterWrite")
        paramTypes.Add("SingleWrite")
        paramTypes.Add("Publish_Selected_Tags")
        paramTypes.Add("Tags_To_Publish")
        paramTypes.Add("Publish_Tag_Id")
        paramTypes.Add("Publish_Value_Id")
        paramTypes.Add("Publish_Include_Quality")
        paramTypes.Add("Publish_Quality_Id")
        paramTypes.Add("Publish_Include_Timestamp")
        paramTypes.Add("Publish_Timestamp_Id")
        paramTypes.Add("Publish_Timestamp_Format")
        paramTypes.Add("Publish_Interval")
        paramTypes.Add("Publish_Latest_Value_Only")
        paramTypes.Add("Publish_All_Tags_As_One_Topic")
        paramTypes.Add("Publish_Topic_ID")
        paramTypes.Add("Include_All_Tags_Each_Publish")
        paramTypes.Add("Publish_Timestamp_Type")
        paramTypes.Add("Publish_Type")
        paramTypes.Add("Publish_Trigger_Tag")
        paramTypes.Add("Publish_Digital_Trigger_Type")
        paramTypes.Add("Publish_Time_of_Day")
        paramTypes.Add("OPCUAOperationTimeout")
        paramTypes.Add("OPCUAPublishTimeout")
        paramTypes.Add("OPCUASecureChannelTimeout")
        paramTypes.Add("OPCUAMaxKeepAliveTime")
        paramTypes.Add("OPCUALifetime")
        paramTypes.Add("OPCUAMaxNotificationsPerPublish")
        paramTypes.Add("OPCUAPriority")
        paramTypes.Add("Kafka_BootstrapServers")
        paramTypes.Add("Kafka_SecurityProtocol")
        paramTypes.Add("Kafka_SaslMechanism")
        paramTypes.Add("Kafka_SaslUsername")
        paramTypes.Add("Kafka_SaslPassword")
        paramTypes.Add("Kafka_SslCaLocation")
        paramTypes.Add("Kafka_SslCaPem")
        paramTypes.Add("Kafka_Acks")
        paramTypes.Add("Kafka_BatchNumMessages")
        paramTypes.Add("Kafka_BatchSize")
        paramTypes.Add("Kafka_ClientId")
        paramTypes.Add("Kafka_CompressionType")
        paramTypes.Add("Kafka_LingerMs")
        paramTypes.Add("Kafka_MaxInFlight")
        paramTypes.Add("Kafka_MessageMaxBytes")
        paramTypes.Add("Kafka_MessageTimeoutMs")
        paramTypes.Add("Kafka_QueueBufferingMaxKbytes")
        paramTypes.Add("Kafka_QueueBufferingMaxMessages")
        paramTypes.Add("Kafka_RequestTimeoutMs")
        paramTypes.Add("Kafka_SocketConnectionSetupTimeoutMs")
        paramTypes.Add("Kafka_SocketKeepaliveEnable")
        paramTypes.Add("Kafka_SocketTimeoutMs")
        paramTypes.Add("Kafka_SslCertificateLocation")
        paramTypes.Add("Kafka_SslCertificatePem")
        paramTypes.Add("Kafka_SslKeyLocation")
        paramTypes.Add("Kafka_SslKeyPassword")
        paramTypes.Add("Kafka_SslKeyPem")
        paramTypes.Add("Kafka_SslKeystoreLocation")
        paramTypes.Add("Kafka_SslKeystorePassword")
        paramTypes.Add("Kafka_TransactionTimeoutMs")
        paramTypes.Add("Kafka_Failover_BootstrapServers")
        paramTypes.Add("Kafka_Failover_SecurityProtocol")
        paramTypes.Add("Kafka_Failover_SaslMechanism")
        paramTypes.Add("Kafka_Failover_SaslUsername")
        paramTypes.Add("Kafka_Failover_SaslPassword")
        paramTypes.Add("Kafka_Failover_SslCaLocation")
        paramTypes.Add("Kafka_Failover_SslCaPem")
        paramTypes.Add("Kafka_Failover_SslCertificateLocation")
        paramTypes.Add("Kafka_Failover_SslCertificatePem")
        paramTypes.Add("Kafka_Failover_SslKeyLocation")
        paramTypes.Add("Kafka_Failover_SslKeyPassword")
        paramTypes.Add("Kafka_Failover_SslKeyPem")
        paramTypes.Add("Kafka_Failover_SslKeystoreLocation")
        paramTypes.Add("Kafka_Failover_SslKeystorePassword")
        paramTypes.Add("Kafka_AutomaticallyCreateTopics")
        paramTypes.Add("Kafka_ReplicationFactor")
        paramTypes.Add("Kafka_NumberPartitions")
        paramTypes.Add("Kafka_EnableSchemaRegistry")
        paramTypes.Add("Kafka_SchemaRegistryUrl")
        paramTypes.Add("Kafka_SchemaRegistryUsername")
        paramTypes.Add("Kafka_SchemaRegistryApiKey")
        paramTypes.Add("Kafka_SchemaSubjectName")
        paramTypes.Add("OutputFormat")
        paramTypes.Add("AvroSchema")
        paramTypes.Add("AvroSchemaMap")
        paramTypes.Add("BatchedMessages")
        paramTypes.Add("MaxTagsPerPublish")
        paramTypes.Add("MQTTProtcolVersion")
        paramTypes.Add("Azure_Type")
        paramTypes.Add("Enable")
        paramTypes.Add("EnableByTag")
        paramTypes.Add("EnableTag")
        paramTypes.Add("GoodQualityWhenDisabled")
        ' The Comm_ keys come in pairs such as Comm_BadCount and Comm_BadCountTag. Each half is
        ' its own Add, so the list holds only the halves written out here and nothing fills in a
        ' missing one.
        paramTypes.Add("Comm_BadCount")
        paramTypes.Add("Comm_BadCountTag")
        paramTypes.Add("Comm_BadReadCount")
        paramTypes.Add("Comm_BadReadCountTag")
        paramTypes.Add("Comm_BadTime")
        paramTypes.Add("Comm_BadTimeTag")
        paramTypes.Add("Comm_BadWriteCount")
        paramTypes.Add("Comm_BadWriteCountTag")
        paramTypes.Add("Comm_GoodCount")
        paramTypes.Add("Comm_GoodCountTag")
        paramTypes.Add("Comm_GoodReadCount")
        paramTypes.Add("Comm_GoodReadCountTag")
        paramTypes.Add("Comm_GoodTime")
        paramTypes.Add("Comm_GoodTimeTag")
        paramTypes.Add("Comm_GoodWriteCount")
        paramTypes.Add("Comm_GoodWriteCountTag")
        paramTypes.Add("Comm_CountReset")
        paramTypes.Add("Comm_CountResetTag")
        paramTypes.Add("Host")
        paramTypes.Add("Failover_Host")
        paramTypes.Add("AddTagsAutomatically")
        paramTypes.Add("SpBFilterGroups")
        paramTypes.Add("SpBFilterEdgeNodes")
        paramTypes.Add("SpBFilterDevices")
        paramTypes.Add("Publish_SpB_Host_Tags")
        paramTypes.Add("Publish_SpB_Group_ID_Filter")
        paramTypes.Add("Publish_SpB_Edge_Node_ID_Filter")
        paramTypes.Add("Publish_SpB_Device_ID_Filter")
        paramTypes.Add("SpBSCADAHostMode")
        paramTypes.Add("SpBSCADAHostID")
        paramTypes.Add("SpBVersion")
        paramTypes.Add("Publish_Payload_Name")
        paramTypes.Add("Publish_Include_Payload_Timestamp")
        paramTypes.Add("Publish_Payload_Timestamp_Id")
        paramTypes.Add("Publish_Payload_Timestamp_Type")
        paramTypes.Add("Publish_Payload_Timestamp_Format")
        paramTypes.Add("Publish_Include_Payload_Id")
        paramTypes.Add("Publish_Payload_Id_Name")
        paramTypes.Add("Publish_Payload_Id")
        paramTypes.Add("Publish_Values_Id")
        paramTypes.Add("SpBReorderTimeout")
        paramTypes.Add("SpBMode")
        paramTypes.Add("PFXCertificatePassword")
        paramTypes.Add("Failover_PFXCertificatePassword")
        paramTypes.Add("Publish_On_Startup")
        paramTypes.Add("EnableMultipleWrite")
        paramTypes.Add("Schema_Type")
        paramTypes.Add("AzureEventHubHost")
        paramTypes.Add("AzureTenantId")
        paramTypes.Add("AzureClientId")
        paramTypes.Add("AzureClientSecret")
        paramTypes.Add("AzureSchemaGroup")
        paramTypes.Add("AzureSchemaGUID")
        paramTypes.Add("Failover_AzureEventHubHost")
        paramTypes.Add("Failover_AzureTenantId")
        paramTypes.Add("Failover_AzureClientId")
        paramTypes.Add("Failover_AzureClientSecret")
        paramTypes.Add("Failover_AzureSchemaGroup")
        paramTypes.Add("Failover_AzureSchemaGUID")
        paramTypes.Add("DBProvider")
        paramTypes.Add("DBServerName")
        paramTypes.Add("UseTagValueForDBServerName")
        paramTypes.Add("TagForDBServerName")
        paramTypes.Add("DBEnableSSL")
        paramTypes.Add("DBSSLCertificate")
        paramTypes.Add("DBSSLKey")
        paramTypes.Add("MySQLSSLMode")
        paramTypes.Add("CassandraPort")
        paramTypes.Add("PostgreSQLPort")
        paramTypes.Add("SQLServerPort")
        paramTypes.Add("OraclePort")
        paramTypes.Add("mySQLPort")
        paramTypes.Add("MariaDBPort")
        paramTypes.Add("OracleUseTNSNamesFile")
        paramTypes.Add("OracleTNSNamesFolder")
        paramTypes.Add("DatabaseName")
        paramTypes.Add("UseTagValueForDatabaseName")
        paramTypes.Add("TagForDatabaseName")
        paramTypes.Add("UseWinNTAuthentication")
        paramTypes.Add("DBUserName")
        paramTypes.Add("DBPassword")
        paramTypes.Add("TrustServerCertificate")
        paramTypes.Add("DBConnectTimeout")
        paramTypes.Add("DBReconnectTime")
        paramTypes.Add("DBTimeout")
        paramTypes.Add("DisableWritingNullValues")
        paramTypes.Add("AllowWrites")
        paramTypes.Add("RetainMessages")
        paramTypes.Add("AzurePartitionKey")
        paramTypes.Add("Failover_AzurePartitionKey")
        paramTypes.Add("ServerCertificateFilePath")
        paramTypes.Add("ServerPFXCertificateFilePath")
        paramTypes.Add("ServerPFXCertificatePassword")
        paramTypes.Add("Failover_ServerCertificateFilePath")
        paramTypes.Add("Failover_ServerPFXCertificateFilePath")
        paramTypes.Add("Failover_ServerPFXCertificatePassword")
        paramTypes.Add("OPCUADisableEndpointValidation")
        paramTypes.Add("SessionExpiryInterval")
        paramTypes.Add("OPCUAAuthenticationType")
        paramTypes.Add("OPCUAPFXCertificateFilePath")
        paramTypes.Add("OPCUAPFXCertificatePassword")
        paramTypes.Add("Failover_OPCUAAuthenticationType")
        paramTypes.Add("Failover_OPCUAPFXCertificateFilePath")
        paramTypes.Add("Failover_OPCUAPFXCertificatePassword")
        paramTypes.Add("OfflineOnError")
        paramTypes.Add("Include_Tags_For_Period")
        paramTypes.Add("Include_Tags_Time")
        paramTypes.Add("LastInFirstOut")
        paramTypes.Add("DisableNagle")
        paramTypes.Add("Override_Value_When_Bad_Type")
        paramTypes.Add("Value_When_Bad")
        paramTypes.Add("Override_Value_Hold_Time")
        ' SparkplugB Host/Scada Subscribe options
        paramTypes.Add("SpBSubscribe")
        paramTypes.Add("SpBExcludeMetrics")
        ' MQTT Enhanced Output Options
        paramTypes.Add("Publish_Include_Payload_Timestamp_In_Each_Value")
        paramTypes.Add("Publish_Include_Topic_Id")
        ' TLS Version
        paramTypes.Add("TLSVersion")
        paramTypes.Add("Publish_Boolean_As_Number")
        paramTypes.Add("Comm_Bad")
        paramTypes.Add("Comm_BadTag")
        paramTypes.Add("Comm_Good")
        paramTypes.Add("Comm_GoodTag")
        paramTypes.Add("Comm_Buffering")
        paramTypes.Add("Comm_BufferingTag")
        ' Snowflake output
        paramTypes.Add("Snowflake_TransportType")
        paramTypes.Add("Snowflake_AccountIdentifier")
        paramTypes.Add("Snowflake_AccountHostOverride")
        paramTypes.Add("Snowflake_User")
        paramTypes.Add("Snowflake_AuthType")
        paramTypes.Add("Snowflake_PrivateKeyPem")
        paramTypes.Add("Snowflake_PrivateKeyPath")
        paramTypes.Add("Snowflake_PrivateKeyPassphrase")
        paramTypes.Add("Snowflake_ProgrammaticAccessToken")
        paramTypes.Add("Snowflake_IngestHostOverride")
        paramTypes.Add("Snowflake_Database")
        paramTypes.Add("Snowflake_SchemaName")
        paramTypes.Add("Snowflake_Table")
        paramTypes.Add("Snowflake_Pipe")
        paramTypes.Add("Snowflake_ChannelName")
        paramTypes.Add("Snowflake_CreateTableIfMissing")
        paramTypes.Add("Snowflake_FailOnUncommittedRows")
        paramTypes.Add("Snowflake_ColumnMap")
        paramTypes.Add("Snowflake_MaxRequestBytes")
        paramTypes.Add("Snowflake_MaxLatencyMs")
        paramTypes.Add("Snowflake_Compression")
        paramTypes.Add("Snowflake_RequestTimeoutMs")
        paramTypes.Add("Snowflake_MaxRetries")
        paramTypes.Add("Snowflake_RetryBackoffMs")
        paramTypes.Add("Snowflake_EnableValidation")
        paramTypes.Add("Snowflake_ValidationInterval")
        paramTypes.Add("Snowflake_ValidationErrorAction")
        ' The Snowflake_Validation_ keys follow the same name/name-plus-Tag pairing as the Comm_
        ' keys, again as independent entries.
        paramTypes.Add("Snowflake_Validation_RowsInserted")
        paramTypes.Add("Snowflake_Validation_RowsInsertedTag")
        paramTypes.Add("Snowflake_Validation_RowsErrorCount")
        paramTypes.Add("Snowflake_Validation_RowsErrorCountTag")
        paramTypes.Add("Snowflake_Validation_LastErrorMessage")
        paramTypes.Add("Snowflake_Validation_LastErrorMessageTag")
        paramTypes.Add("Snowflake_Validation_LatencyMs")
        paramTypes.Add("Snowflake_Validation_LatencyMsTag")
        paramTypes.Add("Snowflake_Validation_LastCommittedOffset")
        paramTypes.Add("Snowflake_Validation_LastCommittedOffsetTag")
        paramTypes.Add("Snowflake_Failover_AccountIdentifier")
        paramTypes.Add("Snowflake_Failover_AccountHostOverride")
        paramTypes.Add("Snowflake_Failover_User")
        paramTypes.Add("Snowflake_Failover_PrivateKeyPem")
        paramTypes.Add("Snowflake_Failover_PrivateKeyPath")
        paramTypes.Add("Snowflake_Failover_PrivateKeyPassphrase")
        paramTypes.Add("Snowflake_Failover_ProgrammaticAccessToken")
        paramTypes.Add("Snowflake_Failover_Database")
        paramTypes.Add("Snowflake_Failover_SchemaName")
        paramTypes.Add("Snowflake_Failover_Table")
        paramTypes.Add("Snowflake_Failover_Pipe")
        ' Kafka Schema Registry failover parameters
        paramTypes.Add("Kafka_Failover_SchemaRegistryUrl")
        paramTypes.Add("Kafka_Failover_SchemaRegistryUsername")
        paramTypes.Add("Kafka_Failover_SchemaRegistryApiKey")
        paramTypes.Add("Kafka_ForceAvroBinary")
        paramTypes.Add("MonitorFailover")
        paramTypes.Add("FailoverStateTag")
        ' SNMP parameters
        paramTypes.Add("SNMP_Port")
        paramTypes.Add("SNMP_Version")
        paramTypes.Add("SNMP_ReadCommunity")
        paramTypes.Add("SNMP_WriteCommunity")
        paramTypes.Add("SNMP_V3User")
        paramTypes.Add("SNMP_V3AuthProtocol")
        paramTypes.Add("SNMP_V3AuthPassword")
        paramTypes.Add("SNMP_V3PrivProtocol")
        paramTypes.Add("SNMP_V3PrivPassword")
        paramTypes.Add("SNMP_V3ContextName")
        paramTypes.Add("SNMP_MaxOidsPerRequest")
        paramTypes.Add("SNMP_MaxRepetitions")
        paramTypes.Add("SNMP_Timeout")
        paramTypes.Add("SNMP_ReceiveTraps")
        paramTypes.Add("SNMP_TrapPort")
        ' MongoDB parameter
        paramTypes.Add("MongoDBPort")
        ' Influx parameters
        paramTypes.Add("InfluxDBPort")
        paramTypes.Add("InfluxDBVersion")
        paramTypes.Add("InfluxDBUrl")
        paramTypes.Add("InfluxDBBucket")
        paramTypes.Add("InfluxDBOrg")
        paramTypes.Add("InfluxDBToken")
        paramTypes.Add("Url")
        paramTypes.Add("SecretKey")
        paramTypes.Add("AmazonRegion")
        paramTypes.Add("Cluster")
        paramTypes.Add("AccessKey")
        paramTypes.Add("RedshiftPort")

        paramTypes.Add("ForceFailoverByTag")
        paramTypes.Add("ForceFailoverTag")

        ' oBIX parameters
        paramTypes.Add("oBIX_LobbyUrl")
        paramTypes.Add("Failover_oBIX_LobbyUrl")
        paramTypes.Add("oBIX_Version")
        paramTypes.Add("oBIX_Binding")
        paramTypes.Add("oBIX_Encoding")
        paramTypes.Add("oBIX_ReadMode")
        paramTypes.Add("oBIX_WatchLease")
        paramTypes.Add("oBIX_MaxItemsPerRequest")
        paramTypes.Add("oBIX_ImportAlarms")
        paramTypes.Add("oBIX_AlarmSubjectHref")
        paramTypes.Add("oBIX_AlarmType")
        paramTypes.Add("oBIX_AlarmGroupSource")
        ' oBIX alarm import options
        paramTypes.Add("oBIX_AlarmGroup")
        paramTypes.Add("oBIX_AlarmGroupChild")
        paramTypes.Add("oBIX_AlarmPriorityChild")
        paramTypes.Add("oBIX_AlarmDefaultPriority")
        paramTypes.Add("oBIX_AlarmAckRemote")

        ' BACnet parameters
        paramTypes.Add("BACnet_LocalAddress")
        paramTypes.Add("BACnet_LocalPort")
        paramTypes.Add("BACnet_UseBBMD")
        paramTypes.Add("BACnet_BBMDAddress")
        paramTypes.Add("BACnet_BBMDTimeToLive")
        paramTypes.Add("BACnet_DiscoveryCacheLifetime")
        paramTypes.Add("BACnet_EnableCOV")
        paramTypes.Add("BACnet_COVLifetime")
        paramTypes.Add("BACnet_MaxObjectsPerRead")

        ' ToArray copies the list into a new array, so each caller gets its own array, and
        ' changing it has no effect on later calls.
        Return paramTypes.ToArray
    End Function

    ''' <summary>
    ''' This function returns the list of available data sources.
    ''' </summary>
    ''' <returns>Returns a string array containing input types.</returns>
    Friend Shared Function GetAvailableDataSources() As String()
        ' "Value" comes first, and the rest follow in the order written here. Unlike
        ' localGetDriverInterfaceTypesProcess, this list is never sorted in code, so a new source
        ' appears exactly where its Add is placed.
        Dim BIDataSources As New List(Of String)

        BIDataSources.Add("Value")
        BIDataSources.Add("AB Classic")
        BIDataSources.Add("AB Logix")
        BIDataSources.Add("AB Smart")
        BIDataSources.Add("AWS IoT Gateway")
        BIDataSources.Add("Azure IoT")
        BIDataSources.Add("BACnet")
        BIDataSources.Add("Calculation")
        BIDataSources.Add("CANBus")
        BIDataSources.Add("Database")
        BIDataSources.Add("File")
        BIDataSources.Add("GPIO")
        BIDataSources.Add("JSON")
        BIDataSources.Add("Kafka")
        BIDataSources.Add("Modbus")
        BIDataSources.Add("MQTT")
        BIDataSources.Add("MTConnect")
        BIDataSources.Add("oBIX")
        BIDataSources.Add("OPC")
        BIDataSources.Add("OPC UA")
        BIDataSources.Add("Siemens")
        BIDataSources.Add("Simulation")
        BIDataSources.Add("SNMP")
        BIDataSources.Add("Sparkplug B")
        BIDataSources.Add("Tag")
        BIDataSources.Add("Time")
        BIDataSources.Add("UDP Client Tag")

        ' The list is already complete before this block, so it is returned whether or not the
        ' logging below throws. Only m_SystemErrorGetNames is affected by the outcome.
        Try
            ' Clear the last system error so we get it on the next one.
            If m_SystemErrorGetNames Then
                ' The flag is cleared before the log call. If LogSystemError throws, the Catch
                ' sets it again, and the follow-up entry is retried on the next call.
                m_SystemErrorGetNames = False
                Call OASLogs.LogSystemError(0, False, "Drivers", "Names", "Get Driver Names", 1, "Driver Types Returned", False, False, "")
            End If
        Catch ex As Exception
            m_SystemErrorGetNames = True
            ' Uses the same "Drivers", "Names" and "Get Driver Names" strings as the follow-up
            ' call above, so the failure entry and the later recovery entry carry matching
            ' identifiers. The exception message is appended to a fixed prefix.
            Call OASLogs.LogSystemErrorWithStack(0, True, "Drivers", "Names", "Get Driver Names", 1, "Getting Driver Types Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try

        Return BIDataSources.ToArray
    End Function

#End Region 'Driver Management Functions

#Region "Driver Interface Functions"

    ''' <summary>
    ''' Runs the same check as ValidateUserWithMessage but throws away the reason text, for callers
    ''' that only need pass or fail. The trailing False is passed unchanged to ValidUserID in both
    ''' wrappers.
    ''' </summary>
    Private Shared Function ValidateUser(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Permission As String) As Boolean
        Dim errMessage As String = ""
        Return OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, Permission, errMessage, False)
    End Function

    ''' <summary>
    ''' Returns ValidUserID's result and hands its reason text back through errMessage. A caller can
    ''' append that text to whatever error it reports.
    ''' </summary>
    Private Shared Function ValidateUserWithMessage(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Permission As String, ByRef errMessage As String) As Boolean
        Return OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, Permission, errMessage, False)
    End Function

    ''' <summary>
    ''' Writes one line to each log that is enabled. The two flags are checked independently, so one
    ''' change can land in both logs, one of them or neither. adding True gives "added" and False
    ''' gives "updated"; for example, driver "Line1" updated by user "admin" yields "Driver
    ''' Inteface: Line1 updated by User: admin".
    ''' </summary>
    Private Shared Sub LogDriverAction(ByVal driverName As String, ByVal userName As String, ByVal adding As Boolean)
        Dim addMessage As String = If(adding, "added", "updated")

        If OASLogs.m_LogTransactionsConfig = True Then
            Call OASLogs.LogTransaction("Driver Inteface: " & driverName & " " & addMessage & " by User: " & userName)
        End If

        If OASLogs.OPCUATracking = True Then
            Call OASLogs.LogCustomString("OPCUATracking", "Driver Inteface: " & driverName & " " & addMessage & " by User: " & userName)
        End If
    End Sub

    ''' <summary>
    ''' Client entry point. The user needs both the GetDriverNames and GetDriverParameter
    ''' permissions, checked in that order, so a user lacking both sees only the driver-names
    ''' message. UseProtobuf chooses the result shape on every path: a Strings_2_Result, or an array
    ''' whose first entry is "Success" or "Error". Version and CallDirectly are passed through
    ''' untouched.
    ''' </summary>
    Friend Shared Function SecureGetDriverInterfaceNamesAndTypes(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Version As Integer, ByVal CallDirectly As Boolean, ByVal UseProtobuf As Boolean) As Object
        ' Two slots, a status word and then a message. Every non-protobuf error return below
        ' reuses them.
        Dim returnStrings(1) As String

        Try
            Dim errMessage As String = ""

            ' On failure the client gets the fixed message, a blank line, and then whatever reason
            ' ValidUserID wrote into errMessage.
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDriverNames", errMessage, False) = False Then
                If UseProtobuf = True Then
                    Dim protobufStrings As New BrilaRel.Strings_2_Result With {
                        .ErrorString = "Invalid Security Access for Getting Driver Names" & vbCrLf & vbCrLf & errMessage
                    }
                    Return protobufStrings
                Else
                    returnStrings(0) = "Error"
                    returnStrings(1) = "Invalid Security Access for Getting Driver Names" & vbCrLf & vbCrLf & errMessage
                    Return returnStrings
                End If
            End If

            ' errMessage is reset before the second check, so the message returned holds only what
            ' this second ValidUserID call writes back.
            errMessage = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDriverParameter", errMessage, False) = False Then
                If UseProtobuf = True Then
                    Dim protobufStrings As New BrilaRel.Strings_2_Result With {
                        .ErrorString = "Invalid Security Access for Getting Driver Parameters" & vbCrLf & vbCrLf & errMessage
                    }
                    Return protobufStrings
                Else
                    returnStrings(0) = "Error"
                    returnStrings(1) = "Invalid Security Access for Getting Driver Parameters" & vbCrLf & vbCrLf & errMessage
                    Return returnStrings
                End If
            End If

            ' A protobuf result is passed on unchanged. If the lower layer hands back anything
            ' other than a Strings_2_Result, the cast throws and the Catch below returns its
            ' generic message instead.
            If UseProtobuf = True Then
                Dim stringsResult As BrilaRel.Strings_2_Result = CType(localGetDriverInterfaceNamesAndTypes(Version, CallDirectly, UseProtobuf), BrilaRel.Strings_2_Result)
                Return stringsResult
            Else
                ' The plain result is wrapped as {"Success", {names, types}}. Element 1 is
                ' therefore itself a pair of string arrays, whereas in the error shape element 1
                ' is a single message string; a caller must test element 0 before reading element
                ' 1.
                Dim driversArray As Object() = CType(localGetDriverInterfaceNamesAndTypes(Version, CallDirectly, UseProtobuf), Object())
                Return New Object() {"Success", driversArray}
            End If

        Catch ex As Exception
            ' The exception text goes only to the error log, and only when error logging is on.
            ' The client always gets the fixed "Error Getting Driver Parameters" text.
            If OASLogs.m_LogErrors = True Then Call OASLogs.LogError("ModuleCommon: SecureGetDriverInterfaceNamesAndTypes: Main Exception: " & ex.Message)
            If UseProtobuf = True Then
                Dim protobufStrings As New BrilaRel.Strings_2_Result With {
                    .ErrorString = "Error Getting Driver Parameters"
                }
                Return protobufStrings
            Else
                returnStrings(0) = "Error"
                returnStrings(1) = "Error Getting Driver Parameters"
                Return returnStrings
            End If
        End Try
    End Function

    ''' <summary>
    ''' Chooses where the lookup runs: on the caller's thread when CallDirectly is True, otherwise
    ''' through the engine's config queue with a local fallback. The two empty string arrays
    ''' prepared here are what the Catch returns, whatever the value of UseProtobuf.
    ''' </summary>
    Friend Shared Function localGetDriverInterfaceNamesAndTypes(ByVal Version As Integer, ByVal CallDirectly As Boolean, ByVal UseProtobuf As Boolean) As Object
        Dim returnObject(1) As Object
        Dim namesArray() As String = {}
        Dim typesArray() As String = {}
        returnObject(0) = namesArray
        returnObject(1) = typesArray

        Try
            If CallDirectly = True Then
                Return localGetDriverInterfaceNamesAndTypesProcess(Version, UseProtobuf)
            Else
                ' Queue the request to the main engine loop so it executes on a thread-safe context.
                ' This avoids race conditions with DI creation/deletion which removes from m_DriverInterfaceConfigList
                Dim requestId As String = System.Guid.NewGuid().ToString()
                ' The queued item carries the method name, the arguments in the order {Version,
                ' UseProtobuf} and a fresh GUID. The same requestId is passed to
                ' WaitForDriverInterfaceConfigResponse, so the wait picks out this call's reply
                ' and not one meant for another request.
                DriverInterfaceManager.Instance.m_DriverInterfaceConfigQueue.Enqueue(New ClassNameAndObject("localGetDriverInterfaceNamesAndTypes", New Object() {Version, UseProtobuf}, requestId))

                ' Wait for a response; a timeout will be returned to the client if device not responsive
                Dim response As ClassNameAndObject = WaitForDriverInterfaceConfigResponse(requestId, DriverInterfaceConfigResponseTimeoutMs)
                ' Nothing here means no reply arrived within
                ' DriverInterfaceConfigResponseTimeoutMs. The same Process method then runs on
                ' this thread, so a slow engine loop delays the client by the wait time but the
                ' client still gets a full result.
                If response Is Nothing Then
                    ' Fallback: return locally computed result to avoid client hanging
                    Return localGetDriverInterfaceNamesAndTypesProcess(Version, UseProtobuf)
                Else
                    ' Value is returned without a cast. SecureGetDriverInterfaceNamesAndTypes
                    ' casts it to the shape that UseProtobuf asked for.
                    Return response.Value
                End If
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then Call OASLogs.LogError("ModuleCommon: localGetDriverInterfaceNamesAndTypes: Main Exception: " & ex.Message)
            Return returnObject
        End Try
    End Function

    ''' <summary>
    ''' Does the actual lookup. It copies the interfaces into a local array inside the lock, then
    ''' reads names and types from that copy outside it, so interfaces created or deleted meanwhile
    ''' cannot change this pass. It builds a name-to-type map, sorts the names, and emits two
    ''' parallel arrays in which index i of the names matches index i of the types.
    ''' </summary>
    Private Shared Function localGetDriverInterfaceNamesAndTypesProcess(ByVal Version As Integer, ByVal UseProtobuf As Boolean) As Object
        Dim returnObject(1) As Object
        Dim namesArray() As String = {}
        Dim typesArray() As String = {}
        returnObject(0) = namesArray
        returnObject(1) = typesArray

        Try
            Dim session As IDriverInterface() = {}
            SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces
                ' With no interfaces loaded, session stays the empty array. The result is then two
                ' empty arrays, or a Strings_2_Result with empty lists and Success True.
                If DriverInterfaceManager.Instance.m_DriverInterfaces.Count > 0 Then
                    ' ReDim to Count - 1 gives exactly Count slots, the size CopyTo needs to copy
                    ' every value starting at index 0.
                    ReDim session(DriverInterfaceManager.Instance.m_DriverInterfaces.Count - 1)
                    Call DriverInterfaceManager.Instance.m_DriverInterfaces.Values.CopyTo(session, 0)
                End If
            End SyncLock

            Dim driverInterfaceNames As New List(Of String)
            Dim SessionList As New List(Of Object)

            Dim driverInterfaceParams As New Dictionary(Of String, Object)

            Dim driverTypes As New List(Of String)

            Dim thisSession As IDriverInterface

            For Each thisSession In session
                Dim driverType As String = thisSession.DriverTypeAsString
                ' From Version 9 on, compact type names become display names: "AzureIoT" and
                ' "AzureIoTEdge" both become "Azure IoT", and "OPCUA" becomes "OPC UA". Types not
                ' listed, such as "Modbus", pass through unchanged, as do all types when Version
                ' is below 9. localGetDriverInterfaceTypesProcess switches to display names from
                ' Version 2 instead.
                If Version >= 9 Then
                    Select Case driverType
                        Case "ABLogix"
                            driverType = "AB Logix"
                        Case "ABSmart"
                            driverType = "AB Smart"
                        Case "ABClassic"
                            driverType = "AB Classic"
                        Case "AzureIoT", "AzureIoTEdge"
                            driverType = "Azure IoT"
                        Case "AWSIoTGateway"
                            driverType = "AWS IoT Gateway"
                        Case "OPCUA"
                            driverType = "OPC UA"
                        Case "SparkplugB", "Sparkplug B"
                            driverType = "Sparkplug B"
                    End Select
                End If

                ' Dictionary.Add throws on a repeated key. Two interfaces sharing a Name therefore
                ' end the loop in the Catch: protobuf callers get the exception text in
                ' ErrorString, and all other callers get two empty arrays.
                driverInterfaceParams.Add(thisSession.Name, driverType)
                SessionList.Add(thisSession.Name)
            Next

            ' Sorts with the default comparer, which compares strings by the current culture. For
            ' example, "Plant2" and "Line1" come out as "Line1", "Plant2". A single name needs no
            ' sort.
            If driverInterfaceParams.Count > 1 Then SessionList.Sort()

            If driverInterfaceParams.Count > 0 Then
                Dim driverInterfaceParamsKey As String
                ' Each sorted name is looked up in the map for its type, which keeps the two lists
                ' aligned. For example, {"Plant2": "AB Logix", "Line1": "OPC UA"} gives names
                ' {"Line1", "Plant2"} and types {"OPC UA", "AB Logix"}.
                For Each element As Object In SessionList
                    driverInterfaceParamsKey = CStr(element)
                    driverInterfaceNames.Add(driverInterfaceParamsKey)
                    driverTypes.Add(CStr(driverInterfaceParams.Item(driverInterfaceParamsKey)))
                Next
            End If

            ' Success is set True only on this path. The error result in the Catch sets only
            ' ErrorString.
            If UseProtobuf = True Then
                Dim stringsResult As New BrilaRel.Strings_2_Result With {
                    .Strings1 = driverInterfaceNames.ToArray(),
                    .Strings2 = driverTypes.ToArray(),
                    .Success = True
                }
                Return stringsResult
            Else
                returnObject(0) = driverInterfaceNames.ToArray
                returnObject(1) = driverTypes.ToArray
                Return returnObject
            End If

        Catch ex As Exception
            ' Only the protobuf branch returns from inside the Catch. The plain branch falls
            ' through to the final Return, where returnObject still holds the empty arrays,
            ' because it is filled only after all the work above has succeeded.
            If OASLogs.m_LogErrors = True Then Call OASLogs.LogError("ModuleCommon: localGetDriverInterfaceNamesAndTypesProcess: Main Exception: " & ex.Message)
            If UseProtobuf = True Then
                Dim stringsResult As New BrilaRel.Strings_2_Result With {
                    .ErrorString = "ModuleCommon: localGetDriverInterfaceNamesAndTypesProcess: Main Exception: " & ex.Message
                }
                Return stringsResult
            End If
        End Try

        Return returnObject
    End Function

    ''' <summary>
    ''' Unlike the names-and-types lookup, this method always goes through the engine queue and has
    ''' no direct path or local fallback. A timeout returns {"Error", "Timeout waiting for engine
    ''' response to GetDriverInterfaceTypes"}. The request carries no arguments, so no Version
    ''' travels with it.
    ''' </summary>
    Friend Shared Function localGetDriverInterfaceTypes() As String()
        Dim returnStrings(1) As String
        Try
            ' Queue the request to the main engine loop so it executes on a thread-safe context.
            ' This avoids race conditions with DI creation/deletion which removes from m_DriverInterfaceConfigList
            Dim requestId As String = System.Guid.NewGuid().ToString()
            DriverInterfaceManager.Instance.m_DriverInterfaceConfigQueue.Enqueue(New ClassNameAndObject("localGetDriverInterfaceTypes", Nothing, requestId))

            ' Wait for a response; a timeout will be returned to the client if device not responsive
            Dim response As ClassNameAndObject = WaitForDriverInterfaceConfigResponse(requestId, DriverInterfaceConfigResponseTimeoutMs)
            If response Is Nothing Then
                returnStrings(0) = "Error"
                returnStrings(1) = "Timeout waiting for engine response to GetDriverInterfaceTypes"
                Return returnStrings
            Else
                ' The reply's Value must be a String array. Any other type makes the cast throw,
                ' and the Catch then returns the fixed "Error obtaining driver interface types"
                ' pair.
                Dim strings As String() = CType(response.Value, String())
                Return strings
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then Call OASLogs.LogError("ModuleCommon: localGetDriverInterfaceTypes: Main Exception: " & ex.Message)
            returnStrings(0) = "Error"
            returnStrings(1) = "Error obtaining driver interface types"
            Return returnStrings
        End Try
    End Function

    ' Version of above that is called from engine loop processing
    Friend Shared Function localGetDriverInterfaceTypesProcess(ByVal Version As Integer) As String()
        Dim returnStrings(1) As String

        Try
            Dim driverInterfaceTypes As New List(Of String)
            driverInterfaceTypes.Add("Modbus")
            If Version >= 2 Then
                driverInterfaceTypes.Add("AB Logix")
            Else
                driverInterfaceTypes.Add("ABLogix")
            End If
            If Version >= 2 Then
                driverInterfaceTypes.Add("AB Classic")
            Else
                driverInterfaceTypes.Add("ABClassic")
            End If
            If Version >= 2 Then
                driverInterfaceTypes.Add("AB Smart")
            Else
                driverInterfaceTypes.Add("ABSmart")
            End If
            driverInterfaceTypes.Add("Database")
            driverInterfaceTypes.Add("Siemens")
            driverInterfaceTypes.Add("MQTT")

            If Version >= 2 Then
                driverInterfaceTypes.Add("Sparkplug B")
            Else
                driverInterfaceTypes.Add("SparkplugB")
            End If
            driverInterfaceTypes.Add("Kafka")
            driverInterfaceTypes.Add("Snowflake")
            driverInterfaceTypes.Add("MTConnect")
            driverInterfaceTypes.Add("SNMP")
            driverInterfaceTypes.Add("oBIX")
            driverInterfaceTypes.Add("BACnet")
            If Version >= 2 Then
                driverInterfaceTypes.Add("Azure IoT")
            Else
                driverInterfaceTypes.Add("AzureIoT")
            End If
            If Version >= 2 Then
                driverInterfaceTypes.Add("AWS IoT Gateway")
            Else
                driverInterfaceTypes.Add("AWSIoTGateway")
            End If

            driverInterfaceTypes.Add("CANBus")

            If Version >= 2 Then
                driverInterfaceTypes.Add("OPC UA")
            Else
                driverInterfaceTypes.Add("OPCUA")
            End If

            If Version >= 2 Then
                ' UDI types are appended exactly as the SDK returns them. A UDI type whose name
                ' matches a built-in one appears twice, because nothing here removes duplicates.
                Dim UDIDriverTypes() As String = OASUDI.m_UDIDriverSDK.GetDriverTypes()
                Dim udiDriverType As String
                For Each udiDriverType In UDIDriverTypes
                    driverInterfaceTypes.Add(udiDriverType)
                Next
            End If

            ' The default culture-aware string sort decides the final order, so a new built-in
            ' type can be added anywhere in the list above without changing where it appears.
            driverInterfaceTypes.Sort()

            Return driverInterfaceTypes.ToArray
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then Call OASLogs.LogError("ModuleCommon: localGetDriverInterfaceTypesProcess: Main Exception: " & ex.Message)
            ' A fresh two-element error array is built here, in the same {"Error", message} shape
            ' the other methods return.
            Return New String() {"Error", "Error obtaining Driver Interface Types"}
        End Try
    End Function

    ''' <summary>
    ''' Follows the same queue-and-wait pattern as localGetDriverInterfaceTypes, keyed by its own
    ''' method name and a new GUID. A reply's Value is cast to a String array and returned as is. A
    ''' timeout or an exception yields {"Error", message}, with a different message for each case.
    ''' </summary>
    Friend Shared Function localGetDriverInterfaceNames() As String()
        Dim returnStrings(1) As String

        Try
            ' Queue the request to the main engine loop so it executes on a thread-safe context.
            ' This avoids race conditions with DI creation/deletion which removes from m_DriverInterfaceConfigList
            Dim requestId As String = System.Guid.NewGuid().ToString()
            DriverInterfaceManager.Instance.m_DriverInterfaceConfigQueue.Enqueue(New ClassNameAndObject("localGetDriverInterfaceNames", Nothing, requestId))

            ' Wait for a response; a timeout will be returned to the client if device not responsive
            Dim response As ClassNameAndObject = WaitForDriverInterfaceConfigResponse(requestId, DriverInterfaceConfigResponseTimeoutMs)
            ' When no reply arrives in time there is no local fallback, so the caller gets the
            ' timeout message rather than a list of names.
            If response Is Nothing Then
                returnStrings(0) = "Error"
                returnStrings(1) = "Timeout waiting for engine response to GetDriverInterfaceNames"
                Return returnStrings
            Else
                Dim strings As String() = CType(response.Value, String())
                Return strings
            End If
        Catch ex As Exception
            ' As elsewhere in this file, the exception text reaches only the error log, and only
            ' when error logging is on. The client sees the fixed "Error obtaining driver
            ' interface names" text.
            If OASLogs.m_LogErrors = True Then Call OASLogs.LogError("ModuleCommon: localGetDriverInterfaceNames: Main Exception: " & ex.Message)
            returnStrings(0) = "Error"
            returnStrings(1) = "Error obtaining driver interface names"
            Return returnStrings
        End Try

    End Function

#End Region 'Driver Interface Functions

End Class
