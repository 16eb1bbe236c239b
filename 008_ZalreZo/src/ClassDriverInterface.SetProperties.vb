' Applies a batch of named driver-interface settings and reports whether the net configuration
' differs from the one in force before the call. SetProperties first copies every tracked field
' into a local. It then walks the name array and hands each name, by prefix or exact spelling, to
' a group handler, except UDI_x_ names, which it stores itself in nested dictionaries under
' m_UDIProperties. Afterwards it compares each copy with its field, the Snowflake, SNMP and oBIX
' signatures, the SpB filter arrays and the publish tag list, and only then raises PropertyChanged
' and OASDrivers.ADriverPropertyChanged. m_SystemErrorConfig04 acts as a one-shot error latch that
' the success path and the failure path both read and write.
Option Explicit On

Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Collections.Concurrent
Imports System.Threading
Imports ZalreZo.CalraToDriverServices
Imports ServiceWelreZo.ModuleUtilities
Imports System.Security.Cryptography
Imports ServiceWelreZo.Module_Database
Imports ServiceWelreZo.Module_oBIX
Imports OASTime = ServiceWelreZo.OASTime
Imports ServiceWelreZo.Module_BACnet
Imports ZalreZo.OASBACnet
Imports ServiceWelreZo.Module_OPCUA
Imports ZalreZo.OASNormeTra
Imports ZalreZo.OASLogix
Imports ServiceWelreZo.Module_Azure

Partial Class ClassDriverInterface

#Region "Classic and UDI Code"
#Region "Serialize / Deserialize Driver Interface Properties"

#End Region

