' Flattens one tag parameter into an ordered List(Of Object) for storage. The list holds a leading
' success marker, a format version and a size slot, then core properties, the current value behind
' an inclusion flag, and a series of optional sub-object blocks. Each optional sub-object is
' compared field by field against a fixed set of values. Only one that differs has its own
' GetDataToStore output appended, and it sets one bit in a flag word reserved early in the list.
' Some blocks follow the flag word directly, while others come only after the run of plain
' properties, so a reader must use the flags and this exact order to walk the list. An unexpected
' exception replaces the whole result with a single False.
Imports System.Linq.Expressions
Imports System.Numerics
Imports System.Runtime.ConstrainedExecution
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports ZalreZo.OASOPCUAClient

Partial Friend Class ClassParameter
    Implements ISerializable

#Region "Class Properties"


#End Region

#Region "Client Methods"

#Region "Initialization Methods"

#End Region

#Region "OPC Methods"


#End Region

#End Region

#Region "Data Store"
    ''' <summary>
    ''' Builds the list in one pass and patches two slots afterwards, the overall size and the flag
    ''' word, once their values are known. Both slots are remembered by index, so nothing may be
    ''' inserted ahead of them after they are reserved.
    ''' </summary>
    Friend Function GetDataToStore() As List(Of Object)
        Try

            ' The list is untyped, so booleans, integers, strings, arrays and whole sub-lists sit
            ' side by side, and only the position of an item says what it means.
            Dim l_DataToStore As New List(Of Object)

            Dim ValueInt32 As Int32
            Dim List1Start As Integer
            Dim List1Size As Int32

            'Version - defines what data is stored and serialized
            Dim ParameterVersion As Integer = 65 ' ParameterVersion 65 splits the SubType into Category and SubType  ' ParameterVersion 15 started to save meta cache here. ParameterVersion 13 added auto write length string, parameterversion 11 added auto write to pure string, 10 is blank item value, 9 is TagID, 8 is array length
            ' Index 0 is True when serialization succeeds. The failure path returns a list holding
            ' only False, so a reader can test this first item before trusting anything after it.
            ' Index 1 then holds the version number 65.
            l_DataToStore.Add(True)
            l_DataToStore.Add(ParameterVersion)

            'Add size
            List1Size = l_DataToStore.Count
            ' Index 2 is a placeholder that List1Size remembers. Just before the return it is
            ' overwritten with Count - 1, the index of the last item. For example, a finished list
            ' of 80 items stores 79 here.
            l_DataToStore.Add(-1)

            'Save Properties
            l_DataToStore.Add(m_FullTagPath)
            l_DataToStore.Add(m_ParameterType)
            ' The data-type enum is stored as its Int32 value, not its name, so stored lists
            ' depend on the enum's numeric values staying fixed.
            ValueInt32 = CType(m_DataType, Int32)
            l_DataToStore.Add(ValueInt32)

            'Save Value - this also updates the quality
            l_DataToStore.Add(True) 'Value included

            ' The item added just before this Try is the value-included flag. Every failure path
            ' below replaces that same last item with False instead of adding one, so no value
            ' item follows a False flag. This works because each conversion or check runs before
            ' anything is added for the value.
            Try
                'Save Value
                If m_Value Is Nothing Then
                    'Value is null, so write false to indicate no item value
                    l_DataToStore.Item(l_DataToStore.Count - 1) = False
                Else

                    'Save the value based on the data type
                    Select Case m_DataType
                        ' For array types the value is stored as-is only when its runtime type is
                        ' exactly the matching array. Any other type still produces an item: an
                        ' empty array of the declared element type, with the flag left True. For
                        ' example, an Int32() value under ArrayDouble is stored as an empty
                        ' Double().
                        Case DataTypeTypes.ArrayBool
                            'Array of Boolean
                            If m_Value.GetType() Is GetType(Boolean()) Then
                                l_DataToStore.Add(m_Value)
                            Else
                                Dim l_ArrayBooleans() As Boolean
                                l_ArrayBooleans = Array.Empty(Of Boolean)
                                l_DataToStore.Add(l_ArrayBooleans)
                            End If
                        Case DataTypeTypes.ArrayByte
                            'Array of Bytes
                            If m_Value.GetType() Is GetType(Byte()) Then
                                ' ToByte serves here only as a check. A Nothing result clears the
                                ' flag and drops the value; otherwise the original array is
                                ' stored, not the converted bytes.
                                Dim l_byte() As Byte = ClassByteConvertOldVersion.ToByte(New Object() {m_Value})
                                If l_byte Is Nothing Then
                                    l_DataToStore.Item(l_DataToStore.Count - 1) = False
                                Else
                                    l_DataToStore.Add(m_Value)
                                End If
                            Else
                                Dim l_ArrayBytes() As Byte
                                l_ArrayBytes = Array.Empty(Of Byte)
                                l_DataToStore.Add(l_ArrayBytes)
                            End If
                        Case DataTypeTypes.ArrayDouble
                            'Array of Doubles
                            If m_Value.GetType() Is GetType(Double()) Then
                                l_DataToStore.Add(m_Value)
                            Else
                                Dim l_ArrayDoubles() As Double
                                l_ArrayDoubles = Array.Empty(Of Double)
                                l_DataToStore.Add(l_ArrayDoubles)
                            End If
                        Case DataTypeTypes.ArrayInteger
                            'Array of Integers
                            If m_Value.GetType() Is GetType(Int32()) Then
                                l_DataToStore.Add(m_Value)
                            Else
                                Dim l_ArrayInts() As Int32
                                l_ArrayInts = Array.Empty(Of Int32)
                                l_DataToStore.Add(l_ArrayInts)
                            End If
                        Case DataTypeTypes.ArraySingle
                            'Array of Singles
                            If m_Value.GetType() Is GetType(Single()) Then
                                l_DataToStore.Add(m_Value)
                            Else
                                Dim l_Single() As Single
                                l_Single = Array.Empty(Of Single)
                                l_DataToStore.Add(l_Single)
                            End If
                        Case DataTypeTypes.ArrayString
                            'Array of Strings
                            If m_Value.GetType() Is GetType(String()) Then
                                ' String arrays go through the same ToByte check as byte arrays,
                                ' and the original String() is stored when the check passes.
                                Dim l_byte() As Byte = ClassByteConvertOldVersion.ToByte(New Object() {m_Value})
                                If l_byte Is Nothing Then
                                    l_DataToStore.Item(l_DataToStore.Count - 1) = False
                                Else
                                    l_DataToStore.Add(m_Value)
                                End If
                            Else
                                Dim l_ArrayStrings() As String
                                l_ArrayStrings = Array.Empty(Of String)
                                l_DataToStore.Add(l_ArrayStrings)
                            End If
                        ' Scalar types are coerced with Convert, which throws on text that cannot
                        ' be parsed or on a number out of range, such as 300 under ByteInteger.
                        ' The Catch of this block then clears the value flag, and the rest of the
                        ' list is still written.
                        Case DataTypeTypes.ByteInteger
                            l_DataToStore.Add(Convert.ToByte(m_Value))
                        Case DataTypeTypes.DoubleFloat
                            l_DataToStore.Add(Convert.ToDouble(m_Value))
                        Case DataTypeTypes.IntegerNumber
                            l_DataToStore.Add(Convert.ToInt32(m_Value))
                        Case DataTypeTypes.LogicalDiscrete
                            l_DataToStore.Add(Convert.ToBoolean(m_Value))
                        Case DataTypeTypes.LongInteger
                            l_DataToStore.Add(Convert.ToInt64(m_Value))
                        Case DataTypeTypes.ObjectType
                            ' Object values keep their own form. Only the ToByte check decides
                            ' whether they are written or whether the flag is cleared.
                            Dim l_byte() As Byte = ClassByteConvertOldVersion.ToByte(New Object() {m_Value})
                            If l_byte Is Nothing Then
                                l_DataToStore.Item(l_DataToStore.Count - 1) = False
                            Else
                                l_DataToStore.Add(m_Value)
                            End If
                        Case DataTypeTypes.SByteInteger
                            l_DataToStore.Add(Convert.ToSByte(m_Value))
                        Case DataTypeTypes.ShortInteger
                            l_DataToStore.Add(Convert.ToInt16(m_Value))
                        Case DataTypeTypes.SingleFloat
                            l_DataToStore.Add(Convert.ToSingle(m_Value))
                        Case DataTypeTypes.TextString, DataTypeTypes.JSON
                            ' Text and JSON share one path. The value is turned into a string
                            ' first, and that string is both what ToByte checks and what gets
                            ' stored.
                            Dim l_String As String = Convert.ToString(m_Value)
                            Dim l_byte() As Byte = ClassByteConvertOldVersion.ToByte(New Object() {Convert.ToString(l_String)})
                            If l_byte Is Nothing Then
                                l_DataToStore.Item(l_DataToStore.Count - 1) = False
                            Else
                                l_DataToStore.Add(l_String)
                            End If
                        Case DataTypeTypes.UIntegerNumber
                            l_DataToStore.Add(Convert.ToUInt32(m_Value))
                        Case DataTypeTypes.ULongInteger
                            l_DataToStore.Add(Convert.ToUInt64(m_Value))
                        Case DataTypeTypes.UShortInteger
                            l_DataToStore.Add(Convert.ToUInt16(m_Value))
                    End Select

                End If
            Catch ex As Exception
                'Indicate there is no value
                l_DataToStore.Item(l_DataToStore.Count - 1) = False
                ' The flag has already been cleared whether or not error logging is on. The log
                ' line names only the tag path, not the exception.
                If OASLogs.m_LogErrors Then
                    OASLogs.LogError("Error Saving " + m_FullTagPath + " Invalid value to save")
                End If
            End Try

            'Save the source
            ValueInt32 = CType(m_ParameterSource, Int32)
            ' The source is written twice, once as its Int32 value and once as its enum name, so
            ' it occupies two consecutive items.
            l_DataToStore.Add(ValueInt32)
            l_DataToStore.Add(m_ParameterSource.ToString())

            'Save OPC Item - OPC Info is the first linked structure
            Dim iInfoSaveLoc As Int32 = 0
            'Add Size
            List1Start = l_DataToStore.Count
            ' List1Start marks the slot for the flag word iInfoSaveLoc, and the 0 here is replaced
            ' once every section has been checked. Each non-default section adds its own power of
            ' two. For example, non-default OPC and alarm sections give 1 + 4 = 5.
            l_DataToStore.Add(0)

            'Save the source if it is not the default
            Dim EquivalentData As Boolean = False
            ' The OPC item counts as default only when every listed field holds the value shown,
            ' such as an empty item path, update rate 1, and keep-on-scan True. A default or null
            ' OPC item is left out entirely and bit 1 stays clear.
            If m_ParameterOPCItem IsNot Nothing AndAlso m_ParameterOPCItem.m_OPCItem = "" AndAlso m_ParameterOPCItem.m_OPCAccessPath = "" AndAlso m_ParameterOPCItem.m_OPCUpdateRate = 1 AndAlso m_ParameterOPCItem.m_OPCEnumerated = False AndAlso m_ParameterOPCItem.m_OPCEnumeratedValues Is Nothing AndAlso m_ParameterOPCItem.m_UseEnumeratedIndex = False AndAlso m_ParameterOPCItem.m_EnumeratedIndex Is Nothing AndAlso m_ParameterOPCItem.m_KeepOPCItemOnScan = True AndAlso m_ParameterOPCItem.m_EnableDeviceRead = False AndAlso m_ParameterOPCItem.m_DeviceReadTag = "" AndAlso m_ParameterOPCItem.m_OPCEnableComm = False AndAlso m_ParameterOPCItem.m_OPCEnableCommTag = "" Then
                EquivalentData = True
            End If

            If m_ParameterOPCItem IsNot Nothing AndAlso EquivalentData = False Then
                iInfoSaveLoc += 1
                ' Blocks appended in this first group follow the flag slot directly, in the same
                ' order as their checks: OPC, target, alarm, time-on, Modbus, ABLogix, driver
                ' interface, Siemens, MQTT, AWS, CANBus, then OPC UA.
                l_DataToStore.AddRange(m_ParameterOPCItem.GetDataToStore())
            End If

            'Save the target
            EquivalentData = False
            ' The target settings follow the same pattern. The default includes target disabled,
            ' destination type Tag, a deadband of exactly 0.001, QoS 0 and a continuous-write
            ' frequency of 10. Any difference sets bit 2.
            If m_ParameterTarget IsNot Nothing AndAlso m_ParameterTarget.m_TargetEnable = False AndAlso m_ParameterTarget.m_TargetOPCItem = "" AndAlso
                m_ParameterTarget.m_TargetOPCAccessPath = "" AndAlso m_ParameterTarget.m_TargetOPCUpdateRate = 1 AndAlso m_ParameterTarget.m_TargetDeadband = 0.001 AndAlso
                m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag AndAlso m_ParameterTarget.m_TargetTag = "" AndAlso
                m_ParameterTarget.m_TargetAzureIoTDriverInterface = "" AndAlso
                m_ParameterTarget.m_TargetMQTTDriverInterface = "" AndAlso m_ParameterTarget.m_TargetMQTTTopic = "" AndAlso
                m_ParameterTarget.m_TargetMQTTQoS = 0 AndAlso m_ParameterTarget.m_TargetMQTTIncludeTimeStamp = False AndAlso
                m_ParameterTarget.m_TargetMQTTIncludeQuality = False AndAlso
                m_ParameterTarget.m_TargetWriteContinuously = False AndAlso
                m_ParameterTarget.m_TargetWriteContinuouslyFrequency = 10 Then
                EquivalentData = True
            End If


            If m_ParameterTarget IsNot Nothing AndAlso EquivalentData = False Then
                iInfoSaveLoc += 2
                l_DataToStore.AddRange(m_ParameterTarget.GetDataToStore())
            End If

            'Save the alarm
            EquivalentData = False
            ' The alarm counts as default only with alarming, latching, event logging and
            ' acknowledgement off, all text and tag fields empty, zero priority, delay and
            ' deadband, zeroed time ranges, and Nothing for both disable dates. Otherwise bit 4 is
            ' set.
            If m_ParameterAlarm IsNot Nothing AndAlso m_ParameterAlarm.m_AlarmEnable = False AndAlso m_ParameterAlarm.m_LatchEnable = False AndAlso m_ParameterAlarm.m_LogAsEvent = False AndAlso
                m_ParameterAlarm.m_AlarmPriority = 0 AndAlso m_ParameterAlarm.m_AlarmGroup = "" AndAlso m_ParameterAlarm.m_AlarmDelayTime = 0 AndAlso
                m_ParameterAlarm.m_ROCAlarmType = 0 AndAlso m_ParameterAlarm.m_AlarmDeadband = 0 AndAlso m_ParameterAlarm.m_EnableAlarmAck = False AndAlso
                m_ParameterAlarm.m_AlarmAckGroups = "" AndAlso
                m_ParameterAlarm.m_SetAlarmTextTag = "" AndAlso m_ParameterAlarm.m_SetAlarmTextCalculation = "" AndAlso
                m_ParameterAlarm.m_DigitalAlarmTextAppendTrue = "" AndAlso m_ParameterAlarm.m_DigitalAlarmTextAppendFalse = "" AndAlso
                m_ParameterAlarm.m_SetAlarmText = 0 AndAlso m_ParameterAlarm.m_DailyTimeRangeDisable = False AndAlso
                m_ParameterAlarm.m_DailyTimeRangeDisableStartHour = 0 AndAlso m_ParameterAlarm.m_DailyTimeRangeDisableStartMinute = 0 AndAlso
                m_ParameterAlarm.m_DailyTimeRangeDisableEndHour = 0 AndAlso m_ParameterAlarm.m_DailyTimeRangeDisableEndMinute = 0 AndAlso
                m_ParameterAlarm.m_DateRangeDisable = False AndAlso m_ParameterAlarm.m_DateRangeDisableStart = Nothing AndAlso
                m_ParameterAlarm.m_DateRangeDisableEnd = Nothing AndAlso
                m_ParameterAlarm.m_AlarmEnableWithTag = False AndAlso m_ParameterAlarm.m_AlarmEnableTag = "" AndAlso m_ParameterAlarm.m_AlarmEnableWithTagOnFalse = False Then
                EquivalentData = True
            End If

            If m_ParameterAlarm IsNot Nothing AndAlso EquivalentData = False Then
                iInfoSaveLoc += 4
                l_DataToStore.AddRange(m_ParameterAlarm.GetDataToStore())
            End If

            'Save the time on and count parameter
            EquivalentData = False
            ' Time-on-and-count is default when it is disabled, has no reset tag, has every reset
            ' and period value at zero, and uses minutes as units. Otherwise bit 8 is set.
            If m_ParameterTimeOnAndCount IsNot Nothing AndAlso m_ParameterTimeOnAndCount.m_ResetTimeOnAndCount = False AndAlso
                m_ParameterTimeOnAndCount.m_ResetTimeOnAndCountTag = "" AndAlso
                m_ParameterTimeOnAndCount.m_TimeOnAndCountEnable = False AndAlso m_ParameterTimeOnAndCount.m_TimeOnAndCountCurrentDayResetHour = 0 AndAlso
                m_ParameterTimeOnAndCount.m_TimeOnAndCountCurrentDayResetMinute = 0 AndAlso m_ParameterTimeOnAndCount.m_TimeOnAndCountPeriod1Minutes = 0 AndAlso
                m_ParameterTimeOnAndCount.m_TimeOnAndCountPeriod2Minutes = 0 AndAlso
                m_ParameterTimeOnAndCount.m_TimeOnUnits = ClassParameterTimeOnAndCount.TimeOnTypes.Minutes Then
                EquivalentData = True
            End If

            If m_ParameterTimeOnAndCount IsNot Nothing AndAlso EquivalentData = False Then
                iInfoSaveLoc += 8
                l_DataToStore.AddRange(m_ParameterTimeOnAndCount.GetDataToStore())
            End If

            'Save the modbus tag info
            EquivalentData = False
            ' The Modbus defaults are device address 1, no swapping, big-endian order, zero-based
            ' addressing, holding registers, signed 16-bit data, 2 words per string, packet limits
            ' of 125 words and 2000 bits, and address and bit position 0. Any difference sets bit
            ' 16.
            If m_ParameterModbusTag IsNot Nothing AndAlso
                m_ParameterModbusTag.m_DeviceAddress = 1 AndAlso
                m_ParameterModbusTag.m_ByteSwap = False AndAlso
                m_ParameterModbusTag.m_WordSwap = False AndAlso
                m_ParameterModbusTag.m_LittleEndian = False AndAlso
                m_ParameterModbusTag.m_ZeroBasedAddressing = True AndAlso
                m_ParameterModbusTag.m_ModbusMemoryType = ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister AndAlso
                m_ParameterModbusTag.m_ModbusMemoryType = ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister AndAlso
                m_ParameterModbusTag.m_ModbusDataType = ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit AndAlso
                m_ParameterModbusTag.m_ModbusNumberOfWordsForString = 2 AndAlso
                m_ParameterModbusTag.m_ModbusMaxWordsPerPacket = 125 AndAlso
                m_ParameterModbusTag.m_ModbusMaxBitsPerPacket = 2000 AndAlso
                m_ParameterModbusTag.m_ModbusAddress = 0 AndAlso
                m_ParameterModbusTag.m_ModbusBitPostion = 0 Then
                EquivalentData = True
            End If

            If m_ParameterModbusTag IsNot Nothing AndAlso EquivalentData = False Then
                iInfoSaveLoc += 16
                l_DataToStore.AddRange(m_ParameterModbusTag.GetDataToStore())
            End If

            'Save the aBTag tag info
            EquivalentData = False
            ' An ABLogix entry with AUTO data type and an empty address is treated as default.
            ' Otherwise bit 32 is set.
            If m_ParameterABLogixTag IsNot Nothing AndAlso
                m_ParameterABLogixTag.m_ABLogixDataType = ClassOASProperties.ABLogixDataTypes.AUTO AndAlso
                m_ParameterABLogixTag.m_ABLogixAddress = "" Then
                EquivalentData = True
            End If

            If m_ParameterABLogixTag IsNot Nothing AndAlso EquivalentData = False Then
                iInfoSaveLoc += 32
                l_DataToStore.AddRange(m_ParameterABLogixTag.GetDataToStore())
            End If

            'Save the DriverInterface tag info
            EquivalentData = False
            ' The driver-interface entry is default at polling rate 1.0, with the item kept on
            ' scan, device read and comm control off, and both tag fields empty. Otherwise bit 64
            ' is set.
            If m_ParameterDriverInterfaceTag IsNot Nothing AndAlso
                m_ParameterDriverInterfaceTag.m_PollingRate = 1.0 AndAlso
                m_ParameterDriverInterfaceTag.m_KeepItemOnScan = True AndAlso
                m_ParameterDriverInterfaceTag.m_EnableDeviceRead = False AndAlso
                m_ParameterDriverInterfaceTag.m_DeviceReadTag = "" AndAlso
                m_ParameterDriverInterfaceTag.m_EnableComm = False AndAlso
                m_ParameterDriverInterfaceTag.m_EnableCommTag = "" Then
                EquivalentData = True
            End If

            If m_ParameterDriverInterfaceTag IsNot Nothing AndAlso EquivalentData = False Then
                iInfoSaveLoc += 64
                l_DataToStore.AddRange(m_ParameterDriverInterfaceTag.GetDataToStore())
            End If

            'Save the Siemens tag info
            EquivalentData = False
            ' A Siemens entry with Int16 data type, an empty address and string length 254 is
            ' default. Otherwise bit 128 is set.
            If m_ParameterSiemensTag IsNot Nothing AndAlso
                m_ParameterSiemensTag.m_SiemensDataType = ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Int16 AndAlso
                m_ParameterSiemensTag.m_Address = "" AndAlso
                m_ParameterSiemensTag.m_SiemensStringLength = 254 Then
                EquivalentData = True
            End If

            If m_ParameterSiemensTag IsNot Nothing AndAlso EquivalentData = False Then
                iInfoSaveLoc += 128
                l_DataToStore.AddRange(m_ParameterSiemensTag.GetDataToStore())
            End If

            'Save the MQTT tag info
            EquivalentData = False
            ' The MQTT entry is default only when QoS and topic timeout are 0, both include
            ' options are off, and the topic and every SpB field are empty. Otherwise bit 256 is
            ' set.
            If m_ParameterMQTTTag IsNot Nothing AndAlso m_ParameterMQTTTag.m_QoS = 0 AndAlso
                m_ParameterMQTTTag.m_Topic = "" AndAlso
                m_ParameterMQTTTag.m_TopicTimeout = 0 AndAlso
                m_ParameterMQTTTag.m_IncludeTimeStamp = False AndAlso
                m_ParameterMQTTTag.m_IncludeQuality = False AndAlso
                m_ParameterMQTTTag.m_SpBClientGroupID = "" AndAlso
                m_ParameterMQTTTag.m_SpBClientEdgeNodeID = "" AndAlso
                m_ParameterMQTTTag.m_SpBClientDeviceID = "" AndAlso
                m_ParameterMQTTTag.m_SpBClientMetricName = "" AndAlso
                m_ParameterMQTTTag.m_SpBHostGroupID = "" AndAlso
                m_ParameterMQTTTag.m_SpBHostEdgeNodeID = "" AndAlso
                m_ParameterMQTTTag.m_SpBHostDeviceID = "" AndAlso
                m_ParameterMQTTTag.m_SpBHostMetricName = "" Then
                EquivalentData = True
            End If

            If m_ParameterMQTTTag IsNot Nothing AndAlso EquivalentData = False Then
                iInfoSaveLoc += 256
                l_DataToStore.AddRange(m_ParameterMQTTTag.GetDataToStore())
            End If

            'Save the AWS IoT Gateway tag info
            EquivalentData = False
            ' The AWS IoT Gateway entry is default with an empty topic, zero timeout and both
            ' include options off. Otherwise bit 512 is set.
            If m_ParameterAWSIoTGatewayTag IsNot Nothing AndAlso
                m_ParameterAWSIoTGatewayTag.m_Topic = "" AndAlso
                m_ParameterAWSIoTGatewayTag.m_TopicTimeout = 0 AndAlso
                m_ParameterAWSIoTGatewayTag.m_IncludeTimeStamp = False AndAlso
                m_ParameterAWSIoTGatewayTag.m_IncludeQuality = False Then
                EquivalentData = True
            End If

            If m_ParameterAWSIoTGatewayTag IsNot Nothing AndAlso EquivalentData = False Then
                iInfoSaveLoc += 512
                l_DataToStore.AddRange(m_ParameterAWSIoTGatewayTag.GetDataToStore())
            End If

            'Save the CANBus tag info
            EquivalentData = False
            ' A CANBus entry at block 0, index 1, with the Binary block type is default. Otherwise
            ' bit 1024 is set.
            If m_ParameterCANBusTag IsNot Nothing AndAlso
                m_ParameterCANBusTag.m_BlockNumber = 0 AndAlso
                m_ParameterCANBusTag.m_Index = 1 AndAlso
                m_ParameterCANBusTag.m_BlockType = ClassParameterCANBusTag.CanBusBlockTypes.Binary Then
                EquivalentData = True
            End If

            If m_ParameterCANBusTag IsNot Nothing AndAlso EquivalentData = False Then
                iInfoSaveLoc += 1024
                l_DataToStore.AddRange(m_ParameterCANBusTag.GetDataToStore())
            End If

            'Save the OPC UA tag info
            EquivalentData = False
            ' The OPC UA defaults include empty node and namespace, the string id type, JSON
            ' structure conversion, queue size 1 discarding oldest, sampling interval -1, the
            ' StatusValue trigger and no deadband. Otherwise bit 4096 is set; no section in this
            ' method uses 2048.
            If m_ParameterOPCUATag IsNot Nothing AndAlso
                m_ParameterOPCUATag.m_NodeID = "" AndAlso
                m_ParameterOPCUATag.m_Namespace = "" AndAlso
                m_ParameterOPCUATag.m_IdType = ClassParameterOPCUATag.IdTypes.IdTypeString AndAlso
                m_ParameterOPCUATag.m_StructureConversion = ClassParameterOPCUATag.StructureConversionTypes.JSON AndAlso
                m_ParameterOPCUATag.m_RegisterNodeID = False AndAlso
                m_ParameterOPCUATag.m_QueueSize = 1 AndAlso
                m_ParameterOPCUATag.m_DiscardOldest = True AndAlso
                m_ParameterOPCUATag.m_SamplingInterval = -1 AndAlso
                m_ParameterOPCUATag.m_DataChangeTrigger = ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValue AndAlso
                m_ParameterOPCUATag.m_DeadbandType = OPCUADeadbandTypes.None AndAlso
                m_ParameterOPCUATag.m_Deadband = 0 Then
                EquivalentData = True
            End If

            If ( _
                 m_ParameterOPCUATag IsNot Nothing AndAlso EquivalentData = False) Then
                iInfoSaveLoc += 4096
                l_DataToStore.AddRange(m_ParameterOPCUATag.GetDataToStore())
            End If

            'Save the MTConnect tag info
            Dim EquivDataMTConnect As Boolean = False
            EquivalentData = False
            ' MTConnect keeps its result in its own variable because its block is appended much
            ' later, after the simulation settings. Only bit 8192 is set here, and
            ' EquivDataMTConnect decides again later whether the block is written.
            If m_ParameterMTConnectTag IsNot Nothing AndAlso
                m_ParameterMTConnectTag IsNot Nothing AndAlso
                m_ParameterMTConnectTag.m_MTConnectDataType = ClassParameterMTConnectTag.MTConnectDataTypes.DataItem AndAlso
                m_ParameterMTConnectTag.m_MTConnect_Id = "" AndAlso
                m_ParameterMTConnectTag.m_MTConnect_Name = "" AndAlso
                m_ParameterMTConnectTag.m_MTConnect_Type = "" AndAlso
                m_ParameterMTConnectTag.m_MTConnect_SubType = "" AndAlso
                m_ParameterMTConnectTag.m_MTConnect_Category = "" AndAlso
                m_ParameterMTConnectTag.m_MTConnect_Statistic = "" AndAlso
                m_ParameterMTConnectTag.m_MTConnect_Representation = "" AndAlso
                m_ParameterMTConnectTag.m_MTConnect_NativeUnits = "" AndAlso
                m_ParameterMTConnectTag.m_MTConnect_Units = "" AndAlso
                m_ParameterMTConnectTag.m_MTConnect_NativeScale = "" AndAlso
                m_ParameterMTConnectTag.m_MTConnect_SignificantDigits = 0 AndAlso
                m_ParameterMTConnectTag.m_MTConnect_SampleRate = 0 AndAlso
                m_ParameterMTConnectTag.m_MTConnect_CoordinateSystem = "" Then
                EquivDataMTConnect = True
            End If

            If m_ParameterMTConnectTag IsNot Nothing AndAlso EquivDataMTConnect = False Then
                iInfoSaveLoc += 8192
            End If

            'Save the Totalizer info - only on a value tag
            Dim EquivalentDataTotal = False
            ' The totalizer is considered only for value parameters. For any other parameter, bit
            ' 16384 stays clear and no totalizer block is written, whatever m_ParameterTotal
            ' holds. Its default includes m_Active True and a sample rate and gain of 1.
            If isValueParam Then
                If m_ParameterTotal IsNot Nothing AndAlso
                     m_ParameterTotal.m_Enable = False AndAlso
                     m_ParameterTotal.m_Active = True AndAlso
                     m_ParameterTotal.m_Active_By_Tag = False AndAlso
                     m_ParameterTotal.m_Active_Tag = "" AndAlso
                     m_ParameterTotal.m_Sample_Rate = 1 AndAlso
                     m_ParameterTotal.m_Gain = 1 AndAlso
                     m_ParameterTotal.m_Gain_By_Tag = False AndAlso
                     m_ParameterTotal.m_Gain_Tag = "" AndAlso
                     m_ParameterTotal.m_Initial = 0 AndAlso
                     m_ParameterTotal.m_Reset_Daily = False AndAlso
                     m_ParameterTotal.m_Reset_Monthly = False AndAlso
                     m_ParameterTotal.m_Reset_Hour = 0 AndAlso
                     m_ParameterTotal.m_Reset_Minute = 0 AndAlso
                     m_ParameterTotal.m_Reset_By_Tag = False AndAlso
                     m_ParameterTotal.m_Reset_Tag = "" Then
                    EquivalentDataTotal = True
                End If


                If m_ParameterTotal IsNot Nothing AndAlso EquivalentDataTotal = False Then
                    iInfoSaveLoc += 16384
                End If
            End If


            'Save the Database info
            Dim EquivalentDataDatabase As Boolean = False
            ' The database entry is default when table, field, where and order-by strings and
            ' their tag alternatives are all empty or off and the field type is Double. Otherwise
            ' bit 32768 is set, and its block is written near the end.
            If m_ParameterDatabaseTag IsNot Nothing AndAlso m_ParameterDatabaseTag.m_TableName = "" AndAlso m_ParameterDatabaseTag.m_UseTagValueForTableName = False AndAlso m_ParameterDatabaseTag.m_TagForTableName = "" AndAlso
                m_ParameterDatabaseTag.m_FieldName = "" AndAlso m_ParameterDatabaseTag.m_FieldDataType = ClassOASProperties.DBFieldTypes.Double AndAlso
                m_ParameterDatabaseTag.m_WhereString = "" AndAlso
                m_ParameterDatabaseTag.m_UseTagValueForWhereString = False AndAlso
                m_ParameterDatabaseTag.m_TagForWhereString = "" AndAlso m_ParameterDatabaseTag.m_OrderByString = "" AndAlso
                m_ParameterDatabaseTag.m_UseTagValueForOrderByString = False AndAlso
                m_ParameterDatabaseTag.m_TagForOrderByString = "" Then
                EquivalentDataDatabase = True
            End If

            If m_ParameterDatabaseTag IsNot Nothing AndAlso EquivalentDataDatabase = False Then
                iInfoSaveLoc += 32768
            End If


            'Save the System Tag info
            EquivalentData = False
            ' The system tag counts null as default too, and otherwise compares only the drive,
            ' with DriveC as the default. EquivalentData keeps this result until the system block
            ' is written near the end, so it must not be reassigned in between.
            If (m_ParameterSystemTag Is Nothing OrElse m_ParameterSystemTag.m_SystemDrive = ClassParameterSystemTag.SystemDriveTypes.DriveC) Then
                EquivalentData = True
            End If

            If m_ParameterSystemTag IsNot Nothing AndAlso EquivalentData = False Then
                iInfoSaveLoc += 65536
            End If

            'Save the BACnet info
            Dim EquivDataBACnet As Boolean = False
            ' BACnet, SNMP and oBIX use null-or-default tests, so a False result here also means
            ' the object exists. BACnet takes bit 524288 (65536 * 8) although its block is written
            ' last.
            EquivDataBACnet = (m_ParameterBACnetTag Is Nothing OrElse m_ParameterBACnetTag.IsDefault())
            If EquivDataBACnet = False Then
                iInfoSaveLoc += 65536 * 8
            End If

            'Save the SNMP info
            Dim EquivDataSNMP As Boolean = False
            ' SNMP is default when null, or when its OID is empty and its write type is Auto.
            ' Otherwise bit 131072 (65536 * 2) is set.
            EquivDataSNMP = (m_ParameterSNMPTag Is Nothing OrElse (m_ParameterSNMPTag.m_SNMPOid = "" AndAlso m_ParameterSNMPTag.m_SNMPWriteType = ClassOASProperties.SNMPValueTypes.Auto))
            If EquivDataSNMP = False Then
                iInfoSaveLoc += 65536 * 2
            End If

            'Save obix tag info
            Dim EquivDataoBIX As Boolean = False
            ' oBIX sets bit 262144 (65536 * 4). The three late blocks are appended in the order
            ' SNMP, oBIX, BACnet, which differs from the bit order.
            EquivDataoBIX = (m_ParameteroBIXTag Is Nothing OrElse m_ParameteroBIXTag.IsDefault())
            If EquivDataoBIX = False Then
                iInfoSaveLoc += 65536 * 4
            End If

            'Write the info flags to the list
            l_DataToStore.Item(List1Start) = iInfoSaveLoc

            'Save the ClassParameter Properties
            l_DataToStore.Add(m_TagClientItem)
            ' The flag word has been written into its reserved slot, and a fixed run of plain
            ' properties follows from here. A reader must match it item for item, because none of
            ' these items carries a flag of its own.
            l_DataToStore.Add(m_UDPClientItem)

            l_DataToStore.Add(m_IsTrendPoint)
            l_DataToStore.Add(m_Desc)
            l_DataToStore.Add(m_Units)
            l_DataToStore.Add(m_ResetValue)
            l_DataToStore.Add(m_Calculation)

            ' Enum-typed settings here and below are stored as their Int32 values, as the data
            ' type was earlier.
            l_DataToStore.Add(CType(m_SourceValuesOnBadQuality, Int32))

            l_DataToStore.Add(CType(m_DefaultValueType, Int32))
            l_DataToStore.Add(m_DefaultValue)
            l_DataToStore.Add(m_TimeStampOffsetHours)
            l_DataToStore.Add(m_TagForSourceOnBadQuality)

            l_DataToStore.Add(m_OverrideOPCQualityOnBadQuality)
            l_DataToStore.Add(m_Gain)
            l_DataToStore.Add(m_Offset)
            l_DataToStore.Add(m_HighRange)
            l_DataToStore.Add(m_LowRange)

            l_DataToStore.Add(m_ReadOnlyValue)
            l_DataToStore.Add(m_OutOfRange)

            l_DataToStore.Add(m_Document)
            l_DataToStore.Add(m_DriverInterface)
            l_DataToStore.Add(m_ArrayLength)
            l_DataToStore.Add(m_ResetTimeDelay)
            l_DataToStore.Add(m_TagID) '10

            l_DataToStore.Add(m_UDIType) '11

            ' UDI properties are stored as a count followed by name/value pairs. A null dictionary
            ' is written as a count of 0 with no pairs.
            If UDIProperties Is Nothing Then
                l_DataToStore.Add(0)
            Else

                Dim l_UDICount As Int32 = 0
                ' Only non-null values are counted, since only those are written below. For
                ' example, three entries with one Nothing value give a count of 2, followed by 4
                ' items: name, value, name, value.
                For Each l_UDIPair In UDIProperties
                    If l_UDIPair.Value IsNot Nothing Then
                        l_UDICount += 1
                    End If
                Next
                l_DataToStore.Add(l_UDICount)

                If UDIProperties.Count > 0 Then

                    For Each l_KeyValuePair In UDIProperties
                        Dim l_UDIObject As Object = l_KeyValuePair.Value
                        If l_UDIObject IsNot Nothing Then
                            Dim l_ObjectName As String = l_KeyValuePair.Key
                            l_DataToStore.Add(l_ObjectName)

                            ' Protobuf Enum values are stored as their ToString text, and every
                            ' other value is stored as the object itself.
                            If TypeOf l_UDIObject Is Google.Protobuf.WellKnownTypes.Enum Then
                                l_DataToStore.Add(l_UDIObject.ToString)
                            Else
                                l_DataToStore.Add(l_UDIObject)
                            End If

                        End If
                    Next
                End If
            End If

            l_DataToStore.Add(m_WriteOnlyValue)
            l_DataToStore.Add(m_SimulationRate)
            l_DataToStore.Add(CType(m_SimulationType, Int32))

            ' The MTConnect block goes here, between the simulation settings and m_LimitWrites,
            ' under the same condition that set bit 8192.
            If m_ParameterMTConnectTag IsNot Nothing AndAlso EquivDataMTConnect = False Then
                l_DataToStore.AddRange(m_ParameterMTConnectTag.GetDataToStore())
            End If

            l_DataToStore.Add(m_LimitWrites)
            l_DataToStore.Add(CType(m_BCMPin, Integer))
            l_DataToStore.Add(CType(m_PinMode, Integer))

            'save as group keys and tags
            Dim l_ArrayLen As Int32 = 0

            ' A null keys-and-tags array is written as length 0 with no elements.
            If Me.m_KeysAndTags IsNot Nothing Then
                l_ArrayLen = Me.m_KeysAndTags.Length
            End If

            'Save length and values
            l_DataToStore.Add(l_ArrayLen)
            Dim ii As Int32

            ' Each element follows the length in array order. With a length of 0 the loop runs 0
            ' To -1 and adds nothing.
            For ii = 0 To l_ArrayLen - 1
                l_DataToStore.Add(Me.m_KeysAndTags(ii))
            Next

            l_DataToStore.Add(m_JSONStructure)
            l_DataToStore.Add(m_JSONStructureFromTag)
            l_DataToStore.Add(m_JSONStructureTag)
            l_DataToStore.Add(m_EnableBitmask)
            l_DataToStore.Add(m_Bitmask)
            l_DataToStore.Add(m_BitmaskCompress)
            l_DataToStore.Add(m_KafkaTopic)
            l_DataToStore.Add(m_QualityStatsResetByTag)
            l_DataToStore.Add(m_QualityStatsResetTag)

            'Save the Totalizer info - only on a value tag
            If isValueParam AndAlso m_ParameterTotal IsNot Nothing AndAlso EquivalentDataTotal = False Then
                ' The totalizer block is written under the same three conditions that set bit
                ' 16384, so the flag and the data always agree.
                l_DataToStore.AddRange(m_ParameterTotal.GetDataToStore())
            End If

            'Save the Trim at First null info
            l_DataToStore.Add(m_TrimAtFirstNull)

            'Save the Database info
            If m_ParameterDatabaseTag IsNot Nothing AndAlso EquivalentDataDatabase = False Then
                ' The database block follows m_TrimAtFirstNull and is gated on the same check that
                ' set bit 32768.
                l_DataToStore.AddRange(m_ParameterDatabaseTag.GetDataToStore())
            End If

            'Save the System tag info
            If m_ParameterSystemTag IsNot Nothing AndAlso EquivalentData = False Then
                ' This reads the EquivalentData result from the system-tag check. That check is
                ' the variable's last assignment, so it still reflects the system tag.
                l_DataToStore.AddRange(m_ParameterSystemTag.GetDataToStore())
            End If

            'Save the SNMP tag info
            If EquivDataSNMP = False Then
                ' EquivDataSNMP is False only when m_ParameterSNMPTag is non-null, so this call
                ' always has an object. The same holds for the oBIX and BACnet blocks below.
                l_DataToStore.AddRange(m_ParameterSNMPTag.GetDataToStore())
            End If

            'Save the oBIX tag info
            If EquivDataoBIX = False Then
                ' The oBIX block comes before BACnet, matching the write order and not the bit
                ' values.
                l_DataToStore.AddRange(m_ParameteroBIXTag.GetDataToStore())
            End If

            'Save the BACnet tag info
            If EquivDataBACnet = False Then
                ' BACnet is the final optional block, so its items end the list.
                l_DataToStore.AddRange(m_ParameterBACnetTag.GetDataToStore())
            End If

            'Save this as the overall list size
            l_DataToStore.Item(List1Size) = l_DataToStore.Count - 1

            ' The returned list starts with True, 65 and the index of its last item, followed by
            ' everything appended above.
            Return l_DataToStore

        Catch ex As Exception

            ' On any exception outside the value conversion, the partly built list is discarded.
            ' The caller gets a list holding only False, the same marker a reader checks at index
            ' 0.
            Dim l_DefaultList As New List(Of Object)
            l_DefaultList.Add(False)

            'something went wrong in the serialization
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassParameter: GetDataToStore: Main Exception: " & ex.Message)
            End If
            Return l_DefaultList
        End Try
    End Function

#End Region

End Class
