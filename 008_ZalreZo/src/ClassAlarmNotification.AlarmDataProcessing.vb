' Keeps four tables of alarms, split by active and acknowledged state, for one notification
' object, and mirrors their sizes into configured tags. ProcessValues filters each incoming batch
' by state, priority, group and alarm type, and adds or removes entries through AddAlarm and
' RemoveAlarm. When the product is licensed, it then flushes the tag writes that are pending.
' CheckForOldAlarmsInTimePeriod and CheckForAlarmsStillActiveOverTimePeriod only recount and set
' the m_Needs flags, so their results reach the tags on the next ProcessValues batch.
' StopAllAlarmData and RefreshAllAlarmData empty the tables when notification stops or must be
' rebuilt.
Option Explicit On

Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Linq

Partial Public Class ClassAlarmNotification
    Implements System.Runtime.Serialization.ISerializable

#Region "Class Data Members"

    '******************************************
    'Class Data Members
    '******************************************

    Private m_SystemError05 As Boolean
    ''' <summary>
    ''' Set when ProcessValues throws and cleared on its next clean pass. Like m_SystemError05 for
    ''' StopAllAlarmData, this makes the failure (code 6) and the matching "OK" entry each get
    ''' logged once, not on every call.
    ''' </summary>
    Private m_SystemError06 As Boolean
    ''' <summary>
    ''' Set when CheckForOldAlarmsInTimePeriod throws (code 7). It is cleared, with an "OK" log,
    ''' only by a later call that reaches the end of the method, not by one that exits early.
    ''' </summary>
    Private m_SystemError07 As Boolean

    'Settings (what to include when notifying)

    'Lists to be notified about

    'Tag settings

    'Tag counts

    'Special numeric tag values

    'Hashtable of which remote scadas to notify about

#End Region

#Region "Class Private Functions"

    '******************************************
    '  Class Private Functions
    '******************************************

    Private Sub StopAllAlarmData()
        ' Runs only when notification or the runtime is off; while both are active the tables are
        ' kept and nothing is zeroed.
        If m_NotificationActive And m_OPCSystemsRuntimeActive Then Exit Sub
        Try
            If OASLogs.m_LogTransactionsAlarmNotification = True Then  'Log Transactions What is the Objects state at shutdown 
                OASLogs.LogTransaction("ClassAlarmNotification: " & m_Name & " StopAllAlarmData")
            End If
            ' Each table is cleared under its own lock, one at a time, so this never holds two
            ' table locks at once.
            SyncLock m_HashTableActiveNotAcked
                m_HashTableActiveNotAcked.Clear()
            End SyncLock
            SyncLock m_HashTableActiveAcked
                m_HashTableActiveAcked.Clear()
            End SyncLock
            SyncLock m_HashTableNotActiveNotAcked
                m_HashTableNotActiveNotAcked.Clear()
            End SyncLock
            SyncLock m_HashTableNotActiveAcked
                m_HashTableNotActiveAcked.Clear()
            End SyncLock

            'Turn off all alarm tags and zero counts
            If m_UseTagValueForActiveAlarms And (m_TagForActiveAlarms <> "") Then OASWriteTagValues.AddWriteValue(m_TagForActiveAlarms, False)
            ' With the line above, this sets each enabled state tag back to its idle value: False
            ' for the boolean tags and 0 for the count tags. A tag is skipped when its Use flag is
            ' off or its name is empty.
            If m_UseTagValueForActiveAlarmsCount And (m_TagForActiveAlarmsCount <> "") Then OASWriteTagValues.AddWriteValue(m_TagForActiveAlarmsCount, 0)
            If m_UseTagValueForActiveNotAckedAlarms And (m_TagForActiveNotAckedAlarms <> "") Then OASWriteTagValues.AddWriteValue(m_TagForActiveNotAckedAlarms, False)
            If m_UseTagValueForActiveNotAckedAlarmsCount And (m_TagForActiveNotAckedAlarmsCount <> "") Then OASWriteTagValues.AddWriteValue(m_TagForActiveNotAckedAlarmsCount, 0)
            If m_UseTagValueForActiveAckedAlarms And (m_TagForActiveAckedAlarms <> "") Then OASWriteTagValues.AddWriteValue(m_TagForActiveAckedAlarms, False)
            If m_UseTagValueForActiveAckedAlarmsCount And (m_TagForActiveAckedAlarmsCount <> "") Then OASWriteTagValues.AddWriteValue(m_TagForActiveAckedAlarmsCount, 0)
            If m_UseTagValueForNotActiveNotAckedAlarms And (m_TagForNotActiveNotAckedAlarms <> "") Then OASWriteTagValues.AddWriteValue(m_TagForNotActiveNotAckedAlarms, False)
            If m_UseTagValueForNotActiveNotAckedAlarmsCount And (m_TagForNotActiveNotAckedAlarmsCount <> "") Then OASWriteTagValues.AddWriteValue(m_TagForNotActiveNotAckedAlarmsCount, 0)
            If m_UseTagValueForNotActiveAckedAlarms And (m_TagForNotActiveAckedAlarms <> "") Then OASWriteTagValues.AddWriteValue(m_TagForNotActiveAckedAlarms, False)
            If m_UseTagValueForNotActiveAckedAlarmsCount And (m_TagForNotActiveAckedAlarmsCount <> "") Then OASWriteTagValues.AddWriteValue(m_TagForNotActiveAckedAlarmsCount, 0)

            If OASLogs.m_LogTransactionsAlarmNotification = True Then  'Log Transactions What is the Objects state at shutdown 
                OASLogs.LogTransaction("ClassAlarmNotification: " & m_Name & " StopAllAlarmData")
            End If

            ' An "OK" entry is logged only when an earlier call failed, which closes that error
            ' once without repeating it on every stop.
            If m_SystemError05 Then
                m_SystemError05 = False
                OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "StopAllAlarmData", 5, "StopAllAlarmData: OK", False, False, "")
            End If

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "StopAllAlarmData", 5, "StopAllAlarmData: Main Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))

            ' The flag makes the next successful call log recovery under the same error code 5.
            m_SystemError05 = True
            If OASLogs.m_LogTransactionsAlarmNotification = True Then
                OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " StopAllAlarmData: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Unlike StopAllAlarmData, this works only while both notification and the runtime are active.
    ''' It empties the tables and sets NeedsAllAlarms so that the tables can be filled again from a
    ''' full set of alarms.
    ''' </summary>
    Private Sub RefreshAllAlarmData(ByVal FullRefresh As Boolean)
        If m_NotificationActive = False Then Exit Sub
        If m_OPCSystemsRuntimeActive = False Then Exit Sub
        ' Each clear has its own Try, so a failure on one table still lets the others be cleared
        ' and NeedsAllAlarms be set.
        Try
            SyncLock m_HashTableActiveNotAcked
                m_HashTableActiveNotAcked.Clear()
            End SyncLock
        Catch
        End Try
        Try
            SyncLock m_HashTableActiveAcked
                m_HashTableActiveAcked.Clear()
            End SyncLock
        Catch
        End Try
        Try
            SyncLock m_HashTableNotActiveNotAcked
                m_HashTableNotActiveNotAcked.Clear()
            End SyncLock
        Catch
        End Try
        Try
            SyncLock m_HashTableNotActiveAcked
                m_HashTableNotActiveAcked.Clear()
            End SyncLock
        Catch
        End Try
        ' Set even when a clear failed, so a refresh is still requested.
        NeedsAllAlarms = True
    End Sub

    ''' <summary>
    ''' Handles a batch of alarm records from one network node and remote host, and only when that
    ''' key is registered in m_NetworkNodesAsRemoteSCADAHost. Records that pass every filter are
    ''' added or updated in the tables; every other record is removed. A record that used to qualify
    ''' (for example, it changed state or priority) therefore drops out of the tables.
    ''' </summary>
    Friend Sub ProcessValues(ByVal NetworkNodeAndRemotSCADAHost As String, ByVal AlarmDataArray() As ClassAlarmNotificationData)
        Dim ArraySize As Integer
        Dim FoundInGroup As Boolean
        Dim Ok As Boolean

        If m_NotificationActive = False Then Exit Sub
        If m_OPCSystemsRuntimeActive = False Then Exit Sub

        Try

            ' A batch from an unregistered node and host pair is ignored completely: no tables
            ' change and no tags are written.
            If m_NetworkNodesAsRemoteSCADAHost.ContainsKey(NetworkNodeAndRemotSCADAHost) = False Then Exit Sub

            'Process All Alarms
            ArraySize = 0
            ' The locks are nested in a fixed order. Any other code that locks more than one of
            ' these tables should take them in the same order, or two threads could deadlock.
            SyncLock m_HashTableActiveNotAcked
                SyncLock m_HashTableActiveAcked

                    SyncLock m_HashTableNotActiveNotAcked
                        SyncLock m_HashTableNotActiveNotAcked

                            Dim Data As ClassAlarmNotificationData
                            For Each Data In AlarmDataArray
                                ' A bad record is skipped by the empty Catch, and the rest of the
                                ' batch is still processed.
                                Try
                                    Ok = False
                                    ' The record's Active and Acked combination must be one that
                                    ' is enabled. For example, an active, acknowledged alarm
                                    ' passes only when m_IncludeActiveAckedAlarm is True.
                                    If ((Data.Active = True) And (Data.Acked = False) And m_IncludeActiveAlarm) _
                                    Or ((Data.Active = True) And (Data.Acked = True) And m_IncludeActiveAckedAlarm) _
                                    Or ((Data.Active = False) And (Data.Acked = False) And m_IncludeNotActiveAlarm) _
                                                Or ((Data.Active = False) And (Data.Acked = True) And m_IncludeNotActiveAckedAlarm) Then

                                        ' The priority range is inclusive at both ends. With min
                                        ' 100 and max 500, priority 500 passes, while 501 fails
                                        ' and the record is removed.
                                        If (Data.Priority >= m_MinPriority) And (Data.Priority <= m_MaxPriority) Then

                                            'Check to see if this alarm is in the selected alarm groups as long as the list is not empty
                                            FoundInGroup = False
                                            ' An empty group collection means no group filter, so
                                            ' every group passes. Otherwise Data.Group must be a
                                            ' key in it.
                                            If m_colAlarmGroups.Count < 1 Then
                                                FoundInGroup = True
                                            Else
                                                SyncLock m_colAlarmGroups
                                                    If m_colAlarmGroups.ContainsKey(Data.Group) = True Then
                                                        FoundInGroup = True
                                                    End If
                                                End SyncLock
                                            End If

                                            If FoundInGroup = True Then
                                                ' Only the listed type strings can be accepted. Any
                                                ' other AlarmType leaves Ok False, so that record is
                                                ' always removed.
                                                Select Case Data.AlarmType
                                                    Case "System"
                                                        Ok = m_IncludeSystemAlarm
                                                    Case "Tag Event"
                                                        Ok = m_IncludeTagEvents
                                                    Case "Operator Event"
                                                        Ok = m_IncludeOperatorEvents
                                                    Case "OPC"
                                                        Ok = m_IncludeOPCAlarm
                                                    Case "Tag Client"
                                                        Ok = m_IncludeTagClientAlarm
                                                    Case "High High"
                                                        Ok = m_IncludeHighHighAlarm
                                                    Case "High"
                                                        Ok = m_IncludeHighAlarm
                                                    Case "Low"
                                                        Ok = m_IncludeLowAlarm
                                                    Case "Low Low"
                                                        Ok = m_IncludeLowLowAlarm
                                                    Case "Digital"
                                                        Ok = m_IncludeDigitalAlarm
                                                    Case "ROC"
                                                        Ok = m_IncludeROCAlarm
                                                End Select
                                            End If

                                        End If
                                    End If

                                    ' ArraySize counts only the accepted records. It later gates
                                    ' the license-state alarm, so a batch where nothing passes
                                    ' sends no license alarm.
                                    If Ok = True Then
                                        AddAlarm(Data.NetworkNode, Data.RemoteSCADAHostingName, Data.AlarmID, Data.AlarmType, Data.Group, Data.Priority, Data.AlarmText, Data.Active, Data.Acked, Data.DelayTime,
                                                Data.AlarmValue, Data.ClearedValue, Data.AlarmDateTime, Data.ClearedDateTime, Data.AckedDateTime,
                                                Data.AlarmLimit, Data.Document, Data.Comment)
                                        ArraySize = ArraySize + 1
                                    Else
                                        ' The alarm is removed by node, host and ID alone, so a
                                        ' record that is not in the tables should cause no change
                                        ' here.
                                        RemoveAlarm(Data.NetworkNode, Data.RemoteSCADAHostingName, Data.AlarmID)
                                    End If
                                Catch
                                End Try
                            Next

                            ' Pending tag writes are flushed only while one of the two alarm
                            ' licenses is present. Without a license the m_Needs flags stay set
                            ' and are written on the first licensed batch.
                            If OASLicense.AlarmNET_License Or OASLicense.WebAlarm_License Then

                                ' The flag is cleared before the tag check, so a pending write is
                                ' used up even when that tag is disabled.
                                If m_NeedsPreviousCountWrite Then
                                    m_NeedsPreviousCountWrite = False
                                    If m_UseTagValueForNumberOfActiveAlarmsInPeriod And (m_TagForNumberOfActiveAlarmsInPeriod <> "") Then
                                        SyncLock m_HashTablePrevious
                                            OASWriteTagValues.AddWriteValue(m_TagForNumberOfActiveAlarmsInPeriod, m_HashTablePrevious.Count)
                                        End SyncLock
                                    End If
                                End If
                                ' The value written is the count last stored by
                                ' CheckForAlarmsStillActiveOverTimePeriod.
                                If m_NeedsStillActiveCountWrite Then
                                    m_NeedsStillActiveCountWrite = False
                                    If m_UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod And (m_TagForNumberOfAlarmsStillActiveMoreThanPeriod <> "") Then
                                        OASWriteTagValues.AddWriteValue(m_TagForNumberOfAlarmsStillActiveMoreThanPeriod, m_NumberOfAlarmsStillActive)
                                    End If
                                End If

                                ' The active count is the sum of the two Active tables. For
                                ' example, 3 not acked plus 2 acked writes 5 to the count tag and
                                ' True to the boolean tag.
                                If m_NeedsStateWrite Then
                                    m_NeedsStateWrite = False
                                    If (m_HashTableActiveNotAcked.Count > 0 Or m_HashTableActiveAcked.Count > 0) Then
                                        'At least One Active alarm
                                        If (m_UseTagValueForActiveAlarms) And (m_TagForActiveAlarms <> "") Then OASWriteTagValues.AddWriteValue(m_TagForActiveAlarms, True)
                                    Else
                                        'No Active alarms
                                        If (m_UseTagValueForActiveAlarms) And (m_TagForActiveAlarms <> "") Then OASWriteTagValues.AddWriteValue(m_TagForActiveAlarms, False)
                                    End If
                                    If (m_UseTagValueForActiveAlarmsCount) And (m_TagForActiveAlarmsCount <> "") Then OASWriteTagValues.AddWriteValue(m_TagForActiveAlarmsCount, m_HashTableActiveNotAcked.Count + m_HashTableActiveAcked.Count)

                                    If m_HashTableActiveNotAcked.Count > 0 Then
                                        'At least One Active Not Acked alarm
                                        If (m_UseTagValueForActiveNotAckedAlarms) And (m_TagForActiveNotAckedAlarms <> "") Then OASWriteTagValues.AddWriteValue(m_TagForActiveNotAckedAlarms, True)
                                    Else
                                        'No Active Not Acked alarms
                                        If (m_UseTagValueForActiveNotAckedAlarms) And (m_TagForActiveNotAckedAlarms <> "") Then OASWriteTagValues.AddWriteValue(m_TagForActiveNotAckedAlarms, False)
                                    End If
                                    If (m_UseTagValueForActiveNotAckedAlarmsCount) And (m_TagForActiveNotAckedAlarmsCount <> "") Then OASWriteTagValues.AddWriteValue(m_TagForActiveNotAckedAlarmsCount, m_HashTableActiveNotAcked.Count)

                                    If m_HashTableActiveAcked.Count > 0 Then
                                        'At least One Active Acked alarm
                                        If (m_UseTagValueForActiveAckedAlarms) And (m_TagForActiveAckedAlarms <> "") Then OASWriteTagValues.AddWriteValue(m_TagForActiveAckedAlarms, True)
                                    Else
                                        'No Active Acked alarms
                                        If (m_UseTagValueForActiveAckedAlarms) And (m_TagForActiveAckedAlarms <> "") Then OASWriteTagValues.AddWriteValue(m_TagForActiveAckedAlarms, False)
                                    End If
                                    If (m_UseTagValueForActiveAckedAlarmsCount) And (m_TagForActiveAckedAlarmsCount <> "") Then OASWriteTagValues.AddWriteValue(m_TagForActiveAckedAlarmsCount, m_HashTableActiveAcked.Count)

                                    If m_HashTableNotActiveNotAcked.Count > 0 Then
                                        'At least One Not Active Not Acked alarm
                                        If (m_UseTagValueForNotActiveNotAckedAlarms) And (m_TagForNotActiveNotAckedAlarms <> "") Then OASWriteTagValues.AddWriteValue(m_TagForNotActiveNotAckedAlarms, True)
                                    Else
                                        'No Not Active Not Acked alarms
                                        If (m_UseTagValueForNotActiveNotAckedAlarms) And (m_TagForNotActiveNotAckedAlarms <> "") Then OASWriteTagValues.AddWriteValue(m_TagForNotActiveNotAckedAlarms, False)
                                    End If
                                    If (m_UseTagValueForNotActiveNotAckedAlarmsCount) And (m_TagForNotActiveNotAckedAlarmsCount <> "") Then OASWriteTagValues.AddWriteValue(m_TagForNotActiveNotAckedAlarmsCount, m_HashTableNotActiveNotAcked.Count)

                                    If m_HashTableNotActiveAcked.Count > 0 Then
                                        'At least One Not Active Acked alarm
                                        If (m_UseTagValueForNotActiveAckedAlarms) And (m_TagForNotActiveAckedAlarms <> "") Then OASWriteTagValues.AddWriteValue(m_TagForNotActiveAckedAlarms, True)
                                    Else
                                        'No Not Active Acked alarms
                                        If (m_UseTagValueForNotActiveAckedAlarms) And (m_TagForNotActiveAckedAlarms <> "") Then OASWriteTagValues.AddWriteValue(m_TagForNotActiveAckedAlarms, False)
                                    End If
                                    If (m_UseTagValueForNotActiveAckedAlarmsCount) And (m_TagForNotActiveAckedAlarmsCount <> "") Then OASWriteTagValues.AddWriteValue(m_TagForNotActiveAckedAlarmsCount, m_HashTableNotActiveAcked.Count)
                                End If
                            End If

                            ' A license alarm is queued only when licensing changes, as tracked by
                            ' m_PrevNotLicensedAlarm, not on every batch. Losing the license
                            ' queues the shared ID with True; getting it back queues the same ID
                            ' with False.
                            If ArraySize > 0 Then
                                If OASLicense.AlarmNET_License Or OASLicense.WebAlarm_License Then
                                    'Licensed
                                    If m_PrevNotLicensedAlarm = True Then
                                        ' The timestamp follows ModuleCommon.TimeStampIsUTC, so it
                                        ' uses the same clock as the rest of the alarm data.
                                        Dim SystemTagAlarm As ClassAlarmToProcess
                                        If ModuleCommon.TimeStampIsUTC Then
                                            SystemTagAlarm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB_NotLicensed", "System", "System", 0, m_Name & " " & OEMSettings.OEM_Short_Product_Name & " Alarm Licensed", False, 0, Date.UtcNow, 0, False, False)
                                        Else
                                            SystemTagAlarm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB_NotLicensed", "System", "System", 0, m_Name & " " & OEMSettings.OEM_Short_Product_Name & " Alarm Licensed", False, 0, Date.Now, 0, False, False)
                                        End If
                                        SyncLock OASAlarms.AlarmsToProcessQueue
                                            OASAlarms.AlarmsToProcessQueue.Enqueue(SystemTagAlarm)
                                        End SyncLock
                                        m_PrevNotLicensedAlarm = False
                                    End If
                                ElseIf m_PrevNotLicensedAlarm = False Then
                                    'Not licensed
                                    m_PrevNotLicensedAlarm = True
                                    ' The flag is set before queuing, so later unlicensed batches
                                    ' queue nothing until a licensed batch resets it.
                                    Dim SystemTagAlarm As ClassAlarmToProcess
                                    If ModuleCommon.TimeStampIsUTC Then
                                        SystemTagAlarm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB_NotLicensed", "System", "System", 0, m_Name & " " & OEMSettings.OEM_Short_Product_Name & " Alarm Not Licensed", True, 0, Date.UtcNow, 0, False, False)
                                    Else
                                        SystemTagAlarm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB_NotLicensed", "System", "System", 0, m_Name & " " & OEMSettings.OEM_Short_Product_Name & " Alarm Not Licensed", True, 0, Date.Now, 0, False, False)
                                    End If
                                    SyncLock OASAlarms.AlarmsToProcessQueue
                                        OASAlarms.AlarmsToProcessQueue.Enqueue(SystemTagAlarm)
                                    End SyncLock
                                End If
                            End If

                        End SyncLock
                    End SyncLock

                End SyncLock
            End SyncLock

            ' As in StopAllAlarmData, recovery after an earlier failure is logged once, under
            ' error code 6.
            If m_SystemError06 Then
                m_SystemError06 = False
                OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "ProcessValues", 6, "ProcessValues: OK", False, False, "")
            End If

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "ProcessValues", 6, "ProcessValues: Main Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            m_SystemError06 = True
            If OASLogs.m_LogTransactionsAlarmNotification = True Then
                OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " ProcessValues: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Drops entries from m_HashTablePrevious whose stored time is older than
    ''' m_TimePeriodForNumberOfActiveAlarms hours. It keeps m_OldestAlarmDateTime so that most calls
    ''' can skip the scan, and sets m_NeedsPreviousCountWrite so that ProcessValues writes the
    ''' smaller count.
    ''' </summary>
    Private Sub CheckForOldAlarmsInTimePeriod()
        Dim RemoveList As List(Of Object)
        Dim KeyAsString As String
        Dim AlarmDateTime As Date
        Dim OldestDateTime As Date
        Dim TimeBeforePeriod As Date

        Try
            SyncLock m_HashTablePrevious
                'Check prev Alarms that are no longer active in the time period 
                If m_HashTablePrevious.Count < 1 Then
                    Exit Sub
                End If
                ' Keys are collected first and removed after the loop, because removing from a
                ' collection while enumerating its keys would throw.
                RemoveList = New List(Of Object)
                ' With a 24 hour period at 12:00, the cutoff is 12:00 on the day before. Entries
                ' stamped earlier than that are removed.
                If ModuleCommon.TimeStampIsUTC Then
                    TimeBeforePeriod = Date.UtcNow.AddHours(-m_TimePeriodForNumberOfActiveAlarms)
                Else
                    TimeBeforePeriod = Date.Now.AddHours(-m_TimePeriodForNumberOfActiveAlarms)
                End If

                'If the oldest alarm is newer than the the time before the period, then exit without checking
                If m_OldestAlarmDateTime > TimeBeforePeriod Then Exit Sub
                ' If no entry is older than the cutoff, the scan skips itself. The oldest
                ' surviving entry's time becomes the new cutoff test. If every entry is removed,
                ' the current time is used, so no further scan happens for about one more period.
                If ModuleCommon.TimeStampIsUTC Then
                    OldestDateTime = Date.UtcNow
                Else
                    OldestDateTime = Date.Now
                End If
                ' If a stored value cannot be converted by CDate, the scan stops at that entry.
                ' The oldest time found so far is still saved, and the keys collected so far are
                ' still removed.
                Try
                    For Each KeyAsString In m_HashTablePrevious.Keys
                        AlarmDateTime = CDate(m_HashTablePrevious(KeyAsString))
                        If AlarmDateTime < TimeBeforePeriod Then
                            RemoveList.Add(KeyAsString) 'Older than the time period
                        Else
                            'Find the oldest
                            If OldestDateTime > AlarmDateTime Then
                                OldestDateTime = AlarmDateTime
                            End If
                        End If
                    Next
                Catch
                End Try
                m_OldestAlarmDateTime = OldestDateTime
                If RemoveList.Count > 0 Then
                    'Remove the old ones
                    For Each KeyAsString In RemoveList
                        Try
                            m_HashTablePrevious.Remove(KeyAsString)
                        Catch
                        End Try
                    Next

                    ' Set only when something was removed, so an unchanged count causes no tag
                    ' write.
                    m_NeedsPreviousCountWrite = True
                End If
            End SyncLock

            If m_SystemError07 Then
                m_SystemError07 = False
                OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "CheckForOldAlarmsInTimePeriod", 7, "CheckForOldAlarmsInTimePeriod: OK", False, False, "")
            End If

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "CheckForOldAlarmsInTimePeriod", 7, "CheckForOldAlarmsInTimePeriod: Main Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            m_SystemError07 = True
            If OASLogs.m_LogTransactionsAlarmNotification = True Then
                OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " CheckForOldAlarmsInTimePeriod: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Counts alarms in the two Active tables whose stored time is more than
    ''' m_TimePeriodForNumberOfAlarmsStillActive hours old. It records a pending write only when the
    ''' count changes. Any exception is discarded before the count is stored, which leaves the
    ''' previous count and flag unchanged.
    ''' </summary>
    Private Sub CheckForAlarmsStillActiveOverTimePeriod()
        Dim ActiveCount As Integer
        Dim TimeBeforePeriod As Date
        Dim AlarmDateTime As Date
        Try
            ' Turning the tag off also cancels a write that is still pending, so a stale count is
            ' not written later.
            If m_UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod = False Then
                'Not used
                ' -1 can never equal a real count, so the first count after the tag is enabled
                ' always differs and gets written.
                m_NumberOfAlarmsStillActive = -1
                If m_NeedsStillActiveCountWrite Then
                    m_NeedsStillActiveCountWrite = False
                End If
                Exit Sub
            End If

            ActiveCount = 0
            ' With a 2 hour period at 10:00, the cutoff is 08:00. Alarms stored at 07:30 and 09:15
            ' give a count of 1.
            If ModuleCommon.TimeStampIsUTC Then
                TimeBeforePeriod = Date.UtcNow.AddHours(-m_TimePeriodForNumberOfAlarmsStillActive)
            Else
                TimeBeforePeriod = Date.Now.AddHours(-m_TimePeriodForNumberOfAlarmsStillActive)
            End If

            ' Each table is locked separately, so the total can mix two moments if a table changes
            ' between the two locks.
            SyncLock m_HashTableActiveNotAcked
                If m_HashTableActiveNotAcked.Count > 0 Then
                    For Each AlarmDateTime In m_HashTableActiveNotAcked.Values
                        'Still Active & Not Acked Alarms
                        If AlarmDateTime < TimeBeforePeriod Then ActiveCount = ActiveCount + 1
                    Next
                End If
            End SyncLock
            SyncLock m_HashTableActiveAcked
                If m_HashTableActiveAcked.Count > 0 Then
                    For Each AlarmDateTime In m_HashTableActiveAcked.Values
                        'Active & Acked Alarms
                        If AlarmDateTime < TimeBeforePeriod Then ActiveCount = ActiveCount + 1
                    Next
                End If
            End SyncLock

            ' The count is stored and the flag set together. ProcessValues clears the flag once it
            ' has written the count.
            If ActiveCount <> m_NumberOfAlarmsStillActive Then
                m_NumberOfAlarmsStillActive = ActiveCount
                m_NeedsStillActiveCountWrite = True
            End If

        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
