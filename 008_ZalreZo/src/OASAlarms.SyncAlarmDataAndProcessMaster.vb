' Keeps each alarm client's sync stream and runs the periodic alarm processing pass. The two
' refresh methods check credentials, the startup delay and licensing. They then find or create the
' ClassAlarmDataSendThread stored under the client's instance GUID in
' m_colAlarmThreadInstanceGUIDs, empty its queue and record the GUID in ColAlarmGUIDsRefresh.
' SyncGetAlarmData later drains the history thread for that GUID and then its live thread into a
' single reply: either an object array or a protobuf byte array. PostAlarm only queues an alarm
' for later processing. ProcessAlarmsMaster runs one pass at a time through the processing stages
' in a fixed order and pushes alarm log data to the hosts that receive it.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.Collections.Concurrent
Imports System.IO
Imports ZalreZo.OASAlarmLog

Partial Class OASAlarms

    ''' <summary>
    ''' Resets a client's unfiltered sync stream. The protocol version is always forced to 1, and
    ''' any filter settings already on an existing thread object are left unchanged.
    ''' </summary>
    Private Shared Sub localSyncRefreshAlarmDataWithUser(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal AlarmInstanceGUID As String)

        Try

            ' A failed credential check returns quietly, with nothing logged and no thread
            ' touched.
            If OASSecurity.Securities.CheckOldRefreshAlarmData(SecUserName, SecPasswordEncrypted) = False Then
                Exit Sub
            End If

            ' Requests that arrive before the runtime start delay has elapsed are dropped, not
            ' deferred, so the client has to ask again.
            If OASRuntime.StartDelayCount < OASRuntime.StartDelayTarget Then Exit Sub

            ' Either of the two licences is enough; the request is refused only when both are off.
            If (OASLicense.AlarmNET_License = False And OASLicense.WebAlarm_License = False) Then Exit Sub

            ' The lookup and the Add happen under one lock, so two refreshes for the same GUID
            ' cannot both reach Add, which would throw on the duplicate key.
            SyncLock m_colAlarmThreadInstanceGUIDs
                Dim AlarmThread As ClassAlarmDataSendThread = Nothing

                If m_colAlarmThreadInstanceGUIDs.ContainsKey(AlarmInstanceGUID) Then


                    AlarmThread = m_colAlarmThreadInstanceGUIDs(AlarmInstanceGUID)

                End If

                ' When a thread object is first created, the ManualResetEventSlim registered under
                ' the same GUID in OASNetwork, if there is one, is set. This releases anything
                ' waiting on it.
                If AlarmThread Is Nothing Then
                    AlarmThread = New ClassAlarmDataSendThread
                    m_colAlarmThreadInstanceGUIDs.Add(AlarmInstanceGUID, AlarmThread)
                    Dim AlarmMRE As ManualResetEventSlim = Nothing

                    SyncLock OASNetwork.m_AlarmInstanceMREs
                        OASNetwork.m_AlarmInstanceMREs.TryGetValue(AlarmInstanceGUID, AlarmMRE)
                    End SyncLock

                    If AlarmMRE IsNot Nothing Then
                        AlarmMRE.Set()
                    End If
                End If
                ' Both reused and new thread objects are flagged as sync connections, and
                ' SyncGetAlarmData drains only threads with this flag.
                AlarmThread.SyncConnection = True

                'setup to version 1
                AlarmThread.Version = 1

                ' The queue is cleared under its own lock, the same one SyncGetAlarmData holds
                ' while draining, so a clear never lands in the middle of a drain.
                SyncLock AlarmThread.queueSyncMessages
                    AlarmThread.ClearQueue()
                End SyncLock
            End SyncLock

            'add refresh command to the sync list
            SyncLock ColAlarmGUIDsRefresh
                ' The GUID is both key and value, and the ContainsKey guard makes repeated
                ' refreshes harmless. A failure here is only logged, and the thread setup above
                ' stays in place.
                Try
                    If ColAlarmGUIDsRefresh.ContainsKey(AlarmInstanceGUID) = False Then
                        ColAlarmGUIDsRefresh.Add(AlarmInstanceGUID, AlarmInstanceGUID)
                    End If
                Catch ex As Exception
                    If OASLogs.m_LogErrors = True Then OASLogs.LogError("RefreshAlarmData: AlarmInstanceGUID: " & AlarmInstanceGUID & "Exception: " & ex.Message)
                End Try
            End SyncLock

        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: localSyncRefreshAlarmDataWithUser: Main Exception: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Filtered form of the refresh. It follows the same flow, and also stores the caller's
    ''' version, filters, credentials and protobuf choice on the thread object.
    ''' </summary>
    Private Shared Sub localSyncRefreshAlarmDataWithUserAndFilter(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal AlarmInstanceGUID As String, ByVal AlarmGroups() As String, ByVal MinPriority As Integer, ByVal MaxPriority As Integer, ByVal AlarmTypes() As String, ByVal IncludeActive As Boolean, ByVal IncludeActiveAcked As Boolean, ByVal IncludeNotActive As Boolean, ByVal IncludeNotActiveAcked As Boolean, ByVal Version As Integer, ByVal UseProtobuf As Boolean, ByVal SetMasterOverride As Boolean, ByVal FromREST As Boolean)

        Try

            ' Nothing branches on this check's result. Only an exception from it stops the
            ' request, through the outer Catch.
            OASSecurity.Securities.CheckRefreshAlarmDataWithFilter(SecUserName, SecPasswordEncrypted, AlarmGroups, MinPriority, MaxPriority, SetMasterOverride)


            If OASRuntime.StartDelayCount < OASRuntime.StartDelayTarget Then
                Exit Sub
            End If

            If (OASLicense.AlarmNET_License = False And OASLicense.WebAlarm_License = False) Then Exit Sub

            SyncLock m_colAlarmThreadInstanceGUIDs
                Dim AlarmThread As ClassAlarmDataSendThread = Nothing

                If m_colAlarmThreadInstanceGUIDs.ContainsKey(AlarmInstanceGUID) Then


                    AlarmThread = m_colAlarmThreadInstanceGUIDs(AlarmInstanceGUID)

                End If

                If AlarmThread Is Nothing Then
                    AlarmThread = New ClassAlarmDataSendThread
                    m_colAlarmThreadInstanceGUIDs.Add(AlarmInstanceGUID, AlarmThread)
                    Dim AlarmMRE As ManualResetEventSlim = Nothing

                    SyncLock OASNetwork.m_AlarmInstanceMREs
                        OASNetwork.m_AlarmInstanceMREs.TryGetValue(AlarmInstanceGUID, AlarmMRE)
                    End SyncLock

                    If AlarmMRE IsNot Nothing Then
                        AlarmMRE.Set()
                    End If
                End If
                AlarmThread.SyncConnection = True

                ' Unlike the unfiltered refresh, the caller's version is kept instead of being
                ' forced to 1.
                AlarmThread.Version = Version

                AlarmThread.SetAlarmGroups(AlarmGroups)
                AlarmThread.SetMinPriority(MinPriority)
                AlarmThread.SetMaxPriority(MaxPriority)
                AlarmThread.SetAlarmTypes(AlarmTypes)
                ' The four include flags and the REST marker are applied only for REST callers.
                ' Other callers keep whatever values the thread object already held, or its
                ' defaults if it was just created.
                If FromREST Then
                    AlarmThread.SetIncludeActive(IncludeActive)
                    AlarmThread.SetIncludeNotActive(IncludeNotActive)
                    AlarmThread.SetIncludeActiveAcked(IncludeActiveAcked)
                    AlarmThread.SetIncludeNotActiveAcked(IncludeNotActiveAcked)
                    AlarmThread.SetFromREST(FromREST)
                End If

                ' History mode is switched off, and the user, the override flag and the encrypted
                ' password are stored on the thread object.
                AlarmThread.SetHistoryMode(False)
                AlarmThread.SetUser(SecUserName, SetMasterOverride)
                AlarmThread.SetPassword(SecPasswordEncrypted)
                AlarmThread.UseProtobuf = UseProtobuf

                ' The queue is emptied under the same lock that SyncGetAlarmData uses while
                ' draining, so no half-drained state is left.
                SyncLock AlarmThread.queueSyncMessages
                    AlarmThread.ClearQueue()
                End SyncLock
            End SyncLock

            'add refresh command to the sync list
            SyncLock ColAlarmGUIDsRefresh
                ' The same idempotent registration as in the unfiltered refresh; a failure is
                ' logged and the thread configuration is kept.
                Try
                    If ColAlarmGUIDsRefresh.ContainsKey(AlarmInstanceGUID) = False Then
                        ColAlarmGUIDsRefresh.Add(AlarmInstanceGUID, AlarmInstanceGUID)
                    End If
                Catch ex As Exception
                    If OASLogs.m_LogErrors = True Then OASLogs.LogError("RefreshAlarmData: AlarmInstanceGUID: " & AlarmInstanceGUID & "Exception: " & ex.Message)
                End Try
            End SyncLock

        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: localSyncRefreshAlarmDataWithUserAndFilter: Main Exception: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Builds one poll reply for a client. Without protobuf the reply is {1, n, item1 … itemn},
    ''' where n counts the items taken from both queues. For example, 2 history items and 3 live
    ''' items give {1, 5, h1, h2, l1, l2, l3}. With protobuf the reply is the serialized master
    ''' packet. Nothing is returned on an outer exception.
    ''' </summary>
    Friend Shared Function SyncGetAlarmData(ByVal AlarmInstanceGUID As String, ByVal UseProtobuf As Boolean) As Object

        Try
            Dim NewAlarmEvents As New List(Of Object)
            Dim alarmIndex As Integer = 0
            Dim NewAlarmInstanceEvent() As Object
            Dim AlarmThread As ClassAlarmDataSendThread

            Dim ReturnVal As Object

            ' The master packet version is always 1, whatever version is stored on the client's
            ' thread object.
            Dim AlarmMaster_Packet As New BrilaRel.Alarm_Master_Packet

            AlarmMaster_Packet.Version = 1
            Dim theAlarm_Packets As New List(Of BrilaRel.Alarm_Packet)

            Try

                ' The history thread is read first, so history items come before live items in the
                ' reply.
                SyncLock m_colHistoryAlarmInstanceGUIDs
                    AlarmThread = Nothing
                    If m_colHistoryAlarmInstanceGUIDs.ContainsKey(AlarmInstanceGUID) Then

                        AlarmThread = m_colHistoryAlarmInstanceGUIDs(AlarmInstanceGUID)

                    End If

                    If AlarmThread IsNot Nothing Then
                        ' TimeCreated on the history thread is refreshed on every poll that finds
                        ' it, whether or not it is flagged for sync.
                        AlarmThread.TimeCreated = DateTime.UtcNow
                        If AlarmThread.SyncConnection = True Then
                            ' A header pair {1, 0} is added once, ahead of the items. Its count is
                            ' patched further down, once both queues have been drained.
                            If UseProtobuf = False Then
                                NewAlarmEvents.Add(1)
                                NewAlarmEvents.Add(alarmIndex)
                            End If
                            SyncLock AlarmThread.queueSyncMessages
                                ' The whole queue is drained under its lock, so items enqueued
                                ' during the drain are either included now or left for the next
                                ' poll.
                                While AlarmThread.queueSyncMessages.Count > 0

                                    If UseProtobuf = True Then
                                        Dim tempObject As Object
                                        ' In protobuf mode the queued objects go straight into the
                                        ' packet list. Option Strict Off allows the late
                                        ' conversion to Alarm_Packet.
                                        AlarmThread.queueSyncMessages.TryDequeue(tempObject)
                                        theAlarm_Packets.Add(tempObject)
                                    Else
                                        Dim tempObject As Object = Nothing
                                        AlarmThread.queueSyncMessages.TryDequeue(tempObject)

                                        NewAlarmInstanceEvent = tempObject
                                        NewAlarmEvents.Add(NewAlarmInstanceEvent)
                                    End If
                                    ' One counter spans both queues, so the final header count is
                                    ' the sum of history and live items.
                                    alarmIndex += 1
                                End While
                            End SyncLock
                        End If

                    End If
                End SyncLock
            Catch

            End Try

            ' Only the dictionary lookup is done under the collection lock; the drain below takes
            ' just the queue's own lock.
            SyncLock m_colAlarmThreadInstanceGUIDs
                AlarmThread = Nothing

                If m_colAlarmThreadInstanceGUIDs.ContainsKey(AlarmInstanceGUID) Then


                    AlarmThread = m_colAlarmThreadInstanceGUIDs(AlarmInstanceGUID)

                End If
            End SyncLock

            If AlarmThread IsNot Nothing Then
                Try
                    If AlarmThread.SyncConnection = True Then
                        ' A header is added here only if the history pass did not already add one,
                        ' so the reply never carries two headers.
                        If NewAlarmEvents.Count < 1 And UseProtobuf = False Then
                            NewAlarmEvents.Add(1)
                            NewAlarmEvents.Add(alarmIndex)
                        End If
                        SyncLock AlarmThread.queueSyncMessages
                            ' LastPolledUtc is updated only for sync-flagged threads, and it is
                            ' set even when the queue turns out to be empty.
                            AlarmThread.LastPolledUtc = DateTime.UtcNow

                            While AlarmThread.queueSyncMessages.Count > 0

                                If UseProtobuf = True Then
                                    Dim tempObject As Object
                                    AlarmThread.queueSyncMessages.TryDequeue(tempObject)
                                    theAlarm_Packets.Add(tempObject)
                                Else
                                    Dim tempObject As Object = Nothing
                                    AlarmThread.queueSyncMessages.TryDequeue(tempObject)

                                    NewAlarmInstanceEvent = tempObject
                                    NewAlarmEvents.Add(NewAlarmInstanceEvent)
                                End If
                                alarmIndex += 1
                            End While
                            ' QueuedAlarmCount is reset after each drain so that it restarts
                            ' counting from the emptied queue.
                            AlarmThread.QueuedAlarmCount = 0
                        End SyncLock
                    End If
                Catch ex As Exception

                End Try
            End If
            ' Protobuf replies hold every packet from both queues in one master packet.
            If UseProtobuf = True Then
                AlarmMaster_Packet.Alarm_Packets = theAlarm_Packets.ToArray()

                Dim memStream As New MemoryStream()
                ProtoBuf.Serializer.Serialize(Of BrilaRel.Alarm_Master_Packet)(memStream, AlarmMaster_Packet)
                ReturnVal = memStream.ToArray()


            Else
                'set this now
                If (NewAlarmEvents.Count) > 1 Then
                    ' Element 1 is overwritten with the total dequeued from both queues.
                    NewAlarmEvents(1) = alarmIndex
                ElseIf NewAlarmEvents.Count < 1 Then

                    ' If neither thread produced a header, because there was no thread or it was
                    ' not sync-flagged, the reply is {1, 0}. A count of exactly 1 cannot occur,
                    ' because the header is always added as a pair.
                    NewAlarmEvents.Add(1)
                    NewAlarmEvents.Add(0)
                End If


                ReturnVal = NewAlarmEvents.ToArray()
            End If
            Return ReturnVal
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: SyncGetAlarmData: Main Exception: " & ex.Message)
            ' Any outer failure yields Nothing instead of a partial reply.
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Records an alarm change for later processing by putting it on AlarmsToProcessQueue, instead
    ''' of processing it on the caller's thread. OPC alarms are dropped unless
    ''' IncludeOPCErrorsInAlarms is set.
    ''' </summary>
    Friend Shared Sub PostAlarm(ByVal AlarmID As String, ByVal AlarmType As String, ByVal Group As String, ByVal Priority As Integer, ByVal AlarmText As String, ByVal Active As Boolean, ByVal AlarmValue As Double)

        If AlarmType = "OPC" And IncludeOPCErrorsInAlarms = False Then Exit Sub

        ' The text is capped at 254 characters; a 300-character text keeps only its first 254.
        If AlarmText.Length > 254 Then
            AlarmText = AlarmText.Substring(0, 254)
        End If


        Dim AlarmTimeStamp As DateTime

        ' TimeStampIsUTC chooses between UTC and local time, and the timestamp is taken now, at
        ' posting time, not when the alarm is processed.
        If TimeStampIsUTC Then
            AlarmTimeStamp = DateTime.UtcNow
        Else
            AlarmTimeStamp = DateTime.Now
        End If

        Dim newAlarmToPost As New ClassAlarmToProcess(AlarmID, AlarmType, Group, Priority, AlarmText, Active, AlarmValue, AlarmTimeStamp, 0, False, False)


        SyncLock AlarmsToProcessQueue
            AlarmsToProcessQueue.Enqueue(newAlarmToPost)
        End SyncLock


    End Sub

    ''' <summary>
    ''' One pass of the alarm engine, taking a state object. m_InProcessAlarmsMaster keeps passes
    ''' from overlapping. m_LastProcessAlarmCountStep is set to a different checkpoint value at each
    ''' stage, so a stalled pass shows where it stopped.
    ''' </summary>
    Private Shared Sub ProcessAlarmsMaster(ByVal state As Object)

        ' A pass is skipped while a previous one is still running or while the master is meant to
        ' be stopped.
        If m_InProcessAlarmsMaster = True Then Exit Sub
        If m_ProcessAlarmsMasterShouldBeRunning = False Then Exit Sub

        m_LastProcessAlarmCountStep = 0


        m_InProcessAlarmsMaster = True
        ' ThreadCountProcessAlarmsMaster counts every pass that gets past the guards; it is not
        ' decremented here.
        OASProcess.ThreadCountProcessAlarmsMaster += 1

        ' The pass counter wraps around. From 1000000 it goes to 1000001, and on the next pass it
        ' goes back to 1, so it stays between 1 and 1000001.
        If m_ProcessAlarmsCount > 1000000 Then
            m_ProcessAlarmsCount = 1
        Else
            m_ProcessAlarmsCount += 1
        End If

        m_LastProcessAlarmCountStep = 1000

        Dim theAlarmIDs As String() = {}

        ' The pending type IDs are copied out and the list is emptied under its lock. The clears
        ' then run after the lock is released, so the lock is not held while they work.
        SyncLock m_ClearAlarmsWithSpecificTypeList
            m_LastProcessAlarmCountStep = 1001

            If m_ClearAlarmsWithSpecificTypeList.Count > 0 Then
                m_LastProcessAlarmCountStep = 1002
                ' The array is sized to exactly the number of keys before CopyTo fills it.
                ReDim theAlarmIDs(m_ClearAlarmsWithSpecificTypeList.Count - 1)

                m_ClearAlarmsWithSpecificTypeList.Keys.CopyTo(theAlarmIDs, 0)
                m_ClearAlarmsWithSpecificTypeList.Clear()

            End If
        End SyncLock
        m_LastProcessAlarmCountStep = 1003

        ' An empty list leaves the array at zero length, and the clearing loop is skipped.
        If theAlarmIDs.GetLength(0) > 0 Then
            m_LastProcessAlarmCountStep = 1004
            For Each theAlarmID As String In theAlarmIDs
                ClearAlarmsWithSpecificType(theAlarmID)
            Next

        End If
        m_LastProcessAlarmCountStep = 1005
        Try
            Dim CurrentTimeStamp As DateTime

            ' Alarm database configs are processed on every pass, even when alarm processing
            ' itself is switched off.
            ProcessAlarmDBConfigs()
            m_LastProcessAlarmCountStep = 1006


            m_LastProcessAlarmCountStep = 1007
            If m_ProcessAlarmsShouldBeRunning = True Then
                m_LastProcessAlarmCountStep = 1008
                ' This startup gate applies only when a delay is configured and the runtime is
                ' running. The counter must pass the delay times ten. For example, a delay of 5
                ' needs the counter above 50, and each pass below that adds one.
                If DelayToProcessAlarmsOnStartup > 0 Then
                    m_LastProcessAlarmCountStep = 1009
                    If OASRuntime.m_InRuntime = True Then
                        m_LastProcessAlarmCountStep = 1010
                        If StartupCountForDelayToProcessAlarmsOnStartup > (DelayToProcessAlarmsOnStartup * 10) Then
                            m_LastProcessAlarmCountStep = 1011
                            ' OKToProcessAlarms is set and the full tag sweep runs only once, on
                            ' the first pass after the gate opens. The sweep holds the tag
                            ' collection lock for its whole run.
                            If OKToProcessAlarms = False Then
                                m_LastProcessAlarmCountStep = 1
                                If TimeStampIsUTC Then
                                    CurrentTimeStamp = DateTime.UtcNow
                                Else
                                    CurrentTimeStamp = DateTime.Now
                                End If
                                OKToProcessAlarms = True
                                m_LastProcessAlarmCountStep = 2
                                m_LastProcessAlarmCountStep = 3
                                'Need to do one extra for all tags here to prevent temp remote source tags with alarms, alarms not going into history
                                SyncLock OASTags.m_Tags
                                    For Each Tag As ClassTag In OASTags.m_Tags.Values
                                        Tag.ProcessAlarms(CurrentTimeStamp, "", False)
                                    Next
                                End SyncLock
                                m_LastProcessAlarmCountStep = 4
                            End If
                        Else
                            StartupCountForDelayToProcessAlarmsOnStartup += 1
                        End If

                    End If
                End If

                m_LastProcessAlarmCountStep = 1012
                ' ErrorIndex records which group of stages was running, for the log entry in the
                ' Catch below.
                Dim ErrorIndex As Integer = 0

                Try
                    m_LastProcessAlarmCountStep = 1013

                    ' The stages run in a fixed order: new alarms, then acks, deletes, comments
                    ' and group acks, then broadcasts.
                    ProcessAlarms()
                    m_LastProcessAlarmCountStep = 5
                    ErrorIndex = 1
                    ProcessAcks()
                    ProcessDeleteAlarms()
                    ProcessAlarmComments()
                    m_LastProcessAlarmCountStep = 6
                    ProcessAlarmGroupsToAck()
                    m_LastProcessAlarmCountStep = 7


                    'Put this here because both are blocking calls
                    ErrorIndex = 2

                    ' The just-started flag is used up once: the first pass after runtime start
                    ' broadcasts with True, and later passes use False.
                    If OASRuntime.m_StartRuntimeJustStarted Then
                        OASRuntime.m_StartRuntimeJustStarted = False
                        ProcessAlarmBroadcasts(True)
                    Else
                        ProcessAlarmBroadcasts(False)
                    End If
                    m_LastProcessAlarmCountStep = 8
                    ErrorIndex = 3

                    ' All queued history results are broadcast under the queue lock, each with the
                    ' last argument set to True.
                    SyncLock m_HistoryAlarmResultsQueue
                        Dim TempObject As Object

                        While m_HistoryAlarmResultsQueue.Count > 0
                            TempObject = Nothing
                            m_HistoryAlarmResultsQueue.TryDequeue(TempObject)

                            BroadcastAlarmData(TempObject, Nothing, Nothing, Nothing, False, False, True)
                        End While
                    End SyncLock
                    m_LastProcessAlarmCountStep = 9
                    ' While either history read is still pending, the timestamp is refreshed and
                    ' the pending flag is set. Once both reads are done, the history thread map is
                    ' cleared only after 300 seconds have passed since pending was last seen. If
                    ' pending was last seen at T, the map is cleared on the first pass after T
                    ' plus 300 seconds.
                    If ReadAlarmDBPendingBack_45 = False And ReadAlarmDBPendingBack_Local = False Then
                        If m_AlarmHistoryIsPending Then

                            If m_LastAlarmHistoryRefreshOrStillPendingUTC.AddSeconds(300) < DateTime.UtcNow Then
                                m_AlarmHistoryIsPending = False

                                SyncLock m_colHistoryAlarmInstanceGUIDs
                                    m_colHistoryAlarmInstanceGUIDs.Clear()
                                End SyncLock

                            End If

                        End If
                    Else
                        m_LastAlarmHistoryRefreshOrStillPendingUTC = DateTime.UtcNow
                        m_AlarmHistoryIsPending = True
                    End If

                    m_LastProcessAlarmCountStep = 10
                    ErrorIndex = 4

                    ' Alarm log work runs every ProcessAlarmLogCountTarget passes. The first 10
                    ' such rounds skip ProcessAlarmLogValues but still send. With a target of 5,
                    ' log values are first processed on pass 55.
                    ProcessAlarmLogCount += 1

                    If ProcessAlarmLogCount >= ProcessAlarmLogCountTarget Then
                        ProcessAlarmLogCount = 0
                        m_LastProcessAlarmCountStep = 11
                        If ProcessAlarmLogStartupDelayCount < 10 Then
                            ProcessAlarmLogStartupDelayCount += 1
                        Else
                            ProcessAlarmLogValues()
                        End If
                        m_LastProcessAlarmCountStep = 12
                        SyncLock colAlarmLogHostData

                            ' Each host is prepared and then sends at most one queued item per
                            ' round. The item is peeked and removed only when the broadcast
                            ' reports success, so a failed send is retried on a later round.
                            ' Entries that are Nothing are removed without being sent.
                            For Each tempAlarmLogHostData As KeyValuePair(Of String, Object) In colAlarmLogHostData

                                Try
                                    Dim AlarmLogHostData As ClassAlarmLogHostData = tempAlarmLogHostData.Value
                                    AlarmLogHostData.PrepareSendData()

                                    SyncLock AlarmLogHostData.SendQueue
                                        If AlarmLogHostData.SendQueue.Count > 0 Then
                                            ' The protobuf and object-array branches differ only
                                            ' in the data type and the flag passed to
                                            ' BroadcastAlarmLogData.
                                            If AlarmLogHostData.UseProtobuf = True Then
                                                Dim AlarmLogData As BrilaRel.Alarm_Log_Packet
                                                Dim tempObject As Object = Nothing
                                                AlarmLogHostData.SendQueue.TryPeek(tempObject)
                                                AlarmLogData = tempObject
                                                If AlarmLogData IsNot Nothing Then
                                                    If BroadcastAlarmLogData(Nothing, AlarmLogData, True) = True Then
                                                        tempObject = Nothing
                                                        AlarmLogHostData.SendQueue.TryDequeue(tempObject)
                                                        AlarmLogData = tempObject
                                                    End If
                                                Else
                                                    tempObject = Nothing
                                                    AlarmLogHostData.SendQueue.TryDequeue(tempObject)
                                                    AlarmLogData = tempObject
                                                End If
                                            Else
                                                Dim AlarmLogData() As Object
                                                Dim tempObject As Object = Nothing
                                                AlarmLogHostData.SendQueue.TryPeek(tempObject)
                                                AlarmLogData = tempObject

                                                If AlarmLogData IsNot Nothing Then
                                                    If BroadcastAlarmLogData(AlarmLogData, Nothing, False) = True Then
                                                        tempObject = Nothing
                                                        AlarmLogHostData.SendQueue.TryDequeue(tempObject)
                                                        AlarmLogData = tempObject
                                                    End If
                                                Else
                                                    tempObject = Nothing
                                                    AlarmLogHostData.SendQueue.TryDequeue(tempObject)
                                                    AlarmLogData = tempObject
                                                End If
                                            End If


                                        End If
                                    End SyncLock
                                Catch ex As Exception
                                    ' A failure for one host is logged, and the loop moves on to
                                    ' the remaining hosts.
                                    If OASLogs.m_LogErrors = True Then OASLogs.LogError("ProcessAlarmsMaster: Alarm Log Broadcast, possible network loss or alarm window was simply removed from broadacst list")
                                End Try
                            Next
                        End SyncLock


                    End If

                    m_LastProcessAlarmCountStep = 13


                    ErrorIndex = 5

                    m_LastProcessAlarmCountStep = 131


                    m_LastProcessAlarmCountStep = 14
                    ' Alarm database values are processed last, after log broadcasting.
                    OASAlarmLog.AlarmDBs.ProcessValues()
                    m_LastProcessAlarmCountStep = 15


                    m_LastProcessAlarmCountStep = 16
                Catch ex As Exception
                    m_LastProcessAlarmCountStep = 1014
                    ' ErrorIndex stays at 1 from ProcessAcks through ProcessAlarmGroupsToAck, so
                    ' it cannot tell those stages apart.
                    If OASLogs.m_LogErrors = True Then OASLogs.LogError("ProcessAlarmsMaster Exception: ErrorIndex: " & ErrorIndex.ToString & " Exception: " & ex.Message)


                End Try
            End If
            m_LastProcessAlarmCountStep = 1015
        Catch ex As Exception
            m_LastProcessAlarmCountStep = 1016
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: ProcessAlarmsMaster: Main Exception: " & ex.Message)
        End Try


        ' The guard is cleared after both Catch blocks, so a caught exception does not stop later
        ' passes from running.
        m_InProcessAlarmsMaster = False


    End Sub


End Class
