' Applies the acknowledgement and un-acknowledgement requests that other code queues for the
' realtime alarm list, once per call. ProcessAcks wraps client-supplied alarm IDs into
' ClassAlarmIDsWithUser batches. It acknowledges the matching colAlarms entries through SetAck,
' logs them with OASAlarmLog, republishes them through colNewAlarms and pushes the acked state
' into the tags named by GetTagNameFromAlarmID. It also forwards IDs queued by AddAlarmIDForAEAck
' to the non-classic AE servers. ProcessAlarmGroupsToAck does the same alarm and tag work for
' group-wide, per-ID and keep-acked requests and sends un-acks straight to tags. When
' OASRuntime.m_InRuntime is False, both methods discard their pending queues instead of processing
' them.
Partial Friend Class OASAlarms

    ''' <summary>
    ''' Runs one pass over the acknowledgement inputs. An exception not caught by an inner handler
    ''' ends the pass; it is logged when error logging is on.
    ''' </summary>
    Private Shared Sub ProcessAcks()
        Try
            Dim lngAlarm As ClassAlarm
            Dim lngNewAlarm As ClassAlarm
            Dim lngAckAlarm As ClassAlarmIDsWithUser
            Dim strAckIDs() As String
            ' Maps each acknowledged alarm ID to the alarm's Acked value after SetAck. An alarm
            ' acked by several requests in one pass keeps a single entry with the latest value, so
            ' its tag is updated once.
            Dim colAcks As Dictionary(Of String, Object)
            Dim objTemp As Object
            Dim strTemp As String
            Dim ts As DateTime
            Dim strTagName As String
            Dim strAEOPCServerName As String
            Dim lngObject As Object
            Dim strObjects() As String
            Dim lngAEOPCServer As ClassAEOPCServer

            ' Outside runtime nothing is processed: pending client acks are thrown away, so they
            ' are never applied when runtime starts later.
            If Not OASRuntime.m_InRuntime Then
                If colAlarmAcksQueue.Count > 0 Then
                    SyncLock colAlarmAcksQueue
                        ' The queue is replaced rather than drained. The lock is held on the old
                        ' instance, so code that locks colAlarmAcksQueue afterwards synchronizes
                        ' on the new one.
                        colAlarmAcksQueue = New Concurrent.ConcurrentQueue(Of Object)
                    End SyncLock
                End If
                If colAlarmIDsToAck.Count > 0 Then
                    SyncLock colAlarmIDsToAck
                        colAlarmIDsToAck.Clear()
                    End SyncLock
                End If

            Else
                'Check to see if there are any acks from the client
                If colAlarmIDsToAck.Count > 0 Then
                    SyncLock colAlarmIDsToAck
                        ' The IDs are copied into an array sized to the current count, and the
                        ' dictionary is cleared under the same lock. Code that also locks it
                        ' cannot add an ID between the copy and the clear.
                        ReDim strAckIDs(colAlarmIDsToAck.Count - 1)
                        colAlarmIDsToAck.Keys.CopyTo(strAckIDs, 0)
                        colAlarmIDsToAck.Clear()
                        ' The queue lock is taken inside the dictionary lock; other code needing
                        ' both must take them in this order.
                        SyncLock colAlarmAcksQueue
                            ' Client acks become one batch with an empty user name and then go
                            ' through the same loop as batches queued with a user.
                            colAlarmAcksQueue.Enqueue(New ClassAlarmIDsWithUser(strAckIDs, "", False, 0, Integer.MaxValue, False, Nothing, Nothing))
                        End SyncLock
                    End SyncLock
                End If

                'Process the acknowledgements
                ' Only the ack processing below is skipped on a runtime pass with no queued acks;
                ' the OPC UA AE forwarding after it still runs.
                If colAlarmAcksQueue.Count > 0 Then

                ' Starts empty on each pass and collects only alarms for which SetAck returned
                ' True.
                colAcks = New Dictionary(Of String, Object)
                SyncLock colAlarmAcksQueue
                    ' The whole drain holds the queue lock, so code that locks the queue to add a
                    ' batch waits until this drain finishes.
                    Do While colAlarmAcksQueue.Count > 0
                        ' Reset before each dequeue so a failed TryDequeue cannot leave the
                        ' previous batch in objTemp.
                        objTemp = Nothing
                        colAlarmAcksQueue.TryDequeue(objTemp)
                        ' Each item is treated as a ClassAlarmIDsWithUser. Its User goes to
                        ' SetAck, and CheckIfOKToAck is asked per alarm with that alarm's priority
                        ' and group, so one batch can ack some IDs and skip others.
                        lngAckAlarm = objTemp
                        For Each strTemp In lngAckAlarm.AlarmIDs
                            ' With RetainAllRealtimeAlarms on, an ID that is not a key of
                            ' colAlarms gets a second lookup with its last 18 characters removed.
                            If ModuleCommon.RetainAllRealtimeAlarms Then
                                lngAlarm = Nothing
                                If colAlarms.ContainsKey(strTemp) Then
                                    lngAlarm = colAlarms(strTemp)
                                End If
                                If Not lngAlarm Is Nothing Then
                                    If lngAckAlarm.CheckIfOKToAck(lngAlarm.Priority, lngAlarm.Group) Then
                                        If lngAlarm.SetAck(lngAckAlarm.User) Then
                                            If colAcks.ContainsKey(lngAlarm.AlarmID) Then
                                                colAcks(lngAlarm.AlarmID) = lngAlarm.Acked
                                            Else
                                                colAcks.Add(lngAlarm.AlarmID, lngAlarm.Acked)
                                            End If
                                            Call OASAlarmLog.UpdateAlarmLogData(lngAlarm)

                                            'Add to New Alarms
                                            lngNewAlarm = Nothing
                                            ' The alarm is stored in colNewAlarms under the ID it
                                            ' was found by, replacing any earlier entry for that
                                            ' key.
                                            If colNewAlarms.ContainsKey(strTemp) Then
                                                lngNewAlarm = colNewAlarms(strTemp)
                                            End If
                                            If lngNewAlarm Is Nothing Then
                                                Call colNewAlarms.Add(strTemp, lngAlarm)
                                            Else
                                                colNewAlarms(strTemp) = lngAlarm
                                            End If
                                        End If
                                    End If
                                Else
                                    ' For example, a 30-character ID is cut to its first 12
                                    ' characters and looked up again. An ID shorter than 18
                                    ' characters makes Remove throw, and the empty Catch skips
                                    ' that ID. Only an alarm that is still Active is acknowledged
                                    ' through this fallback.
                                    Try
                                        ' strTemp itself is overwritten, so the shortened ID is
                                        ' also the key used in colNewAlarms below.
                                        strTemp = strTemp.Remove(strTemp.Length - 18)
                                        lngAlarm = Nothing
                                        If colAlarms.ContainsKey(strTemp) Then
                                            lngAlarm = colAlarms(strTemp)
                                        End If
                                        If Not lngAlarm Is Nothing AndAlso lngAlarm.Active Then
                                            If lngAckAlarm.CheckIfOKToAck(lngAlarm.Priority, lngAlarm.Group) Then
                                                If lngAlarm.SetAck(lngAckAlarm.User) Then
                                                    If colAcks.ContainsKey(lngAlarm.AlarmID) Then
                                                        colAcks(lngAlarm.AlarmID) = lngAlarm.Acked
                                                    Else
                                                        colAcks.Add(lngAlarm.AlarmID, lngAlarm.Acked)
                                                    End If
                                                    Call OASAlarmLog.UpdateAlarmLogData(lngAlarm)

                                                    'Add to New Alarms
                                                    lngNewAlarm = Nothing
                                                    If colNewAlarms.ContainsKey(strTemp) Then
                                                        lngNewAlarm = colNewAlarms(strTemp)
                                                    End If
                                                    If lngNewAlarm Is Nothing Then
                                                        Call colNewAlarms.Add(strTemp, lngAlarm)
                                                    Else
                                                        colNewAlarms(strTemp) = lngAlarm
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If
                            Else
                                ' Without RetainAllRealtimeAlarms only the exact ID is tried, and
                                ' colNewAlarms is keyed by the alarm's own AlarmID rather than the
                                ' requested string.
                                lngAlarm = Nothing
                                If colAlarms.ContainsKey(strTemp) Then
                                    lngAlarm = colAlarms(strTemp)
                                End If
                                If Not lngAlarm Is Nothing Then
                                    If lngAckAlarm.CheckIfOKToAck(lngAlarm.Priority, lngAlarm.Group) Then
                                        If lngAlarm.SetAck(lngAckAlarm.User) Then
                                            If colAcks.ContainsKey(lngAlarm.AlarmID) Then
                                                colAcks(lngAlarm.AlarmID) = lngAlarm.Acked
                                            Else
                                                colAcks.Add(lngAlarm.AlarmID, lngAlarm.Acked)
                                            End If
                                            Call OASAlarmLog.UpdateAlarmLogData(lngAlarm)

                                            'Add to New Alarms
                                            lngNewAlarm = Nothing
                                            If colNewAlarms.ContainsKey(lngAlarm.AlarmID) Then
                                                lngNewAlarm = colNewAlarms(lngAlarm.AlarmID)
                                            End If
                                            If lngNewAlarm Is Nothing Then
                                                Call colNewAlarms.Add(lngAlarm.AlarmID, lngAlarm)
                                            Else
                                                colNewAlarms(lngAlarm.AlarmID) = lngAlarm
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Loop
                End SyncLock
                ' Tags are touched only when at least one alarm actually changed in this pass.
                If colAcks.Count > 0 Then
                    ' One timestamp, in UTC or local time depending on TimeStampIsUTC, is shared
                    ' by every tag updated in this pass.
                    If ModuleCommon.TimeStampIsUTC Then
                        ts = DateTime.UtcNow
                    Else
                        ts = DateTime.Now
                    End If
                    ' Set once before the loop, not per entry. It is handed to
                    ' GetTagNameFromAlarmID and then to SetAlarmAcknowledgedValue.
                    strAEOPCServerName = ""

                    ' The tag dictionary stays locked for the whole loop, so all lookups and
                    ' updates of this pass see the same set of tags.
                    SyncLock OASTags.m_Tags
                        For Each lngKeyPair In colAcks
                            strTagName = GetTagNameFromAlarmID(lngKeyPair.Key, strAEOPCServerName)
                            Try
                                ' IDs that map to no name, or to a name not in m_Tags, are
                                ' skipped. An exception from one tag is swallowed so the remaining
                                ' acks still reach their tags. CBool turns the stored Acked value
                                ' back into a Boolean.
                                If strTagName <> "" AndAlso OASTags.m_Tags.ContainsKey(strTagName) Then
                                    CType(OASTags.m_Tags(strTagName), ClassTag).SetAlarmAcknowledgedValue(strAEOPCServerName, ts, CBool(lngKeyPair.Value))
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                    End SyncLock
                End If
                End If

            End If

            'Check for an Acks that were created in the OPCUA AE Server
            Dim strIDs As New List(Of String)
            ' Runs on every pass, in or out of runtime, so this queue is always drained; a Nothing
            ' entry becomes an empty string.
            Do While ModuleCommon.AlarmIDsToAckInOPCUAAE.TryDequeue(lngObject)
                strIDs.Add(If(lngObject Is Nothing, "", lngObject.ToString))
            Loop
            Dim intCount As Integer = strIDs.Count
            strObjects = strIDs.ToArray

            ' IDs drained while RuntimeStarted is False are dropped, not requeued. Every
            ' non-classic AE server receives the same array instance.
            If intCount > 0 AndAlso ModuleCommon.RuntimeStarted Then
                SyncLock ModuleCommon.AEOPCServers
                    If ModuleCommon.AEOPCServers.Count > 0 Then
                        For Each lngAEOPCServer In ModuleCommon.AEOPCServers.Values
                            If Not lngAEOPCServer.ClassicOPC Then
                                Call lngAEOPCServer.SetAlarmIDsToAck(strObjects)
                            End If
                        Next
                    End If
                End SyncLock
            End If

        Catch ex As Exception
            ' The message names ModuleCommon as its source. Entries not yet dequeued when the
            ' failure happened stay queued for the next pass.
            If OASLogs.m_LogErrors Then Call OASLogs.LogError("ModuleCommon: ProcessAcks: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Queues an ID acknowledged in the OPC UA AE server without checking it. The next ProcessAcks
    ''' pass forwards it to every non-classic AE server, or drops it if the runtime has not started
    ''' by then.
    ''' </summary>
    Friend Shared Sub AddAlarmIDForAEAck(ByVal AlarmID As String)
        Call ModuleCommon.AlarmIDsToAckInOPCUAAE.Enqueue(AlarmID)
    End Sub

    ''' <summary>
    ''' Handles five queues of semicolon-separated strings in a fixed order: group acks, un-acks,
    ''' acks that are also recorded in AlarmIDsToKeepAcked, plain acks, then removals from that
    ''' list. It ends by pushing the acked state of changed alarms to their tags, as ProcessAcks
    ''' does.
    ''' </summary>
    Private Shared Sub ProcessAlarmGroupsToAck()
        Try
            Dim lngAlarm As ClassAlarm
            Dim colAcks As Dictionary(Of String, Object)
            Dim strGroup As String
            Dim strAlarmGroups() As String
            Dim strTemp As String
            Dim objTemp As Object
            Dim lngKeyPair As KeyValuePair(Of String, Object)
            Dim strAlarmTagName As String()
            Dim intAlarmConditionAcked As Integer
            Dim strGroupBase As String
            Dim strBaseGroup As String
            Dim strTagName As String
            Dim strBaseArray As String()
            Dim x As Integer
            Dim lngTagGroup As ClassGroup
            Dim lngTag As ClassTag
            Dim strAlarmIDs() As String
            Dim strAckedAlarmID As String
            Dim ts As DateTime
            Dim strAEOPCServerName As String

            ' Outside runtime every queue is swapped for a new empty one and the keep-acked list
            ' is cleared. Exit Try then ends the method without processing anything.
            If Not OASRuntime.m_InRuntime Then
                SyncLock AlarmGroupsToAckQueue
                    AlarmGroupsToAckQueue = New Concurrent.ConcurrentQueue(Of Object)
                End SyncLock
                SyncLock AlarmIDsToAckQueue
                    AlarmIDsToAckQueue = New Concurrent.ConcurrentQueue(Of Object)
                End SyncLock
                SyncLock AlarmIDsToAckNotKeepQueue
                    AlarmIDsToAckNotKeepQueue = New Concurrent.ConcurrentQueue(Of Object)
                End SyncLock
                SyncLock AlarmIDsToUnAckQueue
                    AlarmIDsToUnAckQueue = New Concurrent.ConcurrentQueue(Of Object)
                End SyncLock
                SyncLock AlarmIDsToRemoveAckQueue
                    AlarmIDsToRemoveAckQueue = New Concurrent.ConcurrentQueue(Of Object)
                End SyncLock
                SyncLock AlarmIDsToKeepAcked
                    Call AlarmIDsToKeepAcked.Clear()
                End SyncLock
                Exit Try
            End If

            ' Shared by all the ack queues below, so each changed alarm updates its tag once at
            ' the end of the pass; un-acks never add to it.
            colAcks = New Dictionary(Of String, Object)

            If AlarmGroupsToAckQueue.Count > 0 Then
                SyncLock AlarmGroupsToAckQueue
                    Do While AlarmGroupsToAckQueue.Count > 0
                        objTemp = Nothing
                        AlarmGroupsToAckQueue.TryDequeue(objTemp)
                        strGroup = objTemp
                        ' Group requests dequeued while colAlarms is empty are dropped, not kept
                        ' for later.
                        If colAlarms.Count > 0 Then
                            ' An empty request acknowledges every alarm in colAlarms. So does a
                            ' Nothing entry, because VB compares Nothing equal to an empty string.
                            If strGroup = "" Then
                                For Each lngKeyPair In colAlarms
                                    lngAlarm = lngKeyPair.Value
                                    ' SetAck gets an empty user. Only a True result is logged,
                                    ' republished and later sent to the tag.
                                    If lngAlarm.SetAck("") Then
                                        If colAcks.ContainsKey(lngAlarm.AlarmID) Then
                                            colAcks(lngAlarm.AlarmID) = lngAlarm.Acked
                                        Else
                                            Call colAcks.Add(lngAlarm.AlarmID, lngAlarm.Acked)
                                        End If
                                        Call OASAlarmLog.UpdateAlarmLogData(lngAlarm)
                                        If Not colNewAlarms.ContainsKey(lngAlarm.AlarmID) Then
                                            Call colNewAlarms.Add(lngAlarm.AlarmID, lngAlarm)
                                        Else
                                            colNewAlarms(lngAlarm.AlarmID) = lngAlarm
                                        End If
                                    End If
                                Next
                            Else
                                ' Otherwise the request is a list of group names. For "A;B", every
                                ' alarm whose Group equals "A" exactly is acked, then every alarm
                                ' in "B", with a full scan of colAlarms for each name.
                                strAlarmGroups = strGroup.Split(";")
                                If Not strAlarmGroups Is Nothing AndAlso strAlarmGroups.GetLength(0) > 0 Then
                                    For Each strTemp In strAlarmGroups
                                        For Each lngKeyPair In colAlarms
                                            lngAlarm = lngKeyPair.Value
                                            If lngAlarm.Group = strTemp AndAlso lngAlarm.SetAck("") Then
                                                If colAcks.ContainsKey(lngAlarm.AlarmID) Then
                                                    colAcks(lngAlarm.AlarmID) = lngAlarm.Acked
                                                Else
                                                    Call colAcks.Add(lngAlarm.AlarmID, lngAlarm.Acked)
                                                End If
                                                Call OASAlarmLog.UpdateAlarmLogData(lngAlarm)
                                                If Not colNewAlarms.ContainsKey(lngAlarm.AlarmID) Then
                                                    Call colNewAlarms.Add(lngAlarm.AlarmID, lngAlarm)
                                                Else
                                                    colNewAlarms(lngAlarm.AlarmID) = lngAlarm
                                                End If
                                            End If
                                        Next
                                    Next
                                End If
                            End If
                        End If
                    Loop
                End SyncLock
            End If

            ' Un-acks are handled before any ack queue in each pass. Each entry is a semicolon
            ' list of tag alarm names, not alarm IDs, and the work goes through the tag rather
            ' than the alarm.
            SyncLock AlarmIDsToUnAckQueue
                If AlarmIDsToUnAckQueue.Count > 0 Then
                    Do While AlarmIDsToUnAckQueue.Count > 0
                        objTemp = Nothing
                        AlarmIDsToUnAckQueue.TryDequeue(objTemp)
                        strTemp = objTemp
                        If strTemp <> "" Then
                            strAlarmTagName = strTemp.Split(";")
                            If Not strAlarmTagName Is Nothing AndAlso strAlarmTagName.GetLength(0) > 0 Then
                                ' The loop reuses strTemp as its variable; the split array already
                                ' exists, so overwriting the dequeued string does not affect the
                                ' iteration.
                                For Each strTemp In strAlarmTagName
                                    intAlarmConditionAcked = 0
                                    ' The suffix picks the condition passed to UnAckAlarm: _HiHi
                                    ' 1, _Hi 2, _Lo 3, _LoLo 4, _Dig 5, _ROC 6. The checks cannot
                                    ' overlap, since "_HiHi" does not end with "_Hi" and "_LoLo"
                                    ' does not end with "_Lo". A name with none of these suffixes
                                    ' is ignored.
                                    If strTemp.EndsWith("_HiHi") Then
                                        strGroupBase = strTemp.Remove(strTemp.Length - 5, 5)
                                        intAlarmConditionAcked = 1
                                    End If
                                    If strTemp.EndsWith("_Hi") Then
                                        strGroupBase = strTemp.Remove(strTemp.Length - 3, 3)
                                        intAlarmConditionAcked = 2
                                    End If
                                    If strTemp.EndsWith("_Lo") Then
                                        strGroupBase = strTemp.Remove(strTemp.Length - 3, 3)
                                        intAlarmConditionAcked = 3
                                    End If
                                    If strTemp.EndsWith("_LoLo") Then
                                        strGroupBase = strTemp.Remove(strTemp.Length - 5, 5)
                                        intAlarmConditionAcked = 4
                                    End If
                                    If strTemp.EndsWith("_Dig") Then
                                        strGroupBase = strTemp.Remove(strTemp.Length - 4, 4)
                                        intAlarmConditionAcked = 5
                                    End If
                                    If strTemp.EndsWith("_ROC") Then
                                        strGroupBase = strTemp.Remove(strTemp.Length - 4, 4)
                                        intAlarmConditionAcked = 6
                                    End If
                                    If intAlarmConditionAcked > 0 Then
                                        strBaseGroup = ""
                                        ' Everything before the last dot is the group path and the
                                        ' last part is the tag name. "Area1.Pumps.Flow_HiHi" gives
                                        ' base "Area1.Pumps.Flow", group "Area1.Pumps", tag "Flow"
                                        ' and condition 1. A name without a dot is looked up in
                                        ' OASTags.BaseGroup.
                                        strBaseArray = strGroupBase.Split(".")
                                        If strBaseArray.GetLength(0) > 1 Then
                                            For x = 0 To strBaseArray.GetLength(0) - 2
                                                If x > 0 Then strBaseGroup &= "."
                                                strBaseGroup &= strBaseArray(x)
                                            Next
                                            strTagName = strBaseArray(strBaseArray.GetLength(0) - 1)
                                        Else
                                            strTagName = strGroupBase
                                            strBaseGroup = ""
                                        End If
                                        If strBaseGroup = "" Then
                                            lngTagGroup = OASTags.BaseGroup
                                        Else
                                            lngTagGroup = OASTagGroups.GetGroupFromBase(strBaseGroup)
                                        End If
                                        ' An unknown group or tag is skipped without logging.
                                        If Not lngTagGroup Is Nothing Then
                                            lngTag = lngTagGroup.GetTag(strTagName)
                                            If Not lngTag Is Nothing Then
                                                Call lngTag.UnAckAlarm(intAlarmConditionAcked)
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Loop
                End If
            End SyncLock

            ' AlarmIDsToKeepAcked is locked inside the queue lock, the same order the removal
            ' queue uses below. Every requested ID is recorded in the keep list even when no
            ' current alarm matches it.
            SyncLock AlarmIDsToAckQueue
                If AlarmIDsToAckQueue.Count > 0 Then
                    SyncLock AlarmIDsToKeepAcked
                        Do While AlarmIDsToAckQueue.Count > 0
                            objTemp = Nothing
                            AlarmIDsToAckQueue.TryDequeue(objTemp)
                            strTemp = objTemp
                            If strTemp <> "" Then
                                strAlarmIDs = strTemp.Split(";")
                                If Not strAlarmIDs Is Nothing AndAlso strAlarmIDs.GetLength(0) > 0 Then
                                    For Each strAckedAlarmID In strAlarmIDs
                                        If Not AlarmIDsToKeepAcked.ContainsKey(strAckedAlarmID) Then
                                            Call AlarmIDsToKeepAcked.Add(strAckedAlarmID, strAckedAlarmID)
                                        End If
                                        If colAlarms.Count > 0 Then
                                            ' The ID is matched against each alarm's AlarmID by a
                                            ' full scan of colAlarms rather than by key, so a
                                            ' request with n IDs costs n scans.
                                            For Each lngKeyPair In colAlarms
                                                lngAlarm = lngKeyPair.Value
                                                If lngAlarm.AlarmID = strAckedAlarmID AndAlso lngAlarm.SetAck("") Then
                                                    If colAcks.ContainsKey(lngAlarm.AlarmID) Then
                                                        colAcks(lngAlarm.AlarmID) = lngAlarm.Acked
                                                    Else
                                                        Call colAcks.Add(lngAlarm.AlarmID, lngAlarm.Acked)
                                                    End If
                                                    Call OASAlarmLog.UpdateAlarmLogData(lngAlarm)
                                                    If Not colNewAlarms.ContainsKey(lngAlarm.AlarmID) Then
                                                        Call colNewAlarms.Add(lngAlarm.AlarmID, lngAlarm)
                                                    Else
                                                        colNewAlarms(lngAlarm.AlarmID) = lngAlarm
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            End If
                        Loop
                    End SyncLock
                End If
            End SyncLock

            ' Acknowledges the same way as the queue above, but leaves AlarmIDsToKeepAcked
            ' untouched.
            SyncLock AlarmIDsToAckNotKeepQueue
                If AlarmIDsToAckNotKeepQueue.Count > 0 Then
                    Do While AlarmIDsToAckNotKeepQueue.Count > 0
                        objTemp = Nothing
                        AlarmIDsToAckNotKeepQueue.TryDequeue(objTemp)
                        strTemp = objTemp
                        If strTemp <> "" Then
                            strAlarmIDs = strTemp.Split(";")
                            If Not strAlarmIDs Is Nothing AndAlso strAlarmIDs.GetLength(0) > 0 Then
                                For Each strAckedAlarmID In strAlarmIDs
                                    If colAlarms.Count > 0 Then
                                        For Each lngKeyPair In colAlarms
                                            lngAlarm = lngKeyPair.Value
                                            If lngAlarm.AlarmID = strAckedAlarmID AndAlso lngAlarm.SetAck("") Then
                                                If colAcks.ContainsKey(lngAlarm.AlarmID) Then
                                                    colAcks(lngAlarm.AlarmID) = lngAlarm.Acked
                                                Else
                                                    Call colAcks.Add(lngAlarm.AlarmID, lngAlarm.Acked)
                                                End If
                                                Call OASAlarmLog.UpdateAlarmLogData(lngAlarm)
                                                If Not colNewAlarms.ContainsKey(lngAlarm.AlarmID) Then
                                                    Call colNewAlarms.Add(lngAlarm.AlarmID, lngAlarm)
                                                Else
                                                    colNewAlarms(lngAlarm.AlarmID) = lngAlarm
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        End If
                    Loop
                End If
            End SyncLock

            ' Removals run after both ack queues, so an ID added to and removed from the keep list
            ' in the same pass ends up absent. Only the keep list changes; no alarm's ack state is
            ' altered here.
            SyncLock AlarmIDsToRemoveAckQueue
                If AlarmIDsToRemoveAckQueue.Count > 0 Then
                    SyncLock AlarmIDsToKeepAcked
                        Do While AlarmIDsToRemoveAckQueue.Count > 0
                            objTemp = Nothing
                            AlarmIDsToRemoveAckQueue.TryDequeue(objTemp)
                            strTemp = objTemp
                            If strTemp <> "" Then
                                strAlarmIDs = strTemp.Split(";")
                                If Not strAlarmIDs Is Nothing AndAlso strAlarmIDs.GetLength(0) > 0 Then
                                    For Each strAckedAlarmID In strAlarmIDs
                                        If AlarmIDsToKeepAcked.ContainsKey(strAckedAlarmID) Then
                                            Call AlarmIDsToKeepAcked.Remove(strAckedAlarmID)
                                        End If
                                    Next
                                End If
                            End If
                        Loop
                    End SyncLock
                End If
            End SyncLock

            ' Same tag update as at the end of ProcessAcks: one timestamp for all entries, unknown
            ' tags skipped, and per-tag exceptions swallowed.
            If colAcks.Count > 0 Then
                strAEOPCServerName = ""
                If ModuleCommon.TimeStampIsUTC Then
                    ts = DateTime.UtcNow
                Else
                    ts = DateTime.Now
                End If

                SyncLock OASTags.m_Tags
                    For Each lngKeyPair In colAcks
                        strTagName = GetTagNameFromAlarmID(lngKeyPair.Key, strAEOPCServerName)
                        Try
                            If strTagName <> "" AndAlso OASTags.m_Tags.ContainsKey(strTagName) Then
                                CType(OASTags.m_Tags(strTagName), ClassTag).SetAlarmAcknowledgedValue(strAEOPCServerName, ts, CBool(lngKeyPair.Value))
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End SyncLock

            End If

        Catch ex As Exception
            ' A failure here leaves any not-yet-dequeued entries queued, but acks already
            ' collected in colAcks from this pass are not sent to their tags.
            If OASLogs.m_LogErrors Then Call OASLogs.LogError("ModuleCommon: ProcessAlarmGroupsToAck: Main Exception: " & ex.Message)
        End Try

    End Sub

End Class
