' Fans alarm updates out to per-client send objects, queues alarms added by code and delete
' requests, and later turns queued deletions into "DELETEALARM" records. SafeInvokeAlarmDataEvent
' walks either the history client map or a snapshot of the realtime client map. It picks a payload
' by each client's Version and drops clients that are stale, backed up or throwing.
' localAddAlarmsProgrammatically and localDeleteAlarm only enqueue work; ProcessDeleteAlarms later
' drains colAlarmToDeleteQueue, moving each matched alarm out of colAlarms into colNewAlarms.
' Shared collections are guarded by SyncLock on the collection objects themselves.
Imports System.Collections.Concurrent

Partial Friend Class OASAlarms

    ''' <summary>
    ''' Passes every argument unchanged to SafeInvokeAlarmDataEvent, which does all the work and
    ''' swallows its own exceptions.
    ''' </summary>
    Private Shared Sub BroadcastAlarmData(alarmData() As Object, alarmDataWithUser() As Object, alarmDataWithUnits() As Object, alarmDataWithLimitDocumentAndComment() As Object, AllData As Boolean, ForceRefresh As Boolean, HistoryAlarms As Boolean)
        Call SafeInvokeAlarmDataEvent(alarmData, alarmDataWithUser, alarmDataWithUnits, alarmDataWithLimitDocumentAndComment, AllData, ForceRefresh, HistoryAlarms)
    End Sub
    ''' <summary>
    ''' The four arrays are forms of the same update with more fields in each, and the client's
    ''' Version chooses which one is sent. AllData marks a full snapshot. ForceRefresh sends that
    ''' snapshot to every client. HistoryAlarms sends only alarmData to history clients and returns.
    ''' </summary>
    Private Shared Sub SafeInvokeAlarmDataEvent(alarmData() As Object, alarmDataWithUser() As Object, alarmDataWithUnits() As Object, alarmDataWithLimitDocumentAndComment() As Object, AllData As Boolean, ForceRefresh As Boolean, HistoryAlarms As Boolean)
        Try
            ' The step numbers set through this method only record how far a broadcast got;
            ' nothing in this file reads them, and they do not change control flow.
            m_LastBroadcastAlarmDataStep = 1
            Dim sThreadGUID As String = ""

            Dim AlarmDataGUIDPosition As Integer = 4

            ' Arrays with fewer than four elements are dropped without notice. A length of exactly
            ' 4 passes (4 < 4 is False) and gives indexes 0 to 3, which covers the alarmData(3)
            ' read on the realtime path.
            If alarmData.GetLength(0) < AlarmDataGUIDPosition Then Exit Sub

            m_LastBroadcastAlarmDataStep = 2

            ' Counts only broadcasts that got past the length check, whether history or realtime.
            CountOfSafeInvokeAlarmDataEvent += 1

            m_LastBroadcastAlarmDataStep = 3

            If HistoryAlarms Then
                Dim oEachRowTS As ClassAlarmDataSendThread
                m_LastBroadcastAlarmDataStep = 4
                ' The lock is held for the whole walk, so the history map cannot change while it
                ' is enumerated. Keys to drop are collected in RemoveList and removed after the
                ' For Each, because removing during enumeration would break the enumerator.
                SyncLock m_colHistoryAlarmInstanceGUIDs
                    m_LastBroadcastAlarmDataStep = 5
                    If m_colHistoryAlarmInstanceGUIDs.Count > 0 Then
                        m_LastBroadcastAlarmDataStep = 6
                        Dim RemoveList As New List(Of Object)
                        For Each EnumThread In m_colHistoryAlarmInstanceGUIDs
                            Try
                                sThreadGUID = EnumThread.Key
                                oEachRowTS = CType(EnumThread.Value, ClassAlarmDataSendThread)

                                If oEachRowTS IsNot Nothing Then
                                    Try
                                        ' Clients whose SyncConnection is False get nothing, but
                                        ' they are not removed here.
                                        If oEachRowTS.SyncConnection Then

                                            m_LastBroadcastAlarmDataStep = 7

                                            ' The client's queue object is the lock for all
                                            ' changes to that client, including the TimeCreated
                                            ' check and the enqueue. The realtime branch below
                                            ' uses the same lock.
                                            SyncLock oEachRowTS.queueSyncMessages
                                                m_LastBroadcastAlarmDataStep = 8

                                                ' A history client is served for at most five
                                                ' minutes after TimeCreated. For example, a client
                                                ' created six minutes ago is put in RemoveList and
                                                ' gets nothing from this broadcast.
                                                If oEachRowTS.TimeCreated < DateTime.UtcNow.AddMinutes(-5) Then
                                                    Try
                                                        RemoveList.Add(sThreadGUID)
                                                    Catch ex As Exception

                                                    End Try
                                                Else
                                                    ' Version 2 and above take the data through
                                                    ' AddRawData; Version 0, 1 or negative get the raw
                                                    ' array enqueued. History clients get alarmData
                                                    ' whatever their Version.
                                                    If oEachRowTS.Version > 0 Then
                                                        If oEachRowTS.Version > 1 Then
                                                            oEachRowTS.AddRawData(alarmData)
                                                        Else
                                                            oEachRowTS.queueSyncMessages.Enqueue(alarmData)
                                                        End If
                                                    Else
                                                        oEachRowTS.queueSyncMessages.Enqueue(alarmData)
                                                    End If
                                                End If

                                            End SyncLock

                                        End If

                                        m_LastBroadcastAlarmDataStep = 10
                                    Catch ex As Exception
                                        ' Any exception while serving one client drops that client
                                        ' and lets the loop go on. The outer catch at the same
                                        ' level does the same for errors in reading the entry.
                                        Try
                                            RemoveList.Add(sThreadGUID)
                                        Catch inner As Exception

                                        End Try
                                    End Try
                                End If
                            Catch ex As Exception
                                Try
                                    RemoveList.Add(sThreadGUID)
                                Catch inner As Exception

                                End Try
                            End Try
                        Next

                        m_LastBroadcastAlarmDataStep = 11
                        ' Removal runs after enumeration but still under the same lock. The
                        ' ContainsKey test skips keys that were listed twice.
                        If RemoveList.Count > 0 Then
                            m_LastBroadcastAlarmDataStep = 12
                            For Each sGUID As String In RemoveList
                                If m_colHistoryAlarmInstanceGUIDs.ContainsKey(sGUID) Then
                                    m_colHistoryAlarmInstanceGUIDs.Remove(sGUID)
                                End If
                            Next
                        End If

                    End If
                End SyncLock

                ' A history broadcast never reaches the realtime clients below.
                Exit Sub
            End If


            m_LastBroadcastAlarmDataStep = 13
            ' A shallow copy of the map is taken so its lock is held only briefly. Clients that
            ' register after this copy miss this broadcast, and the copied values are the same
            ' client instances.
            Dim colAlarmThreadInstanceGUIDsCurrentDictionary As List(Of KeyValuePair(Of String, Object)) = Nothing
            SyncLock m_colAlarmThreadInstanceGUIDs
                colAlarmThreadInstanceGUIDsCurrentDictionary = New List(Of KeyValuePair(Of String, Object))(m_colAlarmThreadInstanceGUIDs)
            End SyncLock
            m_LastBroadcastAlarmDataStep = 14
            If colAlarmThreadInstanceGUIDsCurrentDictionary.Count > 0 Then
                Dim RemoveList As New List(Of KeyValuePair(Of String, Object))
                Dim DeleteRefreshList As New List(Of String)
                Dim bMustSend As Boolean
                For Each EnumThread In colAlarmThreadInstanceGUIDsCurrentDictionary
                    Try
                        sThreadGUID = EnumThread.Key
                        ' For a full snapshot, a client receives it only if it has a non-empty
                        ' entry in colAlarmGUIDsRefresh, and that entry is removed when it is
                        ' used. ForceRefresh overrides this. Incremental updates (AllData False)
                        ' go to every client.
                        If AllData Then
                            bMustSend = False
                            m_LastBroadcastAlarmDataStep = 15
                            SyncLock colAlarmGUIDsRefresh
                                m_LastBroadcastAlarmDataStep = 16
                                If colAlarmGUIDsRefresh.Count > 0 Then
                                    m_LastBroadcastAlarmDataStep = 17
                                    Try
                                        If colAlarmGUIDsRefresh.ContainsKey(sThreadGUID) Then
                                            ' An entry whose value is an empty string is left in
                                            ' place and does not trigger a send.
                                            If CType(colAlarmGUIDsRefresh(sThreadGUID), String) <> "" Then
                                                colAlarmGUIDsRefresh.Remove(sThreadGUID)
                                                bMustSend = True
                                            End If
                                        End If
                                    Catch ex As Exception

                                    End Try
                                End If
                            End SyncLock
                            ' ForceRefresh sets bMustSend after the refresh check, so a forced
                            ' send still removes that client's refresh entry if it had a non-empty
                            ' one.
                            If ForceRefresh Then bMustSend = True
                        Else
                            bMustSend = True
                        End If

                        m_LastBroadcastAlarmDataStep = 18
                        If bMustSend Then

                            m_LastBroadcastAlarmDataStep = 19
                            Dim oEachRowTS As ClassAlarmDataSendThread = CType(EnumThread.Value, ClassAlarmDataSendThread)
                            If oEachRowTS IsNot Nothing Then
                                Try
                                    If oEachRowTS.SyncConnection Then
                                        ' Add data to each Client Queue
                                        m_LastBroadcastAlarmDataStep = 20
                                        SyncLock oEachRowTS.queueSyncMessages
                                            m_LastBroadcastAlarmDataStep = 21
                                            ' A backlog of more than 400 queued messages drops the
                                            ' client entirely. A client waiting for a full refresh
                                            ' skips incremental updates in the empty ElseIf, since
                                            ' the coming snapshot would clear them anyway.
                                            If oEachRowTS.queueSyncMessages.Count > 400 Then

                                                RemoveList.Add(EnumThread)
                                            ElseIf oEachRowTS.NeedsFullRefresh And AllData = False Then

                                            Else

                                                ' A full snapshot replaces whatever is queued and
                                                ' marks the client as refreshed, so incremental
                                                ' updates flow to it again.
                                                If AllData Then
                                                    oEachRowTS.ClearQueue()
                                                    oEachRowTS.NeedsFullRefresh = False
                                                End If

                                                If oEachRowTS.Version > 0 Then
                                                    If oEachRowTS.Version > 1 Then
                                                        If oEachRowTS.Version >= 4 Then
                                                            If oEachRowTS.Version >= 6 Then
                                                                oEachRowTS.AddRawData(alarmDataWithLimitDocumentAndComment)
                                                            Else
                                                                oEachRowTS.AddRawData(alarmDataWithUnits)
                                                            End If
                                                        Else
                                                            oEachRowTS.AddRawData(alarmDataWithUser)
                                                        End If
                                                    Else
                                                        oEachRowTS.queueSyncMessages.Enqueue(alarmDataWithUser)
                                                        ' Element 3 is added to QueuedAlarmCount as an
                                                        ' Integer; if it cannot convert, the catch drops the
                                                        ' client. This method adds to the count only on the
                                                        ' two Enqueue paths.
                                                        oEachRowTS.QueuedAlarmCount += CType(alarmDataWithUser(3), Integer)
                                                    End If
                                                Else
                                                    oEachRowTS.queueSyncMessages.Enqueue(alarmData)
                                                    oEachRowTS.QueuedAlarmCount += CType(alarmData(3), Integer)
                                                End If

                                                ' When the count passes MaxQueuedAlarmsPerClient, an
                                                ' idle client is dropped and an active one is
                                                ' cleared and flagged for refresh. For example, with
                                                ' AlarmClientIdleMinutes = 10, a client last polled
                                                ' 12 minutes ago is dropped; one polled 3 minutes
                                                ' ago is cleared instead. The cleared client's GUID
                                                ' is queued for colAlarmGUIDsRefresh, so the next
                                                ' AllData broadcast sends it a full snapshot.
                                                If oEachRowTS.QueuedAlarmCount > MaxQueuedAlarmsPerClient Then
                                                    If oEachRowTS.LastPolledUtc < DateTime.UtcNow.AddMinutes(-AlarmClientIdleMinutes) Then
                                                        RemoveList.Add(EnumThread)
                                                    Else
                                                        oEachRowTS.ClearQueue()
                                                        oEachRowTS.NeedsFullRefresh = True
                                                        DeleteRefreshList.Add(sThreadGUID)
                                                    End If
                                                End If

                                            End If
                                        End SyncLock
                                    End If

                                    m_LastBroadcastAlarmDataStep = 22
                                Catch ex As Exception
                                    ' A throwing client is dropped even when it was partly
                                    ' updated.
                                    RemoveList.Add(EnumThread)
                                End Try
                            End If
                        End If
                    Catch ex As Exception
                        RemoveList.Add(EnumThread)
                    End Try
                Next

                m_LastBroadcastAlarmDataStep = 23
                ' Refresh flags are written after the loop, outside any client lock, so the
                ' refresh lock is never taken while a queue lock is held. Existing entries are not
                ' overwritten.
                If DeleteRefreshList.Count > 0 Then
                    SyncLock colAlarmGUIDsRefresh
                        For Each sGUID As String In DeleteRefreshList
                            If Not colAlarmGUIDsRefresh.ContainsKey(sGUID) Then
                                colAlarmGUIDsRefresh.Add(sGUID, sGUID)
                            End If
                        Next
                    End SyncLock
                End If

                If RemoveList.Count > 0 Then
                    m_LastBroadcastAlarmDataStep = 24
                    ' The lock is taken again only for removal. Because the list came from an
                    ' earlier snapshot, a key may since have been registered again with a new
                    ' object. The Is test removes only the exact instance that failed here.
                    SyncLock m_colAlarmThreadInstanceGUIDs
                        For Each EnumThread In RemoveList
                            If m_colAlarmThreadInstanceGUIDs.ContainsKey(EnumThread.Key) Then
                                If m_colAlarmThreadInstanceGUIDs(EnumThread.Key) Is EnumThread.Value Then ' must make sure object instance is identical
                                    ' Counts only removals that actually happened, not entries in
                                    ' RemoveList.
                                    CountOfRemoveAlarmBroadcasts += 1
                                    m_colAlarmThreadInstanceGUIDs.Remove(EnumThread.Key)
                                End If
                            End If
                        Next
                    End SyncLock
                End If

            End If

            m_LastBroadcastAlarmDataStep = 25

            ' Reaching 32 marks a broadcast that finished without an exception escaping.
            m_LastBroadcastAlarmDataStep = 32

        Catch ex As Exception
            ' Every failure stops with this log entry, and the caller is not told.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SafeInvokeAlarmDataEvent: Main Exception: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' RawArray holds a version at index 0 and then eleven arrays at indexes 1 to 11, one element
    ''' per alarm, matched by position. IDs, types, groups, text and active flags are required.
    ''' Values, timestamps, delays, delay checks and limit tests get defaults if missing. Alarms are
    ''' only queued into AlarmsToProcessQueue here. The result is {"Success"} or {"Error", message}.
    ''' </summary>
    Friend Shared Function localAddAlarmsProgrammatically(RawArray() As Object) As String()
        ' Two slots hold an error pair; on success the array is shrunk to one.
        Dim sResults(1) As String

        Try
            If RawArray Is Nothing Then
                sResults(0) = "Error"
                sResults(1) = "List of Alarms Array is blank"
                Return sResults
            End If

            Try
                ' CType needs the exact array types. An Object() at index 1 fails with
                ' InvalidCastException even if it holds only strings, and a RawArray shorter than
                ' 12 throws on indexing. Both reach the inner catch and return an error pair.
                Dim Version As Integer = CInt(RawArray(0))
                Dim AlarmIDs() As String = CType(RawArray(1), String())
                Dim AlarmTypes() As String = CType(RawArray(2), String())
                Dim AlarmGroups() As String = CType(RawArray(3), String())
                Dim Priorities() As Integer = CType(RawArray(4), Integer())
                Dim AlarmText() As String = CType(RawArray(5), String())
                Dim Active() As Boolean = CType(RawArray(6), Boolean())
                Dim AlarmValues() As Double = CType(RawArray(7), Double())
                Dim AlarmDateTime() As DateTime = CType(RawArray(8), DateTime())
                Dim TimeDelay() As Integer = CType(RawArray(9), Integer())
                Dim CheckTimeDelay() As Boolean = CType(RawArray(10), Boolean())
                Dim TestLimit() As Boolean = CType(RawArray(11), Boolean())

                If AlarmIDs Is Nothing Then
                    sResults(0) = "Error"
                    sResults(1) = "List of AlarmIDs Array is blank"
                    Return sResults
                End If

                If AlarmTypes Is Nothing Then
                    sResults(0) = "Error"
                    sResults(1) = "List of AlarmTypes Array is blank"
                    Return sResults
                End If

                If AlarmGroups Is Nothing Then
                    sResults(0) = "Error"
                    sResults(1) = "List of AlarmGroups Array is blank"
                    Return sResults
                End If

                If AlarmText Is Nothing Then
                    sResults(0) = "Error"
                    sResults(1) = "List of AlarmText Array is blank"
                    Return sResults
                End If

                If Active Is Nothing Then
                    sResults(0) = "Error"
                    sResults(1) = "List of AlarmActive Array is blank"
                    Return sResults
                End If

                Dim j As Integer

                If AlarmValues Is Nothing Then
                    ' Missing numeric and flag arrays are sized from AlarmIDs and keep their
                    ' defaults: 0.0, 0 and False.
                    ReDim AlarmValues(AlarmIDs.GetLength(0) - 1)
                End If

                ' Every alarm in this call gets the same timestamp, in UTC or local time depending
                ' on TimeStampIsUTC.
                If AlarmDateTime Is Nothing Then
                    ReDim AlarmDateTime(AlarmIDs.GetLength(0) - 1)
                    Dim dtTemp As DateTime
                    If TimeStampIsUTC Then
                        dtTemp = DateTime.UtcNow
                    Else
                        dtTemp = DateTime.Now
                    End If
                    For j = 0 To AlarmDateTime.GetLength(0) - 1
                        AlarmDateTime(j) = dtTemp
                    Next
                End If

                If TimeDelay Is Nothing Then
                    ReDim TimeDelay(AlarmIDs.GetLength(0) - 1)
                End If

                If CheckTimeDelay Is Nothing Then
                    ReDim CheckTimeDelay(AlarmIDs.GetLength(0) - 1)
                End If

                If TestLimit Is Nothing Then
                    ReDim TestLimit(AlarmIDs.GetLength(0) - 1)
                End If

                ' The locks are taken in the order colAlarmGroups, then AlarmsToProcessQueue.
                ' Other code that holds both must take them in the same order, or the two can
                ' deadlock.
                SyncLock colAlarmGroups
                    SyncLock AlarmsToProcessQueue
                        ' The loop count comes from AlarmIDs. If another required array is
                        ' shorter, the loop throws partway through: earlier alarms are already
                        ' queued, but an error is returned.
                        For j = 0 To AlarmIDs.GetLength(0) - 1
                            ' Empty group names are not registered, and each non-empty group is
                            ' added once.
                            If AlarmGroups(j) <> "" Then
                                If Not colAlarmGroups.ContainsKey(AlarmGroups(j)) Then
                                    colAlarmGroups.Add(AlarmGroups(j), AlarmGroups(j))
                                End If
                            End If

                            Dim AddedAlarm As New ClassAlarmToProcess(AlarmIDs(j), AlarmTypes(j), AlarmGroups(j), Priorities(j), AlarmText(j), Active(j), AlarmValues(j), AlarmDateTime(j), TimeDelay(j), CheckTimeDelay(j), TestLimit(j))
                            AlarmsToProcessQueue.Enqueue(AddedAlarm)
                        Next
                    End SyncLock
                End SyncLock


            Catch ex As Exception
                ' Casting and enqueue failures are reported with the exception text and return at
                ' once, so the success result below is skipped.
                If OASLogs.m_LogErrors Then OASLogs.LogError("localAddAlarmsProgrammatically: Exception: " & ex.Message)
                sResults(0) = "Error"
                sResults(1) = "Error Adding Alarms" & vbNewLine & "Exception: " & ex.Message
                Return sResults
            End Try

            ReDim sResults(0)
            sResults(0) = "Success"
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localAddAlarmsProgrammatically: Main Exception: " & ex.Message)
            ReDim sResults(1)
            sResults(0) = "Error"
            sResults(1) = "Error Adding Alarms" & vbNewLine & "Exception: " & ex.Message
        End Try

        Return sResults
    End Function

    ''' <summary>
    ''' Gathers matching keys first and removes them in a second pass, so colAlarms is not changed
    ''' while it is enumerated. If removing one key fails, that failure is ignored and the other
    ''' keys are still removed.
    ''' </summary>
    Private Shared Sub ClearAlarmsWithSpecificType(AlarmType As String)
        Try
            Dim colAlarmKeysToRemove As New List(Of Object)
            For Each oInstance In colAlarms
                If CType(oInstance.Value, ClassAlarm).AlarmType = AlarmType Then
                    colAlarmKeysToRemove.Add(oInstance.Key)
                End If
            Next
            Dim sKey As String
            If colAlarmKeysToRemove.Count > 0 Then
                For Each sKey In colAlarmKeysToRemove
                    Try
                        colAlarms.Remove(sKey)
                    Catch ex As Exception

                    End Try
                Next
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: ClearAlarmsWithSpecificType: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs outside the request path. It applies every delete that localDeleteAlarm queued and
    ''' holds the queue lock while doing so, so no new request can be enqueued until the queue is
    ''' empty.
    ''' </summary>
    Private Shared Sub ProcessDeleteAlarms()
        Try
            ' Outside runtime, pending deletions are thrown away by emptying the queue instead of
            ' being processed.
            If OASRuntime.m_InRuntime = False Then
                SyncLock colAlarmToDeleteQueue
                    colAlarmToDeleteQueue.Clear()
                End SyncLock
                Exit Sub
            End If
            SyncLock colAlarmToDeleteQueue
                ' Exit Try leaves both the SyncLock and the Try, and the lock is released on the
                ' way out.
                If colAlarmToDeleteQueue.Count < 1 Then Exit Try
                Do While colAlarmToDeleteQueue.Count > 0
                    Dim RemoveObj As Object = Nothing
                    ' Because this method and localDeleteAlarm both lock the queue, the count
                    ' cannot shrink between the Count test and TryDequeue.
                    colAlarmToDeleteQueue.TryDequeue(RemoveObj)
                    Dim sAlarmID As String = CType(RemoveObj, String)
                    Dim egAlarm As ClassAlarm
                    Dim egNewAlarm As ClassAlarm
                    ' With RetainAllRealtimeAlarms, an ID not found as given is tried again after
                    ' its last 18 characters are cut off. Without it, an unknown ID is simply
                    ' dropped.
                    If RetainAllRealtimeAlarms Then
                        egAlarm = Nothing
                        If colAlarms.ContainsKey(sAlarmID) Then
                            egAlarm = CType(colAlarms(sAlarmID), ClassAlarm)
                        End If
                        If egAlarm IsNot Nothing Then
                            egNewAlarm = Nothing
                            If colNewAlarms.ContainsKey(sAlarmID) Then
                                egNewAlarm = CType(colNewAlarms(sAlarmID), ClassAlarm)
                            End If

                            ' A copy of the alarm is built with its text replaced by
                            ' "DELETEALARM", and all other fields are copied. The copy goes into
                            ' colNewAlarms and the original entry leaves colAlarms.
                            egAlarm = New ClassAlarm(egAlarm.AlarmID, egAlarm.AlarmType, egAlarm.Group, egAlarm.Priority,
                                                        "DELETEALARM", egAlarm.Units, egAlarm.Active, egAlarm.AlarmValue, egAlarm.AlarmDateTime, egAlarm.TimeDelay,
                                                        egAlarm.AdditionalAlarmLogDataInteger01, egAlarm.AdditionalAlarmLogDataInteger02,
                                                        egAlarm.AdditionalAlarmLogDataInteger03, egAlarm.AdditionalAlarmLogDataInteger04,
                                                        egAlarm.AdditionalAlarmLogDataInteger05, egAlarm.AdditionalAlarmLogDataInteger06,
                                                        egAlarm.AdditionalAlarmLogDataInteger07, egAlarm.AdditionalAlarmLogDataInteger08,
                                                        egAlarm.TagName, egAlarm.TagReference, egAlarm.TagParameter, egAlarm.AlarmLimit,
                                                        egAlarm.Document, egAlarm.Comment, egAlarm.TimeOffset)
                            ' The ContainsKey lookup only decides between Add and overwrite.
                            ' Either way the marker replaces any pending entry for that ID.
                            If egNewAlarm Is Nothing Then
                                colNewAlarms.Add(sAlarmID, egAlarm)
                            Else
                                colNewAlarms(sAlarmID) = egAlarm
                            End If

                            colAlarms.Remove(sAlarmID)
                        Else
                            Try

                                ' For example, an ID made of "Pump1.Fault" followed by 18 more
                                ' characters becomes "Pump1.Fault". An ID shorter than 18
                                ' characters throws, and the empty catch drops that request.
                                sAlarmID = sAlarmID.Remove(sAlarmID.Length - 18)
                                egAlarm = Nothing
                                If colAlarms.ContainsKey(sAlarmID) Then
                                    egAlarm = CType(colAlarms(sAlarmID), ClassAlarm)
                                End If
                                If egAlarm IsNot Nothing Then
                                    egNewAlarm = Nothing
                                    If colNewAlarms.ContainsKey(sAlarmID) Then
                                        egNewAlarm = CType(colNewAlarms(sAlarmID), ClassAlarm)
                                    End If

                                    egAlarm = New ClassAlarm(egAlarm.AlarmID, egAlarm.AlarmType, egAlarm.Group, egAlarm.Priority,
                                                                "DELETEALARM", egAlarm.Units, egAlarm.Active, egAlarm.AlarmValue, egAlarm.AlarmDateTime, egAlarm.TimeDelay,
                                                                egAlarm.AdditionalAlarmLogDataInteger01, egAlarm.AdditionalAlarmLogDataInteger02,
                                                                egAlarm.AdditionalAlarmLogDataInteger03, egAlarm.AdditionalAlarmLogDataInteger04,
                                                                egAlarm.AdditionalAlarmLogDataInteger05, egAlarm.AdditionalAlarmLogDataInteger06,
                                                                egAlarm.AdditionalAlarmLogDataInteger07, egAlarm.AdditionalAlarmLogDataInteger08,
                                                                egAlarm.TagName, egAlarm.TagReference, egAlarm.TagParameter, egAlarm.AlarmLimit,
                                                                egAlarm.Document, egAlarm.Comment, egAlarm.TimeOffset)
                                    If egNewAlarm Is Nothing Then
                                        colNewAlarms.Add(sAlarmID, egAlarm)
                                    Else
                                        colNewAlarms(sAlarmID) = egAlarm
                                    End If

                                    colAlarms.Remove(sAlarmID)
                                End If
                            Catch ex As Exception

                            End Try

                        End If
                    Else
                        ' This branch does the same as the direct match above but never tries the
                        ' shortened ID.
                        egAlarm = Nothing
                        If colAlarms.ContainsKey(sAlarmID) Then
                            egAlarm = CType(colAlarms(sAlarmID), ClassAlarm)
                        End If
                        If egAlarm IsNot Nothing Then
                            egNewAlarm = Nothing
                            If colNewAlarms.ContainsKey(sAlarmID) Then
                                egNewAlarm = CType(colNewAlarms(sAlarmID), ClassAlarm)
                            End If

                            egAlarm = New ClassAlarm(egAlarm.AlarmID, egAlarm.AlarmType, egAlarm.Group, egAlarm.Priority,
                                                        "DELETEALARM", egAlarm.Units, egAlarm.Active, egAlarm.AlarmValue, egAlarm.AlarmDateTime, egAlarm.TimeDelay,
                                                        egAlarm.AdditionalAlarmLogDataInteger01, egAlarm.AdditionalAlarmLogDataInteger02,
                                                        egAlarm.AdditionalAlarmLogDataInteger03, egAlarm.AdditionalAlarmLogDataInteger04,
                                                        egAlarm.AdditionalAlarmLogDataInteger05, egAlarm.AdditionalAlarmLogDataInteger06,
                                                        egAlarm.AdditionalAlarmLogDataInteger07, egAlarm.AdditionalAlarmLogDataInteger08,
                                                        egAlarm.TagName, egAlarm.TagReference, egAlarm.TagParameter, egAlarm.AlarmLimit,
                                                        egAlarm.Document, egAlarm.Comment, egAlarm.TimeOffset)
                            If egNewAlarm Is Nothing Then
                                colNewAlarms.Add(sAlarmID, egAlarm)
                            Else
                                colNewAlarms(sAlarmID) = egAlarm
                            End If

                            colAlarms.Remove(sAlarmID)
                        End If

                    End If
                Loop
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: ProcessDeleteAlarms: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the input and the caller's rights, then only queues the ID. "Success" means the
    ''' delete was accepted, not that it was done; ProcessDeleteAlarms carries it out later.
    ''' </summary>
    Private Shared Function localDeleteAlarm(SecUserName As String, SecPasswordEncrypted As String, AlarmID As String, localMasterOverride As Boolean) As String()
        Dim sResults(1) As String

        Try
            If AlarmID = "" Then
                sResults(0) = "Error"
                sResults(1) = "No Alarms were specified to delete"
                Return sResults
            End If

            ' The permission check is skipped when localMasterOverride or SecurityEnableAll is
            ' set.
            If Not localMasterOverride Then
                If Not SecurityEnableAll Then
                    Try
                        Dim groupHandle As ClassSecurity = OASSecurity.Securities.GetSecurityGroupForUser(SecUserName, SecPasswordEncrypted, localMasterOverride)
                        If groupHandle Is Nothing Then
                            sResults(0) = "Error"
                            sResults(1) = "Could not obtain Security Group to determine access rights"
                            Return sResults
                        End If

                        ' Because Or does not short-circuit, Ready() is always called. The
                        ' DeleteAlarms feature is required unless the group has EnableAll and
                        ' security is Ready. For example, EnableAll True with Ready False still
                        ' needs the feature.
                        If Not groupHandle.EnableAll Or Not OASSecurity.Securities.Ready() Then
                            If Not groupHandle.GetEnableFeature("DeleteAlarms") Then
                                sResults(0) = "Error"
                                sResults(1) = "Invalid Security Access to Delete Alarms"
                                Return sResults
                            End If
                        End If
                    Catch ex As Exception
                        ' Any exception from the security lookup is reported as a failure to get
                        ' the group, so the cause is not passed to the caller.
                        sResults(0) = "Error"
                        sResults(1) = "Could not obtain Security Group to determine access rights"
                        Return sResults
                    End Try
                End If
            End If

            ' The queue is locked even though it is concurrent, so this enqueue cannot run while
            ' ProcessDeleteAlarms is draining or emptying it.
            SyncLock colAlarmToDeleteQueue
                colAlarmToDeleteQueue.Enqueue(AlarmID)
            End SyncLock

            ReDim sResults(0)
            sResults(0) = "Success"
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localDeleteAlarm: Main Exception: " & ex.Message)
            ' Unlike localAddAlarmsProgrammatically, the error returned here leaves out the
            ' exception text, which goes only to the log.
            ReDim sResults(1)
            sResults(0) = "Error"
            sResults(1) = "Error Deleting Alarm"
        End Try

        Return sResults
    End Function

    ''' <summary>
    ''' Exposes localDeleteAlarm with the same result shapes. Its own catch only handles exceptions
    ''' that escape localDeleteAlarm's handler, such as one thrown while logging.
    ''' </summary>
    Friend Shared Function SecureDeleteAlarm(SecUserName As String, SecPasswordEncrypted As String, AlarmID As String, localMasterOverride As Boolean) As String()
        Try

            Return localDeleteAlarm(SecUserName, SecPasswordEncrypted, AlarmID, localMasterOverride)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureDeleteAlarm: Main Exception: " & ex.Message)
            Return New String() {"Error", "SecureDeleteAlarm error: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' The ID is recorded once in colAlarmIDsToAck, and repeat calls do not add it again. The
    ''' remote call is made outside the lock on every call, even when the ID was already present.
    ''' </summary>
    Friend Shared Sub AlarmIdToAcknowledge(AlarmIdToAck As String)
        SyncLock colAlarmIDsToAck
            If Not colAlarmIDsToAck.ContainsKey(AlarmIdToAck) Then
                colAlarmIDsToAck.Add(AlarmIdToAck, AlarmIdToAck)
            End If
        End SyncLock
        AddAlarmIDToAckRemoteServices(AlarmIdToAck)
    End Sub


End Class
