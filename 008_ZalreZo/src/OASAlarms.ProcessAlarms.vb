' Drains the pending alarm and latch-reset queues once per call and applies them to the live alarm
' collections and to tags. In design mode it only discards the queued work. At runtime, latch
' resets go straight to their tags, and each queued alarm either waits in colAlarmsNotYetProcessed
' (when it is active with a time delay) or creates or updates its ClassAlarm in colAlarms, logging
' it and recording it in colNewAlarms. A second pass promotes pending delayed alarms whose delay
' has run out, using the same create-or-update rules, and computes the seconds still to wait for
' the rest. Tags then receive status, acknowledgement and remaining-delay values, old or
' comment-matched alarms are marked DELETEALARM and removed, and waiting get-all-alarms requests
' are answered from colAlarms, while m_LastProcessAlarmCountStep is overwritten at each stage.
Partial Class OASAlarms
    ''' <summary>
    ''' Takes no arguments and returns nothing: all input comes from shared queues and settings, and
    ''' all output goes to shared collections and tags. Everything runs inside one outer Try, so an
    ''' exception outside the inner handlers ends the pass early and is logged at the bottom. Later
    ''' stages, such as tag updates and request answers, then wait for the next call.
    ''' </summary>
    Private Shared Sub ProcessAlarms()


        Try
            ' Progress marker: each stage stores a distinct number here before running, and the
            ' outer catch stores 2039. After a failure the field therefore shows the last stage
            ' that was entered.
            m_LastProcessAlarmCountStep = 2000
            ' Gates the old-alarm removal near the end. It becomes True as soon as any queued
            ' alarm is handled or any delayed alarm comes due, so a call with nothing to do skips
            ' that scan entirely.
            Dim Alarms_LimitsChanged As Boolean = False

            ' True whenever RemoveAlarmsWithCommentContaining holds any text. It is read once
            ' here, so the setting stays fixed for the whole pass. It enables comment-based
            ' removal even when RemoveOldAlarmsHours is zero.
            Dim doRemoveAlarms As Boolean = ModuleCommon.RemoveAlarmsWithCommentContaining <> ""

            ' ************************* Store Alarms queued to process *************************
            m_LastProcessAlarmCountStep = 2001
            ' Outside runtime no alarm is evaluated: queued alarms and latch resets are thrown
            ' away and only the last-run time is refreshed. The lag check on the first runtime
            ' call therefore measures from the most recent design-mode call, not from an old time.
            If OASRuntime.m_InRuntime = False Then

                ' In Designer
                m_LastProcessAlarmCountStep = 2002
                SyncLock AlarmsToProcessQueue
                    ' Replacing the queue with a new empty one discards everything queued in one
                    ' step instead of dequeuing item by item.
                    AlarmsToProcessQueue = New Concurrent.ConcurrentQueue(Of Object)
                End SyncLock

                SyncLock m_LatchResetsFromRemoteServicesQueue
                    If m_LatchResetsFromRemoteServicesQueue.Count > 0 Then
                        ' Latch resets are discarded the same way, but a new queue is created only
                        ' when there is something to drop.
                        m_LatchResetsFromRemoteServicesQueue = New Concurrent.ConcurrentQueue(Of Object)
                    End If
                End SyncLock

                m_ProcessAlarmsLastDateTime = DateTime.UtcNow

                Exit Sub

            End If

            ' In Runtime
            ' To allow setting of date/time back to original when adding time delay
            Dim ProcessAlarmsLaggingBySeconds As Boolean = False

            ' TimeStarted is always UTC and is used only for the lag test and as the next last-run
            ' time. TimeStartedWithTimeStampOffset follows the TimeStampIsUTC setting (local time
            ' when it is False). Every alarm timestamp below is compared with or stamped by it, so
            ' both sides of each delay comparison share one time basis.
            Dim TimeStarted = DateTime.UtcNow
            Dim TimeStartedWithTimeStampOffset As DateTime
            If ModuleCommon.TimeStampIsUTC Then
                TimeStartedWithTimeStampOffset = TimeStarted
            Else
                TimeStartedWithTimeStampOffset = DateTime.Now
            End If

            Dim ResetSeconds = 30
            ' The gap since the last call is tested in both directions against a 30 s window.
            ' Example: a last run 45 s earlier (a stalled loop or the clock jumping forward) gives
            ' TimeDiff = -45, and a clock moved back by 40 s gives +40. Either one marks the pass
            ' as lagging, which later restarts every pending delay instead of firing them all at
            ' once.
            Dim TimeDiff = m_ProcessAlarmsLastDateTime.Subtract(TimeStarted)
            If TimeDiff.TotalSeconds > ResetSeconds Or
                TimeDiff.TotalSeconds < -ResetSeconds Then
                ProcessAlarmsLaggingBySeconds = True
            End If

            ' ************************* Process latch resets *************************

            Dim LatchResetsFromOASModbusService As Object() = Array.Empty(Of Object)()
            ' The pending latch resets are copied out and the shared queue is swapped for an empty
            ' one inside one lock. Resets queued while this batch is applied wait for the next
            ' call instead of being lost or applied twice.
            SyncLock m_LatchResetsFromRemoteServicesQueue
                If m_LatchResetsFromRemoteServicesQueue.Count > 0 Then
                    ' ReDim to Count - 1 gives an array with exactly Count slots. Example: two
                    ' queued entries give ReDim(1), slots 0 and 1.
                    ReDim LatchResetsFromOASModbusService(m_LatchResetsFromRemoteServicesQueue.Count - 1)
                    m_LatchResetsFromRemoteServicesQueue.CopyTo(LatchResetsFromOASModbusService, 0)
                    m_LatchResetsFromRemoteServicesQueue = New Concurrent.ConcurrentQueue(Of Object)
                End If
            End SyncLock

            ' Each queued entry is an Object array whose elements are two-string arrays: element 0
            ' is the tag ID, and element 1 is the alarm ID with its action, which is passed on to
            ' the tag unparsed.
            If LatchResetsFromOASModbusService.GetLength(0) > 0 Then

                Dim TagID As String
                Dim AlarmIDAndAction As String
                Dim ds2 As String()

                ' The tag dictionary is locked for the whole batch so that no tag can be added or
                ' removed between the ContainsKey test and the lookup. Resets that name an unknown
                ' tag are dropped without notice.
                SyncLock OASTags.m_Tags

                    For Each ds As Object() In LatchResetsFromOASModbusService
                        For Each ds2 In ds
                            TagID = ds2(0)
                            AlarmIDAndAction = ds2(1)
                            If OASTags.m_Tags.ContainsKey(TagID) Then
                                ' Resets are applied at the current offset-adjusted time. This
                                ' method calls ClassTag.ProcessAlarms only here, always with True
                                ' as the third argument.
                                DirectCast(OASTags.m_Tags(TagID), ClassTag).ProcessAlarms(TimeStartedWithTimeStampOffset, AlarmIDAndAction, True)
                            End If
                        Next
                    Next

                End SyncLock

            End If

            ' ************************* Store Alarms queued to process *************************

            Dim AlarmsToProcess As ClassAlarmToProcess() = Array.Empty(Of ClassAlarmToProcess)

            m_LastProcessAlarmCountStep = 2003
            ' Same snapshot-and-swap as the latch resets: alarms queued while this pass runs stay
            ' in the new queue for the next call.
            SyncLock AlarmsToProcessQueue

                m_LastProcessAlarmCountStep = 2004
                ' There is no Count test here. With an empty queue, ReDim to -1 yields a
                ' zero-length array and the loop below simply does not run. Example: three queued
                ' items give ReDim(2), slots 0 to 2.
                ReDim AlarmsToProcess(AlarmsToProcessQueue.Count - 1)
                AlarmsToProcessQueue.CopyTo(AlarmsToProcess, 0)
                AlarmsToProcessQueue = New Concurrent.ConcurrentQueue(Of Object)

            End SyncLock

            ' Despite its name, this maps each alarm ID changed in this pass to its boxed
            ' acknowledged flag. A later change to the same ID overwrites the earlier flag. The
            ' map later drives SetAlarmAcknowledgedValue on the owning tags.
            Dim AlarmsToProcessArrayList As New Dictionary(Of String, Object)

            ' This is the only place that the time is changed (adjusted down).  This is so that the alarms are processed in Chronological order
            m_ProcessAlarmsLastDateTime = TimeStarted

            ' ************************* First process Time Delay alarms *************************

            Dim AlarmYetToProcess As ClassAlarmToProcess
            Dim TempAlarmYetToProcess As ClassAlarmToProcess
            Dim NewAlarmYetToProcess As ClassAlarmToProcess

            Dim Alarm As ClassAlarm = Nothing
            Dim TempAlarm As ClassAlarm

            Dim JustAlarm As Boolean

            m_LastProcessAlarmCountStep = 2005
            ' Items are handled in queue order, so when one alarm ID appears more than once in a
            ' batch, the later item sees the state left by the earlier one. An exception from one
            ' item is caught and ignored, and the loop moves on to the next item.
            For Each AlarmYetToProcess In AlarmsToProcess
                Try

                    ' Set for every item, even one that ends up changing nothing, so any non-empty
                    ' batch enables the old-alarm removal.
                    Alarms_LimitsChanged = True

                    JustAlarm = False

                    ' Only active items with a positive TimeDelay are held back. Inactive items
                    ' and undelayed ones go to the Else branch, which also cancels a pending
                    ' delayed alarm of the same ID when the item is inactive.
                    If AlarmYetToProcess.TimeDelay > 0 And AlarmYetToProcess.Active = True Then

                        ' This is a time delayed alarm
                        m_LastProcessAlarmCountStep = 2006
                        ' Look for the Alarm in Alarm List
                        Alarm = Nothing
                        If colAlarms.ContainsKey(AlarmYetToProcess.AlarmID) Then
                            Alarm = DirectCast(colAlarms(AlarmYetToProcess.AlarmID), ClassAlarm)
                        End If
                        ' An active alarm already present in colAlarms needs no delay timing, so
                        ' the item is dropped here and does not update that alarm in this pass.
                        If Alarm IsNot Nothing Then
                            If Alarm.Active = True Then
                                ' Active Alarm already in Alarm List - dont just keep adding time delayed active alarm
                                JustAlarm = True
                            End If
                        End If

                        If Not JustAlarm Then

                            ' Didn't find Active Alarm already in Alarm List
                            m_LastProcessAlarmCountStep = 2007
                            ' Pending delayed alarms are keyed by alarm ID, so there is at most
                            ' one waiting entry per ID.
                            SyncLock colAlarmsNotYetProcessed
                                m_LastProcessAlarmCountStep = 2008
                                ' Look for the Alarm To Process in Alarms Not Yet Processed List
                                ' Should iterate through the list by alarm ID, as a different Alarm ID could come in
                                TempAlarmYetToProcess = Nothing
                                ' The first active sighting is stored as is, so its timestamp
                                ' marks the start of the delay.
                                If colAlarmsNotYetProcessed.ContainsKey(AlarmYetToProcess.AlarmID) Then
                                    TempAlarmYetToProcess = DirectCast(colAlarmsNotYetProcessed(AlarmYetToProcess.AlarmID), ClassAlarmToProcess)
                                End If
                                If TempAlarmYetToProcess Is Nothing Then
                                    m_LastProcessAlarmCountStep = 2009
                                    colAlarmsNotYetProcessed.Add(AlarmYetToProcess.AlarmID, AlarmYetToProcess)
                                Else
                                    ' Has it changed to Inactive?
                                    ' Only update if there is a change of Active or Value
                                    m_LastProcessAlarmCountStep = 2010
                                    ' A repeated active sighting replaces the pending entry but
                                    ' keeps the first sighting's Value and GetDateTime. The delay
                                    ' keeps counting from the original start while the other
                                    ' fields take the newest values. Example: first seen at
                                    ' 10:00:00 with a 10 s delay and seen again at 10:00:06, the
                                    ' entry still comes due at 10:00:10.
                                    NewAlarmYetToProcess = New ClassAlarmToProcess(AlarmYetToProcess.AlarmID, AlarmYetToProcess.AlarmType, AlarmYetToProcess.Group, AlarmYetToProcess.Priority,
                                                                        AlarmYetToProcess.Text, AlarmYetToProcess.Active, TempAlarmYetToProcess.Value,
                                                                        TempAlarmYetToProcess.GetDateTime, AlarmYetToProcess.TimeDelay,
                                                                        AlarmYetToProcess.AckDirectly, AlarmYetToProcess.ForceNewAlarm,
                                                                        AlarmYetToProcess.AdditionalAlarmLogDataInteger01,
                                                                        AlarmYetToProcess.AdditionalAlarmLogDataInteger02,
                                                                        AlarmYetToProcess.AdditionalAlarmLogDataInteger03,
                                                                        AlarmYetToProcess.AdditionalAlarmLogDataInteger04,
                                                                        AlarmYetToProcess.AdditionalAlarmLogDataInteger05,
                                                                        AlarmYetToProcess.AdditionalAlarmLogDataInteger06,
                                                                        AlarmYetToProcess.AdditionalAlarmLogDataInteger07,
                                                                        AlarmYetToProcess.AdditionalAlarmLogDataInteger08,
                                                                        AlarmYetToProcess.TagName,
                                                                        AlarmYetToProcess.TagReference,
                                                                        AlarmYetToProcess.TagParameter,
                                                                        AlarmYetToProcess.TimeStampOffsetHours)
                                    colAlarmsNotYetProcessed(AlarmYetToProcess.AlarmID) = NewAlarmYetToProcess
                                    JustAlarm = True
                                End If
                            End SyncLock
                        End If

                    Else

                        ' Alarm is Not Time Delayed OR an Inactive alarm - only process the Inactive Alarm if it is already in the Alarm List
                        m_LastProcessAlarmCountStep = 2011
                        ' The whole create-or-update step runs under the AlarmIDsToKeepAcked lock.
                        ' The keep-acked test and the changes to colAlarms and colNewAlarms
                        ' therefore happen as one step with respect to any code that locks the
                        ' same object.
                        SyncLock AlarmIDsToKeepAcked

                            ' Look for Alarm in the main alarm list
                            m_LastProcessAlarmCountStep = 2012
                            Alarm = Nothing

                            ' Only the plain-ID entry is looked up. History entries stored under
                            ' AlarmID_stamp keys never match, so an inactive alarm that has
                            ' already moved to history is treated as absent.
                            If colAlarms.ContainsKey(AlarmYetToProcess.AlarmID) Then
                                Alarm = DirectCast(colAlarms(AlarmYetToProcess.AlarmID), ClassAlarm)
                            End If

                            Dim KeepAlarmAcked As Boolean = False
                            ' IDs listed in AlarmIDsToKeepAcked are acknowledged as soon as they
                            ' are created or changed, the same as AckDirectly items.
                            If AlarmIDsToKeepAcked.ContainsKey(AlarmYetToProcess.AlarmID) Then
                                KeepAlarmAcked = True
                            End If

                            Dim JustUpdateDB As Boolean = False
                            ' An item whose AdditionalAlarmLogDataInteger08 equals -123450 never
                            ' creates a new alarm. For an existing alarm, the flag is passed to
                            ' SetState as its JustUpdateDB argument.
                            If AlarmYetToProcess.AdditionalAlarmLogDataInteger08 = -123450 Then
                                JustUpdateDB = True
                            End If

                            ' And evaluates both sides. The branch runs only when the ID has no
                            ' plain entry in colAlarms and the item is not a JustUpdateDB item. An
                            ' inactive item with no existing alarm and no ForceNewAlarm falls
                            ' through and changes nothing.
                            If Alarm Is Nothing And Not JustUpdateDB Then
                                ' Is Not already in the Main Alarm List

                                m_LastProcessAlarmCountStep = 2013
                                ' Only add if the Active State is True or there is a ForceNewAlarm
                                If AlarmYetToProcess.Active = True Or AlarmYetToProcess.ForceNewAlarm = True Then

                                    ' With ForceAlarmDateTime the alarm date comes from
                                    ' GetAlarmDateTime instead of GetDateTime. The return
                                    ' timestamp is filled only for an inactive item, and the
                                    ' acknowledge timestamp only for AckDirectly; otherwise both
                                    ' stay at the default DateTime value. All three are shifted by
                                    ' TimeStampOffsetHours.
                                    If AlarmYetToProcess.ForceAlarmDateTime = True Then
                                        Dim NewAlarmDateTime As DateTime = ModuleCommon_Utils.AddHoursToDate(AlarmYetToProcess.GetAlarmDateTime, AlarmYetToProcess.TimeStampOffsetHours)
                                        Dim NewAlarmTimeStamp As DateTime
                                        Dim NewAlarmAcknowledgedTimeStamp As DateTime
                                        If AlarmYetToProcess.Active = False Then
                                            NewAlarmTimeStamp = ModuleCommon_Utils.AddHoursToDate(AlarmYetToProcess.GetDateTime, AlarmYetToProcess.TimeStampOffsetHours)
                                        End If
                                        If AlarmYetToProcess.AckDirectly = True Then
                                            NewAlarmAcknowledgedTimeStamp = ModuleCommon_Utils.AddHoursToDate(AlarmYetToProcess.GetDateTime, AlarmYetToProcess.TimeStampOffsetHours)
                                        End If
                                        Alarm = New ClassAlarm(AlarmYetToProcess.AlarmID, AlarmYetToProcess.AlarmType, AlarmYetToProcess.Group, AlarmYetToProcess.Priority,
                                                           AlarmYetToProcess.Text, AlarmYetToProcess.Units, AlarmYetToProcess.Active, AlarmYetToProcess.Value,
                                                           NewAlarmDateTime, AlarmYetToProcess.TimeDelay,
                                                           AlarmYetToProcess.AckDirectly, 0, NewAlarmTimeStamp, NewAlarmAcknowledgedTimeStamp, "",
                                                           AlarmYetToProcess.AdditionalAlarmLogDataInteger01,
                                                           AlarmYetToProcess.AdditionalAlarmLogDataInteger02,
                                                           AlarmYetToProcess.AdditionalAlarmLogDataInteger03,
                                                           AlarmYetToProcess.AdditionalAlarmLogDataInteger04,
                                                           AlarmYetToProcess.AdditionalAlarmLogDataInteger05,
                                                           AlarmYetToProcess.AdditionalAlarmLogDataInteger06,
                                                           AlarmYetToProcess.AdditionalAlarmLogDataInteger07,
                                                           AlarmYetToProcess.AdditionalAlarmLogDataInteger08,
                                                           AlarmYetToProcess.TagName,
                                                           AlarmYetToProcess.TagReference,
                                                           AlarmYetToProcess.TagParameter,
                                                           AlarmYetToProcess.AlarmLimit,
                                                           AlarmYetToProcess.Document,
                                                           AlarmYetToProcess.Comment,
                                                           AlarmYetToProcess.TimeStampOffsetHours)

                                    Else
                                        ' The shorter constructor is used when the alarm date is
                                        ' not forced. It takes no acknowledge or return
                                        ' timestamps, and the alarm date is GetDateTime shifted by
                                        ' TimeStampOffsetHours.
                                        Alarm = New ClassAlarm(AlarmYetToProcess.AlarmID, AlarmYetToProcess.AlarmType, AlarmYetToProcess.Group, AlarmYetToProcess.Priority,
                                                           AlarmYetToProcess.Text, AlarmYetToProcess.Units, AlarmYetToProcess.Active, AlarmYetToProcess.Value,
                                                           ModuleCommon_Utils.AddHoursToDate(AlarmYetToProcess.GetDateTime, AlarmYetToProcess.TimeStampOffsetHours), AlarmYetToProcess.TimeDelay,
                                                           AlarmYetToProcess.AdditionalAlarmLogDataInteger01,
                                                           AlarmYetToProcess.AdditionalAlarmLogDataInteger02,
                                                           AlarmYetToProcess.AdditionalAlarmLogDataInteger03,
                                                           AlarmYetToProcess.AdditionalAlarmLogDataInteger04,
                                                           AlarmYetToProcess.AdditionalAlarmLogDataInteger05,
                                                           AlarmYetToProcess.AdditionalAlarmLogDataInteger06,
                                                           AlarmYetToProcess.AdditionalAlarmLogDataInteger07,
                                                           AlarmYetToProcess.AdditionalAlarmLogDataInteger08,
                                                           AlarmYetToProcess.TagName,
                                                           AlarmYetToProcess.TagReference,
                                                           AlarmYetToProcess.TagParameter,
                                                           AlarmYetToProcess.AlarmLimit,
                                                           AlarmYetToProcess.Document,
                                                           AlarmYetToProcess.Comment,
                                                           AlarmYetToProcess.TimeStampOffsetHours)
                                    End If

                                    ' Acknowledgement is applied before the acked flag is recorded
                                    ' and the alarm is logged, so both see the acknowledged state.
                                    If AlarmYetToProcess.AckDirectly = True Or KeepAlarmAcked = True Then
                                        Alarm.SetAck("")
                                    End If

                                    If AlarmsToProcessArrayList.ContainsKey(Alarm.AlarmID) Then
                                        AlarmsToProcessArrayList(Alarm.AlarmID) = Alarm.Acked
                                    Else
                                        AlarmsToProcessArrayList.Add(Alarm.AlarmID, Alarm.Acked)
                                    End If

                                    ' ************************* Log and Add *************************

                                    m_LastProcessAlarmCountStep = 2014
                                    ' The new alarm is logged before it goes into colAlarms. If
                                    ' logging throws, the item's handler skips the insert and the
                                    ' alarm is not added.
                                    OASAlarmLog.UpdateAlarmLogData(Alarm)

                                    m_LastProcessAlarmCountStep = 2015
                                    ' Add cannot collide on the plain ID, because this branch is
                                    ' entered only when colAlarms had no entry under it.
                                    colAlarms.Add(Alarm.AlarmID, Alarm)

                                    ' Add to new Alarms list
                                    TempAlarm = Nothing
                                    ' colNewAlarms collects the alarms added or changed during
                                    ' this call, keyed like colAlarms. An entry already present
                                    ' for the ID is replaced, so only the latest object is kept.
                                    If colNewAlarms.ContainsKey(Alarm.AlarmID) Then
                                        TempAlarm = DirectCast(colNewAlarms(Alarm.AlarmID), ClassAlarm)
                                    End If
                                    If TempAlarm Is Nothing Then
                                        colNewAlarms.Add(Alarm.AlarmID, Alarm)
                                    Else
                                        colNewAlarms(Alarm.AlarmID) = Alarm
                                    End If
                                End If
                            ElseIf Alarm IsNot Nothing Then

                                ' Process an Existing Alarm AND Process a Delete Alarm

                                m_LastProcessAlarmCountStep = 2016
                                ' Update the current alarm
                                Dim ForceAlarm = AlarmYetToProcess.ForceNewAlarm
                                ' An item whose AdditionalAlarmLogDataInteger08 equals -123451 has
                                ' its ForceNewAlarm request dropped, for this update only.
                                If AlarmYetToProcess.AdditionalAlarmLogDataInteger08 = -123451 Then
                                    ForceAlarm = False
                                End If

                                Dim Active As Boolean = AlarmYetToProcess.Active

                                ' SetState applies the item to the existing alarm and returns
                                ' whether anything is to be recorded. OrElse calls SetState first,
                                ' so it always runs. A DELETEALARM text then forces the recording
                                ' steps even when SetState returns False. When neither holds,
                                ' nothing is logged or added to colNewAlarms.
                                If Alarm.SetState(AlarmYetToProcess.Group, AlarmYetToProcess.Priority,
                                              AlarmYetToProcess.Text, AlarmYetToProcess.Units, AlarmYetToProcess.Active, AlarmYetToProcess.Value,
                                              ModuleCommon_Utils.AddHoursToDate(AlarmYetToProcess.GetDateTime, AlarmYetToProcess.TimeStampOffsetHours), AlarmYetToProcess.TimeDelay,
                                              ForceAlarm, JustUpdateDB,
                                              AlarmYetToProcess.AdditionalAlarmLogDataInteger01,
                                              AlarmYetToProcess.AdditionalAlarmLogDataInteger02,
                                              AlarmYetToProcess.AdditionalAlarmLogDataInteger03,
                                              AlarmYetToProcess.AdditionalAlarmLogDataInteger04,
                                              AlarmYetToProcess.AdditionalAlarmLogDataInteger05,
                                              AlarmYetToProcess.AdditionalAlarmLogDataInteger06,
                                              AlarmYetToProcess.AdditionalAlarmLogDataInteger07,
                                              AlarmYetToProcess.AdditionalAlarmLogDataInteger08,
                                              AlarmYetToProcess.ForceAlarmDateTime,
                                              ModuleCommon_Utils.AddHoursToDate(AlarmYetToProcess.GetAlarmDateTime, AlarmYetToProcess.TimeStampOffsetHours),
                                              AlarmYetToProcess.AckDirectly,
                                              AlarmYetToProcess.AlarmLimit,
                                              AlarmYetToProcess.TimeStampOffsetHours) OrElse
                                              AlarmYetToProcess.Text = "DELETEALARM" Then
                                    ' Need to change something.  - Need to acknowledge early?
                                    ' Current Value was changed to AlarmInProcess so we can delete the Alarm, and also done in the ClassTag.
                                    If AlarmYetToProcess.AckDirectly = True Or KeepAlarmAcked = True Then
                                        Alarm.SetAck("")
                                    End If

                                    If AlarmsToProcessArrayList.ContainsKey(Alarm.AlarmID) Then
                                        AlarmsToProcessArrayList(Alarm.AlarmID) = Alarm.Acked
                                    Else
                                        AlarmsToProcessArrayList.Add(Alarm.AlarmID, Alarm.Acked)
                                    End If

                                    m_LastProcessAlarmCountStep = 2017
                                    ' Every recorded update is logged before colNewAlarms and
                                    ' colAlarms are rearranged below.
                                    OASAlarmLog.UpdateAlarmLogData(Alarm)

                                    ' Add to new Alarms list
                                    m_LastProcessAlarmCountStep = 2018
                                    ' With RetainAllRealtimeAlarms, an alarm that has become
                                    ' inactive is kept as history under the key
                                    ' AlarmID_yyyyMMddHHmmssfff: the ID plus a 17-digit stamp of
                                    ' its AlarmDateTime. A later activation of the same ID can
                                    ' then take the plain key again. An active alarm keeps the
                                    ' plain key.
                                    If ModuleCommon.RetainAllRealtimeAlarms = True Then

                                        m_LastProcessAlarmCountStep = 2019
                                        TempAlarm = Nothing
                                        If colNewAlarms.ContainsKey(Alarm.AlarmID) Then
                                            TempAlarm = DirectCast(colNewAlarms(Alarm.AlarmID), ClassAlarm)
                                        End If

                                        If TempAlarm Is Nothing Then
                                            If Alarm.Active = True Then
                                                colNewAlarms.Add(Alarm.AlarmID, Alarm)
                                            Else
                                                If colNewAlarms.ContainsKey(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")) Then
                                                    colNewAlarms(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")) = Alarm
                                                Else
                                                    colNewAlarms.Add(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff"), Alarm)
                                                End If
                                            End If
                                        Else
                                            If Alarm.Active = True Then
                                                colNewAlarms(Alarm.AlarmID) = Alarm
                                            Else
                                                ' The plain-key entry is dropped first so the
                                                ' inactive alarm appears in colNewAlarms only once,
                                                ' under its history key.
                                                colNewAlarms.Remove(Alarm.AlarmID)
                                                If colNewAlarms.ContainsKey(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")) Then
                                                    colNewAlarms(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")) = Alarm
                                                Else
                                                    colNewAlarms.Add(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff"), Alarm)
                                                End If
                                            End If
                                        End If
                                    Else

                                        ' Without RetainAllRealtimeAlarms, every alarm, active or
                                        ' not, stays under its plain ID in colNewAlarms.
                                        m_LastProcessAlarmCountStep = 2020
                                        TempAlarm = Nothing
                                        If colNewAlarms.ContainsKey(Alarm.AlarmID) Then
                                            TempAlarm = DirectCast(colNewAlarms(Alarm.AlarmID), ClassAlarm)
                                        End If
                                        If TempAlarm Is Nothing Then
                                            colNewAlarms.Add(Alarm.AlarmID, Alarm)
                                        Else
                                            colNewAlarms(Alarm.AlarmID) = Alarm
                                        End If
                                    End If

                                    If ModuleCommon.RetainAllRealtimeAlarms = True Then

                                        m_LastProcessAlarmCountStep = 2021

                                        ' colAlarms is re-keyed the same way: the plain entry is
                                        ' removed and the alarm is stored under its history key.
                                        ' The next active item for this ID finds no plain entry
                                        ' and builds a new ClassAlarm. Two returns with the same
                                        ' AlarmDateTime share a key, and the later one replaces
                                        ' the earlier.
                                        If Alarm.Active = False Then
                                            colAlarms.Remove(Alarm.AlarmID)
                                            If colAlarms.ContainsKey(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")) Then
                                                colAlarms(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")) = Alarm
                                            Else
                                                colAlarms.Add(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff"), Alarm)
                                            End If
                                        End If
                                    End If

                                End If 'Alarm.SetState
                            End If 'Alarm Is Nothing
                        End SyncLock


                        ' Remove From Alarm List Process
                        If AlarmYetToProcess.Active = False Then
                            ' An inactive item cancels any pending delayed alarm of the same ID,
                            ' whether or not colAlarms held it, so a condition that clears before
                            ' its delay ends never raises an alarm. This runs outside the
                            ' AlarmIDsToKeepAcked lock.
                            SyncLock colAlarmsNotYetProcessed
                                If colAlarmsNotYetProcessed.ContainsKey(AlarmYetToProcess.AlarmID) Then
                                    colAlarmsNotYetProcessed.Remove(AlarmYetToProcess.AlarmID)
                                End If
                            End SyncLock
                        End If

                    End If


                Catch ex As Exception

                End Try

            Next 'For Each AlarmYetToProcess In AlarmsToProcess

            ' ************************* Now process time delay alarms - check if still true *************************

            ' create a list of New Alarms to Add and New Alarms to Update
            Dim NewAlarmIDsToAdd As New List(Of Object)
            ' Receives the IDs of delayed alarms that came due, but only when
            ' CheckForAlarmUpdateWithDelay is set.
            Dim NewAlarmTagsToUpadate As New List(Of Object)
            ' Maps each pending ID to the seconds it still has to wait, with 0 once it is due.
            Dim NewAlarmTagsWithTimeDelayRemainingToUpdate As New Dictionary(Of String, Object)

            m_LastProcessAlarmCountStep = 2022

            m_LastProcessAlarmCountStep = 2023
            ' The pending dictionary's Count is checked before taking its lock, so the whole
            ' second pass is skipped when nothing waits.
            If colAlarmsNotYetProcessed.Count > 0 Then

                m_LastProcessAlarmCountStep = 2024
                Try

                    SyncLock colAlarmsNotYetProcessed

                        m_LastProcessAlarmCountStep = 2025
                        ' The dictionary cannot change while it is enumerated, so due keys are
                        ' collected in NewAlarmIDsToAdd and removed after the loop. An exception
                        ' for one entry is logged and that entry is skipped, and the rest still
                        ' run.
                        For Each AlarmYetToProcessKVP In colAlarmsNotYetProcessed
                            Try

                            AlarmYetToProcess = AlarmYetToProcessKVP.Value

                            ' Time Delay alarm has been delayed for a long period of time (Usually due to mismatch in time between running computer and the OAS Instance being saved and the rest of the system)
                            If ProcessAlarmsLaggingBySeconds Then
                                ' After a lag, every pending entry is restamped with the current
                                ' time and skipped, so its delay restarts from now rather than
                                ' firing at once because of the jump. Such entries get no
                                ' remaining-time update in this pass.
                                AlarmYetToProcess.SetDateTime(TimeStartedWithTimeStampOffset)
                                Continue For
                            End If

                            ' TimeDiffAfterTimeDelay is the difference between AlarmYetToProcess.GetDateTime and the Current DateTime less the time delay
                            Dim TimeDiffAfterTimeDelay As TimeSpan = AlarmYetToProcess.GetDateTime.Subtract(TimeStartedWithTimeStampOffset.AddSeconds(-AlarmYetToProcess.TimeDelay))
                            Dim TimeDiffAfterTimeDelayTotalSeconds As Double = TimeDiffAfterTimeDelay.TotalSeconds

                            ' A due entry reports 0 seconds remaining, has its key collected for
                            ' removal, and is then raised or updated below.
                            If TimeDiffAfterTimeDelayTotalSeconds <= 0 Then

                                'TimeDelayRemainingToWait
                                If NewAlarmTagsWithTimeDelayRemainingToUpdate.ContainsKey(AlarmYetToProcess.AlarmID) Then
                                    NewAlarmTagsWithTimeDelayRemainingToUpdate(AlarmYetToProcess.AlarmID) = 0
                                Else
                                    NewAlarmTagsWithTimeDelayRemainingToUpdate.Add(AlarmYetToProcess.AlarmID, 0)
                                End If

                                ' This is greater than or equal to the alarm delay time - alarm to be added
                                If ModuleCommon.SetAlarmDateAndTimeWithTimeDelay Then
                                    ' With SetAlarmDateAndTimeWithTimeDelay, the alarm is dated
                                    ' when the delay ended instead of when the condition started:
                                    ' a 10:00:00 start with a 10 s delay is stamped 10:00:10.
                                    AlarmYetToProcess.SetDateTime(AlarmYetToProcess.GetDateTime.AddSeconds(AlarmYetToProcess.TimeDelay))
                                End If

                                NewAlarmIDsToAdd.Add(AlarmYetToProcessKVP.Key)

                                Alarms_LimitsChanged = True

                                If ModuleCommon.CheckForAlarmUpdateWithDelay Then
                                    NewAlarmTagsToUpadate.Add(AlarmYetToProcess.AlarmID)
                                End If

                                ' ************************* Check if exists in Alarm List and add / update as required *************************

                                ' Same as above - lets first clear out all the time delay alarms to process
                                m_LastProcessAlarmCountStep = 2026
                                ' Repeats the first pass's create-or-update rules for the due
                                ' item. Here the AlarmIDsToKeepAcked lock is nested inside the
                                ' colAlarmsNotYetProcessed lock.
                                SyncLock AlarmIDsToKeepAcked

                                    ' Look for Alarm in the main alarm list
                                    m_LastProcessAlarmCountStep = 2027

                                    Dim KeepAlarmAcked As Boolean = False
                                    If AlarmIDsToKeepAcked.ContainsKey(AlarmYetToProcess.AlarmID) Then
                                        KeepAlarmAcked = True
                                    End If

                                    Dim JustUpdateDB As Boolean = False
                                    If AlarmYetToProcess.AdditionalAlarmLogDataInteger08 = -123450 Then
                                        JustUpdateDB = True
                                    End If

                                    Alarm = Nothing
                                    If colAlarms.ContainsKey(AlarmYetToProcess.AlarmID) Then
                                        Alarm = DirectCast(colAlarms(AlarmYetToProcess.AlarmID), ClassAlarm)
                                    End If

                                    ' A due item creates an alarm only when its ID has no plain
                                    ' entry and it is not a JustUpdateDB item. This path has no
                                    ' separate Active or ForceNewAlarm test.
                                    If Alarm Is Nothing And Not JustUpdateDB Then
                                        ' Is Not already in the Main Alarm List
                                        If AlarmYetToProcess.AckDirectly = True Then
                                            ' With AckDirectly, the alarm is built already
                                            ' acknowledged at its own timestamp. The return
                                            ' timestamp stays at the default value while the item
                                            ' is active, and the ID is recorded here as
                                            ' acknowledged.
                                            Dim AlarmTimeStamp As DateTime = ModuleCommon_Utils.AddHoursToDate(AlarmYetToProcess.GetDateTime, AlarmYetToProcess.TimeStampOffsetHours)
                                            Alarm = New ClassAlarm(AlarmYetToProcess.AlarmID, AlarmYetToProcess.AlarmType, AlarmYetToProcess.Group, AlarmYetToProcess.Priority,
                                                               AlarmYetToProcess.Text, AlarmYetToProcess.Units, AlarmYetToProcess.Active, AlarmYetToProcess.Value,
                                                               AlarmTimeStamp, AlarmYetToProcess.TimeDelay,
                                                               AlarmYetToProcess.AckDirectly, AlarmYetToProcess.Value, If(AlarmYetToProcess.Active, New DateTime, AlarmTimeStamp), AlarmTimeStamp, "",
                                                               AlarmYetToProcess.AdditionalAlarmLogDataInteger01,
                                                               AlarmYetToProcess.AdditionalAlarmLogDataInteger02,
                                                               AlarmYetToProcess.AdditionalAlarmLogDataInteger03,
                                                               AlarmYetToProcess.AdditionalAlarmLogDataInteger04,
                                                               AlarmYetToProcess.AdditionalAlarmLogDataInteger05,
                                                               AlarmYetToProcess.AdditionalAlarmLogDataInteger06,
                                                               AlarmYetToProcess.AdditionalAlarmLogDataInteger07,
                                                               AlarmYetToProcess.AdditionalAlarmLogDataInteger08,
                                                               AlarmYetToProcess.TagName,
                                                               AlarmYetToProcess.TagReference,
                                                               AlarmYetToProcess.TagParameter,
                                                               AlarmYetToProcess.AlarmLimit,
                                                               AlarmYetToProcess.Document,
                                                               AlarmYetToProcess.Comment,
                                                               AlarmYetToProcess.TimeStampOffsetHours)

                                            If AlarmsToProcessArrayList.ContainsKey(AlarmYetToProcess.AlarmID) Then
                                                AlarmsToProcessArrayList(AlarmYetToProcess.AlarmID) = True
                                            Else
                                                AlarmsToProcessArrayList.Add(AlarmYetToProcess.AlarmID, True)
                                            End If

                                        Else
                                            Alarm = New ClassAlarm(AlarmYetToProcess.AlarmID, AlarmYetToProcess.AlarmType, AlarmYetToProcess.Group, AlarmYetToProcess.Priority,
                                                               AlarmYetToProcess.Text, AlarmYetToProcess.Units, AlarmYetToProcess.Active, AlarmYetToProcess.Value,
                                                               ModuleCommon_Utils.AddHoursToDate(AlarmYetToProcess.GetDateTime, AlarmYetToProcess.TimeStampOffsetHours), AlarmYetToProcess.TimeDelay,
                                                               AlarmYetToProcess.AdditionalAlarmLogDataInteger01,
                                                               AlarmYetToProcess.AdditionalAlarmLogDataInteger02,
                                                               AlarmYetToProcess.AdditionalAlarmLogDataInteger03,
                                                               AlarmYetToProcess.AdditionalAlarmLogDataInteger04,
                                                               AlarmYetToProcess.AdditionalAlarmLogDataInteger05,
                                                               AlarmYetToProcess.AdditionalAlarmLogDataInteger06,
                                                               AlarmYetToProcess.AdditionalAlarmLogDataInteger07,
                                                               AlarmYetToProcess.AdditionalAlarmLogDataInteger08,
                                                               AlarmYetToProcess.TagName,
                                                               AlarmYetToProcess.TagReference,
                                                               AlarmYetToProcess.TagParameter,
                                                               AlarmYetToProcess.AlarmLimit,
                                                               AlarmYetToProcess.Document,
                                                               AlarmYetToProcess.Comment,
                                                               AlarmYetToProcess.TimeStampOffsetHours)

                                        End If


                                        ' IDs kept acknowledged get SetAck and are recorded as
                                        ' acknowledged, whichever constructor built the alarm.
                                        If KeepAlarmAcked = True Then
                                            Alarm.SetAck("")
                                            If AlarmsToProcessArrayList.ContainsKey(AlarmYetToProcess.AlarmID) Then
                                                AlarmsToProcessArrayList(AlarmYetToProcess.AlarmID) = True
                                            Else
                                                AlarmsToProcessArrayList.Add(AlarmYetToProcess.AlarmID, True)
                                            End If
                                        End If

                                        OASAlarmLog.UpdateAlarmLogData(Alarm)

                                        ' With RetainAllRealtimeAlarms, an inactive alarm goes
                                        ' straight into colAlarms under its history key. Otherwise
                                        ' it goes under the plain ID, which is free because the
                                        ' lookup above found nothing.
                                        If ModuleCommon.RetainAllRealtimeAlarms = True Then

                                            If Alarm.Active = True Then
                                                colAlarms.Add(Alarm.AlarmID, Alarm)
                                            Else
                                                If colAlarms.ContainsKey(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")) Then
                                                    colAlarms(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")) = Alarm
                                                Else
                                                    colAlarms.Add(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff"), Alarm)
                                                End If
                                            End If
                                        Else
                                            colAlarms.Add(Alarm.AlarmID, Alarm)
                                        End If


                                        ' colNewAlarms follows the same plain-or-history key rule
                                        ' used in the first pass.
                                        If ModuleCommon.RetainAllRealtimeAlarms = True Then

                                            ' Add to new Alarms list
                                            TempAlarm = Nothing
                                            If colNewAlarms.ContainsKey(Alarm.AlarmID) Then
                                                TempAlarm = DirectCast(colNewAlarms(Alarm.AlarmID), ClassAlarm)
                                            End If

                                            If TempAlarm Is Nothing Then
                                                If Alarm.Active = True Then
                                                    colNewAlarms.Add(Alarm.AlarmID, Alarm)
                                                Else
                                                    If colNewAlarms.ContainsKey(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")) Then
                                                        colNewAlarms(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")) = Alarm
                                                    Else
                                                        colNewAlarms.Add(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff"), Alarm)
                                                    End If
                                                End If
                                            Else
                                                If Alarm.Active = True Then
                                                    colNewAlarms(Alarm.AlarmID) = Alarm
                                                Else
                                                    colNewAlarms.Remove(Alarm.AlarmID)
                                                    If colNewAlarms.ContainsKey(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")) Then
                                                        colNewAlarms(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")) = Alarm
                                                    Else
                                                        colNewAlarms.Add(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff"), Alarm)
                                                    End If
                                                End If
                                            End If

                                        Else
                                            ' Add to new Alarms list
                                            m_LastProcessAlarmCountStep = 2028

                                            TempAlarm = Nothing
                                            If colNewAlarms.ContainsKey(Alarm.AlarmID) Then
                                                TempAlarm = DirectCast(colNewAlarms(Alarm.AlarmID), ClassAlarm)
                                            End If

                                            If TempAlarm Is Nothing Then
                                                colNewAlarms.Add(Alarm.AlarmID, Alarm)
                                            Else
                                                colNewAlarms(Alarm.AlarmID) = Alarm
                                            End If
                                        End If

                                    ElseIf Alarm IsNot Nothing Then
                                        ' Process an Existing Alarm AND Process a Delete Alarm

                                        m_LastProcessAlarmCountStep = 2029

                                        ' Update the current alarm
                                        If AlarmYetToProcess.AckDirectly = True Or KeepAlarmAcked = True Then
                                            Alarm.SetAck("")
                                        End If

                                        ' No forced alarm date and no AckDirectly are passed to
                                        ' SetState. This branch changes colNewAlarms only, so
                                        ' colAlarms keeps the alarm under its plain ID even when
                                        ' it is inactive.
                                        If Alarm.SetState(AlarmYetToProcess.Group, AlarmYetToProcess.Priority,
                                                          AlarmYetToProcess.Text, AlarmYetToProcess.Units, AlarmYetToProcess.Active, AlarmYetToProcess.Value,
                                                          ModuleCommon_Utils.AddHoursToDate(AlarmYetToProcess.GetDateTime, AlarmYetToProcess.TimeStampOffsetHours), AlarmYetToProcess.TimeDelay,
                                                          AlarmYetToProcess.ForceNewAlarm, JustUpdateDB,
                                                          AlarmYetToProcess.AdditionalAlarmLogDataInteger01,
                                                          AlarmYetToProcess.AdditionalAlarmLogDataInteger02,
                                                          AlarmYetToProcess.AdditionalAlarmLogDataInteger03,
                                                          AlarmYetToProcess.AdditionalAlarmLogDataInteger04,
                                                          AlarmYetToProcess.AdditionalAlarmLogDataInteger05,
                                                          AlarmYetToProcess.AdditionalAlarmLogDataInteger06,
                                                          AlarmYetToProcess.AdditionalAlarmLogDataInteger07,
                                                          AlarmYetToProcess.AdditionalAlarmLogDataInteger08,
                                                          False,
                                                          Nothing,
                                                          False,
                                                          AlarmYetToProcess.AlarmLimit,
                                                          AlarmYetToProcess.TimeStampOffsetHours) OrElse AlarmYetToProcess.Text = "DELETEALARM" Then

                                            If AlarmsToProcessArrayList.ContainsKey(Alarm.AlarmID) Then
                                                AlarmsToProcessArrayList(Alarm.AlarmID) = Alarm.Acked
                                            Else
                                                AlarmsToProcessArrayList.Add(Alarm.AlarmID, Alarm.Acked)
                                            End If

                                            OASAlarmLog.UpdateAlarmLogData(Alarm)

                                            If ModuleCommon.RetainAllRealtimeAlarms = True Then
                                                TempAlarm = Nothing
                                                If colNewAlarms.ContainsKey(Alarm.AlarmID) Then
                                                    TempAlarm = DirectCast(colNewAlarms(Alarm.AlarmID), ClassAlarm)
                                                End If

                                                If TempAlarm Is Nothing Then
                                                    If Alarm.Active = True Then
                                                        colNewAlarms.Add(Alarm.AlarmID, Alarm)
                                                    Else
                                                        If colNewAlarms.ContainsKey(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")) Then
                                                            colNewAlarms(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")) = Alarm
                                                        Else
                                                            colNewAlarms.Add(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff"), Alarm)
                                                        End If
                                                    End If
                                                Else
                                                    If Alarm.Active = True Then
                                                        colNewAlarms(Alarm.AlarmID) = Alarm
                                                    Else
                                                        colNewAlarms.Remove(Alarm.AlarmID)
                                                        If colNewAlarms.ContainsKey(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")) Then
                                                            colNewAlarms(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")) = Alarm
                                                        Else
                                                            colNewAlarms.Add(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff"), Alarm)
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                ' Add to new Alarms list
                                                TempAlarm = Nothing
                                                If colNewAlarms.ContainsKey(Alarm.AlarmID) Then
                                                    TempAlarm = DirectCast(colNewAlarms(Alarm.AlarmID), ClassAlarm)
                                                End If
                                                If TempAlarm Is Nothing Then
                                                    colNewAlarms.Add(Alarm.AlarmID, Alarm)
                                                Else
                                                    colNewAlarms(Alarm.AlarmID) = Alarm
                                                End If
                                            End If
                                        End If

                                    End If
                                End SyncLock
                                ' Skips the remaining-time update below, which would otherwise
                                ' overwrite the 0 already recorded for this due ID.
                                Continue For
                            End If

                            ' Need to update the time remaining to wait in each of the items that are in the TimeDelay Queue
                            If NewAlarmTagsWithTimeDelayRemainingToUpdate.ContainsKey(AlarmYetToProcess.AlarmID) Then
                                ' An entry still waiting reports its positive seconds to go (6 in
                                ' the earlier example), which is later passed to
                                ' SetTimeDelayRemaining on the owning tag.
                                NewAlarmTagsWithTimeDelayRemainingToUpdate(AlarmYetToProcess.AlarmID) = TimeDiffAfterTimeDelayTotalSeconds
                            Else
                                NewAlarmTagsWithTimeDelayRemainingToUpdate.Add(AlarmYetToProcess.AlarmID, TimeDiffAfterTimeDelayTotalSeconds)
                            End If

                            Catch ex As Exception
                                ' A failing entry is logged and skipped. If it failed before being
                                ' marked due, it stays in the pending dictionary and is tried
                                ' again on the next call.
                                If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: ProcessAlarms: Time Delay Exception: " & ex.Message)
                            End Try
                        Next

                        ' Remove Item from the Time Delayed Alarms Queue
                        If NewAlarmIDsToAdd.Count > 0 Then

                            m_LastProcessAlarmCountStep = 2030
                            For Each AlarmIDToRemove As String In NewAlarmIDsToAdd
                                If colAlarmsNotYetProcessed.ContainsKey(AlarmIDToRemove) Then
                                    colAlarmsNotYetProcessed.Remove(AlarmIDToRemove)
                                End If
                            Next
                        End If

                    End SyncLock

                Catch ex As Exception
                    'Just incase interator gets modified...
                    If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: ProcessAlarms: Time Delay Exception: " & ex.Message)
                End Try

            End If ' If colAlarmsNotYetProcessed.Count > 0 Then

            ' ************************* Update Tags with Alarm Values *************************

            m_LastProcessAlarmCountStep = 2031
            ' Tag updates run only when this pass produced something to report. All three maps are
            ' pushed to tags under one lock on the tag dictionary.
            If NewAlarmTagsToUpadate.Count > 0 Or AlarmsToProcessArrayList.Count > 0 Or NewAlarmTagsWithTimeDelayRemainingToUpdate.Count > 0 Then


                ' This needs to updated - for when the tag Value is updated then more than one alarm per tag can be checked.
                m_LastProcessAlarmCountStep = 2032
                ' TempAlarmIDStringTagName is handed to GetTagNameFromAlarmID with each ID and
                ' then to the tag method, and it is shared by all three loops below.
                Dim TempAlarmIDStringTagName As String = ""

                SyncLock OASTags.m_Tags
                    Dim tempTagName As String

                    ' This list is filled only when CheckForAlarmUpdateWithDelay is set, so due
                    ' delayed alarms refresh their tag's alarm status only in that mode. An ID
                    ' whose tag name comes back empty, or names no tag, is skipped, and a failure
                    ' for one tag is ignored.
                    For Each tempAlarmID As String In NewAlarmTagsToUpadate
                        tempTagName = GetTagNameFromAlarmID(tempAlarmID, TempAlarmIDStringTagName)
                        Try
                            If tempTagName <> "" Then
                                m_LastProcessAlarmCountStep = 2033
                                If OASTags.m_Tags.ContainsKey(tempTagName) Then
                                    DirectCast(OASTags.m_Tags(tempTagName), ClassTag).SetAlarmStatus(TempAlarmIDStringTagName, TimeStartedWithTimeStampOffset)
                                End If
                                m_LastProcessAlarmCountStep = 2034
                            End If
                        Catch

                        End Try
                    Next

                    For Each tempAlarmIDKVP In AlarmsToProcessArrayList
                        tempTagName = GetTagNameFromAlarmID(tempAlarmIDKVP.Key, TempAlarmIDStringTagName)
                        Try
                            If tempTagName <> "" Then
                                If OASTags.m_Tags.ContainsKey(tempTagName) Then
                                    ' Each changed alarm's acknowledged flag, stored boxed in the
                                    ' map, is converted back with CBool and written to its tag at
                                    ' the pass time.
                                    DirectCast(OASTags.m_Tags(tempTagName), ClassTag).SetAlarmAcknowledgedValue(TempAlarmIDStringTagName, TimeStartedWithTimeStampOffset, CBool(tempAlarmIDKVP.Value))
                                End If
                            End If
                        Catch

                        End Try
                    Next

                    For Each tempAlarmIDKVP As KeyValuePair(Of String, Object) In NewAlarmTagsWithTimeDelayRemainingToUpdate
                        tempTagName = GetTagNameFromAlarmID(tempAlarmIDKVP.Key, TempAlarmIDStringTagName)
                        Try
                            If tempTagName <> "" Then
                                If OASTags.m_Tags.ContainsKey(tempTagName) Then
                                    ' Remaining seconds (0 for due alarms) go to the tag with True
                                    ' as the second argument. CDbl converts both the boxed Integer
                                    ' 0 and the boxed Double values stored in the map.
                                    DirectCast(OASTags.m_Tags(tempTagName), ClassTag).SetTimeDelayRemaining(TempAlarmIDStringTagName, True, CDbl(tempAlarmIDKVP.Value))
                                End If
                            End If
                        Catch

                        End Try
                    Next

                End SyncLock
            End If

            ' *************************** Remove Old Alarms ***************************


            m_LastProcessAlarmCountStep = 2035
            ' Old-alarm removal runs only after a pass that handled at least one queued item or
            ' raised a delayed alarm.
            If Alarms_LimitsChanged = True Then
                m_LastProcessAlarmCountStep = 2036
                ' Either removal rule enables the scan: an age limit in hours, or a comment
                ' filter.
                If ModuleCommon.RemoveOldAlarmsHours > 0 Or doRemoveAlarms Then

                    m_LastProcessAlarmCountStep = 2037
                    Dim AlarmsAreUTC As Boolean = ModuleCommon.TimeStampIsUTC

                    ' The cutoff uses the same UTC or local basis as alarm timestamps. Example:
                    ' RemoveOldAlarmsHours = 24 sets it 24 h before now. With 0 the cutoff is now,
                    ' but the date rule is then skipped below.
                    Dim DateTimeToDeleteBefore As New DateTime
                    If AlarmsAreUTC Then
                        DateTimeToDeleteBefore = DateTime.UtcNow.AddHours(-ModuleCommon.RemoveOldAlarmsHours)
                    Else
                        DateTimeToDeleteBefore = DateTime.Now.AddHours(-ModuleCommon.RemoveOldAlarmsHours)
                    End If

                    ' Removals are collected here and applied after the scan, because colAlarms
                    ' cannot change while it is being enumerated.
                    Dim AlarmsToRemove As New List(Of Object)

                    ' Every entry is checked, including history entries kept under AlarmID_stamp
                    ' keys.
                    For Each AlarmIDToCheckKVP In colAlarms

                        m_LastProcessAlarmCountStep = 4002

                        Alarm = DirectCast(AlarmIDToCheckKVP.Value, ClassAlarm)
                        If Alarm Is Nothing Then Continue For

                        m_LastProcessAlarmCountStep = 4003
                        Dim RemoveThisAlarm As Boolean = False

                        If ModuleCommon.RemoveOldAlarmsHours > 0 Then

                            ' Remove Alarms by Date
                            m_LastProcessAlarmCountStep = 4004

                            ' An alarm counts as old when its AlarmDateTime falls before the
                            ' cutoff, whether it is active or not.
                            If Alarm.AlarmDateTime < DateTimeToDeleteBefore Then
                                RemoveThisAlarm = True
                            End If
                        End If

                        If RemoveThisAlarm = False Then
                            If doRemoveAlarms Then
                                ' Remove Alarm if the Comment contains a Particular string
                                m_LastProcessAlarmCountStep = 4005
                                ' The comment filter applies only to inactive alarms, so an active
                                ' alarm is never removed because of its comment.
                                If Alarm.Active = False AndAlso
                                    Alarm.Comment.Contains(ModuleCommon.RemoveAlarmsWithCommentContaining) Then

                                    RemoveThisAlarm = True
                                End If
                            End If
                        End If

                        ' Removal is announced by setting Text to DELETEALARM on the object in
                        ' colNewAlarms: either the alarm already listed there, or this alarm added
                        ' for the purpose. The key is also queued for deletion from colAlarms. An
                        ' exception in this block only records step 4012.
                        If RemoveThisAlarm Then
                            m_LastProcessAlarmCountStep = 4006
                            Try

                                ' Add to new Alarms list
                                If ModuleCommon.RetainAllRealtimeAlarms = True Then

                                    m_LastProcessAlarmCountStep = 4007

                                    ' An active alarm with RetainAllRealtimeAlarms is removed
                                    ' under its plain ID, and the scan goes on to the next
                                    ' alarm.
                                    If Alarm.Active = True Then

                                        m_LastProcessAlarmCountStep = 4008
                                        AlarmsToRemove.Add(Alarm.AlarmID)

                                        If colNewAlarms.ContainsKey(Alarm.AlarmID) Then
                                            TempAlarm = DirectCast(colNewAlarms(Alarm.AlarmID), ClassAlarm)
                                            TempAlarm.Text = "DELETEALARM"
                                        Else
                                            Alarm.Text = "DELETEALARM"
                                            colNewAlarms.Add(Alarm.AlarmID, Alarm)
                                        End If
                                        Continue For

                                    Else
                                        m_LastProcessAlarmCountStep = 4009

                                        ' For an inactive alarm under RetainAllRealtimeAlarms,
                                        ' both the colNewAlarms entry and the removal key use the
                                        ' history key AlarmID_stamp. The ContainsKey test below
                                        ' ignores a key that is not present.
                                        If colNewAlarms.ContainsKey(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")) Then
                                            TempAlarm = DirectCast(colNewAlarms(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff")), ClassAlarm)
                                            TempAlarm.Text = "DELETEALARM"
                                        Else
                                            Alarm.Text = "DELETEALARM"
                                            colNewAlarms.Add(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff"), Alarm)
                                        End If
                                        AlarmsToRemove.Add(Alarm.AlarmID & "_" & Alarm.AlarmDateTime.ToString("yyyyMMddHHmmssfff"))
                                    End If
                                Else
                                    m_LastProcessAlarmCountStep = 4010
                                    ' Without RetainAllRealtimeAlarms, this method stores every
                                    ' alarm under its plain ID, so that key is the one removed.
                                    AlarmsToRemove.Add(Alarm.AlarmID)

                                    If colNewAlarms.ContainsKey(Alarm.AlarmID) Then
                                        TempAlarm = DirectCast(colNewAlarms(Alarm.AlarmID), ClassAlarm)
                                        TempAlarm.Text = "DELETEALARM"
                                    Else
                                        Alarm.Text = "DELETEALARM"
                                        colNewAlarms.Add(Alarm.AlarmID, Alarm)
                                    End If
                                    m_LastProcessAlarmCountStep = 4011
                                End If

                            Catch ex As Exception
                                m_LastProcessAlarmCountStep = 4012
                            End Try
                        End If
                        m_LastProcessAlarmCountStep = 4013
                    Next
                    m_LastProcessAlarmCountStep = 4014
                    ' Deletions run only after the scan, and the ContainsKey test makes a missing
                    ' key harmless.
                    If AlarmsToRemove.Count > 0 Then
                        m_LastProcessAlarmCountStep = 4015
                        For Each AlarmIDToRemove As String In AlarmsToRemove
                            If colAlarms.ContainsKey(AlarmIDToRemove) Then
                                colAlarms.Remove(AlarmIDToRemove)
                            End If
                        Next
                    End If
                    m_LastProcessAlarmCountStep = 4016
                    m_LastProcessAlarmCountStep = 3015
                End If
            End If

            ' Pending get-all-alarms requests are answered in one batch. A row list is built once
            ' from colAlarms, with a header row from the first alarm ahead of the data rows, and
            ' each request key receives its own array from ToArray over that list. With no alarms,
            ' the answer is an empty array with no header.
            SyncLock GetAllAlarmsRequests

                If GetAllAlarmsRequests.Count > 0 Then

                    Dim tempTagValueArray As New List(Of Object)
                    For Each Alarm In colAlarms.Values
                        If tempTagValueArray.Count = 0 Then
                            tempTagValueArray.Add(Alarm.GetHeader(False))
                        End If
                        tempTagValueArray.Add(Alarm.GetAlarmAsArray(False))
                    Next


                    SyncLock GetAllAlarmsResponses
                        For Each tempGetTagsRequest As String In GetAllAlarmsRequests.Keys
                            GetAllAlarmsResponses.Add(tempGetTagsRequest, tempTagValueArray.ToArray)
                        Next
                    End SyncLock
                    ' Requests are cleared under the same lock they were read under, so each
                    ' request present here has been given a response before it is removed.
                    GetAllAlarmsRequests.Clear()

                End If

            End SyncLock

            ' The protocol-object variant builds one Get_All_Alarms_Response holding header
            ' columns from the first alarm and all alarm rows, and hands the same object to every
            ' pending request. It is marked successful even when colAlarms is empty, in which case
            ' HeaderColumns is left unset.
            SyncLock GetAllAlarmsRequests_Proto

                If GetAllAlarmsRequests_Proto.Count > 0 Then

                    Dim tempTagValueArray As New List(Of BrilaRel.Alarm_Data_Raw)
                    Dim tempResponseHeader As New BrilaRel.Get_All_Alarms_Response

                    For Each Alarm In colAlarms.Values
                        If tempTagValueArray.Count = 0 Then
                            tempResponseHeader.HeaderColumns = Alarm.GetHeader(True)
                        End If
                        tempTagValueArray.Add(Alarm.GetAlarmAsArray(True))
                    Next
                    tempResponseHeader.Alarms = tempTagValueArray.ToArray
                    tempResponseHeader.Success = True

                    SyncLock GetAllAlarmsResponses_Proto
                        For Each tempGetTagsRequest As String In GetAllAlarmsRequests_Proto.Keys
                            GetAllAlarmsResponses_Proto.Add(tempGetTagsRequest, tempResponseHeader)
                        Next
                    End SyncLock
                    GetAllAlarmsRequests_Proto.Clear()

                End If

            End SyncLock

            ' Reaching 2038 means the whole pass completed without an uncaught exception.
            m_LastProcessAlarmCountStep = 2038

        Catch ex As Exception
            m_LastProcessAlarmCountStep = 2039
            ' Errors outside the inner handlers end the pass here. The queues were already
            ' swapped, so items taken from them before the failure are not put back.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: ProcessAlarms: Main Exception: " & ex.Message)
        End Try

    End Sub


End Class
