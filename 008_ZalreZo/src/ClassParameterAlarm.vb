Imports System.Runtime.Serialization

''' <summary>
''' Implementing ISerializable makes the formatter go through GetObjectData and the protected
''' constructor instead of copying fields itself, so only the keys written there survive a round
''' trip.
''' </summary>
<Serializable()> Friend Class ClassParameterAlarm
    Implements ISerializable

    Friend m_AlarmEnable As Boolean
    Friend m_LatchEnable As Boolean
    Friend m_LogAsEvent As Boolean
    Friend m_AlarmPriority As Integer
    Friend m_AlarmGroup As String
    Friend m_AlarmDelayTime As Integer
    Friend m_AlarmDeadband As Double
    Friend m_EnableAlarmAck As Boolean
    Friend m_AlarmAckGroups As String

    ''' <summary>
    ''' Enable-by-tag settings. A tag name holding the literal text "False" is turned into "" by the
    ''' constructors; the array reader does this only for records older than version 7.
    ''' </summary>
    Friend m_AlarmEnableWithTag As Boolean
    Friend m_AlarmEnableTag As String
    Friend m_AlarmEnableWithTagOnFalse As Boolean

    Friend m_SetAlarmTextTag As String
    Friend m_SetAlarmTextCalculation As String

    Friend m_SetAlarmText As Integer
    Friend m_DigitalAlarmTextAppendTrue As String
    Friend m_DigitalAlarmTextAppendFalse As String

    ''' <summary>
    ''' The daily disable window is kept as separate hour and minute integers, next to a date range.
    ''' Both storage forms carry these eight values; the array reader reads them for every version.
    ''' </summary>
    Friend m_DailyTimeRangeDisable As Boolean
    Friend m_DailyTimeRangeDisableStartHour As Integer
    Friend m_DailyTimeRangeDisableStartMinute As Integer
    Friend m_DailyTimeRangeDisableEndHour As Integer
    Friend m_DailyTimeRangeDisableEndMinute As Integer
    Friend m_DateRangeDisable As Boolean
    Friend m_DateRangeDisableStart As Date
    Friend m_DateRangeDisableEnd As Date

    ''' <summary>
    ''' Neither save method writes these four fields, so each newly built or loaded instance starts
    ''' with these initial values.
    ''' </summary>
    Friend m_LastAlarmTextValueSet As Boolean = False
    Friend m_LastAlarmTextValue As String = ""
    Friend m_LastAlarmEnableWithTagSet As Boolean = False
    Friend m_LastAlarmEnableWithTag As Boolean = False

    ''' <summary>
    ''' Read from storage only for version 4 or later, so older records keep 0.
    ''' </summary>
    Friend m_ROCAlarmType As Integer = 0

    ''' <summary>
    ''' Adds a group name to the shared colAlarmGroups collection, using the name as both key and
    ''' value. Null or empty names are ignored, and any exception is swallowed so that registration
    ''' can never abort a constructor.
    ''' </summary>
    Private Shared Sub RegisterAlarmGroup(ByVal groupName As String)
        Try
            'Register alarm groups at load time.  That way alarm groups are always registered, in case clients connect that do not browse for records.

            'Add alarm group to collection of alarm groups
            If String.IsNullOrEmpty(groupName) Then Exit Sub
            ' The lock serialises the check-then-add across threads. The ContainsKey test means a
            ' group shared by many parameters is added only once.
            SyncLock colAlarmGroups
                If colAlarmGroups.ContainsKey(groupName) = False Then
                    colAlarmGroups.Add(groupName, groupName)
                End If
            End SyncLock
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds the settings from explicit values. The parameter order does not follow the storage
    ''' order; for example, NewLatchEnable comes last here but is set second. An exception is logged
    ''' only when m_LogErrors is True, and it leaves the fields assigned so far in place.
    ''' </summary>
    Sub New(ByVal NewAlarmEnable As Boolean, ByVal NewLogAsEvent As Boolean, ByVal NewAlarmPriority As Integer, ByVal NewAlarmGroup As String, ByVal NewAlarmDelayTime As Integer, ByVal NewAlarmDeadband As Double, ByVal NewEnableAlarmAck As Boolean, ByVal NewAlarmAckGroups As String, ByVal NewSetAlarmTextTag As String, ByVal NewSetAlarmText As Integer, ByVal NewDailyTimeRangeDisable As Boolean, ByVal NewDailyTimeRangeDisableStartHour As Integer, ByVal NewDailyTimeRangeDisableStartMinute As Integer, ByVal NewDailyTimeRangeDisableEndHour As Integer, ByVal NewDailyTimeRangeDisableEndMinute As Integer, ByVal NewDateRangeDisable As Boolean, ByVal NewDateRangeDisableStart As Date, ByVal NewDateRangeDisableEnd As Date, ByVal NewAlarmEnableWithTag As Boolean, ByVal NewAlarmEnableTag As String, ByVal NewROCAlarmType As Integer, ByVal NewDigitalAlarmTextAppendTrue As String, ByVal NewDigitalAlarmTextAppendFalse As String, ByVal NewSetAlarmTextCalculation As String, ByVal NewAlarmEnableWithTagOnFalse As Boolean, ByVal NewLatchEnable As Boolean)
        Try
            m_AlarmEnable = NewAlarmEnable
            m_LatchEnable = NewLatchEnable
            m_LogAsEvent = NewLogAsEvent
            m_AlarmPriority = NewAlarmPriority
            m_AlarmGroup = NewAlarmGroup
            ' The group is registered straight after it is assigned, so it is known even if a
            ' later step throws.
            RegisterAlarmGroup(m_AlarmGroup)
            m_AlarmDelayTime = NewAlarmDelayTime
            m_AlarmDeadband = NewAlarmDeadband
            m_EnableAlarmAck = NewEnableAlarmAck
            m_AlarmAckGroups = NewAlarmAckGroups
            m_SetAlarmTextTag = NewSetAlarmTextTag
            m_SetAlarmTextCalculation = NewSetAlarmTextCalculation
            m_SetAlarmText = NewSetAlarmText
            m_DailyTimeRangeDisable = NewDailyTimeRangeDisable
            m_DailyTimeRangeDisableStartHour = NewDailyTimeRangeDisableStartHour
            m_DailyTimeRangeDisableStartMinute = NewDailyTimeRangeDisableStartMinute
            m_DailyTimeRangeDisableEndHour = NewDailyTimeRangeDisableEndHour
            m_DailyTimeRangeDisableEndMinute = NewDailyTimeRangeDisableEndMinute
            m_DateRangeDisable = NewDateRangeDisable
            m_DateRangeDisableStart = NewDateRangeDisableStart
            m_DateRangeDisableEnd = NewDateRangeDisableEnd
            m_AlarmEnableWithTag = NewAlarmEnableWithTag
            ' Normalises the literal "False" to "" before storing it, matching the load paths.
            If NewAlarmEnableTag = "False" Then NewAlarmEnableTag = ""
            m_AlarmEnableTag = NewAlarmEnableTag
            m_AlarmEnableWithTagOnFalse = NewAlarmEnableWithTagOnFalse
            m_ROCAlarmType = NewROCAlarmType
            m_DigitalAlarmTextAppendTrue = NewDigitalAlarmTextAppendTrue
            m_DigitalAlarmTextAppendFalse = NewDigitalAlarmTextAppendFalse

            ' VB compares Nothing as equal to "", so a Nothing group skips this block. A named
            ' group was already added at the line above, so the ContainsKey check finds it and
            ' adds nothing.
            If m_AlarmGroup <> "" Then
                'Add alarm group to collection of alarm groups
                SyncLock colAlarmGroups
                    If colAlarmGroups.ContainsKey(m_AlarmGroup) = False Then
                        colAlarmGroups.Add(m_AlarmGroup, m_AlarmGroup)
                    End If
                End SyncLock
            End If
        Catch excep As Exception
            If m_LogErrors = True Then LogError("ClassParameterAlarm: New: Main Exception: " & excep.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the settings from the named values written by GetObjectData. Each version gate
    ''' reads only the keys that existed at that format version.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Try
            ' SerializationInfo.GetInt32 throws when the key is missing. That exception is caught
            ' below, so every field keeps its default.
            Dim VersionNumberLoadingFrom As Integer = info.GetInt32("VersionNumber")

            ' For example, a version 5 record runs the blocks for 1 through 5.
            ' SetAlarmTextCalculation then stays Nothing, and AlarmEnableWithTagOnFalse and
            ' LatchEnable stay False.
            If VersionNumberLoadingFrom >= 1 Then
                m_AlarmEnable = info.GetBoolean("AlarmEnable")

                m_LogAsEvent = info.GetBoolean("LogAsEvent")
                m_AlarmPriority = info.GetInt32("AlarmPriority")
                m_AlarmGroup = info.GetString("AlarmGroup")
                RegisterAlarmGroup(m_AlarmGroup)
                m_AlarmDelayTime = info.GetInt32("AlarmDelayTime")
                m_AlarmDeadband = info.GetDouble("AlarmDeadband")
                m_EnableAlarmAck = info.GetBoolean("EnableAlarmAck")
                m_AlarmAckGroups = info.GetString("AlarmAckGroups")

                m_SetAlarmTextTag = info.GetString("SetAlarmTextTag")
                m_SetAlarmText = info.GetInt32("SetAlarmText")
            End If

            If VersionNumberLoadingFrom >= 2 Then
                m_DailyTimeRangeDisable = info.GetBoolean("DailyTimeRangeDisable")
                m_DailyTimeRangeDisableStartHour = info.GetInt32("DailyTimeRangeDisableStartHour")
                m_DailyTimeRangeDisableStartMinute = info.GetInt32("DailyTimeRangeDisableStartMinute")
                m_DailyTimeRangeDisableEndHour = info.GetInt32("DailyTimeRangeDisableEndHour")
                m_DailyTimeRangeDisableEndMinute = info.GetInt32("DailyTimeRangeDisableEndMinute")
                m_DateRangeDisable = info.GetBoolean("DateRangeDisable")
                m_DateRangeDisableStart = info.GetDateTime("DateRangeDisableStart")
                m_DateRangeDisableEnd = info.GetDateTime("DateRangeDisableEnd")
            End If

            If VersionNumberLoadingFrom >= 3 Then
                m_AlarmEnableWithTag = info.GetBoolean("AlarmEnableWithTag")
                m_AlarmEnableTag = info.GetString("AlarmEnableTag")
                If m_AlarmEnableTag = "False" Then
                    m_AlarmEnableTag = ""
                End If
            End If

            If VersionNumberLoadingFrom >= 4 Then
                m_ROCAlarmType = info.GetInt32("ROCAlarmType")
            End If

            If VersionNumberLoadingFrom >= 5 Then
                m_DigitalAlarmTextAppendTrue = info.GetString("DigitalAlarmTextAppendTrue")
                m_DigitalAlarmTextAppendFalse = info.GetString("DigitalAlarmTextAppendFalse")
            End If

            If VersionNumberLoadingFrom >= 6 Then
                m_SetAlarmTextCalculation = info.GetString("SetAlarmTextCalculation")
            End If

            ' No keys belong to versions 7 or 8 in this form, so the gates jump from 6 to 9.
            If VersionNumberLoadingFrom >= 9 Then
                m_AlarmEnableWithTagOnFalse = info.GetBoolean("AlarmEnableWithTagOnFalse")
            End If
            If VersionNumberLoadingFrom >= 10 Then
                m_LatchEnable = info.GetBoolean("LatchEnable")
            End If

            If m_AlarmGroup <> "" Then
                'Add alarm group to collection of alarm groups
                SyncLock colAlarmGroups
                    If colAlarmGroups.ContainsKey(m_AlarmGroup) = False Then
                        colAlarmGroups.Add(m_AlarmGroup, m_AlarmGroup)
                    End If
                End SyncLock
            End If
        Catch excep As Exception
            'Error
            If m_LogErrors = True Then LogError("ClassParameterAlarm: New: Main Exception: " & excep.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes format version 10 with every persisted field as a named value. No record length is
    ''' needed here, because readers look values up by name. If a write throws, info is left partly
    ''' filled and the error is only logged.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            ' Raising this number must come with a matching version gate in the protected
            ' constructor, or the new keys are never read back.
            Dim VersionNumber As Integer = 10

            info.AddValue("VersionNumber", VersionNumber)
            info.AddValue("AlarmEnable", m_AlarmEnable)
            info.AddValue("LogAsEvent", m_LogAsEvent)
            info.AddValue("AlarmPriority", m_AlarmPriority)
            info.AddValue("AlarmGroup", m_AlarmGroup)
            info.AddValue("AlarmDelayTime", m_AlarmDelayTime)
            info.AddValue("AlarmDeadband", m_AlarmDeadband)
            info.AddValue("EnableAlarmAck", m_EnableAlarmAck)
            info.AddValue("AlarmAckGroups", m_AlarmAckGroups)

            info.AddValue("SetAlarmTextTag", m_SetAlarmTextTag)
            info.AddValue("SetAlarmText", m_SetAlarmText)

            info.AddValue("DailyTimeRangeDisable", m_DailyTimeRangeDisable)
            info.AddValue("DailyTimeRangeDisableStartHour", m_DailyTimeRangeDisableStartHour)
            info.AddValue("DailyTimeRangeDisableStartMinute", m_DailyTimeRangeDisableStartMinute)
            info.AddValue("DailyTimeRangeDisableEndHour", m_DailyTimeRangeDisableEndHour)
            info.AddValue("DailyTimeRangeDisableEndMinute", m_DailyTimeRangeDisableEndMinute)
            info.AddValue("DateRangeDisable", m_DateRangeDisable)
            info.AddValue("DateRangeDisableStart", m_DateRangeDisableStart)
            info.AddValue("DateRangeDisableEnd", m_DateRangeDisableEnd)

            info.AddValue("AlarmEnableWithTag", m_AlarmEnableWithTag)
            info.AddValue("AlarmEnableTag", m_AlarmEnableTag)

            info.AddValue("ROCAlarmType", m_ROCAlarmType)

            info.AddValue("DigitalAlarmTextAppendTrue", m_DigitalAlarmTextAppendTrue)
            info.AddValue("DigitalAlarmTextAppendFalse", m_DigitalAlarmTextAppendFalse)

            info.AddValue("SetAlarmTextCalculation", m_SetAlarmTextCalculation)
            info.AddValue("AlarmEnableWithTagOnFalse", m_AlarmEnableWithTagOnFalse)
            info.AddValue("LatchEnable", m_LatchEnable)
        Catch excep As Exception
            If m_LogErrors = True Then LogError("ClassParameterAlarm: GetObjectData: Main Exception: " & excep.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads one record from a flat object array. On entry IndexWithinArray must point at the
    ''' version entry, which is the position after the leading success flag that GetDataToStore
    ''' writes. On return the index should point just past the record, because it is passed ByRef to
    ''' the next reader.
    ''' </summary>
    Public Sub New(ByVal ValuesArray() As Object, ByRef IndexWithinArray As Integer)
        Dim StructureSizeCorrected As Integer = -1
        Dim IndexStart As Integer

        Try
            ' Keeps the position of the version entry so the stored record length can be applied
            ' at the end.
            IndexStart = IndexWithinArray   'For record size auto correct

            Dim VersionNumberLoadingFrom As Integer = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray = IndexWithinArray + 1

            ' Records from version 8 onward carry the number of entries from the version entry
            ' through the last field.
            If VersionNumberLoadingFrom >= 8 Then
                StructureSizeCorrected = CType(ValuesArray(IndexWithinArray), Integer)
                IndexWithinArray = IndexWithinArray + 1
            End If

            ' Every field from here through DateRangeDisableEnd is read for all versions, with no
            ' gate, so each stored record must contain them.
            m_AlarmEnable = CType(ValuesArray(IndexWithinArray), Boolean)
            IndexWithinArray = IndexWithinArray + 1
            m_LogAsEvent = CType(ValuesArray(IndexWithinArray), Boolean)
            IndexWithinArray = IndexWithinArray + 1
            m_AlarmPriority = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray = IndexWithinArray + 1
            m_AlarmGroup = CType(ValuesArray(IndexWithinArray), String)
            ' Registered right after being read, so the group stays known even if a later
            ' conversion throws.
            RegisterAlarmGroup(m_AlarmGroup)
            IndexWithinArray = IndexWithinArray + 1
            m_AlarmDelayTime = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray = IndexWithinArray + 1
            m_AlarmDeadband = CType(ValuesArray(IndexWithinArray), Double)
            IndexWithinArray = IndexWithinArray + 1
            m_EnableAlarmAck = CType(ValuesArray(IndexWithinArray), Boolean)
            IndexWithinArray = IndexWithinArray + 1
            m_AlarmAckGroups = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray = IndexWithinArray + 1

            m_SetAlarmTextTag = CType(ValuesArray(IndexWithinArray), String)
            IndexWithinArray = IndexWithinArray + 1
            m_SetAlarmText = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray = IndexWithinArray + 1

            m_DailyTimeRangeDisable = CType(ValuesArray(IndexWithinArray), Boolean)
            IndexWithinArray = IndexWithinArray + 1
            m_DailyTimeRangeDisableStartHour = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray = IndexWithinArray + 1
            m_DailyTimeRangeDisableStartMinute = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray = IndexWithinArray + 1
            m_DailyTimeRangeDisableEndHour = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray = IndexWithinArray + 1
            m_DailyTimeRangeDisableEndMinute = CType(ValuesArray(IndexWithinArray), Integer)
            IndexWithinArray = IndexWithinArray + 1
            m_DateRangeDisable = CType(ValuesArray(IndexWithinArray), Boolean)
            IndexWithinArray = IndexWithinArray + 1
            m_DateRangeDisableStart = CType(ValuesArray(IndexWithinArray), Date)
            IndexWithinArray = IndexWithinArray + 1
            m_DateRangeDisableEnd = CType(ValuesArray(IndexWithinArray), Date)
            IndexWithinArray = IndexWithinArray + 1

            If VersionNumberLoadingFrom >= 3 Then
                m_AlarmEnableWithTag = CType(ValuesArray(IndexWithinArray), Boolean)
                IndexWithinArray = IndexWithinArray + 1
                m_AlarmEnableTag = CType(ValuesArray(IndexWithinArray), String)
                ' The "False" normalisation applies only to records older than version 7. Newer
                ' records keep whatever text was stored.
                If VersionNumberLoadingFrom < 7 Then
                    If m_AlarmEnableTag = "False" Then
                        m_AlarmEnableTag = ""
                    End If
                End If
                IndexWithinArray = IndexWithinArray + 1
            End If

            If VersionNumberLoadingFrom >= 4 Then
                Dim ROCAlarmType As Integer = CType(ValuesArray(IndexWithinArray), Integer)
                m_ROCAlarmType = ROCAlarmType
                IndexWithinArray = IndexWithinArray + 1
            End If

            If VersionNumberLoadingFrom >= 5 Then
                m_DigitalAlarmTextAppendTrue = CType(ValuesArray(IndexWithinArray), String)
                IndexWithinArray = IndexWithinArray + 1
                m_DigitalAlarmTextAppendFalse = CType(ValuesArray(IndexWithinArray), String)
                IndexWithinArray = IndexWithinArray + 1
            End If

            If VersionNumberLoadingFrom >= 6 Then
                m_SetAlarmTextCalculation = CType(ValuesArray(IndexWithinArray), String)
                IndexWithinArray = IndexWithinArray + 1
            End If

            If VersionNumberLoadingFrom >= 9 Then
                m_AlarmEnableWithTagOnFalse = CType(ValuesArray(IndexWithinArray), Boolean)
                IndexWithinArray = IndexWithinArray + 1
            End If
            ' Version 10 adds LatchEnable, the last entry that GetDataToStore writes.
            If VersionNumberLoadingFrom >= 10 Then
                m_LatchEnable = CType(ValuesArray(IndexWithinArray), Boolean)
                IndexWithinArray = IndexWithinArray + 1
            End If

            ' As in the other constructors, the group is already present from the earlier
            ' registration, so the ContainsKey check adds nothing.
            If m_AlarmGroup <> "" Then
                'Add alarm group to collection of alarm groups
                SyncLock colAlarmGroups
                    If colAlarmGroups.ContainsKey(m_AlarmGroup) = False Then
                        colAlarmGroups.Add(m_AlarmGroup, m_AlarmGroup)
                    End If
                End SyncLock
            End If
        Catch excep As Exception
            If m_LogErrors = True Then LogError("ClassParameterAlarm: New from file: Main Exception: " & excep.Message)
        End Try

        ' This sits outside the Try, so even after a failed conversion the index is moved to the
        ' end of the record and the next read stays aligned. Example: a version 10 record with its
        ' version at index 50 stores a size of 28, giving 78, one past LatchEnable at 77. Records
        ' older than version 8 have no size, so the index stays wherever reading stopped.
        If StructureSizeCorrected > -1 Then IndexWithinArray = IndexStart + StructureSizeCorrected

    End Sub

    ''' <summary>
    ''' Builds the flat form in the order the array constructor reads it. The layout is a success
    ''' flag, the version, the record length, then the fields.
    ''' </summary>
    Friend Function GetDataToStore() As List(Of Object)
        Try
            Dim ReturnValues As New List(Of Object)

            Dim VersionNumber As Integer = 10
            ' The leading True marks a valid record. The failure path returns False alone.
            ReturnValues.Add(True)
            ReturnValues.Add(VersionNumber)
            ' This is 2, the slot after the flag and the version. It holds -1 until every field
            ' has been added.
            Dim IndexForWriteLength As Integer = ReturnValues.Count
            ReturnValues.Add(-1)

            ReturnValues.Add(m_AlarmEnable)
            ReturnValues.Add(m_LogAsEvent)
            ReturnValues.Add(m_AlarmPriority)
            ReturnValues.Add(m_AlarmGroup)
            ReturnValues.Add(m_AlarmDelayTime)
            ReturnValues.Add(m_AlarmDeadband)
            ReturnValues.Add(m_EnableAlarmAck)
            ReturnValues.Add(m_AlarmAckGroups)

            ReturnValues.Add(m_SetAlarmTextTag)
            ReturnValues.Add(m_SetAlarmText)

            ReturnValues.Add(m_DailyTimeRangeDisable)
            ReturnValues.Add(m_DailyTimeRangeDisableStartHour)
            ReturnValues.Add(m_DailyTimeRangeDisableStartMinute)
            ReturnValues.Add(m_DailyTimeRangeDisableEndHour)
            ReturnValues.Add(m_DailyTimeRangeDisableEndMinute)
            ReturnValues.Add(m_DateRangeDisable)
            ReturnValues.Add(m_DateRangeDisableStart)
            ReturnValues.Add(m_DateRangeDisableEnd)

            ReturnValues.Add(m_AlarmEnableWithTag)
            ReturnValues.Add(m_AlarmEnableTag)

            Dim ROCAlarmType As Integer = m_ROCAlarmType
            ReturnValues.Add(ROCAlarmType)

            ReturnValues.Add(m_DigitalAlarmTextAppendTrue)
            ReturnValues.Add(m_DigitalAlarmTextAppendFalse)

            ReturnValues.Add(m_SetAlarmTextCalculation)

            ReturnValues.Add(m_AlarmEnableWithTagOnFalse)

            ReturnValues.Add(m_LatchEnable)

            ' For version 10 the list holds 29 entries, so 28 is stored: the entries from the
            ' version through LatchEnable, without the leading flag. This matches IndexStart plus
            ' size in the array constructor.
            ReturnValues.Item(IndexForWriteLength) = ReturnValues.Count - 1

            Return ReturnValues
        Catch excep As Exception
            ' On failure the list holds only False, with no version or fields. A reader should
            ' check the flag before handing the rest to the array constructor.
            Dim ReturnValues As New List(Of Object)
            ReturnValues.Add(False)
            If m_LogErrors = True Then LogError("ClassParameterAlarm: GetDataToStore: Main Exception: " & excep.Message)
            Return ReturnValues
        End Try
    End Function


End Class
