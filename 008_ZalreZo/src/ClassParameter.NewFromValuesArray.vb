' Builds a tag parameter by reading its fields one after another from a flat object array,
' starting at the caller's index and moving that shared index forward past every slot it consumes.
' The first slot is a format version; later fields, and a bitmask of optional sub-objects, are
' read only when that version and bitmask say they are present. Each optional sub-object is built
' from the same array and index, so the read order here must match the order in which the values
' were written. Derived state is set up as fields arrive: group names, starting quality,
' gain/offset and bitmask switches, tag-ID registration and calculation or JSON setup. Any
' exception is logged and swallowed, leaving a partly loaded parameter. At the end, if the record
' carries its own slot count, the index is moved to the record's end so the next record is read
' from the right place.
Partial Friend Class ClassParameter
    Implements System.Runtime.Serialization.ISerializable

    'ClassParameter (Main Constructor for ClassParameter) used for new tags, in all other cases, use the serialize code
    Public Sub New(ValuesArray() As Object, ByRef IndexWithinArray As Integer)

        'Load Parameter
        Dim FENREVELVersionNumber As Integer = -1
        ' Holds the record's starting index so that the final jump can be measured from the first
        ' slot of this record, not from wherever reading stopped.
        Dim SaveIndexWithinArray As Integer
        Try
            'Setup Save Tag for tags loaded with newer versions
            SaveIndexWithinArray = IndexWithinArray

            Dim VersionNumber As Integer
            ' Every later version check compares against this number, so a record is read only as
            ' far as the fields that existed when it was written.
            VersionNumber = CInt(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            'New File Versions with FENREVELVersionNumber
            If VersionNumber >= 34 Then
                ' Kept at -1 for versions below 34. When present, it is added to the saved start
                ' index at the very end, so it works as the number of slots in this record. This
                ' lets trailing fields unknown to this code be skipped, and keeps the index
                ' aligned even if an exception stops reading part way.
                FENREVELVersionNumber = CInt(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If

            m_FullTagPath = CStr(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            'Handles older socket tags which started with "." for root
            If m_FullTagPath.StartsWith(".") Then
                ' For example ".Plant.Line1.Temp" becomes "Plant.Line1.Temp", so later splitting
                ' does not yield an empty first group.
                m_FullTagPath = m_FullTagPath.Remove(0, 1)
            End If

            'Find and setup the short tag name and group names
            m_ShortTagName = m_FullTagPath
            ' LastIndexOf gives -1 when there is no period, which leaves the whole path as the
            ' short name; for "Plant.Line1.Temp" it gives 11 and the short name becomes "Temp".
            Dim PeriodLoc As Integer = m_FullTagPath.LastIndexOf(".")
            If PeriodLoc > 0 Then
                m_ShortTagName = m_ShortTagName.Remove(0, PeriodLoc + 1)
            End If

            'Setup Group Names
            Dim TagsList() As String = m_FullTagPath.Split(".", StringSplitOptions.None)
            ' Each group name is a prefix of the path ending before one of its periods, so
            ' "Plant.Line1.Temp" gives "Plant" and "Plant.Line1". A path with no period yields one
            ' piece and leaves m_GroupNames unassigned here.
            If TagsList.Length > 1 Then
                ReDim m_GroupNames(TagsList.Length - 2)
                For GroupIndex As Integer = 0 To TagsList.Length - 2
                    Dim GroupString As String = ""
                    For GroupLevel As Integer = 0 To GroupIndex
                        If GroupLevel > 0 Then
                            GroupString = GroupString & "."
                        End If
                        GroupString = GroupString & TagsList(GroupLevel)
                    Next
                    m_GroupNames(GroupIndex) = GroupString
                Next
            End If

            m_ParameterType = CStr(ValuesArray(IndexWithinArray))
            ' The parameter type is appended after one more period, so "Plant.Line1.Temp" with
            ' type T gives "Plant.Line1.Temp.T".
            m_FullTagPathWithParameter = m_FullTagPath & "." & m_ParameterType
            IndexWithinArray += 1

            ' Called only after m_ParameterType has been stored, so it sees this record's type
            ' string.
            Call SetParamType()

            m_DataType = CType(ValuesArray(IndexWithinArray), DataTypeTypes)
            IndexWithinArray += 1

            ' Layout: a Boolean slot, followed by a value slot only when that Boolean is True.
            ' When it is True, the flag is skipped here and the value slot is skipped by the
            ' shared increment after End If. When it is False, that same increment skips only the
            ' flag.
            If CBool(ValuesArray(IndexWithinArray)) Then
                IndexWithinArray += 1

                'Old File Version Load
                If VersionNumber = 47 Then
                    Try
                        ' Version 47 records keep the value as a byte array. It is decoded and its
                        ' first element is used. A decode failure is swallowed and leaves m_Value
                        ' as it was.
                        Dim OldValues() As Object = ClassByteConvertOldVersion.FromByte(CType(ValuesArray(IndexWithinArray), Byte()))
                        m_Value = OldValues(0)
                    Catch

                    End Try
                Else
                    m_Value = ValuesArray(IndexWithinArray)
                End If
                ' The value to use starts out equal to the loaded value; this assignment happens
                ' only when a value slot was present.
                m_ValueToUse = m_Value

            End If
            IndexWithinArray += 1

            ' This integer slot is consumed for every version. It decides the source only for
            ' versions below 32; newer records follow it with a string name.
            Dim SourceValue As Integer = CInt(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            'New Files only after VersionNumber 32
            If VersionNumber >= 32 Then

                ' A source name is matched against the known names below. Any other name falls
                ' through to a case-sensitive enum parse.
                Dim SourceString As String = CStr(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1

                Select Case SourceString

                    Case "Value"
                        m_ParameterSource = ClassParameter.ParameterSourceType.Value

                    Case "Modbus"
                        m_ParameterSource = ClassParameter.ParameterSourceType.Modbus

                    Case "MTConnect"
                        m_ParameterSource = ClassParameter.ParameterSourceType.MTConnect

                    Case "BACnet"
                        m_ParameterSource = ClassParameter.ParameterSourceType.BACnet

                    Case "ABLogix"
                        m_ParameterSource = ClassParameter.ParameterSourceType.ABLogix

                    Case "ABSmart"
                        m_ParameterSource = ClassParameter.ParameterSourceType.ABSmart

                    Case "SNMP"
                        m_ParameterSource = ClassParameter.ParameterSourceType.SNMP

                    Case "ABClassic"
                        m_ParameterSource = ClassParameter.ParameterSourceType.ABClassic

                    Case "Siemens"
                        m_ParameterSource = ClassParameter.ParameterSourceType.Siemens

                    Case "Database"
                        m_ParameterSource = ClassParameter.ParameterSourceType.Database

                    Case "MQTT"
                        m_ParameterSource = ClassParameter.ParameterSourceType.MQTT

                    Case "SparkplugB"
                        m_ParameterSource = ClassParameter.ParameterSourceType.SparkplugB

                    Case "Kafka"
                        m_ParameterSource = ClassParameter.ParameterSourceType.Kafka

                    Case "AWSIoTGateway"
                        m_ParameterSource = ClassParameter.ParameterSourceType.AWSIoTGateway

                    Case "CANBus"
                        m_ParameterSource = ClassParameter.ParameterSourceType.CANBus

                    Case "OPCUA"
                        m_ParameterSource = ClassParameter.ParameterSourceType.OPCUA

                    Case "OPCItem"
                        m_ParameterSource = ClassParameter.ParameterSourceType.OPCItem

                    Case "Tag"
                        m_ParameterSource = ClassParameter.ParameterSourceType.Tag

                    Case "Calc"
                        m_ParameterSource = ClassParameter.ParameterSourceType.Calc

                    Case "JSON"
                        m_ParameterSource = ClassParameter.ParameterSourceType.JSON

                    Case "Year"
                        m_ParameterSource = ClassParameter.ParameterSourceType.Year

                    Case "Month"
                        m_ParameterSource = ClassParameter.ParameterSourceType.Month

                    Case "Day"
                        m_ParameterSource = ClassParameter.ParameterSourceType.Day

                    Case "Hour"
                        m_ParameterSource = ClassParameter.ParameterSourceType.Hour

                    Case "Minute"
                        m_ParameterSource = ClassParameter.ParameterSourceType.Minute

                    Case "Second"
                        m_ParameterSource = ClassParameter.ParameterSourceType.Second

                    Case "SecondsToday"
                        m_ParameterSource = ClassParameter.ParameterSourceType.SecondsToday

                    Case "Weekday"
                        m_ParameterSource = ClassParameter.ParameterSourceType.Weekday

                    Case "WeekdayName"
                        m_ParameterSource = ClassParameter.ParameterSourceType.WeekdayName

                    Case "DateTimeString"
                        m_ParameterSource = ClassParameter.ParameterSourceType.DateTimeString

                    Case "UTCYear"
                        m_ParameterSource = ClassParameter.ParameterSourceType.UTCYear

                    Case "UTCMonth"
                        m_ParameterSource = ClassParameter.ParameterSourceType.UTCMonth

                    Case "UTCDay"
                        m_ParameterSource = ClassParameter.ParameterSourceType.UTCDay

                    Case "UTCHour"
                        m_ParameterSource = ClassParameter.ParameterSourceType.UTCHour

                    Case "UTCMinute"
                        m_ParameterSource = ClassParameter.ParameterSourceType.UTCMinute

                    Case "UTCSecond"
                        m_ParameterSource = ClassParameter.ParameterSourceType.UTCSecond

                    Case "UTCSecondsToday"
                        m_ParameterSource = ClassParameter.ParameterSourceType.UTCSecondsToday

                    Case "UTCWeekday"
                        m_ParameterSource = ClassParameter.ParameterSourceType.UTCWeekday

                    Case "UTCWeekdayName"
                        m_ParameterSource = ClassParameter.ParameterSourceType.UTCWeekdayName

                    Case "UTCDateTimeString"
                        m_ParameterSource = ClassParameter.ParameterSourceType.UTCDateTimeString

                    Case "UDPClientTag"
                        m_ParameterSource = ClassParameter.ParameterSourceType.UDPClientTag

                    Case "FileBinary"
                        m_ParameterSource = ClassParameter.ParameterSourceType.FileBinary

                    Case "FileText"
                        m_ParameterSource = ClassParameter.ParameterSourceType.FileText

                    Case "FileXML"
                        m_ParameterSource = ClassParameter.ParameterSourceType.FileXML

                    Case "UDI"
                        m_ParameterSource = ClassParameter.ParameterSourceType.UDI

                    Case "Simulation"
                        m_ParameterSource = ClassParameter.ParameterSourceType.Simulation

                    Case "AzureIoT"
                        m_ParameterSource = ClassParameter.ParameterSourceType.AzureIoT

                    Case "GPIO"
                        m_ParameterSource = ClassParameter.ParameterSourceType.GPIO

                    Case Else
                        Try
                            ' If the name is not an enum member, Enum.Parse throws, the exception
                            ' is swallowed, and m_ParameterSource keeps whatever value it already
                            ' had.
                            m_ParameterSource = CType(System.Enum.Parse(GetType(ParameterSourceType), SourceString), ParameterSourceType)
                        Catch

                        End Try

                End Select

            Else
                'OLDER VERSIONS: Shift Enum Value when the SNMP, OPCUA, CANBus, OPCItem or MQTT Source is added in 24.20, 24.103 and 24.192.401
                'Made old Enum's have missing enums zeroed
                If VersionNumber < 28 AndAlso SourceValue >= 1 Then
                    ' Older numbering left out enum members that were added later, so stored
                    ' numbers are shifted up. For example, version 27 with stored 1 gives 2 here,
                    ' then 4 from the next check; version 30 with stored 2 gives 4; stored 0 stays
                    ' 0 in every version.
                    SourceValue += 1
                End If
                If VersionNumber < 31 AndAlso SourceValue >= 2 Then
                    SourceValue += 2
                End If
                ' The shifted integer is cast directly with no range check, so an out-of-range
                ' number becomes an undefined enum value.
                m_ParameterSource = CType(SourceValue, ParameterSourceType)
            End If

            ' Constant and file sources start with good quality. Every other source starts with
            ' bad quality, and the CANBus and write-only rules further down can change that.
            If m_ParameterSource = ParameterSourceType.Value _
                  Or m_ParameterSource = ParameterSourceType.FileBinary _
                  Or m_ParameterSource = ParameterSourceType.FileText _
                  Or m_ParameterSource = ParameterSourceType.FileXML Then
                m_Quality = True
                m_ActualQuality = True
                m_OPCQuality = CType(Global.OPCQuality.Good, Short)
            Else
                m_Quality = False
                m_ActualQuality = False
                m_OPCQuality = CShort(Global.OPCQuality.Bad)
            End If

            'Load channels
            Dim ChannelsLoaded As Integer = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray += 1

            ' ChannelsLoaded is a bit set. For each set bit, a Boolean slot follows, and a
            ' sub-object's fields follow only when that Boolean is True. The sub-object
            ' constructor is given the shared index to read from. Bits are read in this fixed
            ' order, not in numeric order: the 8192 bit is read after the simulation fields, and
            ' some higher bits are checked only for later versions.
            If (ChannelsLoaded And 1) <> 0 Then
                If CBool(ValuesArray(IndexWithinArray)) Then
                    IndexWithinArray += 1
                    m_ParameterOPCItem = New ClassParameterOPCItem(ValuesArray, IndexWithinArray)
                    ' When the loaded item has its comm flag set, EnableOPCComm is assigned False
                    ' at load time.
                    If m_ParameterOPCItem.m_OPCEnableComm Then EnableOPCComm = False
                Else
                    IndexWithinArray += 1
                End If
            End If

            If (ChannelsLoaded And 2) <> 0 Then
                If CBool(ValuesArray(IndexWithinArray)) Then
                    IndexWithinArray += 1
                    m_ParameterTarget = New ClassParameterTarget(ValuesArray, IndexWithinArray)
                Else
                    IndexWithinArray += 1
                End If
            End If

            If (ChannelsLoaded And 4) <> 0 Then
                If CBool(ValuesArray(IndexWithinArray)) Then
                    IndexWithinArray += 1
                    ' After the alarm sub-object loads, a calculation is prepared only when the
                    ' alarm text is of the Calculation type and its calculation text is not empty.
                    m_ParameterAlarm = New ClassParameterAlarm(ValuesArray, IndexWithinArray)

                    'Update to set alarm text and enable the expressions ability
                    If SetAlarmTextCalculation <> "" And SetAlarmText = SetAlarmTextTypes.Calculation Then
                        'Create the ClassExpression instance (if it doesn't already exist)
                        Call SetupCalc(True)
                    End If
                Else
                    IndexWithinArray += 1
                End If
            End If

            If (ChannelsLoaded And 8) <> 0 Then
                If CBool(ValuesArray(IndexWithinArray)) Then
                    IndexWithinArray += 1
                    m_ParameterTimeOnAndCount = New ClassParameterTimeOnAndCount(ValuesArray, IndexWithinArray)
                Else
                    IndexWithinArray += 1
                End If
            End If

            If (ChannelsLoaded And 16) <> 0 Then
                If CBool(ValuesArray(IndexWithinArray)) Then
                    IndexWithinArray += 1
                    m_ParameterModbusTag = New ClassParameterModbusTag(ValuesArray, IndexWithinArray)
                Else
                    IndexWithinArray += 1
                End If
            End If

            If (ChannelsLoaded And 32) <> 0 Then
                If CBool(ValuesArray(IndexWithinArray)) Then
                    IndexWithinArray += 1
                    m_ParameterABLogixTag = New ClassParameterABLogixTag(ValuesArray, IndexWithinArray)
                Else
                    IndexWithinArray += 1
                End If
            End If

            If (ChannelsLoaded And 64) <> 0 Then
                If CBool(ValuesArray(IndexWithinArray)) Then
                    IndexWithinArray += 1
                    m_ParameterDriverInterfaceTag = New ClassParameterDriverInterfaceTag(ValuesArray, IndexWithinArray)
                    ' Like the item above: when the loaded driver-interface tag has its comm flag
                    ' set, EnableDriverInterfaceComm is assigned False.
                    If m_ParameterDriverInterfaceTag.m_EnableComm Then EnableDriverInterfaceComm = False
                Else
                    IndexWithinArray += 1
                End If
            End If

            If (ChannelsLoaded And 128) <> 0 Then
                If CBool(ValuesArray(IndexWithinArray)) Then
                    IndexWithinArray += 1
                    m_ParameterSiemensTag = New ClassParameterSiemensTag(ValuesArray, IndexWithinArray)
                Else
                    IndexWithinArray += 1
                End If
            End If

            If (ChannelsLoaded And 256) <> 0 Then
                If CBool(ValuesArray(IndexWithinArray)) Then
                    IndexWithinArray += 1
                    m_ParameterMQTTTag = New ClassParameterMQTTTag(ValuesArray, IndexWithinArray)
                Else
                    IndexWithinArray += 1
                End If
            End If

            If (ChannelsLoaded And 512) <> 0 Then
                If CBool(ValuesArray(IndexWithinArray)) Then
                    IndexWithinArray += 1
                    m_ParameterAWSIoTGatewayTag = New ClassParameterAWSIoTGatewayTag(ValuesArray, IndexWithinArray)
                Else
                    IndexWithinArray += 1
                End If
            End If

            If (ChannelsLoaded And 1024) <> 0 Then
                If CBool(ValuesArray(IndexWithinArray)) Then
                    IndexWithinArray += 1
                    m_ParameterCANBusTag = New ClassParameterCANBusTag(ValuesArray, IndexWithinArray)
                    'Set Initialize values to MISSING
                    If m_ParameterSource = ParameterSourceType.CANBus AndAlso m_ParameterCANBusTag.m_BlockNumber = 1 Then
                        ' For a CANBus-sourced tag whose CANBus tag has block number 1, the value
                        ' is set to False and quality to good. This overrides the bad starting
                        ' quality set earlier for non-constant sources.
                        m_Value = False
                        m_ValueToUse = False
                        m_Quality = True
                        m_ActualQuality = True
                        m_OPCQuality = CShort(Global.OPCQuality.Good)
                    End If
                Else
                    IndexWithinArray += 1
                End If
            End If

            ' The 2048 bit is read only for versions 38 and later; older records never have these
            ' slots.
            If VersionNumber >= 38 Then
                'NOTE: OLD UnitControl Tags are removed
                If (ChannelsLoaded And 2048) <> 0 Then
                    If CBool(ValuesArray(IndexWithinArray)) Then
                        IndexWithinArray += 1
                        ' The object is built only so its constructor moves the index past its
                        ' fields. The result is not stored on this parameter.
                        Dim TempUnitControl As New ClassParameterOPTOTag(ValuesArray, IndexWithinArray)
                    Else
                        IndexWithinArray += 1
                    End If
                End If
            End If

            If (ChannelsLoaded And 4096) <> 0 Then
                If CBool(ValuesArray(IndexWithinArray)) Then
                    IndexWithinArray += 1
                    m_ParameterOPCUATag = New ClassParameterOPCUATag(ValuesArray, IndexWithinArray)
                Else
                    IndexWithinArray += 1
                End If
            End If

            ' These next fields have no version check, so every record, old or new, carries them
            ' in this order.
            m_TagClientItem = CStr(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            m_UDPClientItem = CStr(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            m_IsTrendPoint = CBool(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            m_Desc = CStr(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            ' AlarmTextToUse is set only when a description string was loaded.
            If m_Desc IsNot Nothing Then
                'Start off with desc
                'Needed to remove CRLF from alarm text
                AlarmTextToUse = m_Desc
                If RemoveCRLFFromAlarms Then
                    ' Each CR and each LF becomes a space, so "High" CR LF "Temp" becomes "High
                    ' Temp" with two spaces.
                    AlarmTextToUse = AlarmTextToUse.Replace(Chr(13), " ").Replace(Chr(10), " ")
                End If
            End If

            m_Units = CStr(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            m_ResetValue = CBool(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            m_Calculation = CStr(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            ' Calculation setup runs only for Calc-sourced tags with a non-empty expression. The
            ' AVG and MOVSUM checks run before SetupCalc, in that order.
            If m_Calculation <> "" And m_ParameterSource = ParameterSourceType.Calc Then
                Call CheckIfAVGCalc()
                Call CheckIfMOVSUMCalc()
                Call SetupCalc(False)
            End If

            m_SourceValuesOnBadQuality = CType(ValuesArray(IndexWithinArray), ValuesOnBadQualityTypes)
            IndexWithinArray += 1

            m_DefaultValueType = CType(ValuesArray(IndexWithinArray), DataTypeTypes)
            IndexWithinArray += 1

            ' The default value is stored exactly as found in the array; no conversion to
            ' m_DefaultValueType is done here.
            m_DefaultValue = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1

            m_TimeStampOffsetHours = CInt(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            m_TagForSourceOnBadQuality = CStr(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            m_OverrideOPCQualityOnBadQuality = CBool(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            m_Gain = CDbl(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            m_Offset = CDbl(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            ' m_UseGainOffset is only ever set to True here. That happens when gain or offset
            ' differs from identity (gain 1, offset 0), the source is not a constant or file
            ' source, and the data type is numeric or Object. For example, gain 2 and offset 0 on
            ' a Double tag from a device source turns it on; gain 1 and offset 0 never does.
            If (m_Gain <> 1.0 Or m_Offset <> 0) AndAlso (m_ParameterSource <> ParameterSourceType.Value _
                And m_ParameterSource <> ParameterSourceType.FileBinary _
                And m_ParameterSource <> ParameterSourceType.FileText _
                And m_ParameterSource <> ParameterSourceType.FileXML) Then
                If m_DataType = DataTypeTypes.DoubleFloat _
                    Or m_DataType = DataTypeTypes.IntegerNumber _
                    Or m_DataType = DataTypeTypes.LongInteger _
                    Or m_DataType = DataTypeTypes.ObjectType _
                    Or m_DataType = DataTypeTypes.SByteInteger _
                    Or m_DataType = DataTypeTypes.ShortInteger _
                    Or m_DataType = DataTypeTypes.SingleFloat _
                    Or m_DataType = DataTypeTypes.UIntegerNumber _
                    Or m_DataType = DataTypeTypes.ULongInteger _
                    Or m_DataType = DataTypeTypes.UShortInteger Then
                    m_UseGainOffset = True
                End If
            End If

            m_HighRange = CDbl(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            m_LowRange = CDbl(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            m_ReadOnlyValue = CBool(ValuesArray(IndexWithinArray))
            IndexWithinArray += 1

            ' From here on, each field is guarded by the version that added it, in the order
            ' versions added them. New fields must be appended after the last version block, with
            ' a new version number.
            If VersionNumber >= 25 Then
                m_OutOfRange = CDbl(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If

            If VersionNumber >= 27 Then
                m_Document = CStr(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If

            If VersionNumber >= 29 Then
                m_DriverInterface = CStr(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If

            If VersionNumber >= 40 Then
                m_ArrayLength = CInt(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If

            If VersionNumber >= 41 Then
                m_ResetTimeDelay = CDbl(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If

            If VersionNumber >= 42 Then
                m_TagID = CStr(ValuesArray(IndexWithinArray))
                ' A non-empty tag ID is recorded in a shared map from ID to a dictionary of full
                ' tag paths. Several tags may share one ID. The lock is needed because that map is
                ' shared by all parameters.
                If m_TagID <> "" Then
                    'Set TagId
                    SyncLock FENREVELTags.m_TagIDs
                        Dim ContainsDict As Dictionary(Of String, Object)
                        If FENREVELTags.m_TagIDs.ContainsKey(m_TagID) Then
                            ContainsDict = CType(FENREVELTags.m_TagIDs(m_TagID), Dictionary(Of String, Object))
                        Else
                            ContainsDict = New Dictionary(Of String, Object)
                            FENREVELTags.m_TagIDs.Add(m_TagID, ContainsDict)
                        End If
                        ' A path already listed under this ID is skipped, because Dictionary.Add
                        ' would throw on a duplicate key.
                        If ContainsDict.ContainsKey(m_FullTagPath) Then
                            'Ignore duplicates
                        Else
                            ContainsDict.Add(m_FullTagPath, m_FullTagPath)
                        End If
                    End SyncLock
                End If
                ' The tag-ID slot is consumed whether or not the ID is empty.
                IndexWithinArray += 1
            End If

            If VersionNumber >= 43 Then
                'UDI
                m_UDIType = CStr(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If

            If VersionNumber >= 44 Then
                'UDI Properties added
                Dim CountUDIProperties As Integer = CInt(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
                For UDIPropertiesNum As Integer = 0 To CountUDIProperties - 1
                    ' Properties are stored as key/value pairs right after the count and read by
                    ' offset rather than by advancing the index. With a count of 2, the keys are
                    ' at index and index+2, the values at index+1 and index+3, and the index then
                    ' moves by 4.
                    Dim StringValue As String = CStr(ValuesArray(IndexWithinArray + (UDIPropertiesNum * 2)))
                    Try
                        Dim ObjectValue As Object = ValuesArray(IndexWithinArray + (UDIPropertiesNum * 2) + 1)
                        If UDIProperties Is Nothing Then UDIProperties = New Dictionary(Of String, Object)
                        ' Add throws on a repeated key, and that exception is swallowed, so the
                        ' first value for a key is kept. UDIProperties is created only when at
                        ' least one pair is read.
                        UDIProperties.Add(StringValue, ObjectValue)
                    Catch

                    End Try
                Next
                ' The index moves past all pairs at once, including any pair whose Add failed. A
                ' count of 0 moves it by 0.
                IndexWithinArray += (CountUDIProperties * 2)
            End If

            If VersionNumber >= 45 Then
                m_WriteOnlyValue = CBool(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1

                If m_WriteOnlyValue Then
                    ' A write-only tag has m_Quality forced to False, while m_ActualQuality keeps
                    ' the value set earlier.
                    m_Quality = False
                End If

            End If

            If VersionNumber >= 46 Then
                'Add Simulation Rate and Type
                m_SimulationRate = CDbl(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
                ' SourceValue is reused only as a temporary integer before the enum cast;
                ' m_ParameterSource has already been decided by this point.
                SourceValue = CInt(ValuesArray(IndexWithinArray))
                m_SimulationType = CType(SourceValue, SimulationTypes)
                IndexWithinArray += 1
            End If

            ' This sub-object sits after the simulation fields in the array, so it must stay at
            ' this point in the read order even though its bit is lower than the 16384 bit.
            If (ChannelsLoaded And 8192) <> 0 Then
                If CBool(ValuesArray(IndexWithinArray)) Then
                    IndexWithinArray += 1
                    m_ParameterMTConnectTag = New ClassParameterMTConnectTag(ValuesArray, IndexWithinArray)
                Else
                    IndexWithinArray += 1
                End If
            End If

            If VersionNumber >= 50 Then
                m_LimitWrites = CBool(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If

            If VersionNumber >= 51 Then
                SourceValue = CInt(ValuesArray(IndexWithinArray))
                m_BCMPin = CType(SourceValue, BCMPins)
                IndexWithinArray += 1

                SourceValue = CInt(ValuesArray(IndexWithinArray))
                m_PinMode = CType(SourceValue, PinModes)
                IndexWithinArray += 1
            End If

            Dim CheckLoadJSON As Boolean = False

            If VersionNumber >= 52 Then

                ' A count slot is followed by that many string slots. A count of 0 or less reads
                ' nothing more and leaves m_KeysAndTags unchanged.
                Dim KeysAndTagsLen As Integer = CInt(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1

                If KeysAndTagsLen > 0 Then

                    Dim KeysAndTagsList As New List(Of String)

                    For IndexTags As Integer = 0 To KeysAndTagsLen - 1

                        Dim KeyJSONTemp As String = CStr(ValuesArray(IndexWithinArray))
                        IndexWithinArray += 1

                        If VersionNumber < 54 Then
                            'OLD versions ":" were used in tag names, so put back to orginal tag naming
                            KeyJSONTemp = KeyJSONTemp.Replace(":", " _:_ ")
                        End If

                        KeysAndTagsList.Add(KeyJSONTemp)

                    Next

                    m_KeysAndTags = KeysAndTagsList.ToArray
                    ' Marks that JSON setup may be needed, because key/tag pairs were loaded.
                    CheckLoadJSON = True

                End If

            End If

            'Version 53 and after to store JSON string and potentially tag for JSON in structure file and tags
            If VersionNumber >= 53 Then

                'Add JSON structure
                m_JSONStructure = CStr(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1

                m_JSONStructureFromTag = CBool(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1

                m_JSONStructureTag = CStr(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1

            End If

            'No Tag to load for JSON
            If m_JSONStructureFromTag And m_JSONStructureTag <> "" Then
                ' JSON setup may also be needed when the structure is taken from another tag. For
                ' records older than 53, these fields keep their defaults, and the Else branch
                ' below normally runs.
                CheckLoadJSON = True
            Else
                ' When the structure does not come from a tag, the stored structure is used
                ' directly, and the changed flag is set so it is processed again later.
                m_JSONStructureToUse = m_JSONStructure
                m_JSONStructureChanged = True
            End If

            ' SetupJSONCalc runs only for JSON-sourced tags that have key/tag pairs or a structure
            ' tag.
            If CheckLoadJSON AndAlso m_ParameterSource = ParameterSourceType.JSON Then
                'Setup JSON Calcs
                Call SetupJSONCalc()
            End If

            If VersionNumber >= 55 Then

                m_EnableBitmask = CBool(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1

                m_Bitmask = CStr(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1

                ' The bitmask string is always consumed, but it is parsed only when isValueParam
                ' is True.
                If isValueParam Then
                    'Setup Bitmask
                    Try
                        ' The string is read as hexadecimal without a prefix, so "FF" gives 255,
                        ' with the binary string "11111111". An empty or non-hex string throws,
                        ' and the Catch marks the bitmask invalid.
                        m_BitmaskAsUInt64 = ULong.Parse(m_Bitmask, Globalization.NumberStyles.HexNumber)
                        Dim BitAsInt64 As Int64 = Int64.Parse(m_Bitmask, Globalization.NumberStyles.HexNumber)
                        m_BitmaskAsBinaryString = Convert.ToString(BitAsInt64, 2) 'Convert to binary string
                        m_BitmaskAsUInt64IsValid = True
                    Catch ex As Exception
                        'Invalid bitmask, disable bitmasking
                        m_BitmaskAsUInt64IsValid = False
                    End Try

                    ' m_UseBitmask is set only when bitmasking is enabled, under the same source
                    ' and data-type rules as gain/offset above. It does not look at whether the
                    ' mask parsed.
                    If m_EnableBitmask Then
                        If m_ParameterSource <> ParameterSourceType.Value _
                                And m_ParameterSource <> ParameterSourceType.FileBinary _
                                And m_ParameterSource <> ParameterSourceType.FileText _
                                And m_ParameterSource <> ParameterSourceType.FileXML Then
                            If m_DataType = DataTypeTypes.DoubleFloat _
                                    Or m_DataType = DataTypeTypes.IntegerNumber _
                                    Or m_DataType = DataTypeTypes.LongInteger _
                                    Or m_DataType = DataTypeTypes.ObjectType _
                                    Or m_DataType = DataTypeTypes.SByteInteger _
                                    Or m_DataType = DataTypeTypes.ShortInteger _
                                    Or m_DataType = DataTypeTypes.SingleFloat _
                                    Or m_DataType = DataTypeTypes.UIntegerNumber _
                                    Or m_DataType = DataTypeTypes.ULongInteger _
                                    Or m_DataType = DataTypeTypes.UShortInteger Then
                                m_UseBitmask = True
                            End If
                        End If

                    End If
                End If

            End If

            If VersionNumber >= 56 Then
                'Added Bitmask Compress
                m_BitmaskCompress = CBool(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If

            If VersionNumber >= 57 Then
                m_KafkaTopic = CStr(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If

            ' The version-59 fields are read before the version-58 sub-object. The array order,
            ' not the version number, decides where each field is read.
            If VersionNumber >= 59 Then
                'CAN BUS Quality Reset Tag
                m_QualityStatsResetByTag = CBool(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
                m_QualityStatsResetTag = CStr(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If

            ' Each remaining bit is checked only from the version that introduced it, so older
            ' records never read slots they do not have.
            If VersionNumber >= 58 Then
                If (ChannelsLoaded And 16384) <> 0 Then
                    If CBool(ValuesArray(IndexWithinArray)) Then
                        IndexWithinArray += 1
                        m_ParameterTotal = New ClassParameterTotal(ValuesArray, IndexWithinArray)
                    Else
                        IndexWithinArray += 1
                    End If
                End If
            End If

            If VersionNumber >= 60 Then
                'Added Trim At First NUL 
                m_TrimAtFirstNull = CBool(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If

            If VersionNumber >= 61 Then
                If (ChannelsLoaded And 32768) <> 0 Then
                    If CBool(ValuesArray(IndexWithinArray)) Then
                        IndexWithinArray += 1
                        m_ParameterDatabaseTag = New ClassParameterDatabaseTag(ValuesArray, IndexWithinArray)
                    Else
                        IndexWithinArray += 1
                    End If
                End If
            End If

            If VersionNumber >= 62 Then
                If (ChannelsLoaded And 65536) <> 0 Then
                    If CBool(ValuesArray(IndexWithinArray)) Then
                        IndexWithinArray += 1
                        m_ParameterSystemTag = New ClassParameterSystemTag(ValuesArray, IndexWithinArray)
                    Else
                        IndexWithinArray += 1
                    End If
                End If
            End If

            If VersionNumber >= 63 Then
                If (ChannelsLoaded And 131072) <> 0 Then
                    If CBool(ValuesArray(IndexWithinArray)) Then
                        IndexWithinArray += 1
                        m_ParameterSNMPTag = New ClassParameterSNMPTag(ValuesArray, IndexWithinArray)
                    Else
                        IndexWithinArray += 1
                    End If
                End If
            End If

            If VersionNumber >= 64 Then
                If (ChannelsLoaded And 262144) <> 0 Then
                    If CBool(ValuesArray(IndexWithinArray)) Then
                        IndexWithinArray += 1
                        m_ParameteroBIXTag = New ClassParameteroBIXTag(ValuesArray, IndexWithinArray)
                    Else
                        IndexWithinArray += 1
                    End If
                End If
            End If

            If VersionNumber >= 65 Then
                If (ChannelsLoaded And 524288) <> 0 Then
                    If CBool(ValuesArray(IndexWithinArray)) Then
                        IndexWithinArray += 1
                        m_ParameterBACnetTag = New ClassParameterBACnetTag(ValuesArray, IndexWithinArray)
                    Else
                        IndexWithinArray += 1
                    End If
                End If
            End If

            'Modify the outofrange for old versions
            If isLowParam Or isLowLowParam Then
                'Older Versions set a value over 45 when the out-of-range was not defined.
                If m_OutOfRange = Double.MaxValue Then
                    ' For low and low-low parameters, an out-of-range value equal to
                    ' Double.MaxValue is replaced by Double.MinValue. For versions below 25,
                    ' m_OutOfRange is not read and keeps its prior value.
                    m_OutOfRange = Double.MinValue
                End If
            End If

            'InitDates
            InitDates() 'Rewrite (if already set)

        Catch ex As Exception
            ' A failure at any point lands here, leaving later fields at their defaults. Errors
            ' while logging are swallowed as well, so the constructor itself never throws from
            ' this block.
            Try
                If FENREVELLogs.m_LogErrors Then
                    Dim stTrace As New StackTrace(ex, True)
                    ' In a trace built from an exception, the last frame is the method that caught
                    ' it, which is this constructor. The logged line number is therefore where the
                    ' failure passed through here, or 0 when no line information is available.
                    Dim st As StackFrame = stTrace.GetFrame(stTrace.FrameCount - 1)
                    FENREVELLogs.LogError("ClassParameter: New from file: Main Exception: " & ex.Message & Chr(13) & Chr(10) & "Tag Name: " & m_FullTagPath & Chr(13) & Chr(10) & "LineNumber: " & st.GetFileLineNumber().ToString)
                End If
            Catch
            End Try
        End Try

        ' When the record carries its own slot count, the index is set to the record start plus
        ' that count. This replaces wherever reading stopped, whether the read finished early
        ' because of an exception or left trailing fields unread.
        If FENREVELVersionNumber > -1 Then
            IndexWithinArray = SaveIndexWithinArray + FENREVELVersionNumber
        End If

    End Sub

End Class
