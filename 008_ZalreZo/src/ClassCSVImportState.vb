''' <summary>
''' Every column position starts at -1, which lies outside every .NET array. A position still at -1
''' must be tested before it indexes HeaderStrings or DataStrings, because indexing with it throws
''' IndexOutOfRangeException. All members are Friend and nothing here synchronizes access, so any
''' code in the assembly can read and change them.
''' </summary>
Friend Class ClassCSVImportState
    ''' <summary>
    ''' This default text is a fixed literal. It does not reflect NumberOfDBsAdd or
    ''' NumberOfDBsUpdated unless it is replaced.
    ''' </summary>
    Friend ResultString As String = "? Driver Interfaces Imported Successfully"
    ''' <summary>
    ''' This starts as an empty string rather than Nothing, so its Length can be read and compared
    ''' before any error is appended. HeaderString follows the same rule.
    ''' </summary>
    Friend ErrorString As String = ""
    ''' <summary>
    ''' The list is created empty at construction, so Count can be read without a Nothing check. A
    ''' count of 0 means no refusal has been recorded.
    ''' </summary>
    Friend Refusals As New List(Of String)
    ''' <summary>
    ''' HeaderString is a separate field from HeaderStrings. Assigning header text here does not
    ''' fill HeaderStrings, which stays Nothing until it gets its own array. Code that stores the
    ''' raw header line must still split it and assign the result before any position can be read
    ''' against it.
    ''' </summary>
    Friend HeaderString As String = ""
    ''' <summary>
    ''' With no initializer, DBString and ColumnString start as Nothing, unlike ErrorString and
    ''' HeaderString. The &amp; operator treats Nothing as empty, but calling a method such as Split
    ''' or Trim on it throws.
    ''' </summary>
    Friend DBString As String
    ''' <summary>
    ''' Like DBString, this field holds text only. Assigning it changes neither ColumnIndex nor
    ''' NumberOfColumns, so code that sets it must update those counters itself. A count read
    ''' afterwards still describes whichever row last set it.
    ''' </summary>
    Friend ColumnString As String
    ''' <summary>
    ''' With no initializer, this Integer defaults to 0, the same value NumberOfDBsAdd and
    ''' NumberOfDBsUpdated set explicitly.
    ''' </summary>
    Friend NumberOfDBs As Integer
    ''' <summary>
    ''' The added and updated totals are kept apart, and no member sums them into NumberOfDBs. A
    ''' grand total has to be computed where it is needed: 3 added and 2 updated make 5 only if some
    ''' code writes 5. Under Visual Basic's default overflow checking, adding 1 to an Integer
    ''' already at 2,147,483,647 throws OverflowException rather than wrapping.
    ''' </summary>
    Friend NumberOfDBsAdd As Integer = 0
    ''' <summary>
    ''' This defaults to False until set.
    ''' </summary>
    Friend DBAdded As Boolean
    ''' <summary>
    ''' DBAdded, just above, is one Boolean, not a count. Nothing ties it to whichever of
    ''' NumberOfDBsAdd and this field last grew. Code that reads it after a row can rely on it only
    ''' if that code set it for the same row.
    ''' </summary>
    Friend NumberOfDBsUpdated As Integer = 0
    ''' <summary>
    ''' Both counts start at 0, and nothing here keeps them equal. A row's column count can differ
    ''' from the header's.
    ''' </summary>
    Friend NumberOfHeaderColumns As Integer
    ''' <summary>
    ''' A count taken from a split line includes empty fields. With a comma separator, the row
    ''' "a,b," splits into three elements, the last one holding no text. A count read from that
    ''' array is 3, and positions 0, 1 and 2 are all valid to index.
    ''' </summary>
    Friend NumberOfColumns As Integer
    ''' <summary>
    ''' This starts as Nothing.
    ''' </summary>
    Friend DBName As String
    ''' <summary>
    ''' This starts as Nothing, so its members cannot be read until an interface is assigned.
    ''' </summary>
    Friend localDriverInterface As ClassDriverInterface
    ''' <summary>
    ''' This starts False and is set on its own. Nothing here links it to
    ''' Override_Value_When_Bad_TypeIndex.
    ''' </summary>
    Friend newOverride_Value_When_Bad_TypeFound As Boolean = False
    ''' <summary>
    ''' This stays Nothing until assigned, not an empty array. Reading Length or any element before
    ''' assignment throws NullReferenceException.
    ''' </summary>
    Friend HeaderStrings() As String
    ''' <summary>
    ''' The same Nothing rule as HeaderStrings applies here. Nothing in this class keeps DataStrings
    ''' as long as HeaderStrings, so a position that is valid for the header can lie past the end of
    ''' a row.
    ''' </summary>
    Friend DataStrings() As String
    ''' <summary>
    ''' -1 lies one before column 0, so an increment before use makes the first position 0.
    ''' </summary>
    Friend ColumnIndex As Integer = -1 'Current column
    ''' <summary>
    ''' Unlike ColumnIndex, the row counter starts at 0, not -1.
    ''' </summary>
    Friend RowIndex As Integer = 0
    ''' <summary>
    ''' Received-configuration positions run from here to AllowWritesIndex. SendNameIndex onward
    ''' repeats the same 342 settings in the same order, so a setting added to one block needs its
    ''' twin in the other.
    ''' </summary>
    Friend NameIndex As Integer = -1
    ''' <summary>
    ''' Each position is found and tested on its own. Finding NameIndex at 0 says nothing about
    ''' DriverIndex, which stays -1 when its column is absent. Code that needs both values must
    ''' check both before indexing DataStrings.
    ''' </summary>
    Friend DriverIndex As Integer = -1
    ''' <summary>
    ''' Enable, EnableByTag and EnableTag each have their own position and their own default of -1,
    ''' so one can be set without the others.
    ''' </summary>
    Friend EnableIndex As Integer = -1
    Friend EnableByTagIndex As Integer = -1
    ''' <summary>
    ''' EnableTagIndex can be set while EnableByTagIndex stays -1, or the other way round. A reader
    ''' that uses one of them to decide whether to read the other has to test each against -1,
    ''' because the presence of one column guarantees nothing about the other.
    ''' </summary>
    Friend EnableTagIndex As Integer = -1
    ''' <summary>
    ''' Positions are zero-based. A column that a spreadsheet shows fifth from the left sits at
    ''' position 4 after a split, so a stored position is one less than the column's number counted
    ''' from 1.
    ''' </summary>
    Friend GoodQualityWhenDisabledIndex As Integer = -1
    ''' <summary>
    ''' Each Comm_ setting has a value position and a matching Tag position. There are twelve such
    ''' pairs, down to Comm_CountResetTagIndex, and each half defaults to -1 independently.
    ''' </summary>
    Friend Comm_BadIndex As Integer = -1
    ''' <summary>
    ''' The value and Tag halves are read from different columns. If Comm_BadIndex holds 6 while
    ''' this field stays -1, the value is found at DataStrings(6) and there is no tag column. A
    ''' reader that tests only Comm_BadIndex before reading this field would pass -1 as a position.
    ''' </summary>
    Friend Comm_BadTagIndex As Integer = -1
    Friend Comm_GoodIndex As Integer = -1
    Friend Comm_GoodTagIndex As Integer = -1
    Friend Comm_BufferingIndex As Integer = -1
    Friend Comm_BufferingTagIndex As Integer = -1
    Friend Comm_BadCountIndex As Integer = -1
    Friend Comm_BadCountTagIndex As Integer = -1
    Friend Comm_BadReadCountIndex As Integer = -1
    Friend Comm_BadReadCountTagIndex As Integer = -1
    Friend Comm_BadTimeIndex As Integer = -1
    Friend Comm_BadTimeTagIndex As Integer = -1
    Friend Comm_BadWriteCountIndex As Integer = -1
    Friend Comm_BadWriteCountTagIndex As Integer = -1
    Friend Comm_GoodCountIndex As Integer = -1
    Friend Comm_GoodCountTagIndex As Integer = -1
    Friend Comm_GoodReadCountIndex As Integer = -1
    Friend Comm_GoodReadCountTagIndex As Integer = -1
    Friend Comm_GoodTimeIndex As Integer = -1
    Friend Comm_GoodTimeTagIndex As Integer = -1
    Friend Comm_GoodWriteCountIndex As Integer = -1
    Friend Comm_GoodWriteCountTagIndex As Integer = -1
    Friend Comm_CountResetIndex As Integer = -1
    Friend Comm_CountResetTagIndex As Integer = -1
    ''' <summary>
    ''' ConnectionIndex and SimulationIndex are distinct fields, as are SimulationIndex and
    ''' SimulateIndex further down. Nothing checks for duplicates, so two fields can end up holding
    ''' the same position. Both would then read the same text from each row.
    ''' </summary>
    Friend ConnectionIndex As Integer = -1
    Friend SimulationIndex As Integer = -1
    ''' <summary>
    ''' IPAddressIndex and MachineNameIndex are two positions. A header may carry either one, both
    ''' or neither, and each stays -1 until its own column is found.
    ''' </summary>
    Friend IPAddressIndex As Integer = -1
    Friend MachineNameIndex As Integer = -1
    ''' <summary>
    ''' This field holds where the port text sits in a row, not the port number. If it is 7,
    ''' DataStrings(7) still holds text such as "5000", which needs a conversion such as
    ''' Integer.Parse before use. Integer.Parse throws FormatException on text that is not a number.
    ''' </summary>
    Friend TCPPortNumberIndex As Integer = -1
    Friend SerialPortNumberIndex As Integer = -1
    Friend SerialPortNameIndex As Integer = -1
    Friend SerialTypeIndex As Integer = -1
    Friend ModbusEthernetTypeIndex As Integer = -1
    ''' <summary>
    ''' BaudRateIndex, DataBitsIndex, ParityIndex and StopBitsIndex each hold one position. They are
    ''' apart from the Failover_ positions with the same names after the prefix. A header that
    ''' carries only the primary serial columns leaves the Failover_ serial positions at -1.
    ''' </summary>
    Friend BaudRateIndex As Integer = -1
    Friend DataBitsIndex As Integer = -1
    Friend ParityIndex As Integer = -1
    Friend StopBitsIndex As Integer = -1
    ''' <summary>
    ''' A position is an Integer, so it is copied by value. Reading NumberOfRetriesIndex into a
    ''' local takes a snapshot, and a later change to this field does not alter that local. A local
    ''' cached before the header is read therefore keeps -1.
    ''' </summary>
    Friend NumberOfRetriesIndex As Integer = -1
    Friend NumberOfBadMessagesToOfflineIndex As Integer = -1
    Friend OfflineOnErrorIndex As Integer = -1
    Friend CheckToReturnToOnlineRateIndex As Integer = -1
    ''' <summary>
    ''' ABLogixProcessorTypeIndex, ABClassicProcessorTypeIndex and SiemensProcessorTypeIndex are
    ''' three independent positions. A header may supply one, two or all three of them. Each stays
    ''' -1 until its own column is found.
    ''' </summary>
    Friend ABLogixProcessorTypeIndex As Integer = -1
    Friend ABClassicProcessorTypeIndex As Integer = -1
    Friend SiemensProcessorTypeIndex As Integer = -1
    Friend SiemensLinkTypeIndex As Integer = -1
    ''' <summary>
    ''' BackplaneIndex and SlotIndex are separate from SiemensRackIndex and SiemensSlotIndex.
    ''' Assigning SlotIndex leaves SiemensSlotIndex at -1, and the two can point to different
    ''' columns of the same row.
    ''' </summary>
    Friend BackplaneIndex As Integer = -1
    Friend SlotIndex As Integer = -1
    Friend SiemensRackIndex As Integer = -1
    Friend SiemensSlotIndex As Integer = -1
    Friend SimulateIndex As Integer = -1
    Friend GatewayIndex As Integer = -1
    Friend ABDriverIndex As Integer = -1
    ''' <summary>
    ''' Several fields end in Timeout, among them TransactionTimeoutIndex, ConnectionTimeoutIndex,
    ''' the later TimeoutIndex and DBTimeoutIndex. Each is its own field, so a position stored in
    ''' one is invisible to the others.
    ''' </summary>
    Friend TransactionTimeoutIndex As Integer = -1
    Friend ConnectionTimeoutIndex As Integer = -1
    Friend AB_CSP_TCPPortNumberIndex As Integer = -1
    Friend AB_EIP_TCPPortNumberIndex As Integer = -1
    ''' <summary>
    ''' SSLIndex and TLSVersionIndex are independent. A row can carry a TLS version column while
    ''' SSLIndex is -1, so code that reads TLSVersionIndex cannot use SSLIndex as its guard.
    ''' </summary>
    Friend SSLIndex As Integer = -1
    Friend TLSVersionIndex As Integer = -1
    ''' <summary>
    ''' Visual Basic ignores case in names, so UserNameIndex and a new UsernameIndex would be one
    ''' identifier. OPCUAUsernameIndex and DBUserNameIndex compile beside this field only because
    ''' their prefixes differ.
    ''' </summary>
    Friend UserNameIndex As Integer = -1
    Friend PasswordIndex As Integer = -1
    Friend KeepAliveTimeIndex As Integer = -1
    Friend SessionExpiryIntervalIndex As Integer = -1
    Friend ReconnectTimeIndex As Integer = -1
    Friend MQTTBufferTimeoutIndex As Integer = -1
    Friend MQTTMaxBufferMessagesIndex As Integer = -1
    Friend RetainMessagesIndex As Integer = -1
    ''' <summary>
    ''' Primary Kafka positions run from here to Kafka_TransactionTimeoutMsIndex. The
    ''' Kafka_Failover_ group that follows covers only the bootstrap, SASL and SSL positions.
    ''' Batching and timing positions such as Kafka_LingerMsIndex have no failover twin.
    ''' </summary>
    Friend Kafka_BootstrapServersIndex As Integer = -1
    Friend Kafka_SecurityProtocolIndex As Integer = -1
    Friend Kafka_SaslMechanismIndex As Integer = -1
    Friend Kafka_SaslUsernameIndex As Integer = -1
    Friend Kafka_SaslPasswordIndex As Integer = -1
    Friend Kafka_SslCaLocationIndex As Integer = -1
    Friend Kafka_SslCaPemIndex As Integer = -1
    Friend Kafka_AcksIndex As Integer = -1
    Friend Kafka_BatchNumMessagesIndex As Integer = -1
    ''' <summary>
    ''' Kafka_BatchSizeIndex and Kafka_BatchNumMessagesIndex are two positions, and
    ''' BatchedMessagesIndex further down is a third. Setting one of them leaves the others at -1.
    ''' </summary>
    Friend Kafka_BatchSizeIndex As Integer = -1
    Friend Kafka_ClientIdIndex As Integer = -1
    Friend Kafka_CompressionTypeIndex As Integer = -1
    Friend Kafka_LingerMsIndex As Integer = -1
    Friend Kafka_MaxInFlightIndex As Integer = -1
    Friend Kafka_MessageMaxBytesIndex As Integer = -1
    Friend Kafka_MessageTimeoutMsIndex As Integer = -1
    Friend Kafka_QueueBufferingMaxKbytesIndex As Integer = -1
    Friend Kafka_QueueBufferingMaxMessagesIndex As Integer = -1
    Friend Kafka_RequestTimeoutMsIndex As Integer = -1
    Friend Kafka_SocketConnectionSetupTimeoutMsIndex As Integer = -1
    ''' <summary>
    ''' None of these positions is ReadOnly, and the class has no reset step, so each can be
    ''' reassigned at any time. A second header read into the same instance overwrites the positions
    ''' it finds. Every other position keeps whatever the first read stored.
    ''' </summary>
    Friend Kafka_SocketKeepaliveEnableIndex As Integer = -1
    Friend Kafka_SocketTimeoutMsIndex As Integer = -1
    Friend Kafka_SslCertificateLocationIndex As Integer = -1
    Friend Kafka_SslCertificatePemIndex As Integer = -1
    Friend Kafka_SslKeyLocationIndex As Integer = -1
    Friend Kafka_SslKeyPasswordIndex As Integer = -1
    Friend Kafka_SslKeyPemIndex As Integer = -1
    Friend Kafka_SslKeystoreLocationIndex As Integer = -1
    Friend Kafka_SslKeystorePasswordIndex As Integer = -1
    Friend Kafka_TransactionTimeoutMsIndex As Integer = -1
    ''' <summary>
    ''' Failover Kafka positions are separate from the primary Kafka positions above. Each one holds
    ''' its own column and default.
    ''' </summary>
    Friend Kafka_Failover_BootstrapServersIndex As Integer = -1
    Friend Kafka_Failover_SecurityProtocolIndex As Integer = -1
    Friend Kafka_Failover_SaslMechanismIndex As Integer = -1
    Friend Kafka_Failover_SaslUsernameIndex As Integer = -1
    Friend Kafka_Failover_SaslPasswordIndex As Integer = -1
    Friend Kafka_Failover_SslCaLocationIndex As Integer = -1
    Friend Kafka_Failover_SslCaPemIndex As Integer = -1
    Friend Kafka_Failover_SslCertificateLocationIndex As Integer = -1
    Friend Kafka_Failover_SslCertificatePemIndex As Integer = -1
    Friend Kafka_Failover_SslKeyLocationIndex As Integer = -1
    Friend Kafka_Failover_SslKeyPasswordIndex As Integer = -1
    Friend Kafka_Failover_SslKeyPemIndex As Integer = -1
    Friend Kafka_Failover_SslKeystoreLocationIndex As Integer = -1
    Friend Kafka_Failover_SslKeystorePasswordIndex As Integer = -1
    ''' <summary>
    ''' Kafka positions resume here after the Kafka_Failover_ group and run to
    ''' Kafka_ForceAvroBinaryIndex. The failover schema-registry positions and unprefixed ones such
    ''' as OutputFormatIndex are mixed in. A search for every primary Kafka position has to cover
    ''' both runs.
    ''' </summary>
    Friend Kafka_AutomaticallyCreateTopicsIndex As Integer = -1
    Friend Kafka_ReplicationFactorIndex As Integer = -1
    Friend Kafka_NumberPartitionsIndex As Integer = -1
    Friend Kafka_EnableSchemaRegistryIndex As Integer = -1
    ''' <summary>
    ''' The three Kafka_Failover_SchemaRegistry positions a few lines down mirror this field and its
    ''' two neighbours. They sit here, not in the Kafka_Failover_ group above, so a change made to
    ''' that group does not reach them.
    ''' </summary>
    Friend Kafka_SchemaRegistryUrlIndex As Integer = -1
    Friend Kafka_SchemaRegistryUsernameIndex As Integer = -1
    Friend Kafka_SchemaRegistryApiKeyIndex As Integer = -1
    Friend Kafka_Failover_SchemaRegistryUrlIndex As Integer = -1
    Friend Kafka_Failover_SchemaRegistryUsernameIndex As Integer = -1
    Friend Kafka_Failover_SchemaRegistryApiKeyIndex As Integer = -1
    Friend Kafka_SchemaSubjectNameIndex As Integer = -1
    ''' <summary>
    ''' OutputFormatIndex, AvroSchemaIndex and AvroSchemaMapIndex carry no Kafka_ prefix, yet they
    ''' sit inside the Kafka run. Other code reaches fields by name, not by where they are declared,
    ''' so moving a field within the class changes nothing at run time.
    ''' </summary>
    Friend OutputFormatIndex As Integer = -1
    Friend AvroSchemaIndex As Integer = -1
    Friend AvroSchemaMapIndex As Integer = -1
    Friend BatchedMessagesIndex As Integer = -1
    Friend Kafka_ForceAvroBinaryIndex As Integer = -1
    ''' <summary>
    ''' MaxTagsPerPublishIndex is separate from the Publish_ group further down. Its name lacks that
    ''' prefix, so a search by prefix misses it.
    ''' </summary>
    Friend MaxTagsPerPublishIndex As Integer = -1
    ''' <summary>
    ''' Azure_TypeIndex and Schema_TypeIndex are distinct positions, and both differ from
    ''' Publish_TypeIndex and Publish_Timestamp_TypeIndex. Each must be tested against -1 on its
    ''' own.
    ''' </summary>
    Friend Azure_TypeIndex As Integer = -1
    Friend Schema_TypeIndex As Integer = -1
    Friend AzureEventHubHostIndex As Integer = -1
    Friend AzureTenantIdIndex As Integer = -1
    Friend AzureClientIdIndex As Integer = -1
    Friend AzureClientSecretIndex As Integer = -1
    Friend AzureSchemaGroupIndex As Integer = -1
    Friend AzureSchemaGUIDIndex As Integer = -1
    Friend AzureIoTDeviceIDIndex As Integer = -1
    Friend AzureIoTConnectionStringIndex As Integer = -1
    Friend AzureIoTHubURLIndex As Integer = -1
    Friend AzurePartitionKeyIndex As Integer = -1
    Friend AzureIoTTransportIndex As Integer = -1
    ''' <summary>
    ''' The certificate positions from here to ServerPFXCertificatePasswordIndex have Failover_
    ''' twins with the same names after the prefix. A header that supplies both copies fills two
    ''' fields per setting. One that supplies only the primary copy leaves the Failover_ twin at -1.
    ''' </summary>
    Friend CreateCertificateIndex As Integer = -1
    Friend CertificateFilePathIndex As Integer = -1
    Friend PrivateKeyFilePathIndex As Integer = -1
    Friend PFXCertificateFilePathIndex As Integer = -1
    Friend PFXCertificatePasswordIndex As Integer = -1
    Friend ServerCertificateFilePathIndex As Integer = -1
    Friend ServerPFXCertificateFilePathIndex As Integer = -1
    Friend ServerPFXCertificatePasswordIndex As Integer = -1
    ''' <summary>
    ''' IoTEndPointIndex, AWSBrokerPortIndex and MQTTPortIndex each hold one position. Port
    ''' positions are scattered: TCPPortNumberIndex, the two AB_ port positions, these and the
    ''' database port positions later are all different fields, so none can stand in for another.
    ''' </summary>
    Friend IoTEndPointIndex As Integer = -1
    Friend AWSBrokerPortIndex As Integer = -1
    Friend MQTTPortIndex As Integer = -1
    Friend RTSEnableIndex As Integer = -1
    Friend DisableNagleIndex As Integer = -1
    Friend EnableSingleWriteIndex As Integer = -1
    Friend EnableMultipleWriteIndex As Integer = -1
    Friend TimeoutIndex As Integer = -1
    ''' <summary>
    ''' OPCUA positions run from here to OPCUADefaultNamespaceIndexIndex, broken by
    ''' MQTTProtcolVersionIndex and ClientIDIndex. The later Failover_OPCUA group mirrors only the
    ''' server, endpoint, security, authentication and PFX positions, not the timeout ones.
    ''' </summary>
    Friend OPCUAServerIndex As Integer = -1
    Friend OPCUAEndPointIndex As Integer = -1
    Friend OPCUAUseSecurityIndex As Integer = -1
    Friend OPCUADomainNameSecurityOverrideIndex As Integer = -1
    Friend MQTTProtcolVersionIndex As Integer = -1
    ''' <summary>
    ''' ClientIDIndex differs from Kafka_ClientIdIndex and AzureClientIdIndex. ID and Id would
    ''' compare equal in Visual Basic names, but the prefixes keep all three apart.
    ''' </summary>
    Friend ClientIDIndex As Integer = -1
    Friend OPCUADisableEndpointValidationIndex As Integer = -1
    Friend OPCUAUseUsernameIndex As Integer = -1
    Friend OPCUAAuthenticationTypeIndex As Integer = -1
    Friend OPCUAUsernameIndex As Integer = -1
    Friend OPCUAPasswordIndex As Integer = -1
    Friend OPCUAPFXCertificateFilePathIndex As Integer = -1
    Friend OPCUAPFXCertificatePasswordIndex As Integer = -1
    ''' <summary>
    ''' Take OPCUAWatchdogTimeoutIndex as 40 with a row that splits into 38 fields. Valid positions
    ''' are then 0 to 37, so DataStrings(40) throws even though the header had that column.
    ''' </summary>
    Friend OPCUAWatchdogTimeoutIndex As Integer = -1
    Friend OPCUASessionTimeoutIndex As Integer = -1
    Friend OPCUAOperationTimeoutIndex As Integer = -1
    Friend OPCUAPublishTimeoutIndex As Integer = -1
    Friend OPCUASecureChannelTimeoutIndex As Integer = -1
    Friend OPCUAMaxKeepAliveTimeIndex As Integer = -1
    Friend OPCUALifetimeIndex As Integer = -1
    Friend OPCUAMaxNotificationsPerPublishIndex As Integer = -1
    Friend OPCUAPriorityIndex As Integer = -1
    Friend OPCUAWatchdogCycleTimeIndex As Integer = -1
    Friend OPCUAReconnectDelayIndex As Integer = -1
    Friend OPCUAReconnectTimeoutIndex As Integer = -1
    ''' <summary>
    ''' The trailing Index marks a column position, as on every other field here. The setting name
    ''' before it is OPCUADefaultNamespaceIndex.
    ''' </summary>
    Friend OPCUADefaultNamespaceIndexIndex As Integer = -1
    ''' <summary>
    ''' ModbusTypeIndex differs from ModbusEthernetTypeIndex near the top and from SerialTypeIndex.
    ''' A header can supply any mix of them, and each one not found stays -1.
    ''' </summary>
    Friend ModbusTypeIndex As Integer = -1
    Friend ModbusSlaveDeviceAddressIndex As Integer = -1
    Friend ModbusDelayBetweenPacketsIndex As Integer = -1
    Friend AllowInvalidCertificateIndex As Integer = -1
    Friend MTConnect_EnableIndex As Integer = -1
    Friend MTConnect_AddTagsAutomaticallyIndex As Integer = -1
    Friend MTConnect_LiveDataUrlIndex As Integer = -1
    ''' <summary>
    ''' IntervalIndex and Publish_IntervalIndex are separate, as are SingleWriteIndex here and
    ''' EnableSingleWriteIndex above. Similar names give no shared storage.
    ''' </summary>
    Friend IntervalIndex As Integer = -1
    Friend WriteLatestValueOnlyIndex As Integer = -1
    Friend ReadAfterWriteIndex As Integer = -1
    Friend SingleWriteIndex As Integer = -1
    Friend Publish_SpB_Group_ID_FilterIndex As Integer = -1
    Friend Publish_SpB_Edge_Node_ID_FilterIndex As Integer = -1
    Friend Publish_SpB_Device_ID_FilterIndex As Integer = -1
    ''' <summary>
    ''' Publish_ positions run from Publish_SpB_Group_ID_FilterIndex to Publish_Time_of_DayIndex.
    ''' Tags_To_PublishIndex, the Override_ positions, Value_When_BadIndex and the Include_
    ''' positions are mixed in without that prefix.
    ''' </summary>
    Friend Publish_Selected_TagsIndex As Integer = -1
    Friend Tags_To_PublishIndex As Integer = -1
    Friend Publish_Payload_NameIndex As Integer = -1
    Friend Publish_Include_Payload_TimestampIndex As Integer = -1
    Friend Publish_Include_Payload_Timestamp_In_Each_ValueIndex As Integer = -1
    Friend Publish_Payload_Timestamp_IdIndex As Integer = -1
    Friend Publish_Payload_Timestamp_TypeIndex As Integer = -1
    Friend Publish_Payload_Timestamp_FormatIndex As Integer = -1
    ''' <summary>
    ''' Publish_Include_Payload_IdIndex, Publish_Payload_Id_NameIndex and Publish_Payload_IdIndex
    ''' are three positions for columns with related names. Each can be present or absent
    ''' independently of the other two.
    ''' </summary>
    Friend Publish_Include_Payload_IdIndex As Integer = -1
    Friend Publish_Payload_Id_NameIndex As Integer = -1
    Friend Publish_Payload_IdIndex As Integer = -1
    Friend Publish_Values_IdIndex As Integer = -1
    Friend Publish_Tag_IdIndex As Integer = -1
    Friend Publish_Value_IdIndex As Integer = -1
    ''' <summary>
    ''' Publish_Include_QualityIndex and Publish_Quality_IdIndex follow the same naming pattern as
    ''' the timestamp pair below it. Neither field depends on the other's value.
    ''' </summary>
    Friend Publish_Include_QualityIndex As Integer = -1
    Friend Publish_Quality_IdIndex As Integer = -1
    Friend Publish_Include_TimestampIndex As Integer = -1
    Friend Publish_Timestamp_IdIndex As Integer = -1
    Friend Publish_Timestamp_TypeIndex As Integer = -1
    Friend Publish_Timestamp_FormatIndex As Integer = -1
    Friend Publish_IntervalIndex As Integer = -1
    Friend Publish_On_StartupIndex As Integer = -1
    Friend Publish_Latest_Value_OnlyIndex As Integer = -1
    Friend Publish_Boolean_As_NumberIndex As Integer = -1
    ''' <summary>
    ''' Override_Value_When_BadIndex, Override_Value_When_Bad_TypeIndex,
    ''' Override_Value_Hold_TimeIndex and Value_When_BadIndex are four positions.
    ''' Value_When_BadIndex is separate from Override_Value_When_BadIndex despite the shared ending.
    ''' </summary>
    Friend Override_Value_When_BadIndex As Integer = -1
    Friend Override_Value_When_Bad_TypeIndex As Integer = -1
    Friend Override_Value_Hold_TimeIndex As Integer = -1
    Friend Value_When_BadIndex As Integer = -1
    ''' <summary>
    ''' Publish_Topic_IDIndex and Publish_Include_Topic_IdIndex differ in more than case, so both
    ''' compile. Two names that differed only by ID against Id would not.
    ''' </summary>
    Friend Publish_All_Tags_As_One_TopicIndex As Integer = -1
    Friend Publish_Topic_IDIndex As Integer = -1
    Friend Publish_Include_Topic_IdIndex As Integer = -1
    Friend Include_All_Tags_Each_PublishIndex As Integer = -1
    Friend Include_Tags_For_PeriodIndex As Integer = -1
    Friend Include_Tags_TimeIndex As Integer = -1
    Friend Publish_TypeIndex As Integer = -1
    ''' <summary>
    ''' Publish_Trigger_TagIndex holds a column position, not a tag. The tag text still has to be
    ''' read from DataStrings at that position.
    ''' </summary>
    Friend Publish_Trigger_TagIndex As Integer = -1
    Friend Publish_Digital_Trigger_TypeIndex As Integer = -1
    Friend Publish_Time_of_DayIndex As Integer = -1
    ''' <summary>
    ''' EnableStoreAndForwardIndex and LastInFirstOutIndex are separate positions. A header can give
    ''' either one without the other.
    ''' </summary>
    Friend EnableStoreAndForwardIndex As Integer = -1
    Friend LastInFirstOutIndex As Integer = -1
    ''' <summary>
    ''' EnableFailoverIndex is set independently of every Failover_ position below. A header can
    ''' supply failover connection columns without this one, which leaves it at -1 while those are
    ''' set.
    ''' </summary>
    Friend EnableFailoverIndex As Integer = -1
    ''' <summary>
    ''' Failover_ positions mirror a subset of the primary settings above. Each has its own column
    ''' position, independent of its primary counterpart.
    ''' </summary>
    Friend Failover_IPAddressIndex As Integer = -1
    ''' <summary>
    ''' Failover_TCPPortNumberIndex mirrors TCPPortNumberIndex by name only; storing one does not
    ''' copy the other. The two fields can even point at the same column, since nothing compares
    ''' them.
    ''' </summary>
    Friend Failover_TCPPortNumberIndex As Integer = -1
    Friend Failover_SerialPortNumberIndex As Integer = -1
    Friend Failover_SerialPortNameIndex As Integer = -1
    Friend Failover_BaudRateIndex As Integer = -1
    Friend Failover_DataBitsIndex As Integer = -1
    Friend Failover_ParityIndex As Integer = -1
    Friend Failover_StopBitsIndex As Integer = -1
    Friend Failover_BackplaneIndex As Integer = -1
    Friend Failover_SlotIndex As Integer = -1
    Friend Failover_SiemensRackIndex As Integer = -1
    Friend Failover_SiemensSlotIndex As Integer = -1
    Friend Failover_AB_CSP_TCPPortNumberIndex As Integer = -1
    Friend Failover_AB_EIP_TCPPortNumberIndex As Integer = -1
    Friend Failover_UserNameIndex As Integer = -1
    Friend Failover_PasswordIndex As Integer = -1
    ''' <summary>
    ''' The Failover_Azure positions mirror the eleven Azure positions from AzureEventHubHostIndex
    ''' to AzureIoTTransportIndex, in the same order. Azure_TypeIndex has no failover twin.
    ''' </summary>
    Friend Failover_AzureEventHubHostIndex As Integer = -1
    Friend Failover_AzureTenantIdIndex As Integer = -1
    Friend Failover_AzureClientIdIndex As Integer = -1
    Friend Failover_AzureClientSecretIndex As Integer = -1
    Friend Failover_AzureSchemaGroupIndex As Integer = -1
    Friend Failover_AzureSchemaGUIDIndex As Integer = -1
    Friend Failover_AzureIoTDeviceIDIndex As Integer = -1
    Friend Failover_AzureIoTConnectionStringIndex As Integer = -1
    Friend Failover_AzureIoTHubURLIndex As Integer = -1
    Friend Failover_AzurePartitionKeyIndex As Integer = -1
    Friend Failover_AzureIoTTransportIndex As Integer = -1
    Friend Failover_CreateCertificateIndex As Integer = -1
    Friend Failover_CertificateFilePathIndex As Integer = -1
    Friend Failover_PrivateKeyFilePathIndex As Integer = -1
    Friend Failover_PFXCertificateFilePathIndex As Integer = -1
    Friend Failover_PFXCertificatePasswordIndex As Integer = -1
    Friend Failover_ServerCertificateFilePathIndex As Integer = -1
    Friend Failover_ServerPFXCertificateFilePathIndex As Integer = -1
    Friend Failover_ServerPFXCertificatePasswordIndex As Integer = -1
    Friend Failover_IoTEndPointIndex As Integer = -1
    Friend Failover_AWSBrokerPortIndex As Integer = -1
    Friend Failover_MQTTPortIndex As Integer = -1
    Friend Failover_RTSEnableIndex As Integer = -1
    ''' <summary>
    ''' The Failover_OPCUA positions cover the server, endpoint, security, authentication and PFX
    ''' settings. OPCUADomainNameSecurityOverrideIndex, OPCUADisableEndpointValidationIndex and the
    ''' OPCUA timeout positions have no Failover_ twin.
    ''' </summary>
    Friend Failover_OPCUAServerIndex As Integer = -1
    Friend Failover_OPCUAEndPointIndex As Integer = -1
    Friend Failover_OPCUAUseSecurityIndex As Integer = -1
    Friend Failover_OPCUAUseUsernameIndex As Integer = -1
    Friend Failover_OPCUAAuthenticationTypeIndex As Integer = -1
    Friend Failover_OPCUAUsernameIndex As Integer = -1
    Friend Failover_OPCUAPasswordIndex As Integer = -1
    Friend Failover_OPCUAPFXCertificateFilePathIndex As Integer = -1
    Friend Failover_OPCUAPFXCertificatePasswordIndex As Integer = -1
    ''' <summary>
    ''' This is the only Failover_MTConnect position. MTConnect_EnableIndex and
    ''' MTConnect_AddTagsAutomaticallyIndex have no failover twin.
    ''' </summary>
    Friend Failover_MTConnect_LiveDataUrlIndex As Integer = -1
    ''' <summary>
    ''' The BACnet positions from here to BACnet_MaxObjectsPerReadIndex have no Failover_ twins.
    ''' </summary>
    Friend BACnet_LocalAddressIndex As Integer = -1
    Friend BACnet_LocalPortIndex As Integer = -1
    Friend BACnet_UseBBMDIndex As Integer = -1
    Friend BACnet_BBMDAddressIndex As Integer = -1
    Friend BACnet_BBMDTimeToLiveIndex As Integer = -1
    Friend BACnet_DiscoveryCacheLifetimeIndex As Integer = -1
    Friend BACnet_EnableCOVIndex As Integer = -1
    Friend BACnet_COVLifetimeIndex As Integer = -1
    Friend BACnet_MaxObjectsPerReadIndex As Integer = -1
    Friend HostIndex As Integer = -1
    ''' <summary>
    ''' Failover_HostIndex sits beside HostIndex, outside the Failover_ group above. A maintainer
    ''' who adds failover handling group by group has to find this field here.
    ''' </summary>
    Friend Failover_HostIndex As Integer = -1
    ''' <summary>
    ''' SpB positions from here to SpBExcludeMetricsIndex hold one column each. SpBFilterGroupsIndex
    ''' and Publish_SpB_Group_ID_FilterIndex above are different fields.
    ''' </summary>
    Friend SpBModeIndex As Integer = -1
    Friend SpBSCADAHostModeIndex As Integer = -1
    Friend SpBSCADAHostIDIndex As Integer = -1
    Friend SpBSubscribeIndex As Integer = -1
    Friend SpBVersionIndex As Integer = -1
    Friend SpBReorderTimeoutIndex As Integer = -1
    ''' <summary>
    ''' AddTagsAutomaticallyIndex is separate from MTConnect_AddTagsAutomaticallyIndex. A header can
    ''' set either one without touching the other.
    ''' </summary>
    Friend AddTagsAutomaticallyIndex As Integer = -1
    Friend SpBFilterGroupsIndex As Integer = -1
    Friend SpBFilterEdgeNodesIndex As Integer = -1
    Friend SpBFilterDevicesIndex As Integer = -1
    Friend SpBExcludeMetricsIndex As Integer = -1
    ''' <summary>
    ''' Database positions run from here to AllowWritesIndex. They resume after the sent block with
    ''' MongoDBPortIndex through RedshiftPortIndex.
    ''' </summary>
    Friend DBProviderIndex As Integer = -1
    Friend DBServerNameIndex As Integer = -1
    ''' <summary>
    ''' UseTagValueForDBServerNameIndex and TagForDBServerNameIndex form a trio with
    ''' DBServerNameIndex. Each of the three is found and defaulted separately, as are the three
    ''' DatabaseName positions below.
    ''' </summary>
    Friend UseTagValueForDBServerNameIndex As Integer = -1
    Friend TagForDBServerNameIndex As Integer = -1
    Friend DBEnableSSLIndex As Integer = -1
    Friend DBSSLCertificateIndex As Integer = -1
    Friend DBSSLKeyIndex As Integer = -1
    Friend MySQLSSLModeIndex As Integer = -1
    ''' <summary>
    ''' Database port positions are split by provider. Cassandra, PostgreSQL, SQLServer, Oracle,
    ''' mySQL and MariaDB come here, and MongoDB, InfluxDB and Redshift come after the sent block.
    ''' Each field holds a column position, not a port number.
    ''' </summary>
    Friend CassandraPortIndex As Integer = -1
    Friend PostgreSQLPortIndex As Integer = -1
    Friend SQLServerPortIndex As Integer = -1
    Friend OraclePortIndex As Integer = -1
    ''' <summary>
    ''' Visual Basic names are not case-sensitive, so mySQLPortIndex and a new MySQLPortIndex would
    ''' be the same identifier and would not compile. A later MySQL setting needs a different name.
    ''' </summary>
    Friend mySQLPortIndex As Integer = -1
    ''' <summary>
    ''' MySQLSSLModeIndex uses a different name from mySQLPortIndex, so both compile despite sharing
    ''' the MySQL stem.
    ''' </summary>
    Friend MariaDBPortIndex As Integer = -1
    Friend OracleUseTNSNamesFileIndex As Integer = -1
    Friend OracleTNSNamesFolderIndex As Integer = -1
    Friend DatabaseNameIndex As Integer = -1
    Friend UseTagValueForDatabaseNameIndex As Integer = -1
    Friend TagForDatabaseNameIndex As Integer = -1
    Friend UseWinNTAuthenticationIndex As Integer = -1
    Friend DBUserNameIndex As Integer = -1
    Friend DBPasswordIndex As Integer = -1
    Friend TrustServerCertificateIndex As Integer = -1
    Friend DBConnectTimeoutIndex As Integer = -1
    Friend DBReconnectTimeIndex As Integer = -1
    Friend DBTimeoutIndex As Integer = -1
    Friend DisableWritingNullValuesIndex As Integer = -1
    ''' <summary>
    ''' AllowWritesIndex closes the received block that began at NameIndex. The next field opens the
    ''' sent block.
    ''' </summary>
    Friend AllowWritesIndex As Integer = -1
    ''' <summary>
    ''' This is the sent counterpart of NameIndex through AllowWritesIndex, entry for entry. Both
    ''' blocks hold 342 fields in the same order.
    ''' </summary>
    Friend SendNameIndex As Integer = -1
    ''' <summary>
    ''' Sent positions are ordinary fields with the same -1 default. A header can fill NameIndex and
    ''' leave SendNameIndex at -1, or the reverse; setting one never sets the other.
    ''' </summary>
    Friend SendDriverIndex As Integer = -1
    Friend SendEnableIndex As Integer = -1
    Friend SendEnableByTagIndex As Integer = -1
    Friend SendEnableTagIndex As Integer = -1
    Friend SendGoodQualityWhenDisabledIndex As Integer = -1
    ''' <summary>
    ''' SendComm_ value and Tag positions pair up as the received Comm_ ones do, twelve pairs ending
    ''' at SendComm_CountResetTagIndex.
    ''' </summary>
    Friend SendComm_BadIndex As Integer = -1
    Friend SendComm_BadTagIndex As Integer = -1
    Friend SendComm_GoodIndex As Integer = -1
    Friend SendComm_GoodTagIndex As Integer = -1
    Friend SendComm_BufferingIndex As Integer = -1
    Friend SendComm_BufferingTagIndex As Integer = -1
    Friend SendComm_BadCountIndex As Integer = -1
    Friend SendComm_BadCountTagIndex As Integer = -1
    Friend SendComm_BadReadCountIndex As Integer = -1
    Friend SendComm_BadReadCountTagIndex As Integer = -1
    Friend SendComm_BadTimeIndex As Integer = -1
    Friend SendComm_BadTimeTagIndex As Integer = -1
    Friend SendComm_BadWriteCountIndex As Integer = -1
    Friend SendComm_BadWriteCountTagIndex As Integer = -1
    Friend SendComm_GoodCountIndex As Integer = -1
    Friend SendComm_GoodCountTagIndex As Integer = -1
    Friend SendComm_GoodReadCountIndex As Integer = -1
    Friend SendComm_GoodReadCountTagIndex As Integer = -1
    Friend SendComm_GoodTimeIndex As Integer = -1
    Friend SendComm_GoodTimeTagIndex As Integer = -1
    Friend SendComm_GoodWriteCountIndex As Integer = -1
    Friend SendComm_GoodWriteCountTagIndex As Integer = -1
    Friend SendComm_CountResetIndex As Integer = -1
    Friend SendComm_CountResetTagIndex As Integer = -1
    Friend SendConnectionIndex As Integer = -1
    Friend SendSimulationIndex As Integer = -1
    ''' <summary>
    ''' Take IPAddressIndex as 9 and SendIPAddressIndex as 61. One row then yields both texts, from
    ''' DataStrings(9) and DataStrings(61). The second read needs the row to have at least 62
    ''' fields.
    ''' </summary>
    Friend SendIPAddressIndex As Integer = -1
    Friend SendMachineNameIndex As Integer = -1
    Friend SendTCPPortNumberIndex As Integer = -1
    Friend SendSerialPortNumberIndex As Integer = -1
    Friend SendSerialPortNameIndex As Integer = -1
    Friend SendSerialTypeIndex As Integer = -1
    Friend SendModbusEthernetTypeIndex As Integer = -1
    Friend SendBaudRateIndex As Integer = -1
    Friend SendDataBitsIndex As Integer = -1
    Friend SendParityIndex As Integer = -1
    Friend SendStopBitsIndex As Integer = -1
    Friend SendNumberOfRetriesIndex As Integer = -1
    Friend SendNumberOfBadMessagesToOfflineIndex As Integer = -1
    Friend SendOfflineOnErrorIndex As Integer = -1
    Friend SendCheckToReturnToOnlineRateIndex As Integer = -1
    Friend SendABLogixProcessorTypeIndex As Integer = -1
    Friend SendABClassicProcessorTypeIndex As Integer = -1
    Friend SendSiemensProcessorTypeIndex As Integer = -1
    Friend SendSiemensLinkTypeIndex As Integer = -1
    Friend SendBackplaneIndex As Integer = -1
    Friend SendSlotIndex As Integer = -1
    Friend SendSiemensRackIndex As Integer = -1
    Friend SendSiemensSlotIndex As Integer = -1
    Friend SendSimulateIndex As Integer = -1
    Friend SendGatewayIndex As Integer = -1
    Friend SendABDriverIndex As Integer = -1
    Friend SendTransactionTimeoutIndex As Integer = -1
    Friend SendConnectionTimeoutIndex As Integer = -1
    Friend SendAB_CSP_TCPPortNumberIndex As Integer = -1
    Friend SendAB_EIP_TCPPortNumberIndex As Integer = -1
    Friend SendSSLIndex As Integer = -1
    Friend SendTLSVersionIndex As Integer = -1
    Friend SendUserNameIndex As Integer = -1
    Friend SendPasswordIndex As Integer = -1
    Friend SendKeepAliveTimeIndex As Integer = -1
    Friend SendSessionExpiryIntervalIndex As Integer = -1
    Friend SendReconnectTimeIndex As Integer = -1
    Friend SendMQTTBufferTimeoutIndex As Integer = -1
    Friend SendMQTTMaxBufferMessagesIndex As Integer = -1
    Friend SendRetainMessagesIndex As Integer = -1
    ''' <summary>
    ''' Sent Kafka positions follow the same split as the received ones: the primary settings, then
    ''' the SendKafka_Failover_ group, then the schema-registry and Avro positions.
    ''' </summary>
    Friend SendKafka_BootstrapServersIndex As Integer = -1
    Friend SendKafka_SecurityProtocolIndex As Integer = -1
    Friend SendKafka_SaslMechanismIndex As Integer = -1
    Friend SendKafka_SaslUsernameIndex As Integer = -1
    Friend SendKafka_SaslPasswordIndex As Integer = -1
    Friend SendKafka_SslCaLocationIndex As Integer = -1
    Friend SendKafka_SslCaPemIndex As Integer = -1
    Friend SendKafka_AcksIndex As Integer = -1
    Friend SendKafka_BatchNumMessagesIndex As Integer = -1
    Friend SendKafka_BatchSizeIndex As Integer = -1
    Friend SendKafka_ClientIdIndex As Integer = -1
    Friend SendKafka_CompressionTypeIndex As Integer = -1
    Friend SendKafka_LingerMsIndex As Integer = -1
    Friend SendKafka_MaxInFlightIndex As Integer = -1
    Friend SendKafka_MessageMaxBytesIndex As Integer = -1
    Friend SendKafka_MessageTimeoutMsIndex As Integer = -1
    Friend SendKafka_QueueBufferingMaxKbytesIndex As Integer = -1
    Friend SendKafka_QueueBufferingMaxMessagesIndex As Integer = -1
    Friend SendKafka_RequestTimeoutMsIndex As Integer = -1
    Friend SendKafka_SocketConnectionSetupTimeoutMsIndex As Integer = -1
    Friend SendKafka_SocketKeepaliveEnableIndex As Integer = -1
    Friend SendKafka_SocketTimeoutMsIndex As Integer = -1
    Friend SendKafka_SslCertificateLocationIndex As Integer = -1
    Friend SendKafka_SslCertificatePemIndex As Integer = -1
    Friend SendKafka_SslKeyLocationIndex As Integer = -1
    Friend SendKafka_SslKeyPasswordIndex As Integer = -1
    Friend SendKafka_SslKeyPemIndex As Integer = -1
    Friend SendKafka_SslKeystoreLocationIndex As Integer = -1
    Friend SendKafka_SslKeystorePasswordIndex As Integer = -1
    Friend SendKafka_TransactionTimeoutMsIndex As Integer = -1
    Friend SendKafka_Failover_BootstrapServersIndex As Integer = -1
    Friend SendKafka_Failover_SecurityProtocolIndex As Integer = -1
    Friend SendKafka_Failover_SaslMechanismIndex As Integer = -1
    Friend SendKafka_Failover_SaslUsernameIndex As Integer = -1
    Friend SendKafka_Failover_SaslPasswordIndex As Integer = -1
    Friend SendKafka_Failover_SslCaLocationIndex As Integer = -1
    Friend SendKafka_Failover_SslCaPemIndex As Integer = -1
    Friend SendKafka_Failover_SslCertificateLocationIndex As Integer = -1
    Friend SendKafka_Failover_SslCertificatePemIndex As Integer = -1
    Friend SendKafka_Failover_SslKeyLocationIndex As Integer = -1
    Friend SendKafka_Failover_SslKeyPasswordIndex As Integer = -1
    Friend SendKafka_Failover_SslKeyPemIndex As Integer = -1
    Friend SendKafka_Failover_SslKeystoreLocationIndex As Integer = -1
    Friend SendKafka_Failover_SslKeystorePasswordIndex As Integer = -1
    Friend SendKafka_AutomaticallyCreateTopicsIndex As Integer = -1
    Friend SendKafka_ReplicationFactorIndex As Integer = -1
    Friend SendKafka_NumberPartitionsIndex As Integer = -1
    Friend SendKafka_EnableSchemaRegistryIndex As Integer = -1
    Friend SendKafka_SchemaRegistryUrlIndex As Integer = -1
    Friend SendKafka_SchemaRegistryUsernameIndex As Integer = -1
    Friend SendKafka_SchemaRegistryApiKeyIndex As Integer = -1
    Friend SendKafka_Failover_SchemaRegistryUrlIndex As Integer = -1
    Friend SendKafka_Failover_SchemaRegistryUsernameIndex As Integer = -1
    Friend SendKafka_Failover_SchemaRegistryApiKeyIndex As Integer = -1
    Friend SendKafka_SchemaSubjectNameIndex As Integer = -1
    Friend SendOutputFormatIndex As Integer = -1
    Friend SendAvroSchemaIndex As Integer = -1
    Friend SendAvroSchemaMapIndex As Integer = -1
    Friend SendBatchedMessagesIndex As Integer = -1
    Friend SendKafka_ForceAvroBinaryIndex As Integer = -1
    Friend SendMaxTagsPerPublishIndex As Integer = -1
    Friend SendAzure_TypeIndex As Integer = -1
    Friend SendSchema_TypeIndex As Integer = -1
    Friend SendAzureEventHubHostIndex As Integer = -1
    Friend SendAzureTenantIdIndex As Integer = -1
    Friend SendAzureClientIdIndex As Integer = -1
    Friend SendAzureClientSecretIndex As Integer = -1
    Friend SendAzureSchemaGroupIndex As Integer = -1
    Friend SendAzureSchemaGUIDIndex As Integer = -1
    Friend SendAzureIoTDeviceIDIndex As Integer = -1
    Friend SendAzureIoTConnectionStringIndex As Integer = -1
    Friend SendAzureIoTHubURLIndex As Integer = -1
    Friend SendAzurePartitionKeyIndex As Integer = -1
    Friend SendAzureIoTTransportIndex As Integer = -1
    Friend SendCreateCertificateIndex As Integer = -1
    Friend SendCertificateFilePathIndex As Integer = -1
    Friend SendPrivateKeyFilePathIndex As Integer = -1
    Friend SendPFXCertificateFilePathIndex As Integer = -1
    Friend SendPFXCertificatePasswordIndex As Integer = -1
    Friend SendServerCertificateFilePathIndex As Integer = -1
    Friend SendServerPFXCertificateFilePathIndex As Integer = -1
    Friend SendServerPFXCertificatePasswordIndex As Integer = -1
    Friend SendIoTEndPointIndex As Integer = -1
    Friend SendAWSBrokerPortIndex As Integer = -1
    Friend SendMQTTPortIndex As Integer = -1
    Friend SendRTSEnableIndex As Integer = -1
    Friend SendDisableNagleIndex As Integer = -1
    Friend SendEnableSingleWriteIndex As Integer = -1
    Friend SendEnableMultipleWriteIndex As Integer = -1
    Friend SendTimeoutIndex As Integer = -1
    Friend SendOPCUAServerIndex As Integer = -1
    Friend SendOPCUAEndPointIndex As Integer = -1
    Friend SendOPCUAUseSecurityIndex As Integer = -1
    Friend SendOPCUADomainNameSecurityOverrideIndex As Integer = -1
    Friend SendMQTTProtcolVersionIndex As Integer = -1
    Friend SendClientIDIndex As Integer = -1
    Friend SendOPCUADisableEndpointValidationIndex As Integer = -1
    Friend SendOPCUAUseUsernameIndex As Integer = -1
    Friend SendOPCUAAuthenticationTypeIndex As Integer = -1
    Friend SendOPCUAUsernameIndex As Integer = -1
    Friend SendOPCUAPasswordIndex As Integer = -1
    Friend SendOPCUAPFXCertificateFilePathIndex As Integer = -1
    Friend SendOPCUAPFXCertificatePasswordIndex As Integer = -1
    Friend SendOPCUAWatchdogTimeoutIndex As Integer = -1
    Friend SendOPCUASessionTimeoutIndex As Integer = -1
    Friend SendOPCUAOperationTimeoutIndex As Integer = -1
    Friend SendOPCUAPublishTimeoutIndex As Integer = -1
    Friend SendOPCUASecureChannelTimeoutIndex As Integer = -1
    Friend SendOPCUAMaxKeepAliveTimeIndex As Integer = -1
    Friend SendOPCUALifetimeIndex As Integer = -1
    Friend SendOPCUAMaxNotificationsPerPublishIndex As Integer = -1
    Friend SendOPCUAPriorityIndex As Integer = -1
    Friend SendOPCUAWatchdogCycleTimeIndex As Integer = -1
    Friend SendOPCUAReconnectDelayIndex As Integer = -1
    Friend SendOPCUAReconnectTimeoutIndex As Integer = -1
    Friend SendOPCUADefaultNamespaceIndexIndex As Integer = -1
    Friend SendModbusTypeIndex As Integer = -1
    Friend SendModbusSlaveDeviceAddressIndex As Integer = -1
    Friend SendModbusDelayBetweenPacketsIndex As Integer = -1
    Friend SendAllowInvalidCertificateIndex As Integer = -1
    Friend SendMTConnect_EnableIndex As Integer = -1
    Friend SendMTConnect_AddTagsAutomaticallyIndex As Integer = -1
    Friend SendMTConnect_LiveDataUrlIndex As Integer = -1
    Friend SendIntervalIndex As Integer = -1
    Friend SendWriteLatestValueOnlyIndex As Integer = -1
    Friend SendReadAfterWriteIndex As Integer = -1
    Friend SendSingleWriteIndex As Integer = -1
    Friend SendPublish_SpB_Group_ID_FilterIndex As Integer = -1
    Friend SendPublish_SpB_Edge_Node_ID_FilterIndex As Integer = -1
    Friend SendPublish_SpB_Device_ID_FilterIndex As Integer = -1
    Friend SendPublish_Selected_TagsIndex As Integer = -1
    Friend SendTags_To_PublishIndex As Integer = -1
    Friend SendPublish_Payload_NameIndex As Integer = -1
    Friend SendPublish_Include_Payload_TimestampIndex As Integer = -1
    Friend SendPublish_Include_Payload_Timestamp_In_Each_ValueIndex As Integer = -1
    Friend SendPublish_Payload_Timestamp_IdIndex As Integer = -1
    Friend SendPublish_Payload_Timestamp_TypeIndex As Integer = -1
    Friend SendPublish_Payload_Timestamp_FormatIndex As Integer = -1
    Friend SendPublish_Include_Payload_IdIndex As Integer = -1
    Friend SendPublish_Payload_Id_NameIndex As Integer = -1
    Friend SendPublish_Payload_IdIndex As Integer = -1
    Friend SendPublish_Values_IdIndex As Integer = -1
    Friend SendPublish_Tag_IdIndex As Integer = -1
    Friend SendPublish_Value_IdIndex As Integer = -1
    Friend SendPublish_Include_QualityIndex As Integer = -1
    Friend SendPublish_Quality_IdIndex As Integer = -1
    Friend SendPublish_Include_TimestampIndex As Integer = -1
    Friend SendPublish_Timestamp_IdIndex As Integer = -1
    Friend SendPublish_Timestamp_TypeIndex As Integer = -1
    Friend SendPublish_Timestamp_FormatIndex As Integer = -1
    Friend SendPublish_IntervalIndex As Integer = -1
    Friend SendPublish_On_StartupIndex As Integer = -1
    Friend SendPublish_Latest_Value_OnlyIndex As Integer = -1
    Friend SendPublish_Boolean_As_NumberIndex As Integer = -1
    Friend SendOverride_Value_When_BadIndex As Integer = -1
    ''' <summary>
    ''' No Boolean here belongs to this sent position. newOverride_Value_When_Bad_TypeFound has no
    ''' Send twin.
    ''' </summary>
    Friend SendOverride_Value_When_Bad_TypeIndex As Integer = -1
    Friend SendOverride_Value_Hold_TimeIndex As Integer = -1
    Friend SendValue_When_BadIndex As Integer = -1
    Friend SendPublish_All_Tags_As_One_TopicIndex As Integer = -1
    Friend SendPublish_Topic_IDIndex As Integer = -1
    Friend SendPublish_Include_Topic_IdIndex As Integer = -1
    Friend SendInclude_All_Tags_Each_PublishIndex As Integer = -1
    Friend SendInclude_Tags_For_PeriodIndex As Integer = -1
    Friend SendInclude_Tags_TimeIndex As Integer = -1
    Friend SendPublish_TypeIndex As Integer = -1
    Friend SendPublish_Trigger_TagIndex As Integer = -1
    Friend SendPublish_Digital_Trigger_TypeIndex As Integer = -1
    Friend SendPublish_Time_of_DayIndex As Integer = -1
    Friend SendEnableStoreAndForwardIndex As Integer = -1
    Friend SendLastInFirstOutIndex As Integer = -1
    Friend SendEnableFailoverIndex As Integer = -1
    ''' <summary>
    ''' Sent failover positions carry both prefixes, Send first and Failover_ second. A search for
    ''' names that start with Failover_ misses them.
    ''' </summary>
    Friend SendFailover_IPAddressIndex As Integer = -1
    Friend SendFailover_TCPPortNumberIndex As Integer = -1
    Friend SendFailover_SerialPortNumberIndex As Integer = -1
    Friend SendFailover_SerialPortNameIndex As Integer = -1
    Friend SendFailover_BaudRateIndex As Integer = -1
    Friend SendFailover_DataBitsIndex As Integer = -1
    Friend SendFailover_ParityIndex As Integer = -1
    Friend SendFailover_StopBitsIndex As Integer = -1
    Friend SendFailover_BackplaneIndex As Integer = -1
    Friend SendFailover_SlotIndex As Integer = -1
    Friend SendFailover_SiemensRackIndex As Integer = -1
    Friend SendFailover_SiemensSlotIndex As Integer = -1
    Friend SendFailover_AB_CSP_TCPPortNumberIndex As Integer = -1
    Friend SendFailover_AB_EIP_TCPPortNumberIndex As Integer = -1
    Friend SendFailover_UserNameIndex As Integer = -1
    Friend SendFailover_PasswordIndex As Integer = -1
    Friend SendFailover_AzureEventHubHostIndex As Integer = -1
    Friend SendFailover_AzureTenantIdIndex As Integer = -1
    Friend SendFailover_AzureClientIdIndex As Integer = -1
    Friend SendFailover_AzureClientSecretIndex As Integer = -1
    Friend SendFailover_AzureSchemaGroupIndex As Integer = -1
    Friend SendFailover_AzureSchemaGUIDIndex As Integer = -1
    Friend SendFailover_AzureIoTDeviceIDIndex As Integer = -1
    Friend SendFailover_AzureIoTConnectionStringIndex As Integer = -1
    Friend SendFailover_AzureIoTHubURLIndex As Integer = -1
    Friend SendFailover_AzurePartitionKeyIndex As Integer = -1
    Friend SendFailover_AzureIoTTransportIndex As Integer = -1
    Friend SendFailover_CreateCertificateIndex As Integer = -1
    Friend SendFailover_CertificateFilePathIndex As Integer = -1
    Friend SendFailover_PrivateKeyFilePathIndex As Integer = -1
    Friend SendFailover_PFXCertificateFilePathIndex As Integer = -1
    Friend SendFailover_PFXCertificatePasswordIndex As Integer = -1
    Friend SendFailover_ServerCertificateFilePathIndex As Integer = -1
    Friend SendFailover_ServerPFXCertificateFilePathIndex As Integer = -1
    Friend SendFailover_ServerPFXCertificatePasswordIndex As Integer = -1
    Friend SendFailover_IoTEndPointIndex As Integer = -1
    Friend SendFailover_AWSBrokerPortIndex As Integer = -1
    Friend SendFailover_MQTTPortIndex As Integer = -1
    Friend SendFailover_RTSEnableIndex As Integer = -1
    Friend SendFailover_OPCUAServerIndex As Integer = -1
    Friend SendFailover_OPCUAEndPointIndex As Integer = -1
    Friend SendFailover_OPCUAUseSecurityIndex As Integer = -1
    Friend SendFailover_OPCUAUseUsernameIndex As Integer = -1
    Friend SendFailover_OPCUAAuthenticationTypeIndex As Integer = -1
    Friend SendFailover_OPCUAUsernameIndex As Integer = -1
    Friend SendFailover_OPCUAPasswordIndex As Integer = -1
    Friend SendFailover_OPCUAPFXCertificateFilePathIndex As Integer = -1
    Friend SendFailover_OPCUAPFXCertificatePasswordIndex As Integer = -1
    Friend SendFailover_MTConnect_LiveDataUrlIndex As Integer = -1
    Friend SendBACnet_LocalAddressIndex As Integer = -1
    Friend SendBACnet_LocalPortIndex As Integer = -1
    Friend SendBACnet_UseBBMDIndex As Integer = -1
    Friend SendBACnet_BBMDAddressIndex As Integer = -1
    Friend SendBACnet_BBMDTimeToLiveIndex As Integer = -1
    Friend SendBACnet_DiscoveryCacheLifetimeIndex As Integer = -1
    Friend SendBACnet_EnableCOVIndex As Integer = -1
    Friend SendBACnet_COVLifetimeIndex As Integer = -1
    Friend SendBACnet_MaxObjectsPerReadIndex As Integer = -1
    Friend SendHostIndex As Integer = -1
    ''' <summary>
    ''' As in the received block, SendFailover_HostIndex sits beside SendHostIndex rather than in
    ''' the SendFailover_ group.
    ''' </summary>
    Friend SendFailover_HostIndex As Integer = -1
    Friend SendSpBModeIndex As Integer = -1
    Friend SendSpBSCADAHostModeIndex As Integer = -1
    Friend SendSpBSCADAHostIDIndex As Integer = -1
    Friend SendSpBSubscribeIndex As Integer = -1
    Friend SendSpBVersionIndex As Integer = -1
    Friend SendSpBReorderTimeoutIndex As Integer = -1
    Friend SendAddTagsAutomaticallyIndex As Integer = -1
    Friend SendSpBFilterGroupsIndex As Integer = -1
    Friend SendSpBFilterEdgeNodesIndex As Integer = -1
    Friend SendSpBFilterDevicesIndex As Integer = -1
    Friend SendSpBExcludeMetricsIndex As Integer = -1
    Friend SendDBProviderIndex As Integer = -1
    Friend SendDBServerNameIndex As Integer = -1
    Friend SendUseTagValueForDBServerNameIndex As Integer = -1
    Friend SendTagForDBServerNameIndex As Integer = -1
    Friend SendDBEnableSSLIndex As Integer = -1
    Friend SendDBSSLCertificateIndex As Integer = -1
    Friend SendDBSSLKeyIndex As Integer = -1
    Friend SendMySQLSSLModeIndex As Integer = -1
    Friend SendCassandraPortIndex As Integer = -1
    Friend SendPostgreSQLPortIndex As Integer = -1
    Friend SendSQLServerPortIndex As Integer = -1
    Friend SendOraclePortIndex As Integer = -1
    ''' <summary>
    ''' The same case rule as mySQLPortIndex applies here. SendMySQLPortIndex would collide with
    ''' this field.
    ''' </summary>
    Friend SendmySQLPortIndex As Integer = -1
    Friend SendMariaDBPortIndex As Integer = -1
    Friend SendOracleUseTNSNamesFileIndex As Integer = -1
    Friend SendOracleTNSNamesFolderIndex As Integer = -1
    Friend SendDatabaseNameIndex As Integer = -1
    Friend SendUseTagValueForDatabaseNameIndex As Integer = -1
    Friend SendTagForDatabaseNameIndex As Integer = -1
    Friend SendUseWinNTAuthenticationIndex As Integer = -1
    Friend SendDBUserNameIndex As Integer = -1
    Friend SendDBPasswordIndex As Integer = -1
    Friend SendTrustServerCertificateIndex As Integer = -1
    Friend SendDBConnectTimeoutIndex As Integer = -1
    Friend SendDBReconnectTimeIndex As Integer = -1
    Friend SendDBTimeoutIndex As Integer = -1
    Friend SendDisableWritingNullValuesIndex As Integer = -1
    ''' <summary>
    ''' SendAllowWritesIndex ends the main sent block. The received Snowflake, SNMP and later
    ''' positions follow it, and their sent twins come after those.
    ''' </summary>
    Friend SendAllowWritesIndex As Integer = -1
    ''' <summary>
    ''' Received positions resume here, after the sent block above, for Snowflake, SNMP, further
    ''' database and cloud settings, and oBIX. The class is therefore not one received half followed
    ''' by one sent half. Their sent twins start at SendSnowflake_TransportTypeIndex and
    ''' SendSNMP_PortIndex.
    ''' </summary>
    Friend Snowflake_TransportTypeIndex As Integer = -1
    ''' <summary>
    ''' Snowflake positions have their own failover subset, from
    ''' Snowflake_Failover_AccountIdentifierIndex to Snowflake_Failover_PipeIndex. TransportType,
    ''' AuthType, IngestHostOverride, ChannelName and the tuning and validation positions have no
    ''' failover twin.
    ''' </summary>
    Friend Snowflake_AccountIdentifierIndex As Integer = -1
    Friend Snowflake_AccountHostOverrideIndex As Integer = -1
    Friend Snowflake_UserIndex As Integer = -1
    Friend Snowflake_AuthTypeIndex As Integer = -1
    ''' <summary>
    ''' Snowflake_PrivateKeyPemIndex and Snowflake_PrivateKeyPathIndex are separate positions, so a
    ''' header may carry one, both or neither. Nothing in this class chooses between them.
    ''' </summary>
    Friend Snowflake_PrivateKeyPemIndex As Integer = -1
    Friend Snowflake_PrivateKeyPathIndex As Integer = -1
    Friend Snowflake_PrivateKeyPassphraseIndex As Integer = -1
    Friend Snowflake_ProgrammaticAccessTokenIndex As Integer = -1
    Friend Snowflake_IngestHostOverrideIndex As Integer = -1
    Friend Snowflake_DatabaseIndex As Integer = -1
    Friend Snowflake_SchemaNameIndex As Integer = -1
    Friend Snowflake_TableIndex As Integer = -1
    Friend Snowflake_PipeIndex As Integer = -1
    Friend Snowflake_ChannelNameIndex As Integer = -1
    Friend Snowflake_CreateTableIfMissingIndex As Integer = -1
    Friend Snowflake_FailOnUncommittedRowsIndex As Integer = -1
    Friend Snowflake_ColumnMapIndex As Integer = -1
    ''' <summary>
    ''' The tuning positions from Snowflake_MaxRequestBytesIndex to Snowflake_RetryBackoffMsIndex
    ''' hold where numeric text sits, not the numbers. The text at, say, position 30 still needs
    ''' conversion. Integer.Parse throws FormatException on text that is not a number.
    ''' </summary>
    Friend Snowflake_MaxRequestBytesIndex As Integer = -1
    Friend Snowflake_MaxLatencyMsIndex As Integer = -1
    Friend Snowflake_CompressionIndex As Integer = -1
    Friend Snowflake_RequestTimeoutMsIndex As Integer = -1
    Friend Snowflake_MaxRetriesIndex As Integer = -1
    Friend Snowflake_RetryBackoffMsIndex As Integer = -1
    Friend Snowflake_EnableValidationIndex As Integer = -1
    Friend Snowflake_ValidationIntervalIndex As Integer = -1
    Friend Snowflake_ValidationErrorActionIndex As Integer = -1
    ''' <summary>
    ''' Validation value and Tag positions pair up like the Comm_ ones: five pairs from RowsInserted
    ''' to LastCommittedOffset, each half defaulting to -1 by itself.
    ''' </summary>
    Friend Snowflake_Validation_RowsInsertedIndex As Integer = -1
    Friend Snowflake_Validation_RowsInsertedTagIndex As Integer = -1
    Friend Snowflake_Validation_RowsErrorCountIndex As Integer = -1
    Friend Snowflake_Validation_RowsErrorCountTagIndex As Integer = -1
    Friend Snowflake_Validation_LastErrorMessageIndex As Integer = -1
    Friend Snowflake_Validation_LastErrorMessageTagIndex As Integer = -1
    Friend Snowflake_Validation_LatencyMsIndex As Integer = -1
    Friend Snowflake_Validation_LatencyMsTagIndex As Integer = -1
    Friend Snowflake_Validation_LastCommittedOffsetIndex As Integer = -1
    Friend Snowflake_Validation_LastCommittedOffsetTagIndex As Integer = -1
    ''' <summary>
    ''' Snowflake failover positions mirror primary ones by name, Snowflake_Failover_UserIndex
    ''' beside Snowflake_UserIndex and so on. Each is still found and stored independently.
    ''' </summary>
    Friend Snowflake_Failover_AccountIdentifierIndex As Integer = -1
    Friend Snowflake_Failover_AccountHostOverrideIndex As Integer = -1
    Friend Snowflake_Failover_UserIndex As Integer = -1
    Friend Snowflake_Failover_PrivateKeyPemIndex As Integer = -1
    Friend Snowflake_Failover_PrivateKeyPathIndex As Integer = -1
    Friend Snowflake_Failover_PrivateKeyPassphraseIndex As Integer = -1
    Friend Snowflake_Failover_ProgrammaticAccessTokenIndex As Integer = -1
    Friend Snowflake_Failover_DatabaseIndex As Integer = -1
    Friend Snowflake_Failover_SchemaNameIndex As Integer = -1
    Friend Snowflake_Failover_TableIndex As Integer = -1
    Friend Snowflake_Failover_PipeIndex As Integer = -1
    ''' <summary>
    ''' SNMP_PortIndex and SNMP_TrapPortIndex are two positions, and neither takes its value from
    ''' the other. Both differ from TCPPortNumberIndex.
    ''' </summary>
    Friend SNMP_PortIndex As Integer = -1
    Friend SNMP_VersionIndex As Integer = -1
    Friend SNMP_ReadCommunityIndex As Integer = -1
    Friend SNMP_WriteCommunityIndex As Integer = -1
    ''' <summary>
    ''' The V3 positions from SNMP_V3UserIndex to SNMP_V3ContextNameIndex are independent of
    ''' SNMP_VersionIndex. A header can carry V3 columns while the version column is absent.
    ''' </summary>
    Friend SNMP_V3UserIndex As Integer = -1
    Friend SNMP_V3AuthProtocolIndex As Integer = -1
    Friend SNMP_V3AuthPasswordIndex As Integer = -1
    Friend SNMP_V3PrivProtocolIndex As Integer = -1
    Friend SNMP_V3PrivPasswordIndex As Integer = -1
    Friend SNMP_V3ContextNameIndex As Integer = -1
    Friend SNMP_MaxOidsPerRequestIndex As Integer = -1
    Friend SNMP_MaxRepetitionsIndex As Integer = -1
    ''' <summary>
    ''' SNMP_TimeoutIndex is one more Timeout position, separate from TimeoutIndex and from the
    ''' OPCUA and Kafka timeout positions.
    ''' </summary>
    Friend SNMP_TimeoutIndex As Integer = -1
    Friend SNMP_ReceiveTrapsIndex As Integer = -1
    Friend SNMP_TrapPortIndex As Integer = -1
    ''' <summary>
    ''' Database port positions resume here, away from CassandraPortIndex and its neighbours. Code
    ''' that needs every port position has to check both runs.
    ''' </summary>
    Friend MongoDBPortIndex As Integer = -1
    Friend InfluxDBPortIndex As Integer = -1
    Friend InfluxDBVersionIndex As Integer = -1
    ''' <summary>
    ''' InfluxDBUrlIndex and the plain UrlIndex below are distinct fields. Neither one is
    ''' Kafka_SchemaRegistryUrlIndex or MTConnect_LiveDataUrlIndex.
    ''' </summary>
    Friend InfluxDBUrlIndex As Integer = -1
    Friend InfluxDBBucketIndex As Integer = -1
    Friend InfluxDBOrgIndex As Integer = -1
    Friend InfluxDBTokenIndex As Integer = -1
    Friend UrlIndex As Integer = -1
    Friend SecretKeyIndex As Integer = -1
    Friend AmazonRegionIndex As Integer = -1
    Friend ClusterIndex As Integer = -1
    Friend AccessKeyIndex As Integer = -1
    Friend RedshiftPortIndex As Integer = -1
    ''' <summary>
    ''' Failover_oBIX_LobbyUrlIndex, next, sits among the oBIX positions instead of in the Failover_
    ''' group. A search by group has to look here as well.
    ''' </summary>
    Friend oBIX_LobbyUrlIndex As Integer = -1
    Friend Failover_oBIX_LobbyUrlIndex As Integer = -1
    Friend oBIX_VersionIndex As Integer = -1
    Friend oBIX_BindingIndex As Integer = -1
    Friend oBIX_EncodingIndex As Integer = -1
    Friend oBIX_ReadModeIndex As Integer = -1
    Friend oBIX_WatchLeaseIndex As Integer = -1
    Friend oBIX_MaxItemsPerRequestIndex As Integer = -1
    ''' <summary>
    ''' The alarm positions from oBIX_ImportAlarmsIndex to oBIX_AlarmAckRemoteIndex are each
    ''' independent. A header can carry some alarm columns while oBIX_ImportAlarmsIndex stays -1.
    ''' </summary>
    Friend oBIX_ImportAlarmsIndex As Integer = -1
    Friend oBIX_AlarmSubjectHrefIndex As Integer = -1
    Friend oBIX_AlarmTypeIndex As Integer = -1
    Friend oBIX_AlarmGroupSourceIndex As Integer = -1
    Friend oBIX_AlarmGroupIndex As Integer = -1
    Friend oBIX_AlarmGroupChildIndex As Integer = -1
    Friend oBIX_AlarmPriorityChildIndex As Integer = -1
    Friend oBIX_AlarmDefaultPriorityIndex As Integer = -1
    Friend oBIX_AlarmAckRemoteIndex As Integer = -1
    ''' <summary>
    ''' These are the sent twins of the 48 positions from Snowflake_TransportTypeIndex to
    ''' Snowflake_Failover_PipeIndex, in the same order.
    ''' </summary>
    Friend SendSnowflake_TransportTypeIndex As Integer = -1
    ''' <summary>
    ''' Take a received Snowflake position of 70 and its Send twin at 118. A row of 100 fields,
    ''' positions 0 to 99, serves the first read and throws on the second.
    ''' </summary>
    Friend SendSnowflake_AccountIdentifierIndex As Integer = -1
    Friend SendSnowflake_AccountHostOverrideIndex As Integer = -1
    Friend SendSnowflake_UserIndex As Integer = -1
    Friend SendSnowflake_AuthTypeIndex As Integer = -1
    Friend SendSnowflake_PrivateKeyPemIndex As Integer = -1
    Friend SendSnowflake_PrivateKeyPathIndex As Integer = -1
    Friend SendSnowflake_PrivateKeyPassphraseIndex As Integer = -1
    Friend SendSnowflake_ProgrammaticAccessTokenIndex As Integer = -1
    Friend SendSnowflake_IngestHostOverrideIndex As Integer = -1
    Friend SendSnowflake_DatabaseIndex As Integer = -1
    Friend SendSnowflake_SchemaNameIndex As Integer = -1
    Friend SendSnowflake_TableIndex As Integer = -1
    Friend SendSnowflake_PipeIndex As Integer = -1
    Friend SendSnowflake_ChannelNameIndex As Integer = -1
    Friend SendSnowflake_CreateTableIfMissingIndex As Integer = -1
    Friend SendSnowflake_FailOnUncommittedRowsIndex As Integer = -1
    Friend SendSnowflake_ColumnMapIndex As Integer = -1
    Friend SendSnowflake_MaxRequestBytesIndex As Integer = -1
    Friend SendSnowflake_MaxLatencyMsIndex As Integer = -1
    Friend SendSnowflake_CompressionIndex As Integer = -1
    Friend SendSnowflake_RequestTimeoutMsIndex As Integer = -1
    Friend SendSnowflake_MaxRetriesIndex As Integer = -1
    Friend SendSnowflake_RetryBackoffMsIndex As Integer = -1
    Friend SendSnowflake_EnableValidationIndex As Integer = -1
    Friend SendSnowflake_ValidationIntervalIndex As Integer = -1
    Friend SendSnowflake_ValidationErrorActionIndex As Integer = -1
    Friend SendSnowflake_Validation_RowsInsertedIndex As Integer = -1
    Friend SendSnowflake_Validation_RowsInsertedTagIndex As Integer = -1
    Friend SendSnowflake_Validation_RowsErrorCountIndex As Integer = -1
    Friend SendSnowflake_Validation_RowsErrorCountTagIndex As Integer = -1
    Friend SendSnowflake_Validation_LastErrorMessageIndex As Integer = -1
    Friend SendSnowflake_Validation_LastErrorMessageTagIndex As Integer = -1
    Friend SendSnowflake_Validation_LatencyMsIndex As Integer = -1
    Friend SendSnowflake_Validation_LatencyMsTagIndex As Integer = -1
    Friend SendSnowflake_Validation_LastCommittedOffsetIndex As Integer = -1
    Friend SendSnowflake_Validation_LastCommittedOffsetTagIndex As Integer = -1
    Friend SendSnowflake_Failover_AccountIdentifierIndex As Integer = -1
    Friend SendSnowflake_Failover_AccountHostOverrideIndex As Integer = -1
    Friend SendSnowflake_Failover_UserIndex As Integer = -1
    Friend SendSnowflake_Failover_PrivateKeyPemIndex As Integer = -1
    Friend SendSnowflake_Failover_PrivateKeyPathIndex As Integer = -1
    Friend SendSnowflake_Failover_PrivateKeyPassphraseIndex As Integer = -1
    Friend SendSnowflake_Failover_ProgrammaticAccessTokenIndex As Integer = -1
    Friend SendSnowflake_Failover_DatabaseIndex As Integer = -1
    Friend SendSnowflake_Failover_SchemaNameIndex As Integer = -1
    Friend SendSnowflake_Failover_TableIndex As Integer = -1
    Friend SendSnowflake_Failover_PipeIndex As Integer = -1
    ''' <summary>
    ''' Received and sent failover-monitoring positions are interleaved in pairs here, rather than
    ''' placed inside the received and sent blocks.
    ''' </summary>
    Friend MonitorFailoverIndex As Integer = -1
    ''' <summary>
    ''' FailoverStateTagIndex pairs with MonitorFailoverIndex, and ForceFailoverTagIndex pairs with
    ''' ForceFailoverByTagIndex. Each member of a pair defaults to -1 and is found on its own.
    ''' </summary>
    Friend FailoverStateTagIndex As Integer = -1
    Friend SendMonitorFailoverIndex As Integer = -1
    Friend SendFailoverStateTagIndex As Integer = -1
    Friend ForceFailoverByTagIndex As Integer = -1
    Friend ForceFailoverTagIndex As Integer = -1
    ''' <summary>
    ''' The sent twins of the force-failover pair follow the received pair, in the same order used
    ''' for the monitor pair above.
    ''' </summary>
    Friend SendForceFailoverByTagIndex As Integer = -1
    Friend SendForceFailoverTagIndex As Integer = -1
    ''' <summary>
    ''' These are the sent twins of the 45 positions from SNMP_PortIndex to
    ''' oBIX_AlarmAckRemoteIndex, in the same order.
    ''' </summary>
    Friend SendSNMP_PortIndex As Integer = -1
    Friend SendSNMP_VersionIndex As Integer = -1
    Friend SendSNMP_ReadCommunityIndex As Integer = -1
    Friend SendSNMP_WriteCommunityIndex As Integer = -1
    Friend SendSNMP_V3UserIndex As Integer = -1
    Friend SendSNMP_V3AuthProtocolIndex As Integer = -1
    Friend SendSNMP_V3AuthPasswordIndex As Integer = -1
    Friend SendSNMP_V3PrivProtocolIndex As Integer = -1
    Friend SendSNMP_V3PrivPasswordIndex As Integer = -1
    Friend SendSNMP_V3ContextNameIndex As Integer = -1
    Friend SendSNMP_MaxOidsPerRequestIndex As Integer = -1
    Friend SendSNMP_MaxRepetitionsIndex As Integer = -1
    Friend SendSNMP_TimeoutIndex As Integer = -1
    Friend SendSNMP_ReceiveTrapsIndex As Integer = -1
    Friend SendSNMP_TrapPortIndex As Integer = -1
    Friend SendMongoDBPortIndex As Integer = -1
    Friend SendInfluxDBPortIndex As Integer = -1
    Friend SendInfluxDBVersionIndex As Integer = -1
    Friend SendInfluxDBUrlIndex As Integer = -1
    Friend SendInfluxDBBucketIndex As Integer = -1
    Friend SendInfluxDBOrgIndex As Integer = -1
    Friend SendInfluxDBTokenIndex As Integer = -1
    Friend SendUrlIndex As Integer = -1
    Friend SendSecretKeyIndex As Integer = -1
    Friend SendAmazonRegionIndex As Integer = -1
    Friend SendClusterIndex As Integer = -1
    Friend SendAccessKeyIndex As Integer = -1
    Friend SendRedshiftPortIndex As Integer = -1
    Friend SendoBIX_LobbyUrlIndex As Integer = -1
    ''' <summary>
    ''' As in the received run, the sent failover lobby position sits among the oBIX positions
    ''' rather than in the SendFailover_ group.
    ''' </summary>
    Friend SendFailover_oBIX_LobbyUrlIndex As Integer = -1
    Friend SendoBIX_VersionIndex As Integer = -1
    Friend SendoBIX_BindingIndex As Integer = -1
    Friend SendoBIX_EncodingIndex As Integer = -1
    Friend SendoBIX_ReadModeIndex As Integer = -1
    Friend SendoBIX_WatchLeaseIndex As Integer = -1
    Friend SendoBIX_MaxItemsPerRequestIndex As Integer = -1
    Friend SendoBIX_ImportAlarmsIndex As Integer = -1
    Friend SendoBIX_AlarmSubjectHrefIndex As Integer = -1
    Friend SendoBIX_AlarmTypeIndex As Integer = -1
    Friend SendoBIX_AlarmGroupSourceIndex As Integer = -1
    Friend SendoBIX_AlarmGroupIndex As Integer = -1
    Friend SendoBIX_AlarmGroupChildIndex As Integer = -1
    Friend SendoBIX_AlarmPriorityChildIndex As Integer = -1
    Friend SendoBIX_AlarmDefaultPriorityIndex As Integer = -1
    ''' <summary>
    ''' This is the last column position in the class. Nothing here counts or lists the positions,
    ''' so a new field needs no other change inside the class. Reading the new column from a header
    ''' is left to the code that fills this state.
    ''' </summary>
    Friend SendoBIX_AlarmAckRemoteIndex As Integer = -1
    ''' <summary>
    ''' These lists hold Object, so an Integer added to them is boxed and must be converted back
    ''' before it serves as an array position. They are created empty at construction, not left as
    ''' Nothing.
    ''' </summary>
    Friend UDIColumnNames As New List(Of Object)
    ''' <summary>
    ''' Entries come back as Object. Treating one as a String needs CStr or DirectCast, and under
    ''' Option Strict On, assigning an entry straight to a String does not compile.
    ''' </summary>
    Friend UDIDriverTypeNames As New List(Of Object)
    ''' <summary>
    ''' List positions run from 0 to Count - 1. Reading Item(Count) throws
    ''' ArgumentOutOfRangeException, not the IndexOutOfRangeException that the arrays above throw.
    ''' </summary>
    Friend UDIPropertyNames As New List(Of Object)
    ''' <summary>
    ''' No member here keeps the four UDI lists and SendUDIColumnIndexes at equal length. Any code
    ''' that pairs their entries by position has to keep the counts in step itself.
    ''' </summary>
    Friend UDIColumnIndexes As New List(Of Object)
    ''' <summary>
    ''' Converting a stored entry back with CInt turns a boxed Integer 5 into 5. CInt on an entry
    ''' that holds text such as "x" throws InvalidCastException instead.
    ''' </summary>
    Friend SendUDIColumnIndexes As New List(Of Object)
    ''' <summary>
    ''' This starts empty. ValuesArray is sized separately, so the two must be matched by hand.
    ''' </summary>
    Friend ParameterTypeStrings As New List(Of String)
    ''' <summary>
    ''' Declaring with an upper bound of -1 creates an empty array of length 0, not Nothing. A loop
    ''' over it runs zero times, and storing any element throws until it is resized. Nothing here
    ''' ties its length to ParameterTypeStrings.Count. With three parameter types, ReDim
    ''' ValuesArray(2) gives positions 0 to 2, one for each.
    ''' </summary>
    Friend ValuesArray(-1) As Object 'For ParameterTypeStrings
    ''' <summary>
    ''' This starts at 0. Nothing here sets it from ParameterTypeStrings.Count.
    ''' </summary>
    Friend NumberOfParameterTypesToSend As Integer = 0
    ''' <summary>
    ''' A comma by default. It is an ordinary field, not a constant, so each instance can use
    ''' another separator. Splitting "Name,Driver,Enable" on it gives three fields at positions 0, 1
    ''' and 2, the kind of value each column position holds.
    ''' </summary>
    Friend localSepString As String = ","
End Class
