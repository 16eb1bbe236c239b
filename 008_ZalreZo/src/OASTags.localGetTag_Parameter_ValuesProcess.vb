' Builds the full set of configuration values for one value parameter or alarm limit of a tag. It
' returns a two-element array: the first item is "Success" or "Error", and the second is either a
' message or an Object array of numbered slots sized by ParameterTypesArray. The tag is found by
' its group-qualified name in the shared m_Tags dictionary under a lock, except for the special
' name return_defaults, which uses a newly constructed tag. An alarm limit that the tag has not
' switched on gets a fixed record of default values; otherwise the matching ClassParameter is read
' slot by slot in the same index layout. The Version argument decides whether type and enum fields
' go out as integer codes or as names, so a reader must apply the same slot order and version
' rules.
Partial Friend Class OASTags

    ''' <summary>
    ''' Parameter picks Value or one of six alarm limits, TagName and ReferenceGroup form the
    ''' dictionary key, and Version decides how type and enum slots are encoded. Every outcome
    ''' inside the body is reported as a status/payload pair rather than thrown: "Error" plus a
    ''' message, or "Success" plus the slot array.
    ''' </summary>
    Private Shared Function localGetTag_Parameter_ValuesProcess(ByVal Parameter As String, ByVal TagName As String, ByVal ReferenceGroup As String, ByVal Version As Integer) As Object()
        ' Index 0 holds the status text and index 1 the payload; both the success and error paths
        ' fill these same two slots.
        Dim result(1) As Object
        Dim FullTagName As String
        ' Set either from m_Tags or, for return_defaults, from a new instance; every later branch
        ' reads the limit flags and parameters from it.
        Dim oTag As ClassTag
        ' Assigned only inside the inner Try below; the Nothing check after that Try covers a tag
        ' property that hands back no parameter object.
        Dim oValueParameter As ClassParameter

        Try
            ' VB string equality treats Nothing as equal to "", so a missing group also gives the
            ' bare tag name. Example: group "Area1" and tag "Pump" give the key "Area1.Pump"; an
            ' empty group gives just "Pump".
            If ReferenceGroup = "" Then
                FullTagName = TagName
            Else
                FullTagName = ReferenceGroup & "." & TagName
            End If

            ' The name return_defaults skips the dictionary entirely, so the request succeeds with
            ' no entry in m_Tags; the values returned are whatever a newly constructed tag holds.
            If FullTagName = "return_defaults" Then
                oTag = New ClassTag("return_defaults", "")
            Else
                ' The lock is held only for the key test and the fetch, so both see the same
                ' dictionary contents; a Return inside SyncLock still releases the lock. The tag's
                ' own properties are read after the lock has ended.
                SyncLock m_Tags
                    If m_Tags.ContainsKey(FullTagName) Then
                        oTag = CType(m_Tags(FullTagName), ClassTag)
                    Else
                        ' A missing key becomes an error pair rather than an exception, and unlike
                        ' the unknown-parameter case below nothing is logged.
                        result(0) = "Error"
                        result(1) = "Cannot Obtain Tag Parameters, Tag does not exist"
                        Return result
                    End If
                End SyncLock
            End If

            'return the full parameters for the requested Parameter
            Dim Parameters(ParameterTypesArray.GetLength(0) - 1) As Object
            ' bTrend becomes True only when Parameter names an alarm limit whose matching Is flag
            ' is False on this tag. Value, a configured limit and any unknown name all leave it
            ' False and fall through to the parameter lookup further down.
            Dim bTrend As Boolean = False
            Select Case Parameter
                Case "HighHighAlarmLimit"
                    ' Each Is flag is tested only for its own limit name; when the flag is True,
                    ' the real limit parameter is read later instead of the defaults.
                    If Not oTag.IsHighHighAlarmLimit Then
                        bTrend = True
                    End If
                Case "HighAlarmLimit"
                    If Not oTag.IsHighAlarmLimit Then
                        bTrend = True
                    End If
                Case "LowAlarmLimit"
                    If Not oTag.IsLowAlarmLimit Then
                        bTrend = True
                    End If
                Case "LowLowAlarmLimit"
                    If Not oTag.IsLowLowAlarmLimit Then
                        bTrend = True
                    End If
                Case "DigitalAlarmLimit"
                    If Not oTag.IsDigitalAlarmLimit Then
                        bTrend = True
                    End If
                Case "ROCAlarmLimit"
                    If Not oTag.IsROCAlarmLimit Then
                        bTrend = True
                    End If
            End Select
            ' Defaults path: a limit that is not configured still yields a complete array of typed
            ' values with status Success, not an error.
            If bTrend Then
                ' Slot 0 repeats the status inside the payload, as the real-parameter path does at
                ' its slot 0.
                Parameters(0) = "Success"
                ' Slot 1 is the data type. Version 2 and above get the name ("Boolean" or
                ' "Float"), older versions the numeric code (2 or 0), matching the codes the
                ' real-parameter path uses for LogicalDiscrete and DoubleFloat.
                If Parameter = "DigitalAlarmLimit" Then
                    If Version >= 2 Then
                        Parameters(1) = "Boolean"
                    Else
                        Parameters(1) = 2
                    End If
                Else
                    If Version >= 2 Then
                        Parameters(1) = "Float"
                    Else
                        Parameters(1) = 0
                    End If
                End If
                ' Slot 2 is the default limit value: 100.0 for HighHigh and ROC, 80.0 for High,
                ' 20.0 for Low, 0.0 for LowLow and True for the digital limit.
                Select Case Parameter
                    Case "HighHighAlarmLimit"
                        Parameters(2) = 100.0
                    Case "HighAlarmLimit"
                        Parameters(2) = 80.0
                    Case "LowAlarmLimit"
                        Parameters(2) = 20.0
                    Case "LowLowAlarmLimit"
                        Parameters(2) = 0.0
                    Case "DigitalAlarmLimit"
                        Parameters(2) = True
                    Case "ROCAlarmLimit"
                        Parameters(2) = 100.0
                End Select
                ' Slot 3 is the parameter source: the name "Value" from Version 3 on, code 0 for
                ' earlier versions, mirroring the version rule applied to ParameterSource on the
                ' real path.
                If Version >= 3 Then
                    Parameters(3) = "Value"
                Else
                    Parameters(3) = 0
                End If
                ' Slots 4 through 231 use the same positions as the real-parameter path below; the
                ' trailing comments name each slot.
                Parameters(4) = "" 'OPCItem
                Parameters(5) = "" 'TagClientItem
                ' Quality defaults to True, so an unconfigured limit reports good quality.
                Parameters(6) = True 'Quality
                Parameters(7) = False 'IsTrendPoint
                Parameters(8) = "" 'Desc
                Parameters(9) = "" 'Units
                Parameters(10) = 1.0 'OPCUpdateRate
                Parameters(11) = "" 'OPCAccessPath
                Parameters(12) = False 'AlarmEnable
                Parameters(13) = 0 'AlarmPriority
                Parameters(14) = "" 'AlarmGroup
                ' Only the rate-of-change limit gets a 3600 delay by default; every other limit
                ' uses 0.
                If Parameter = "ROCAlarmLimit" Then
                    Parameters(15) = 3600 'AlarmDelayTime
                Else
                    Parameters(15) = 0 'AlarmDelayTime
                End If
                Parameters(16) = 0.0 'AlarmDeadband
                Parameters(17) = False 'ResetValue
                Parameters(18) = "" 'Calculation
                Parameters(19) = False 'TargetEnable
                Parameters(20) = "" 'TargetOPCItem
                Parameters(21) = "" 'TargetOPCAccessPath
                Parameters(22) = 1.0 'TargetOPCUpdateRate
                ' The default timestamp is the moment of the call, in UTC or local time depending
                ' on the shared TimeStampIsUTC setting, so two calls return different values in
                ' this slot.
                If TimeStampIsUTC Then
                    Parameters(23) = System.DateTime.UtcNow 'TimeStamp
                Else
                    Parameters(23) = System.DateTime.Now 'TimeStamp
                End If
                Parameters(24) = False 'EnableAlarmAck
                Parameters(25) = "" 'AlarmAckGroups
                Parameters(26) = 0.001 'TargetDeadband
                Parameters(27) = False 'LogAsEvent
                Parameters(28) = False 'TimeOnAndCountEnable
                Parameters(29) = 0 'TimeOnAndCountCurrentDayResetHour
                Parameters(30) = 0 'TimeOnAndCountCurrentDayResetMinute
                Parameters(31) = 0 'TimeOnAndCountPeriod1Minutes
                Parameters(32) = 0 'TimeOnAndCountPeriod2Minutes
                Parameters(33) = False 'SetAlarmText
                Parameters(34) = "" 'SetAlarmTextTag
                Parameters(35) = False 'ResetTimeOnAndCount
                Parameters(36) = "" 'ResetTimeOnAndCountTag
                Parameters(37) = False ' OPCEnumerated
                ' Slots 38, 70 and 159 are left as Nothing here rather than holding an empty
                ' object.
                Parameters(38) = Nothing ' OPCEnumeratedValues
                ' Slots 39 and 40 carry names ("NormalBadQuality" and "Float") from Version 3 on
                ' and code 0 before that, following the same rule as the real path.
                If Version >= 3 Then
                    Parameters(39) = "NormalBadQuality"
                Else
                    Parameters(39) = 0
                End If
                If Version >= 3 Then
                    Parameters(40) = "Float"
                Else
                    Parameters(40) = 0
                End If
                Parameters(41) = 0 'DefaultValue
                ' Slot 42 holds SetAlarmText as a name, "None" here, while slot 33 holds its
                ' Boolean form, False here.
                Parameters(42) = "None" 'SetAlarmText
                Parameters(43) = True 'KeepItemOnScan
                Parameters(44) = False 'EnableDeviceRead
                Parameters(45) = "" 'DeviceReadTag 
                Parameters(46) = "" 'UDP Client Item
                Parameters(47) = 0 'TimeStampOffsetHours
                Parameters(48) = False 'TargetWriteContinuously
                Parameters(49) = 10.0 'TargetWriteContinuouslyFrequency
                Parameters(50) = "" 'TagForSourceOnBadQuality
                Parameters(51) = True 'OverrideOPCQualityOnBadQuality
                Parameters(52) = 1.0 'Gain
                Parameters(53) = 0.0 'Offset
                Parameters(54) = False 'DailyTimeRangeDisable
                Parameters(55) = 0 'DailyTimeRangeDisableStartHour
                Parameters(56) = 0 'DailyTimeRangeDisableStartMinute
                Parameters(57) = 0 'DailyTimeRangeDisableEndHour
                Parameters(58) = 0 'DailyTimeRangeDisableEndMinute
                ' Slots 59 to 61 are the date-range disable flag and its start and end times, on
                ' the real path read from DateRangeDisable, DateRangeDisableStart and
                ' DateRangeDisableEnd.
                Parameters(59) = False 'Boolean
                Parameters(60) = System.DateTime.MinValue 'DateTime
                Parameters(61) = System.DateTime.MinValue 'DateTime
                Parameters(62) = 100.0 'HighRange
                Parameters(63) = 0.0 'LowRange
                Parameters(64) = False 'ReadOnlyValue
                Parameters(65) = False 'OPCEnableComm
                Parameters(66) = "" 'OPCEnableCommTag
                Parameters(67) = False 'AlarmEnableWithTag
                Parameters(68) = "" 'AlarmEnableTag
                Parameters(69) = False 'UseEnumeratedIndex
                Parameters(70) = Nothing 'EnumeratedIndex
                ' The out-of-range default lies past the limit's side: Double.MaxValue for
                ' HighHigh, High and ROC, Double.MinValue for Low and LowLow. DigitalAlarmLimit
                ' matches no case, so slot 71 stays Nothing for it.
                Select Case Parameter
                    Case "HighHighAlarmLimit"
                        Parameters(71) = System.Double.MaxValue 'OutOfRange
                    Case "HighAlarmLimit"
                        Parameters(71) = System.Double.MaxValue 'OutOfRange
                    Case "LowAlarmLimit"
                        Parameters(71) = System.Double.MinValue 'OutOfRange
                    Case "LowLowAlarmLimit"
                        Parameters(71) = System.Double.MinValue 'OutOfRange
                    Case "ROCAlarmLimit"
                        Parameters(71) = System.Double.MaxValue 'OutOfRange
                End Select
                Parameters(72) = "NegativeAndPositive" 'ROCAlarmType
                Parameters(73) = "" 'Digi_Alarm_Text_Append_True
                Parameters(74) = "" 'Digi_Alarm_Text_Append_False
                Parameters(75) = "" 'Document
                Parameters(76) = "" 'SetAlarmTextCalculation
                Parameters(77) = "" 'DriverInterface
                Parameters(78) = 1.0 'DriverInterfacePollingRate
                ' Enum-valued slots are sent as member names through ToString in every version,
                ' not as numbers; the real path does the same for these slots.
                Parameters(79) = ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister.ToString() 'ModbusMemoryType 
                Parameters(80) = 1 'ModbusDeviceAddress
                Parameters(81) = ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit.ToString() 'ModbusDataType
                Parameters(82) = 1 'ModbusAddress
                Parameters(83) = 0 'ModbusBitPosition
                Parameters(84) = 2 'ModbusNumberOfWordsForString
                Parameters(85) = 125 'ModbusMaxWordsPerPacket
                Parameters(86) = False 'ModbusWordSwap
                Parameters(87) = False 'ModbusByteSwap
                Parameters(88) = True 'ModbusZeroBasedAddressing
                Parameters(89) = True 'DriverInterfaceKeepItemOnScan
                Parameters(90) = False 'DriverInterfaceEnableDeviceRead
                Parameters(91) = "" 'DriverInterfaceDeviceReadTag
                Parameters(92) = False 'DriverInterfaceEnableComm
                Parameters(93) = "" 'DriverInterfaceEnableCommTag
                Parameters(94) = ClassOASProperties.ABLogixDataTypes.AUTO.ToString() 'ABLogixDataType
                Parameters(95) = "" 'ABLogixAddress
                Parameters(96) = "" 'SiemensAddress
                Parameters(97) = ClassParameterTarget.TargetDestinationTypes.OPCItem.ToString() 'TargetDestinationType
                Parameters(98) = "" 'TargetTag
                Parameters(99) = "Int16" 'SiemensDataType
                Parameters(100) = "" 'MQTTTopic
                Parameters(101) = "AtMostOnce" 'MQTTQoS
                Parameters(102) = 0 'MQTTTopicTimeout
                Parameters(103) = False 'MQTTIncludeTimeStamp
                Parameters(104) = False 'MQTTIncludeQuality
                Parameters(105) = 254 'SiemensStringLength
                Parameters(106) = "" 'TargetAzureIoTDriverInterface
                Parameters(107) = "" 'AWSIoTGatewayTopic
                Parameters(108) = 0 'AWSIoTGatewayTopicTimeout
                Parameters(109) = False 'AWSIoTGatewayIncludeTimeStamp
                Parameters(110) = False 'AWSIoTGatewayIncludeQuality
                Parameters(111) = 0 'CANBusBlockNumber
                Parameters(112) = 1 'CANBusIndex
                Parameters(113) = ClassParameterCANBusTag.CANBusBlockTypes.Binary.ToString() 'CANBusBlockType
                Parameters(114) = True 'CANBusIsIntelByteOrder
                ' Slots 115 to 117 and 118 to 120 carry the same three default values.
                Parameters(115) = "" 'TargetCANBusBlockGroup
                Parameters(116) = "Integer32Bit" 'TargetCANBusBlockType 
                Parameters(117) = 255 'TargetCANBusBlockByteLength 
                Parameters(118) = "" 'TargetCANBusBlockGroup
                Parameters(119) = "Integer32Bit" 'TargetCANBusBlockType 
                Parameters(120) = 255 'TargetCANBusBlockByteLength 
                Parameters(121) = 0 'OPCUAIdType ()
                ' Slot 122 defaults to "TableElement" here, while the real-parameter path always
                ' writes an empty string to it.
                Parameters(122) = "TableElement"
                Parameters(123) = 1 'ArrayLength
                Parameters(124) = "" 'OPCUANodeID
                Parameters(125) = "" 'OPCUANamespace
                Parameters(126) = "String" 'OPCUAIdType
                Parameters(127) = 1 'ArrayLength
                Parameters(128) = 0.0 'ResetTimeDelay
                Parameters(129) = "" 'TagID
                Parameters(130) = False 'WriteOnlyValue
                Parameters(131) = "" 'TargetMQTTDriverInterface
                Parameters(132) = "" 'TargetMQTTTopic
                Parameters(133) = ClassParameterTarget.QoSTypes.AtMostOnce.ToString() 'TargetMQTTQoS
                Parameters(134) = False 'TargetMQTTIncludeTimeStamp
                Parameters(135) = False 'TargetMQTTIncludeQuality
                Parameters(136) = 1.0 'SimulationRate 
                Parameters(137) = ClassParameter.SimulationTypes.Ramp.ToString() 'SimulationType 
                Parameters(138) = ClassParameter.MTConnectDataTypes.DataItem.ToString 'MTConnectDataType
                Parameters(139) = "" 'MTConnect_Id
                Parameters(140) = "" 'MTConnect_Name
                Parameters(141) = "" 'MTConnect_Type
                Parameters(142) = "" 'MTConnect_SubType
                Parameters(143) = "" 'MTConnect_Category
                Parameters(144) = "" 'MTConnect_Statistic
                Parameters(145) = "" 'MTConnect_Representation
                Parameters(146) = "" 'MTConnect_NativeUnits
                Parameters(147) = "" 'MTConnect_Units
                Parameters(148) = "" 'MTConnect_NativeScale
                Parameters(149) = 0 'MTConnect_SignificantDigits
                Parameters(150) = 0.0 'MTConnect_SampleRate
                Parameters(151) = "" 'MTConnect_CoordinateSystem
                Parameters(152) = False 'AlarmEnableWithTagOnFalse 
                Parameters(153) = False 'LatchEnable 
                Parameters(154) = ClassTimeOnAndCountParameter.TimeOnTypes.Minutes.ToString 'TimeOnUnits
                Parameters(155) = False 'LimitWrites
                Parameters(156) = BCMPins.GPIO5.ToString
                Parameters(157) = PinModes.Input.ToString
                Parameters(158) = 2000 'ModbusMaxBitsPerPacket
                Parameters(159) = Nothing 'JSONKeysAndTags
                Parameters(160) = "" 'JSONStructure
                Parameters(161) = False 'JSONStructureFromTag
                Parameters(162) = "" 'JSONStructureTag
                Parameters(163) = "JSON" 'OPCUAStructureConversion
                Parameters(164) = False 'OPCUARegisterNodeID
                Parameters(165) = False 'EnableBitmask
                ' Sixteen hex digits, all F, so read as hex every one of the 64 bits is set by
                ' default.
                Parameters(166) = "FFFFFFFFFFFFFFFF" 'Bitmask
                Parameters(167) = False 'BitmaskCompress
                Parameters(168) = 1 'OPCUAQueueSize
                Parameters(169) = True 'OPCUADiscardOldest
                Parameters(170) = -1.0 'OPCUASamplingInterval
                Parameters(171) = "" 'KafkaTopic
                Parameters(172) = False 'Total_Enable
                Parameters(173) = True 'Total_Active
                Parameters(174) = False 'Total_Active_By_Tag
                Parameters(175) = "" 'Total_Active_Tag
                Parameters(176) = 1 'Total_Sample_Rate
                Parameters(177) = 1 'Total_Gain
                Parameters(178) = False 'Total_Gain_By_Tag 
                Parameters(179) = "" 'Total_Gain_Tag
                Parameters(180) = 0 'Total_Initial
                Parameters(181) = False 'Total_Reset_Daily
                Parameters(182) = False 'Total_Reset_Monthly
                Parameters(183) = 0 'Total_Reset_Hour
                Parameters(184) = 0 'Total_Reset_Minute
                Parameters(185) = False 'Total_Reset_By_Tag
                Parameters(186) = "" 'Total_Reset_Tag 
                Parameters(187) = "StatusValue" 'OPCUADataChangeTrigger
                Parameters(188) = "None"  'OPCUADeadbandType
                Parameters(189) = 0 'OPCUADeadband
                Parameters(190) = False 'QualityStatsResetByTag
                Parameters(191) = "" 'QualityStatsResetTag
                Parameters(192) = "" 'SpBClientGroupID 
                Parameters(193) = "" 'SpBClientEdgeNodeID
                Parameters(194) = "" 'SpBClientDeviceID
                Parameters(195) = "" 'SpBClientMetricName
                Parameters(196) = "" 'SpBHostGroupID
                Parameters(197) = "" 'SpBHostEdgeNodeID
                Parameters(198) = "" 'SpBHostDeviceID
                Parameters(199) = "" 'SpBHostMetricName
                Parameters(200) = False 'TrimAtFirstNull
                Parameters(201) = "" 'TableName
                Parameters(202) = False 'UseTagValueForTableName
                Parameters(203) = "" 'TagForTableName
                Parameters(204) = "" 'FieldName
                Parameters(205) = ClassOASProperties.DBFieldTypes.Double.ToString() 'FieldDataType
                Parameters(206) = "" 'WhereString
                Parameters(207) = False 'UseTagValueForWhereString
                Parameters(208) = "" 'TagForWhereString
                Parameters(209) = "" 'OrderbyString 
                Parameters(210) = False 'UseTagValueForOrderByString
                Parameters(211) = "" 'TagForOrderByString
                Parameters(212) = False 'ModbusLittleEndian
                ' "_x_" in the enum member name is replaced by a space, so CPU_x_Percent is sent
                ' as "CPU Percent"; the real path applies the same replacement to its slot 213.
                Parameters(213) = ClassOASProperties.DataSourcesSystem.CPU_x_Percent.ToString.Replace("_x_", " ") 'SourceSystem
                Parameters(214) = ClassParameterSystemTag.SystemDriveTypes.DriveC.ToString() 'SystemDrive
                Parameters(215) = "" 'SNMPOid
                Parameters(216) = ClassOASProperties.SNMPValueTypes.Auto.ToString() 'SNMPWriteType
                Parameters(217) = "" 'oBIX_Href
                Parameters(218) = ClassOASProperties.oBIXTagFields.Value.ToString() 'oBIX_Field
                Parameters(219) = "out" 'oBIX_ValueChild 
                Parameters(220) = ClassOASProperties.oBIXWriteMethods.Auto.ToString() 'oBIX_WriteMethod
                Parameters(221) = "set" 'oBIX_WriteOperation
                Parameters(222) = 0 'oBIX_OverrideDuration 
                ' The UI suffix makes slots 223 and 225 hold UInteger zeros rather than Integer
                ' zeros inside the Object array.
                Parameters(223) = 0UI 'BACnet_DeviceInstance
                Parameters(224) = ClassOASProperties.BACnetObjectTypes.AnalogInput.ToString() ' BACnet_ObjectType
                Parameters(225) = 0UI 'BACnet_ObjectInstance
                Parameters(226) = ClassOASProperties.BACnetPropertyTypes.PresentValue.ToString() 'BACnet_Property
                Parameters(227) = 0 'BACnet_PropertyNumber 
                Parameters(228) = -1 'BACnet_ArrayIndex 
                Parameters(229) = 16 'BACnet_WritePriority
                Parameters(230) = False 'BACnet_UseCOV
                Parameters(231) = 0.0 'BACnet_ReleaseAfter

                ' The defaults path ends here; none of the parameter lookup below runs for an
                ' unconfigured limit.
                result(0) = "Success"
                result(1) = Parameters
                Return result
            End If

            ' The inner Try catches errors raised by the tag's property getters, so they are
            ' reported with the Parameter, tag and group in both the log line and the returned
            ' message.
            Try
                Select Case Parameter
                    ' Value never reaches the defaults path, so it always reads the tag's Value
                    ' parameter; configured alarm limits also arrive here.
                    Case "Value"
                        oValueParameter = oTag.Value
                    Case "HighHighAlarmLimit"
                        oValueParameter = oTag.HighHighAlarmLimit
                    Case "HighAlarmLimit"
                        oValueParameter = oTag.HighAlarmLimit
                    Case "LowAlarmLimit"
                        oValueParameter = oTag.LowAlarmLimit
                    Case "LowLowAlarmLimit"
                        oValueParameter = oTag.LowLowAlarmLimit
                    Case "DigitalAlarmLimit"
                        oValueParameter = oTag.DigitalAlarmLimit
                    Case "ROCAlarmLimit"
                        oValueParameter = oTag.ROCAlarmLimit
                    ' Any other Parameter text is logged when error logging is on and returned as
                    ' an error before any slot is filled.
                    Case Else
                        If OASLogs.m_LogErrors Then OASLogs.LogError("GetTag_Parameter_Values: Other Value Parameter: " & Parameter & " TagName: " & TagName & " ReferenceGroup: " & ReferenceGroup)

                        result(0) = "Error"
                        result(1) = "Cannot Obtain Tag Parameters, Parameter does not exist"

                        Return result

                End Select
            Catch ex As Exception
                ' The exception message goes into both the log line and the returned text. Logging
                ' happens only when OASLogs.m_LogErrors is set; the error pair is returned either
                ' way.
                If OASLogs.m_LogErrors Then OASLogs.LogError("GetTag_Parameter_Values: Parameter: " & Parameter & " TagName: " & TagName & " ReferenceGroup: " & ReferenceGroup & " Exception: " & ex.Message)

                result(0) = "Error"
                result(1) = "Cannot Obtain Tag Parameters" & vbCrLf & "Exception: " & ex.Message

                Return result
            End Try

            ' A tag property can return Nothing for a parameter that is not set up. That case gets
            ' the same message as an unknown name but no log entry.
            If oValueParameter Is Nothing Then
                'Parameter not found 

                result(0) = "Error"
                result(1) = "Cannot Obtain Tag Parameters, Parameter does not exist"

                Return result
            End If

            'return the full parameters for the requested Value Parameter
            Dim DataType As Integer
            Dim DataTypeText As String = ""

            ' Maps the internal type to a wire code and name, for example DoubleFloat gives 0 and
            ' "Float", LogicalDiscrete 2 and "Boolean", JSON 19 and "JSON". A type not listed
            ' leaves DataType at 0 and DataTypeText empty.
            Select Case oValueParameter.DataType
                Case ClassOASProperties.DataTypeTypes.DoubleFloat
                    DataType = 0
                    DataTypeText = "Float"
                Case ClassOASProperties.DataTypeTypes.IntegerNumber
                    DataType = 1
                    DataTypeText = "Integer"
                Case ClassOASProperties.DataTypeTypes.LogicalDiscrete
                    DataType = 2
                    DataTypeText = "Boolean"
                Case ClassOASProperties.DataTypeTypes.TextString
                    DataType = 3
                    DataTypeText = "String"
                Case ClassOASProperties.DataTypeTypes.ArrayDouble
                    DataType = 4
                    DataTypeText = "ArrayDouble"
                Case ClassOASProperties.DataTypeTypes.ArrayInteger
                    DataType = 5
                    DataTypeText = "ArrayInteger"
                Case ClassOASProperties.DataTypeTypes.ArrayString
                    DataType = 6
                    DataTypeText = "ArrayString"
                Case ClassOASProperties.DataTypeTypes.ArraySingle
                    DataType = 7
                    DataTypeText = "ArraySingle"
                Case ClassOASProperties.DataTypeTypes.ArrayByte
                    DataType = 8
                    DataTypeText = "ArrayByte"
                Case ClassOASProperties.DataTypeTypes.ArrayBool
                    DataType = 9
                    DataTypeText = "ArrayBool"
                Case ClassOASProperties.DataTypeTypes.ObjectType
                    DataType = 10
                    DataTypeText = "ObjectType"
                Case ClassOASProperties.DataTypeTypes.SingleFloat
                    DataType = 11
                    DataTypeText = "Single"
                Case ClassOASProperties.DataTypeTypes.UIntegerNumber
                    DataType = 12
                    DataTypeText = "UInteger"
                Case ClassOASProperties.DataTypeTypes.SByteInteger
                    DataType = 13
                    DataTypeText = "SByte"
                Case ClassOASProperties.DataTypeTypes.ByteInteger
                    DataType = 14
                    DataTypeText = "Byte"
                Case ClassOASProperties.DataTypeTypes.ShortInteger
                    DataType = 15
                    DataTypeText = "Short"
                Case ClassOASProperties.DataTypeTypes.UShortInteger
                    DataType = 16
                    DataTypeText = "UShort"
                Case ClassOASProperties.DataTypeTypes.LongInteger
                    DataType = 17
                    DataTypeText = "Long"
                Case ClassOASProperties.DataTypeTypes.ULongInteger
                    DataType = 18
                    DataTypeText = "ULong"
                Case ClassOASProperties.DataTypeTypes.JSON
                    DataType = 19
                    DataTypeText = "JSON"
            End Select

            Parameters(0) = "Success"
            ' Version 2 and above get the type name, Version 1 the code; a SingleFloat parameter,
            ' for example, yields "Single" or 11.
            If Version >= 2 Then
                Parameters(1) = DataTypeText 'DataType
            Else
                Parameters(1) = DataType 'DataType
            End If
            ' Slot 2 is the value object exactly as the parameter holds it, with no conversion to
            ' the reported data type.
            Parameters(2) = oValueParameter.Value 'Value
            ' From Version 3 on the source is sent as its enum member name; earlier versions get
            ' its underlying number, converted implicitly by assigning it to the Integer DataType.
            If Version >= 3 Then
                Parameters(3) = oValueParameter.ParameterSource.ToString
            Else
                DataType = oValueParameter.ParameterSource
                Parameters(3) = DataType
            End If

            ' From here each slot is copied from the parameter object in the same order as the
            ' defaults path. These getters run outside the inner Try, so an exception here goes to
            ' the outer Catch and its generic message.
            Parameters(4) = oValueParameter.OPCItem 'OPCItem
            Parameters(5) = oValueParameter.TagClientItem 'TagClientItem
            Parameters(6) = oValueParameter.Quality 'Quality
            Parameters(7) = oValueParameter.IsTrendPoint 'IsTrendPoint
            Parameters(8) = oValueParameter.Desc 'Desc
            Parameters(9) = oValueParameter.Units 'Units
            Parameters(10) = oValueParameter.OPCUpdateRate 'OPCUpdateRate
            Parameters(11) = oValueParameter.OPCAccessPath 'OPCAccessPath
            Parameters(12) = oValueParameter.AlarmEnable 'AlarmEnable
            Parameters(13) = oValueParameter.AlarmPriority 'AlarmPriority
            Parameters(14) = oValueParameter.AlarmGroup 'AlarmGroup
            Parameters(15) = oValueParameter.AlarmDelayTime 'AlarmDelayTime
            Parameters(16) = oValueParameter.AlarmDeadband 'AlarmDeadband
            Parameters(17) = oValueParameter.ResetValue 'ResetValue
            Parameters(18) = oValueParameter.Calculation 'Calculation
            Parameters(19) = oValueParameter.TargetEnable 'TargetEnable
            Parameters(20) = oValueParameter.TargetOPCItem 'TargetOPCItem
            Parameters(21) = oValueParameter.TargetOPCAccessPath 'TargetOPCAccessPath
            Parameters(22) = oValueParameter.TargetOPCUpdateRate 'TargetOPCUpdateRate
            Parameters(23) = oValueParameter.TimeStamp 'TimeStamp
            Parameters(24) = oValueParameter.EnableAlarmAck 'EnableAlarmAck
            Parameters(25) = oValueParameter.AlarmAckGroups 'AlarmAckGroups
            Parameters(26) = oValueParameter.TargetDeadband 'TargetDeadband
            Parameters(27) = oValueParameter.LogAsEvent 'LogAsEvent
            Parameters(28) = oValueParameter.TimeOnAndCountEnable 'TimeOnAndCountEnable
            Parameters(29) = oValueParameter.TimeOnAndCountCurrentDayResetHour 'TimeOnAndCountCurrentDayResetHour
            Parameters(30) = oValueParameter.TimeOnAndCountCurrentDayResetMinute 'TimeOnAndCountCurrentDayResetMinute
            Parameters(31) = oValueParameter.TimeOnAndCountPeriod1Minutes 'TimeOnAndCountPeriod1Minutes
            Parameters(32) = oValueParameter.TimeOnAndCountPeriod2Minutes 'TimeOnAndCountPeriod2Minutes
            ' Slot 33 reduces SetAlarmText to a Boolean, and CBool of an enum is True for any
            ' nonzero underlying value; slot 42 below sends the same property as its member name.
            Parameters(33) = CBool(oValueParameter.SetAlarmText) 'SetAlarmText 
            Parameters(34) = oValueParameter.SetAlarmTextTag 'SetAlarmTextTag 
            Parameters(35) = oValueParameter.ResetTimeOnAndCount 'ResetTimeOnAndCount 
            Parameters(36) = oValueParameter.ResetTimeOnAndCountTag 'ResetTimeOnAndCountTag 
            Parameters(37) = oValueParameter.OPCEnumerated 'OPCEnumerated 
            Parameters(38) = oValueParameter.OPCEnumeratedValues 'OPCEnumeratedValues 
            ' Same version rule as slot 3: the member name from Version 3 on, the underlying
            ' integer before that.
            If Version >= 3 Then
                Parameters(39) = oValueParameter.SourceValuesOnBadQuality.ToString
            Else
                DataType = oValueParameter.SourceValuesOnBadQuality
                Parameters(39) = DataType
            End If
            ' Before Version 3 the default-value type uses a different numbering from slot 1:
            ' SingleFloat is 1 here but 11 there, and LogicalDiscrete is 10 here but 2 there. Only
            ' the 13 scalar types listed get a code of their own in this mapping.
            If Version >= 3 Then
                Parameters(40) = oValueParameter.DefaultValueType.ToString
            Else
                Select Case oValueParameter.DefaultValueType
                    Case ClassOASProperties.DataTypeTypes.DoubleFloat
                        DataType = 0
                    Case ClassOASProperties.DataTypeTypes.SingleFloat
                        DataType = 1
                    Case ClassOASProperties.DataTypeTypes.SByteInteger
                        DataType = 2
                    Case ClassOASProperties.DataTypeTypes.ByteInteger
                        DataType = 3
                    Case ClassOASProperties.DataTypeTypes.ShortInteger
                        DataType = 4
                    Case ClassOASProperties.DataTypeTypes.UShortInteger
                        DataType = 5
                    Case ClassOASProperties.DataTypeTypes.IntegerNumber
                        DataType = 6
                    Case ClassOASProperties.DataTypeTypes.UIntegerNumber
                        DataType = 7
                    Case ClassOASProperties.DataTypeTypes.LongInteger
                        DataType = 8
                    Case ClassOASProperties.DataTypeTypes.ULongInteger
                        DataType = 9
                    Case ClassOASProperties.DataTypeTypes.LogicalDiscrete
                        DataType = 10
                    Case ClassOASProperties.DataTypeTypes.TextString
                        DataType = 11
                    Case ClassOASProperties.DataTypeTypes.ObjectType
                        DataType = 12
                End Select

                Parameters(40) = DataType
            End If
            ' Slot 41 carries the default value as an Object without conversion.
            Parameters(41) = oValueParameter.DefaultValue 'DefailtValue as object
            Parameters(42) = oValueParameter.SetAlarmText.ToString 'SetAlarmText
            ' Fills the slot whose default on the other path is labelled KeepItemOnScan,
            ' defaulting to True there.
            Parameters(43) = oValueParameter.KeepOPCItemOnScan 'KeepOPCItemOnSCan
            Parameters(44) = oValueParameter.EnableDeviceRead 'EnableDeviceRead
            Parameters(45) = oValueParameter.DeviceReadTag 'DeviceReadTag 
            Parameters(46) = oValueParameter.UDPClientItem 'UDPClientItm on server side
            Parameters(47) = oValueParameter.TimeStampOffsetHours 'TimeStampOffsetHours
            Parameters(48) = oValueParameter.TargetWriteContinuously 'TargetWriteContinuously
            Parameters(49) = oValueParameter.TargetWriteContinuouslyFrequency 'TargetWriteContinuouslyFrequency
            Parameters(50) = oValueParameter.TagForSourceOnBadQuality 'TagForSourceOnBadQuality
            Parameters(51) = oValueParameter.OverrideOPCQualityOnBadQuality 'OverrideOPCQualityOnBadQuality
            Parameters(52) = oValueParameter.Gain 'Gain
            Parameters(53) = oValueParameter.Offset 'Offset
            Parameters(54) = oValueParameter.DailyTimeRangeDisable 'DailyTimeRangeDisable
            Parameters(55) = oValueParameter.DailyTimeRangeDisableStartHour 'DailyTimeRangeDisableStartHour
            Parameters(56) = oValueParameter.DailyTimeRangeDisableStartMinute 'DailyTimeRangeDisableStartMinute
            Parameters(57) = oValueParameter.DailyTimeRangeDisableEndHour 'DailyTimeRangeDisableEndHour
            Parameters(58) = oValueParameter.DailyTimeRangeDisableEndMinute 'DailyTimeRangeDisableEndMinute
            Parameters(59) = oValueParameter.DateRangeDisable 'DateRangeDisable
            Parameters(60) = oValueParameter.DateRangeDisableStart 'DateRangeDisableStart
            Parameters(61) = oValueParameter.DateRangeDisableEnd 'DateRangeDisableEnd
            Parameters(62) = oValueParameter.HighRange 'HighRange
            Parameters(63) = oValueParameter.LowRange 'LowRange
            Parameters(64) = oValueParameter.ReadOnlyValue 'ReadOnlyValue
            Parameters(65) = oValueParameter.OPCEnableComm 'OPCEnableComm
            Parameters(66) = oValueParameter.OPCEnableCommTag 'OPCEnableCommTag
            Parameters(67) = oValueParameter.AlarmEnableWithTag 'AlarmEnableWithTag
            Parameters(68) = oValueParameter.AlarmEnableTag 'AlarmEnableTag
            Parameters(69) = oValueParameter.UseEnumeratedIndex 'UseEnumeratedIndex
            Parameters(70) = oValueParameter.EnumeratedIndex 'EnumeratedIndex
            ' On this path slot 71 comes straight from the parameter, whatever its limit kind,
            ' including the digital limit that the defaults path leaves as Nothing.
            Parameters(71) = oValueParameter.OutOfRange 'OutOfRange
            Parameters(72) = oValueParameter.ROCAlarmType.ToString 'ROCAlarmType
            Parameters(73) = oValueParameter.DigitalAlarmTextAppendTrue 'DigitalAlarmTextAppendTrue
            Parameters(74) = oValueParameter.DigitalAlarmTextAppendFalse 'DigitalAlarmTextAppendFalse
            Parameters(75) = oValueParameter.Document 'Document
            Parameters(76) = oValueParameter.SetAlarmTextCalculation 'SetAlarmTextCalculation
            Parameters(77) = oValueParameter.DriverInterface 'DriverInterface
            Parameters(78) = oValueParameter.DriverInterfacePollingRate 'DriverInterfacePollingRate
            ' Modbus memory and data types go out as enum member names, matching the defaults
            ' path's HoldingRegister and SignedInteger16Bit strings.
            Parameters(79) = oValueParameter.ModbusMemoryType.ToString 'ModbusMemoryType
            Parameters(80) = oValueParameter.ModbusDeviceAddress 'ModbusDeviceAddress
            Parameters(81) = oValueParameter.ModbusDataType.ToString 'ModbusDataType
            Parameters(82) = oValueParameter.ModbusAddress 'ModbusAddress
            Parameters(83) = oValueParameter.ModbusBitPosition 'ModbusBitPosition
            Parameters(84) = oValueParameter.ModbusNumberOfWordsForString 'ModbusNumberOfWordsForString
            Parameters(85) = oValueParameter.ModbusMaxWordsPerPacket 'ModbusMaxWordsPerPacket
            Parameters(86) = oValueParameter.ModbusWordSwap 'ModbusWordSwap
            Parameters(87) = oValueParameter.ModbusByteSwap 'ModbusByteSwap
            Parameters(88) = oValueParameter.ModbusZeroBasedAddressing 'ModbusZeroBasedAddressing
            Parameters(89) = oValueParameter.DriverInterfaceKeepItemOnScan 'DriverInterfaceKeepItemOnScan
            Parameters(90) = oValueParameter.DriverInterfaceEnableDeviceRead 'DriverInterfaceEnableDeviceRead
            Parameters(91) = oValueParameter.DriverInterfaceDeviceReadTag 'DriverInterfaceDeviceReadTag
            Parameters(92) = oValueParameter.DriverInterfaceEnableComm 'DriverInterfaceEnableComm
            Parameters(93) = oValueParameter.DriverInterfaceEnableCommTag 'DriverInterfaceEnableCommTag
            Parameters(94) = oValueParameter.ABLogixDataType.ToString 'ABLogixDataType
            Parameters(95) = oValueParameter.ABLogixAddress 'ABLogixAddress
            Parameters(96) = oValueParameter.SiemensAddress 'SiemensAddress
            Parameters(97) = oValueParameter.TargetDestinationType.ToString 'TargetDestinationType
            Parameters(98) = oValueParameter.TargetTag 'TargetTag
            ' Removes the first 16 characters of the enum member name before sending it, so this
            ' slot holds only what follows that fixed-length prefix. A member name shorter than 16
            ' characters would throw ArgumentOutOfRangeException and end in the outer Catch.
            Parameters(99) = oValueParameter.SiemensDataType.ToString.Remove(0, 16) 'SiemensDataType
            Parameters(100) = oValueParameter.MQTTTopic 'MQTTTopic
            Parameters(101) = oValueParameter.MQTTQoS.ToString 'MQTTQoS 
            Parameters(102) = oValueParameter.MQTTTopicTimeout 'MQTTTopicTimeout 
            Parameters(103) = oValueParameter.MQTTIncludeTimeStamp 'MQTTIncludeTimeStamp 
            Parameters(104) = oValueParameter.MQTTIncludeQuality 'MQTTIncludeQuality 
            Parameters(105) = oValueParameter.SiemensStringLength 'SiemensStringLength 
            Parameters(106) = oValueParameter.TargetAzureIoTDriverInterface 'TargetAzureIoTDriverInterface
            Parameters(107) = oValueParameter.AWSIoTGatewayTopic ' AWSIoTGatewayTopic
            Parameters(108) = oValueParameter.AWSIoTGatewayTopicTimeout 'AWSIoTGatewayTopicTimeout
            Parameters(109) = oValueParameter.AWSIoTGatewayIncludeTimeStamp 'AWSIoTGatewayIncludeTimeStamp
            Parameters(110) = oValueParameter.AWSIoTGatewayIncludeQuality ' AWSIoTGatewayIncludeQuality
            Parameters(111) = oValueParameter.CANBusBlockNumber ' CANBusBlockNumber
            Parameters(112) = oValueParameter.CANBusIndex 'CANBusIndex
            Parameters(113) = oValueParameter.CANBusBlockType.ToString 'CANBusBlockType
            ' Slots 114 to 123 are constants here rather than tag data: byte order False, target
            ' CAN fields blank with length 255, OPC UA id type 0, element empty and array length
            ' 1. Some differ from the defaults path, such as slot 114 (True there) and slot 116
            ' ("Integer32Bit" there).
            Parameters(114) = False 'CANBusIsIntelByteOrder 
            Parameters(115) = "" 'TargetCANBusBlockGroup
            Parameters(116) = "" 'TargetCANBusBlockType 
            Parameters(117) = 255 'TargetCANBusBlockByteLength 
            Parameters(118) = "" 'TargetCANBusBlockGroup
            Parameters(119) = "" 'TargetCANBusBlockType 
            Parameters(120) = 255 'TargetCANBusBlockByteLength 
            Parameters(121) = 0 'OPCUAIdType
            Parameters(122) = "" 'OPCUAElement 
            Parameters(123) = 1 'ArrayLength as Integer
            Parameters(124) = oValueParameter.OPCUANodeID 'OPCUANodeID
            Parameters(125) = oValueParameter.OPCUANamespace 'OPCUANamespace
            ' The OPC UA id type is sent as one of four names; an id type outside these cases
            ' leaves slot 126 as Nothing.
            Select Case oValueParameter.OPCUAIdType
                Case ClassParameterOPCUATag.IdTypes.IdTypeGuid
                    Parameters(126) = "Guid"
                Case ClassParameterOPCUATag.IdTypes.IdTypeNumeric
                    Parameters(126) = "Numeric"
                Case ClassParameterOPCUATag.IdTypes.IdTypeOpaque
                    Parameters(126) = "Opaque"
                Case ClassParameterOPCUATag.IdTypes.IdTypeString
                    Parameters(126) = "String"
            End Select

            ' Slot 127 is the parameter's own array length, while slot 123 above is always 1.
            Parameters(127) = oValueParameter.ArrayLength 'ArrayLength
            Parameters(128) = oValueParameter.ResetTimeDelay 'ResetTimeDelay 
            Parameters(129) = oValueParameter.TagID 'TagID 
            Parameters(130) = oValueParameter.WriteOnlyValue 'WriteOnlyValue 
            Parameters(131) = oValueParameter.TargetMQTTDriverInterface 'TargetMQTTDriverInterface
            Parameters(132) = oValueParameter.TargetMQTTTopic 'TargetMQTTTopic 
            Parameters(133) = oValueParameter.TargetMQTTQoS.ToString 'TargetMQTTQoS 
            Parameters(134) = oValueParameter.TargetMQTTIncludeTimeStamp 'TargetMQTTIncludeTimeStamp 
            Parameters(135) = oValueParameter.TargetMQTTIncludeQuality 'TargetMQTTIncludeQuality 
            Parameters(136) = oValueParameter.SimulationRate 'SimulationRate 
            Parameters(137) = oValueParameter.SimulationType.ToString 'SimulationType 
            Parameters(138) = oValueParameter.MTConnectDataType.ToString 'MTConnectDataType
            Parameters(139) = oValueParameter.MTConnect_Id 'MTConnect_Id
            Parameters(140) = oValueParameter.MTConnect_Name 'MTConnect_Name
            Parameters(141) = oValueParameter.MTConnect_Type 'MTConnect_Type
            Parameters(142) = oValueParameter.MTConnect_SubType 'MTConnect_SubType
            Parameters(143) = oValueParameter.MTConnect_Category 'MTConnect_Category
            Parameters(144) = oValueParameter.MTConnect_Statistic 'MTConnect_Statistic
            Parameters(145) = oValueParameter.MTConnect_Representation 'MTConnect_Representation
            Parameters(146) = oValueParameter.MTConnect_NativeUnits 'MTConnect_NativeUnits
            Parameters(147) = oValueParameter.MTConnect_Units 'MTConnect_Units
            Parameters(148) = oValueParameter.MTConnect_NativeScale 'MTConnect_NativeScale
            Parameters(149) = oValueParameter.MTConnect_SignificantDigits 'MTConnect_SignificantDigits
            Parameters(150) = oValueParameter.MTConnect_SampleRate 'MTConnect_SampleRate
            Parameters(151) = oValueParameter.MTConnect_CoordinateSystem 'MTConnect_CoordinateSystem
            Parameters(152) = oValueParameter.AlarmEnableWithTagOnFalse 'AlarmEnableWithTagOnFalse 
            Parameters(153) = oValueParameter.LatchEnable 'LatchEnable 
            Parameters(154) = oValueParameter.TimeOnUnits.ToString 'TimeOnUnits
            Parameters(155) = oValueParameter.LimitWrites 'LimitWrites
            Parameters(156) = oValueParameter.BCMPin.ToString 'BCMPin
            Parameters(157) = oValueParameter.PinMode.ToString 'PinMode 
            Parameters(158) = oValueParameter.ModbusMaxBitsPerPacket 'ModbusMaxBitsPerPacket
            Parameters(159) = oValueParameter.KeysAndTags 'KeysAndTags
            Parameters(160) = oValueParameter.JSONStructure 'JSONStructure
            Parameters(161) = oValueParameter.JSONStructureFromTag
            Parameters(162) = oValueParameter.JSONStructureTag
            ' Only JSON and None are mapped; any other conversion type leaves slot 163 as Nothing.
            Select Case oValueParameter.OPCUAStructureConversion
                Case ClassParameterOPCUATag.StructureConversionTypes.JSON
                    Parameters(163) = "JSON"
                Case ClassParameterOPCUATag.StructureConversionTypes.None
                    Parameters(163) = "None"
            End Select

            Parameters(164) = oValueParameter.OPCUARegisterNodeID
            Parameters(165) = oValueParameter.EnableBitmask
            Parameters(166) = oValueParameter.Bitmask
            Parameters(167) = oValueParameter.BitmaskCompress
            Parameters(168) = oValueParameter.OPCUAQueueSize
            Parameters(169) = oValueParameter.OPCUADiscardOldest
            Parameters(170) = oValueParameter.OPCUASamplingInterval
            Parameters(171) = oValueParameter.KafkaTopic 'KafkaTopic
            Parameters(172) = oValueParameter.Total_Enable 'Total_Enable
            Parameters(173) = oValueParameter.Total_Active 'Total_Active
            Parameters(174) = oValueParameter.Total_Active_By_Tag 'Total_Active_By_Tag
            Parameters(175) = oValueParameter.Total_Active_Tag 'Total_Active_Tag
            Parameters(176) = oValueParameter.Total_Sample_Rate 'Total_Sample_Rate
            Parameters(177) = oValueParameter.Total_Gain 'Total_Gain
            Parameters(178) = oValueParameter.Total_Gain_By_Tag 'Total_Gain_By_Tag
            Parameters(179) = oValueParameter.Total_Gain_Tag 'Total_Gain_Tag
            Parameters(180) = oValueParameter.Total_Initial 'Total_Initial
            Parameters(181) = oValueParameter.Total_Reset_Daily 'Total_Reset_Daily
            Parameters(182) = oValueParameter.Total_Reset_Monthly 'Total_Reset_Monthly
            Parameters(183) = oValueParameter.Total_Reset_Hour 'Total_Reset_Hour
            Parameters(184) = oValueParameter.Total_Reset_Minute 'Total_Reset_Minute
            Parameters(185) = oValueParameter.Total_Reset_By_Tag 'Total_Reset_By_Tag
            Parameters(186) = oValueParameter.Total_Reset_Tag 'Total_Reset_Tag
            ' Trigger and deadband types go out as enum member names, matching the defaults path's
            ' "StatusValue" and "None".
            Parameters(187) = oValueParameter.OPCUADataChangeTrigger.ToString
            Parameters(188) = oValueParameter.OPCUADeadbandType.ToString
            Parameters(189) = oValueParameter.OPCUADeadband
            Parameters(190) = oValueParameter.QualityStatsResetByTag
            Parameters(191) = oValueParameter.QualityStatsResetTag
            Parameters(192) = oValueParameter.SpBClientGroupID
            Parameters(193) = oValueParameter.SpBClientEdgeNodeID
            Parameters(194) = oValueParameter.SpBClientDeviceID
            Parameters(195) = oValueParameter.SpBClientMetricName
            Parameters(196) = oValueParameter.SpBHostGroupID
            Parameters(197) = oValueParameter.SpBHostEdgeNodeID
            Parameters(198) = oValueParameter.SpBHostDeviceID
            Parameters(199) = oValueParameter.SpBHostMetricName
            Parameters(200) = oValueParameter.TrimAtFirstNull
            Parameters(201) = oValueParameter.TableName
            Parameters(202) = oValueParameter.UseTagValueForTableName
            Parameters(203) = oValueParameter.TagForTableName
            Parameters(204) = oValueParameter.FieldName
            Parameters(205) = oValueParameter.FieldDataType.ToString
            Parameters(206) = oValueParameter.WhereString
            Parameters(207) = oValueParameter.UseTagValueForWhereString
            Parameters(208) = oValueParameter.TagForWhereString
            Parameters(209) = oValueParameter.OrderByString
            Parameters(210) = oValueParameter.UseTagValueForOrderByString
            Parameters(211) = oValueParameter.TagForOrderByString
            Parameters(212) = oValueParameter.ModbusLittleEndian
            ' The same "_x_" to space replacement as the defaults path, so both paths send the
            ' system source in one format.
            Parameters(213) = oValueParameter.ParameterSourceSystem.ToString.Replace("_x_", " ")
            Parameters(214) = oValueParameter.SystemDrive.ToString
            Parameters(215) = oValueParameter.SNMPOid
            Parameters(216) = oValueParameter.SNMPWriteType.ToString
            Parameters(217) = oValueParameter.oBIX_Href 'oBIX_Href
            Parameters(218) = oValueParameter.oBIX_Field.ToString() 'oBIX_Field
            Parameters(219) = oValueParameter.oBIX_ValueChild 'oBIX_ValueChild 
            Parameters(220) = oValueParameter.oBIX_WriteMethod.ToString() 'oBIX_WriteMethod
            Parameters(221) = oValueParameter.oBIX_WriteOperation 'oBIX_WriteOperation
            Parameters(222) = oValueParameter.oBIX_OverrideDuration 'oBIX_OverrideDuration 
            ' BACnet instance numbers are copied in whatever type the parameter exposes; the
            ' defaults path uses UInteger zeros for these slots.
            Parameters(223) = oValueParameter.BACnet_DeviceInstance 'BACnet_DeviceInstance
            Parameters(224) = oValueParameter.BACnet_ObjectType.ToString() 'BACnet_ObjectType
            Parameters(225) = oValueParameter.BACnet_ObjectInstance 'BACnet_ObjectInstance
            Parameters(226) = oValueParameter.BACnet_Property.ToString 'BACnet_Property
            Parameters(227) = oValueParameter.BACnet_PropertyNumber 'BACnet_PropertyNumber 
            Parameters(228) = oValueParameter.BACnet_ArrayIndex 'BACnet_ArrayIndex 
            Parameters(229) = oValueParameter.BACnet_WritePriority 'BACnet_WritePriority
            Parameters(230) = oValueParameter.BACnet_UseCOV 'BACnet_UseCOV
            Parameters(231) = oValueParameter.BACnet_ReleaseAfter 'BACnet_ReleaseAfter

            ' Success is set only after every slot is filled, so an exception partway through
            ' never leaves a half-filled success; the outer Catch overwrites both slots.
            result(0) = "Success"
            result(1) = Parameters

        Catch ex As Exception
            ' Any exception the inner Try does not cover, such as a failing getter while filling
            ' slots or an index past the end of Parameters, is logged with its message if logging
            ' is on. It is then reported with fixed text that leaves out the details.
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: localGetTag_Parameter_Values: Main Exception: " & ex.Message)

            result(0) = "Error"
            result(1) = "Error obtaining parameter values"

        End Try

        ' Reached after the normal fill and after the outer Catch; every early Return above leaves
        ' before this line.
        Return result

    End Function

End Class
