' Rebuilds a ClassParameter from serialized data by reading a stored version number and then only
' the fields that each version range wrote. Every field gets a default first, so anything an older
' layout lacks, or anything skipped after an exception, still holds a defined value. Older layouts
' are converted as they load. Numeric data-type and source codes are remapped, and flat OPC,
' target, alarm and time-on settings become sub-objects only when they differ from their defaults.
' Newer layouts use a bit-flag integer to say which sub-objects were stored. Derived state is then
' computed from the loaded fields: tag names, group names, quality, gain/offset and bitmask flags,
' calculation and JSON setup, and the shared TagID index, with InitDates last.
Imports System.Globalization
Imports System.Runtime.Serialization

Partial Friend Class ClassParameter

    ''' <summary>
    ''' Serialization constructor: it assigns defaults to the fields first, then reads named entries
    ''' from info inside version gates. SerializationInfo looks entries up by name, so the order of
    ''' reads below does not have to match the order in which they were written.
    ''' </summary>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)

        m_SystemErrorSimulation01 = False
        m_SystemErrorBitWrite = False

        ' An empty array rather than Nothing, so a tag path with no period ends up with zero group
        ' names and callers can still enumerate m_GroupNames.
        m_GroupNames = New String() {}

        m_LastNVQTSet = False

        isValueParam = False
        isHighHighParam = False
        isHighParam = False
        isLowParam = False
        isLowLowParam = False
        isDigitalParam = False
        isROCParam = False

        m_Gain = 1.0
        m_Offset = 0

        m_UseGainOffset = False
        m_PreviousGainOffsetUpdate = False

        m_EnableBitmask = False
        m_BitmaskCompress = False
        ' Sixteen hex digits matching the UInt64.MaxValue default on the next line; both stay this
        ' way unless a version 55 or later Value parameter supplies its own mask.
        m_Bitmask = "FFFFFFFFFFFFFFFF"
        m_BitmaskAsUInt64 = UInt64.MaxValue
        ' Remains False until a stored mask string has been parsed successfully further down.
        m_BitmaskAsUInt64IsValid = False
        m_UseBitmask = False
        m_PreviousBitmaskUpdate = False

        m_HighRange = 100
        m_LowRange = 0
        m_LimitWrites = False

        ' Double.MaxValue is the default here; LowAlarmLimit and LowLowAlarmLimit parameters flip
        ' it to Double.MinValue at the end if it is still unchanged.
        m_OutOfRange = Double.MaxValue

        m_ReadOnlyValue = False
        m_WriteOnlyValue = False

        m_Quality = True
        m_ActualQuality = True
        m_QualityPostedAsGood = False
        m_OPCQuality = 0

        m_LastAlarmTimeStampAsString = "?"
        m_LastTimeStampAsString = "?"

        m_PreviousSimTime = Date.Now.AddYears(1)
        m_PreviousSimType = SimulationTypes.Ramp
        m_PreviousSimRate = 1
        m_SimRandomReady = False

        m_AlarmActive = False
        m_AlarmAcknowledged = False
        m_UseTimeRemainingFromAlarm = False
        m_TimeRemainingFromAlarm = 0

        m_ArrayLength = 1

        m_UDIType = ""

        m_DriverInterface = ""

        m_SimulationType = SimulationTypes.Ramp
        m_SimulationRate = 1

        m_KafkaTopic = ""

        m_DriverInterfaceFailure = False

        m_QualityStatsResetTag = ""

        m_TableNameToUse = ""
        m_LastTableNameToUse = ""
        m_WhereStringToUse = ""
        m_LastWhereStringToUse = ""
        m_OrderByStringToUse = ""
        m_LastOrderByStringToUse = ""
        m_TagClientItem = ""
        m_UDPClientItem = ""

        m_Desc = ""
        AlarmTextToUse = ""
        m_Units = ""

        m_Document = ""
        m_TagID = ""

        m_BCMPin = BCMPins.GPIO5
        m_PinMode = PinModes.Input

        m_TagClientFailure = False

        m_TrimAtFirstNull = False

        m_ResetValue = False
        m_ResetTimeDelay = 0
        m_Calculation = ""
        m_PreviousDateTimeValue = -1

        m_LastSimTime = Date.Now.AddYears(-1)

        m_JSONStructure = ""
        m_JSONStructureTag = ""
        m_JSONStructureToUse = ""
        m_JSONStructureChanged = False
        m_TimeStampOffsetHours = 0

        m_SourceValuesOnBadQuality = ValuesOnBadQualityTypes.NormalBadQuality
        m_DefaultValueType = DataTypeTypes.DoubleFloat
        m_DefaultValue = 0

        m_TagForSourceOnBadQuality = ""
        m_LastTagForSourceOnBadQualityValueSet = False

        m_OverrideOPCQualityOnBadQuality = True

        m_JSON_Set = False

        m_Quality_BadReadCount = 0
        m_Quality_GoodReadCount = 0
        m_Quality_BadWriteCount = 0
        m_Quality_GoodWriteCount = 0
        m_Quality_BadCount = 0
        m_Quality_GoodCount = 0
        m_Quality_BadTime = 0.0
        m_Quality_GoodTime = 0.0
        m_Quality_SetOnce = False

        m_QualityValueNeedsPosting = False
        m_QualityTrackTime = False

        EnableOPCComm = True
        EnableDriverInterfaceComm = True

        m_LastQualityFromSourceForMOVBADQUALITY = False

        LastInt64ForBitWriteReady = False
        LastUInt64ForBitWriteReady = False

        m_ValueSetFromRetainFile = False

        m_OPCClientUpdatedOnce = False

        m_TargetParameterChanged = True
        m_LastOPCQualityForTarget = 0

        ' Both delegates are bound before the Try, so they exist even when reading the stream
        ' fails part way through.
        m_DelUpdateWriteQuality = AddressOf UpdateWriteQuality
        m_DelUpdateValueDriverDisabled = AddressOf UpdateValueDriverDisabled

        Try

            ' GetInt32 throws when the named entry is absent; that lands in the outer Catch, and
            ' the object keeps only the defaults set above.
            Dim myVersionNumber As Integer = info.GetInt32("ParameterVersionNumber")

            If myVersionNumber >= 60 Then

                Dim driveType As Integer = info.GetInt32("SystemDrive")
                ' With the Integer used directly as the condition, any nonzero drive type counts
                ' as True and creates the system-tag sub-object; zero leaves it unset.
                If driveType Then
                    m_ParameterSystemTag = New ClassParameterSystemTag(driveType)
                End If

            End If

            If myVersionNumber >= 61 Then

                Dim SNMPOid As String = info.GetString("SNMPOid")
                Dim SNMPWriteType As Integer = info.GetInt32("SNMPWriteType")
                ' An SNMP sub-object is created when either the OID is non-empty or the write type
                ' is nonzero; otherwise m_ParameterSNMPTag is left as it was.
                If SNMPOid <> "" OrElse SNMPWriteType Then
                    m_ParameterSNMPTag = New ClassParameterSNMPTag(SNMPOid, SNMPWriteType)
                End If

            End If

            If myVersionNumber >= 62 Then

                ' All six oBIX entries are read unconditionally for version 62 and later, and the
                ' built object is kept only when its IsDefault check is False.
                Dim myNewoBIXTag As New ClassParameteroBIXTag(info.GetString("oBIX_Href"), info.GetInt32("oBIX_Field"),
                                            info.GetString("oBIX_ValueChild"), info.GetInt32("oBIX_WriteMethod"),
                                            info.GetString("oBIX_WriteOperation"), info.GetInt32("oBIX_OverrideDuration"))

                If Not myNewoBIXTag.IsDefault Then
                    m_ParameteroBIXTag = myNewoBIXTag
                End If

            End If

            If myVersionNumber >= 1 Then

                ' Versions 12 and later store the current DataTypeTypes number; older files store
                ' a small code from 0 to 10 that the Else branch maps.
                Dim myDataType As Integer = info.GetInt32("DataType")

                'Version 12 replaced MyDataType from DataType with the number
                '   but include the old one in here anyways.
                If myVersionNumber >= 12 Then

                    m_DataType = myDataType

                    ' Each data type reads its value from its own named entry; a type that has no
                    ' Case here leaves m_Value untouched.
                    Try
                        Select Case m_DataType
                            Case DataTypeTypes.ArrayBool
                                m_Value = info.GetValue("ArrayBoolValue", GetType(Boolean()))
                            Case DataTypeTypes.ArrayByte
                                m_Value = info.GetValue("ArrayByteValue", GetType(Byte()))
                            Case DataTypeTypes.ArrayDouble
                                m_Value = info.GetValue("ArrayDoubleValue", GetType(Double()))
                            Case DataTypeTypes.ArrayInteger
                                m_Value = info.GetValue("ArrayIntegerValue", GetType(Integer()))
                            Case DataTypeTypes.ArraySingle
                                m_Value = info.GetValue("ArraySingleValue", GetType(Single()))
                            Case DataTypeTypes.ArrayString
                                m_Value = info.GetValue("ArrayStringValue", GetType(String()))
                            Case DataTypeTypes.ByteInteger
                                m_Value = info.GetByte("ByteIntegerValue")
                            Case DataTypeTypes.DoubleFloat
                                m_Value = info.GetDouble("DoubleFloatValue")
                            Case DataTypeTypes.IntegerNumber
                                m_Value = info.GetInt32("IntegerNumberValue")
                            Case DataTypeTypes.LogicalDiscrete
                                m_Value = info.GetBoolean("LogicalDiscreteValue")
                            Case DataTypeTypes.LongInteger
                                m_Value = info.GetInt64("LongIntegerValue")
                            Case DataTypeTypes.ObjectType
                                m_Value = info.GetValue("ObjectTypeValue", GetType(Object))
                            Case DataTypeTypes.SByteInteger
                                m_Value = info.GetSByte("SByteIntegerValue")
                            Case DataTypeTypes.ShortInteger
                                m_Value = info.GetInt16("ShortIntegerValue")
                            Case DataTypeTypes.SingleFloat
                                m_Value = info.GetSingle("SingleFloatValue")
                            Case DataTypeTypes.TextString
                                m_Value = info.GetString("TextStringValue")
                            Case DataTypeTypes.JSON
                                m_Value = info.GetString("JSONValue")
                            Case DataTypeTypes.UIntegerNumber
                                m_Value = info.GetUInt32("UIntegerNumberValue")
                            Case DataTypeTypes.ULongInteger
                                m_Value = info.GetUInt64("ULongIntegerValue")
                            Case DataTypeTypes.UShortInteger
                                m_Value = info.GetUInt16("UShortIntegerValue")
                        End Select
                    Catch ex As Exception
                        'If something goes wrong, just set value to nothing.  Then load from database.
                        m_Value = Nothing
                    End Try
                Else

                    ' Codes outside 0 to 10 match no Case and leave m_DataType unchanged.
                    Select Case myDataType
                        Case 0
                            m_DataType = DataTypeTypes.DoubleFloat
                        Case 1
                            m_DataType = DataTypeTypes.IntegerNumber
                        Case 2
                            m_DataType = DataTypeTypes.LogicalDiscrete
                        Case 3
                            m_DataType = DataTypeTypes.TextString
                        Case 4
                            m_DataType = DataTypeTypes.ArrayDouble
                        Case 5
                            m_DataType = DataTypeTypes.ArrayInteger
                        Case 6
                            m_DataType = DataTypeTypes.ArrayString
                        Case 7
                            m_DataType = DataTypeTypes.ArraySingle
                        Case 8
                            m_DataType = DataTypeTypes.ArrayByte
                        Case 9
                            m_DataType = DataTypeTypes.ArrayBool
                        Case 10
                            m_DataType = DataTypeTypes.ObjectType
                    End Select
                    ' Only the four scalar types had a stored value in these old layouts; array
                    ' and object types loaded from them keep m_Value unset.
                    Select Case m_DataType
                        Case DataTypeTypes.DoubleFloat
                            m_Value = info.GetDouble("FloatValue")
                        Case DataTypeTypes.IntegerNumber
                            m_Value = info.GetInt32("IntValue")
                        Case DataTypeTypes.LogicalDiscrete
                            m_Value = info.GetBoolean("BoolValue")
                        Case DataTypeTypes.TextString
                            m_Value = info.GetString("StringValue")
                    End Select

                End If

                ' m_ValueToUse starts equal to the loaded value; for array types both fields refer
                ' to the same array object.
                m_ValueToUse = m_Value

                ' The numeric source is always read, but for version 32 and later it is replaced
                ' by the name-based lookup below; the variable myDataType is reused to hold it.
                myDataType = info.GetInt32("ParameterSource")

                If myVersionNumber >= 32 Then
                    Dim parameterSourceAsString = info.GetString("ParameterSourceAsString")
                    Select Case parameterSourceAsString
                        Case "Value"
                            m_ParameterSource = ParameterSourceType.Value
                        Case "Modbus"
                            m_ParameterSource = ParameterSourceType.Modbus
                        Case "MTConnect"
                            m_ParameterSource = ParameterSourceType.MTConnect
                        Case "BACnet"
                            m_ParameterSource = ParameterSourceType.BACnet
                        Case "ABLogix"
                            m_ParameterSource = ParameterSourceType.ABLogix
                        Case "ABSmart"
                            m_ParameterSource = ParameterSourceType.ABSmart
                        Case "SNMP"
                            m_ParameterSource = ParameterSourceType.SNMP
                        Case "ABClassic"
                            m_ParameterSource = ParameterSourceType.ABClassic
                        Case "Siemens"
                            m_ParameterSource = ParameterSourceType.Siemens
                        Case "Database"
                            m_ParameterSource = ParameterSourceType.Database
                        Case "MQTT"
                            m_ParameterSource = ParameterSourceType.MQTT
                        Case "SparkplugB"
                            m_ParameterSource = ParameterSourceType.SparkplugB
                        Case "Kafka"
                            m_ParameterSource = ParameterSourceType.Kafka
                        Case "AWSIoTGateway"
                            m_ParameterSource = ParameterSourceType.AWSIoTGateway
                        Case "CANBus"
                            m_ParameterSource = ParameterSourceType.CANBus
                        Case "OPCUA"
                            m_ParameterSource = ParameterSourceType.OPCUA
                        Case "OPCItem"
                            m_ParameterSource = ParameterSourceType.OPCItem
                        Case "Tag"
                            m_ParameterSource = ParameterSourceType.Tag
                        Case "Calc"
                            m_ParameterSource = ParameterSourceType.Calc
                        Case "JSON"
                            m_ParameterSource = ParameterSourceType.JSON
                        Case "Year"
                            m_ParameterSource = ParameterSourceType.Year
                        Case "Month"
                            m_ParameterSource = ParameterSourceType.Month
                        Case "Day"
                            m_ParameterSource = ParameterSourceType.Day
                        Case "Hour"
                            m_ParameterSource = ParameterSourceType.Hour
                        Case "Minute"
                            m_ParameterSource = ParameterSourceType.Minute
                        Case "Second"
                            m_ParameterSource = ParameterSourceType.Second
                        Case "SecondsToday"
                            m_ParameterSource = ParameterSourceType.SecondsToday
                        Case "Weekday"
                            m_ParameterSource = ParameterSourceType.Weekday
                        Case "WeekdayName"
                            m_ParameterSource = ParameterSourceType.WeekdayName
                        Case "DateTimeString"
                            m_ParameterSource = ParameterSourceType.DateTimeString
                        Case "UTCYear"
                            m_ParameterSource = ParameterSourceType.UTCYear
                        Case "UTCMonth"
                            m_ParameterSource = ParameterSourceType.UTCMonth
                        Case "UTCDay"
                            m_ParameterSource = ParameterSourceType.UTCDay
                        Case "UTCHour"
                            m_ParameterSource = ParameterSourceType.UTCHour
                        Case "UTCMinute"
                            m_ParameterSource = ParameterSourceType.UTCMinute
                        Case "UTCSecond"
                            m_ParameterSource = ParameterSourceType.UTCSecond
                        Case "UTCSecondsToday"
                            m_ParameterSource = ParameterSourceType.UTCSecondsToday
                        Case "UTCWeekday"
                            m_ParameterSource = ParameterSourceType.UTCWeekday
                        Case "UTCWeekdayName"
                            m_ParameterSource = ParameterSourceType.UTCWeekdayName
                        Case "UTCDateTimeString"
                            m_ParameterSource = ParameterSourceType.UTCDateTimeString
                        Case "UDPClientTag"
                            m_ParameterSource = ParameterSourceType.UDPClientTag
                        Case "FileBinary"
                            m_ParameterSource = ParameterSourceType.FileBinary
                        Case "FileText"
                            m_ParameterSource = ParameterSourceType.FileText
                        Case "FileXML"
                            m_ParameterSource = ParameterSourceType.FileXML
                        Case "UDI"
                            m_ParameterSource = ParameterSourceType.UDI
                        Case "Simulation"
                            m_ParameterSource = ParameterSourceType.Simulation
                        Case "AzureIoT"
                            m_ParameterSource = ParameterSourceType.AzureIoT
                        Case "GPIO"
                            m_ParameterSource = ParameterSourceType.GPIO
                        Case Else
                            Try
                                ' Names without an explicit Case go through Enum.Parse, which also
                                ' accepts a numeric string; a name it cannot match throws, and the
                                ' source is left unchanged.
                                m_ParameterSource = CInt([Enum].Parse(GetType(ParameterSourceType), parameterSourceAsString))
                            Catch
                                'do nothing - leave as default type.
                            End Try
                    End Select

                Else
                    ' These steps shift old numeric source codes past members inserted in later
                    ' versions, and they are applied cumulatively in order. For example, code 1
                    ' from version 27 becomes 2, 4, 5, 6, 7, 8 and finally 12, while code 0 never
                    ' moves.
                    If myVersionNumber < 28 Then
                        If myDataType >= 1 Then myDataType += 1
                    End If
                    If myVersionNumber < 31 Then
                        If myDataType >= 2 Then myDataType += 2
                    End If
                    If myVersionNumber < 33 Then
                        If myDataType >= 4 Then myDataType += 1 'now increased because of Date
                    End If
                    If myVersionNumber < 35 Then
                        If myDataType >= 5 Then myDataType += 1 'now increased because of GPIO 
                    End If
                    If myVersionNumber < 36 Then
                        If myDataType >= 6 Then myDataType += 1 'now increased because of UTCSeconds 
                    End If
                    If myVersionNumber < 37 Then
                        If myDataType >= 7 Then myDataType += 1 'now increased because of UTCSecondsToday 
                    End If
                    If myVersionNumber < 38 Then
                        If myDataType >= 8 Then myDataType += 4 '+4 because of UDPClient & FileBinary, FileText, FileXML
                    End If
                    m_ParameterSource = myDataType
                End If

                'for VB6 compatibility for OPC items - set default values...cannot have an OPC item source also enumerated value - there are two separate sources.
                'If I add additional ParameterSources, I have to add them below also to set the quality correctly
                If m_ParameterSource = ParameterSourceType.Value Or
                    m_ParameterSource = ParameterSourceType.FileBinary Or
                    m_ParameterSource = ParameterSourceType.FileText Or
                    m_ParameterSource = ParameterSourceType.FileXML Then
                    ' Value and file sources start with good quality and the quality code paired
                    ' with it; every other source starts bad until its driver reports.
                    m_Quality = True
                    m_ActualQuality = True
                    m_OPCQuality = &HC0S
                Else
                    m_Quality = False
                    m_ActualQuality = False
                    m_OPCQuality = &H0S
                End If

                m_TagClientItem = info.GetString("TagClientItem")

                If myVersionNumber < 2 Then
                    Dim keepTagName = info.GetString("FullTagPath")
                    ' Version 1 files used a pipe as the separator, so each pipe becomes a period
                    ' here.
                    m_FullTagPath = keepTagName.Replace("|", ".")
                Else
                    m_FullTagPath = info.GetString("FullTagPath")
                End If

                'here in case an | sneaks into the tagname.
                If m_FullTagPath.StartsWith(".") Then
                    ' Only a single leading period is stripped; a path such as "..a" keeps one.
                    m_FullTagPath = m_FullTagPath.Remove(0, 1)
                End If

                'm_ShortTagName used to combine full tag name with temp tag name when displaying additional temp tags.
                m_ShortTagName = m_FullTagPath
                Dim myLastPeriod As Integer = m_FullTagPath.LastIndexOf(".")
                ' The test needs a period beyond the first character: "Area.Tank.Level" gives
                ' LastIndexOf 9, and removing 10 characters leaves "Level". A path with no period
                ' gives -1 and is left whole.
                If myLastPeriod > 0 Then
                    m_ShortTagName = m_ShortTagName.Remove(0, myLastPeriod + 1)
                End If

                'm_GroupNames will be an array of all the groupnames, so if the tagpath is "abc.def.ghi.jkl"
                '   then the group names are abc, abc.def, abc.def.ghi

                Dim myGroupsSplit As String() = m_FullTagPath.Split(".", StringSplitOptions.None)
                If myGroupsSplit.Length > 1 Then
                    ' For a path split into n parts, there are n - 1 group names. For example,
                    ' "a.b" gives one group, "a"; the final part is the tag name itself and is
                    ' never a group.
                    ReDim m_GroupNames(myGroupsSplit.Length - 2)

                    For gcount As Integer = 0 To myGroupsSplit.Length - 2
                        Dim tempTagString As String = ""

                        For ncount As Integer = 0 To gcount
                            If ncount > 0 Then
                                tempTagString &= "."
                            End If

                            tempTagString &= myGroupsSplit(ncount)
                        Next

                        m_GroupNames(gcount) = tempTagString
                    Next
                End If

                m_ParameterType = info.GetString("ParameterType")
                ' Only the "Value" parameter type sets this flag here. The other is...Param flags
                ' keep their False defaults, and bitmask parsing and ParameterTotal loading below
                ' depend on this flag.
                isValueParam = (m_ParameterType = "Value")

                ' For example, "Plant.Tank1" with type "Value" gives "Plant.Tank1.Value".
                m_FullTagPathWithParameter = m_FullTagPath & "." & m_ParameterType

                m_IsTrendPoint = info.GetBoolean("IsTrendPoint")

                m_Desc = info.GetString("Desc")
                ' GetString can return Nothing for a stored null, in which case AlarmTextToUse
                ' keeps its empty default.
                If m_Desc IsNot Nothing Then
                    AlarmTextToUse = m_Desc

                    If RemoveCRLFFromAlarms Then
                        ' CR and LF are replaced separately, so a CRLF pair becomes two spaces.
                        AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                    End If
                End If
                m_Units = info.GetString("Units")

            End If

            If myVersionNumber >= 3 Then
                m_ResetValue = info.GetBoolean("ResetValue")
            End If

            'for VB6 compatibility
            If m_ParameterSource = ParameterSourceType.Value Or
                    m_ParameterSource = ParameterSourceType.FileBinary Or
                    m_ParameterSource = ParameterSourceType.FileText Or
                    m_ParameterSource = ParameterSourceType.FileXML Then

                m_Quality = True
                m_ActualQuality = True
                m_OPCQuality = &HC0S
            Else
                m_Quality = False
                m_ActualQuality = False
                m_OPCQuality = &H0S
            End If

            If myVersionNumber >= 4 Then
                m_Calculation = info.GetString("Calculation")
                ' Calculation setup runs only for a Calc source with non-empty text. Fields read
                ' further down, such as m_ArrayLength, m_TagID and m_Gain, still hold their
                ' defaults when SetupCalc runs.
                If m_Calculation <> "" And m_ParameterSource = ParameterSourceType.Calc Then
                    CheckIfAVGCalc()
                    CheckIfMOVSUMCalc()
                    SetupCalc(False)
                End If
            End If

            If myVersionNumber >= 14 Then
                ' The stored integers are assigned straight into enum fields with no range check,
                ' so an unknown number is kept as-is.
                Dim paramTypeAsInt As Integer = info.GetInt32("SourceValuesOnBadQuality")
                m_SourceValuesOnBadQuality = paramTypeAsInt
                paramTypeAsInt = info.GetInt32("DefaultValueType")
                m_DefaultValueType = paramTypeAsInt
                m_DefaultValue = info.GetValue("DefaultValue", GetType(Object))

            End If

            ' Declared outside the version-17 block so that later sections can test its bits; for
            ' older files it stays 0, and every flag test reads as False.
            Dim itemsThatAreDefined As Integer

            If myVersionNumber >= 17 Then

                itemsThatAreDefined = info.GetInt32("ItemsThatAreDefined")

                ' Bit flags for stored sub-objects: 1 OPC item, 2 target and 4 alarm here, and
                ' later 8, 16, 32 and further powers of two up to 524288 for the other
                ' sub-objects.
                If (itemsThatAreDefined And 1) Then
                    m_ParameterOPCItem = info.GetValue("ParameterOPCItem", GetType(ClassParameterOPCItem))
                    'for VB6 compatibility
                    If m_ParameterOPCItem.m_OPCEnableComm Then
                        EnableOPCComm = False
                    End If
                End If

                If (itemsThatAreDefined And 2) Then
                    m_ParameterTarget = info.GetValue("ParameterTarget", GetType(ClassParameterTarget))
                End If

                If (itemsThatAreDefined And 4) Then
                    m_ParameterAlarm = info.GetValue("ParameterAlarm", GetType(ClassParameterAlarm))
                End If

            Else
                Dim myOPCItem1 As String
                Dim myOPCAccessPath1 As String
                Dim myOPCUpdateRate1 As Double
                Dim myOPCEnumerated As Boolean
                Dim myOPCEnumeratedValues() As String = Nothing
                Dim keepOPCItemOnScan As Boolean

                'OPC Item
                myOPCItem1 = info.GetString("OPCItem")
                myOPCAccessPath1 = info.GetString("OPCAccessPath")
                myOPCUpdateRate1 = info.GetDouble("OPCUpdateRate")
                ' Update rates above 200000 are clamped to 200000 before use or comparison.
                If myOPCUpdateRate1 > 200000.0 Then myOPCUpdateRate1 = 200000.0

                If myVersionNumber >= 13 Then
                    myOPCEnumerated = info.GetBoolean("OPCEnumerated")
                    Try
                        myOPCEnumeratedValues = info.GetValue("OPCEnumeratedValues", GetType(String()))
                    Catch
                        myOPCEnumeratedValues = Nothing
                    End Try
                End If

                If myVersionNumber >= 16 Then
                    keepOPCItemOnScan = info.GetBoolean("KeepOPCItemOnScan")
                Else
                    keepOPCItemOnScan = True
                End If

                ' An OPC item is created only when some setting differs from the defaults: empty
                ' item and path, a rate of 1, not enumerated, no values, and kept on scan. For
                ' example, a rate of 1000 alone is enough to create one.
                If myOPCItem1 <> "" Or myOPCAccessPath1 <> "" Or
                    myOPCUpdateRate1 <> 1 Or
                    myOPCEnumerated Or
                    myOPCEnumeratedValues IsNot Nothing Or
                    keepOPCItemOnScan = False Then

                    m_ParameterOPCItem = New ClassParameterOPCItem(myOPCItem1,
                                                                   myOPCAccessPath1,
                                                                   myOPCUpdateRate1,
                                                                   myOPCEnumerated,
                                                                   myOPCEnumeratedValues,
                                                                   keepOPCItemOnScan, False, "", False, "", False, Nothing)


                End If

                ' These defaults match the values tested below, so a version 4 file with nothing
                ' stored creates no target.
                Dim myTargetEnable As Boolean = False
                Dim myTargetOPCItem As String = ""
                Dim myTargetOPCAccessPath As String = ""
                Dim myTargetOPCUpdateRate As Double = 1.0
                Dim myTargetDeadband As Double = 0.001

                'target info
                If myVersionNumber >= 5 Then
                    myTargetEnable = info.GetBoolean("TargetEnable")
                    myTargetOPCItem = info.GetString("TargetOPCItem")
                    myTargetOPCAccessPath = info.GetString("TargetOPCAccessPath")
                    myTargetOPCUpdateRate = info.GetDouble("TargetOPCUpdateRate")
                    If myTargetOPCUpdateRate > 200000.0 Then myTargetOPCUpdateRate = 200000.0
                End If

                If myVersionNumber >= 7 Then
                    myTargetDeadband = info.GetDouble("TargetDeadband")
                End If

                If myTargetEnable Or
                    myTargetOPCItem <> "" Or
                    myTargetOPCAccessPath <> "" Or
                    myTargetOPCUpdateRate <> 1.0 Or
                    myTargetDeadband <> 0.001 Then

                    m_ParameterTarget = New ClassParameterTarget(myTargetEnable,
                                                                 myTargetOPCItem,
                                                                 myTargetOPCAccessPath,
                                                                 myTargetOPCUpdateRate,
                                                                 myTargetDeadband, False, 10, ClassParameterTarget.TargetDestinationTypes.OPCItem, "", "", "", "",
                                                                ClassParameterTarget.QoSTypes.AtMostOnce, False, False)
                End If
                'end taget info

                'new alarm info
                Dim AlarmEnable As Boolean
                Dim AlarmPriority As Integer
                Dim AlarmGroup As String
                Dim AlarmDelayTime As Integer
                Dim AlarmDeadband As Double
                Dim AlarmEnableAck As Boolean = False
                Dim AlarmAckGroups As String = ""
                Dim AlarmOccurrence As Boolean = False
                Dim setAlarmTextAsInt As Integer = 0
                Dim AlarmTextTag As String = ""
                ' These five alarm entries are read for every pre-17 version with no version gate,
                ' so a stream without them throws into the outer Catch.
                AlarmEnable = info.GetBoolean("AlarmEnable")
                AlarmPriority = info.GetInt32("AlarmPriority")
                AlarmGroup = info.GetString("AlarmGroup")
                AlarmDelayTime = info.GetInt32("AlarmDelayTime")
                AlarmDeadband = info.GetDouble("AlarmDeadband")

                If myVersionNumber >= 6 Then
                    AlarmEnableAck = info.GetBoolean("EnableAlarmAck")
                    AlarmAckGroups = info.GetString("AlarmAckGroups")
                End If

                If myVersionNumber >= 8 Then
                    AlarmOccurrence = info.GetBoolean("LogAsEvent")
                End If

                If myVersionNumber >= 10 Then
                    ' Versions 10 to 14 stored this setting as a Boolean, which maps True to 2 and
                    ' False to 0; version 15 and later store the integer directly.
                    If myVersionNumber >= 15 Then
                        setAlarmTextAsInt = info.GetInt32("SetAlarmText")
                    Else
                        If info.GetBoolean("SetAlarmText") Then
                            setAlarmTextAsInt = 2
                        Else
                            setAlarmTextAsInt = 0
                        End If
                    End If
                    AlarmTextTag = info.GetString("SetAlarmTextTag")
                End If


                ' An alarm sub-object is built only when at least one stored alarm setting is
                ' non-default; the remaining constructor arguments are fixed initial values.
                If AlarmEnable Or
                   AlarmPriority <> 0 Or
                   AlarmGroup <> "" Or
                   AlarmDelayTime <> 0 Or
                   AlarmDeadband <> 0 Or
                   AlarmEnableAck Or
                   AlarmAckGroups <> "" Or
                   AlarmOccurrence Or
                   setAlarmTextAsInt <> 0 Or
                   AlarmTextTag <> "" Then

                    m_ParameterAlarm = New ClassParameterAlarm(AlarmEnable, AlarmOccurrence, AlarmPriority,
                                                               AlarmGroup, AlarmDelayTime, AlarmDeadband,
                                                               AlarmEnableAck, AlarmAckGroups, AlarmTextTag, setAlarmTextAsInt,
                                                               False, 0, 0, 0, 0, False, Date.MinValue, Date.MinValue, False, "", 0, "", "", "", False, False)

                End If

            End If

            If myVersionNumber >= 18 Then
                ' OldTagFileLoaded is a module-level flag, and every parameter loaded overwrites
                ' it, so it reflects the most recently deserialized parameter.
                ModuleCommon.OldTagFileLoaded = False
                If itemsThatAreDefined And 8 Then
                    m_ParameterTimeOnAndCount = info.GetValue("ParameterTimeOnAndCount", GetType(ClassParameterTimeOnAndCount))
                End If

            Else
                ModuleCommon.OldTagFileLoaded = True
                Dim ResetTimeOnAndCountTag = ""
                Dim TimeOnAndCountEnable As Boolean
                Dim TimeOnAndCountHour As Integer
                Dim TimeOnAndCountMinute As Integer
                Dim TimeOnAndCountPeriod1Minutes As Integer
                Dim TimeOnAndCountPeriod2Minutes As Integer
                Dim ResetTimeOnAndCountByTag As Boolean

                'time on and count values
                If myVersionNumber >= 9 Then
                    TimeOnAndCountEnable = info.GetBoolean("TimeOnAndCountEnable")
                    TimeOnAndCountHour = info.GetInt32("TimeOnAndCountCurrentDayResetHour")
                    TimeOnAndCountMinute = info.GetInt32("TimeOnAndCountCurrentDayResetMinute")
                    TimeOnAndCountPeriod1Minutes = info.GetInt32("TimeOnAndCountPeriod1Minutes")
                    TimeOnAndCountPeriod2Minutes = info.GetInt32("TimeOnAndCountPeriod2Minutes")
                End If

                If myVersionNumber >= 11 Then
                    ResetTimeOnAndCountByTag = info.GetBoolean("ResetTimeOnAndCount")
                    ResetTimeOnAndCountTag = info.GetString("ResetTimeOnAndCountTag")
                End If

                'if any of these are different, create new param.
                If TimeOnAndCountEnable Or
                    TimeOnAndCountHour <> 0 Or
                    TimeOnAndCountMinute <> 0 Or
                    TimeOnAndCountPeriod1Minutes <> 0 Or
                    TimeOnAndCountPeriod2Minutes <> 0 Or
                    ResetTimeOnAndCountByTag Or ResetTimeOnAndCountTag <> "" Then

                    m_ParameterTimeOnAndCount = New ClassParameterTimeOnAndCount(ResetTimeOnAndCountByTag, ResetTimeOnAndCountTag, TimeOnAndCountEnable,
                                                TimeOnAndCountHour, TimeOnAndCountMinute, TimeOnAndCountPeriod1Minutes, TimeOnAndCountPeriod2Minutes, ClassParameterTimeOnAndCount.TimeOnTypes.Minutes)
                End If

            End If

            If myVersionNumber >= 19 Then
                m_UDPClientItem = info.GetString("UDPClientItem")
            End If
            If myVersionNumber >= 20 Then
                m_TimeStampOffsetHours = info.GetInt32("TimeStampOffsetHours")
            End If
            If myVersionNumber >= 21 Then
                m_TagForSourceOnBadQuality = info.GetString("TagForSourceOnBadQuality")
            End If

            If myVersionNumber >= 22 Then
                m_OverrideOPCQualityOnBadQuality = info.GetBoolean("OverrideOPCQualityOnBadQuality")
            End If

            If myVersionNumber >= 23 Then
                m_Gain = info.GetDouble("Gain")
                m_Offset = info.GetDouble("Offset")
                ' AndAlso binds more loosely than And, so the identity check (gain 1, offset 0) is
                ' evaluated first and the four source conditions are evaluated only when it fails.
                If (m_Gain <> 1.0 Or m_Offset <> 0) AndAlso
                    m_ParameterSource > 0 And m_ParameterSource <> ParameterSourceType.FileBinary And
                    m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML Then

                    'Only DoubleFloat, IntegerNumber, LongInteger, ObjectType, ShortInteger, UIntegerNumber, ULongInteger, UShortInteger, SByteInteger, and SingleFloat can be used 
                    Select Case m_DataType
                        ' For example, gain 2 on a DoubleFloat source with a positive source
                        ' number sets m_UseGainOffset; the same gain on a TextString or any array
                        ' type leaves it False.
                        Case DataTypeTypes.DoubleFloat,
                                DataTypeTypes.IntegerNumber,
                                DataTypeTypes.LongInteger,
                                DataTypeTypes.ObjectType,
                                DataTypeTypes.SByteInteger,
                                DataTypeTypes.ShortInteger,
                                DataTypeTypes.SingleFloat,
                                DataTypeTypes.UIntegerNumber,
                                DataTypeTypes.ULongInteger,
                                DataTypeTypes.UShortInteger
                            m_UseGainOffset = True
                    End Select
                End If
            End If

            If myVersionNumber >= 24 Then
                m_HighRange = info.GetDouble("HighRange")
                m_LowRange = info.GetDouble("LowRange")
                m_ReadOnlyValue = info.GetBoolean("ReadOnlyValue")
            End If

            If myVersionNumber >= 25 Then
                m_OutOfRange = info.GetDouble("OutOfRange")
            End If

            If myVersionNumber >= 26 Then
                If itemsThatAreDefined And 16 Then
                    m_ParameterModbusTag = info.GetValue("ParameterModbusTag", GetType(ClassParameterModbusTag))
                End If
            End If

            If myVersionNumber >= 27 Then
                m_Document = info.GetString("Document")
            End If

            If myVersionNumber >= 29 Then
                m_DriverInterface = info.GetString("DriverInterface")
            End If

            If myVersionNumber >= 31 Then
                If itemsThatAreDefined And 32 Then
                    m_ParameterABLogixTag = info.GetValue("ParameterABLogixTag", GetType(ClassParameterABLogixTag))
                End If
            End If

            If myVersionNumber >= 30 Then
                If itemsThatAreDefined And 64 Then
                    m_ParameterDriverInterfaceTag = info.GetValue("ParameterDriverInterfaceTag", GetType(ClassParameterDriverInterfaceTag))
                    ' As with the OPC item, a set m_EnableComm on the stored tag turns
                    ' EnableDriverInterfaceComm off.
                    If m_ParameterDriverInterfaceTag.m_EnableComm Then
                        EnableDriverInterfaceComm = False
                    End If
                End If
            End If

            If myVersionNumber >= 33 Then
                If itemsThatAreDefined And 128 Then
                    m_ParameterSiemensTag = info.GetValue("ParameterSiemensTag", GetType(ClassParameterSiemensTag))
                End If
            End If

            If myVersionNumber >= 35 Then
                If itemsThatAreDefined And 256 Then
                    m_ParameterMQTTTag = info.GetValue("ParameterMQTTTag", GetType(ClassParameterMQTTTag))
                End If
            End If

            If myVersionNumber >= 36 Then
                If itemsThatAreDefined And 512 Then
                    m_ParameterAWSIoTGatewayTag = info.GetValue("ParameterAWSIoTGatewayTag", GetType(ClassParameterAWSIoTGatewayTag))
                End If
            End If

            If myVersionNumber >= 37 Then
                If itemsThatAreDefined And 1024 Then
                    m_ParameterCANBusTag = info.GetValue("ParameterCANBusTag", GetType(ClassParameterCANBusTag))

                    ' Only a CANBus-sourced parameter whose tag has block number 1 is reset, to a
                    ' False value with good quality; other blocks keep what was loaded.
                    If m_ParameterSource = ParameterSourceType.CANBus AndAlso m_ParameterCANBusTag.m_BlockNumber = 1 Then
                        'the first block starts with a 0.  All subsequent blocks are setup as a value.  If 0, then the quality is bad, so in the creation
                        'of these parameters from old tag files, I'm setting the value to false/bad quality.  This will then update the target value in
                        'the linking sub.
                        m_Value = False
                        m_ValueToUse = False
                        m_Quality = True
                        m_ActualQuality = True
                        m_OPCQuality = &HC0S
                    End If
                End If
            End If

            If myVersionNumber >= 39 Then
                If itemsThatAreDefined And 4096 Then
                    m_ParameterOPCUATag = info.GetValue("ParameterOPCUATag", GetType(ClassParameterOPCUATag))
                End If
            End If

            If myVersionNumber >= 63 Then
                If itemsThatAreDefined And 524288 Then
                    m_ParameterBACnetTag = info.GetValue("ParameterBACnetTag", GetType(ClassParameterBACnetTag))
                End If
            End If

            ' The gates are not in strictly ascending order (31 before 30, 63 before 40); each one
            ' stands alone, so the order has no effect on the result.
            If myVersionNumber >= 40 Then
                m_ArrayLength = info.GetInt32("ArrayLength")
            End If

            If myVersionNumber >= 41 Then
                m_ResetTimeDelay = info.GetDouble("ResetTimeDelay")
            End If

            If myVersionNumber >= 42 Then
                m_TagID = info.GetString("TagID")

                If m_TagID <> "" Then
                    ' The shared map from TagID to the set of tag paths is locked because
                    ' parameters may be loaded concurrently. One TagID can collect several paths,
                    ' and each path is stored only once.
                    SyncLock OASTags.m_TagIDs
                        Dim myTagIDs As Dictionary(Of String, Object)

                        If OASTags.m_TagIDs.ContainsKey(m_TagID) Then
                            myTagIDs = OASTags.m_TagIDs(m_TagID)
                        Else
                            myTagIDs = New Dictionary(Of String, Object)
                            OASTags.m_TagIDs.Add(m_TagID, myTagIDs)
                        End If

                        If Not myTagIDs.ContainsKey(m_FullTagPath) Then
                            myTagIDs.Add(m_FullTagPath, m_FullTagPath)
                        End If
                    End SyncLock
                End If
            End If

            If myVersionNumber >= 44 Then
                m_WriteOnlyValue = info.GetBoolean("WriteOnlyValue")

                ' Write-only sets only m_Quality to False; m_ActualQuality and m_OPCQuality keep
                ' the values chosen above.
                If m_WriteOnlyValue Then
                    m_Quality = False
                End If
            End If

            If myVersionNumber >= 46 Then
                m_SimulationRate = info.GetDouble("SimulationRate")

                Dim paramTypeAsInt As Integer = info.GetInt32("SimulationType")
                m_SimulationType = paramTypeAsInt
            End If

            If myVersionNumber >= 49 Then
                If itemsThatAreDefined And 8192 Then
                    m_ParameterMTConnectTag = info.GetValue("ParameterMTConnectTag", GetType(ClassParameterMTConnectTag))
                End If
            End If

            If myVersionNumber >= 50 Then
                m_LimitWrites = info.GetBoolean("LimitWrites")
            End If

            If myVersionNumber >= 51 Then
                Dim myTempInt As Integer = info.GetInt32("BCMPin")
                m_BCMPin = myTempInt
                myTempInt = info.GetInt32("PinMode")
                m_PinMode = myTempInt
            End If

            Dim KeysAndTagsLoadedAsArray As Boolean = False
            If myVersionNumber >= 52 Then
                ' Entries are stored as KeyAndTag0 through KeyAndTag(n-1); a count of zero or less
                ' leaves m_KeysAndTags unset and KeysAndTagsLoadedAsArray False.
                Dim keyAndTagCount As Integer = info.GetInt32("KeysAndTagsCount")
                If keyAndTagCount > 0 Then
                    Dim newKeysAndTags As New List(Of String)
                    For i As Integer = 0 To keyAndTagCount - 1
                        Dim newKeyAndTag As String = info.GetString("KeyAndTag" & i.ToString)

                        If myVersionNumber < 54 Then
                            ' Versions 52 and 53 used a bare colon as the separator, so
                            ' "Temp:Tag1" becomes "Temp _:_ Tag1"; every colon in the entry is
                            ' replaced.
                            newKeyAndTag = newKeyAndTag.Replace(":", " _:_ ")
                        End If

                        newKeysAndTags.Add(newKeyAndTag)
                    Next
                    m_KeysAndTags = newKeysAndTags.ToArray
                    KeysAndTagsLoadedAsArray = True
                End If
            End If

            If myVersionNumber >= 53 Then
                m_JSONStructure = info.GetString("JSONStructure")
                m_JSONStructureFromTag = info.GetBoolean("JSONStructureFromTag")
                m_JSONStructureTag = info.GetString("JSONStructureTag")
            End If

            ' A structure that comes from a tag leaves m_JSONStructureToUse empty and still allows
            ' JSON setup; otherwise the stored structure is copied and flagged as changed.
            If m_JSONStructureFromTag And m_JSONStructureTag <> "" Then
                KeysAndTagsLoadedAsArray = True
            Else
                m_JSONStructureToUse = m_JSONStructure
                m_JSONStructureChanged = True
            End If

            ' JSON setup runs only for a JSON source that has key/tag pairs loaded or a structure
            ' coming from a tag.
            If KeysAndTagsLoadedAsArray AndAlso m_ParameterSource = ParameterSourceType.JSON Then
                SetupJSONCalc()
            End If

            If myVersionNumber >= 55 Then
                m_EnableBitmask = info.GetBoolean("EnableBitmask")
                m_Bitmask = info.GetString("Bitmask")
                If isValueParam Then
                    Try
                        ' Both parses read the same hex text. For "FFFFFFFFFFFFFFFF", the unsigned
                        ' parse gives UInt64.MaxValue and the signed parse gives -1, whose base-2
                        ' string is 64 ones. Text that fails either parse marks the mask invalid.
                        m_BitmaskAsUInt64 = UInt64.Parse(m_Bitmask, NumberStyles.HexNumber)
                        Dim signedBitMask As Int64 = Int64.Parse(m_Bitmask, NumberStyles.HexNumber)
                        m_BitmaskAsBinaryString = Convert.ToString(signedBitMask, 2)
                        m_BitmaskAsUInt64IsValid = True
                    Catch ex As Exception
                        m_BitmaskAsUInt64IsValid = False
                    End Try

                    ' The same condition shape as the gain/offset check: an enabled mask, a
                    ' positive source number that is not one of the file sources, and a numeric or
                    ' object data type.
                    If m_EnableBitmask AndAlso
                        m_ParameterSource > 0 And m_ParameterSource <> ParameterSourceType.FileBinary And
                        m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML Then

                        'Only DoubleFloat, IntegerNumber, LongInteger, ObjectType, ShortInteger, UIntegerNumber, ULongInteger, UShortInteger, SByteInteger, and SingleFloat can be used 
                        Select Case m_DataType
                            Case DataTypeTypes.DoubleFloat,
                                    DataTypeTypes.IntegerNumber,
                                    DataTypeTypes.LongInteger,
                                    DataTypeTypes.ObjectType,
                                    DataTypeTypes.SByteInteger,
                                    DataTypeTypes.ShortInteger,
                                    DataTypeTypes.SingleFloat,
                                    DataTypeTypes.UIntegerNumber,
                                    DataTypeTypes.ULongInteger,
                                    DataTypeTypes.UShortInteger
                                m_UseBitmask = True
                        End Select
                    End If
                End If
            End If

            If myVersionNumber >= 56 Then
                m_BitmaskCompress = info.GetBoolean("BitmaskCompress")
            End If

            If myVersionNumber >= 57 Then
                m_KafkaTopic = info.GetString("KafkaTopic")
            End If

            If myVersionNumber >= 58 Then
                ' The ParameterTotal sub-object is read only for Value parameters whose flag 16384
                ' is set; other parameter types skip it even if it was written.
                If isValueParam AndAlso (itemsThatAreDefined And 16384) Then
                    m_ParameterTotal = info.GetValue("ParameterTotal", GetType(ClassParameterTotal))
                End If
            End If

            If myVersionNumber >= 59 Then
                m_QualityStatsResetByTag = info.GetBoolean("QualityStatsResetByTag")
                m_QualityStatsResetTag = info.GetString("QualityStatsResetTag")
            End If

            'to account for old alarm setpoints, when there was only one rather than an alarm setpoint and a return setpoint.
            If m_ParameterType = "LowAlarmLimit" Or m_ParameterType = "LowLowAlarmLimit" Then
                ' When no return setpoint was stored, low limits switch to Double.MinValue, the
                ' most negative double; a stored value other than MaxValue is kept.
                If m_OutOfRange = Double.MaxValue Then
                    m_OutOfRange = Double.MinValue
                End If
            End If

            ' InitDates runs last, after every field has been loaded, and is skipped whenever an
            ' exception ends the Try early.
            InitDates()

        Catch ex As Exception
            ' The exception is logged only when error logging is on and is not rethrown, so the
            ' caller receives a partly loaded parameter.
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassParameter: New: Main Exception: " & ex.Message)
            End If
        End Try

    End Sub

End Class
