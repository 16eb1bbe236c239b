' Turns a parameter object into named entries in a SerializationInfo, written in a fixed order.
' The order is a constant version number, then identity and protocol fields, then the current
' value under a key chosen by the data type, then optional configuration blocks, then the
' remaining scalar settings and an indexed key/tag list. Each optional block is written only when
' it exists and differs from its default settings. The sum of the bit values of the blocks that
' were written is stored under ItemsThatAreDefined. Errors while writing the value are swallowed
' so the rest is still written; any other exception stops the method and is logged when error
' logging is on.
Imports System.Xml.Serialization
Imports BrateRa
Imports System.Runtime.Serialization.Formatters.Binary
Imports SharpSnmpLib
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Partial Class ClassParameter
    Implements System.Runtime.Serialization.ISerializable
    ''' <summary>
    ''' Added Getobjectdata.
    ''' </summary>
    ''' <param name="info"></param>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        ' This outer Try means an exception from any AddValue ends the method early. Entries
        ' already added stay in info and later ones are missing, and the caller receives no
        ' exception, only a possible log line.
        Try
            Dim k As Integer
            k = 63
            ' The version is the first entry and is a fixed constant, independent of the object's
            ' state.
            info.AddValue("ParameterVersionNumber", k)
            ' i is a scratch Integer reused below to turn each enum field into its numeric value
            ' before it is written.
            Dim i As Integer
            ' These fields are written unconditionally, one key each, with their own runtime
            ' types. SerializationInfo.AddValue throws on a repeated name, so every key written by
            ' this method must be distinct.
            info.AddValue("SystemDrive", SystemDrive)
            info.AddValue("SNMPOid", SNMPOid)
            info.AddValue("SNMPWriteType", SNMPWriteType)
            info.AddValue("oBIX_Href", oBIX_Href)
            info.AddValue("oBIX_Field", oBIX_Field)
            info.AddValue("oBIX_ValueChild", oBIX_ValueChild)
            info.AddValue("oBIX_WriteMethod", oBIX_WriteMethod)
            info.AddValue("oBIX_WriteOperation", oBIX_WriteOperation)
            info.AddValue("oBIX_OverrideDuration", oBIX_OverrideDuration)
            info.AddValue("FullTagPath", m_FullTagPath)
            info.AddValue("ParameterType", m_ParameterType)
            ' DataType is written as an Integer, so the entry holds the enum's numeric value
            ' rather than an enum-typed object.
            i = CInt(m_DataType)
            info.AddValue("DataType", i)
            'Add on entries for verions > 1.59
            Try
                ' At most one value entry is written, and its key name is chosen by m_DataType. A
                ' DataType matching none of these cases writes no value key at all.
                Select Case m_DataType
                    Case DataTypeTypes.ArrayBool
                        ' The array cases test the exact runtime type. A Boolean() is written as
                        ' is, while any other non-null value is replaced by an empty Boolean(), so
                        ' the key is still present with the expected element type. If m_Value is
                        ' Nothing, GetType throws, the inner Catch absorbs it and no value key is
                        ' written.
                        If Me.m_Value.GetType Is GetType(Boolean()) Then
                            info.AddValue("ArrayBoolValue", m_Value, GetType(Boolean()))
                        Else
                            'Create a zero length array
                            Dim z() As Boolean
                            ' ReDim with an upper bound of -1 yields an array with no elements
                            ' rather than Nothing, so the entry is never a null reference.
                            ReDim z(-1)
                            info.AddValue("ArrayBoolValue", z, GetType(Boolean()))
                        End If
                    Case DataTypeTypes.ArrayByte
                        ' The same exact-type check as the Boolean case applies: a Byte() is
                        ' written directly, and any other array type falls through to the empty
                        ' Byte() branch.
                        If Me.m_Value.GetType Is GetType(Byte()) Then
                            info.AddValue("ArrayByteValue", m_Value, GetType(Byte()))
                        Else
                            'Create a zero length array
                            Dim z() As Byte
                            ReDim z(-1)
                            info.AddValue("ArrayByteValue", z, GetType(Byte()))
                        End If
                    Case DataTypeTypes.ArrayDouble
                        ' The check uses Is on Type objects, so a Single() stored under
                        ' ArrayDouble does not match and is written as an empty Double(), not
                        ' converted.
                        If Me.m_Value.GetType Is GetType(Double()) Then
                            info.AddValue("ArrayDoubleValue", m_Value, GetType(Double()))
                        Else
                            'Create a zero length array
                            Dim z() As Double
                            ReDim z(-1)
                            info.AddValue("ArrayDoubleValue", z, GetType(Double()))
                        End If
                    Case DataTypeTypes.ArrayInteger
                        If Me.m_Value.GetType Is GetType(Integer()) Then
                            info.AddValue("ArrayIntegerValue", m_Value, GetType(Integer()))
                        Else
                            'Create a zero length array
                            Dim z() As Integer
                            ReDim z(-1)
                            info.AddValue("ArrayIntegerValue", z, GetType(Integer()))
                        End If
                    Case DataTypeTypes.ArraySingle
                        If Me.m_Value.GetType Is GetType(Single()) Then
                            info.AddValue("ArraySingleValue", m_Value, GetType(Single()))
                        Else
                            'Create a zero length array
                            Dim z() As Single
                            ReDim z(-1)
                            info.AddValue("ArraySingleValue", z, GetType(Single()))
                        End If
                    Case DataTypeTypes.ArrayString
                        If Me.m_Value.GetType Is GetType(String()) Then
                            info.AddValue("ArrayStringValue", m_Value, GetType(String()))
                        Else
                            'Create a zero length array
                            Dim z() As String
                            ReDim z(-1)
                            info.AddValue("ArrayStringValue", z, GetType(String()))
                        End If
                    ' The scalar cases coerce the value with Convert, so another numeric type or a
                    ' parseable string is accepted. An out-of-range value throws: for example, 300
                    ' under ByteInteger raises OverflowException, which the inner Catch swallows,
                    ' leaving no ByteIntegerValue key while the method carries on.
                    Case DataTypeTypes.ByteInteger
                        info.AddValue("ByteIntegerValue", Convert.ToByte(m_Value))
                    Case DataTypeTypes.DoubleFloat
                        info.AddValue("DoubleFloatValue", Convert.ToDouble(m_Value))
                    Case DataTypeTypes.IntegerNumber
                        ' Convert.ToInt32 of Nothing returns 0, so an unset value is stored as 0
                        ' here instead of being skipped.
                        info.AddValue("IntegerNumberValue", Convert.ToInt32(m_Value))
                    Case DataTypeTypes.LogicalDiscrete
                        ' Convert.ToBoolean accepts numbers, where nonzero gives True, and the
                        ' strings True or False. Any other string throws FormatException, and the
                        ' key is then omitted by the inner Catch.
                        info.AddValue("LogicalDiscreteValue", Convert.ToBoolean(m_Value))
                    Case DataTypeTypes.LongInteger
                        info.AddValue("LongIntegerValue", Convert.ToInt64(m_Value))
                    Case DataTypeTypes.ObjectType
                        ' ObjectType passes m_Value to the formatter unconverted, so how it is
                        ' stored depends entirely on its runtime type.
                        info.AddValue("ObjectTypeValue", m_Value)
                    Case DataTypeTypes.SByteInteger
                        info.AddValue("SByteIntegerValue", Convert.ToSByte(m_Value))
                    Case DataTypeTypes.ShortInteger
                        info.AddValue("ShortIntegerValue", Convert.ToInt16(m_Value))
                    Case DataTypeTypes.SingleFloat
                        info.AddValue("SingleFloatValue", Convert.ToSingle(m_Value))
                    Case DataTypeTypes.TextString
                        ' TextString and JSON both write a string conversion but under different
                        ' keys, so the chosen type still shows in the key name.
                        info.AddValue("TextStringValue", Convert.ToString(m_Value))
                    Case DataTypeTypes.JSON
                        info.AddValue("JSONValue", Convert.ToString(m_Value))
                    Case DataTypeTypes.UIntegerNumber
                        info.AddValue("UIntegerNumberValue", Convert.ToUInt32(m_Value))
                    Case DataTypeTypes.ULongInteger
                        info.AddValue("ULongIntegerValue", Convert.ToUInt64(m_Value))
                    Case DataTypeTypes.UShortInteger
                        info.AddValue("UShortIntegerValue", Convert.ToUInt16(m_Value))
                End Select
            Catch ex As Exception
            End Try
            ' ParameterSource is stored twice: once as its numeric value and once, on the next
            ' line, as the enum member's name.
            i = CInt(m_ParameterSource)
            info.AddValue("ParameterSource", i)
            info.AddValue("ParameterSourceAsString", m_ParameterSource.ToString) 'This is for the json structure
            ' iNumberOfItems collects one bit per optional block that is written. blnNSD marks a
            ' block as not set, meaning the block exists but every checked field still equals the
            ' value it is compared with.
            Dim iNumberOfItems As Integer = 0
            Dim blnNSD As Boolean = False
            If Not m_ParameterOPCItem Is Nothing Then 'Set
                ' The OPC item counts as not set only if every listed field matches. The
                ' conditions are joined with And, not AndAlso, so all of them are evaluated. The
                ' expected values are not all empty: the update rate is 1.0 and KeepOPCItemOnScan
                ' is True, so an item whose only change is KeepOPCItemOnScan False is still
                ' written.
                If m_ParameterOPCItem.m_OPCItem = "" And _
                    m_ParameterOPCItem.m_OPCAccessPath = "" And _
                    m_ParameterOPCItem.m_OPCUpdateRate = 1.0 And _
                    m_ParameterOPCItem.m_OPCEnumerated = False And _
                    m_ParameterOPCItem.m_OPCEnumeratedValues Is Nothing And _
                    m_ParameterOPCItem.m_UseEnumeratedIndex = False And _
                    m_ParameterOPCItem.m_EnumeratedIndex Is Nothing And _
                    m_ParameterOPCItem.m_KeepOPCItemOnScan = True And _
                    m_ParameterOPCItem.m_EnableDeviceRead = False And _
                    m_ParameterOPCItem.m_DeviceReadTag = "" And _
                    m_ParameterOPCItem.m_OPCEnableComm = False And _
                    m_ParameterOPCItem.m_OPCEnableCommTag = "" Then
                    blnNSD = True
                End If
            End If
            ' A block is written only when it exists and is not at its defaults. Both a Nothing
            ' block and an all-default block leave its bit clear and its key absent.
            If Not m_ParameterOPCItem Is Nothing AndAlso Not blnNSD Then
                iNumberOfItems += 1
                info.AddValue("ParameterOPCItem", m_ParameterOPCItem, GetType(ClassParameterOPCItem))
            End If
            ' blnNSD is reset before each block. Without the reset, a default block above would
            ' leave the flag True and suppress the next block even if it were configured.
            blnNSD = False
            If Not m_ParameterTarget Is Nothing Then
                ' The target's expected values include a deadband of 0.001 and a continuous-write
                ' frequency of 10.0. These are compared with exact equality, so any other value,
                ' however close, makes the block count as set.
                If m_ParameterTarget.m_TargetEnable = False And
                    m_ParameterTarget.m_TargetOPCItem = "" And
                    m_ParameterTarget.m_TargetOPCAccessPath = "" And
                    m_ParameterTarget.m_TargetOPCUpdateRate = 1.0 And
                    m_ParameterTarget.m_TargetDeadband = 0.001 And
                    m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag And
                    m_ParameterTarget.m_TargetTag = "" And
                    m_ParameterTarget.m_TargetAzureIoTDriverInterface = "" And
                    m_ParameterTarget.m_TargetMQTTDriverInterface = "" And
                    m_ParameterTarget.m_TargetMQTTTopic = "" And
                    m_ParameterTarget.m_TargetMQTTQoS = ClassParameterTarget.QoSTypes.AtMostOnce And
                    m_ParameterTarget.m_TargetMQTTIncludeTimeStamp = False And
                    m_ParameterTarget.m_TargetMQTTIncludeQuality = False And
                    m_ParameterTarget.m_TargetWriteContinuously = False And
                    m_ParameterTarget.m_TargetWriteContinuouslyFrequency = 10.0 Then
                    blnNSD = True
                End If

            End If
            If Not m_ParameterTarget Is Nothing AndAlso Not blnNSD Then
                ' Each block adds its own power of two, so the total is a bitmask despite the
                ' variable's name. OPC item adds 1, target 2, alarm 4, time-on-and-count 8, and so
                ' on.
                iNumberOfItems += 2
                info.AddValue("ParameterTarget", m_ParameterTarget, GetType(ClassParameterTarget))
            End If
            blnNSD = False
            If Not m_ParameterAlarm Is Nothing Then
                ' The alarm is unset only when every enable flag, timing, text source and disable
                ' window matches its zero, False or empty value. This includes both date-range
                ' bounds being equal to Nothing.
                If m_ParameterAlarm.m_AlarmEnable = False And
                    m_ParameterAlarm.m_LatchEnable = False And
                    m_ParameterAlarm.m_LogAsEvent = False And
                    m_ParameterAlarm.m_AlarmPriority = 0 And
                    m_ParameterAlarm.m_AlarmGroup = "" And
                    m_ParameterAlarm.m_AlarmDelayTime = 0 And
                    m_ParameterAlarm.m_ROCAlarmType = 0 And
                    m_ParameterAlarm.m_AlarmDeadband = 0 And
                    m_ParameterAlarm.m_EnableAlarmAck = False And
                    m_ParameterAlarm.m_AlarmAckGroups = "" And
                    m_ParameterAlarm.m_SetAlarmTextTag = "" And
                    m_ParameterAlarm.m_SetAlarmTextCalculation = "" And
                    m_ParameterAlarm.m_DigitalAlarmTextAppendTrue = "" And
                    m_ParameterAlarm.m_DigitalAlarmTextAppendFalse = "" And
                    m_ParameterAlarm.m_SetAlarmText = 0 And
                    m_ParameterAlarm.m_DailyTimeRangeDisable = False And
                    m_ParameterAlarm.m_DailyTimeRangeDisableStartHour = 0 And
                    m_ParameterAlarm.m_DailyTimeRangeDisableStartMinute = 0 And
                    m_ParameterAlarm.m_DailyTimeRangeDisableEndHour = 0 And
                    m_ParameterAlarm.m_DailyTimeRangeDisableEndMinute = 0 And
                    m_ParameterAlarm.m_DateRangeDisable = False And
                    m_ParameterAlarm.m_DateRangeDisableStart = Nothing And
                    m_ParameterAlarm.m_DateRangeDisableEnd = Nothing And
                    m_ParameterAlarm.m_AlarmEnableWithTag = False And
                    m_ParameterAlarm.m_AlarmEnableTag = "" And
                    m_ParameterAlarm.m_AlarmEnableWithTagOnFalse = False Then
                    blnNSD = True
                End If
            End If
            If Not m_ParameterAlarm Is Nothing AndAlso Not blnNSD Then
                iNumberOfItems += 4
                info.AddValue("ParameterAlarm", m_ParameterAlarm, GetType(ClassParameterAlarm))
            End If
            blnNSD = False
            If Not m_ParameterTimeOnAndCount Is Nothing Then
                ' For time-on-and-count, every period and reset time must be 0, both flags False,
                ' the reset tag empty and TimeOnUnits equal to Minutes.
                If m_ParameterTimeOnAndCount.m_ResetTimeOnAndCount = False And
                    m_ParameterTimeOnAndCount.m_ResetTimeOnAndCountTag = "" And
                    m_ParameterTimeOnAndCount.m_TimeOnAndCountEnable = False And
                    m_ParameterTimeOnAndCount.m_TimeOnAndCountCurrentDayResetHour = 0 And
                    m_ParameterTimeOnAndCount.m_TimeOnAndCountCurrentDayResetMinute = 0 And
                    m_ParameterTimeOnAndCount.m_TimeOnAndCountPeriod1Minutes = 0 And
                    m_ParameterTimeOnAndCount.m_TimeOnAndCountPeriod2Minutes = 0 And
                    m_ParameterTimeOnAndCount.m_TimeOnUnits = ClassParameterTimeOnAndCount.TimeOnTypes.Minutes Then

                    blnNSD = True
                End If
            End If
            If Not m_ParameterTimeOnAndCount Is Nothing AndAlso Not blnNSD Then
                iNumberOfItems += 8
                info.AddValue("ParameterTimeOnAndCount", m_ParameterTimeOnAndCount, GetType(ClassParameterTimeOnAndCount))
            End If
            blnNSD = False
            If Not m_ParameterModbusTag Is Nothing Then 'Checks for NSD Block
                ' The Modbus expected values are not zeros. They are device address 1, zero-based
                ' addressing True, holding register, signed 16-bit, 2 words per string, 125 words
                ' and 2000 bits per packet, and address and bit position 0. Any single difference
                ' writes the whole block.
                If m_ParameterModbusTag.m_DeviceAddress = 1 And
                    m_ParameterModbusTag.m_LittleEndian = False And
                    m_ParameterModbusTag.m_WordSwap = False And
                    m_ParameterModbusTag.m_ByteSwap = False And
                    m_ParameterModbusTag.m_ZeroBasedAddressing = True And
                    m_ParameterModbusTag.m_ModbusMemoryType = ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister And
                    m_ParameterModbusTag.m_ModbusDataType = ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit And
                    m_ParameterModbusTag.m_ModbusNumberOfWordsForString = 2 And
                    m_ParameterModbusTag.m_ModbusMaxWordsPerPacket = 125 And
                    m_ParameterModbusTag.m_ModbusMaxBitsPerPacket = 2000 And
                    m_ParameterModbusTag.m_ModbusAddress = 0 And
                    m_ParameterModbusTag.m_ModbusBitPostion = 0 Then 'Determine is the properties are NSD (Not Set)
                    blnNSD = True
                End If
            End If
            If Not m_ParameterModbusTag Is Nothing AndAlso Not blnNSD Then
                iNumberOfItems += 16
                info.AddValue("ParameterModbusTag", m_ParameterModbusTag, GetType(ClassParameterModbusTag))
            End If
            blnNSD = False
            If Not m_ParameterABLogixTag Is Nothing Then
                ' The AB Logix tag is judged by two fields only: the AUTO data type and an empty
                ' address.
                If m_ParameterABLogixTag.m_ABLogixDataType = ClassFENREVELProperties.ABLogixDataTypes.AUTO And
                    m_ParameterABLogixTag.m_ABLogixAddress = "" Then
                    blnNSD = True
                End If
            End If
            If Not m_ParameterABLogixTag Is Nothing AndAlso Not blnNSD Then
                iNumberOfItems += 32
                info.AddValue("ParameterABLogixTag", m_ParameterABLogixTag, GetType(ClassParameterABLogixTag))
            End If
            blnNSD = False
            If Not m_ParameterDriverInterfaceTag Is Nothing Then
                ' The driver-interface check uses the same polling and communication fields as the
                ' OPC item: rate 1.0, KeepItemOnScan True, and device read and comm both off with
                ' empty tags.
                If m_ParameterDriverInterfaceTag.m_PollingRate = 1.0 And
                    m_ParameterDriverInterfaceTag.m_KeepItemOnScan = True And
                    m_ParameterDriverInterfaceTag.m_EnableDeviceRead = False And
                    m_ParameterDriverInterfaceTag.m_DeviceReadTag = "" And
                    m_ParameterDriverInterfaceTag.m_EnableComm = False And
                    m_ParameterDriverInterfaceTag.m_EnableCommTag = "" Then
                    blnNSD = True
                End If
            End If
            If Not m_ParameterDriverInterfaceTag Is Nothing AndAlso Not blnNSD Then
                iNumberOfItems += 64
                info.AddValue("ParameterDriverInterfaceTag", m_ParameterDriverInterfaceTag, GetType(ClassParameterDriverInterfaceTag))
            End If
            blnNSD = False
            If Not m_ParameterSiemensTag Is Nothing Then
                ' The Siemens tag is unset when its type is Int16, its address is empty and its
                ' string length is 254.
                If m_ParameterSiemensTag.m_SiemensDataType = ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Int16 And
                    m_ParameterSiemensTag.m_Address = "" And
                    m_ParameterSiemensTag.m_SiemensStringLength = 254 Then
                    blnNSD = True
                End If
            End If
            If Not m_ParameterSiemensTag Is Nothing AndAlso Not blnNSD Then
                iNumberOfItems += 128
                info.AddValue("ParameterSiemensTag", m_ParameterSiemensTag, GetType(ClassParameterSiemensTag))
            End If
            blnNSD = False
            If Not m_ParameterMQTTTag Is Nothing Then
                ' The MQTT tag is unset only when QoS is AtMostOnce, the topic is empty, the
                ' timeout is 0, both include flags are False and every SpB client and host
                ' identifier is empty.
                If m_ParameterMQTTTag.m_QoS = ClassParameterMQTTTag.QoSTypes.AtMostOnce And
                    m_ParameterMQTTTag.m_Topic = "" And
                    m_ParameterMQTTTag.m_TopicTimeout = 0 And
                    m_ParameterMQTTTag.m_IncludeTimeStamp = False And
                    m_ParameterMQTTTag.m_IncludeQuality = False And
                    m_ParameterMQTTTag.m_SpBClientGroupID = "" And
                    m_ParameterMQTTTag.m_SpBClientEdgeNodeID = "" And
                    m_ParameterMQTTTag.m_SpBClientDeviceID = "" And
                    m_ParameterMQTTTag.m_SpBClientMetricName = "" And
                    m_ParameterMQTTTag.m_SpBHostGroupID = "" And
                    m_ParameterMQTTTag.m_SpBHostEdgeNodeID = "" And
                    m_ParameterMQTTTag.m_SpBHostDeviceID = "" And
                    m_ParameterMQTTTag.m_SpBHostMetricName = "" Then
                    blnNSD = True
                End If
            End If
            If Not m_ParameterMQTTTag Is Nothing AndAlso Not blnNSD Then
                iNumberOfItems += 256
                info.AddValue("ParameterMQTTTag", m_ParameterMQTTTag, GetType(ClassParameterMQTTTag))
            End If
            blnNSD = False
            If Not m_ParameterAWSIoTGatewayTag Is Nothing Then
                ' The AWS IoT gateway tag is judged by its topic, its timeout and its two include
                ' flags.
                If m_ParameterAWSIoTGatewayTag.m_Topic = "" And
                    m_ParameterAWSIoTGatewayTag.m_TopicTimeout = 0 And
                    m_ParameterAWSIoTGatewayTag.m_IncludeTimeStamp = False And
                    m_ParameterAWSIoTGatewayTag.m_IncludeQuality = False Then
                    blnNSD = True
                End If
            End If
            If Not m_ParameterAWSIoTGatewayTag Is Nothing AndAlso Not blnNSD Then
                iNumberOfItems += 512
                info.AddValue("ParameterAWSIoTGatewayTag", m_ParameterAWSIoTGatewayTag, GetType(ClassParameterAWSIoTGatewayTag))
            End If
            blnNSD = False
            If Not m_ParameterCANBusTag Is Nothing Then 'Checks for NSD Block
                ' The CAN bus tag is unset at block number 0, index 1 and block type Binary.
                If m_ParameterCANBusTag.m_BlockNumber = 0 And
                    m_ParameterCANBusTag.m_Index = 1 And
                    m_ParameterCANBusTag.m_BlockType = ClassParameterCANBusTag.CANBusBlockTypes.Binary Then 'Determine is the properties are NSD (Not Set)
                    blnNSD = True
                End If
            End If
            If Not m_ParameterCANBusTag Is Nothing AndAlso Not blnNSD Then
                ' CANBus adds 1024 and the OPC UA block below adds 4096, so this method never sets
                ' the 2048 bit.
                iNumberOfItems += 1024
                info.AddValue("ParameterCANBusTag", m_ParameterCANBusTag, GetType(ClassParameterCANBusTag))
            End If
            blnNSD = False
            If Not m_ParameterOPCUATag Is Nothing Then 'Checks for NSD Block
                ' The OPC UA expected values include SamplingInterval -1, QueueSize 1,
                ' DiscardOldest True, a StatusValue trigger and no deadband, with empty node ID
                ' and namespace.
                If m_ParameterOPCUATag.m_NodeID = "" And
                    m_ParameterOPCUATag.m_Namespace = "" And
                    m_ParameterOPCUATag.m_IdType = ClassParameterOPCUATag.IdTypes.IdTypeString And
                    m_ParameterOPCUATag.m_StructureConversion = ClassParameterOPCUATag.StructureConversionTypes.JSON And
                    m_ParameterOPCUATag.m_RegisterNodeID = False And
                    m_ParameterOPCUATag.m_QueueSize = 1 And
                    m_ParameterOPCUATag.m_DiscardOldest = True And
                    m_ParameterOPCUATag.m_SamplingInterval = -1 And
                    m_ParameterOPCUATag.m_DataChangeTrigger = ClassFENREVELProperties.OPCUADataChangeTriggerTypes.StatusValue And
                    m_ParameterOPCUATag.m_DeadbandType = ClassFENREVELProperties.OPCUADeadbandTypes.None And
                    m_ParameterOPCUATag.m_Deadband = 0 Then 'Determine is the properties are NSD (Not Set)
                    blnNSD = True
                End If
            End If
            If Not m_ParameterOPCUATag Is Nothing AndAlso Not blnNSD Then
                iNumberOfItems += 4096
                info.AddValue("ParameterOPCUATag", m_ParameterOPCUATag, GetType(ClassParameterOPCUATag))
            End If
            blnNSD = False
            If Not m_ParameterMTConnectTag Is Nothing Then 'Checks for NSD Block
                ' The MTConnect tag is unset when it is a DataItem, every descriptive string is
                ' empty and both the significant-digit and sample-rate fields are 0.
                If m_ParameterMTConnectTag.m_MTConnectDataType = ClassParameterMTConnectTag.MTConnectDataTypes.DataItem And  'Determine is the properties are NSD (Not Set)
                    m_ParameterMTConnectTag.m_MTConnect_Id = "" And
                    m_ParameterMTConnectTag.m_MTConnect_Name = "" And
                    m_ParameterMTConnectTag.m_MTConnect_Type = "" And
                    m_ParameterMTConnectTag.m_MTConnect_SubType = "" And
                    m_ParameterMTConnectTag.m_MTConnect_Category = "" And
                    m_ParameterMTConnectTag.m_MTConnect_Statistic = "" And
                    m_ParameterMTConnectTag.m_MTConnect_Representation = "" And
                    m_ParameterMTConnectTag.m_MTConnect_NativeUnits = "" And
                    m_ParameterMTConnectTag.m_MTConnect_Units = "" And
                    m_ParameterMTConnectTag.m_MTConnect_NativeScale = "" And
                    m_ParameterMTConnectTag.m_MTConnect_SignificantDigits = 0 And
                    m_ParameterMTConnectTag.m_MTConnect_SampleRate = 0 And
                    m_ParameterMTConnectTag.m_MTConnect_CoordinateSystem = "" Then
                    blnNSD = True
                End If
            End If
            If Not m_ParameterMTConnectTag Is Nothing AndAlso Not blnNSD Then
                iNumberOfItems += 8192
                info.AddValue("ParameterMTConnectTag", m_ParameterMTConnectTag, GetType(ClassParameterMTConnectTag))
            End If

            'BACnet
            If Not m_ParameterBACnetTag Is Nothing Then 'Checks for NSD Block
                ' The BACnet tag decides whether it is at its defaults through its own IsDefault
                ' member rather than a field list here. It does not touch blnNSD, and its bit
                ' value, 524288, sits far above the others.
                If Not m_ParameterBACnetTag.IsDefault Then
                    iNumberOfItems += 524288
                    info.AddValue("ParameterBACnetTag", m_ParameterBACnetTag, GetType(ClassParameterBACnetTag))
                End If
            End If
            ' This reset matters because blnNSD may still be True from the MTConnect check, which
            ' would otherwise hide a configured total.
            blnNSD = False
            'Add in total information if this is a value point
            If isValueParam Then
                ' The total is considered only inside the isValueParam branch. Otherwise
                ' ParameterTotal is never written and bit 16384 stays clear, even when the total
                ' is configured. Its expected values include Active True and Sample_Rate and Gain
                ' of 1.
                If Not m_ParameterTotal Is Nothing Then
                    If m_ParameterTotal.m_Enable = False And
                        m_ParameterTotal.m_Active = True And
                        m_ParameterTotal.m_Active_By_Tag = False And
                        m_ParameterTotal.m_Active_Tag = "" And
                        m_ParameterTotal.m_Sample_Rate = 1 And
                        m_ParameterTotal.m_Gain = 1 And
                        m_ParameterTotal.m_Gain_By_Tag = False And
                        m_ParameterTotal.m_Gain_Tag = "" And
                        m_ParameterTotal.m_Initial = 0 And
                        m_ParameterTotal.m_Reset_Daily = False And
                        m_ParameterTotal.m_Reset_Monthly = False And
                        m_ParameterTotal.m_Reset_Hour = 0 And
                        m_ParameterTotal.m_Reset_Minute = 0 And
                        m_ParameterTotal.m_Reset_By_Tag = False And
                        m_ParameterTotal.m_Reset_Tag = "" Then
                        blnNSD = True
                    End If
                End If
                If Not m_ParameterTotal Is Nothing AndAlso Not blnNSD Then
                    iNumberOfItems += 16384
                    info.AddValue("ParameterTotal", m_ParameterTotal, GetType(ClassParameterTotal))
                End If
            End If
            ' This is written after all the blocks so it holds their final sum. For example, if
            ' only a non-default target and a non-default Modbus block are written, it stores 2 +
            ' 16 = 18; if nothing is written, it stores 0.
            info.AddValue("ItemsThatAreDefined", iNumberOfItems)
            ' From here on, every setting is written unconditionally, whatever the blocks above
            ' contained.
            info.AddValue("TagClientItem", m_TagClientItem)
            info.AddValue("UDPClientItem", m_UDPClientItem)
            info.AddValue("IsTrendPoint", m_IsTrendPoint)
            info.AddValue("Desc", m_Desc)
            info.AddValue("Units", m_Units)
            info.AddValue("ResetValue", m_ResetValue)
            info.AddValue("Calculation", m_Calculation)
            ' Like DataType, these enum fields are stored as their numeric Integer values via the
            ' shared scratch variable.
            i = CInt(m_SourceValuesOnBadQuality)
            info.AddValue("SourceValuesOnBadQuality", i)
            i = CInt(m_DefaultValueType)
            info.AddValue("DefaultValueType", i)
            ' DefaultValue is written as the object it holds, with no conversion, unlike the typed
            ' current value above.
            info.AddValue("DefaultValue", Me.m_DefaultValue)
            info.AddValue("TimeStampOffsetHours", m_TimeStampOffsetHours)
            info.AddValue("TagForSourceOnBadQuality", m_TagForSourceOnBadQuality)
            info.AddValue("OverrideOPCQualityOnBadQuality", m_OverrideOPCQualityOnBadQuality)
            info.AddValue("Gain", m_Gain)
            info.AddValue("Offset", m_Offset)
            info.AddValue("HighRange", m_HighRange)
            info.AddValue("LowRange", m_LowRange)
            info.AddValue("ReadOnlyValue", m_ReadOnlyValue)
            info.AddValue("OutOfRange", m_OutOfRange)
            info.AddValue("Document", m_Document)
            info.AddValue("DriverInterface", m_DriverInterface)
            ' ArrayLength is written as a separate entry, independent of the length of any array
            ' value stored earlier.
            info.AddValue("ArrayLength", m_ArrayLength)
            info.AddValue("ResetTimeDelay", m_ResetTimeDelay)
            info.AddValue("TagID", m_TagID)
            info.AddValue("WriteOnlyValue", m_WriteOnlyValue)
            info.AddValue("SimulationRate", m_SimulationRate)
            i = CInt(m_SimulationType)
            info.AddValue("SimulationType", i)
            info.AddValue("LimitWrites", m_LimitWrites)
            i = CInt(m_BCMPin)
            info.AddValue("BCMPin", i)
            i = CInt(m_PinMode)
            info.AddValue("PinMode", i)

            ' KeysAndTags is flattened into a count followed by one key per element. With three
            ' entries, KeysAndTagsCount is 3, followed by KeyAndTag0, KeyAndTag1 and KeyAndTag2.
            ' When the array is Nothing, the count is 0.
            Dim l As Integer = 0
            If m_KeysAndTags IsNot Nothing Then
                l = m_KeysAndTags.Length 'This is the number of key tags
            End If
            info.AddValue("KeysAndTagsCount", l)
            Dim x As Integer
            ' With l equal to 0 the upper bound is -1, so the loop body never runs. The index in
            ' each key name keeps the keys distinct.
            For x = 0 To l - 1
                info.AddValue("KeyAndTag" & x.ToString, m_KeysAndTags(x))
            Next x

            ' The JSON structure, bitmask, Kafka and quality-statistics settings are the final
            ' entries and are written unconditionally.
            info.AddValue("JSONStructure", m_JSONStructure)
            info.AddValue("JSONStructureFromTag", m_JSONStructureFromTag)
            info.AddValue("JSONStructureTag", m_JSONStructureTag)

            info.AddValue("EnableBitmask", m_EnableBitmask)
            info.AddValue("Bitmask", m_Bitmask)
            info.AddValue("BitmaskCompress", m_BitmaskCompress)

            info.AddValue("KafkaTopic", m_KafkaTopic)

            info.AddValue("QualityStatsResetByTag", m_QualityStatsResetByTag)
            info.AddValue("QualityStatsResetTag", m_QualityStatsResetTag)

        Catch ex As Exception
            ' Logging depends on the m_LogErrors flag. When the flag is off, a failure leaves no
            ' trace and the caller still gets a partly filled info.
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassParameter: GetObjectData: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

End Class
