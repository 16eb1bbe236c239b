' Turns requested tag parameters into per-driver tag configurations and queues them for the driver
' interface manager to add or remove at runtime. AddDriverInterfaceTags looks up each tag's
' parameter and packs its source-specific settings into a positional object array. It wraps that
' array with a value-update delegate and then stores the result either in this class's dynamic-tag
' dictionary or in the manager's shared add table, raising a change flag.
' RemoveDriverInterfaceTags queues names in the manager's remove table and cancels any pending add
' for the same name. Both methods lock the manager's add table before its remove table, and both
' write a custom log only when the Modbus transaction flag is on.
Imports BrilaRel
Imports BrateRa
Partial Friend Class OASDrivers
    ''' <summary>
    ''' Set when RemoveDriverInterfaceTags queues at least one name for removal; it is only ever set
    ''' to True in this file.
    ''' </summary>
    Friend Shared ADriverInterfaceTagRemoved As Boolean
    ''' <summary>
    ''' Set after AddDriverInterfaceTags stores tags in the dynamic dictionary below, even when that
    ''' batch turned out empty.
    ''' </summary>
    Friend Shared ADriverInterfaceDynamicTagChanged As Boolean
    ''' <summary>
    ''' Pending dynamic tags keyed by full tag path, each value a
    ''' ClassDriverInterfaceTagAndDelegate; a later add for the same path replaces the earlier
    ''' entry, and callers must lock the dictionary itself.
    ''' </summary>
    Friend Shared DriverInterfaceTagsToAddToRuntimeDynamic_Hashtable As New Dictionary(Of String, Object)

    ''' <summary>
    ''' TagNames, ReferenceGroups and ParameterTypeStrings are parallel arrays read by the same
    ''' index. TargetTags builds entries with a "_TargetOPC" path suffix and no details or delegate.
    ''' IsDynamicTags sends the batch to the dynamic dictionary instead of the manager. guidString
    ''' names a pending confirmation that is withdrawn when nothing is queued or an exception
    ''' occurs.
    ''' </summary>
    Friend Shared Sub AddDriverInterfaceTags(TagNames() As String, ReferenceGroups() As String, ParameterTypeStrings() As String, TargetTags As Boolean, guidString As String, IsDynamicTags As Boolean)
        Dim sb As System.Text.StringBuilder
        ' The builder exists only when Modbus transaction logging is on, so every later use of sb
        ' is guarded by LogIt.
        Dim LogIt As Boolean = False
        Try
            If OASLogs.m_LogTransactionsModbus Then
                sb = New Text.StringBuilder
                LogIt = True
            End If
            If LogIt Then sb.AppendLine("AddDriverInterfaceTags: ")
            If OASLogs.m_LogTransactionsDriverInterface Then OASLogs.LogTransaction("ModuleCommon: AddDriverInterfaceTags")

            Dim x As Integer = 0
            'we don't want to lock the drivers for all parameters as that may cause a thread to wait an extensive period of time
            Dim FinalTagConfigData As New List(Of Object)
            'need delegate so we can get a new value when it is available

            SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig
                ' The loop runs over TagNames only; if ReferenceGroups or ParameterTypeStrings is
                ' shorter, indexing throws, the outer Catch runs, and none of the batch is queued,
                ' because FinalTagConfigData is committed only after the loop. The driver
                ' configuration lock is held for the whole loop.
                For x = 0 To TagNames.GetLength(0) - 1
                    Dim ParamName As String = TagNames(x)
                    Dim refGroupName As String = ReferenceGroups(x)
                    Dim TempFullTagPath As String
                    ' Example: group "" with parameter "Pump1" and type "Value" gives
                    ' "Pump1.Value"; group "Area" gives "Area.Pump1.Value". This string becomes
                    ' the queue key, not the parameter's own path.
                    If refGroupName = "" Then
                        TempFullTagPath = ParamName & "." & ParameterTypeStrings(x)
                    Else
                        TempFullTagPath = refGroupName & "." & ParamName & "." & ParameterTypeStrings(x)
                    End If
                    If LogIt Then
                        sb.Append("Tag: ")
                        sb.AppendLine(TempFullTagPath)
                    End If
                    ' A tag whose parameter cannot be found is skipped by Continue For below, so
                    ' it is missing from the result without any error being logged.
                    Dim aParam = OASTags.GetTag_Parameter(ParameterTypeStrings(x), TagNames(x), ReferenceGroups(x), True)
                    Dim DelegateForValueUpdate As DelegateDriverInterfaceUpdateValues
                    ' Left at its default of 0 for target tags, because only the non-target branch
                    ' reads the parameter's actual polling rate.
                    Dim PollingRate As Double

                    If Not IsNothing(aParam) Then
                        If TargetTags Then
                            DelegateForValueUpdate = Nothing
                        Else
                            ' Non-target tags get a delegate bound to this parameter instance, so
                            ' new driver values flow back into it.
                            DelegateForValueUpdate = AddressOf aParam.DriverInterfaceValueUpdate
                            PollingRate = aParam.ActualDriverInterfacePollingRate
                        End If
                    Else
                        DelegateForValueUpdate = Nothing
                        Continue For
                    End If
                    'we have to create the correct array for each parameter type.
                    'Finally we have to create the structures with the new information in it.
                    Dim DriverTagDetails() As Object = {}
                    ' Normally the parameter's configured driver interface name; only the GPIO
                    ' case below overrides it.
                    Dim aDriverInterface = aParam.DriverInterface
                    ' Each case builds a positional array whose slot 0 is the parameter source, so
                    ' slot order is the contract with whoever reads the details. Source types with
                    ' empty cases, and any type not listed, keep the empty array.
                    Select Case aParam.ParameterSource
                        Case ClassParameter.ParameterSourceType.Modbus
                            DriverTagDetails = New Object(10) {}
                            DriverTagDetails(0) = aParam.ParameterSource
                            DriverTagDetails(1) = aParam.ModbusDeviceAddress
                            DriverTagDetails(2) = aParam.ModbusMemoryType
                            DriverTagDetails(3) = aParam.ModbusAddress
                            DriverTagDetails(4) = aParam.ModbusDataType
                            DriverTagDetails(5) = aParam.ModbusNumberOfWordsForString

                            ' Bit-addressed memory types (input status and coils) use the bit
                            ' packet limit; register types use the word limit.
                            If aParam.ModbusMemoryType = ClassParameterModbusTag.ModbusMemoryTypes.InputStatus Or aParam.ModbusMemoryType = ClassParameterModbusTag.ModbusMemoryTypes.CoilStatus Then
                                DriverTagDetails(6) = aParam.ModbusMaxBitsPerPacket
                            Else
                                ' Worked number: with a 125-word limit and Float64Bit,
                                ' SignedInteger64Bit or Integer64BitAsBoolean, slot 6 becomes 123.
                                ' Any other limit, such as 100, is passed through unchanged for
                                ' every data type.
                                If aParam.ModbusMaxWordsPerPacket = 125 Then
                                    If aParam.ModbusDataType = ClassParameterModbusTag.ModbusDataTypes.Float64Bit Or aParam.ModbusDataType = ClassParameterModbusTag.ModbusDataTypes.Integer64BitAsBoolean Or aParam.ModbusDataType = ClassParameterModbusTag.ModbusDataTypes.SignedInteger64Bit Then
                                        DriverTagDetails(6) = aParam.ModbusMaxWordsPerPacket - 2
                                    Else
                                        DriverTagDetails(6) = aParam.ModbusMaxWordsPerPacket
                                    End If
                                Else
                                    DriverTagDetails(6) = aParam.ModbusMaxWordsPerPacket
                                End If
                            End If

                            DriverTagDetails(7) = aParam.DriverInterfacePollingRate
                            DriverTagDetails(8) = aParam.ModbusZeroBasedAddressing
                            DriverTagDetails(9) = aParam.ModbusWordSwap
                            DriverTagDetails(10) = aParam.ModbusByteSwap

                            'if driver is a modbus slave we need to write out the initial value for the driveroverrideread so we get the initial values
                            If DriverIsModbusSlave(aParam.DriverInterface) Then
                                ' Runs while the configuration lock is held; it pushes the
                                ' parameter's current value and timestamp through its driver
                                ' interface before the tag is queued.
                                aParam.WriteDriverInterfaceValue(aParam.Value, aParam.TimeStamp, True, False, False, Nothing, False, 0, "", True)
                            End If

                        Case ClassParameter.ParameterSourceType.oBIX
                            ' oBIX and BACnet delegate the array layout to helpers, so their slot
                            ' order is defined there rather than in this method.
                            DriverTagDetails = oBIXDriver.ObixTagDetails.FromParameter(aParam)

                        Case ClassParameter.ParameterSourceType.MTConnect
                            DriverTagDetails = New Object(2) {}
                            DriverTagDetails(0) = aParam.ParameterSource
                            DriverTagDetails(1) = aParam.MTConnectDataType
                            DriverTagDetails(2) = aParam.MTConnect_Id

                        Case ClassParameter.ParameterSourceType.SNMP
                            DriverTagDetails = New Object(3) {}
                            DriverTagDetails(0) = aParam.ParameterSource
                            DriverTagDetails(1) = aParam.SNMPOid
                            DriverTagDetails(2) = aParam.SNMPWriteType
                            ' When device read is enabled, the polling slot gets 0 instead of the
                            ' configured rate; the Database, AB and Siemens cases follow the same
                            ' rule.
                            If aParam.DriverInterfaceEnableDeviceRead Then
                                DriverTagDetails(3) = 0
                            Else
                                DriverTagDetails(3) = aParam.DriverInterfacePollingRate
                            End If

                        Case ClassParameter.ParameterSourceType.BACnet
                            DriverTagDetails = aParam.BACnetDriverInterfaceTagDetails(aParam.DriverInterfaceEnableDeviceRead)

                        Case ClassParameter.ParameterSourceType.CANBus
                            DriverTagDetails = New Object(4) {}
                            DriverTagDetails(0) = aParam.ParameterSource
                            DriverTagDetails(1) = aParam.CANBusBlockNumber
                            DriverTagDetails(2) = aParam.CANBusIndex
                            DriverTagDetails(3) = aParam.CANBusBlockType
                            DriverTagDetails(4) = aParam.DriverInterfacePollingRate

                        Case ClassParameter.ParameterSourceType.Database
                            DriverTagDetails = New Object(7) {}
                            DriverTagDetails(0) = aParam.ParameterSource
                            If aParam.DriverInterfaceEnableDeviceRead Then
                                DriverTagDetails(1) = 0
                            Else
                                DriverTagDetails(1) = aParam.DriverInterfacePollingRate
                            End If
                            ' Table name, where clause and order-by come from the parameter's
                            ' ...ToUse methods called with True, not from raw fields.
                            DriverTagDetails(2) = aParam.TableNameToUse(True)
                            DriverTagDetails(3) = aParam.FieldName
                            DriverTagDetails(4) = aParam.FieldDataType
                            DriverTagDetails(5) = aParam.WhereStringToUse(True)
                            DriverTagDetails(6) = aParam.OrderByStringToUse(True)
                            DriverTagDetails(7) = aParam.DataType

                        ' ABLogix and ABClassic share one layout, and ABSmart below repeats it
                        ' exactly.
                        Case ClassParameter.ParameterSourceType.ABLogix, ClassParameter.ParameterSourceType.ABClassic
                            DriverTagDetails = New Object(5) {}
                            DriverTagDetails(0) = aParam.ParameterSource
                            DriverTagDetails(1) = aParam.ABLogixDataType
                            DriverTagDetails(2) = aParam.ABLogixAddress
                            If aParam.DriverInterfaceEnableDeviceRead Then
                                DriverTagDetails(3) = 0
                            Else
                                DriverTagDetails(3) = aParam.DriverInterfacePollingRate
                            End If
                            DriverTagDetails(4) = aParam.ArrayLength
                            DriverTagDetails(5) = aParam.DataType

                        Case ClassParameter.ParameterSourceType.ABSmart
                            DriverTagDetails = New Object(5) {}
                            DriverTagDetails(0) = aParam.ParameterSource
                            DriverTagDetails(1) = aParam.ABLogixDataType
                            DriverTagDetails(2) = aParam.ABLogixAddress
                            If aParam.DriverInterfaceEnableDeviceRead Then
                                DriverTagDetails(3) = 0
                            Else
                                DriverTagDetails(3) = aParam.DriverInterfacePollingRate
                            End If
                            DriverTagDetails(4) = aParam.ArrayLength
                            DriverTagDetails(5) = aParam.DataType

                        Case ClassParameter.ParameterSourceType.Siemens
                            DriverTagDetails = New Object(6) {}
                            DriverTagDetails(0) = aParam.ParameterSource
                            DriverTagDetails(1) = aParam.SiemensDataType
                            DriverTagDetails(2) = aParam.SiemensAddress
                            If aParam.DriverInterfaceEnableDeviceRead Then
                                DriverTagDetails(3) = 0
                            Else
                                DriverTagDetails(3) = aParam.DriverInterfacePollingRate
                            End If
                            DriverTagDetails(4) = aParam.SiemensStringLength
                            DriverTagDetails(5) = aParam.ArrayLength
                            DriverTagDetails(6) = aParam.DataType

                        Case ClassParameter.ParameterSourceType.MQTT
                            ' MQTT layout: 1 QoS, 2 topic, 3 polling rate, 4 read-only, 5 timeout,
                            ' 6 include timestamp, 7 include quality, 8 write-only. SparkplugB and
                            ' AWSIoTGateway reuse these same slots.
                            DriverTagDetails = New Object(8) {}
                            DriverTagDetails(0) = aParam.ParameterSource
                            DriverTagDetails(1) = aParam.MQTTQoS
                            DriverTagDetails(2) = aParam.MQTTTopic
                            DriverTagDetails(3) = aParam.DriverInterfacePollingRate
                            DriverTagDetails(4) = aParam.IsReadOnly
                            DriverTagDetails(5) = aParam.MQTTTopicTimeout
                            DriverTagDetails(6) = aParam.MQTTIncludeTimeStamp
                            DriverTagDetails(7) = aParam.MQTTIncludeQuality
                            DriverTagDetails(8) = aParam.IsWriteOnly

                        Case ClassParameter.ParameterSourceType.SparkplugB
                            DriverTagDetails = New Object(10) {}
                            DriverTagDetails(0) = aParam.ParameterSource
                            DriverTagDetails(1) = aParam.MQTTQoS

                            ' Builds a filter in which "+" is the MQTT single-level wildcard
                            ' standing in for the message-type level. Example: group "G", edge
                            ' node "E", device "D" gives "spBv1.0/G/+/E/D".
                            Dim sQueryString As String = "spBv1.0"
                            If aParam.SpBClientGroupID <> "" Then
                                sQueryString &= "/" & aParam.SpBClientGroupID
                            End If
                            If aParam.SpBClientEdgeNodeID <> "" Then
                                sQueryString &= "/+/" & aParam.SpBClientEdgeNodeID
                            End If
                            If aParam.SpBClientDeviceID <> "" Then
                                sQueryString &= "/" & aParam.SpBClientDeviceID
                            End If

                            ' Builds the concrete topic. Example with group "G", edge node "E",
                            ' device "D" and metric "M": "spBv1.0/G/DDATA/E/D/M". With no device
                            ' it uses NDATA: "spBv1.0/G/NDATA/E/M".
                            Dim sTopicToUse As String = "spBv1.0"
                            If aParam.SpBClientGroupID <> "" Then
                                sTopicToUse &= "/" & aParam.SpBClientGroupID
                            End If
                            If aParam.SpBClientDeviceID <> "" Then
                                sTopicToUse &= "/DDATA/"
                            Else
                                sTopicToUse &= "/NDATA/"
                            End If
                            ' If the edge node is empty, the device ID is not appended either, so
                            ' the topic ends at the "/DDATA/" or "/NDATA/" segment plus any
                            ' metric.
                            If aParam.SpBClientEdgeNodeID <> "" Then
                                sTopicToUse &= aParam.SpBClientEdgeNodeID
                                If aParam.SpBClientDeviceID <> "" Then
                                    sTopicToUse &= "/" & aParam.SpBClientDeviceID
                                End If
                            End If
                            If aParam.SpBClientMetricName <> "" Then
                                sTopicToUse &= "/" & aParam.SpBClientMetricName
                            End If

                            ' The wildcard filter goes in slot 2, where MQTT puts its topic, while
                            ' the concrete topic is appended in slot 10 after the metric name in
                            ' slot 9.
                            DriverTagDetails(2) = sQueryString
                            DriverTagDetails(3) = aParam.DriverInterfacePollingRate
                            DriverTagDetails(4) = aParam.IsReadOnly
                            DriverTagDetails(5) = aParam.MQTTTopicTimeout
                            DriverTagDetails(6) = aParam.MQTTIncludeTimeStamp
                            DriverTagDetails(7) = aParam.MQTTIncludeQuality
                            DriverTagDetails(8) = aParam.IsWriteOnly
                            DriverTagDetails(9) = aParam.SpBClientMetricName
                            DriverTagDetails(10) = sTopicToUse

                        Case ClassParameter.ParameterSourceType.Kafka
                            DriverTagDetails = New Object(3) {}
                            DriverTagDetails(0) = aParam.ParameterSource
                            DriverTagDetails(1) = aParam.KafkaTopic
                            DriverTagDetails(2) = aParam.IsReadOnly
                            DriverTagDetails(3) = aParam.IsWriteOnly

                        Case ClassParameter.ParameterSourceType.AWSIoTGateway
                            DriverTagDetails = New Object(8) {}
                            DriverTagDetails(0) = aParam.ParameterSource
                            ' AWS IoT always uses AtLeastOnce QoS here instead of a per-tag
                            ' setting.
                            DriverTagDetails(1) = ClassParameterMQTTTag.QoSTypes.AtLeastOnce
                            DriverTagDetails(2) = aParam.AWSIoTGatewayTopic
                            DriverTagDetails(3) = aParam.DriverInterfacePollingRate
                            DriverTagDetails(4) = aParam.IsReadOnly
                            DriverTagDetails(5) = aParam.AWSIoTGatewayTopicTimeout
                            DriverTagDetails(6) = aParam.AWSIoTGatewayIncludeTimeStamp
                            DriverTagDetails(7) = aParam.AWSIoTGatewayIncludeQuality
                            DriverTagDetails(8) = aParam.IsWriteOnly

                        Case ClassParameter.ParameterSourceType.AzureIoT
                            DriverTagDetails = New Object(3) {}
                            DriverTagDetails(0) = aParam.ParameterSource
                            DriverTagDetails(1) = aParam.DriverInterfacePollingRate
                            DriverTagDetails(2) = aParam.IsReadOnly
                            DriverTagDetails(3) = aParam.IsWriteOnly

                        Case ClassParameter.ParameterSourceType.OPCUA
                            DriverTagDetails = New Object(11) {}
                            DriverTagDetails(0) = aParam.ParameterSource
                            DriverTagDetails(1) = aParam.OPCUANodeID
                            DriverTagDetails(2) = aParam.OPCUANamespace
                            DriverTagDetails(3) = aParam.OPCUAIdType
                            DriverTagDetails(4) = aParam.DriverInterfacePollingRate
                            DriverTagDetails(5) = aParam.OPCUARegisterNodeID
                            DriverTagDetails(6) = aParam.OPCUAQueueSize
                            DriverTagDetails(7) = aParam.OPCUADiscardOldest
                            DriverTagDetails(8) = aParam.OPCUASamplingInterval
                            DriverTagDetails(9) = aParam.OPCUADataChangeTrigger
                            DriverTagDetails(10) = aParam.OPCUADeadbandType
                            DriverTagDetails(11) = aParam.OPCUADeadband

                        Case ClassParameter.ParameterSourceType.GPIO
                            ' GPIO tags ignore the parameter's configured driver interface and are
                            ' always assigned to this fixed driver name.
                            aDriverInterface = "GPIO_Driver_X"
                            DriverTagDetails = New Object(3) {}
                            DriverTagDetails(0) = aParam.ParameterSource
                            DriverTagDetails(1) = aParam.BCMPin
                            DriverTagDetails(2) = aParam.PinMode
                            DriverTagDetails(3) = aParam.DriverInterfacePollingRate

                        Case ClassParameter.ParameterSourceType.UDI
                            ' Slot 2 receives the UDI property array built below, after the source
                            ' and polling rate.
                            DriverTagDetails = New Object(2) {}
                            DriverTagDetails(0) = aParam.ParameterSource
                            DriverTagDetails(1) = aParam.DriverInterfacePollingRate

                            ' The list always starts with TagName and PollingRate, followed by any
                            ' properties the UDI driver type declares.
                            Dim PropList As New List(Of UDI_Property)
                            Dim currentProp As UDI_Property

                            currentProp = New UDI_Property()
                            currentProp.Name = "TagName"
                            currentProp.Description = ""
                            currentProp.Help = ""
                            currentProp.PropertyType = ConvertTypeToString(GetType(String))
                            ' TagName carries the parameter's full tag path including the
                            ' parameter, which can differ from TempFullTagPath.
                            currentProp.OASValue = New OAS_Value(aParam.FullTagPathWithParameter)
                            currentProp.InputType = 0

                            PropList.Add(currentProp)

                            currentProp = New UDI_Property()
                            currentProp.Name = "PollingRate"
                            currentProp.Description = ""
                            currentProp.Help = ""
                            currentProp.PropertyType = ConvertTypeToString(GetType(Double))
                            currentProp.OASValue = New OAS_Value(aParam.DriverInterfacePollingRate)
                            currentProp.InputType = 0

                            PropList.Add(currentProp)

                            ' If the UDI type has no registered property list, only the two fixed
                            ' properties are sent.
                            If OASUDI.m_UDIDriverSDK.PropertyListsForDrivers.ContainsKey(aParam.UDIType) Then
                                Dim PropsInDriverInterface As List(Of ClassProperty) = OASUDI.m_UDIDriverSDK.PropertyListsForDrivers(aParam.UDIType)
                                For Each driverProp As ClassProperty In PropsInDriverInterface
                                    ' Stored override key. Example: UDIType "Pump" with property
                                    ' "Max Speed" gives "Pump__Max_x_Speed", and "Flow-In" gives
                                    ' "Pump__Flow_y_In". The parameter's saved value replaces the
                                    ' driver default only when this exact key exists.
                                    Dim TagKey As String = aParam.UDIType & "__" & driverProp.PropName
                                    TagKey = TagKey.Replace(" ", "_x_").Replace("-", "_y_")
                                    Dim currValue As Object = driverProp.PropValue
                                    If Not IsNothing(aParam.UDIProperties) AndAlso aParam.UDIProperties.ContainsKey(TagKey) Then
                                        currValue = aParam.UDIProperties.Item(TagKey)
                                    End If

                                    currentProp = New UDI_Property()
                                    currentProp.Name = driverProp.PropName
                                    currentProp.Description = driverProp.PropDescription
                                    currentProp.Help = driverProp.PropHelp
                                    currentProp.PropertyType = ConvertTypeToString(driverProp.PropType)
                                    currentProp.OASValue = New OAS_Value(currValue)
                                    ' Converted to Int32 so the input type travels as a plain
                                    ' number in UDI_Property.
                                    currentProp.InputType = Convert.ToInt32(driverProp.PropInputType)
                                    PropList.Add(currentProp)
                                Next
                            End If

                            DriverTagDetails(2) = PropList.ToArray()

                        Case ClassParameter.ParameterSourceType.OPTO
                        Case ClassParameter.ParameterSourceType.DNP
                        Case ClassParameter.ParameterSourceType.Beckhoff
                        Case ClassParameter.ParameterSourceType.Simulation
                        Case ClassParameter.ParameterSourceType.JSON
                    End Select
                    Dim aTagConfig As ClassDriverInterfaceTagAndDelegate
                    ' Target tags get the "_TargetOPC" suffix and Nothing for details, so the
                    ' array built above is discarded. The delegate assigned below is also Nothing
                    ' for them.
                    If TargetTags Then
                        aTagConfig = New ClassDriverInterfaceTagAndDelegate(aParam.ParameterSource, TempFullTagPath & "_TargetOPC", aDriverInterface, PollingRate, Nothing)
                    Else
                        aTagConfig = New ClassDriverInterfaceTagAndDelegate(aParam.ParameterSource, TempFullTagPath, aDriverInterface, PollingRate, DriverTagDetails)
                    End If

                    ' The delegate is attached after construction rather than through the
                    ' constructor, for both kinds of tag.
                    aTagConfig.DelegateForValueUpdate = DelegateForValueUpdate
                    FinalTagConfigData.Add(aTagConfig)
                Next
            End SyncLock
            'Now add to the List for processing in DriverInterfaceManager.

            'if dynamic tags make sure we keep track of what tags we should add directly with the driver

            If IsDynamicTags Then
                ' Dynamic tags bypass the manager's tables; entries with an empty path are
                ' dropped, and an existing path is overwritten with the newest config.
                SyncLock DriverInterfaceTagsToAddToRuntimeDynamic_Hashtable
                    For Each aTagConfig As ClassDriverInterfaceTagAndDelegate In FinalTagConfigData
                        If aTagConfig.FullTagPath <> "" Then
                            If Not DriverInterfaceTagsToAddToRuntimeDynamic_Hashtable.ContainsKey(aTagConfig.FullTagPath) Then
                                DriverInterfaceTagsToAddToRuntimeDynamic_Hashtable.Add(aTagConfig.FullTagPath, aTagConfig)
                            Else
                                DriverInterfaceTagsToAddToRuntimeDynamic_Hashtable(aTagConfig.FullTagPath) = aTagConfig
                            End If
                        End If
                    Next
                End SyncLock
                ' Set even when FinalTagConfigData is empty, and the confirmation for guidString
                ' is not touched on this path.
                ADriverInterfaceDynamicTagChanged = True
                If OASLogs.m_LogTransactionsDriverInterface Then OASLogs.LogTransaction("ModuleCommon: AddDriverInterfaceTags: Dynamic Tags added")
            Else
                ' The manager's flag is raised only when at least one config was built.
                If FinalTagConfigData.Count > 0 Then
                    ' Both tables are locked in the same order as in RemoveDriverInterfaceTags, so
                    ' the two methods cannot deadlock each other.
                    SyncLock DriverInterfaceManager.Instance.DriverInterfaceTagsToAddToRuntimeAll_Hashtable
                        SyncLock DriverInterfaceManager.Instance.DriverInterfaceTagsToRemoveToRuntimeAll_Hashtable
                            For Each aTagConfig As ClassDriverInterfaceTagAndDelegate In FinalTagConfigData
                                If aTagConfig.FullTagPath <> "" Then
                                    ' A newer config for the same path replaces the pending one
                                    ' rather than being added twice.
                                    If Not DriverInterfaceManager.Instance.DriverInterfaceTagsToAddToRuntimeAll_Hashtable.ContainsKey(aTagConfig.FullTagPath) Then
                                        DriverInterfaceManager.Instance.DriverInterfaceTagsToAddToRuntimeAll_Hashtable.Add(aTagConfig.FullTagPath, aTagConfig)
                                    Else
                                        DriverInterfaceManager.Instance.DriverInterfaceTagsToAddToRuntimeAll_Hashtable(aTagConfig.FullTagPath) = aTagConfig
                                    End If
                                End If
                            Next
                        End SyncLock
                    End SyncLock
                    'we added a tag so let the manager know the size of the hashtable changed
                    DriverInterfaceManager.Instance.ADriverInterfaceTagChanged = True
                    If OASLogs.m_LogTransactionsDriverInterface Then OASLogs.LogTransaction("ModuleCommon: AddDriverInterfaceTags: DriverInterfaceManager.Instance.ADriverInterfaceTagChanged = True")
                Else
                    'nothing to add and we were asked to send a confirmation of success in adding the tags so lets do it here.
                    If guidString <> "" Then
                        SyncLock AddTagsConfirmations
                            If AddTagsConfirmations.ContainsKey(guidString) Then
                                AddTagsConfirmations.Remove(guidString)
                            End If
                        End SyncLock
                    End If
                End If
            End If
        Catch e As Exception
            ' On any failure the confirmation entry is withdrawn, and tags already collected but
            ' not yet committed are lost.
            If guidString <> "" Then
                SyncLock AddTagsConfirmations
                    If AddTagsConfirmations.ContainsKey(guidString) Then
                        AddTagsConfirmations.Remove(guidString)
                    End If
                End SyncLock
            End If
            If LogIt Then
                sb.Append("*** Exception: ")
                sb.AppendLine(e.Message)
            End If
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: AddDriverInterfaceTags: Main Exception: " & e.Message)
        End Try
        ' Runs after the Try block, so a partial log that includes the exception text is still
        ' written.
        If LogIt Then
            If sb.Length > 0 Then OASLogs.LogCustom("EnableComm-Tags", sb.ToString)
        End If
    End Sub


    ''' <summary>
    ''' Returns False for an unknown driver name. Returns True only when the registered interface
    ''' reports type "Modbus" and its Modbus type is Slave. The interface registry is locked during
    ''' the check.
    ''' </summary>
    Private Shared Function DriverIsModbusSlave(Name As String) As Boolean
        'this function is used to determine if we have to do a dummy tagoverrideread in the modbusslave driver so we can get the initial value of the tags

        SyncLock DriverInterfaceManager.Instance.m_DriverInterfaces
            If DriverInterfaceManager.Instance.m_DriverInterfaces.ContainsKey(Name) Then
                Dim adriverinterface = DriverInterfaceManager.Instance.m_DriverInterfaces(Name)
                If adriverinterface.DriverTypeAsString = "Modbus" Then
                    If adriverinterface.ModbusType = ModbusTypes.Slave Then
                        Return True
                    End If
                End If
            End If
        End SyncLock
        Return False
    End Function

    ''' <summary>
    ''' Queues names for removal in the manager's remove table and cancels any pending add for the
    ''' same name. It does not touch the dynamic-tag dictionary. Names are used as given, so they
    ''' must match the full tag paths used as keys when adding.
    ''' </summary>
    Friend Shared Sub RemoveDriverInterfaceTags(TagNames() As String)
        Dim sb As System.Text.StringBuilder
        Dim LogIt As Boolean = False
        Try
            If OASLogs.m_LogTransactionsModbus Then
                sb = New Text.StringBuilder
                LogIt = True
            End If
            If LogIt Then sb.AppendLine("RemoveDriverInterfaceTags: ")
            Dim x As Integer = 0

            'we don't want to lock the drivers for all parameters as that may cause a thread to wait an extensive period of time
            Dim FinalTagConfigData As New List(Of Object)
            ' The names are copied before locking, so the lock is held only for the table updates.
            For x = 0 To TagNames.GetLength(0) - 1
                FinalTagConfigData.Add(TagNames(x))
            Next

            ' An empty TagNames array takes no locks and leaves ADriverInterfaceTagRemoved
            ' unchanged.
            If FinalTagConfigData.Count > 0 Then
                SyncLock DriverInterfaceManager.Instance.DriverInterfaceTagsToAddToRuntimeAll_Hashtable
                    SyncLock DriverInterfaceManager.Instance.DriverInterfaceTagsToRemoveToRuntimeAll_Hashtable
                        For Each aTagConfig As String In FinalTagConfigData
                            ' Empty names are skipped without logging.
                            If aTagConfig <> "" Then
                                If LogIt Then
                                    sb.Append("Tag: ")
                                    sb.AppendLine(aTagConfig)
                                End If
                                ' The remove table maps each name to itself, and a duplicate name
                                ' is added only once.
                                If Not DriverInterfaceManager.Instance.DriverInterfaceTagsToRemoveToRuntimeAll_Hashtable.ContainsKey(aTagConfig) Then
                                    DriverInterfaceManager.Instance.DriverInterfaceTagsToRemoveToRuntimeAll_Hashtable.Add(aTagConfig, aTagConfig)
                                End If

                                'Make sure we aren't still waiting to add this tag.
                                If DriverInterfaceManager.Instance.DriverInterfaceTagsToAddToRuntimeAll_Hashtable.Remove(aTagConfig) Then
                                    ' Dictionary.Remove returns True only when an add for this
                                    ' name was still pending.
                                    If LogIt Then sb.AppendLine("Dropped the add waiting for it")
                                End If
                            End If
                        Next
                    End SyncLock
                End SyncLock
                'we removed a tag so let the manager know the size of the hashtable changed
                ADriverInterfaceTagRemoved = True
            End If

        Catch e As Exception
            If LogIt Then
                sb.Append("*** Exception: ")
                sb.AppendLine(e.Message)
            End If
            ' Errors are only logged; callers receive no indication that removal failed, and
            ' tables may be partly updated.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: RemoveDriverInterfaceTags: Main Exception: " & e.Message)
        End Try
        If LogIt Then
            If sb.Length > 0 Then OASLogs.LogCustom("EnableComm-Tags", sb.ToString)
        End If
    End Sub

End Class
