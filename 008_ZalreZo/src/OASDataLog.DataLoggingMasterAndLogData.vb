' Collects logged values, hands them to each logging group and moves them out by broadcast or by
' pull. Producers enqueue values through UpdateLogData and two other shared queues. On each pass,
' ProcessDataLoggingMaster has ProcessLogValues drain those queues into every ClassLogHostData
' held in colLogHostData. It then sends at most one queued array per group with BroadcastLogData,
' and dequeues that array only when the send reports Good. RefreshLog creates or updates groups
' and flags that a header is due, which SyncGetLogData returns before disk-buffered files or live
' sync messages. The remaining methods prune old buffer files and keep the tag, database group and
' network node maps.
Imports System.Collections.Concurrent
Imports System.IO

Partial Class OASDataLog

    ''' <summary>
    ''' Runs one pass of the logging cycle; the state argument is never read. Overlapping calls are
    ''' turned away by the plain Boolean m_InProcessDataLoggingMaster rather than by a lock.
    ''' m_LastProcessDataLoggingStep is overwritten with a step number as the pass advances, so its
    ''' value shows how far the latest pass got. DBs.ProcessRuntimes runs on every accepted pass.
    ''' The data logging work runs only while m_ProcessDataLoggingShouldBeRunning is True.
    ''' </summary>
    Private Shared Sub ProcessDataLoggingMaster(state As Object)

        ' Declared once for the whole pass and shared by every group in the loops below. It is
        ' compared with eReturnState values after each broadcast, and the Catch blocks set it to 0
        ' when a broadcast throws.
        Dim intBroadcastResult As Integer

        ' Both flags must allow the pass; a call that arrives while another pass is still inside
        ' returns at once without doing anything.
        If m_ProcessValuesMasterShouldBeRunning = True AndAlso m_InProcessDataLoggingMaster = False Then

            ' Set before any work so that a concurrent callback sees it. It is cleared only after
            ' the Try block below, so a caught exception still releases it.
            m_InProcessDataLoggingMaster = True
            ThreadCountProcessDataLoggingMaster += 1
            m_LastProcessDataLoggingStep = 1

            ' Wraps the pass counter: from 1000 it goes to 1001 on the next pass, and 1001 (above
            ' 1000) resets to 1, so after the first wrap it stays in 1..1001.
            If m_ProcessDataLoggingCount > 1000 Then
                m_ProcessDataLoggingCount = 1
            Else
                m_ProcessDataLoggingCount += 1
            End If

            DBs.ProcessRuntimes()

            Try

                If m_ProcessDataLoggingShouldBeRunning = True Then

                    ' ProcessLogCount throttles collection. With a target of 5, four passes take
                    ' the Else branch, which only drains send queues, and the fifth pass collects
                    ' values and resets the count to 0.
                    ProcessLogCount += 1
                    If ProcessLogCount >= ProcessLogCountTarget Then

                        Dim LogHostData As ClassLogHostData

                        m_LastProcessDataLoggingStep = 2
                        ProcessLogCount = 0

                        ' While ProcessLogStartupDelayCount is 10 or less it is only incremented,
                        ' so ProcessLogValues first runs once the counter has gone past 10. The
                        ' send loop below still runs during this delay.
                        If ProcessLogStartupDelayCount <= 10 Then
                            ProcessLogStartupDelayCount += 1
                        Else
                            ProcessLogValues()
                        End If

                        m_LastProcessDataLoggingStep = 3
                        ' Locks are always taken as colLogHostData first, then the group's
                        ' SendQueue; keep that order anywhere both are needed.
                        SyncLock colLogHostData
                            For Each KVP As KeyValuePair(Of String, Object) In colLogHostData
                                Try

                                    ' KVP.Value is an Object converted implicitly. A value that is
                                    ' not a ClassLogHostData throws into the per-group Catch,
                                    ' which swallows it, so the remaining groups are still served.
                                    LogHostData = KVP.Value
                                    m_LastProcessDataLoggingStep = 4
                                    SyncLock LogHostData.SendQueue

                                        ' With an empty queue, PrepareSendData decides the path.
                                        ' When it returns True, HeaderArray is broadcast and the
                                        ' result is not checked. When it returns False, the count
                                        ' is tested again, because PrepareSendData has run since
                                        ' the first test.
                                        If LogHostData.SendQueue.Count = 0 Then

                                            m_LastProcessDataLoggingStep = 5
                                            If LogHostData.PrepareSendData = True Then

                                                ' no spare queues, send the data this time
                                                m_LastProcessDataLoggingStep = 6
                                                Try
                                                    ' The group keyed "localhost" plus this InstanceGUID
                                                    ' is the local instance's own and is never
                                                    ' broadcast.
                                                    If LogHostData.InstanceGUID <> "localhost" & InstanceGUID Then

                                                        m_LastProcessDataLoggingStep = 7
                                                        BroadcastLogData(LogHostData.HeaderArray)

                                                    End If
                                                Catch ex As Exception
                                                    ' if an exception occurs probably a network loss occured or the logging group was simply removed from the broadacst list
                                                    Try
                                                        LogError("ProcessValues: Log Data Broadcast 1, possible network loss or logging group was simply removed from broadacst list. Logging Group: " & LogHostData.GUIDName)
                                                    Catch exx As Exception

                                                    End Try
                                                End Try
                                                m_LastProcessDataLoggingStep = 8

                                            Else

                                                m_LastProcessDataLoggingStep = 9
                                                If LogHostData.SendQueue.Count > 0 Then

                                                    m_LastProcessDataLoggingStep = 10
                                                    Dim objValuesArray() As Object
                                                    Dim objNextObject As Object = Nothing
                                                    ' The head is only peeked, so it stays queued until
                                                    ' a send returns Good. A failed array is retried on
                                                    ' a later pass, and each group sends at most one
                                                    ' array per pass.
                                                    LogHostData.SendQueue.TryPeek(objNextObject)
                                                    objValuesArray = objNextObject
                                                    If objValuesArray IsNot Nothing Then

                                                        Try
                                                            If LogHostData.InstanceGUID <> "localhost" & InstanceGUID Then
                                                                intBroadcastResult = BroadcastLogData(objValuesArray)
                                                            End If
                                                        Catch ex As Exception
                                                            ' if an exception occurs probably a network loss occured or the logging group was simply removed from the broadacst list
                                                            intBroadcastResult = 0
                                                            Try
                                                                LogError("ProcessValues: Log Data Broadcast 2, possible network loss or logging group was simply removed from broadacst list. Logging Group: " & LogHostData.GUIDName)
                                                            Catch exx As Exception

                                                            End Try
                                                        End Try

                                                        m_LastProcessDataLoggingStep = 11
                                                        ' Good removes the peeked array, clears
                                                        ' PreviousRebuild and keeps the array as
                                                        ' LastSentArray. FailRebuildRequired keeps the array
                                                        ' and calls RebuildSendQueue(True). Any other result
                                                        ' leaves the queue as it is.
                                                        If intBroadcastResult = eReturnState.Good Then
                                                            Dim objValues As Object = Nothing
                                                            LogHostData.SendQueue.TryDequeue(objValues)
                                                            objValuesArray = objValues
                                                            LogHostData.PreviousRebuild = False
                                                            LogHostData.LastSentArray = objValuesArray
                                                        ElseIf intBroadcastResult = eReturnState.FailRebuildRequired Then
                                                            ' failed to send but probably is still working
                                                            m_LastProcessDataLoggingStep = 12
                                                            LogHostData.RebuildSendQueue(True)
                                                            If m_LogErrors = True Then
                                                                LogError("ProcessValues: Log Data Broadcast, previous send thread failed, keeping data for next transmit: Logging Group: " & LogHostData.GUIDName)
                                                            End If
                                                        End If

                                                    End If

                                                End If

                                                m_LastProcessDataLoggingStep = 13

                                            End If

                                        Else

                                            ' Same peek, send and dequeue-on-Good sequence as
                                            ' above. This path also resets
                                            ' NumberOfValuesSinceSuccess on success and caps
                                            ' retries on failure.
                                            m_LastProcessDataLoggingStep = 14

                                            If LogHostData.SendQueue.Count > 0 Then

                                                ' make sure that the current thread is finished
                                                m_LastProcessDataLoggingStep = 15
                                                Dim objValuesArray() As Object
                                                Dim objNextObject As Object = Nothing
                                                LogHostData.SendQueue.TryPeek(objNextObject)
                                                objValuesArray = objNextObject
                                                If objValuesArray IsNot Nothing Then

                                                    Try
                                                        If LogHostData.InstanceGUID <> "localhost" & InstanceGUID Then
                                                            intBroadcastResult = BroadcastLogData(objValuesArray)
                                                        End If
                                                    Catch ex As Exception
                                                        ' if an exception occurs probably a network loss occured or the logging group was simply removed from the broadacst list
                                                        intBroadcastResult = 0
                                                        Try
                                                            LogError("ProcessValues: Log Data Broadcast 3, possible network loss or logging group was simply removed from broadacst list. Logging Group: " & LogHostData.GUIDName)
                                                        Catch exx As Exception

                                                        End Try
                                                    End Try

                                                    If intBroadcastResult = eReturnState.Good Then

                                                        m_LastProcessDataLoggingStep = 16
                                                        Dim objValues As Object = Nothing
                                                        LogHostData.SendQueue.TryDequeue(objValues)
                                                        objValuesArray = objValues
                                                        LogHostData.PreviousRebuild = False
                                                        LogHostData.LastSentArray = objValuesArray
                                                        LogHostData.NumberOfValuesSinceSuccess = 0

                                                    ElseIf intBroadcastResult = eReturnState.FailRebuildRequired Then

                                                        ' Once sends keep failing and
                                                        ' NumberOfValuesSinceSuccess goes above
                                                        ' MaximumDataLoggingRecords, the head array is
                                                        ' dropped instead of kept. With a limit of 500, a
                                                        ' counter of 501 dequeues it, records it as
                                                        ' LastSentArray and logs it, which stops the queue
                                                        ' from growing without bound.
                                                        If LogHostData.NumberOfValuesSinceSuccess > MaximumDataLoggingRecords Then
                                                            m_LastProcessDataLoggingStep = 17
                                                            Dim objValues As Object = Nothing
                                                            LogHostData.SendQueue.TryDequeue(objValues)
                                                            objValuesArray = objValues
                                                            LogHostData.PreviousRebuild = False
                                                            LogHostData.LastSentArray = objValuesArray
                                                            If m_LogErrors = True Then
                                                                LogError("ProcessValues: Log Data Broadcast, previous send thread failed, maximum number of records exceeded: Logging Group: " & LogHostData.GUIDName)
                                                            End If
                                                        Else
                                                            ' failed to send but probably is still working
                                                            m_LastProcessDataLoggingStep = 18
                                                            LogHostData.RebuildSendQueue(True)
                                                            If m_LogErrors = True Then
                                                                LogError("ProcessValues: Log Data Broadcast, previous send thread failed, keeping data for next transmit: Logging Group: " & LogHostData.GUIDName)
                                                            End If
                                                        End If

                                                    End If

                                                End If

                                            End If

                                        End If

                                    End SyncLock
                                Catch


                                End Try
                            Next

                        End SyncLock

                    Else

                        ' On passes between collections each group still gets one send attempt.
                        ' Unlike the branch above, this path does not touch PreviousRebuild or
                        ' NumberOfValuesSinceSuccess, and it logs nothing on FailRebuildRequired.
                        m_LastProcessDataLoggingStep = 19

                        ' not ready to collect data yet
                        SyncLock colLogHostData
                            For Each KVP As KeyValuePair(Of String, Object) In colLogHostData
                                Try
                                    Dim LogHostData As ClassLogHostData
                                    LogHostData = KVP.Value
                                    m_LastProcessDataLoggingStep = 20
                                    SyncLock LogHostData.SendQueue
                                        If LogHostData.SendQueue.Count > 0 Then

                                            m_LastProcessDataLoggingStep = 21
                                            ' clear the queue out while waiting for the first collection (this is to prevent a size issue at startup, YOU SHOULD CONSIDER a ProcessLogCountTarget that is not too big at startup)
                                            Dim objValuesArray() As Object
                                            Dim objNextObject As Object = Nothing
                                            LogHostData.SendQueue.TryPeek(objNextObject)
                                            objValuesArray = objNextObject
                                            If objValuesArray IsNot Nothing Then

                                                Try
                                                    If LogHostData.InstanceGUID <> "localhost" & InstanceGUID Then
                                                        intBroadcastResult = BroadcastLogData(objValuesArray)
                                                    End If
                                                Catch ex As Exception
                                                    ' if an exception occurs probably a network loss occured or the logging group was simply removed from the broadacst list
                                                    intBroadcastResult = 0
                                                    Try
                                                        LogError("ProcessValues: Log Data Broadcast 2, possible network loss or logging group was simply removed from broadacst list. Logging Group: " & LogHostData.GUIDName)
                                                    Catch exx As Exception

                                                    End Try
                                                End Try

                                                ' Good drops the peeked array, and
                                                ' FailRebuildRequired rebuilds the queue while
                                                ' keeping it, as on collection passes.
                                                If intBroadcastResult = eReturnState.Good Then
                                                    m_LastProcessDataLoggingStep = 22
                                                    Dim objValues As Object = Nothing
                                                    LogHostData.SendQueue.TryDequeue(objValues)
                                                    objValuesArray = objValues
                                                    LogHostData.LastSentArray = objValuesArray
                                                ElseIf intBroadcastResult = eReturnState.FailRebuildRequired Then
                                                    m_LastProcessDataLoggingStep = 23
                                                    LogHostData.RebuildSendQueue(True)
                                                End If

                                            End If

                                        End If
                                    End SyncLock
                                    m_LastProcessDataLoggingStep = 24

                                Catch

                                End Try
                            Next
                        End SyncLock

                    End If

                    ' Runs on every pass where data logging is active, whether or not values were
                    ' collected or sent.
                    m_LastProcessDataLoggingStep = 25
                    DBs.ProcessValues(False)
                    m_LastProcessDataLoggingStep = 26
                    ' Ages out old buffer files in both this class's buffer folder and the
                    ' store-and-forward list once per pass, but only while LimitDiskBuffering is
                    ' True.
                    If LimitDiskBuffering = True Then
                        CheckForOutLimitDiskBuffering()
                        OASStoreAndForward.DataLogBufferListForDisk.CheckForOutLimitDiskBuffering()
                    End If
                    m_LastProcessDataLoggingStep = 27
                    m_LastProcessDataLoggingStep = 28

                End If

            Catch ex As Exception

                If m_LogErrors = True Then LogError("ModuleCommon: ProcessDataLoggingMaster: Main Exception: " & ex.Message)

            End Try

            ' Releases the reentry guard after the Try block, so the next callback can start a
            ' pass.
            m_InProcessDataLoggingMaster = False

        End If

    End Sub
    ''' <summary>
    ''' Producer entry point. It only queues a ClassLogDataSource; the value reaches the logging
    ''' groups on a later collection pass, when ProcessLogValues drains this queue first.
    ''' </summary>
    Friend Shared Sub UpdateLogData(ParameterPath As String, Value As Object, TimeStamp As Date, Quality As Boolean)

        TestInstrumentation.IncrementDataLogWrite(ParameterPath)

        Dim objSrc As New ClassLogDataSource(ParameterPath, Value, Quality, TimeStamp)
        ' Enqueues under the same lock that ProcessLogValues holds while it copies this queue and
        ' replaces it with a new one.
        SyncLock logDataFromOtherQueue
            logDataFromOtherQueue.Enqueue(objSrc)
        End SyncLock

    End Sub
    ''' <summary>
    ''' Drains three source queues in a fixed order: other sources, OPC values, then client raw
    ''' values. Each source in each snapshot is passed to UpdateValue on every group, so order is
    ''' kept within each queue. Afterwards PreProcessBeforePost is called on every group, even when
    ''' no queue had data. Exceptions are logged when m_LogErrors is set and otherwise dropped.
    ''' </summary>
    Private Shared Sub ProcessLogValues()

        Try

            Dim LogHostData As ClassLogHostData = Nothing
            Dim LogDataSrc As ClassLogDataSource
            Dim UpdateSources() As ClassLogDataSource = {}
            Dim intListCount As Integer
            Dim blnHasData As Boolean

            ' One pass per source queue. With 3 queued items and 2 groups, a pass makes 6
            ' UpdateValue calls.
            For intListCount = 0 To 2

                ' Reset on each pass so that only a snapshot taken in this pass is distributed.
                blnHasData = False

                ' pick up everything from other
                If intListCount = 0 Then

                    ' The unlocked Count test skips the lock when the queue is empty, and it is
                    ' tested again under the lock before copying.
                    If logDataFromOtherQueue.Count > 0 Then

                        ' minimize the loop that the tags are in lock state :)
                        SyncLock logDataFromOtherQueue
                            If logDataFromOtherQueue.Count > 0 Then
                                ReDim UpdateSources(logDataFromOtherQueue.Count - 1)
                                logDataFromOtherQueue.CopyTo(UpdateSources, 0)
                                logDataFromOtherQueue = New ConcurrentQueue(Of Object)      ' create a new collection so .collection doesnt need to be locked during the read out loop
                            End If
                        End SyncLock

                        blnHasData = True

                    End If

                ElseIf intListCount = 1 Then

                    If logDataFromProcessOPCValuesQueue.Count > 0 Then
                        ' This queue is emptied in place rather than replaced. Items are safe
                        ' between CopyTo and Clear only if its producers enqueue under this same
                        ' lock.
                        SyncLock logDataFromProcessOPCValuesQueue
                            If logDataFromProcessOPCValuesQueue.Count > 0 Then
                                ReDim UpdateSources(logDataFromProcessOPCValuesQueue.Count - 1)
                                logDataFromProcessOPCValuesQueue.CopyTo(UpdateSources, 0)
                                logDataFromProcessOPCValuesQueue.Clear()
                            End If
                        End SyncLock
                        blnHasData = True
                    End If

                ElseIf intListCount = 2 Then

                    If logDataFromProcessAllClientRawValuesQueue.Count > 0 Then
                        SyncLock logDataFromProcessAllClientRawValuesQueue
                            If logDataFromProcessAllClientRawValuesQueue.Count > 0 Then
                                ReDim UpdateSources(logDataFromProcessAllClientRawValuesQueue.Count - 1)
                                logDataFromProcessAllClientRawValuesQueue.CopyTo(UpdateSources, 0)
                                logDataFromProcessAllClientRawValuesQueue.Clear()
                            End If
                        End SyncLock
                        blnHasData = True
                    End If

                End If

                If blnHasData = True Then

                    ' colLogHostData stays locked for the whole distribution, so RefreshLog and
                    ' the send loop wait until every source has been applied.
                    SyncLock colLogHostData

                        For Each LogDataSrc In UpdateSources

                            For Each LogHostData In colLogHostData.Values
                                If LogHostData IsNot Nothing Then LogHostData.UpdateValue(LogDataSrc)
                            Next

                        Next

                    End SyncLock

                End If

            Next

            ' Runs once per collection, after all three queues have been handled.
            SyncLock colLogHostData
                For Each LogHostData In colLogHostData.Values
                    If LogHostData IsNot Nothing Then LogHostData.PreProcessBeforePost()
                Next
            End SyncLock

        Catch ex As Exception

            If m_LogErrors = True Then LogError("ModuleOPCSystems: ProcessLogValues: Main Exception: " & ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Creates or updates the group for node GUID plus logging group and flags that its header is
    ''' due. It records the tag list, compares it with the previous one and registers each tag for
    ''' client refresh. When the list changed, the node's disk buffer files are deleted. The key is
    ''' plain concatenation, so "Node1" and "Grp" give "Node1Grp"; SyncGetLogData and
    ''' m_colDataLogThreadInstanceGUIDs look groups up by that same key.
    ''' </summary>
    Friend Shared Sub RefreshLog(NetworkNode_OPCSystemsInstanceGUID As String, LoggingGroup As String, LoggingType As Integer, LoggingRate As Double, Tags() As String)

        Try
            Dim LogHostData As ClassLogHostData
            Dim LogHostKey As String = NetworkNode_OPCSystemsInstanceGUID & LoggingGroup

            SyncLock colLogHostData
                LogHostData = Nothing
                If colLogHostData.ContainsKey(LogHostKey) = True Then
                    LogHostData = colLogHostData(LogHostKey)
                End If
                ' A missing group is built from all arguments and LogHostDataExists is set. An
                ' existing group is refreshed in place, keeping its object and queue.
                If LogHostData Is Nothing Then
                    LogHostDataExists = True
                    LogHostData = New ClassLogHostData(NetworkNode_OPCSystemsInstanceGUID, LoggingGroup, LoggingType, LoggingRate, Tags)
                    colLogHostData.Add(LogHostKey, LogHostData)
                Else
                    LogHostData.RefreshLog(LoggingType, LoggingRate, Tags)
                End If
            End SyncLock

            ' Set on every refresh, changed or not, so the next SyncGetLogData for this key
            ' returns the header first.
            SyncLock colLogHostHeaderNeeded
                If colLogHostHeaderNeeded.ContainsKey(LogHostKey) = False Then
                    colLogHostHeaderNeeded.Add(LogHostKey, True)
                End If
            End SyncLock

            Dim blnLogRefresh As Boolean = False
            ' Previous {"A","B"} against new {"A","C"} sets blnLogRefresh at index 1, and a change
            ' in length sets it without comparing names. The first refresh for a key only stores
            ' the array, so nothing is deleted then. The caller's array itself is stored as the
            ' new baseline.
            SyncLock colPreviousLogHostRefreshes
                If colPreviousLogHostRefreshes.ContainsKey(LogHostKey) = True Then
                    Dim PreviousRefreshArray() As String = colPreviousLogHostRefreshes(LogHostKey)
                    If Tags.GetLength(0) <> PreviousRefreshArray.GetLength(0) Then
                        blnLogRefresh = True
                    Else
                        For intCount As Integer = 0 To Tags.GetLength(0) - 1
                            If PreviousRefreshArray(intCount) <> Tags(intCount) Then
                                blnLogRefresh = True
                                Exit For
                            End If
                        Next
                    End If
                    colPreviousLogHostRefreshes(LogHostKey) = Tags
                Else
                    colPreviousLogHostRefreshes.Add(LogHostKey, Tags)
                End If
            End SyncLock

            ' Each non-empty tag is added once with the value False; tags already present keep
            ' their current value.
            SyncLock TagsToRefreshFromClientsHashTable
                Dim SingleTagToSubscribe As String
                For Each SingleTagToSubscribe In Tags
                    If SingleTagToSubscribe <> "" AndAlso Not TagsToRefreshFromClientsHashTable.ContainsKey(SingleTagToSubscribe) Then
                        TagsToRefreshFromClientsHashTable.Add(SingleTagToSubscribe, False)
                    End If
                Next
            End SyncLock

            ' Asks for the node's next buffer file name and deletes it, repeating until
            ' GetDataQueueFileName returns an empty string. The lookup uses the node GUID alone,
            ' not LogHostKey. The buffer list is saved only if at least one name came back.
            If blnLogRefresh = True Then
                Dim blnNeedsSave As Boolean = False
                ' The non-empty seed makes the While body run at least once.
                Dim DataLogBufferQueueFilesForNodeFirstPassDone As String = "FirstTimeIn"
                While DataLogBufferQueueFilesForNodeFirstPassDone <> ""
                    DataLogBufferQueueFilesForNodeFirstPassDone = OASStoreAndForward.DataLogBufferListForDisk.GetDataQueueFileName(NetworkNode_OPCSystemsInstanceGUID, False)
                    If DataLogBufferQueueFilesForNodeFirstPassDone <> "" Then
                        blnNeedsSave = True
                        Try
                            File.Delete(StoreDataLogBufferPathToUse & DataLogBufferQueueFilesForNodeFirstPassDone)
                        Catch
                        End Try
                    End If
                End While
                If blnNeedsSave = True Then OASStoreAndForward.DataLogBufferListForDisk.SaveDiskBufferFile()
            End If

        Catch ex As Exception

            If m_LogErrors = True Then LogError("ModuleOPCSystems: RefreshLog: Main Exception: " & ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Answers a pull request for one group with at most one of three replies, in this order: the
    ''' header when flagged, else the records of one disk buffer file, else the sync messages queued
    ''' on the group's send thread. When none applies, an empty array comes back, and any uncaught
    ''' exception returns Nothing.
    ''' </summary>
    Friend Shared Function SyncGetLogData(NetworkNode_OPCSystemsInstanceGUID As String, LoggingGroup As String) As Object()

        Try

            Dim LogArray As New List(Of Object)
            Dim intCount As Integer = 0
            Dim LogHostKey As String = NetworkNode_OPCSystemsInstanceGUID & LoggingGroup

            ' Entry value of 0 is the status, 1 success and 0 is a failure
            ' Entry value of 1 is the number of messages in the queue
            ' entry 2 is the header or single column name
            ' then the objects in the queue

            ' First, check to see if the header is available
            SyncLock colLogHostHeaderNeeded
                ' The header reply always carries a count of 1. Removing the flag means one header
                ' is sent per RefreshLog call. The locks nest as colLogHostHeaderNeeded, then
                ' colLogHostData.
                If colLogHostHeaderNeeded.ContainsKey(LogHostKey) = True Then
                    SyncLock colLogHostData
                        If colLogHostData.ContainsKey(LogHostKey) = True Then
                            Dim LogHostData As ClassLogHostData = colLogHostData(LogHostKey)
                            LogArray.Add(1)        ' 1 for success and 0 for failure
                            LogArray.Add(1)        ' number of entries in the queue
                            LogArray.Add(LogHostData.HeaderArray)
                            colLogHostHeaderNeeded.Remove(LogHostKey)           ' remove so zero  is returned for successive calls until the next refresh log that is changed
                            Return LogArray.ToArray
                        End If
                    End SyncLock
                End If
            End SyncLock

            ' next, check in the disk buffer for data
            Dim DiskFileToRead As String = OASStoreAndForward.DataLogBufferListForDisk.GetDataQueueFileName(LogHostKey, True)
            ' The file is read and then deleted whether or not the read succeeded, so a file that
            ' fails to read is dropped rather than offered again.
            If DiskFileToRead <> "" Then
                Dim OASFile As FileStream = Nothing
                Dim ObjectsArray() As Object
                Try
                    Dim StoragePath As String = StoreDataLogBufferPathToUse
                    OASFile = New FileStream(StoragePath & DiskFileToRead, System.IO.FileMode.Open)
                    Dim ObjectStreamer As Runtime.Serialization.Formatters.Binary.BinaryFormatter = New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                    ' The binder is set before the first Deserialize. The stream holds an Integer
                    ' version followed by the object array, and a version below 1 adds no records.
                    ObjectStreamer.Binder = TypeOnlyBinder.Default
                    Dim intFileVersion As Integer = ObjectStreamer.Deserialize(OASFile)
                    If intFileVersion >= 1 Then
                        ObjectsArray = ObjectStreamer.Deserialize(OASFile)
                        Dim intNumberOfRecordsToProcess As Integer = ObjectsArray.GetLength(0)
                        ' if object(0) is not 1 then a header is included in this data (currently, it wont be other than 1 or a header array
                        If LogArray.Count < 1 Then
                            intCount = intNumberOfRecordsToProcess
                            LogArray.Add(1)        ' 1 for success and 0 for failure
                            LogArray.Add(intNumberOfRecordsToProcess)        ' number of entries in the queue
                            For intRecord As Integer = 0 To intNumberOfRecordsToProcess - 1
                                LogArray.Add(ObjectsArray(intRecord))
                            Next
                        End If
                    End If
                    OASFile.Close()
                Catch
                    Try
                        If OASFile IsNot Nothing Then OASFile.Close()
                    Catch
                    End Try
                End Try
                Try
                    ' Kept outside the read's Try so the file is removed even after a failed read
                    ' or close.
                    File.Delete(StoreDataLogBufferPathToUse & DiskFileToRead)
                Catch
                End Try
            Else
                Try
                    ' The live path is used only when this key has a send thread with
                    ' SyncConnection True. It drains queueSyncMessages completely and counts each
                    ' message in intCount; any failure is swallowed and leaves the reply as built
                    ' so far.
                    SyncLock m_colDataLogThreadInstanceGUIDs
                        Dim LogDataSendThread As ClassDataLogSendThread = Nothing
                        If m_colDataLogThreadInstanceGUIDs.ContainsKey(LogHostKey) Then LogDataSendThread = m_colDataLogThreadInstanceGUIDs(LogHostKey)
                        If LogDataSendThread IsNot Nothing AndAlso LogDataSendThread.SyncConnection = True Then
                            Dim dataMessage() As Object
                            LogArray.Clear()
                            LogArray.Add(1)        ' 1 for success and 0 for failure
                            LogArray.Add(intCount)        ' number of entries in the queue
                            SyncLock LogDataSendThread.queueSyncMessages
                                While LogDataSendThread.queueSyncMessages.Count > 0
                                    Dim objValue As Object = Nothing
                                    LogDataSendThread.queueSyncMessages.TryDequeue(objValue)
                                    dataMessage = objValue
                                    intCount += 1
                                    LogArray.Add(dataMessage)
                                End While
                            End SyncLock
                        End If
                    End SyncLock
                Catch

                End Try
            End If

            ' intCount holds the record count of the disk buffer or live queue reply. Its value is
            ' written into the count slot of any reply that has one.
            If LogArray.Count > 1 Then LogArray(1) = intCount
            ' A file with 4 records gives {1, 4, r0..r3}, two live messages give {1, 2, m0, m1},
            ' and a key with no send thread gives an empty array.
            Return LogArray.ToArray

        Catch ex As Exception

            If m_LogErrors = True Then LogError("ModuleCommon: SyncGetLogData: Main Exception")
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Deletes buffer files last written before now minus LimitDiskBufferingTime hours. With 24,
    ''' any file not written during the last day is removed. Only files matching the two name
    ''' patterns are checked. Failed deletions are skipped one by one, and a folder that can't be
    ''' listed is ignored.
    ''' </summary>
    Friend Shared Sub CheckForOutLimitDiskBuffering()

        Try
            Dim LimitDateTimeUTC As Date = Date.UtcNow.AddHours(-LimitDiskBufferingTime)
            Dim StoragePath As String = StoreDataLogBufferPathToUse
            Try
                ' Create an instance of the DirectoryInfo class.
                Dim directoryInfo As New DirectoryInfo(StoragePath)
                ' Iterate through the files in the directory.
                Dim FileList() As FileInfo
                Dim fileBeingDeleted As FileInfo
                Dim filedeletePath As String
                FileList = directoryInfo.GetFiles("DataSrc_*.dlb")
                For Each fileBeingDeleted In FileList
                    If fileBeingDeleted.LastWriteTimeUtc < LimitDateTimeUTC Then
                        filedeletePath = fileBeingDeleted.FullName
                        Try
                            File.Delete(filedeletePath)
                        Catch
                        End Try
                    End If
                    filedeletePath = fileBeingDeleted.FullName
                Next
                FileList = directoryInfo.GetFiles("DataCSV_*.dlb")
                For Each fileBeingDeleted In FileList
                    If fileBeingDeleted.LastWriteTimeUtc < LimitDateTimeUTC Then
                        filedeletePath = fileBeingDeleted.FullName
                        Try
                            File.Delete(filedeletePath)
                        Catch
                        End Try
                    End If
                    filedeletePath = fileBeingDeleted.FullName
                Next
            Catch

            End Try

        Catch ex As Exception

            If m_LogErrors = True Then LogError("ModuleCommon: CheckForOutLimitDiskBuffering: Main Exception: " & ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Adds one tag to two maps: tag to the set of database group names, and database group to the
    ''' set of network nodes. The node comes from GetNetworkNodeAndRemoteSCADAHostFromTag, and an
    ''' empty result adds no node entry. Entries are only added, never removed. The two locks are
    ''' taken one after the other, never nested.
    ''' </summary>
    Friend Shared Sub AddDBTagToMonitor(DBGroupName As String, TagName As String)
        Dim hshTagList As HashSet(Of String)
        SyncLock ListOfTagsForDBs
            If ListOfTagsForDBs.ContainsKey(TagName) Then
                hshTagList = ListOfTagsForDBs(TagName)
            Else
                hshTagList = New HashSet(Of String)
                ListOfTagsForDBs.Add(TagName, hshTagList)
            End If
            If hshTagList.Contains(DBGroupName) = False Then hshTagList.Add(DBGroupName)
        End SyncLock
        Dim strNetworkNode = GetNetworkNodeAndRemoteSCADAHostFromTag(TagName)
        If strNetworkNode <> "" Then
            SyncLock ListOfNetworkNodesForDBs
                If ListOfNetworkNodesForDBs.ContainsKey(DBGroupName) Then
                    hshTagList = ListOfNetworkNodesForDBs(DBGroupName)
                Else
                    hshTagList = New HashSet(Of String)
                    ListOfNetworkNodesForDBs.Add(DBGroupName, hshTagList)
                End If
                If hshTagList.Contains(strNetworkNode) = False Then hshTagList.Add(strNetworkNode)
            End SyncLock
        End If
    End Sub
    ''' <summary>
    ''' Reloads a group from a full tag list. The group's node set is cleared first and rebuilt from
    ''' these tags. Tag-to-group entries are only added, so a tag left out of the new list still
    ''' maps to the group. Both locks are held at once, ListOfTagsForDBs before
    ''' ListOfNetworkNodesForDBs.
    ''' </summary>
    Friend Shared Sub AddDBTagsToMonitor(DBGroupName As String, TagNames() As String)
        If TagNames IsNot Nothing Then
            SyncLock ListOfTagsForDBs
                SyncLock ListOfNetworkNodesForDBs
                    Dim hshTagList As HashSet(Of String)
                    If ListOfNetworkNodesForDBs.ContainsKey(DBGroupName) Then
                        hshTagList = ListOfNetworkNodesForDBs(DBGroupName)
                        ' Cleared only when the group already exists; otherwise its set is created
                        ' on the first tag that yields a node, and a list with no such tag leaves
                        ' the group without an entry.
                        hshTagList.Clear()
                    End If
                    For Each TagName In TagNames
                        If ListOfTagsForDBs.ContainsKey(TagName) Then
                            ' hshTagList is reused for both maps and always reassigned before use,
                            ' so no set from one map is written into the other.
                            hshTagList = ListOfTagsForDBs(TagName)
                        Else
                            hshTagList = New HashSet(Of String)
                            ListOfTagsForDBs.Add(TagName, hshTagList)
                        End If
                        If hshTagList.Contains(DBGroupName) = False Then hshTagList.Add(DBGroupName)
                        Dim strNetworkNode = GetNetworkNodeAndRemoteSCADAHostFromTag(TagName)
                        If strNetworkNode <> "" Then
                            If ListOfNetworkNodesForDBs.ContainsKey(DBGroupName) Then
                                hshTagList = ListOfNetworkNodesForDBs(DBGroupName)
                            Else
                                hshTagList = New HashSet(Of String)
                                ListOfNetworkNodesForDBs.Add(DBGroupName, hshTagList)
                            End If
                            If hshTagList.Contains(strNetworkNode) = False Then hshTagList.Add(strNetworkNode)
                        End If
                    Next

                End SyncLock
            End SyncLock
        End If
    End Sub

End Class