#Region "Driver Interface Properties"

    ''' <summary>
    ''' Applies a batch of named settings and raises the restart flags when the resulting
    ''' configuration differs from the one in force before the call. PropertyNames and Values are
    ''' parallel arrays: Values(i) belongs to PropertyNames(i), and Values must be at least as long
    ''' as PropertyNames. Version is passed unchanged to every group handler.
    ''' </summary>
    Friend Sub SetProperties(ByVal PropertyNames() As String, ByVal Values() As Object, ByVal Version As Integer) Implements IDriverInterface.SetProperties

        ' Changed is only ever set to True. It gathers both the UDI checks made inside the loop
        ' and the snapshot comparisons after it.
        Dim Changed As Boolean = False

        ' Any exception ends the call in the Catch below. Causes include a Nothing array or name,
        ' a Values array shorter than PropertyNames, or a UDI name without "__". The restart flags
        ' are then not raised, even for settings handled before the failure.
        Try
            ' Every field is captured before any handler runs. The comparisons after the loop
            ' check each capture against its field, so only the net effect of the whole call
            ' counts.
            Dim Name As String = m_Name
            ' Each local below carries the name of its field without the m_ prefix and holds the
            ' value from before any handler ran. Driver is the only snapshot whose comparison does
            ' more than set Changed: when the driver differs, a license refresh may run before the
            ' change is recorded.
            Dim Driver As String = m_Driver
            ' Enable and the other core flags in this run reach SetProperties_Core through the
            ' Case Else, because none of the named cases claims their spelling. Their comparisons
            ' are the first ones after the loop.
            Dim Enable As Boolean = m_Enable
            Dim EnableByTag As Boolean = m_EnableByTag
            Dim EnableTag As String = m_EnableTag
            Dim GoodQualityWhenDisabled As Boolean = m_GoodQualityWhenDisabled
            ' Each Comm_ setting is a pair of a Boolean switch and a tag name. The two halves are
            ' snapshotted and compared separately, so changing only the tag of a pair marks a
            ' change whether or not its switch is set.
            Dim Comm_BadCount As Boolean = m_Comm_BadCount
            Dim Comm_BadCountTag As String = m_Comm_BadCountTag
            Dim Comm_BadReadCount As Boolean = m_Comm_BadReadCount
            Dim Comm_BadReadCountTag As String = m_Comm_BadReadCountTag
            Dim Comm_BadTime As Boolean = m_Comm_BadTime
            Dim Comm_BadTimeTag As String = m_Comm_BadTimeTag
            Dim Comm_BadWriteCount As Boolean = m_Comm_BadWriteCount
            Dim Comm_BadWriteCountTag As String = m_Comm_BadWriteCountTag
            Dim Comm_GoodCount As Boolean = m_Comm_GoodCount
            Dim Comm_GoodCountTag As String = m_Comm_GoodCountTag
            Dim Comm_GoodReadCount As Boolean = m_Comm_GoodReadCount
            Dim Comm_GoodReadCountTag As String = m_Comm_GoodReadCountTag
            Dim Comm_GoodTime As Boolean = m_Comm_GoodTime
            Dim Comm_GoodTimeTag As String = m_Comm_GoodTimeTag
            Dim Comm_GoodWriteCount As Boolean = m_Comm_GoodWriteCount
            Dim Comm_GoodWriteCountTag As String = m_Comm_GoodWriteCountTag
            Dim Comm_CountReset As Boolean = m_Comm_CountReset
            Dim Comm_CountResetTag As String = m_Comm_CountResetTag
            Dim Comm_Bad As Boolean = m_Comm_Bad
            Dim Comm_BadTag As String = m_Comm_BadTag
            Dim Comm_Good As Boolean = m_Comm_Good
            Dim Comm_GoodTag As String = m_Comm_GoodTag
            Dim Comm_Buffering As Boolean = m_Comm_Buffering
            Dim Comm_BufferingTag As String = m_Comm_BufferingTag
            ' MonitorFailover and FailoverStateTag do not begin with "Failover_", and no case
            ' names them, so they go to the core handler rather than to SetProperties_Failover.
            ' The same holds for the two ForceFailover settings.
            Dim MonitorFailover As Boolean = m_MonitorFailover
            Dim FailoverStateTag As String = m_FailoverStateTag
            Dim ForceFailoverByTag As Boolean = m_ForceFailoverByTag
            Dim ForceFailoverTag As String = m_ForceFailoverTag
            ' All nine BACnet_ fields are written by SetProperties_BACnet. After the loop they are
            ' tested as a single OrElse chain, so the result shows only that some BACnet setting
            ' moved, not which one.
            Dim BACnet_LocalAddress As String = m_BACnet_LocalAddress
            Dim BACnet_LocalPort As Integer = m_BACnet_LocalPort
            Dim BACnet_UseBBMD As Boolean = m_BACnet_UseBBMD
            Dim BACnet_BBMDAddress As String = m_BACnet_BBMDAddress
            Dim BACnet_BBMDTimeToLive As Integer = m_BACnet_BBMDTimeToLive
            Dim BACnet_DiscoveryCacheLifetime As Integer = m_BACnet_DiscoveryCacheLifetime
            Dim BACnet_EnableCOV As Boolean = m_BACnet_EnableCOV
            Dim BACnet_COVLifetime As Integer = m_BACnet_COVLifetime
            Dim BACnet_MaxObjectsPerRead As Integer = m_BACnet_MaxObjectsPerRead
            ' Connection, ModbusType and Simulation are enumerations handled by the core handler.
            ' The later <> tests compare their underlying numeric values.
            Dim Connection As ConnectionTypes = m_Connection
            Dim ModbusType As ModbusTypes = m_ModbusType
            ' ModbusSlaveDeviceAddress is a Byte, so the field can only hold values from 0 to 255,
            ' and its comparison is a plain numeric one.
            Dim ModbusSlaveDeviceAddress As Byte = m_ModbusSlaveDeviceAddress
            ' ModbusDelayBetweenPackets is a Double and is later compared with <>, which means
            ' exact bitwise equality of the two numbers. A value that is computed rather than
            ' copied can differ in its last digit and still mark a change. A NaN never equals
            ' itself, so a NaN held in the field would mark a change on every call.
            Dim ModbusDelayBetweenPackets As Double = m_ModbusDelayBetweenPackets
            Dim Simulation As SimulationTypes = m_Simulation
            Dim IPAddress As String = m_IPAddress
            ' UDIMachineName starts with UDI but not with UDI_x_. It therefore skips the UDI
            ' dictionary code, reaches the core handler like an ordinary field and is compared
            ' through its snapshot.
            Dim UDIMachineName As String = m_UDIMachineName
            Dim TCPPortNumber As Integer = m_TCPPortNumber
            ' Both forms of the serial port are captured, but only one of them is compared after
            ' the loop, chosen by OASSystem.WinOS.
            Dim SerialPortNumber As Integer = m_SerialPortNumber
            Dim SerialPortName As String = m_SerialPortName
            Dim SerialType As SerialTypes = m_SerialType
            Dim BaudRate As BaudRateTypes = m_BaudRate
            Dim DataBits As DataBitsTypes = m_DataBits
            Dim Parity As ParityTypes = m_Parity
            Dim StopBits As StopBitsTypes = m_StopBits
            ' The retry count, offline threshold, offline switch and return-to-online rate are
            ' core settings. CheckToReturnToOnlineRate is a Double and follows the same
            ' exact-equality rule as the Modbus packet delay.
            Dim NumberOfRetries As Integer = m_NumberOfRetries
            Dim NumberOfBadMessagesToOffline As Integer = m_NumberOfBadMessagesToOffline
            Dim OfflineOnError As Boolean = m_OfflineOnError
            Dim CheckToReturnToOnlineRate As Double = m_CheckToReturnToOnlineRate
            ' The Allen-Bradley and Siemens processor, link, backplane, slot and rack values in
            ' this run all reach the core handler. Only their Failover_ counterparts go to the
            ' failover handler.
            Dim ABLogixProcessorType As ABlogixProcessorTypes = m_ABLogixProcessorType
            Dim ABClassicProcessorType As ABProcessorTypes = m_ABClassicProcessorType
            Dim SiemensProcessorType As SiemensProcessorTypes = m_SiemensProcessorType
            Dim SiemensLinkType As SiemensLinkTypes = m_SiemensLinkType
            Dim Backplane As Integer = m_Backplane
            Dim Slot As Integer = m_Slot
            Dim Simulate As Boolean = m_Simulate
            Dim Gateway As Boolean = m_Gateway
            Dim ABDriver As ABDriverTypes = m_ABDriver
            Dim TransactionTimeout As Integer = m_TransactionTimeout
            Dim ConnectionTimeout As Integer = m_ConnectionTimeout
            Dim AB_CSP_TCPPortNumber As Integer = m_AB_CSP_TCPPortNumber
            Dim AB_EIP_TCPPortNumber As Integer = m_AB_EIP_TCPPortNumber
            ' ModbusEthernetType reuses the SerialTypes enumeration of SerialType, but it is a
            ' separate field with its own snapshot and its own comparison.
            Dim ModbusEthernetType As SerialTypes = m_ModbusEthernetType
            Dim SiemensRack As Integer = m_SiemensRack
            Dim SiemensSlot As Integer = m_SiemensSlot
            ' ChannelsPerDriverInterface has no group prefix and no exact-name case, so it is
            ' another core setting.
            Dim ChannelsPerDriverInterface As Integer = m_ChannelsPerDriverInterface
            ' SSL through RetainMessages are matched either by exact name or by the MQTT prefix in
            ' the MQTT and SpB case, so SetProperties_MQTT_SpB writes them.
            Dim SSL As Boolean = m_SSL
            Dim TLSVersion As ClassOASProperties.TLSVersions = m_TLSVersion
            Dim UserName As String = m_UserName
            Dim Password As String = m_Password
            Dim LastWill As String = m_LastWill
            Dim KeepAliveTime As Double = m_KeepAliveTime
            ' SessionExpiryInterval is a UInteger, so the field cannot hold a negative value. The
            ' comparison after the loop is numeric.
            Dim SessionExpiryInterval As UInteger = m_SessionExpiryInterval
            Dim ReconnectTime As Double = m_ReconnectTime
            Dim MQTTBufferTimeout As Double = m_MQTTBufferTimeout
            Dim MQTTMaxBufferMessages As Integer = m_MQTTMaxBufferMessages
            Dim RetainMessages As Boolean = m_RetainMessages
            ' MQTTProtcolVersion is matched by the MQTT prefix rather than by an exact name. It
            ' reaches SetProperties_MQTT_SpB, as every MQTT-prefixed name does except MQTTPort.
            Dim MQTTProtcolVersion As ClassOASProperties.MQTTProtcolVersions = m_MQTTProtcolVersion
            ' Every Kafka_ field, the failover set further down included, is written by
            ' SetProperties_Kafka, because the Kafka_ case is the first one tested.
            Dim Kafka_BootstrapServers As String = m_Kafka_BootstrapServers
            Dim Kafka_SecurityProtocol As ClassOASProperties.KafkaSecurityProtocols = m_Kafka_SecurityProtocol
            Dim Kafka_SaslMechanism As ClassOASProperties.KafkaSaslMechanisms = m_Kafka_SaslMechanism
            Dim Kafka_SaslUsername As String = m_Kafka_SaslUsername
            Dim Kafka_SaslPassword As String = m_Kafka_SaslPassword
            Dim Kafka_SslCaLocation As String = m_Kafka_SslCaLocation
            Dim Kafka_SslCaPem As String = m_Kafka_SslCaPem
            Dim Kafka_Acks As ClassOASProperties.KafkaAcks = m_Kafka_Acks
            Dim Kafka_BatchNumMessages As Integer = m_Kafka_BatchNumMessages 'batch.num.messages
            Dim Kafka_BatchSize As Integer = m_Kafka_BatchSize 'batch.size
            Dim Kafka_ClientId As String = m_Kafka_ClientId 'client.id
            Dim Kafka_CompressionType As ClassOASProperties.KafkaCompressionTypes = m_Kafka_CompressionType 'compression.type
            ' Kafka_LingerMs is held as a Double while the other millisecond settings in this
            ' group are Integers, so it alone is compared as a floating-point value.
            Dim Kafka_LingerMs As Double = m_Kafka_LingerMs
            Dim Kafka_MaxInFlight As Integer = m_Kafka_MaxInFlight 'max.in.flight
            Dim Kafka_MessageMaxBytes As Integer = m_Kafka_MessageMaxBytes 'message.max.bytes
            Dim Kafka_MessageTimeoutMs As Integer = m_Kafka_MessageTimeoutMs 'message.timeout.ms
            Dim Kafka_QueueBufferingMaxKbytes As Integer = m_Kafka_QueueBufferingMaxKbytes 'queue.buffering.max.kbytes
            Dim Kafka_QueueBufferingMaxMessages As Integer = m_Kafka_QueueBufferingMaxMessages 'queue.buffering.max.messages
            Dim Kafka_RequestTimeoutMs As Integer = m_Kafka_RequestTimeoutMs 'request.timeout.ms
            Dim Kafka_SocketConnectionSetupTimeoutMs As Integer = m_Kafka_SocketConnectionSetupTimeoutMs 'socket.connection.setup.timeout.ms
            Dim Kafka_SocketKeepaliveEnable As Boolean = m_Kafka_SocketKeepaliveEnable  'socket.keepalive.enable
            Dim Kafka_SocketTimeoutMs As Integer = m_Kafka_SocketTimeoutMs 'socket.timeout.ms
            Dim Kafka_SslCertificateLocation As String = m_Kafka_SslCertificateLocation 'ssl.certificate.location
            Dim Kafka_SslCertificatePem As String = m_Kafka_SslCertificatePem 'ssl.certificate.pem
            Dim Kafka_SslKeyLocation As String = m_Kafka_SslKeyLocation 'ssl.key.location
            Dim Kafka_SslKeyPassword As String = m_Kafka_SslKeyPassword
            Dim Kafka_SslKeyPem As String = m_Kafka_SslKeyPem
            Dim Kafka_SslKeystoreLocation As String = m_Kafka_SslKeystoreLocation
            Dim Kafka_SslKeystorePassword As String = m_Kafka_SslKeystorePassword
            Dim Kafka_TransactionTimeoutMs As Integer = m_Kafka_TransactionTimeoutMs

            ' The Kafka_Failover_ names begin with Kafka_, so the first case takes them and they
            ' never reach SetProperties_Failover, even though their fields sit beside the failover
            ' settings.
            Dim Kafka_Failover_BootstrapServers As String = m_Kafka_Failover_BootstrapServers
            Dim Kafka_Failover_SecurityProtocol As ClassOASProperties.KafkaSecurityProtocols = m_Kafka_Failover_SecurityProtocol
            Dim Kafka_Failover_SaslMechanism As ClassOASProperties.KafkaSaslMechanisms = m_Kafka_Failover_SaslMechanism
            Dim Kafka_Failover_SaslUsername As String = m_Kafka_Failover_SaslUsername
            Dim Kafka_Failover_SaslPassword As String = m_Kafka_Failover_SaslPassword
            Dim Kafka_Failover_SslCaLocation As String = m_Kafka_Failover_SslCaLocation
            Dim Kafka_Failover_SslCaPem As String = m_Kafka_Failover_SslCaPem
            Dim Kafka_Failover_SslCertificateLocation As String = m_Kafka_Failover_SslCertificateLocation
            Dim Kafka_Failover_SslCertificatePem As String = m_Kafka_Failover_SslCertificatePem
            Dim Kafka_Failover_SslKeyLocation As String = m_Kafka_Failover_SslKeyLocation
            Dim Kafka_Failover_SslKeyPassword As String = m_Kafka_Failover_SslKeyPassword
            Dim Kafka_Failover_SslKeyPem As String = m_Kafka_Failover_SslKeyPem
            Dim Kafka_Failover_SslKeystoreLocation As String = m_Kafka_Failover_SslKeystoreLocation
            Dim Kafka_Failover_SslKeystorePassword As String = m_Kafka_Failover_SslKeystorePassword
            ' Topic auto-creation, replication factor and partition count also belong to the Kafka
            ' group. Kafka_ReplicationFactor is an Int16, so the field holds values from -32768 to
            ' 32767.
            Dim Kafka_AutomaticallyCreateTopics As Boolean = m_Kafka_AutomaticallyCreateTopics 'auto.create.topics
            Dim Kafka_ReplicationFactor As Int16 = m_Kafka_ReplicationFactor
            Dim Kafka_NumberPartitions As Integer = m_Kafka_NumberPartitions
            ' OutputFormat, AvroSchema and AvroSchemaMap have no Kafka_ prefix. They are listed by
            ' exact name in the Kafka case, which is how they reach SetProperties_Kafka.
            Dim OutputFormat As ClassOASProperties.KafkaOutputFormats = m_OutputFormat
            Dim AvroSchema As String = m_AvroSchema
            Dim AvroSchemaMap As String = m_AvroSchemaMap
            ' MaxTagsPerPublish is captured among the Kafka settings, but it is routed by exact
            ' name to SetProperties_Publish.
            Dim MaxTagsPerPublish As Integer = m_MaxTagsPerPublish
            ' Azure_Type starts with Azure and goes to SetProperties_Azure. Schema_Type has no
            ' such prefix and is listed in that case by exact name.
            Dim Azure_Type As ClassOASProperties.AzureTypes = m_Azure_Type
            Dim Schema_Type As ClassOASProperties.SchemaTypes = m_Schema_Type
            Dim AzureEventHubHost As String = m_AzureEventHubHost
            Dim AzureTenantId As String = m_AzureTenantId
            Dim AzureClientId As String = m_AzureClientId
            Dim AzureClientSecret As String = m_AzureClientSecret
            Dim AzureSchemaGroup As String = m_AzureSchemaGroup
            Dim AzureSchemaGUID As String = m_AzureSchemaGUID
            Dim AzureIoTDeviceID As String = m_AzureIoTDeviceID
            Dim AzureIoTConnectionString As String = m_AzureIoTConnectionString
            Dim AzureIoTHubURL As String = m_AzureIoTHubURL
            Dim AzurePartitionKey As String = m_AzurePartitionKey
            Dim AzureIoTTransport As AzureIoTTransportTypes = m_AzureIoTTransport
            ' These certificate and PFX settings are matched by exact name in the Azure case, so
            ' SetProperties_Azure stores them whatever driver the interface uses.
            Dim CreateCertificate As Boolean = m_CreateCertificate
            Dim CertificateFilePath As String = m_CertificateFilePath
            Dim PrivateKeyFilePath As String = m_PrivateKeyFilePath
            Dim PFXCertificateFilePath As String = m_PFXCertificateFilePath
            Dim PFXCertificatePassword As String = m_PFXCertificatePassword
            Dim ServerCertificateFilePath As String = m_ServerCertificateFilePath
            Dim ServerPFXCertificateFilePath As String = m_ServerPFXCertificateFilePath
            Dim ServerPFXCertificatePassword As String = m_ServerPFXCertificatePassword
            ' The Failover_ certificate copies reach SetProperties_Failover through their prefix
            ' instead, because the failover case is tested before the Azure case.
            Dim Failover_CreateCertificate As Boolean = m_Failover_CreateCertificate
            Dim Failover_CertificateFilePath As String = m_Failover_CertificateFilePath
            Dim Failover_PrivateKeyFilePath As String = m_Failover_PrivateKeyFilePath
            Dim Failover_PFXCertificateFilePath As String = m_Failover_PFXCertificateFilePath
            Dim Failover_PFXCertificatePassword As String = m_Failover_PFXCertificatePassword
            Dim Failover_ServerCertificateFilePath As String = m_Failover_ServerCertificateFilePath
            Dim Failover_ServerPFXCertificateFilePath As String = m_Failover_ServerPFXCertificateFilePath
            Dim Failover_ServerPFXCertificatePassword As String = m_Failover_ServerPFXCertificatePassword
            ' IoTEndPoint, AWSBrokerPort and MQTTPort are listed by exact name in the Azure case.
            ' As a result MQTTPort never reaches the MQTT handler, despite its prefix.
            Dim IoTEndPoint As String = m_IoTEndPoint
            Dim AWSBrokerPort As Integer = m_AWSBrokerPort
            Dim MQTTPort As Integer = m_MQTTPort
            ' RTSEnable, DisableNagle, the two write-enable flags and Timeout match no named case
            ' and fall through to SetProperties_Core.
            Dim RTSEnable As Boolean = m_RTSEnable
            Dim DisableNagle As Boolean = m_DisableNagle
            Dim EnableSingleWrite As Boolean = m_EnableSingleWrite
            Dim EnableMultipleWrite As Boolean = m_EnableMultipleWrite
            Dim Timeout As Integer = m_Timeout
            ' Every OPCUA-prefixed field in this run is written by SetProperties_OPCUA, along with
            ' AllowInvalidCertificate and the MTConnect_ settings below.
            Dim OPCUAServer As String = m_OPCUAServer
            Dim OPCUAEndPoint As String = m_OPCUAEndPoint
            Dim OPCUAUseSecurity As Boolean = m_OPCUAUseSecurity
            Dim OPCUADomainNameSecurityOverride As String = m_OPCUADomainNameSecurityOverride
            Dim OPCUADisableEndpointValidation As Boolean = m_OPCUADisableEndpointValidation
            Dim OPCUAAuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes = m_OPCUAAuthenticationType
            Dim OPCUAUsername As String = m_OPCUAUsername
            Dim OPCUAPassword As String = m_OPCUAPassword
            Dim OPCUAPFXCertificateFilePath As String = m_OPCUAPFXCertificateFilePath
            Dim OPCUAPFXCertificatePassword As String = m_OPCUAPFXCertificatePassword
            Dim AllowInvalidCertificate As Boolean = m_AllowInvalidCertificate
            ' The OPC UA timing values are Doubles and are compared exactly.
            ' OPCUAMaxNotificationsPerPublish is a UInteger and OPCUAPriority is a Byte limited to
            ' 0 through 255.
            Dim OPCUAWatchdogTimeout As Double = m_OPCUAWatchdogTimeout
            Dim OPCUASessionTimeout As Double = m_OPCUASessionTimeout
            Dim OPCUAOperationTimeout As Double = m_OPCUAOperationTimeout
            Dim OPCUAPublishTimeout As Double = m_OPCUAPublishTimeout
            Dim OPCUASecureChannelTimeout As Double = m_OPCUASecureChannelTimeout
            Dim OPCUAMaxKeepAliveTime As Double = m_OPCUAMaxKeepAliveTime
            Dim OPCUALifetime As Double = m_OPCUALifetime
            Dim OPCUAMaxNotificationsPerPublish As UInteger = m_OPCUAMaxNotificationsPerPublish
            Dim OPCUAPriority As Byte = m_OPCUAPriority
            Dim OPCUAWatchdogCycleTime As Double = m_OPCUAWatchdogCycleTime
            Dim OPCUAReconnectDelay As Double = m_OPCUAReconnectDelay
            Dim OPCUAReconnectTimeout As Double = m_OPCUAReconnectTimeout
            Dim OPCUADefaultNamespaceIndex As Integer = m_OPCUADefaultNamespaceIndex
            ' The MTConnect_ fields share SetProperties_OPCUA. Only Failover_MTConnect_LiveDataUrl
            ' goes to the failover handler, because its Failover_ prefix is tested first.
            Dim MTConnect_Enable As Boolean = m_MTConnect_Enable
            Dim MTConnect_AddTagsAutomatically As Boolean = m_MTConnect_AddTagsAutomatically
            Dim MTConnect_LiveDataUrl As String = m_MTConnect_LiveDataUrl
            ' Interval and ClientID are listed by exact name in the MQTT case. ClientID is
            ' separate from Kafka_ClientId, which the Kafka case takes.
            Dim Interval As Double = m_Interval
            Dim ClientID As String = m_ClientID
            ' The three write options are listed by exact name in the publish case, so
            ' SetProperties_Publish stores them even though they have no Publish_ prefix.
            Dim WriteLatestValueOnly As Boolean = m_WriteLatestValueOnly
            Dim ReadAfterWrite As Boolean = m_ReadAfterWrite
            Dim SingleWrite As Boolean = m_SingleWrite
            ' The Publish_SpB_ filters begin with Publish_, so they go to the publish handler and
            ' not to the SpB branch of the MQTT case. They are single strings compared with <>,
            ' unlike the SpB filter arrays further down.
            Dim Publish_SpB_Group_ID_Filter As String = m_Publish_SpB_Group_ID_Filter
            Dim Publish_SpB_Edge_Node_ID_Filter As String = m_Publish_SpB_Edge_Node_ID_Filter
            Dim Publish_SpB_Device_ID_Filter As String = m_Publish_SpB_Device_ID_Filter
            ' Publish_Selected_Tags is a single Boolean, separate from the Tags_To_Publish list
            ' captured next.
            Dim Publish_Selected_Tags As Boolean = m_Publish_Selected_Tags
            ' Tags_To_Publish is copied into a new array, so a handler that assigns a new array or
            ' replaces entries still leaves the old list here. The copy is shallow: the
            ' ClassTagNamesWithAlias objects are shared, so an edit made inside one of them is not
            ' seen by the comparison below.
            Dim Tags_To_Publish() As ClassTagNamesWithAlias = Nothing
            ' ReDim with an upper bound of length minus one gives an array of the same length. For
            ' an empty field the bound is -1 and the copy is an empty array, so the snapshot keeps
            ' the difference between Nothing and empty that the later list comparison depends on.
            If Not m_Tags_To_Publish Is Nothing Then
                ReDim Tags_To_Publish(m_Tags_To_Publish.GetLength(0) - 1)
                ' CopyTo fills the new array from index 0, so position i of the snapshot matches
                ' position i of the field as it stood before the loop.
                m_Tags_To_Publish.CopyTo(Tags_To_Publish, 0)
            End If
            ' The payload, value, quality, timestamp and topic settings in this run start with
            ' Publish_, Override_ or Include_, or are Value_When_Bad, so they all reach
            ' SetProperties_Publish.
            Dim Publish_Payload_Name As String = m_Publish_Payload_Name
            Dim Publish_Include_Payload_Timestamp As Boolean = m_Publish_Include_Payload_Timestamp
            Dim Publish_Include_Payload_Timestamp_In_Each_Value As Boolean = m_Publish_Include_Payload_Timestamp_In_Each_Value
            Dim Publish_Payload_Timestamp_Id As String = m_Publish_Payload_Timestamp_Id
            Dim Publish_Payload_Timestamp_Type As ClassOASProperties.TimestampTypes = m_Publish_Payload_Timestamp_Type
            Dim Publish_Payload_Timestamp_Format As String = m_Publish_Payload_Timestamp_Format
            Dim Publish_Include_Payload_Id As Boolean = m_Publish_Include_Payload_Id
            Dim Publish_Payload_Id_Name As String = m_Publish_Payload_Id_Name
            Dim Publish_Payload_Id As String = m_Publish_Payload_Id
            Dim Publish_Values_Id As String = m_Publish_Values_Id
            Dim Publish_Tag_Id As String = m_Publish_Tag_Id
            Dim Publish_Value_Id As String = m_Publish_Value_Id
            Dim Publish_Include_Quality As Boolean = m_Publish_Include_Quality
            Dim Publish_Quality_Id As String = m_Publish_Quality_Id
            Dim Publish_Include_Timestamp As Boolean = m_Publish_Include_Timestamp
            Dim Publish_Timestamp_Id As String = m_Publish_Timestamp_Id
            Dim Publish_Timestamp_Type As ClassOASProperties.TimestampTypes = m_Publish_Timestamp_Type
            Dim Publish_Timestamp_Format As String = m_Publish_Timestamp_Format
            Dim Publish_Interval As Double = m_Publish_Interval
            Dim Publish_On_Startup As Boolean = m_Publish_On_Startup
            Dim Publish_Latest_Value_Only As Boolean = m_Publish_Latest_Value_Only
            Dim Publish_Boolean_As_Number As Boolean = m_Publish_Boolean_As_Number
            Dim Override_Value_When_Bad_Type As ClassOASProperties.OverrideValueTypes = m_Override_Value_When_Bad_Type
            Dim Override_Value_Hold_Time As Double = m_Override_Value_Hold_Time
            ' Value_When_Bad and Override_Value_Hold_Time are Doubles compared exactly, like the
            ' other floating-point settings.
            Dim Value_When_Bad As Double = m_Value_When_Bad
            Dim Publish_All_Tags_As_One_Topic As Boolean = m_Publish_All_Tags_As_One_Topic
            Dim Publish_Topic_ID As String = m_Publish_Topic_ID
            ' Publish_Include_Topic_Id is typed String here, so it is compared as text and not as
            ' a Boolean.
            Dim Publish_Include_Topic_Id As String = m_Publish_Include_Topic_Id
            Dim Include_All_Tags_Each_Publish As Boolean = m_Include_All_Tags_Each_Publish
            Dim Include_Tags_For_Period As Boolean = m_Include_Tags_For_Period
            Dim Include_Tags_Time As Double = m_Include_Tags_Time
            Dim Publish_Type As ClassOASProperties.PublishTypes = m_Publish_Type
            Dim Publish_Trigger_Tag As String = m_Publish_Trigger_Tag
            Dim Publish_Digital_Trigger_Type As ClassOASProperties.EventPublishTypes = m_Publish_Digital_Trigger_Type
            ' Publish_Time_of_Day is a TimeSpan. Its <> operator compares tick counts, so a
            ' difference of a single tick marks a change.
            Dim Publish_Time_of_Day As TimeSpan = m_Publish_Time_of_Day
            ' EnableStoreAndForward, LastInFirstOut and EnableFailover have no Failover_ prefix.
            ' They are listed by exact name in the MQTT case.
            Dim EnableStoreAndForward As Boolean = m_EnableStoreAndForward
            Dim LastInFirstOut As Boolean = m_LastInFirstOut
            Dim EnableFailover As Boolean = m_EnableFailover
            ' The Failover_ fields from here down are written by SetProperties_Failover, since no
            ' earlier case matches them. As on the primary side, only one of port number and port
            ' name is compared later.
            Dim Failover_SerialPortNumber As Integer = m_Failover_SerialPortNumber
            Dim Failover_SerialPortName As String = m_Failover_SerialPortName
            Dim Failover_BaudRate As BaudRateTypes = m_Failover_BaudRate
            Dim Failover_Parity As ParityTypes = m_Failover_Parity
            Dim Failover_DataBits As DataBitsTypes = m_Failover_DataBits
            Dim Failover_StopBits As StopBitsTypes = m_Failover_StopBits
            Dim Failover_RTSEnable As Boolean = m_Failover_RTSEnable
            Dim Failover_IPAddress As String = m_Failover_IPAddress
            Dim Failover_AWSBrokerPort As Integer = m_Failover_AWSBrokerPort
            Dim Failover_TCPPortNumber As Integer = m_Failover_TCPPortNumber
            Dim Failover_MQTTPort As Integer = m_Failover_MQTTPort
            Dim Failover_AB_CSP_TCPPortNumber As Integer = m_Failover_AB_CSP_TCPPortNumber
            Dim Failover_AB_EIP_TCPPortNumber As Integer = m_Failover_AB_EIP_TCPPortNumber
            Dim Failover_Backplane As Integer = m_Failover_Backplane
            Dim Failover_Slot As Integer = m_Failover_Slot
            Dim Failover_SiemensRack As Integer = m_Failover_SiemensRack
            Dim Failover_SiemensSlot As Integer = m_Failover_SiemensSlot
            Dim Failover_UserName As String = m_Failover_UserName
            Dim Failover_Password As String = m_Failover_Password
            Dim Failover_AzureEventHubHost As String = m_Failover_AzureEventHubHost
            Dim Failover_AzureTenantId As String = m_Failover_AzureTenantId
            Dim Failover_AzureClientId As String = m_Failover_AzureClientId
            Dim Failover_AzureClientSecret As String = m_Failover_AzureClientSecret
            Dim Failover_AzureSchemaGroup As String = m_Failover_AzureSchemaGroup
            Dim Failover_AzureSchemaGUID As String = m_Failover_AzureSchemaGUID
            Dim Failover_AzureIoTDeviceID As String = m_Failover_AzureIoTDeviceID
            Dim Failover_AzureIoTConnectionString As String = m_Failover_AzureIoTConnectionString
            Dim Failover_AzureIoTHubURL As String = m_Failover_AzureIoTHubURL
            Dim Failover_AzurePartitionKey As String = m_Failover_AzurePartitionKey
            Dim Failover_AzureIoTTransport As AzureIoTTransportTypes = m_Failover_AzureIoTTransport
            Dim Failover_IoTEndPoint As String = m_Failover_IoTEndPoint
            Dim Failover_OPCUAServer As String = m_Failover_OPCUAServer
            Dim Failover_OPCUAEndPoint As String = m_Failover_OPCUAEndPoint
            Dim Failover_OPCUAAuthenticationType As ClassOASProperties.OPCUAAuthenticationTypes = m_Failover_OPCUAAuthenticationType
            Dim Failover_OPCUAUsername As String = m_Failover_OPCUAUsername
            Dim Failover_OPCUAPassword As String = m_Failover_OPCUAPassword
            Dim Failover_OPCUAPFXCertificateFilePath As String = m_Failover_OPCUAPFXCertificateFilePath
            Dim Failover_OPCUAPFXCertificatePassword As String = m_Failover_OPCUAPFXCertificatePassword
            Dim Failover_OPCUAUseSecurity As Boolean = m_Failover_OPCUAUseSecurity
            Dim Failover_MTConnect_LiveDataUrl As String = m_Failover_MTConnect_LiveDataUrl
            ' Host is taken by the MQTT case and Failover_Host by the failover case, so the
            ' primary host and the failover host reach different handlers.
            Dim Host As String = m_Host
            Dim Failover_Host As String = m_Failover_Host
            ' Every name starting with SpB lands in the MQTT case. Names starting with
            ' Publish_SpB_ have already been taken by the publish case, which is tested earlier.
            Dim SpBMode As ClassOASProperties.SpBModes = m_SpBMode
            Dim SpBSCADAHostMode As ClassOASProperties.SpBSCADAHostModes = m_SpBSCADAHostMode
            Dim SpBSCADAHostID As String = m_SpBSCADAHostID
            Dim SpBSubscribe As String = m_SpBSubscribe
            Dim SpBVersion As ClassOASProperties.SpBVersions = m_SpBVersion
            Dim SpBReorderTimeout As Integer = m_SpBReorderTimeout
            ' AddTagsAutomatically is listed by exact name in the MQTT case.
            ' MTConnect_AddTagsAutomatically is a different field, handled with OPC UA.
            Dim AddTagsAutomatically As Boolean = m_AddTagsAutomatically
            ' These four locals hold the same array objects as the fields, not copies. A change is
            ' detected below only when a handler assigns a different array. An element written
            ' into the existing array shows up on both sides and is not seen as a change.
            Dim SpBFilterGroups() As String = m_SpBFilterGroups
            Dim SpBFilterEdgeNodes() As String = m_SpBFilterEdgeNodes
            Dim SpBFilterDevices() As String = m_SpBFilterDevices
            Dim SpBExcludeMetrics() As String = m_SpBExcludeMetrics
            ' The database settings mix Strings and Integers. Most ports and switches are held as
            ' text, while MongoDBPort, InfluxDBPort and RedshiftPort are numbers.
            Dim DBProvider As String = m_DBProvider
            Dim DBServerName As String = m_DBServerName
            Dim UseTagValueForDBServerName As String = m_UseTagValueForDBServerName
            Dim TagForDBServerName As String = m_TagForDBServerName
            ' DBEnableSSL, and the other switch-like database settings below such as
            ' UseWinNTAuthentication and TrustServerCertificate, are Strings, so a change in their
            ' spelling counts even when the meaning stays the same.
            Dim DBEnableSSL As String = m_DBEnableSSL
            Dim DBSSLCertificate As String = m_DBSSLCertificate
            Dim DBSSLKey As String = m_DBSSLKey
            Dim MySQLSSLMode As String = m_MySQLSSLMode
            Dim CassandraPort As String = m_CassandraPort
            Dim PostgreSQLPort As String = m_PostgreSQLPort
            Dim SQLServerPort As String = m_SQLServerPort
            Dim OraclePort As String = m_OraclePort
            Dim mySQLPort As String = m_mySQLPort
            Dim MariaDBPort As String = m_MariaDBPort
            ' MongoDBPort is listed by exact name in the database case. InfluxDBPort matches the
            ' InfluxDB prefix, and RedshiftPort is another exact-name entry.
            Dim MongoDBPort As Integer = m_MongoDBPort
            Dim InfluxDBPort As Integer = m_InfluxDBPort
            Dim InfluxDBVersion As ClassOASProperties.VersionTypes = m_InfluxDBVersion
            Dim InfluxDBUrl As String = m_InfluxDBUrl
            Dim InfluxDBBucket As String = m_InfluxDBBucket
            Dim InfluxDBOrg As String = m_InfluxDBOrg
            Dim InfluxDBToken As String = m_InfluxDBToken
            ' Url, SecretKey, AmazonRegion, Cluster and AccessKey are generic names that the
            ' database case matches exactly, so SetProperties_Database writes them.
            Dim Url As String = m_Url
            Dim SecretKey As String = m_SecretKey
            Dim AmazonRegion As String = m_AmazonRegion
            Dim Cluster As String = m_Cluster
            Dim AccessKey As String = m_AccessKey
            Dim RedshiftPort As Integer = m_RedshiftPort
            Dim OracleUseTNSNamesFile As String = m_OracleUseTNSNamesFile
            Dim OracleTNSNamesFolder As String = m_OracleTNSNamesFolder
            Dim DatabaseName As String = m_DatabaseName
            Dim UseTagValueForDatabaseName As String = m_UseTagValueForDatabaseName
            Dim TagForDatabaseName As String = m_TagForDatabaseName
            Dim UseWinNTAuthentication As String = m_UseWinNTAuthentication
            Dim DBUserName As String = m_DBUserName
            Dim DBPassword As String = m_DBPassword
            Dim TrustServerCertificate As String = m_TrustServerCertificate
            Dim DBConnectTimeout As String = m_DBConnectTimeout
            Dim DBReconnectTime As String = m_DBReconnectTime
            Dim DBTimeout As String = m_DBTimeout
            Dim DisableWritingNullValues As String = m_DisableWritingNullValues
            Dim AllowWrites As String = m_AllowWrites

            ' Snowflake, SNMP and oBIX settings are compared as whole signatures rather than field
            ' by field. The signatures have to be taken here, before the loop, because the same
            ' functions are called again after it and any difference marks the change.
            Dim SnowflakeConfig As String = SnowflakeConfigSignature()
            ' SNNPConfig holds the SNMPConfigSignature result from before the loop, to be matched
            ' against a fresh call afterwards.
            Dim SNNPConfig As String = SNMPConfigSignature()
            ' Each of the three signatures is taken once before the loop and once after it.
            ' Changes inside the call that cancel out therefore leave the signature equal and mark
            ' nothing.
            Dim oBIXConfig As String = oBIXConfigSignature()


            ' Names are applied in array order, and a name given twice is handled twice. For the
            ' snapshotted fields only the final state against the snapshot counts, so setting a
            ' value and then restoring it in the same call marks no change. UDI names behave
            ' differently, as described below.
            For PropertyCount As Integer = 0 To PropertyNames.GetLength(0) - 1
                ' StartsWith without a StringComparison argument is culture-sensitive and
                ' case-sensitive. A name such as kafka_Acks misses the Kafka_ test and every other
                ' named case, and so falls through to the core handler.
                Dim PropertyName As String = PropertyNames(PropertyCount)
                ' PropertyValue is passed on untyped as Object. This method converts nothing for
                ' the handlers and leaves that to each of them.
                Dim PropertyValue As Object = Values(PropertyCount)

                ' Select Case True takes the first Case whose condition holds. The order of the
                ' Cases therefore decides which handler gets a name that fits more than one
                ' prefix.
                Select Case True

                    ' This case comes before the Failover_ case, so every Kafka_Failover_ setting
                    ' goes to the Kafka handler. BatchedMessages also goes here, although it has
                    ' no Kafka_ prefix.
                    Case PropertyName.StartsWith("Kafka_") OrElse PropertyName = "OutputFormat" OrElse PropertyName = "AvroSchema" OrElse PropertyName = "AvroSchemaMap" OrElse PropertyName = "BatchedMessages"
                        ' Each handler receives one name, its value and the caller's Version. The
                        ' handlers write the m_ fields, and the comparisons after the loop decide
                        ' whether that counts as a change.
                        SetProperties_Kafka(PropertyName, PropertyValue, Version)

                    Case PropertyName.StartsWith("Snowflake_")
                        ' Snowflake settings have no per-field snapshot. What
                        ' SetProperties_Snowflake alters counts as a change only if it alters
                        ' SnowflakeConfigSignature.
                        SetProperties_Snowflake(PropertyName, PropertyValue, Version)

                    Case PropertyName.StartsWith("SNMP_")
                        ' SNMP settings likewise count as changed only through
                        ' SNMPConfigSignature.
                        SetProperties_SNMP(PropertyName, PropertyValue, Version)

                    ' Failover_oBIX_LobbyUrl has to be matched here, ahead of the Failover_ case,
                    ' or the failover handler would receive it.
                    Case PropertyName.StartsWith("oBIX_") OrElse PropertyName = "Failover_oBIX_LobbyUrl"
                        ' oBIX settings likewise count as changed only through
                        ' oBIXConfigSignature.
                        SetProperties_oBIX(PropertyName, PropertyValue, Version)

                    ' This case takes every remaining Failover_ name, among them the failover
                    ' Azure, OPC UA, MTConnect, serial, certificate and Host settings.
                    ' EnableFailover has no Failover_ prefix, so it reaches the MQTT case instead.
                    Case PropertyName.StartsWith("Failover_")
                        ' Any Failover_ name not taken by an earlier case reaches this handler,
                        ' including ones no handler knows, because the Case Else is never reached
                        ' for that prefix.
                        SetProperties_Failover(PropertyName, PropertyValue, Version)

                    ' Besides the Publish_ names (the Publish_SpB_ filters among them), this case
                    ' catches every Override_ and Include_ name. It also takes Value_When_Bad,
                    ' Tags_To_Publish, MaxTagsPerPublish and the write options
                    ' WriteLatestValueOnly, ReadAfterWrite and SingleWrite.
                    Case PropertyName.StartsWith("Publish_") OrElse PropertyName = "Tags_To_Publish" OrElse PropertyName = "MaxTagsPerPublish" OrElse PropertyName = "WriteLatestValueOnly" OrElse PropertyName = "ReadAfterWrite" OrElse PropertyName = "SingleWrite" OrElse PropertyName.StartsWith("Override_") OrElse PropertyName.StartsWith("Include_") OrElse PropertyName = "Value_When_Bad" OrElse PropertyName = "Publish_All_Tags_As_One_Topic" OrElse PropertyName = "Publish_Topic_ID" OrElse PropertyName = "Publish_Include_Topic_Id" OrElse PropertyName = "Publish_Type" OrElse PropertyName = "Publish_Trigger_Tag" OrElse PropertyName = "Publish_Digital_Trigger_Type" OrElse PropertyName = "Publish_Time_of_Day"
                        ' SetProperties_Publish also receives Tags_To_Publish, whose change is
                        ' detected by the element-by-element comparison at the end rather than by
                        ' a single <> test.
                        SetProperties_Publish(PropertyName, PropertyValue, Version)

                    Case PropertyName.StartsWith("BACnet_")
                        ' No earlier case claims a name beginning with BACnet_, so every such name
                        ' arrives here.
                        SetProperties_BACnet(PropertyName, PropertyValue, Version)

                    ' The OPCUA prefix has no underscore, so every OPCUA-named setting matches,
                    ' the timeouts included. Failover_OPCUA names never get here, since the
                    ' Failover_ case is tested first. MTConnect_ settings share this handler.
                    Case PropertyName.StartsWith("OPCUA") OrElse PropertyName = "AllowInvalidCertificate" OrElse PropertyName.StartsWith("MTConnect_") OrElse PropertyName = "OPCUADisableEndpointValidation" OrElse PropertyName = "OPCUAUseUsername"
                        ' Because the test is StartsWith("OPCUA"), an OPCUA-prefixed name that
                        ' matches no known setting still goes to this handler rather than to the
                        ' core handler.
                        SetProperties_OPCUA(PropertyName, PropertyValue, Version)

                    ' MQTTPort and AWSBrokerPort go to the Azure handler, not to the MQTT case
                    ' further down, because this case is tested first. The certificate and PFX
                    ' file settings also go here.
                    Case PropertyName.StartsWith("Azure") OrElse PropertyName = "Schema_Type" OrElse PropertyName = "IoTEndPoint" OrElse PropertyName = "AWSBrokerPort" OrElse PropertyName = "MQTTPort" OrElse PropertyName = "CreateCertificate" OrElse PropertyName = "CertificateFilePath" OrElse PropertyName = "PrivateKeyFilePath" OrElse PropertyName = "PFXCertificateFilePath" OrElse PropertyName = "PFXCertificatePassword" OrElse PropertyName = "ServerCertificateFilePath" OrElse PropertyName = "ServerPFXCertificateFilePath" OrElse PropertyName = "ServerPFXCertificatePassword"
                        ' A name beginning with Azure reaches this case only if it did not start
                        ' with Failover_, so the Failover_Azure settings are already with the
                        ' failover handler.
                        SetProperties_Azure(PropertyName, PropertyValue, Version)

                    ' The DB prefix takes every name beginning with DB, such as DBProvider,
                    ' DBServerName, DBEnableSSL, DBUserName and the DB timeouts. The InfluxDB
                    ' prefix takes all InfluxDB settings. Url, SecretKey, AmazonRegion, Cluster
                    ' and AccessKey are routed here as well.
                    Case PropertyName.StartsWith("DB") OrElse PropertyName = "MySQLSSLMode" OrElse PropertyName = "CassandraPort" OrElse PropertyName = "PostgreSQLPort" OrElse PropertyName = "SQLServerPort" OrElse PropertyName = "OraclePort" OrElse PropertyName = "mySQLPort" OrElse PropertyName = "MariaDBPort" OrElse PropertyName = "OracleUseTNSNamesFile" OrElse PropertyName = "OracleTNSNamesFolder" OrElse PropertyName = "DatabaseName" OrElse PropertyName = "UseTagValueForDatabaseName" OrElse PropertyName = "TagForDatabaseName" OrElse PropertyName = "UseWinNTAuthentication" OrElse PropertyName = "TrustServerCertificate" OrElse PropertyName = "DisableWritingNullValues" OrElse PropertyName = "AllowWrites" OrElse PropertyName = "UseTagValueForDBServerName" OrElse PropertyName = "TagForDBServerName" OrElse PropertyName = "MongoDBPort" OrElse PropertyName.StartsWith("InfluxDB") OrElse PropertyName = "Url" OrElse PropertyName = "SecretKey" OrElse PropertyName = "AmazonRegion" OrElse PropertyName = "Cluster" OrElse PropertyName = "AccessKey" OrElse PropertyName = "RedshiftPort"
                        ' StartsWith("DB") is broad: any name that begins with those two capital
                        ' letters is sent to the database handler, whatever follows them.
                        SetProperties_Database(PropertyName, PropertyValue, Version)

                    ' Besides the MQTT connection options, this case receives every SpB name,
                    ' ClientID, Host, Interval, the store-and-forward options and EnableFailover.
                    ' Names starting with MQTT land here except MQTTPort, which the Azure case has
                    ' already taken.
                    Case PropertyName = "SSL" OrElse PropertyName = "TLSVersion" OrElse PropertyName = "UserName" OrElse PropertyName = "Password" OrElse PropertyName = "LastWill" OrElse PropertyName = "KeepAliveTime" OrElse PropertyName = "SessionExpiryInterval" OrElse PropertyName = "ReconnectTime" OrElse PropertyName.StartsWith("MQTT") OrElse PropertyName = "RetainMessages" OrElse PropertyName = "ClientID" OrElse PropertyName = "Host" OrElse PropertyName = "Interval" OrElse PropertyName.StartsWith("SpB") OrElse PropertyName = "AddTagsAutomatically" OrElse PropertyName = "EnableStoreAndForward" OrElse PropertyName = "LastInFirstOut" OrElse PropertyName = "EnableFailover"
                        ' This is the last named case before the UDI case. An MQTT- or
                        ' SpB-prefixed name that no earlier case took ends up here.
                        SetProperties_MQTT_SpB(PropertyName, PropertyValue, Version)

                    ' UDI settings are stored directly instead of through a handler. They are not
                    ' in the snapshot, so Changed is decided here as each one is written. A UDI
                    ' value that is set and then restored within one call still counts as a
                    ' change.
                    Case PropertyName.StartsWith("UDI_x_")
                        'try to reset UDI properties
                        If PropertyNames(PropertyCount).StartsWith("UDI_x_") Then
                            ' The group key is the part between the six-character UDI_x_ prefix
                            ' and the first "__", with "_x_" turned into a space and "_y_" into a
                            ' hyphen. For example, UDI_x_Line_x_A__Speed is cut to Line_x_A and
                            ' then becomes "Line A". A name with no "__" makes IndexOf return -1,
                            ' so Remove throws and the whole call ends in the outer Catch.
                            Dim UDIProperty As String = PropertyNames(PropertyCount).Remove(0, 6)
                            ' Remove(0, 6) drops exactly the UDI_x_ prefix, which the Case test
                            ' has already confirmed is present.
                            Dim UDIPropCharIndex As Integer = UDIProperty.IndexOf("__")
                            ' IndexOf finds only the first "__", so a name such as UDI_x_A__B__C
                            ' gets the group key A and keeps its full name as the entry key.
                            UDIProperty = UDIProperty.Remove(UDIPropCharIndex)
                            ' Both replacements are plain substring swaps, applied _x_ first, then
                            ' _y_. For example, UDI_x_Line_y_2__Speed is cut to Line_y_2 and
                            ' becomes the key "Line-2".
                            UDIProperty = UDIProperty.Replace("_x_", " ").Replace("_y_", "-")

                            ' Each group is a dictionary keyed by the full, unstripped property
                            ' name. A group that does not yet exist is created and added to
                            ' m_UDIProperties before its first value is stored.
                            Dim UDIPropertyCollection As Dictionary(Of String, Object)
                            ' Group keys are the decoded form, so two raw names that decode alike
                            ' share one group. For example, UDI_x_Line_x_A__Speed and UDI_x_Line
                            ' A__Speed both fall under "Line A".
                            If m_UDIProperties.ContainsKey(UDIProperty) Then
                                ' The cast relies on every group stored in m_UDIProperties being a
                                ' Dictionary(Of String, Object), as the groups created in the Else
                                ' branch are.
                                UDIPropertyCollection = CType(m_UDIProperties(UDIProperty), Dictionary(Of String, Object))
                            Else
                                UDIPropertyCollection = New Dictionary(Of String, Object)
                                ' The empty group is added before any value goes into it, so if a
                                ' later step throws, the group still remains in m_UDIProperties.
                                m_UDIProperties.Add(UDIProperty, UDIPropertyCollection)
                            End If

                            ' An existing entry counts as changed only when the CStr forms differ,
                            ' so 5 and "5" are equal. If either value cannot be turned into a
                            ' string, the Catch counts it as changed. The new value is stored in
                            ' both cases.
                            If UDIPropertyCollection.ContainsKey(PropertyNames(PropertyCount)) Then

                                ' This inner Try guards only the CStr comparison. An exception
                                ' there is swallowed and counted as a change, and the outer Catch
                                ' is not reached.
                                Try
                                    ' CStr(Nothing) gives Nothing, and VB string comparison treats
                                    ' Nothing as "", so replacing a stored Nothing with "" is not
                                    ' a change. Stored True and a new "True" also compare equal,
                                    ' because CStr(True) is "True".
                                    If CStr(UDIPropertyCollection.Item(PropertyNames(PropertyCount))) <> CStr(Values(PropertyCount)) Then
                                        Changed = True
                                    End If
                                Catch
                                    Changed = True
                                End Try

                                ' Item assignment overwrites the existing entry, so each group
                                ' holds at most one value per full property name, and the latest
                                ' one wins.
                                UDIPropertyCollection.Item(PropertyNames(PropertyCount)) = Values(PropertyCount)
                            Else
                                ' A name seen for the first time is always a change, whatever its
                                ' value.
                                UDIPropertyCollection.Add(PropertyNames(PropertyCount), Values(PropertyCount))
                                Changed = True
                            End If
                        End If


                    ' Every name not matched above goes to the core handler. Examples are Name,
                    ' Driver, Enable, the Comm_ flags and tags, the Modbus and serial settings,
                    ' ABDriver, the Siemens settings, IPAddress and Timeout.
                    Case Else
                        SetProperties_Core(PropertyName, PropertyValue, Version)

                End Select


            Next

            ' From here on, each snapshot is compared with its field after all handlers have run.
            ' Changed is never reset, so every comparison still runs after one has found a
            ' difference.
            If Name <> m_Name Then Changed = True
            ' String comparisons here and below use the VB <> operator, under which Nothing and ""
            ' are equal. Moving a tag field from Nothing to "" or back therefore marks no change.
            If Enable <> m_Enable Then Changed = True
            If EnableByTag <> m_EnableByTag Then Changed = True
            If EnableTag <> m_EnableTag Then Changed = True
            If GoodQualityWhenDisabled <> m_GoodQualityWhenDisabled Then Changed = True
            If Comm_BadCount <> m_Comm_BadCount Then Changed = True
            If Comm_BadCountTag <> m_Comm_BadCountTag Then Changed = True
            If Comm_BadReadCount <> m_Comm_BadReadCount Then Changed = True
            If Comm_BadReadCountTag <> m_Comm_BadReadCountTag Then Changed = True
            If Comm_BadTime <> m_Comm_BadTime Then Changed = True
            If Comm_BadTimeTag <> m_Comm_BadTimeTag Then Changed = True
            If Comm_BadWriteCount <> m_Comm_BadWriteCount Then Changed = True
            If Comm_BadWriteCountTag <> m_Comm_BadWriteCountTag Then Changed = True
            If Comm_GoodCount <> m_Comm_GoodCount Then Changed = True
            If Comm_GoodCountTag <> m_Comm_GoodCountTag Then Changed = True
            If Comm_GoodReadCount <> m_Comm_GoodReadCount Then Changed = True
            If Comm_GoodReadCountTag <> m_Comm_GoodReadCountTag Then Changed = True
            If Comm_GoodTime <> m_Comm_GoodTime Then Changed = True
            If Comm_GoodTimeTag <> m_Comm_GoodTimeTag Then Changed = True
            If Comm_GoodWriteCount <> m_Comm_GoodWriteCount Then Changed = True
            If Comm_GoodWriteCountTag <> m_Comm_GoodWriteCountTag Then Changed = True
            If Comm_CountReset <> m_Comm_CountReset Then Changed = True
            If Comm_CountResetTag <> m_Comm_CountResetTag Then Changed = True

            If Comm_Bad <> m_Comm_Bad Then Changed = True
            If Comm_BadTag <> m_Comm_BadTag Then Changed = True
            If Comm_Good <> m_Comm_Good Then Changed = True
            If Comm_GoodTag <> m_Comm_GoodTag Then Changed = True
            If Comm_Buffering <> m_Comm_Buffering Then Changed = True
            If Comm_BufferingTag <> m_Comm_BufferingTag Then Changed = True
            If MonitorFailover <> m_MonitorFailover Then Changed = True
            If FailoverStateTag <> m_FailoverStateTag Then Changed = True
            ' The force-failover switch and its tag are tested together, and a difference in
            ' either one is enough.
            If ForceFailoverByTag <> m_ForceFailoverByTag OrElse ForceFailoverTag <> m_ForceFailoverTag Then Changed = True

            ' OrElse stops at the first BACnet value that differs. The remaining tests would only
            ' set the same flag, so skipping them does not affect the result.
            If BACnet_LocalAddress <> m_BACnet_LocalAddress OrElse BACnet_LocalPort <> m_BACnet_LocalPort OrElse BACnet_UseBBMD <> m_BACnet_UseBBMD OrElse BACnet_BBMDAddress <> m_BACnet_BBMDAddress _
                  OrElse BACnet_BBMDTimeToLive <> m_BACnet_BBMDTimeToLive OrElse BACnet_DiscoveryCacheLifetime <> m_BACnet_DiscoveryCacheLifetime OrElse BACnet_EnableCOV <> m_BACnet_EnableCOV _
                  OrElse BACnet_COVLifetime <> m_BACnet_COVLifetime OrElse BACnet_MaxObjectsPerRead <> m_BACnet_MaxObjectsPerRead Then Changed = True

            ' m_Driver is read after the handlers ran, so this checks the new driver. Under a
            ' license hub, the license is refreshed only when that driver is not among those
            ' already allocated. A driver change always marks the change, whether or not the
            ' license was refreshed.
            If Driver <> m_Driver Then
                ' The allocation check uses the new driver name, read from m_Driver after the
                ' handlers ran. If UpdateLicense throws, control jumps to the outer Catch before
                ' Changed is set and before the flags are raised.
                If OASLicense.RunningUnderLicenseHub AndAlso Not OASLicense.LicenseHubResponse.AllocatedDrivers.Contains(m_Driver.ToString) Then
                    OASLicenseHub.Utils.LicenseHubUtils.UpdateLicense()
                End If

                ' Changed is set after the license step, whether or not a license hub is in use.
                Changed = True
            End If

            ' Enumerated settings such as Connection are compared by their underlying numeric
            ' values.
            If Connection <> m_Connection Then Changed = True
            If ModbusType <> m_ModbusType Then Changed = True
            If ModbusSlaveDeviceAddress <> m_ModbusSlaveDeviceAddress Then Changed = True
            If ModbusDelayBetweenPackets <> m_ModbusDelayBetweenPackets Then Changed = True
            If Simulation <> m_Simulation Then Changed = True
            If IPAddress <> m_IPAddress Then Changed = True
            ' UDIMachineName is compared here like any core field. The UDI_x_ values have already
            ' marked their own changes inside the loop.
            If UDIMachineName <> m_UDIMachineName Then Changed = True
            If TCPPortNumber <> m_TCPPortNumber Then Changed = True
            ' When OASSystem.WinOS is set, only SerialPortNumber is compared; otherwise only
            ' SerialPortName is. Changing the other one alone marks no change.
            If OASSystem.WinOS Then
                If SerialPortNumber <> m_SerialPortNumber Then Changed = True
            Else
                If SerialPortName <> m_SerialPortName Then Changed = True
            End If
            ' SerialType and ModbusEthernetType share one enumeration but are tested
            ' independently.
            If SerialType <> m_SerialType Then Changed = True
            If ModbusEthernetType <> m_ModbusEthernetType Then Changed = True
            If BaudRate <> m_BaudRate Then Changed = True
            If DataBits <> m_DataBits Then Changed = True
            If Parity <> m_Parity Then Changed = True
            If StopBits <> m_StopBits Then Changed = True
            ' The retry and offline thresholds are Integers and compare exactly.
            If NumberOfRetries <> m_NumberOfRetries Then Changed = True
            If NumberOfBadMessagesToOffline <> m_NumberOfBadMessagesToOffline Then Changed = True
            If OfflineOnError <> m_OfflineOnError Then Changed = True
            If CheckToReturnToOnlineRate <> m_CheckToReturnToOnlineRate Then Changed = True
            If ABLogixProcessorType <> m_ABLogixProcessorType Then Changed = True
            If ABClassicProcessorType <> m_ABClassicProcessorType Then Changed = True
            If SiemensProcessorType <> m_SiemensProcessorType Then Changed = True
            If SiemensLinkType <> m_SiemensLinkType Then Changed = True
            ' These are the primary backplane and slot values. Failover_Backplane and
            ' Failover_Slot are checked in the failover block further down.
            If Backplane <> m_Backplane Then Changed = True
            If Slot <> m_Slot Then Changed = True
            If SiemensRack <> m_SiemensRack Then Changed = True
            If SiemensSlot <> m_SiemensSlot Then Changed = True
            If Simulate <> m_Simulate Then Changed = True
            If Gateway <> m_Gateway Then Changed = True
            If ABDriver <> m_ABDriver Then Changed = True
            If TransactionTimeout <> m_TransactionTimeout Then Changed = True
            If ConnectionTimeout <> m_ConnectionTimeout Then Changed = True
            If AB_CSP_TCPPortNumber <> m_AB_CSP_TCPPortNumber Then Changed = True
            If AB_EIP_TCPPortNumber <> m_AB_EIP_TCPPortNumber Then Changed = True
            If ChannelsPerDriverInterface <> m_ChannelsPerDriverInterface Then Changed = True
            ' This MQTT block, SSL through RetainMessages, covers the fields written by the MQTT
            ' case of the loop, apart from MQTTProtcolVersion, which is compared further down.
            If SSL <> m_SSL Then Changed = True
            If TLSVersion <> m_TLSVersion Then Changed = True
            If UserName <> m_UserName Then Changed = True
            If Password <> m_Password Then Changed = True
            If LastWill <> m_LastWill Then Changed = True
            If KeepAliveTime <> m_KeepAliveTime Then Changed = True
            ' SessionExpiryInterval is compared as an unsigned number.
            If SessionExpiryInterval <> m_SessionExpiryInterval Then Changed = True
            If ReconnectTime <> m_ReconnectTime Then Changed = True
            If MQTTBufferTimeout <> m_MQTTBufferTimeout Then Changed = True
            If MQTTMaxBufferMessages <> m_MQTTMaxBufferMessages Then Changed = True
            If RetainMessages <> m_RetainMessages Then Changed = True

            ' The Kafka comparisons, primary and failover, go field by field. No signature is used
            ' for this group.
            If Kafka_BootstrapServers <> m_Kafka_BootstrapServers Then Changed = True
            If Kafka_SecurityProtocol <> m_Kafka_SecurityProtocol Then Changed = True
            If Kafka_SaslMechanism <> m_Kafka_SaslMechanism Then Changed = True
            If Kafka_SaslUsername <> m_Kafka_SaslUsername Then Changed = True
            If Kafka_SaslPassword <> m_Kafka_SaslPassword Then Changed = True
            If Kafka_SslCaLocation <> m_Kafka_SslCaLocation Then Changed = True
            If Kafka_SslCaPem <> m_Kafka_SslCaPem Then Changed = True
            If Kafka_Acks <> m_Kafka_Acks Then Changed = True
            If Kafka_BatchNumMessages <> m_Kafka_BatchNumMessages Then Changed = True
            If Kafka_BatchSize <> m_Kafka_BatchSize Then Changed = True
            If Kafka_ClientId <> m_Kafka_ClientId Then Changed = True
            If Kafka_CompressionType <> m_Kafka_CompressionType Then Changed = True
            ' Kafka_LingerMs is the only Double in the Kafka group, so it is subject to exact
            ' floating-point equality.
            If Kafka_LingerMs <> m_Kafka_LingerMs Then Changed = True
            If Kafka_MaxInFlight <> m_Kafka_MaxInFlight Then Changed = True
            If Kafka_MessageMaxBytes <> m_Kafka_MessageMaxBytes Then Changed = True
            If Kafka_MessageTimeoutMs <> m_Kafka_MessageTimeoutMs Then Changed = True
            If Kafka_QueueBufferingMaxKbytes <> m_Kafka_QueueBufferingMaxKbytes Then Changed = True
            If Kafka_QueueBufferingMaxMessages <> m_Kafka_QueueBufferingMaxMessages Then Changed = True
            If Kafka_RequestTimeoutMs <> m_Kafka_RequestTimeoutMs Then Changed = True
            If Kafka_SocketConnectionSetupTimeoutMs <> m_Kafka_SocketConnectionSetupTimeoutMs Then Changed = True
            If Kafka_SocketKeepaliveEnable <> m_Kafka_SocketKeepaliveEnable Then Changed = True
            If Kafka_SocketTimeoutMs <> m_Kafka_SocketTimeoutMs Then Changed = True
            If Kafka_SslCertificateLocation <> m_Kafka_SslCertificateLocation Then Changed = True
            If Kafka_SslCertificatePem <> m_Kafka_SslCertificatePem Then Changed = True
            If Kafka_SslKeyLocation <> m_Kafka_SslKeyLocation Then Changed = True
            If Kafka_SslKeyPassword <> m_Kafka_SslKeyPassword Then Changed = True
            If Kafka_SslKeyPem <> m_Kafka_SslKeyPem Then Changed = True
            If Kafka_SslKeystoreLocation <> m_Kafka_SslKeystoreLocation Then Changed = True
            If Kafka_SslKeystorePassword <> m_Kafka_SslKeystorePassword Then Changed = True
            If Kafka_TransactionTimeoutMs <> m_Kafka_TransactionTimeoutMs Then Changed = True

            ' The Kafka failover settings are compared here in the same way as the primary Kafka
            ' settings, because the same handler wrote them.
            If Kafka_Failover_BootstrapServers <> m_Kafka_Failover_BootstrapServers Then Changed = True
            If Kafka_Failover_SecurityProtocol <> m_Kafka_Failover_SecurityProtocol Then Changed = True
            If Kafka_Failover_SaslMechanism <> m_Kafka_Failover_SaslMechanism Then Changed = True
            If Kafka_Failover_SaslUsername <> m_Kafka_Failover_SaslUsername Then Changed = True
            If Kafka_Failover_SaslPassword <> m_Kafka_Failover_SaslPassword Then Changed = True
            If Kafka_Failover_SslCaLocation <> m_Kafka_Failover_SslCaLocation Then Changed = True
            If Kafka_Failover_SslCaPem <> m_Kafka_Failover_SslCaPem Then Changed = True
            If Kafka_Failover_SslCertificateLocation <> m_Kafka_Failover_SslCertificateLocation Then Changed = True
            If Kafka_Failover_SslCertificatePem <> m_Kafka_Failover_SslCertificatePem Then Changed = True
            If Kafka_Failover_SslKeyLocation <> m_Kafka_Failover_SslKeyLocation Then Changed = True
            If Kafka_Failover_SslKeyPassword <> m_Kafka_Failover_SslKeyPassword Then Changed = True
            If Kafka_Failover_SslKeyPem <> m_Kafka_Failover_SslKeyPem Then Changed = True
            If Kafka_Failover_SslKeystoreLocation <> m_Kafka_Failover_SslKeystoreLocation Then Changed = True
            If Kafka_Failover_SslKeystorePassword <> m_Kafka_Failover_SslKeystorePassword Then Changed = True

            If Kafka_AutomaticallyCreateTopics <> m_Kafka_AutomaticallyCreateTopics Then Changed = True
            If Kafka_ReplicationFactor <> m_Kafka_ReplicationFactor Then Changed = True
            If Kafka_NumberPartitions <> m_Kafka_NumberPartitions Then Changed = True
            ' OutputFormat is an enumeration, compared by value like the Kafka security and
            ' compression types above.
            If OutputFormat <> m_OutputFormat Then Changed = True
            If AvroSchema <> m_AvroSchema Then Changed = True
            If AvroSchemaMap <> m_AvroSchemaMap Then Changed = True
            ' MaxTagsPerPublish is compared here among the Kafka settings but written by the
            ' publish handler. The position of a test does not change the result, since each test
            ' only sets Changed.
            If MaxTagsPerPublish <> m_MaxTagsPerPublish Then Changed = True

            ' The Azure block covers everything the Azure case routed, including the certificate
            ' paths and passwords listed by exact name.
            If Azure_Type <> m_Azure_Type Then Changed = True
            If Schema_Type <> m_Schema_Type Then Changed = True
            If AzureEventHubHost <> m_AzureEventHubHost Then Changed = True
            If AzureTenantId <> m_AzureTenantId Then Changed = True
            If AzureClientId <> m_AzureClientId Then Changed = True
            If AzureClientSecret <> m_AzureClientSecret Then Changed = True
            If AzureSchemaGroup <> m_AzureSchemaGroup Then Changed = True
            If AzureSchemaGUID <> m_AzureSchemaGUID Then Changed = True
            If AzureIoTDeviceID <> m_AzureIoTDeviceID Then Changed = True
            If AzureIoTConnectionString <> m_AzureIoTConnectionString Then Changed = True
            If AzureIoTHubURL <> m_AzureIoTHubURL Then Changed = True
            If AzurePartitionKey <> m_AzurePartitionKey Then Changed = True
            If AzureIoTTransport <> m_AzureIoTTransport Then Changed = True
            If CreateCertificate <> m_CreateCertificate Then Changed = True
            If CertificateFilePath <> m_CertificateFilePath Then Changed = True
            If PrivateKeyFilePath <> m_PrivateKeyFilePath Then Changed = True
            If PFXCertificateFilePath <> m_PFXCertificateFilePath Then Changed = True
            If PFXCertificatePassword <> m_PFXCertificatePassword Then Changed = True
            If ServerCertificateFilePath <> m_ServerCertificateFilePath Then Changed = True
            If ServerPFXCertificateFilePath <> m_ServerPFXCertificateFilePath Then Changed = True
            If ServerPFXCertificatePassword <> m_ServerPFXCertificatePassword Then Changed = True

            ' The failover certificate settings are compared here. They were written by the
            ' failover handler, not the Azure handler.
            If Failover_CreateCertificate <> m_Failover_CreateCertificate Then Changed = True
            If Failover_CertificateFilePath <> m_Failover_CertificateFilePath Then Changed = True
            If Failover_PrivateKeyFilePath <> m_Failover_PrivateKeyFilePath Then Changed = True
            If Failover_PFXCertificateFilePath <> m_Failover_PFXCertificateFilePath Then Changed = True
            If Failover_PFXCertificatePassword <> m_Failover_PFXCertificatePassword Then Changed = True
            If Failover_ServerCertificateFilePath <> m_Failover_ServerCertificateFilePath Then Changed = True
            If Failover_ServerPFXCertificateFilePath <> m_Failover_ServerPFXCertificateFilePath Then Changed = True
            If Failover_ServerPFXCertificatePassword <> m_Failover_ServerPFXCertificatePassword Then Changed = True

            ' IoTEndPoint, AWSBrokerPort and MQTTPort were written by the Azure handler. The four
            ' core flags and Timeout that follow came from the core handler.
            If IoTEndPoint <> m_IoTEndPoint Then Changed = True
            If AWSBrokerPort <> m_AWSBrokerPort Then Changed = True
            If MQTTPort <> m_MQTTPort Then Changed = True
            If RTSEnable <> m_RTSEnable Then Changed = True
            If DisableNagle <> m_DisableNagle Then Changed = True
            If EnableSingleWrite <> m_EnableSingleWrite Then Changed = True
            If EnableMultipleWrite <> m_EnableMultipleWrite Then Changed = True
            If Timeout <> m_Timeout Then Changed = True

            ' The OPC UA and MTConnect settings checked here all came from SetProperties_OPCUA.
            If OPCUAServer <> m_OPCUAServer Then Changed = True
            If OPCUAEndPoint <> m_OPCUAEndPoint Then Changed = True
            If OPCUAUseSecurity <> m_OPCUAUseSecurity Then Changed = True
            If OPCUADomainNameSecurityOverride <> m_OPCUADomainNameSecurityOverride Then Changed = True
            If AllowInvalidCertificate <> m_AllowInvalidCertificate Then Changed = True
            If MTConnect_Enable <> m_MTConnect_Enable Then Changed = True
            If MTConnect_AddTagsAutomatically <> m_MTConnect_AddTagsAutomatically Then Changed = True
            If MTConnect_LiveDataUrl <> m_MTConnect_LiveDataUrl Then Changed = True

            ' MQTTProtcolVersion and ClientID are compared apart from the MQTT block above. Since
            ' each test only sets Changed, their position does not matter.
            If MQTTProtcolVersion <> m_MQTTProtcolVersion Then Changed = True
            If ClientID <> m_ClientID Then Changed = True

            ' The remaining OPC UA settings follow, including the Double timeouts, the UInteger
            ' notification limit and the Byte priority.
            If OPCUADisableEndpointValidation <> m_OPCUADisableEndpointValidation Then Changed = True
            If OPCUAAuthenticationType <> m_OPCUAAuthenticationType Then Changed = True
            If OPCUAUsername <> m_OPCUAUsername Then Changed = True
            If OPCUAPassword <> m_OPCUAPassword Then Changed = True
            If OPCUAPFXCertificateFilePath <> m_OPCUAPFXCertificateFilePath Then Changed = True
            If OPCUAPFXCertificatePassword <> m_OPCUAPFXCertificatePassword Then Changed = True
            If OPCUAWatchdogTimeout <> m_OPCUAWatchdogTimeout Then Changed = True
            If OPCUASessionTimeout <> m_OPCUASessionTimeout Then Changed = True
            If OPCUAOperationTimeout <> m_OPCUAOperationTimeout Then Changed = True
            If OPCUAPublishTimeout <> m_OPCUAPublishTimeout Then Changed = True
            If OPCUASecureChannelTimeout <> m_OPCUASecureChannelTimeout Then Changed = True
            If OPCUAMaxKeepAliveTime <> m_OPCUAMaxKeepAliveTime Then Changed = True
            If OPCUALifetime <> m_OPCUALifetime Then Changed = True
            If OPCUAMaxNotificationsPerPublish <> m_OPCUAMaxNotificationsPerPublish Then Changed = True
            If OPCUAPriority <> m_OPCUAPriority Then Changed = True
            If OPCUAWatchdogCycleTime <> m_OPCUAWatchdogCycleTime Then Changed = True
            If OPCUAReconnectDelay <> m_OPCUAReconnectDelay Then Changed = True
            If OPCUAReconnectTimeout <> m_OPCUAReconnectTimeout Then Changed = True
            If OPCUADefaultNamespaceIndex <> m_OPCUADefaultNamespaceIndex Then Changed = True


            ' EnableFailover was written by the MQTT handler, and the three write options by the
            ' publish handler. They are checked side by side here.
            If EnableFailover <> m_EnableFailover Then Changed = True
            If WriteLatestValueOnly <> m_WriteLatestValueOnly Then Changed = True
            If ReadAfterWrite <> m_ReadAfterWrite Then Changed = True
            If SingleWrite <> m_SingleWrite Then Changed = True
            ' The Publish_SpB_ filters are single strings, so a reordered list inside one of them
            ' still counts as a change.
            If Publish_SpB_Group_ID_Filter <> m_Publish_SpB_Group_ID_Filter Then Changed = True
            If Publish_SpB_Edge_Node_ID_Filter <> m_Publish_SpB_Edge_Node_ID_Filter Then Changed = True
            If Publish_SpB_Device_ID_Filter <> m_Publish_SpB_Device_ID_Filter Then Changed = True
            If Publish_Selected_Tags <> m_Publish_Selected_Tags Then Changed = True
            If Publish_Payload_Name <> m_Publish_Payload_Name Then Changed = True
            If Publish_Include_Payload_Timestamp <> m_Publish_Include_Payload_Timestamp Then Changed = True
            If Publish_Include_Payload_Timestamp_In_Each_Value <> m_Publish_Include_Payload_Timestamp_In_Each_Value Then Changed = True
            If Publish_Payload_Timestamp_Id <> m_Publish_Payload_Timestamp_Id Then Changed = True
            If Publish_Payload_Timestamp_Type <> m_Publish_Payload_Timestamp_Type Then Changed = True
            If Publish_Payload_Timestamp_Format <> m_Publish_Payload_Timestamp_Format Then Changed = True
            If Publish_Include_Payload_Id <> m_Publish_Include_Payload_Id Then Changed = True
            If Publish_Payload_Id_Name <> m_Publish_Payload_Id_Name Then Changed = True
            If Publish_Payload_Id <> m_Publish_Payload_Id Then Changed = True
            If Publish_Values_Id <> m_Publish_Values_Id Then Changed = True
            If Publish_Tag_Id <> m_Publish_Tag_Id Then Changed = True
            If Publish_Value_Id <> m_Publish_Value_Id Then Changed = True
            If Publish_Include_Quality <> m_Publish_Include_Quality Then Changed = True
            If Publish_Quality_Id <> m_Publish_Quality_Id Then Changed = True
            If Publish_Include_Timestamp <> m_Publish_Include_Timestamp Then Changed = True
            If Publish_Timestamp_Id <> m_Publish_Timestamp_Id Then Changed = True
            If Publish_Timestamp_Type <> m_Publish_Timestamp_Type Then Changed = True
            If Publish_Timestamp_Format <> m_Publish_Timestamp_Format Then Changed = True
            If Publish_Interval <> m_Publish_Interval Then Changed = True
            If Publish_On_Startup <> m_Publish_On_Startup Then Changed = True
            If Publish_Latest_Value_Only <> m_Publish_Latest_Value_Only Then Changed = True
            If Publish_Boolean_As_Number <> m_Publish_Boolean_As_Number Then Changed = True
            ' The override-when-bad settings combine an enumeration, a Double hold time and a
            ' Double replacement value. Each one is compared exactly.
            If Override_Value_When_Bad_Type <> m_Override_Value_When_Bad_Type Then Changed = True
            If Override_Value_Hold_Time <> m_Override_Value_Hold_Time Then Changed = True
            If Value_When_Bad <> m_Value_When_Bad Then Changed = True
            If Publish_All_Tags_As_One_Topic <> m_Publish_All_Tags_As_One_Topic Then Changed = True
            If Publish_Topic_ID <> m_Publish_Topic_ID Then Changed = True
            If Publish_Include_Topic_Id <> m_Publish_Include_Topic_Id Then Changed = True
            If Include_All_Tags_Each_Publish <> m_Include_All_Tags_Each_Publish Then Changed = True
            If Include_Tags_For_Period <> m_Include_Tags_For_Period Then Changed = True
            If Include_Tags_Time <> m_Include_Tags_Time Then Changed = True
            If Publish_Type <> m_Publish_Type Then Changed = True
            If Publish_Trigger_Tag <> m_Publish_Trigger_Tag Then Changed = True
            If Publish_Digital_Trigger_Type <> m_Publish_Digital_Trigger_Type Then Changed = True
            If Publish_Time_of_Day <> m_Publish_Time_of_Day Then Changed = True

            ' The store-and-forward switches were written by the MQTT handler.
            If EnableStoreAndForward <> m_EnableStoreAndForward Then Changed = True
            If LastInFirstOut <> m_LastInFirstOut Then Changed = True
            ' The failover serial port follows the same rule as the main port: the number when
            ' OASSystem.WinOS is set, the name otherwise.
            If OASSystem.WinOS Then
                If Failover_SerialPortNumber <> m_Failover_SerialPortNumber Then Changed = True
            Else
                If Failover_SerialPortName <> m_Failover_SerialPortName Then Changed = True
            End If
            ' The rest of the failover serial settings are compared on every platform. Only the
            ' port number or the port name depends on OASSystem.WinOS.
            If Failover_BaudRate <> m_Failover_BaudRate Then Changed = True
            If Failover_Parity <> m_Failover_Parity Then Changed = True
            If Failover_DataBits <> m_Failover_DataBits Then Changed = True
            If Failover_StopBits <> m_Failover_StopBits Then Changed = True
            If Failover_RTSEnable <> m_Failover_RTSEnable Then Changed = True
            If Failover_IPAddress <> m_Failover_IPAddress Then Changed = True
            If Failover_AWSBrokerPort <> m_Failover_AWSBrokerPort Then Changed = True
            If Failover_TCPPortNumber <> m_Failover_TCPPortNumber Then Changed = True
            If Failover_MQTTPort <> m_Failover_MQTTPort Then Changed = True
            If Failover_AB_CSP_TCPPortNumber <> m_Failover_AB_CSP_TCPPortNumber Then Changed = True
            If Failover_AB_EIP_TCPPortNumber <> m_Failover_AB_EIP_TCPPortNumber Then Changed = True
            If Failover_Backplane <> m_Failover_Backplane Then Changed = True
            If Failover_Slot <> m_Failover_Slot Then Changed = True
            If Failover_SiemensRack <> m_Failover_SiemensRack Then Changed = True
            If Failover_SiemensSlot <> m_Failover_SiemensSlot Then Changed = True
            ' The failover credentials and Azure settings are compared as plain strings, with the
            ' same Nothing-equals-"" rule.
            If Failover_UserName <> m_Failover_UserName Then Changed = True
            If Failover_Password <> m_Failover_Password Then Changed = True
            If Failover_AzureEventHubHost <> m_Failover_AzureEventHubHost Then Changed = True
            If Failover_AzureTenantId <> m_Failover_AzureTenantId Then Changed = True
            If Failover_AzureClientId <> m_Failover_AzureClientId Then Changed = True
            If Failover_AzureClientSecret <> m_Failover_AzureClientSecret Then Changed = True
            If Failover_AzureSchemaGroup <> m_Failover_AzureSchemaGroup Then Changed = True
            If Failover_AzureSchemaGUID <> m_Failover_AzureSchemaGUID Then Changed = True
            If Failover_AzureIoTDeviceID <> m_Failover_AzureIoTDeviceID Then Changed = True
            If Failover_AzureIoTConnectionString <> m_Failover_AzureIoTConnectionString Then Changed = True
            If Failover_AzureIoTHubURL <> m_Failover_AzureIoTHubURL Then Changed = True
            If Failover_AzurePartitionKey <> m_Failover_AzurePartitionKey Then Changed = True
            If Failover_AzureIoTTransport <> m_Failover_AzureIoTTransport Then Changed = True
            If Failover_IoTEndPoint <> m_Failover_IoTEndPoint Then Changed = True
            ' The failover OPC UA and MTConnect settings belong to the failover handler, because
            ' the Failover_ case precedes the OPCUA case.
            If Failover_OPCUAServer <> m_Failover_OPCUAServer Then Changed = True
            If Failover_OPCUAEndPoint <> m_Failover_OPCUAEndPoint Then Changed = True
            If Failover_OPCUAAuthenticationType <> m_Failover_OPCUAAuthenticationType Then Changed = True
            If Failover_OPCUAUsername <> m_Failover_OPCUAUsername Then Changed = True
            If Failover_OPCUAPassword <> m_Failover_OPCUAPassword Then Changed = True
            If Failover_OPCUAPFXCertificateFilePath <> m_Failover_OPCUAPFXCertificateFilePath Then Changed = True
            If Failover_OPCUAPFXCertificatePassword <> m_Failover_OPCUAPFXCertificatePassword Then Changed = True
            If Failover_OPCUAUseSecurity <> m_Failover_OPCUAUseSecurity Then Changed = True
            If Failover_MTConnect_LiveDataUrl <> m_Failover_MTConnect_LiveDataUrl Then Changed = True
            ' Interval is a Double and compares exactly. Host and Failover_Host are compared
            ' separately.
            If Interval <> m_Interval Then Changed = True
            If Host <> m_Host Then Changed = True
            If Failover_Host <> m_Failover_Host Then Changed = True
            ' The SpB mode, host, subscription, version and reorder timeout are single values. The
            ' SpB filter arrays get their own comparison below.
            If SpBMode <> m_SpBMode Then Changed = True

            If SpBSCADAHostMode <> m_SpBSCADAHostMode Then Changed = True
            If SpBSCADAHostID <> m_SpBSCADAHostID Then Changed = True
            If SpBSubscribe <> m_SpBSubscribe Then Changed = True
            If SpBVersion <> m_SpBVersion Then Changed = True
            If SpBReorderTimeout <> m_SpBReorderTimeout Then Changed = True

            If AddTagsAutomatically <> m_AddTagsAutomatically Then Changed = True

            ' Database strings are compared as text, so a value written in a different form marks
            ' a change even when it means the same thing.
            If DBProvider <> m_DBProvider Then Changed = True
            If DBServerName <> m_DBServerName Then Changed = True
            If UseTagValueForDBServerName <> m_UseTagValueForDBServerName Then Changed = True
            If TagForDBServerName <> m_TagForDBServerName Then Changed = True
            If DBEnableSSL <> m_DBEnableSSL Then Changed = True
            If DBSSLCertificate <> m_DBSSLCertificate Then Changed = True
            If DBSSLKey <> m_DBSSLKey Then Changed = True
            If MySQLSSLMode <> m_MySQLSSLMode Then Changed = True
            ' The port fields in this run are Strings, so "1433" and " 1433" are different values
            ' here.
            If CassandraPort <> m_CassandraPort Then Changed = True
            If PostgreSQLPort <> m_PostgreSQLPort Then Changed = True
            If SQLServerPort <> m_SQLServerPort Then Changed = True
            If OraclePort <> m_OraclePort Then Changed = True

            If mySQLPort <> m_mySQLPort Then Changed = True
            If MariaDBPort <> m_MariaDBPort Then Changed = True
            ' MongoDBPort, InfluxDBPort and RedshiftPort are Integers, so only their numeric
            ' values count.
            If MongoDBPort <> m_MongoDBPort Then Changed = True

            If InfluxDBPort <> m_InfluxDBPort Then Changed = True
            If InfluxDBVersion <> m_InfluxDBVersion Then Changed = True
            If InfluxDBUrl <> m_InfluxDBUrl Then Changed = True
            If InfluxDBBucket <> m_InfluxDBBucket Then Changed = True
            If InfluxDBOrg <> m_InfluxDBOrg Then Changed = True
            If InfluxDBToken <> m_InfluxDBToken Then Changed = True

            If Url <> m_Url Then Changed = True
            If SecretKey <> m_SecretKey Then Changed = True
            If AmazonRegion <> m_AmazonRegion Then Changed = True
            If Cluster <> m_Cluster Then Changed = True
            If AccessKey <> m_AccessKey Then Changed = True
            If RedshiftPort <> m_RedshiftPort Then Changed = True

            If OracleUseTNSNamesFile <> m_OracleUseTNSNamesFile Then Changed = True
            If OracleTNSNamesFolder <> m_OracleTNSNamesFolder Then Changed = True
            If DatabaseName <> m_DatabaseName Then Changed = True
            If UseTagValueForDatabaseName <> m_UseTagValueForDatabaseName Then Changed = True
            If TagForDatabaseName <> m_TagForDatabaseName Then Changed = True
            If UseWinNTAuthentication <> m_UseWinNTAuthentication Then Changed = True
            If DBUserName <> m_DBUserName Then Changed = True
            If DBPassword <> m_DBPassword Then Changed = True
            If TrustServerCertificate <> m_TrustServerCertificate Then Changed = True
            ' The database timeouts are Strings too, so "30" and "30.0" count as different.
            If DBConnectTimeout <> m_DBConnectTimeout Then Changed = True
            If DBReconnectTime <> m_DBReconnectTime Then Changed = True
            If DBTimeout <> m_DBTimeout Then Changed = True
            If DisableWritingNullValues <> m_DisableWritingNullValues Then Changed = True
            If AllowWrites <> m_AllowWrites Then Changed = True

            ' Nothing and an empty array count as equal here. The three outer tests let Nothing on
            ' one side pass only when the other side is Nothing or has length 0. Otherwise the
            ' arrays need the same length and the same strings in the same order, so reordering
            ' the filters marks a change. The same pattern repeats for the other three filter
            ' lists.
            If SpBFilterGroups IsNot Nothing OrElse m_SpBFilterGroups IsNot Nothing Then
                ' Worked case: the snapshot is Nothing and a handler assigned an empty array. The
                ' outer test passes, this test is then False because the new array has length 0,
                ' and no change is marked.
                If SpBFilterGroups IsNot Nothing OrElse m_SpBFilterGroups.Length <> 0 Then
                    ' Worked case: the snapshot is {"G1"} and the field is now Nothing. Both tests
                    ' so far pass, because the snapshot length is 1, and the next test sends
                    ' control to the Else, which marks the change.
                    If m_SpBFilterGroups IsNot Nothing OrElse SpBFilterGroups.Length <> 0 Then
                        ' From here both arrays exist, and the comparison is first by length, then
                        ' element by element.
                        If SpBFilterGroups IsNot Nothing AndAlso m_SpBFilterGroups IsNot Nothing Then
                            If SpBFilterGroups.Length <> m_SpBFilterGroups.Length Then
                                Changed = True
                            Else
                                ' The loop stops at the first differing element. Element
                                ' comparison follows the string rules, so a Nothing entry equals a
                                ' "" entry. For example, {"G1","G2"} against {"G2","G1"} differs
                                ' at index 0.
                                For c As Integer = 0 To SpBFilterGroups.Length - 1
                                    If SpBFilterGroups(c) <> m_SpBFilterGroups(c) Then
                                        Changed = True
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            ' One array is Nothing and the other has at least one element, which
                            ' always counts as a change.
                            Changed = True
                        End If
                    End If
                End If
            End If
            ' The edge-node filter uses the same four-level test: Nothing and empty match, and
            ' otherwise length and ordered content must match.
            If SpBFilterEdgeNodes IsNot Nothing OrElse m_SpBFilterEdgeNodes IsNot Nothing Then
                If SpBFilterEdgeNodes IsNot Nothing OrElse m_SpBFilterEdgeNodes.Length <> 0 Then
                    If m_SpBFilterEdgeNodes IsNot Nothing OrElse SpBFilterEdgeNodes.Length <> 0 Then
                        If SpBFilterEdgeNodes IsNot Nothing AndAlso m_SpBFilterEdgeNodes IsNot Nothing Then
                            If SpBFilterEdgeNodes.Length <> m_SpBFilterEdgeNodes.Length Then
                                Changed = True
                            Else
                                For c As Integer = 0 To SpBFilterEdgeNodes.Length - 1
                                    If SpBFilterEdgeNodes(c) <> m_SpBFilterEdgeNodes(c) Then
                                        Changed = True
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            Changed = True
                        End If
                    End If
                End If
            End If
            ' The device filter follows the identical pattern.
            If SpBFilterDevices IsNot Nothing OrElse m_SpBFilterDevices IsNot Nothing Then
                If SpBFilterDevices IsNot Nothing OrElse m_SpBFilterDevices.Length <> 0 Then
                    If m_SpBFilterDevices IsNot Nothing OrElse SpBFilterDevices.Length <> 0 Then
                        If SpBFilterDevices IsNot Nothing AndAlso m_SpBFilterDevices IsNot Nothing Then
                            If SpBFilterDevices.Length <> m_SpBFilterDevices.Length Then
                                Changed = True
                            Else
                                For c As Integer = 0 To SpBFilterDevices.Length - 1
                                    If SpBFilterDevices(c) <> m_SpBFilterDevices(c) Then
                                        Changed = True
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            Changed = True
                        End If
                    End If
                End If
            End If
            ' The excluded-metrics list follows the identical pattern as well.
            If SpBExcludeMetrics IsNot Nothing OrElse m_SpBExcludeMetrics IsNot Nothing Then
                If SpBExcludeMetrics IsNot Nothing OrElse m_SpBExcludeMetrics.Length <> 0 Then
                    If m_SpBExcludeMetrics IsNot Nothing OrElse SpBExcludeMetrics.Length <> 0 Then
                        If SpBExcludeMetrics IsNot Nothing AndAlso m_SpBExcludeMetrics IsNot Nothing Then
                            If SpBExcludeMetrics.Length <> m_SpBExcludeMetrics.Length Then
                                Changed = True
                            Else
                                For c As Integer = 0 To SpBExcludeMetrics.Length - 1
                                    If SpBExcludeMetrics(c) <> m_SpBExcludeMetrics(c) Then
                                        Changed = True
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            Changed = True
                        End If
                    End If
                End If
            End If


            ' A differing signature marks the change without showing which Snowflake, SNMP or oBIX
            ' setting moved.
            If SnowflakeConfig <> SnowflakeConfigSignature() Then Changed = True

            ' The SNMP signature is recomputed now, after all handlers ran, and matched against
            ' the copy taken before the loop. Any exception from the signature function ends the
            ' call in the outer Catch.
            If SNNPConfig <> SNMPConfigSignature() Then Changed = True

            ' The oBIX signature is checked the same way.
            If oBIXConfig <> oBIXConfigSignature() Then Changed = True

            ' Tags_To_Publish is compared only when nothing else has changed, since the result
            ' could not alter Changed otherwise. Two Nothing lists are equal. Unlike the SpB
            ' filters, Nothing against any array, even an empty one, counts as a change.
            If Not Changed AndAlso Not (Tags_To_Publish Is Nothing And m_Tags_To_Publish Is Nothing) Then
                ' Worked case: the field was Nothing before the call and a handler assigned a
                ' zero-length array. The snapshot is Nothing and the field is not, so this counts
                ' as a change.
                If Tags_To_Publish Is Nothing Then
                    Changed = True
                ElseIf m_Tags_To_Publish Is Nothing Then
                    Changed = True
                ElseIf Tags_To_Publish.GetLength(0) <> m_Tags_To_Publish.GetLength(0) Then
                    Changed = True
                Else
                    ' Entries are compared by position on both AliasName and TagName, so
                    ' reordering the list marks a change. Or evaluates both sides, so a Nothing
                    ' entry in either list throws and ends the call in the outer Catch.
                    For SelectedTagCount As Integer = 0 To m_Tags_To_Publish.GetLength(0) - 1
                        ' The two lists have equal length at this point, so indexing both with a
                        ' bound taken from m_Tags_To_Publish stays in range.
                        If Tags_To_Publish(SelectedTagCount).AliasName <> m_Tags_To_Publish(SelectedTagCount).AliasName _
                        Or Tags_To_Publish(SelectedTagCount).TagName <> m_Tags_To_Publish(SelectedTagCount).TagName Then
                            Changed = True
                            ' The first mismatch is enough, and Exit For skips the rest of the
                            ' list.
                            Exit For
                        End If
                    Next
                End If
            End If

            ' The log is written only when something changed, transaction logging is on and the
            ' driver name starts with UDI. It lists every name and value passed in, changed or
            ' not.
            If Changed And ModuleCommon.m_LogUDITransactions AndAlso m_Driver.StartsWith("UDI") Then
                ' The whole log entry is built in one StringBuilder and handed over in a single
                ' call, so the lines of one call stay together.
                Dim sb As New System.Text.StringBuilder
                sb.AppendLine("Set Driver Interface Properites:")
                For i As Integer = 0 To PropertyNames.GetLength(0) - 1
                    ' A Nothing value makes ToString throw. The Catch writes the exception message
                    ' for that entry, and the loop goes on with the next name.
                    Try
                        ' Each entry is a space, the name, a colon and the value on one line.
                        sb.Append(" ")
                        sb.Append(PropertyNames(i))
                        sb.Append(": ")
                        ' Masking goes by the upper-cased name, so case does not matter. For
                        ' example, Kafka_SslKeyPem becomes KAFKA_SSLKEYPEM, contains KEYPEM and is
                        ' written as ********. Values whose names contain none of the six markers
                        ' are written as they are.
                        Dim LogName As String = If(PropertyNames(i), "").ToUpperInvariant
                        ' UDI_x_ values are checked against the same six markers, so a UDI name
                        ' containing, for instance, Password is masked just like a built-in
                        ' setting.
                        If LogName.Contains("PASSWORD") OrElse LogName.Contains("SECRET") OrElse LogName.Contains("TOKEN") OrElse LogName.Contains("CONNECTIONSTRING") OrElse LogName.Contains("KEYPEM") OrElse LogName.Contains("ACCESSKEY") Then
                            sb.AppendLine("********")
                        Else
                            ' Unmasked values are written through ToString, so their text is
                            ' whatever the value's type gives.
                            sb.AppendLine(Values(i).ToString)
                        End If
                    Catch ex As Exception
                        sb.Append("Exception: ")
                        sb.AppendLine(ex.Message)
                    End Try
                Next
                ' The empty line closes the block and separates it from the next logged call.
                sb.AppendLine("")
                ' OASLogs.LogUDITransaction receives the finished block as one string.
                OASLogs.LogUDITransaction(sb.ToString)
            End If

            ' m_SystemErrorConfig04 latches the error state so that a run of failing calls logs
            ' the exception only once. The first successful call after a failure clears the latch
            ' and logs one OK message.
            If m_SystemErrorConfig04 Then
                ' The latch is cleared before the OK entry is written. The next failure will
                ' therefore be logged again.
                m_SystemErrorConfig04 = False
                ' The OK entry uses the same source, name and code "Configuration - 004" as the
                ' failure entry below. The second argument is False here and True there, so the
                ' two entries pair up as recovery and error.
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 004", 4, "ClassDriverInterface: SetProperties: OK", False, False, "")
            End If

            ' Both flags are only ever set to True here; this method never clears them.
            If Changed Then
                ' PropertyChanged is this instance's own flag, and it stays set until some other
                ' code clears it.
                PropertyChanged = True
                ' ADriverPropertyChanged is reached through OASDrivers rather than through this
                ' instance. A change in any interface that calls this method sets the same flag.
                OASDrivers.ADriverPropertyChanged = True
            End If

        Catch ex As Exception

            ' This is logged only on the first failure since the last success. Later failures stay
            ' silent until a successful call resets the latch.
            If Not m_SystemErrorConfig04 Then
                ' The latch is set before the log call, so the latch stays set even if the logging
                ' itself fails.
                m_SystemErrorConfig04 = True
                ' StackFrame(0, True) captures this method's own frame, with file and line details
                ' when debug symbols are present, so the entry points at SetProperties rather than
                ' at the code that called it.
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 004", 4, "ClassDriverInterface: SetProperties: Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If

        End Try
    End Sub
#End Region


#End Region

End Class
