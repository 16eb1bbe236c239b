''' <summary>
''' Collects alarms for one instance GUID and logging group, filters them by priority range and
''' group lists when security is on, and packs them into send packets. Callers add alarms through
''' UpdateValue into a private concurrent buffer. PrepareSendData drains that buffer in one step,
''' filters it, and pushes a single packet onto the public SendQueue. UseProtobuf picks the packet
''' shape: an Alarm_Log_Packet object, or a flat Object array. The array has five header slots
''' followed by a fixed-width block per alarm, whose width comes from the version number and the
''' ZALDETOR flag. SetNewSecuritySettings swaps the filter and format at runtime, and the custom
''' serialization pair copies instance fields by name through reflection.
''' </summary>
<Serializable()>
Public Class ClassAlarmLogHostData
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Header slot 1 of every packet; PrepareSendData lifts it from 0 to 1 before building a
    ''' packet, so a packet never carries 0.
    ''' </summary>
    Private m_MatchingIndex As Integer = 0
    ''' <summary>
    ''' Count of leading slots in the Object-array packet: version, matching index, packet type,
    ''' GUID plus DB name, and alarm count.
    ''' </summary>
    Private m_NumberOfHeaderRows As Integer
    ''' <summary>
    ''' Width of each alarm's block in the Object-array packet, fixed in the constructor from the
    ''' version and the ZALDETOR flag; PrepareSendData writes block indices up to this value minus
    ''' 1, so the two must agree for each version.
    ''' </summary>
    Private m_NumberOfAlarmFields As Integer
    ''' <summary>
    ''' GUID and DB name joined with no separator; this joined value, not the bare GUID, is sent as
    ''' each packet's instance identifier.
    ''' </summary>
    Private m_OPCSystemsInstanceGUID_DBName As String
    Private m_OPCSystemsInstanceGUID As String
    Private m_DBName As String
    ''' <summary>
    ''' Copied from OEM_ZALDETOR at construction; when True each alarm carries five or eight extra
    ''' integer fields after the standard ones.
    ''' </summary>
    Private m_ZALDETORAeroTech As Boolean
    ''' <summary>
    ''' Protocol version from the caller; version 0, version 1, versions 2 to 4, and version 5 and
    ''' up each give a different alarm layout.
    ''' </summary>
    Private m_VersionNumber As Integer = 0

    ''' <summary>
    ''' When False, PrepareSendData forwards every buffered alarm and the priority bounds and group
    ''' lists below are not read.
    ''' </summary>
    Private m_CheckForSecurity As Boolean = False
    Private m_MinPriority As Integer
    ''' <summary>
    ''' Upper bound of the accepted priority range; PrepareSendData treats both bounds as inclusive.
    ''' </summary>
    Private m_MaxPriortiy As Integer

    'The two security lists
    Private m_GroupsDisableAll As Boolean
    ''' <summary>
    ''' Keys are upper-cased group names so lookups ignore case, and values keep the first spelling
    ''' added; read only when m_GroupsDisableAll is True.
    ''' </summary>
    Private m_GroupsIncludeList As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Same key scheme as the include list; read only when m_GroupsDisableAll is False, to drop the
    ''' listed groups.
    ''' </summary>
    Private m_GroupsDisableList As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Buffer filled by UpdateValue and emptied by PrepareSendData, which copies its contents out
    ''' and swaps in a fresh queue.
    ''' </summary>
    Private m_AlarmQueue As New System.Collections.Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Finished packets, each either a BrilaRel.Alarm_Log_Packet or an Object array, depending on
    ''' UseProtobuf when PrepareSendData ran.
    ''' </summary>
    Public SendQueue As New System.Collections.Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Chooses between the protobuf packet and the flat Object array in PrepareSendData; changing
    ''' it through SetNewSecuritySettings empties SendQueue.
    ''' </summary>
    Friend UseProtobuf As Boolean

    ''' <summary>
    ''' Fixes the packet layout and the security filter. Any exception is only logged, so a failure
    ''' partway through leaves only the fields set before it.
    ''' </summary>
    Public Sub New(OPCSystemsInstanceGUID As String, DBName As String, Version As Integer, localCheckForSecurity As Boolean, localMinPriority As Integer, _
                   localMaxPriority As Integer, localGroupsDisableAll As Boolean, localGroupsIncludeList() As String, localGroupsDisableList() As String, _
                   localUseProtobuf As Boolean)
        Try
            UseProtobuf = localUseProtobuf

            m_VersionNumber = Version

            ' Five header slots, matching the five assignments at the top of the Object-array path
            ' in PrepareSendData.
            m_NumberOfHeaderRows = 5

            If OEM_ZALDETOR Then
                'ZALDETOR
                'num rows, matching index, host data instance guid+db name, siteid, networknode,remotescadahostingname, alarmid, alarmtype, group, priority, active, acked, timedelay, alarmvalue, clearedvalue, 
                'alarmdatetime, clearedtime, ackedtime, AckedUser, Modify field count here

                If m_VersionNumber >= 5 Then
                    ' ZALDETOR, version 5 and up: 18 standard fields plus 8 extra integers
                    ' starting at block slot 18.
                    m_NumberOfAlarmFields = 26
                ElseIf m_VersionNumber = 0 Then
                    ' Version 0: 13 standard fields plus 5 extra integers starting at block slot
                    ' 13.
                    m_NumberOfAlarmFields = 18
                ElseIf m_VersionNumber = 1 Then
                    ' Version 1: 14 standard fields, adding AckedUser, plus 5 extra integers
                    ' starting at slot 14.
                    m_NumberOfAlarmFields = 19
                Else
                    ' Versions 2 to 4: 14 standard fields plus 8 extra integers; e.g. a two-alarm
                    ' packet is 5 + 2 * 22 = 49 slots.
                    m_NumberOfAlarmFields = 22
                End If

                m_ZALDETORAeroTech = True
            Else
                'num rows, matching index, host data instance guid+db name, siteid, alarmid, alarmtype, group, priority, active, acked, timedelay, alarmvalue, clearedvalue,
                'alarmdatetime, clearedtime, ackedtime, AckedUser, Modify field count here
                If m_VersionNumber >= 5 Then
                    ' Non-ZALDETOR, version 5 and up: block slots 0 to 17, ending with units,
                    ' limit, document and comment.
                    m_NumberOfAlarmFields = 18
                ElseIf m_VersionNumber = 0 Then
                    ' Version 0 has no AckedUser slot, so its blocks stop at slot 12.
                    m_NumberOfAlarmFields = 13
                Else
                    ' Versions 1 to 4 add AckedUser at block slot 13.
                    m_NumberOfAlarmFields = 14
                End If

                m_ZALDETORAeroTech = False
            End If

            Me.m_OPCSystemsInstanceGUID_DBName = OPCSystemsInstanceGUID & DBName
            Me.m_OPCSystemsInstanceGUID = OPCSystemsInstanceGUID
            Me.m_DBName = DBName

            'Set our security settings
            Me.m_CheckForSecurity = localCheckForSecurity
            ' With security off, the priority bounds and group lists keep their initial values.
            If Me.m_CheckForSecurity = True Then
                'We have security settings

                'Now the two numbers
                Me.m_MinPriority = localMinPriority
                Me.m_MaxPriortiy = localMaxPriority

                'Disable all flag
                Me.m_GroupsDisableAll = localGroupsDisableAll

                'Now add the groups to the first list
                Dim tempString As String
                ' A Nothing array adds no groups; with m_GroupsDisableAll True that leaves the
                ' include list empty, so every alarm is filtered out.
                If localGroupsIncludeList Is Nothing = False Then
                    For Each tempString In localGroupsIncludeList
                        ' Names differing only in case collapse to one key; a Nothing entry throws
                        ' on ToUpper, and the Catch below then skips the remaining groups.
                        If Me.m_GroupsIncludeList.ContainsKey(tempString.ToUpper) = False Then
                            Me.m_GroupsIncludeList.Add(tempString.ToUpper, tempString)
                        End If
                    Next
                End If

                'Now add the groups to the second list
                If localGroupsDisableList Is Nothing = False Then
                    For Each tempString In localGroupsDisableList
                        ' Same case-insensitive de-duplication as the include list.
                        If Me.m_GroupsDisableList.ContainsKey(tempString.ToUpper) = False Then
                            Me.m_GroupsDisableList.Add(tempString.ToUpper, tempString)
                        End If
                    Next
                End If

            End If

        Catch ex As Exception
            ' Errors are written only when m_LogErrors is set; otherwise they are dropped
            ' silently.
            If m_LogErrors Then
                LogError("ClassAlarmLogHostData: New: Main Exception: " & ex.Message)

            End If
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the filter and packet format at runtime. Unlike the constructor, it clears both
    ''' group lists before refilling them, so groups from an earlier call do not linger. When
    ''' security is turned off, the old lists and bounds stay in place but are not read.
    ''' </summary>
    Friend Sub SetNewSecuritySettings(localCheckForSecurity As Boolean, localMinPriority As Integer, localMaxPriority As Integer, localGroupsDisableAll As Boolean, _
                                      localGroupsIncludeList() As String, localGroupsDisableList() As String, _
                   localUseProtobuf As Boolean)
        Try
            ' Switching format replaces SendQueue, so packets already queued in the old shape are
            ' dropped instead of sent.
            If UseProtobuf <> localUseProtobuf Then
                SyncLock Me.SendQueue
                    'If we are swapping, delete everything in the queue
                    Me.SendQueue = New System.Collections.Concurrent.ConcurrentQueue(Of Object)
                End SyncLock
            End If
            UseProtobuf = localUseProtobuf

            'Set our security settings
            Me.m_CheckForSecurity = localCheckForSecurity
            If Me.m_CheckForSecurity = True Then
                'We have security settings

                'Now the two numbers
                Me.m_MinPriority = localMinPriority
                Me.m_MaxPriortiy = localMaxPriority

                'Disable all flag
                Me.m_GroupsDisableAll = localGroupsDisableAll

                'Clear the first list
                Me.m_GroupsIncludeList.Clear()

                'Now add the groups to the first list
                Dim tempString As String
                ' Refilled the same way as in the constructor; a Nothing array leaves the list
                ' empty.
                If localGroupsIncludeList Is Nothing = False Then
                    For Each tempString In localGroupsIncludeList
                        If Me.m_GroupsIncludeList.ContainsKey(tempString.ToUpper) = False Then
                            Me.m_GroupsIncludeList.Add(tempString.ToUpper, tempString)
                        End If
                    Next
                End If

                'Clear out the second list
                Me.m_GroupsDisableList.Clear()

                'Now add the groups to the second list
                If localGroupsDisableList Is Nothing = False Then
                    For Each tempString In localGroupsDisableList
                        If Me.m_GroupsDisableList.ContainsKey(tempString.ToUpper) = False Then
                            Me.m_GroupsDisableList.Add(tempString.ToUpper, tempString)
                        End If
                    Next
                End If

            End If

        Catch ex As Exception
            If m_LogErrors Then
                LogError("ClassAlarmLogHostData: SetNewSecuritySettings: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Bare GUID, without the DB name that packet headers append.
    ''' </summary>
    Public ReadOnly Property InstanceGUID() As String
        Get
            Return Me.m_OPCSystemsInstanceGUID
        End Get
    End Property

    ''' <summary>
    ''' Returns the DB name passed to the constructor.
    ''' </summary>
    Public ReadOnly Property LoggingGroupName() As String
        Get
            Return Me.m_DBName
        End Get
    End Property

    ''' <summary>
    ''' Only buffers the alarm; filtering and formatting wait until PrepareSendData runs.
    ''' </summary>
    Friend Sub UpdateValue(ByVal localAlarm As ClassAlarm)
        SyncLock Me.m_AlarmQueue
            'This queue is either buffered or directly tied to SendQueue
            Me.m_AlarmQueue.Enqueue(localAlarm)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Drains the alarm buffer into one packet and enqueues it on SendQueue. It also runs with
    ''' nothing buffered, producing a packet whose alarm count is 0.
    ''' </summary>
    Friend Sub PrepareSendData()
        If m_MatchingIndex = 0 Then
            m_MatchingIndex = 1
        End If

        Try
            Dim tempAlarm As ClassAlarm
            Dim numAlarms As Integer
            ' Block slot where the ZALDETOR extra integers start: 13 for version 0, 14 for
            ' versions 1 to 4, 18 for version 5 and up. These equal the non-ZALDETOR field counts,
            ' so the extras follow the standard fields directly.
            Dim additionalOffset As Integer = 13 'ZALDETOR

            If Me.m_VersionNumber >= 5 Then
                additionalOffset = 18
            ElseIf Me.m_VersionNumber > 0 Then
                additionalOffset = 14
            End If

            Dim tempQueueData() As ClassAlarm = {}
            SyncLock Me.m_AlarmQueue
                ' With an empty buffer this is ReDim(0 To -1), a zero-length array, and the buffer
                ' is left in place.
                ReDim tempQueueData(0 To Me.m_AlarmQueue.Count - 1)
                If Me.m_AlarmQueue.Count > 0 Then
                    ' The copied alarms leave the buffer by swapping in a new queue rather than by
                    ' dequeuing them one by one.
                    Me.m_AlarmQueue.CopyTo(tempQueueData, 0)
                    Me.m_AlarmQueue = New Collections.Concurrent.ConcurrentQueue(Of Object)
                End If
            End SyncLock

            ' An alarm is kept only if its priority lies within m_MinPriority to m_MaxPriortiy
            ' inclusive and its group passes the list test; e.g. with bounds 1 and 500, an alarm
            ' of priority 600 is dropped before groups are checked.
            If m_CheckForSecurity = True Then
                'Need to filter out data here and remove data that isn't wanted
                Dim newListSecurity As New List(Of ClassAlarm)
                Dim CheckAlarmForSendStatus As Boolean

                ' Surviving alarms keep their original buffer order.
                For Each tempAlarm In tempQueueData
                    CheckAlarmForSendStatus = False

                    'First check our min and max priority
                    If tempAlarm.Priority >= m_MinPriority AndAlso tempAlarm.Priority <= m_MaxPriortiy Then
                        'The priority is within the range, we need to check the groups

                        If m_GroupsDisableAll = True Then
                            'We are only using the groups in the INCLUDE list, disable the rest
                            If Me.m_GroupsIncludeList.ContainsKey(tempAlarm.Group.ToUpper) Then
                                ' DisableAll mode: only groups named in the include list pass,
                                ' compared in upper case.
                                CheckAlarmForSendStatus = True
                            End If
                        Else
                            'We are using all groups, and will only be disabling select ones
                            If Me.m_GroupsDisableList.ContainsKey(tempAlarm.Group.ToUpper) Then
                                'We match one in the disable list and we are disabling groups

                            Else
                                ' Normal mode: every group passes unless it appears in the disable
                                ' list.
                                CheckAlarmForSendStatus = True
                            End If
                        End If

                    End If

                    If CheckAlarmForSendStatus = True Then
                        'We have passed all requirements needed to send this alarm
                        newListSecurity.Add(tempAlarm)
                    End If

                Next

                'Set this back to main list
                tempQueueData = newListSecurity.ToArray
            End If

            ' Count after filtering; it sizes the Object array and fills header slot 4.
            numAlarms = tempQueueData.GetLength(0)

            If UseProtobuf Then
                ' Protobuf path: the same content as the Object array, but carried in named
                ' fields.
                Dim ProtobufData As New BrilaRel.Alarm_Log_Packet
                If Me.m_VersionNumber >= 5 Then
                    ProtobufData.Version = m_VersionNumber
                Else
                    ' Versions below 5 are all labelled 2, the same as header slot 0 of the Object
                    ' array.
                    ProtobufData.Version = 2
                End If
                ProtobufData.MatchingIndex = m_MatchingIndex
                ProtobufData.PacketType = enumAlarmLogPacketType.AddAlarm
                ProtobufData.InstanceGUID = m_OPCSystemsInstanceGUID_DBName

                'ClassAlarm
                'AlarmID, Alarm type, Group, priority, Text, Activ, Acked, Timedelay, Alarm value, alarm greeted value,
                'alarmDateTime, Acked date time, Cleared date time, ackeduser, units, alarm limit, document, comment

                Dim ListOfAlarms As New List(Of BrilaRel.Alarm_Log_Data)
                For Each tempAlarm In tempQueueData

                    'Protobuf Data
                    'Strings
                    'Message class name system manager name datetimeqc areaname cellgroupname
                    'ObjectName alarmid name UNC group computer
                    'Double? limit value
                    'int priority
                    'bool acked active

                    Dim TempProtobufAlarm As New BrilaRel.Alarm_Log_Data
                    TempProtobufAlarm.AlarmID = tempAlarm.AlarmID
                    TempProtobufAlarm.AlarmType = tempAlarm.AlarmType
                    TempProtobufAlarm.Group = tempAlarm.Group
                    TempProtobufAlarm.Priority = tempAlarm.Priority
                    TempProtobufAlarm.Text = tempAlarm.Text
                    TempProtobufAlarm.Active = tempAlarm.Active
                    TempProtobufAlarm.Acked = tempAlarm.Acked
                    TempProtobufAlarm.TimeDelay = tempAlarm.TimeDelay
                    TempProtobufAlarm.AlarmValue = tempAlarm.AlarmValue
                    TempProtobufAlarm.AlarmDateTime = tempAlarm.AlarmDateTime
                    ' Cleared value and time are set only for inactive alarms, with
                    ' ClearedValueIncluded marking that they are present.
                    If tempAlarm.Active = False Then
                        TempProtobufAlarm.ClearedValueIncluded = True
                        TempProtobufAlarm.ClearedValue = tempAlarm.ClearedValue
                        TempProtobufAlarm.ClearedDateTime = tempAlarm.ClearedDateTime
                    End If
                    ' Acked time is likewise set only for acked alarms.
                    If tempAlarm.Acked = True Then
                        TempProtobufAlarm.AckedDateIncluded = True
                        TempProtobufAlarm.AckedDateTime = tempAlarm.AckedDateTime
                    End If
                    ' AckedUser exists from version 1 up; unacked alarms send an empty string.
                    If Me.m_VersionNumber > 0 Then
                        'Ackeduser
                        If tempAlarm.Acked = True Then
                            TempProtobufAlarm.AckedUser = tempAlarm.AckedUser
                        Else
                            TempProtobufAlarm.AckedUser = ""
                        End If
                    End If

                    If Me.m_VersionNumber >= 5 Then
                        'Units, alarm limit, document, comment
                        TempProtobufAlarm.Units = tempAlarm.Units
                        TempProtobufAlarm.AlarmLimit = tempAlarm.AlarmLimit
                        TempProtobufAlarm.Document = tempAlarm.Document
                        TempProtobufAlarm.Comment = tempAlarm.Comment
                    End If
                    ' Integers 06 to 08 are added only from version 2 up, mirroring the field
                    ' counts set in the constructor.
                    If Me.m_ZALDETORAeroTech = True Then
                        '8 extra fields, that may be more in the future
                        TempProtobufAlarm.AdditionalAlarmLogDataInteger01 = tempAlarm.AdditionalAlarmLogDataInteger01
                        TempProtobufAlarm.AdditionalAlarmLogDataInteger02 = tempAlarm.AdditionalAlarmLogDataInteger02
                        TempProtobufAlarm.AdditionalAlarmLogDataInteger03 = tempAlarm.AdditionalAlarmLogDataInteger03
                        TempProtobufAlarm.AdditionalAlarmLogDataInteger04 = tempAlarm.AdditionalAlarmLogDataInteger04
                        TempProtobufAlarm.AdditionalAlarmLogDataInteger05 = tempAlarm.AdditionalAlarmLogDataInteger05
                        If Me.m_VersionNumber > 1 Then
                            TempProtobufAlarm.AdditionalAlarmLogDataInteger06 = tempAlarm.AdditionalAlarmLogDataInteger06
                            TempProtobufAlarm.AdditionalAlarmLogDataInteger07 = tempAlarm.AdditionalAlarmLogDataInteger07
                            TempProtobufAlarm.AdditionalAlarmLogDataInteger08 = tempAlarm.AdditionalAlarmLogDataInteger08
                        End If
                    End If

                    ListOfAlarms.Add(TempProtobufAlarm)
                Next
                ProtobufData.Alarms = ListOfAlarms.ToArray
                ' One packet per call, holding all filtered alarms.
                SyncLock Me.SendQueue
                    Me.SendQueue.Enqueue(ProtobufData)
                End SyncLock
            Else
                'Create a new array that will equal the number of rows x number of alarms
                Dim index As Integer = 0
                ' Size is the header plus one block per alarm; e.g. non-ZALDETOR version 3 with 4
                ' alarms gives 5 + 4 * 14 = 61 slots, indices 0 to 60.
                Dim ListOfRowData(0 To Me.m_NumberOfHeaderRows + (numAlarms * Me.m_NumberOfAlarmFields) - 1) As Object

                'Populate all of the header data
                If Me.m_VersionNumber >= 5 Then
                    ' Slot 0 holds the version for 5 and up, otherwise the fixed value 2.
                    ListOfRowData(0) = CInt(m_VersionNumber)
                Else
                    ListOfRowData(0) = 2
                End If

                ListOfRowData(1) = m_MatchingIndex
                ListOfRowData(2) = enumAlarmLogPacketType.AddAlarm
                ListOfRowData(3) = m_OPCSystemsInstanceGUID_DBName
                ' The alarm count lets a reader step through the following blocks of
                ' m_NumberOfAlarmFields slots each.
                ListOfRowData(4) = numAlarms


                'Now cycle through each alarm and populate its associated data
                For Each tempAlarm In tempQueueData
                    'Add an alarms worth of information
                    ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 0) = tempAlarm.AlarmID
                    ' The block for alarm n starts at 5 + n * m_NumberOfAlarmFields; e.g. with 14
                    ' fields the second alarm, index 1, fills slots 19 to 32.
                    ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 1) = tempAlarm.AlarmType
                    ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 2) = tempAlarm.Group
                    ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 3) = tempAlarm.Priority
                    ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 4) = tempAlarm.Text
                    ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 5) = tempAlarm.Active
                    ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 6) = tempAlarm.Acked
                    ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 7) = tempAlarm.TimeDelay
                    ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 8) = tempAlarm.AlarmValue
                    ' Slots 9 and 11 are Nothing for an active alarm, and slot 12 is Nothing for
                    ' an unacked one.
                    If tempAlarm.Active = False Then
                        ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 9) = tempAlarm.ClearedValue
                    Else
                        ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 9) = Nothing
                    End If
                    ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 10) = tempAlarm.AlarmDateTime
                    If tempAlarm.Active = False Then
                        ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 11) = tempAlarm.ClearedDateTime
                    Else
                        ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 11) = Nothing
                    End If
                    If tempAlarm.Acked = True Then
                        ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 12) = tempAlarm.AckedDateTime
                    Else
                        ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 12) = Nothing
                    End If
                    ' Slot 13 is written only from version 1, matching the 13-field version-0
                    ' layout.
                    If Me.m_VersionNumber > 0 Then
                        'Ackeduser
                        If tempAlarm.Acked = True Then
                            ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 13) = tempAlarm.AckedUser
                        Else
                            ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 13) = ""
                        End If
                    End If

                    If Me.m_VersionNumber >= 5 Then
                        'Units, alarm limit, document, comment
                        ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 14) = tempAlarm.Units
                        ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 15) = tempAlarm.AlarmLimit
                        ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 16) = tempAlarm.Document
                        ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + 17) = tempAlarm.Comment
                    End If

                    ' Extras start at additionalOffset; e.g. ZALDETOR version 3 puts integers 01
                    ' to 08 at block slots 14 to 21, filling its 22-field block exactly.
                    If Me.m_ZALDETORAeroTech = True Then
                        '8 extra fields, that may be more in the future
                        ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + additionalOffset) = tempAlarm.AdditionalAlarmLogDataInteger01
                        ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + additionalOffset + 1) = tempAlarm.AdditionalAlarmLogDataInteger02
                        ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + additionalOffset + 2) = tempAlarm.AdditionalAlarmLogDataInteger03
                        ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + additionalOffset + 3) = tempAlarm.AdditionalAlarmLogDataInteger04
                        ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + additionalOffset + 4) = tempAlarm.AdditionalAlarmLogDataInteger05
                        ' Version 1 gets only five extras, since its 19-field block is offset 14
                        ' plus 5.
                        If Me.m_VersionNumber > 1 Then
                            ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + additionalOffset + 5) = tempAlarm.AdditionalAlarmLogDataInteger06
                            ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + additionalOffset + 6) = tempAlarm.AdditionalAlarmLogDataInteger07
                            ListOfRowData(Me.m_NumberOfHeaderRows + (index * Me.m_NumberOfAlarmFields) + additionalOffset + 7) = tempAlarm.AdditionalAlarmLogDataInteger08
                        End If
                    End If

                    ' Moves to the next block; index counts only alarms that survived filtering.
                    index += 1
                Next

                SyncLock Me.SendQueue
                    Me.SendQueue.Enqueue(ListOfRowData)
                End SyncLock
            End If
        Catch ex As Exception
            'Probably log something here
            If m_LogErrors Then
                ' On an exception, no packet is enqueued for this call, and the drained alarms are
                ' not put back into the buffer.
                LogError("ClassAlarmLogHostData: PrepareSendData: Main Exception: " & ex.Message)

            End If
        End Try
    End Sub

    ''' <summary>
    ''' Deserialization constructor: walks each stored name/value pair and writes it to the
    ''' same-named instance field through reflection. Field initializers still run first, so fields
    ''' absent from the data keep their defaults, and names with no matching field are ignored.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Dim sEnum As System.Runtime.Serialization.SerializationInfoEnumerator = info.GetEnumerator()

        Dim thisType As Type = Me.GetType()

        While (sEnum.MoveNext())
            Try
                Dim field As System.Reflection.FieldInfo = thisType.GetField(sEnum.Name, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)

                If field IsNot Nothing Then
                    Dim val As Object = sEnum.Value
                    Dim fType As Type = field.FieldType

                    ' List(Of Object) fields accept an ArrayList by copying its items in order; a
                    ' value of any other type leaves the field unchanged.
                    If fType Is GetType(System.Collections.Generic.List(Of Object)) Then
                        'Handles mismatch between ArrayList and List
                        If TypeOf val Is System.Collections.ArrayList Then
                            Dim al As System.Collections.ArrayList = CType(val, System.Collections.ArrayList)
                            Dim lst As New System.Collections.Generic.List(Of Object)(al.Count)
                            For Each it As Object In al
                                lst.Add(it)
                            Next
                            field.SetValue(Me, lst)
                        ElseIf TypeOf val Is System.Collections.Generic.List(Of Object) Then
                            field.SetValue(Me, val)
                        Else
                            'No known conversion
                        End If
                    ElseIf fType Is GetType(System.Collections.Generic.Dictionary(Of String, Object)) Then
                        'Handles mismatch between HashTable and Dictionary
                        If TypeOf val Is System.Collections.Hashtable Then
                            ' Hashtable keys become strings through ToString, so keys with the
                            ' same text collapse to the last one enumerated.
                            Dim al As System.Collections.Hashtable = CType(val, System.Collections.Hashtable)
                            Dim lst As New System.Collections.Generic.Dictionary(Of String, Object)(al.Count)
                            For Each ky As Object In al.Keys
                                lst(ky.ToString()) = al(ky)
                            Next
                            field.SetValue(Me, lst)
                        ElseIf TypeOf val Is System.Collections.Generic.Dictionary(Of String, Object) Then
                            field.SetValue(Me, val)
                        Else
                            'No known conversion
                        End If
                    Else
                        Try
                            ' Any other field takes the value as is; a type mismatch throws, and
                            ' the field keeps its initial value.
                            field.SetValue(Me, val)
                        Catch
                        End Try
                    End If
                End If
            Catch

            End Try

        End While


    End Sub

    ''' <summary>
    ''' Writes every instance field, public or not, under its own name, which is the name the
    ''' deserialization constructor looks up; a field that fails to add is skipped without error.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, _
      ByVal context As System.Runtime.Serialization.StreamingContext) _
      Implements System.Runtime.Serialization.ISerializable.GetObjectData
        For Each fld As System.Reflection.FieldInfo In Me.GetType.GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
            Try
                info.AddValue(fld.Name, fld.GetValue(Me))
            Catch
            End Try
        Next

    End Sub
End Class
