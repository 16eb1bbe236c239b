' Builds a fresh positional snapshot of this driver interface's settings as one Object array,
' where the index of each slot is what readers rely on. Most slots copy a field directly, and enum
' fields become their ToString text. The FromDriverRuntime flag changes two things. It builds a
' list of UDI driver properties from the SDK's parallel lists, under a lock on the shared
' configuration object. It also passes the typed tag array rather than flattened name and alias
' strings. The interface method simply forwards to GetProperties, so every caller gets the same
' layout.
Imports ZalreZo.ClassOASProperties
Imports Newtonsoft
Imports System.Security.Cryptography.X509Certificates


Partial Public Class ClassDriverInterface
    Implements System.Runtime.Serialization.ISerializable, IDriverInterface


    ''' <summary>
    ''' Builds one flat array of 449 settings whose index is the contract with every reader, so
    ''' a value must never move to another slot. New settings go at the end, and the array bound
    ''' must be raised to match. FromDriverRuntime changes only slots 58 and 127.
    ''' </summary>
    Friend Function GetProperties(FromDriverRuntime As Boolean) As Object()
        ' The upper bound is 448, so indexes run 0 to 448. Any slot not assigned below stays
        ' Nothing.
        Dim NewObject(448) As Object
        ' Slot 1 holds the driver string exactly as stored, and the UDI block below reads the same
        ' field to decide whether slot 58 gets a list.
        NewObject(0) = m_Name
        NewObject(1) = m_Driver
        Select Case m_Connection
            Case ConnectionTypes.Ethernet
                NewObject(2) = "Ethernet"
            Case ConnectionTypes.Serial
                NewObject(2) = "Serial"
            Case ConnectionTypes.Simulation
                NewObject(2) = "Simulation"
            Case Else
                NewObject(2) = m_Connection.ToString
        End Select
        ' Slot 2 ends up as the enum member's ToString text whichever case ran above, because this
        ' assignment comes after the Select.
        NewObject(2) = m_Connection.ToString
        ' Enum fields are stored as their member-name text, not their numeric value, so a reader
        ' must parse the text back. Other fields are stored as their own objects.
        NewObject(3) = m_Simulation.ToString
        NewObject(4) = m_IPAddress
        ' Ports, counts and rates in this block keep their numeric field types rather than being
        ' turned into text. Readers must cast each slot to the matching type.
        NewObject(5) = m_TCPPortNumber
        NewObject(6) = m_SerialPortNumber
        NewObject(7) = m_SerialType.ToString
        NewObject(8) = m_BaudRate.ToString
        NewObject(9) = m_DataBits.ToString
        NewObject(10) = m_Parity.ToString
        NewObject(11) = m_StopBits.ToString
        NewObject(12) = m_NumberOfRetries
        NewObject(13) = m_NumberOfBadMessagesToOffline
        NewObject(14) = m_CheckToReturnToOnlineRate
        ' The Logix and Classic processor types sit in separate slots, and each one is filled
        ' whatever driver is selected.
        NewObject(15) = m_ABLogixProcessorType.ToString
        NewObject(16) = m_ABClassicProcessorType.ToString
        NewObject(17) = m_Backplane
        NewObject(18) = m_Slot
        NewObject(19) = m_Simulate
        NewObject(20) = m_Gateway
        ' Slot 51 is always an empty string. It must stay in place because every later index
        ' counts past it.
        NewObject(21) = m_ABDriver.ToString
        ' This is a Boolean, True only for Username authentication. Slot 313 carries the full
        ' authentication type name.
        NewObject(22) = m_TransactionTimeout
        NewObject(23) = m_ConnectionTimeout
        NewObject(24) = m_AB_CSP_TCPPortNumber
        NewObject(25) = m_AB_EIP_TCPPortNumber
        NewObject(26) = m_ModbusEthernetType.ToString
        NewObject(27) = m_SiemensProcessorType.ToString
        NewObject(28) = m_SiemensRack
        NewObject(29) = m_SiemensSlot
        NewObject(30) = m_ChannelsPerDriverInterface 'No longer used
        ' Credentials and security flags for the primary connection run from here through slot 50.
        ' The failover copies of several of them follow later, from slot 80.
        NewObject(31) = m_SSL
        NewObject(32) = m_UserName
        NewObject(33) = m_Password
        NewObject(34) = m_LastWill
        NewObject(35) = m_KeepAliveTime
        NewObject(36) = m_ReconnectTime
        NewObject(37) = m_AzureIoTDeviceID
        NewObject(38) = m_AzureIoTConnectionString
        NewObject(39) = m_AzureIoTHubURL
        NewObject(40) = m_AzureIoTTransport.ToString
        NewObject(41) = m_CertificateFilePath
        NewObject(42) = m_PrivateKeyFilePath
        NewObject(43) = m_IoTEndPoint
        NewObject(44) = m_AWSBrokerPort
        NewObject(45) = m_RTSEnable
        NewObject(46) = m_Timeout
        NewObject(47) = m_OPCUAServer
        NewObject(48) = m_OPCUADomainNameSecurityOverride
        NewObject(49) = m_OPCUAUseSecurity
        NewObject(50) = m_ClientID
        NewObject(51) = ""
        ' Secret values like this one go out exactly as held in the field, with no masking.
        NewObject(52) = m_OPCUAAuthenticationType = OPCUAAuthenticationTypes.Username
        NewObject(53) = m_OPCUAUsername
        NewObject(54) = m_OPCUAPassword
        NewObject(55) = m_ModbusType.ToString
        NewObject(56) = m_ModbusSlaveDeviceAddress
        NewObject(57) = m_SiemensLinkType.ToString

        ' Driver-specific properties are looked up only for the driver runtime. Other callers
        ' always get Nothing in slot 58.
        If FromDriverRuntime Then
            ' Any exception while building the driver-specific list leaves slot 58 as Nothing,
            ' and the remaining slots are still filled and returned.
            Try
                ' StartsWith with a single string argument is case-sensitive, so a driver string
                ' beginning "udi" in lower case is treated as a non-UDI driver and leaves slot 58
                ' as Nothing.
                If m_Driver IsNot Nothing AndAlso m_Driver.StartsWith("UDI") Then
                    ' Four characters are dropped: "UDI" plus the one character after it. For
                    ' example, "UDI MyDriver" gives "MyDriver". A name of four characters or
                    ' fewer gives an empty name, which then matches only entries registered
                    ' under an empty name.
                    Dim UDIDriverName As String = If(m_Driver.Length > 4, m_Driver.Remove(0, 4), "")

                    ' Starts empty, so a driver with no stored values still gets every
                    ' property at its default.
                    Dim UDIProps As New Dictionary(Of String, Object)
                    ' If the stored entry is not a Dictionary(Of String, Object), the CType below
                    ' throws. The Catch then drops the whole list, and slot 58 stays Nothing.
                    If m_UDIProperties.ContainsKey(UDIDriverName) Then
                        UDIProps = CType(m_UDIProperties(UDIDriverName), Dictionary(Of String, Object))
                    End If

                    ' A new list is built on each call, so callers never share this list with one
                    ' another.
                    Dim PropList = New List(Of BrateRa.ClassProperty)

                    ' The property lists below are parallel arrays indexed by the same
                    ' Counter, and they are read while holding the lock on m_AllDriversConfig.
                    SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig
                        ' Each list entry pairs with the same index in the name, description,
                        ' help, type, default and input-type lists. A driver's properties are
                        ' the entries whose driver name matches, kept in list order.
                        For Counter = 0 To OASUDI.m_UDIDriverSDK.AllDriverUDIDriverNamesList.Count - 1
                            ' The lists are scanned in full for every call. The driver name is
                            ' compared with VB's = operator, whose case rule follows the project's
                            ' Option Compare setting.
                            If UDIDriverName = CStr(OASUDI.m_UDIDriverSDK.AllDriverUDIDriverNamesList(Counter)) Then
                                ' Each CType here throws if an entry in the parallel lists has the
                                ' wrong type. That abandons every property gathered so far, not
                                ' just this one. The default raw value is passed as an Object with
                                ' no conversion.
                                Dim NewUDIProp = New BrateRa.ClassProperty(CType(OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyNamesList(Counter), String),
                                                                                    CType(OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyDescList(Counter), String),
                                                                                        CType(OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyHelpList(Counter), String),
                                                                                        CType(OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyTypeList(Counter), Type),
                                                                                        OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyDefaultRawValuesList(Counter),
                                                                                        CType(OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyInputTypeList(Counter), BrateRa.ClassProperty.ePropInputType))

                                ' Builds the key under which stored values are looked up.
                                ' Spaces become "_x_" and hyphens become "_y_". For example,
                                ' driver "My Drv" with property "Port-A" gives "UDI My
                                ' Drv__Port-A", then "UDI_x_My_x_Drv__Port_y_A". Any change
                                ' here stops stored values from being found.
                                Dim strNiceUDIDriverName = "UDI " & UDIDriverName & "__" & CStr(OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyNamesList(Counter))
                                strNiceUDIDriverName = strNiceUDIDriverName.Replace(" ", "_x_").Replace("-", "_y_")
                                ' A property with no stored value keeps the default raw value
                                ' given to the constructor.
                                If UDIProps.ContainsKey(strNiceUDIDriverName) Then
                                    Dim UDIvalue = UDIProps(strNiceUDIDriverName)
                                    ' The stored value is assigned as it was saved, with no
                                    ' conversion to the property's declared type.
                                    NewUDIProp.PropValue = UDIvalue
                                End If
                                ' Properties are appended in the order their entries appear in the
                                ' SDK lists. A driver's properties can therefore be interleaved
                                ' with other drivers' entries in the source lists but still come
                                ' out contiguous here.
                                PropList.Add(NewUDIProp)
                            End If
                        Next
                    End SyncLock
                    ' Set only for drivers whose name starts with "UDI". For other drivers,
                    ' slot 58 stays Nothing even from the runtime.
                    NewObject(58) = PropList
                End If
            Catch ex As Exception

            End Try
        End If
        ' Slot 59 is filled for every caller and every driver, unlike slot 58.
        NewObject(59) = m_UDIMachineName

        NewObject(60) = m_MQTTBufferTimeout
        NewObject(61) = m_MQTTMaxBufferMessages
        ' Slots 62, 68, 69, 72 and 92 hold fixed values so that the slots after them keep
        ' their positions.
        NewObject(62) = 0 ' OLD m_MTConnect_HTTPPort
        NewObject(63) = m_ModbusDelayBetweenPackets
        NewObject(64) = m_OPCUAEndPoint
        NewObject(65) = m_AllowInvalidCertificate
        NewObject(66) = m_MTConnect_Enable
        NewObject(67) = m_MTConnect_AddTagsAutomatically
        NewObject(68) = "" ' OLD m_MTConnect_MTConnectDevicesUrl
        NewObject(69) = "" ' OLD m_MTConnect_StreamUrl

        NewObject(70) = m_MTConnect_LiveDataUrl
        NewObject(71) = m_MQTTPort
        NewObject(72) = 22001 'OLD m_MTConnect_RawDataAgentPort
        NewObject(73) = m_OPCUAWatchdogTimeout
        NewObject(74) = m_OPCUASessionTimeout
        NewObject(75) = m_OPCUAWatchdogCycleTime
        NewObject(76) = m_OPCUAReconnectDelay
        NewObject(77) = m_OPCUAReconnectTimeout
        NewObject(78) = m_EnableSingleWrite
        NewObject(79) = m_SerialPortName

        ' The failover block from here to slot 115 mirrors primary settings. For example, slot 88
        ' is the failover IP address matching slot 4, and slot 90 is the failover TCP port
        ' matching slot 5.
        NewObject(80) = m_EnableFailover
        NewObject(81) = m_Failover_SerialPortNumber
        NewObject(82) = m_Failover_SerialPortName
        ' The failover serial settings are turned to text just like their primary counterparts in
        ' slots 8 to 11, so both groups parse the same way.
        NewObject(83) = m_Failover_BaudRate.ToString
        NewObject(84) = m_Failover_Parity.ToString
        NewObject(85) = m_Failover_DataBits.ToString
        NewObject(86) = m_Failover_StopBits.ToString
        NewObject(87) = m_Failover_RTSEnable
        NewObject(88) = m_Failover_IPAddress
        NewObject(89) = m_Failover_AWSBrokerPort
        NewObject(90) = m_Failover_TCPPortNumber
        NewObject(91) = m_Failover_MQTTPort
        NewObject(92) = 22001 'OLD m_Failover_MTConnect_RawDataAgentPort
        NewObject(93) = m_Failover_AB_CSP_TCPPortNumber
        NewObject(94) = m_Failover_AB_EIP_TCPPortNumber
        NewObject(95) = m_Failover_Backplane
        NewObject(96) = m_Failover_Slot
        NewObject(97) = m_Failover_SiemensRack
        NewObject(98) = m_Failover_SiemensSlot
        NewObject(99) = m_Failover_AzureIoTDeviceID
        NewObject(100) = m_Failover_AzureIoTConnectionString
        NewObject(101) = m_Failover_AzureIoTHubURL
        NewObject(102) = m_Failover_AzureIoTTransport.ToString
        ' Slot 103 is a fixed empty string with no field behind it. It keeps slots 104 onward in
        ' place.
        NewObject(103) = ""
        NewObject(104) = m_Failover_IoTEndPoint
        NewObject(105) = m_Failover_OPCUAServer
        NewObject(106) = m_Failover_OPCUAEndPoint
        ' This is a Boolean, True only for Username authentication. Slot 316 carries the full
        ' failover authentication type name.
        NewObject(107) = m_Failover_OPCUAAuthenticationType = OPCUAAuthenticationTypes.Username
        NewObject(108) = m_Failover_OPCUAUsername
        NewObject(109) = m_Failover_OPCUAPassword
        NewObject(110) = m_Failover_OPCUAUseSecurity
        NewObject(111) = m_Failover_MTConnect_LiveDataUrl
        NewObject(112) = m_Failover_UserName
        NewObject(113) = m_Failover_Password
        NewObject(114) = m_Failover_CertificateFilePath
        NewObject(115) = m_Failover_PrivateKeyFilePath

        ' Slots 116 and 117 sit between the failover and store-and-forward groups. Their position
        ' is fixed only by the order they were appended.
        NewObject(116) = m_Interval
        NewObject(117) = m_OPCUADefaultNamespaceIndex

        ' Certificate settings from here to slot 122 come as primary and failover pairs. For
        ' example, slot 120 is the primary PFX path and slot 122 is the failover one.
        NewObject(118) = m_EnableStoreAndForward
        NewObject(119) = m_CreateCertificate
        NewObject(120) = m_PFXCertificateFilePath
        NewObject(121) = m_Failover_CreateCertificate
        NewObject(122) = m_Failover_PFXCertificateFilePath
        NewObject(123) = m_WriteLatestValueOnly
        NewObject(124) = m_ReadAfterWrite
        NewObject(125) = m_SingleWrite
        NewObject(126) = m_Publish_Selected_Tags

        ' Starts as an empty array, so a Nothing tag list gives zero entries rather than
        ' Nothing.
        Dim CopyToTagsToPublish(-1) As ClassTagNamesWithAlias
        If m_Tags_To_Publish IsNot Nothing Then
            ' The copy goes into a new array, so a caller resizing or replacing its elements
            ' leaves m_Tags_To_Publish untouched. With zero tags the bound is -1, giving an
            ' empty array, and the copy is skipped.
            ReDim CopyToTagsToPublish(m_Tags_To_Publish.GetLength(0) - 1) : If m_Tags_To_Publish.GetLength(0) > 0 Then m_Tags_To_Publish.CopyTo(CopyToTagsToPublish, 0)
        End If

        ' The runtime receives the typed tag objects. Every other caller receives a flat
        ' string array instead.
        If FromDriverRuntime Then
            ' Only the array is new. If the tag type is a class, the runtime shares the element
            ' objects with m_Tags_To_Publish, and changing an element's members shows through.
            NewObject(127) = CopyToTagsToPublish
        Else
            Dim TagalogList(-1) As String
            ' Two strings per tag, name then alias. For example, three tags give six entries:
            ' name1, alias1, name2, alias2, name3, alias3.
            ReDim TagalogList(CopyToTagsToPublish.GetLength(0) * 2 - 1)
            If CopyToTagsToPublish.GetLength(0) > 0 Then
                Dim TagalogListArrayCounter As Integer = 0
                For Counter = 0 To CopyToTagsToPublish.GetLength(0) - 1
                    ' A Nothing element in the tag array raises NullReferenceException out of
                    ' GetProperties, because only the UDI block above is inside a Try.
                    TagalogList(TagalogListArrayCounter) = CopyToTagsToPublish(Counter).TagName : TagalogListArrayCounter += 1
                    TagalogList(TagalogListArrayCounter) = CopyToTagsToPublish(Counter).AliasName : TagalogListArrayCounter += 1
                Next
            End If
            NewObject(127) = TagalogList
        End If
        ' The publish field names and format options from here to slot 143 are strings and flags
        ' copied as stored. The type selectors among them go out as enum text.
        NewObject(128) = m_Publish_Tag_Id
        NewObject(129) = m_Publish_Value_Id
        NewObject(130) = m_Publish_Include_Quality
        NewObject(131) = m_Publish_Quality_Id
        NewObject(132) = m_Publish_Include_Timestamp
        NewObject(133) = m_Publish_Timestamp_Id
        NewObject(134) = m_Publish_Timestamp_Format
        NewObject(135) = m_Publish_Interval
        NewObject(136) = m_Publish_Latest_Value_Only
        NewObject(137) = m_Publish_All_Tags_As_One_Topic
        NewObject(138) = m_Publish_Topic_ID
        NewObject(139) = m_Include_All_Tags_Each_Publish
        NewObject(140) = m_Publish_Timestamp_Type.ToString
        NewObject(141) = m_Publish_Type.ToString
        NewObject(142) = m_Publish_Trigger_Tag
        NewObject(143) = m_Publish_Digital_Trigger_Type.ToString
        ' Adding the time-of-day span to tick zero yields a DateTime whose date is
        ' DateTime.MinValue's, so only the time part carries meaning. For example, a span of
        ' 6:30 gives 6:30 AM on that date. A negative span would throw here, because it would
        ' fall before tick zero.
        Dim PublishTimeofDay As New DateTime(0)
        PublishTimeofDay = PublishTimeofDay + m_Publish_Time_of_Day
        ' Readers get a DateTime rather than the original TimeSpan, so they must take its
        ' TimeOfDay to recover the span.
        NewObject(144) = PublishTimeofDay

        ' The OPC UA timing values in slots 145 to 151 keep their field types. They join the
        ' earlier OPC UA timeouts at 73 to 77 only by meaning, not by position.
        NewObject(145) = m_OPCUAOperationTimeout
        NewObject(146) = m_OPCUAPublishTimeout
        NewObject(147) = m_OPCUASecureChannelTimeout
        NewObject(148) = m_OPCUAMaxKeepAliveTime
        NewObject(149) = m_OPCUALifetime
        NewObject(150) = m_OPCUAMaxNotificationsPerPublish
        NewObject(151) = m_OPCUAPriority
        ' The Kafka connection, security and tuning settings run from here to slot 181. SASL and
        ' key passwords among them go out as held.
        NewObject(152) = m_Kafka_BootstrapServers
        NewObject(153) = m_Kafka_SecurityProtocol
        NewObject(154) = m_Kafka_SaslMechanism
        NewObject(155) = m_Kafka_SaslUsername
        NewObject(156) = m_Kafka_SaslPassword
        NewObject(157) = m_Kafka_SslCaLocation
        NewObject(158) = m_Kafka_SslCaPem
        NewObject(159) = m_Kafka_Acks
        NewObject(160) = m_Kafka_BatchNumMessages
        NewObject(161) = m_Kafka_BatchSize
        NewObject(162) = m_Kafka_ClientId
        NewObject(163) = m_Kafka_CompressionType
        NewObject(164) = m_Kafka_LingerMs
        NewObject(165) = m_Kafka_MaxInFlight
        NewObject(166) = m_Kafka_MessageMaxBytes
        NewObject(167) = m_Kafka_MessageTimeoutMs
        NewObject(168) = m_Kafka_QueueBufferingMaxKbytes
        NewObject(169) = m_Kafka_QueueBufferingMaxMessages
        NewObject(170) = m_Kafka_RequestTimeoutMs
        NewObject(171) = m_Kafka_SocketConnectionSetupTimeoutMs
        NewObject(172) = m_Kafka_SocketKeepaliveEnable
        NewObject(173) = m_Kafka_SocketTimeoutMs
        NewObject(174) = m_Kafka_SslCertificateLocation
        NewObject(175) = m_Kafka_SslCertificatePem
        NewObject(176) = m_Kafka_SslKeyLocation
        NewObject(177) = m_Kafka_SslKeyPassword
        NewObject(178) = m_Kafka_SslKeyPem
        NewObject(179) = m_Kafka_SslKeystoreLocation
        NewObject(180) = m_Kafka_SslKeystorePassword
        NewObject(181) = m_Kafka_TransactionTimeoutMs
        ' Only the connection and security settings have failover copies, in slots 182 to 195.
        ' Acks, batching and timeout settings in slots 159 to 181 have no failover slot, so one
        ' value serves both.
        NewObject(182) = m_Kafka_Failover_BootstrapServers
        NewObject(183) = m_Kafka_Failover_SecurityProtocol
        NewObject(184) = m_Kafka_Failover_SaslMechanism
        NewObject(185) = m_Kafka_Failover_SaslUsername
        NewObject(186) = m_Kafka_Failover_SaslPassword
        NewObject(187) = m_Kafka_Failover_SslCaLocation
        NewObject(188) = m_Kafka_Failover_SslCaPem
        NewObject(189) = m_Kafka_Failover_SslCertificateLocation
        NewObject(190) = m_Kafka_Failover_SslCertificatePem
        NewObject(191) = m_Kafka_Failover_SslKeyLocation
        NewObject(192) = m_Kafka_Failover_SslKeyPassword
        NewObject(193) = m_Kafka_Failover_SslKeyPem
        NewObject(194) = m_Kafka_Failover_SslKeystoreLocation
        NewObject(195) = m_Kafka_Failover_SslKeystorePassword
        ' Topic creation and schema registry settings for the primary broker are in slots 196 to
        ' 203. Their failover registry copies come much later, at 387 to 389.
        NewObject(196) = m_Kafka_AutomaticallyCreateTopics
        NewObject(197) = m_Kafka_ReplicationFactor
        NewObject(198) = m_Kafka_NumberPartitions
        NewObject(199) = m_Kafka_EnableSchemaRegistry
        NewObject(200) = m_Kafka_SchemaRegistryUrl
        NewObject(201) = m_Kafka_SchemaRegistryUsername
        NewObject(202) = m_Kafka_SchemaRegistryApiKey
        NewObject(203) = m_Kafka_SchemaSubjectName

        ' The output format and Avro schema settings are stored without conversion, so readers get
        ' each field's own type.
        NewObject(204) = m_OutputFormat
        NewObject(205) = m_AvroSchema
        NewObject(206) = m_AvroSchemaMap
        NewObject(207) = m_BatchedMessages
        NewObject(208) = m_MaxTagsPerPublish
        NewObject(209) = m_MQTTProtcolVersion
        NewObject(210) = m_Azure_Type.ToString
        ' The enable flag and the tag that can drive it are separate slots, 211 to 213. A reader
        ' needs both, plus slot 214, to know how a disabled interface reports quality.
        NewObject(211) = m_Enable
        NewObject(212) = m_EnableByTag
        NewObject(213) = m_EnableTag
        NewObject(214) = m_GoodQualityWhenDisabled
        ' Communication statistics come as value and tag pairs. For example, slot 215 holds the
        ' bad count and slot 216 holds the tag it is written to. The pattern runs through slot
        ' 232.
        NewObject(215) = m_Comm_BadCount
        NewObject(216) = m_Comm_BadCountTag
        NewObject(217) = m_Comm_BadReadCount
        NewObject(218) = m_Comm_BadReadCountTag
        NewObject(219) = m_Comm_BadTime
        NewObject(220) = m_Comm_BadTimeTag
        NewObject(221) = m_Comm_BadWriteCount
        NewObject(222) = m_Comm_BadWriteCountTag
        NewObject(223) = m_Comm_GoodCount
        NewObject(224) = m_Comm_GoodCountTag
        NewObject(225) = m_Comm_GoodReadCount
        NewObject(226) = m_Comm_GoodReadCountTag
        NewObject(227) = m_Comm_GoodTime
        NewObject(228) = m_Comm_GoodTimeTag
        NewObject(229) = m_Comm_GoodWriteCount
        NewObject(230) = m_Comm_GoodWriteCountTag
        NewObject(231) = m_Comm_CountReset
        NewObject(232) = m_Comm_CountResetTag
        ' Slots 233 and 234 hold the primary and failover host, the only place these two fields
        ' appear.
        NewObject(233) = m_Host
        NewObject(234) = m_Failover_Host
        NewObject(235) = m_AddTagsAutomatically
        NewObject(236) = m_SpBFilterGroups
        NewObject(237) = m_SpBFilterEdgeNodes
        NewObject(238) = m_SpBFilterDevices
        ' Slot 239 is always False, whatever the settings.
        NewObject(239) = False
        NewObject(240) = m_Publish_SpB_Group_ID_Filter
        NewObject(241) = m_Publish_SpB_Edge_Node_ID_Filter
        NewObject(242) = m_Publish_SpB_Device_ID_Filter
        ' Any mode other than Remote_x_Hosted is shown as "Self Hosted".
        If m_SpBSCADAHostMode = SpBSCADAHostModes.Remote_x_Hosted Then
            NewObject(243) = "Remote Hosted"
        Else
            NewObject(243) = "Self Hosted"
        End If
        NewObject(244) = m_SpBSCADAHostID
        ' The Sparkplug version is stored as enum text, while the SCADA host mode in slot 243 is
        ' stored as hand-written display text.
        NewObject(245) = m_SpBVersion.ToString
        NewObject(246) = m_Publish_Payload_Name
        NewObject(247) = m_Publish_Include_Payload_Timestamp
        NewObject(248) = m_Publish_Payload_Timestamp_Id
        NewObject(249) = m_Publish_Payload_Timestamp_Type.ToString
        NewObject(250) = m_Publish_Payload_Timestamp_Format
        NewObject(251) = m_Publish_Include_Payload_Id
        NewObject(252) = m_Publish_Payload_Id_Name
        NewObject(253) = m_Publish_Payload_Id
        NewObject(254) = m_Publish_Values_Id
        ' The reorder timeout sits just before the mode slot and keeps its numeric type.
        NewObject(255) = m_SpBReorderTimeout
        ' Shown as display text with spaces in place of "_x_". A mode outside these three
        ' cases leaves slot 256 as Nothing.
        Select Case m_SpBMode
            Case SpBModes.Host_x_App
                NewObject(256) = "Host App"
            Case SpBModes.Client_x_App
                NewObject(256) = "Client App"
            Case SpBModes.Edge_x_Node
                NewObject(256) = "Edge Node"
        End Select
        ' PFX passwords for the primary and failover sides are stored in clear form, as held in
        ' their fields.
        NewObject(257) = m_PFXCertificatePassword
        NewObject(258) = m_Failover_PFXCertificatePassword
        NewObject(259) = m_Publish_On_Startup
        NewObject(260) = m_EnableMultipleWrite
        NewObject(261) = m_Schema_Type.ToString
        ' The Azure Event Hub and schema registry settings run from here to slot 273. Slots 268 to
        ' 273 repeat slots 262 to 267 for failover, in the same order.
        NewObject(262) = m_AzureEventHubHost
        NewObject(263) = m_AzureTenantId
        NewObject(264) = m_AzureClientId
        NewObject(265) = m_AzureClientSecret
        NewObject(266) = m_AzureSchemaGroup
        NewObject(267) = m_AzureSchemaGUID
        NewObject(268) = m_Failover_AzureEventHubHost
        NewObject(269) = m_Failover_AzureTenantId
        NewObject(270) = m_Failover_AzureClientId
        NewObject(271) = m_Failover_AzureClientSecret
        NewObject(272) = m_Failover_AzureSchemaGroup
        NewObject(273) = m_Failover_AzureSchemaGUID

        ' The database provider is stored as enum text. Every provider's port keeps its own slot,
        ' 282 to 287, whichever provider is selected.
        NewObject(274) = m_DBProvider.ToString
        NewObject(275) = m_DBServerName
        ' The server name and database name each come with a flag and a tag name, at slots 276 to
        ' 277 and 291 to 292. When the flag is set, a reader takes the value from the named tag
        ' instead.
        NewObject(276) = m_UseTagValueForDBServerName
        NewObject(277) = m_TagForDBServerName
        NewObject(278) = m_DBEnableSSL
        NewObject(279) = m_DBSSLCertificate
        NewObject(280) = m_DBSSLKey
        NewObject(281) = m_MySQLSSLMode.ToString
        NewObject(282) = m_CassandraPort
        NewObject(283) = m_PostgreSQLPort
        NewObject(284) = m_SQLServerPort
        NewObject(285) = m_OraclePort
        NewObject(286) = m_mySQLPort
        NewObject(287) = m_MariaDBPort
        NewObject(288) = m_OracleUseTNSNamesFile
        NewObject(289) = m_OracleTNSNamesFolder
        NewObject(290) = m_DatabaseName
        NewObject(291) = m_UseTagValueForDatabaseName
        NewObject(292) = m_TagForDatabaseName
        NewObject(293) = m_UseWinNTAuthentication
        NewObject(294) = m_DBUserName
        NewObject(295) = m_DBPassword
        NewObject(296) = m_TrustServerCertificate
        NewObject(297) = m_DBConnectTimeout
        NewObject(298) = m_DBReconnectTime
        NewObject(299) = m_DBTimeout
        NewObject(300) = m_DisableWritingNullValues
        NewObject(301) = m_AllowWrites
        NewObject(302) = m_RetainMessages
        NewObject(303) = m_AzurePartitionKey
        NewObject(304) = m_Failover_AzurePartitionKey
        ' The server certificate settings from here to slot 310 again run primary first, then
        ' failover in the same order.
        NewObject(305) = m_ServerCertificateFilePath
        NewObject(306) = m_ServerPFXCertificateFilePath
        NewObject(307) = m_ServerPFXCertificatePassword
        NewObject(308) = m_Failover_ServerCertificateFilePath
        NewObject(309) = m_Failover_ServerPFXCertificateFilePath
        NewObject(310) = m_Failover_ServerPFXCertificatePassword
        NewObject(311) = m_OPCUADisableEndpointValidation
        NewObject(312) = m_SessionExpiryInterval
        NewObject(313) = m_OPCUAAuthenticationType.ToString
        NewObject(314) = m_OPCUAPFXCertificateFilePath
        NewObject(315) = m_OPCUAPFXCertificatePassword
        NewObject(316) = m_Failover_OPCUAAuthenticationType.ToString
        NewObject(317) = m_Failover_OPCUAPFXCertificateFilePath
        NewObject(318) = m_Failover_OPCUAPFXCertificatePassword
        NewObject(319) = m_OfflineOnError
        NewObject(320) = m_Include_Tags_For_Period
        NewObject(321) = m_Include_Tags_Time
        NewObject(322) = m_LastInFirstOut
        NewObject(323) = m_DisableNagle
        ' Display text with spaces in place of "_x_". An override type outside these five
        ' cases leaves slot 324 as Nothing.
        Select Case m_Override_Value_When_Bad_Type
            Case OverrideValueTypes.Do_x_Not_x_Send
                NewObject(324) = "Do Not Send"
            Case OverrideValueTypes.Hold_x_Last_x_Value
                NewObject(324) = "Hold Last Value"
            Case OverrideValueTypes.None
                NewObject(324) = "None"
            Case OverrideValueTypes.Set_x_To_x_Value
                NewObject(324) = "Set To Value"
            Case OverrideValueTypes.Hold_x_Then_x_Set
                NewObject(324) = "Hold Then Set"
        End Select
        ' The value used when quality is bad and its hold time only matter for the override types
        ' set in slot 324. The slots are filled whatever type is chosen.
        NewObject(325) = m_Value_When_Bad
        NewObject(326) = m_Override_Value_Hold_Time
        NewObject(327) = m_SpBSubscribe
        NewObject(328) = m_SpBExcludeMetrics
        NewObject(329) = m_Publish_Include_Payload_Timestamp_In_Each_Value
        NewObject(330) = m_Publish_Include_Topic_Id

        ' The TLS version is stored as enum text, unlike most of the neighbouring flags.
        NewObject(331) = m_TLSVersion.ToString
        NewObject(332) = m_Publish_Boolean_As_Number

        ' Communication state flags and their tags come in pairs. For example, slot 333 holds the
        ' bad flag and slot 334 holds the tag it maps to.
        NewObject(333) = m_Comm_Bad
        NewObject(334) = m_Comm_BadTag
        NewObject(335) = m_Comm_Good
        NewObject(336) = m_Comm_GoodTag
        NewObject(337) = m_Comm_Buffering
        NewObject(338) = m_Comm_BufferingTag

        ' The Snowflake settings are stored without ToString, so each slot carries the field's own
        ' type. They include the private key, passphrase and token as held.
        NewObject(339) = m_Snowflake_TransportType
        NewObject(340) = m_Snowflake_AccountIdentifier
        NewObject(341) = m_Snowflake_AccountHostOverride
        NewObject(342) = m_Snowflake_User
        NewObject(343) = m_Snowflake_AuthType
        NewObject(344) = m_Snowflake_PrivateKeyPem
        NewObject(345) = m_Snowflake_PrivateKeyPath
        NewObject(346) = m_Snowflake_PrivateKeyPassphrase
        NewObject(347) = m_Snowflake_ProgrammaticAccessToken
        NewObject(348) = m_Snowflake_IngestHostOverride
        NewObject(349) = m_Snowflake_Database
        NewObject(350) = m_Snowflake_SchemaName
        NewObject(351) = m_Snowflake_Table
        NewObject(352) = m_Snowflake_Pipe
        NewObject(353) = m_Snowflake_ChannelName
        NewObject(354) = m_Snowflake_CreateTableIfMissing
        NewObject(355) = m_Snowflake_FailOnUncommittedRows
        NewObject(356) = m_Snowflake_ColumnMap
        NewObject(357) = m_Snowflake_MaxRequestBytes
        NewObject(358) = m_Snowflake_MaxLatencyMs
        NewObject(359) = m_Snowflake_Compression
        NewObject(360) = m_Snowflake_RequestTimeoutMs
        NewObject(361) = m_Snowflake_MaxRetries
        NewObject(362) = m_Snowflake_RetryBackoffMs
        NewObject(363) = m_Snowflake_EnableValidation
        NewObject(364) = m_Snowflake_ValidationInterval
        NewObject(365) = m_Snowflake_ValidationErrorAction


        ' Validation results come as value and tag pairs. For example, slot 366 holds the rows
        ' inserted and slot 367 holds the tag for it, up to slot 375.
        NewObject(366) = m_Snowflake_Validation_RowsInserted
        NewObject(367) = m_Snowflake_Validation_RowsInsertedTag
        NewObject(368) = m_Snowflake_Validation_RowsErrorCount
        NewObject(369) = m_Snowflake_Validation_RowsErrorCountTag
        NewObject(370) = m_Snowflake_Validation_LastErrorMessage
        NewObject(371) = m_Snowflake_Validation_LastErrorMessageTag
        NewObject(372) = m_Snowflake_Validation_LatencyMs
        NewObject(373) = m_Snowflake_Validation_LatencyMsTag
        NewObject(374) = m_Snowflake_Validation_LastCommittedOffset
        NewObject(375) = m_Snowflake_Validation_LastCommittedOffsetTag

        ' The failover Snowflake settings cover account, user, keys, database, schema, table and
        ' pipe only. Transport, auth type and the tuning values have one slot shared by both
        ' sides.
        NewObject(376) = m_Snowflake_Failover_AccountIdentifier
        NewObject(377) = m_Snowflake_Failover_AccountHostOverride
        NewObject(378) = m_Snowflake_Failover_User
        NewObject(379) = m_Snowflake_Failover_PrivateKeyPem
        NewObject(380) = m_Snowflake_Failover_PrivateKeyPath
        NewObject(381) = m_Snowflake_Failover_PrivateKeyPassphrase
        NewObject(382) = m_Snowflake_Failover_ProgrammaticAccessToken
        NewObject(383) = m_Snowflake_Failover_Database
        NewObject(384) = m_Snowflake_Failover_SchemaName
        NewObject(385) = m_Snowflake_Failover_Table
        NewObject(386) = m_Snowflake_Failover_Pipe

        ' The failover schema registry settings are placed here, away from their primary slots 200
        ' to 202, because earlier indexes cannot shift.
        NewObject(387) = m_Kafka_Failover_SchemaRegistryUrl
        NewObject(388) = m_Kafka_Failover_SchemaRegistryUsername
        NewObject(389) = m_Kafka_Failover_SchemaRegistryApiKey
        NewObject(390) = m_Kafka_ForceAvroBinary

        ' Slot 391 is the monitor flag, and slot 392 names the tag that receives the failover
        ' state.
        NewObject(391) = m_MonitorFailover
        NewObject(392) = m_FailoverStateTag

        ' The SNMP settings from here to slot 407 are stored without conversion. The v3 auth and
        ' privacy passwords go out as held.
        NewObject(393) = m_SNMP_Port
        NewObject(394) = m_SNMP_Version
        NewObject(395) = m_SNMP_ReadCommunity
        NewObject(396) = m_SNMP_WriteCommunity
        NewObject(397) = m_SNMP_V3User
        NewObject(398) = m_SNMP_V3AuthProtocol
        NewObject(399) = m_SNMP_V3AuthPassword
        NewObject(400) = m_SNMP_V3PrivProtocol
        NewObject(401) = m_SNMP_V3PrivPassword
        NewObject(402) = m_SNMP_V3ContextName
        NewObject(403) = m_SNMP_MaxOidsPerRequest
        NewObject(404) = m_SNMP_MaxRepetitions
        NewObject(405) = m_SNMP_Timeout
        NewObject(406) = m_SNMP_ReceiveTraps
        NewObject(407) = m_SNMP_TrapPort

        NewObject(408) = m_MongoDBPort
        NewObject(409) = m_InfluxDBPort
        ' The InfluxDB version is the only enum in this group, so it alone is stored as text.
        NewObject(410) = m_InfluxDBVersion.ToString
        NewObject(411) = m_InfluxDBUrl
        NewObject(412) = m_InfluxDBBucket
        NewObject(413) = m_InfluxDBOrg
        NewObject(414) = m_InfluxDBToken

        ' The secret and access keys in this group are copied as held.
        NewObject(415) = m_Url
        NewObject(416) = m_SecretKey
        NewObject(417) = m_AmazonRegion
        NewObject(418) = m_Cluster
        NewObject(419) = m_AccessKey
        NewObject(420) = m_RedshiftPort

        ' Forced failover pairs a flag with the tag that triggers it, much like the enable flag in
        ' slots 212 and 213.
        NewObject(421) = m_ForceFailoverByTag
        NewObject(422) = m_ForceFailoverTag

        ' The lobby URL has a failover copy at slot 424. The remaining oBIX settings up to slot
        ' 439 are shared by both sides.
        NewObject(423) = m_oBIX_LobbyUrl
        NewObject(424) = m_Failover_oBIX_LobbyUrl
        NewObject(425) = m_oBIX_Version
        NewObject(426) = m_oBIX_Binding
        NewObject(427) = m_oBIX_Encoding
        NewObject(428) = m_oBIX_ReadMode
        NewObject(429) = m_oBIX_WatchLease
        NewObject(430) = m_oBIX_MaxItemsPerRequest
        NewObject(431) = m_oBIX_ImportAlarms
        NewObject(432) = m_oBIX_AlarmSubjectHref
        NewObject(433) = m_oBIX_AlarmType
        NewObject(434) = m_oBIX_AlarmGroupSource
        NewObject(435) = m_oBIX_AlarmGroup
        NewObject(436) = m_oBIX_AlarmGroupChild
        NewObject(437) = m_oBIX_AlarmPriorityChild
        NewObject(438) = m_oBIX_AlarmDefaultPriority
        NewObject(439) = m_oBIX_AlarmAckRemote

        NewObject(440) = m_BACnet_LocalAddress
        NewObject(441) = m_BACnet_LocalPort
        NewObject(442) = m_BACnet_UseBBMD
        NewObject(443) = m_BACnet_BBMDAddress
        NewObject(444) = m_BACnet_BBMDTimeToLive
        NewObject(445) = m_BACnet_DiscoveryCacheLifetime
        NewObject(446) = m_BACnet_EnableCOV
        NewObject(447) = m_BACnet_COVLifetime
        ' This slot is the last one, equal to the array's upper bound of 448. Assigning slot 449
        ' without raising the Dim bound throws IndexOutOfRangeException.
        NewObject(448) = m_BACnet_MaxObjectsPerRead

        ' A new array is returned on every call, so a caller replacing its slots leaves this
        ' object's fields unchanged.
        Return NewObject
    End Function
    ''' <summary>
    ''' The interface entry point forwards unchanged, so both callers see the same slot layout.
    ''' </summary>
    Private Function IDriverInterface_GetProperties(FromDriverRuntime As Boolean) As Object() Implements IDriverInterface.GetProperties
        Return Me.GetProperties(FromDriverRuntime)
    End Function

End Class
