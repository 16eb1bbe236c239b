' Flattens the driver interface's configuration into one positional List(Of Object) for storage or
' transfer to a proxy, where each value's meaning comes only from its index. The list opens with a
' validity flag, a fixed number and a length slot that is filled in last. Every setting then
' follows in a fixed order: enums as integers or member names, and two variable-length sections
' each preceded by their own count. Any exception while building discards the partial list and
' returns a one-item list holding False instead. A member flag shared across calls makes success
' and failure each log once per change of state rather than on every call.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.Threading.Timer
Imports System.Math
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices

Partial Class ClassDriverInterface
    Implements ISerializable
    Implements IDriverInterface


#Region "Get Data For Proxy"

    ''' <summary>
    ''' Builds the list from the instance's m_ fields at the moment of the call and caches nothing,
    ''' so each call reflects the current settings. Readers decode strictly by position, so a new
    ''' setting must be appended near the end, before the length write-back. A setting that is
    ''' dropped needs a value kept in its slot, as the empty strings and constants here do, because
    ''' inserting or removing a slot shifts every later index.
    ''' </summary>
    Friend Function GetDataToStore() As List(Of Object)

        ' One handler covers the whole build, so a failure at any step abandons everything added
        ' so far and the Catch branch returns its own list instead.
        Try

            Dim DataToStore As New List(Of Object)
            ' A fixed constant, not read from any setting, so every successful list carries the
            ' same value at index 1 whatever driver is configured.
            Dim DriverNumber As Integer = 107 'FENREVEL Config Version

            ' Index 0 is True here and False in the error list, so a consumer can tell a usable
            ' list from a failed one by its first entry alone.
            DataToStore.Add(True) 'Valid Data Received Flag
            DataToStore.Add(DriverNumber)

            ' Count is 2 at this point, so the length always lives at index 2; the -1 added next
            ' is replaced by the write-back before the list is returned on the success path.
            Dim LengthPlaceHolder As Integer = DataToStore.Count
            DataToStore.Add(-1) 'Place holder for length; will fill in at end

            ' The name sits at index 3, after the flag, the constant and the length slot.
            DataToStore.Add(m_Name)

            ' Maps the driver name to an integer code that is stored just before the name itself.
            ' A name not listed here leaves the default 0, the same code as Modbus. Several names
            ' share a code: ABLogix and ABSmart both give 1, and two other names both give 5. The
            ' code alone cannot tell those names apart, so the string in the next slot is what
            ' distinguishes them.
            Dim BackwardCompatible_Driver_Protocol As Integer = 0
            Select Case m_Driver
                Case "Modbus"
                    BackwardCompatible_Driver_Protocol = 0
                Case "ABLogix", "ABSmart"
                    BackwardCompatible_Driver_Protocol = 1
                Case "ABClassic"
                    BackwardCompatible_Driver_Protocol = 2
                Case "Siemens"
                    BackwardCompatible_Driver_Protocol = 3
                Case "MQTT"
                    BackwardCompatible_Driver_Protocol = 4
                Case "AzureIoT"
                    BackwardCompatible_Driver_Protocol = 5
                Case "AzureIoTEdge"
                    BackwardCompatible_Driver_Protocol = 5
                Case "AWSIoTGateway"
                    BackwardCompatible_Driver_Protocol = 6
                Case "CANBus"
                    BackwardCompatible_Driver_Protocol = 7
                Case "OPCUA"
                    BackwardCompatible_Driver_Protocol = 11
            End Select

            DataToStore.Add(BackwardCompatible_Driver_Protocol)
            DataToStore.Add(m_Driver)


            ' Enum-typed settings written through CInt are stored as their integer values, so
            ' renumbering those enum members changes what a stored list means. The enums written
            ' later with ToString are stored by member name instead.
            DataToStore.Add(CInt(m_Connection))
            DataToStore.Add(CInt(m_Simulation))
            DataToStore.Add(m_IPAddress)
            DataToStore.Add(m_TCPPortNumber)
            DataToStore.Add(m_SerialPortNumber)
            DataToStore.Add(m_NumberOfRetries)
            DataToStore.Add(m_NumberOfBadMessagesToOffline)
            DataToStore.Add(m_CheckToReturnToOnlineRate)
            DataToStore.Add(CInt(m_SerialType))
            DataToStore.Add(CInt(m_BaudRate))
            DataToStore.Add(CInt(m_DataBits))
            DataToStore.Add(CInt(m_Parity))
            DataToStore.Add(CInt(m_StopBits))
            DataToStore.Add(CInt(m_ABLogixProcessorType))
            DataToStore.Add(CInt(m_ABClassicProcessorType))
            DataToStore.Add(m_Backplane)
            DataToStore.Add(m_Slot)
            ' A literal True, written whatever the configuration, holding this slot's position.
            DataToStore.Add(True)
            DataToStore.Add(m_Gateway)
            DataToStore.Add(CInt(m_ABDriver))
            DataToStore.Add(m_TransactionTimeout)
            DataToStore.Add(m_ConnectionTimeout)
            DataToStore.Add(m_AB_CSP_TCPPortNumber)
            DataToStore.Add(m_AB_EIP_TCPPortNumber)
            DataToStore.Add(CInt(m_ModbusEthernetType))
            DataToStore.Add(m_Simulate)
            DataToStore.Add(CInt(m_SiemensProcessorType))
            DataToStore.Add(m_SiemensRack)
            DataToStore.Add(m_SiemensSlot)
            DataToStore.Add(m_ChannelsPerDriverInterface)
            DataToStore.Add(m_SSL)

            DataToStore.Add(m_UserName)
            DataToStore.Add(m_Password)
            DataToStore.Add(m_LastWill)
            DataToStore.Add(m_KeepAliveTime)
            DataToStore.Add(m_ReconnectTime)

            DataToStore.Add(m_AzureIoTDeviceID)
            DataToStore.Add(m_AzureIoTConnectionString)
            DataToStore.Add(m_AzureIoTHubURL)
            DataToStore.Add(CInt(m_AzureIoTTransport))

            DataToStore.Add(m_CertificateFilePath)
            DataToStore.Add(m_PrivateKeyFilePath)

            DataToStore.Add(m_IoTEndPoint)
            DataToStore.Add(m_AWSBrokerPort)

            DataToStore.Add(m_RTSEnable)
            DataToStore.Add(m_Timeout)

            DataToStore.Add(m_OPCUAServer)
            DataToStore.Add(m_OPCUAUseSecurity)
            DataToStore.Add(m_OPCUADomainNameSecurityOverride)
            DataToStore.Add(m_ClientID)

            ' The empty string keeps the slot of a setting that is no longer written, so every
            ' later index stays where readers expect it.
            DataToStore.Add("") '**************  OBSOLETE!!!  *************  'm_SelectedSecurityPolicy
            ' Stored as a Boolean derived from the authentication type: True only when it equals
            ' Username, False for any other type. The full type is also written further on as an
            ' integer.
            DataToStore.Add(m_OPCUAAuthenticationType = ClassFENREVELProperties.OPCUAAuthenticationTypes.Username) 'm_UseUserNameAndPassword
            DataToStore.Add(m_OPCUAUsername)
            DataToStore.Add(m_OPCUAPassword)
            DataToStore.Add(CInt(m_ModbusType))
            DataToStore.Add(m_ModbusSlaveDeviceAddress)
            DataToStore.Add(CInt(m_SiemensLinkType))

            'User Defined Information Properties
            Dim UDICountPlaceHolder As Integer = DataToStore.Count
            DataToStore.Add(m_UDIProperties.Count)
            Dim UDIWrittenCount As Integer = 0
            ' The count slot is written before the entries and set afterwards to the number of
            ' pairs written. Each entry adds two values, name then
            ' dictionary, so a reader takes that many pairs after it. If m_UDIProperties is
            ' Nothing, reading Count throws and the whole call returns the error list.
            If m_UDIProperties.Count > 0 Then
                ' Pairs are added in the dictionary's enumeration order.
                For Each UDIItem As KeyValuePair(Of String, Object) In m_UDIProperties
                    Try
                        Dim PropertyName As String = UDIItem.Key
                        ' The Object value is converted to a dictionary here, before anything is
                        ' added. An entry whose value is not a Dictionary(Of String, Object)
                        ' therefore throws inside the inner Try and is skipped whole, never
                        ' leaving a name without its dictionary. A value of Nothing converts
                        ' without error and is written and counted.
                        Dim PropertyValue As Dictionary(Of String, Object) = UDIItem.Value
                        DataToStore.Add(PropertyName)
                        DataToStore.Add(PropertyValue)
                        ' Counted only after both Adds succeed, so the number written back matches
                        ' the pairs actually present. Example: with three entries where the second
                        ' holds a list rather than a dictionary, two pairs are written and the
                        ' count slot becomes 2.
                        UDIWrittenCount += 1
                    Catch
                    End Try
                Next
            End If
            DataToStore(UDICountPlaceHolder) = UDIWrittenCount
            'Machine Name
            DataToStore.Add(m_UDIMachineName)

            'MQTT Buffer
            DataToStore.Add(m_MQTTBufferTimeout)
            DataToStore.Add(m_MQTTMaxBufferMessages)

            ' This 0, and the two large constants a few slots below, are fixed literals rather
            ' than settings; they fill slots readers expect and should stay in place.
            DataToStore.Add(0)
            DataToStore.Add(m_ModbusDelayBetweenPackets)
            DataToStore.Add(m_OPCUAEndPoint)
            DataToStore.Add(m_AllowInvalidCertificate)
            DataToStore.Add(100000000)
            DataToStore.Add(100000000)

            'MTConnect
            DataToStore.Add(m_MTConnect_Enable)
            DataToStore.Add(m_MTConnect_AddTagsAutomatically)
            ' Two empty strings occupy fixed slots between the surrounding MTConnect settings and
            ' are written regardless of state.
            DataToStore.Add("")
            DataToStore.Add("")
            DataToStore.Add(m_MTConnect_LiveDataUrl)

            DataToStore.Add(m_MQTTPort)

            ' A literal written in this slot whatever any setting holds; the same literal appears
            ' again in the failover group.
            DataToStore.Add(22001) 'Placeholder for Failover MQTT Port


            ''******* NEW 1611 *********
            DataToStore.Add(m_OPCUAWatchdogTimeout)
            DataToStore.Add(m_OPCUASessionTimeout)

            'Multi-Write Related
            DataToStore.Add(m_OPCUAWatchdogCycleTime)
            DataToStore.Add(m_OPCUAReconnectDelay)
            DataToStore.Add(m_OPCUAReconnectTimeout)
            DataToStore.Add(m_EnableSingleWrite)

            'X6-186
            DataToStore.Add(m_SerialPortName)

            ' The failover group repeats many primary settings from their m_Failover_ fields, in
            ' largely the same order, so a reader can fill a second connection profile. It follows
            ' the same integer and placeholder conventions as the primary group.
            DataToStore.Add(m_EnableFailover)
            DataToStore.Add(m_Failover_IPAddress)
            DataToStore.Add(m_Failover_TCPPortNumber)
            DataToStore.Add(m_Failover_SerialPortNumber)
            DataToStore.Add(CInt(m_Failover_BaudRate))
            DataToStore.Add(CInt(m_Failover_DataBits))
            DataToStore.Add(CInt(m_Failover_Parity))
            DataToStore.Add(CInt(m_Failover_StopBits))
            DataToStore.Add(m_Failover_Backplane)
            DataToStore.Add(m_Failover_Slot)
            DataToStore.Add(m_Failover_AB_CSP_TCPPortNumber)
            DataToStore.Add(m_Failover_AB_EIP_TCPPortNumber)
            DataToStore.Add(m_Failover_SiemensRack)
            DataToStore.Add(m_Failover_SiemensSlot)

            DataToStore.Add(m_Failover_UserName)
            DataToStore.Add(m_Failover_Password)

            DataToStore.Add(m_Failover_AzureIoTDeviceID)
            DataToStore.Add(m_Failover_AzureIoTConnectionString)
            DataToStore.Add(m_Failover_AzureIoTHubURL)
            DataToStore.Add(CInt(m_Failover_AzureIoTTransport))

            DataToStore.Add(m_Failover_CertificateFilePath)
            DataToStore.Add(m_Failover_PrivateKeyFilePath)

            DataToStore.Add(m_Failover_IoTEndPoint)
            DataToStore.Add(m_Failover_AWSBrokerPort)

            DataToStore.Add(m_Failover_RTSEnable)

            DataToStore.Add(m_Failover_OPCUAServer)
            DataToStore.Add(m_Failover_OPCUAUseSecurity)
            ' The same empty placeholder and derived Boolean as the primary OPC UA group, here
            ' computed from the failover authentication type.
            DataToStore.Add("") '**************  OBSOLETE!!!  *************  'm_Failover_SelectedSecurityPolicy
            DataToStore.Add(m_Failover_OPCUAAuthenticationType = ClassFENREVELProperties.OPCUAAuthenticationTypes.Username) 'm_Failover_UseUserNameAndPassword
            DataToStore.Add(m_Failover_OPCUAUsername)
            DataToStore.Add(m_Failover_OPCUAPassword)
            DataToStore.Add(m_Failover_OPCUAEndPoint)

            DataToStore.Add(m_Failover_MTConnect_LiveDataUrl)

            DataToStore.Add(m_Failover_MQTTPort)

            DataToStore.Add(22001)

            'X6-186
            DataToStore.Add(m_Failover_SerialPortName)

            ' Written once; the settings from here on to the Kafka groups have no failover copies.
            DataToStore.Add(m_Interval)

            DataToStore.Add(m_OPCUADefaultNamespaceIndex)

            'X5-7
            DataToStore.Add(m_EnableStoreAndForward)

            'WIS-1683
            DataToStore.Add(m_CreateCertificate)
            DataToStore.Add(m_PFXCertificateFilePath)
            DataToStore.Add(m_Failover_CreateCertificate)
            DataToStore.Add(m_Failover_PFXCertificateFilePath)

            'X6-693
            DataToStore.Add(m_WriteLatestValueOnly)

            'X7-879
            DataToStore.Add(m_ReadAfterWrite)

            'X7-1046
            DataToStore.Add(m_SingleWrite)

            'X7-846
            DataToStore.Add(m_Publish_Selected_Tags)
            ' The tag list is written as a count followed by TagName then AliasName for each
            ' element, so a reader takes twice the count in values after it. A Nothing array gives
            ' a count of 0 and no pairs, the same as an empty one. Example: two tags write 2, then
            ' name1, alias1, name2, alias2.
            Dim TagsToPublishCount As Integer = 0
            If Not m_Tags_To_Publish Is Nothing Then TagsToPublishCount = m_Tags_To_Publish.Length
            DataToStore.Add(TagsToPublishCount)
            If TagsToPublishCount > 0 Then
                Dim x As Integer
                For x = 0 To TagsToPublishCount - 1
                    ' Each element's members are read with no inner Try. If reading one throws,
                    ' the outer handler returns the error list rather than skipping that tag,
                    ' unlike the user-defined properties above.
                    DataToStore.Add(m_Tags_To_Publish(x).TagName)
                    DataToStore.Add(m_Tags_To_Publish(x).AliasName)
                Next
            End If


            'X8-601 MQTT message format
            DataToStore.Add(m_Publish_Tag_Id)
            DataToStore.Add(m_Publish_Value_Id)
            DataToStore.Add(m_Publish_Include_Quality)
            DataToStore.Add(m_Publish_Quality_Id)
            DataToStore.Add(m_Publish_Include_Timestamp)
            DataToStore.Add(m_Publish_Timestamp_Id)
            DataToStore.Add(m_Publish_Timestamp_Format)
            DataToStore.Add(m_Publish_Interval)
            DataToStore.Add(m_Publish_Latest_Value_Only)
            DataToStore.Add(m_Publish_All_Tags_As_One_Topic)
            DataToStore.Add(m_Publish_Topic_ID)
            DataToStore.Add(m_Include_All_Tags_Each_Publish)
            DataToStore.Add(CInt(m_Publish_Timestamp_Type))
            DataToStore.Add(CInt(m_Publish_Type))

            'x8-603 trigger publishing
            DataToStore.Add(m_Publish_Trigger_Tag)
            DataToStore.Add(CInt(m_Publish_Digital_Trigger_Type))
            DataToStore.Add(m_Publish_Time_of_Day)

            'x9
            DataToStore.Add(m_OPCUAOperationTimeout)
            DataToStore.Add(m_OPCUAPublishTimeout)
            DataToStore.Add(m_OPCUASecureChannelTimeout)
            DataToStore.Add(m_OPCUAMaxKeepAliveTime)
            DataToStore.Add(m_OPCUALifetime)
            DataToStore.Add(m_OPCUAMaxNotificationsPerPublish)
            DataToStore.Add(m_OPCUAPriority)

            'X10-10
            'Main Kafka Properties
            DataToStore.Add(m_Kafka_BootstrapServers)
            DataToStore.Add(CInt(m_Kafka_SecurityProtocol))
            DataToStore.Add(CInt(m_Kafka_SaslMechanism))

            'SASL authentication properties
            DataToStore.Add(m_Kafka_SaslUsername)
            DataToStore.Add(m_Kafka_SaslPassword)

            'SSL CA certificate properties
            DataToStore.Add(m_Kafka_SslCaLocation)
            DataToStore.Add(m_Kafka_SslCaPem)

            'Client configuration properties - set 1 for publish
            DataToStore.Add(CInt(m_Kafka_Acks))
            DataToStore.Add(m_Kafka_BatchNumMessages)
            DataToStore.Add(m_Kafka_BatchSize)
            DataToStore.Add(m_Kafka_ClientId)
            DataToStore.Add(CInt(m_Kafka_CompressionType))
            DataToStore.Add(m_Kafka_LingerMs)
            DataToStore.Add(m_Kafka_MaxInFlight)
            DataToStore.Add(m_Kafka_MessageMaxBytes)
            DataToStore.Add(m_Kafka_MessageTimeoutMs)
            DataToStore.Add(m_Kafka_QueueBufferingMaxKbytes)
            DataToStore.Add(m_Kafka_QueueBufferingMaxMessages)
            DataToStore.Add(m_Kafka_RequestTimeoutMs)
            DataToStore.Add(m_Kafka_SocketConnectionSetupTimeoutMs)
            DataToStore.Add(m_Kafka_SocketKeepaliveEnable)
            DataToStore.Add(m_Kafka_SocketTimeoutMs)

            'Client configuration properties - set 2 for publish
            DataToStore.Add(m_Kafka_SslCertificateLocation)
            DataToStore.Add(m_Kafka_SslCertificatePem)
            DataToStore.Add(m_Kafka_SslKeyLocation)
            DataToStore.Add(m_Kafka_SslKeyPassword)
            DataToStore.Add(m_Kafka_SslKeyPem)
            DataToStore.Add(m_Kafka_SslKeystoreLocation)
            DataToStore.Add(m_Kafka_SslKeystorePassword)
            DataToStore.Add(m_Kafka_TransactionTimeoutMs)

            'Failover Kafka configuration
            'Main Kafka Properties
            DataToStore.Add(m_Kafka_Failover_BootstrapServers)
            DataToStore.Add(CInt(m_Kafka_Failover_SecurityProtocol))
            DataToStore.Add(CInt(m_Kafka_Failover_SaslMechanism))

            'SASL authentication properties
            DataToStore.Add(m_Kafka_Failover_SaslUsername)
            DataToStore.Add(m_Kafka_Failover_SaslPassword)

            'SSL CA certificate properties
            DataToStore.Add(m_Kafka_Failover_SslCaLocation)
            DataToStore.Add(m_Kafka_Failover_SslCaPem)

            'Client configuration properties - set 2 for publish
            DataToStore.Add(m_Kafka_Failover_SslCertificateLocation)
            DataToStore.Add(m_Kafka_Failover_SslCertificatePem)
            DataToStore.Add(m_Kafka_Failover_SslKeyLocation)
            DataToStore.Add(m_Kafka_Failover_SslKeyPassword)
            DataToStore.Add(m_Kafka_Failover_SslKeyPem)
            DataToStore.Add(m_Kafka_Failover_SslKeystoreLocation)
            DataToStore.Add(m_Kafka_Failover_SslKeystorePassword)

            'X10-209
            DataToStore.Add(m_Kafka_AutomaticallyCreateTopics)
            DataToStore.Add(m_Kafka_ReplicationFactor)
            DataToStore.Add(m_Kafka_NumberPartitions)

            'X10-508
            DataToStore.Add(m_MaxTagsPerPublish)

            'X10-618
            DataToStore.Add(CInt(m_MQTTProtcolVersion))

            'X10-776
            DataToStore.Add(CInt(m_Azure_Type))

            'X10-1039
            DataToStore.Add(m_Enable)

            'X10-1399
            DataToStore.Add(m_EnableByTag)
            DataToStore.Add(m_EnableTag)

            'X10-1496
            DataToStore.Add(m_GoodQualityWhenDisabled)

            ' Each communication statistic is written as a value followed by its tag field, in
            ' pairs, and readers rely on the order of the pairs.
            DataToStore.Add(m_Comm_BadCount)
            DataToStore.Add(m_Comm_BadCountTag)
            DataToStore.Add(m_Comm_BadReadCount)
            DataToStore.Add(m_Comm_BadReadCountTag)
            DataToStore.Add(m_Comm_BadTime)
            DataToStore.Add(m_Comm_BadTimeTag)
            DataToStore.Add(m_Comm_BadWriteCount)
            DataToStore.Add(m_Comm_BadWriteCountTag)
            DataToStore.Add(m_Comm_GoodCount)
            DataToStore.Add(m_Comm_GoodCountTag)
            DataToStore.Add(m_Comm_GoodReadCount)
            DataToStore.Add(m_Comm_GoodReadCountTag)
            DataToStore.Add(m_Comm_GoodTime)
            DataToStore.Add(m_Comm_GoodTimeTag)
            DataToStore.Add(m_Comm_GoodWriteCount)
            DataToStore.Add(m_Comm_GoodWriteCountTag)
            DataToStore.Add(m_Comm_CountReset)
            DataToStore.Add(m_Comm_CountResetTag)

            'X10-1940
            DataToStore.Add(m_Host)
            DataToStore.Add(m_Failover_Host)

            'X10-2059
            DataToStore.Add(m_AddTagsAutomatically)

            'X10-1316
            DataToStore.Add("spBv1.0/#")
            ' This False, and the literal topic filter string written just before it, are
            ' constants rather than settings and keep their slots for readers.
            DataToStore.Add(False)
            DataToStore.Add(m_Publish_SpB_Group_ID_Filter)
            DataToStore.Add(m_Publish_SpB_Edge_Node_ID_Filter)
            DataToStore.Add(m_Publish_SpB_Device_ID_Filter)
            DataToStore.Add(m_SpBFilterGroups)
            DataToStore.Add(m_SpBFilterEdgeNodes)
            DataToStore.Add(m_SpBFilterDevices)
            DataToStore.Add(CInt(m_SpBSCADAHostMode))
            DataToStore.Add(m_SpBSCADAHostID)
            DataToStore.Add(CInt(m_SpBVersion))
            DataToStore.Add(m_Publish_Payload_Name)
            DataToStore.Add(m_Publish_Include_Payload_Timestamp)
            DataToStore.Add(m_Publish_Payload_Timestamp_Id)
            DataToStore.Add(CInt(m_Publish_Payload_Timestamp_Type))
            DataToStore.Add(m_Publish_Payload_Timestamp_Format)
            DataToStore.Add(m_Publish_Include_Payload_Id)
            DataToStore.Add(m_Publish_Payload_Id_Name)
            DataToStore.Add(m_Publish_Payload_Id)
            DataToStore.Add(m_Publish_Values_Id)

            'X10-1506
            DataToStore.Add(m_SpBReorderTimeout)

            'X10-1317
            DataToStore.Add(CInt(m_SpBMode))

            'x10-1548
            DataToStore.Add(m_PFXCertificatePassword)
            DataToStore.Add(m_Failover_PFXCertificatePassword)

            'X10-1401
            DataToStore.Add(m_Publish_On_Startup)

            'x10-1744
            DataToStore.Add(m_EnableMultipleWrite)

            'X10-1776
            DataToStore.Add(CInt(m_Schema_Type))

            'X10-1940
            DataToStore.Add(m_AzureEventHubHost)
            DataToStore.Add(m_AzureTenantId)
            DataToStore.Add(m_AzureClientId)
            DataToStore.Add(m_AzureClientSecret)
            DataToStore.Add(m_AzureSchemaGroup)
            DataToStore.Add(m_AzureSchemaGUID)

            'X10-1940 Failover
            DataToStore.Add(m_Failover_AzureEventHubHost)
            DataToStore.Add(m_Failover_AzureTenantId)
            DataToStore.Add(m_Failover_AzureClientId)
            DataToStore.Add(m_Failover_AzureClientSecret)
            DataToStore.Add(m_Failover_AzureSchemaGroup)
            DataToStore.Add(m_Failover_AzureSchemaGUID)

            'X10-2027
            DataToStore.Add(CInt(m_DBProvider))
            DataToStore.Add(m_DBServerName)
            DataToStore.Add(m_UseTagValueForDBServerName)
            DataToStore.Add(m_TagForDBServerName)
            DataToStore.Add(m_DBEnableSSL)
            DataToStore.Add(m_DBSSLCertificate)
            DataToStore.Add(m_DBSSLKey)
            DataToStore.Add(CInt(m_MySQLSSLMode))
            DataToStore.Add(m_CassandraPort)
            DataToStore.Add(m_PostgreSQLPort)
            DataToStore.Add(m_SQLServerPort)
            DataToStore.Add(m_OraclePort)
            DataToStore.Add(m_mySQLPort)
            DataToStore.Add(m_MariaDBPort)
            DataToStore.Add(m_OracleUseTNSNamesFile)
            DataToStore.Add(m_OracleTNSNamesFolder)
            DataToStore.Add(m_DatabaseName)
            DataToStore.Add(m_UseTagValueForDatabaseName)
            DataToStore.Add(m_TagForDatabaseName)
            DataToStore.Add(m_UseWinNTAuthentication)
            DataToStore.Add(m_DBUserName)
            DataToStore.Add(m_DBPassword)
            DataToStore.Add(m_TrustServerCertificate)
            DataToStore.Add(m_DBConnectTimeout)
            DataToStore.Add(m_DBReconnectTime)
            DataToStore.Add(m_DBTimeout)
            DataToStore.Add(m_DisableWritingNullValues)

            'X10-1921
            DataToStore.Add(m_AllowWrites)

            'X10-691
            DataToStore.Add(m_RetainMessages)

            'X10-2098
            DataToStore.Add(m_AzurePartitionKey)
            DataToStore.Add(m_Failover_AzurePartitionKey)

            'X11-611
            DataToStore.Add(m_ServerCertificateFilePath)
            DataToStore.Add(m_ServerPFXCertificateFilePath)
            DataToStore.Add(m_ServerPFXCertificatePassword)
            DataToStore.Add(m_Failover_ServerCertificateFilePath)
            DataToStore.Add(m_Failover_ServerPFXCertificateFilePath)
            DataToStore.Add(m_Failover_ServerPFXCertificatePassword)
            DataToStore.Add(m_OPCUADisableEndpointValidation)

            'WIS-10709
            DataToStore.Add(m_SessionExpiryInterval)
            ' Full authentication type as an integer, written beside the Boolean derived from it
            ' earlier in the primary OPC UA group.
            DataToStore.Add(CInt(m_OPCUAAuthenticationType))
            DataToStore.Add(m_OPCUAPFXCertificateFilePath)
            DataToStore.Add(m_OPCUAPFXCertificatePassword)

            DataToStore.Add(CInt(m_Failover_OPCUAAuthenticationType))
            DataToStore.Add(m_Failover_OPCUAPFXCertificateFilePath)
            DataToStore.Add(m_Failover_OPCUAPFXCertificatePassword)

            'WIS-13974
            DataToStore.Add(m_OfflineOnError)

            'WIS-14162
            DataToStore.Add(m_Include_Tags_For_Period)
            DataToStore.Add(m_Include_Tags_Time)

            'WIS-13976
            DataToStore.Add(m_LastInFirstOut)
            DataToStore.Add(m_DisableNagle)

            'WIS-13974
            Dim OverrideSetTo As Boolean = m_Override_Value_When_Bad_Type = ClassFENREVELProperties.OverrideValueTypes.Set_x_To_x_Value
            DataToStore.Add(OverrideSetTo)
            DataToStore.Add(m_Value_When_Bad)
            ' The numeric slot carries only types up to 3. A type above 3 becomes 2 if it is
            ' Hold_x_Then_x_Set and 0 otherwise, while types at or below 3 pass through unchanged.
            ' Example: a type with value 5 that is not Hold_x_Then_x_Set is stored here as 0. The
            ' exact type is not lost, because its member name is written two slots later.
            Dim OverrideType As Integer = m_Override_Value_When_Bad_Type
            If m_Override_Value_When_Bad_Type > 3 Then
                If m_Override_Value_When_Bad_Type = ClassFENREVELProperties.OverrideValueTypes.Hold_x_Then_x_Set Then
                    OverrideType = 2
                Else
                    OverrideType = 0
                End If
            End If
            DataToStore.Add(OverrideType)
            DataToStore.Add(m_Override_Value_Hold_Time)
            ' The member name lets a reader recover any override type, including those collapsed
            ' in the integer slot; renaming that enum member changes this text.
            DataToStore.Add(m_Override_Value_When_Bad_Type.ToString)

            DataToStore.Add(m_SpBSubscribe)
            DataToStore.Add(m_SpBExcludeMetrics)
            DataToStore.Add(m_Publish_Include_Payload_Timestamp_In_Each_Value)
            DataToStore.Add(m_Publish_Include_Topic_Id)
            DataToStore.Add(CInt(m_TLSVersion))

            'WIS-17410
            DataToStore.Add(m_Publish_Boolean_As_Number)

            'WIS-18218
            DataToStore.Add(m_Comm_Bad)
            DataToStore.Add(m_Comm_BadTag)
            DataToStore.Add(m_Comm_Good)
            DataToStore.Add(m_Comm_GoodTag)
            DataToStore.Add(m_Comm_Buffering)
            DataToStore.Add(m_Comm_BufferingTag)

            'WIS-18701
            DataToStore.Add(m_Kafka_EnableSchemaRegistry)
            DataToStore.Add(m_Kafka_SchemaRegistryUrl)
            DataToStore.Add(m_Kafka_SchemaRegistryUsername)
            DataToStore.Add(m_Kafka_SchemaRegistryApiKey)
            ' ToString writes the enum member's name, not its number, so these slots survive
            ' renumbering of the enum but not renaming of its members.
            DataToStore.Add(m_OutputFormat.ToString())
            DataToStore.Add(m_AvroSchema)
            DataToStore.Add(m_BatchedMessages)
            DataToStore.Add(m_AvroSchemaMap)
            DataToStore.Add(m_Kafka_SchemaSubjectName)

            ' WIS-21101 Snowflake Transport
            DataToStore.Add(m_Snowflake_TransportType.ToString())
            DataToStore.Add(m_Snowflake_AccountIdentifier)
            DataToStore.Add(m_Snowflake_AccountHostOverride)
            DataToStore.Add(m_Snowflake_User)
            DataToStore.Add(m_Snowflake_AuthType.ToString())
            DataToStore.Add(m_Snowflake_PrivateKeyPem)
            DataToStore.Add(m_Snowflake_PrivateKeyPath)
            DataToStore.Add(m_Snowflake_PrivateKeyPassphrase)
            DataToStore.Add(m_Snowflake_ProgrammaticAccessToken)
            DataToStore.Add(m_Snowflake_IngestHostOverride)
            DataToStore.Add(m_Snowflake_Database)
            DataToStore.Add(m_Snowflake_SchemaName)
            DataToStore.Add(m_Snowflake_Table)
            DataToStore.Add(m_Snowflake_Pipe)
            DataToStore.Add(m_Snowflake_ChannelName)
            DataToStore.Add(m_Snowflake_CreateTableIfMissing)
            DataToStore.Add(m_Snowflake_FailOnUncommittedRows)
            DataToStore.Add(m_Snowflake_ColumnMap)
            DataToStore.Add(m_Snowflake_MaxRequestBytes)
            DataToStore.Add(m_Snowflake_MaxLatencyMs)
            DataToStore.Add(m_Snowflake_Compression.ToString())
            DataToStore.Add(m_Snowflake_RequestTimeoutMs)
            DataToStore.Add(m_Snowflake_MaxRetries)
            DataToStore.Add(m_Snowflake_RetryBackoffMs)
            DataToStore.Add(m_Snowflake_EnableValidation)
            DataToStore.Add(m_Snowflake_ValidationInterval)
            DataToStore.Add(m_Snowflake_ValidationErrorAction.ToString())
            ' Validation results follow the same value-then-tag pairing as the communication
            ' statistics.
            DataToStore.Add(m_Snowflake_Validation_RowsInserted)
            DataToStore.Add(m_Snowflake_Validation_RowsInsertedTag)
            DataToStore.Add(m_Snowflake_Validation_RowsErrorCount)
            DataToStore.Add(m_Snowflake_Validation_RowsErrorCountTag)
            DataToStore.Add(m_Snowflake_Validation_LastErrorMessage)
            DataToStore.Add(m_Snowflake_Validation_LastErrorMessageTag)
            DataToStore.Add(m_Snowflake_Validation_LatencyMs)
            DataToStore.Add(m_Snowflake_Validation_LatencyMsTag)
            DataToStore.Add(m_Snowflake_Validation_LastCommittedOffset)
            DataToStore.Add(m_Snowflake_Validation_LastCommittedOffsetTag)

            ' WIS-21101 Snowflake Failover
            DataToStore.Add(m_Snowflake_Failover_AccountIdentifier)
            DataToStore.Add(m_Snowflake_Failover_AccountHostOverride)
            DataToStore.Add(m_Snowflake_Failover_User)
            DataToStore.Add(m_Snowflake_Failover_PrivateKeyPem)
            DataToStore.Add(m_Snowflake_Failover_PrivateKeyPath)
            DataToStore.Add(m_Snowflake_Failover_PrivateKeyPassphrase)
            DataToStore.Add(m_Snowflake_Failover_ProgrammaticAccessToken)
            DataToStore.Add(m_Snowflake_Failover_Database)
            DataToStore.Add(m_Snowflake_Failover_SchemaName)
            DataToStore.Add(m_Snowflake_Failover_Table)
            DataToStore.Add(m_Snowflake_Failover_Pipe)

            DataToStore.Add(m_Kafka_Failover_SchemaRegistryUrl)
            DataToStore.Add(m_Kafka_Failover_SchemaRegistryUsername)
            DataToStore.Add(m_Kafka_Failover_SchemaRegistryApiKey)

            ' WIS-25834 - Kafka  Force Avro Binary
            DataToStore.Add(m_Kafka_ForceAvroBinary)


            'WIS - 19088
            DataToStore.Add(m_MonitorFailover)
            DataToStore.Add(m_FailoverStateTag)

            ' ===== NEW SNMP PROPERTIES (2026 - SNMP DriverInterface Support) =====
            ' SNMPBasic Properties
            DataToStore.Add(m_SNMP_Port)
            DataToStore.Add(m_SNMP_Version.ToString())
            DataToStore.Add(m_SNMP_ReadCommunity)
            DataToStore.Add(m_SNMP_WriteCommunity)
            DataToStore.Add(m_SNMP_V3User)
            DataToStore.Add(m_SNMP_V3AuthProtocol.ToString())
            DataToStore.Add(m_SNMP_V3AuthPassword)
            DataToStore.Add(m_SNMP_V3PrivProtocol.ToString())
            DataToStore.Add(m_SNMP_V3PrivPassword)
            DataToStore.Add(m_SNMP_V3ContextName)
            DataToStore.Add(m_SNMP_MaxOidsPerRequest)
            DataToStore.Add(m_SNMP_MaxRepetitions)
            DataToStore.Add(m_SNMP_Timeout)
            DataToStore.Add(m_SNMP_ReceiveTraps)
            DataToStore.Add(m_SNMP_TrapPort)

            ' X10-419
            DataToStore.Add(m_MongoDBPort)

            ' X11-530
            DataToStore.Add(m_InfluxDBPort)
            DataToStore.Add(m_InfluxDBVersion.ToString())
            DataToStore.Add(m_InfluxDBUrl)
            DataToStore.Add(m_InfluxDBBucket)
            DataToStore.Add(m_InfluxDBOrg)
            DataToStore.Add(m_InfluxDBToken)

            ' X11-1005
            DataToStore.Add(m_Url)
            DataToStore.Add(m_SecretKey)
            DataToStore.Add(m_AmazonRegion)
            DataToStore.Add(m_Cluster)
            DataToStore.Add(m_AccessKey)
            DataToStore.Add(m_RedshiftPort)

            'WIS-20007
            DataToStore.Add(m_ForceFailoverByTag)
            DataToStore.Add(m_ForceFailoverTag)

            'X11-1324 oBIX
            DataToStore.Add(m_oBIX_LobbyUrl)
            DataToStore.Add(m_Failover_oBIX_LobbyUrl)
            DataToStore.Add(m_oBIX_Version.ToString())
            DataToStore.Add(m_oBIX_Binding.ToString())
            DataToStore.Add(m_oBIX_Encoding.ToString())
            DataToStore.Add(m_oBIX_ReadMode.ToString())
            DataToStore.Add(m_oBIX_WatchLease)
            DataToStore.Add(m_oBIX_MaxItemsPerRequest)
            DataToStore.Add(m_oBIX_ImportAlarms)
            DataToStore.Add(m_oBIX_AlarmSubjectHref)
            DataToStore.Add(m_oBIX_AlarmType.ToString())
            DataToStore.Add(m_oBIX_AlarmGroupSource.ToString())
            DataToStore.Add(m_oBIX_AlarmGroup)
            DataToStore.Add(m_oBIX_AlarmGroupChild)
            DataToStore.Add(m_oBIX_AlarmPriorityChild)
            DataToStore.Add(m_oBIX_AlarmDefaultPriority)
            DataToStore.Add(m_oBIX_AlarmAckRemote)


            'X11-1639 BACnet/IP
            DataToStore.Add(m_BACnet_LocalAddress)
            DataToStore.Add(m_BACnet_LocalPort)
            DataToStore.Add(m_BACnet_UseBBMD)
            DataToStore.Add(m_BACnet_BBMDAddress)
            DataToStore.Add(m_BACnet_BBMDTimeToLive)
            DataToStore.Add(m_BACnet_DiscoveryCacheLifetime)
            DataToStore.Add(m_BACnet_EnableCOV)
            DataToStore.Add(m_BACnet_COVLifetime)
            DataToStore.Add(m_BACnet_MaxObjectsPerRead)


            ' m_SystemErrorConfig09 is shared with the Catch branch. A failure sets it, and the
            ' first successful build after that clears it and logs one OK entry, so recovery is
            ' reported once rather than on every call.
            If m_SystemErrorConfig09 = True Then
                m_SystemErrorConfig09 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 009", 9, "ClassDriverInterface: GetDataToStore: OK", False, False, "")
            End If

            'Write back the length at placeholder location
            DataToStore(LengthPlaceHolder) = (DataToStore.Count - 1)

            ' The length slot now holds Count - 1, which is both the last index and the number of
            ' entries after the leading flag. Example: a list of 600 entries stores 599 at index
            ' 2.
            GetDataToStore = DataToStore

            Exit Function

        Catch ex As Exception

            'Catch & Report Error
            Dim MyDataToStoreOnError As New List(Of Object)
            ' A single False entry with no driver number, length or settings after it, so a reader
            ' must check index 0 before reading any further index.
            MyDataToStoreOnError.Add(False)

            ' Logs the exception only when entering the error state. While the flag stays True,
            ' further failures return the same one-item list without logging again, until a
            ' successful call clears the flag.
            If m_SystemErrorConfig09 = False Then
                m_SystemErrorConfig09 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 009", 9, "ClassDriverInterface: GetDataToStore: Exception: " + ex.Message, False, False, "", New StackFrame(0, True))
            End If

            ' Callers receive this list in place of the exception and tell it apart from a good
            ' one by index 0.
            GetDataToStore = MyDataToStoreOnError
            Exit Function

        End Try
    End Function


#End Region

End Class
