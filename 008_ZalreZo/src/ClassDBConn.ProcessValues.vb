' Accepts logged records for one data-log connection and decides, on each call, whether to write
' them to the database now, hold them in the in-memory queues, or spill them to disk buffer files.
' ProcessValues is entered with new values, or with AddingNewValues False as a timed or shutdown
' call that drains what is held. It first stages new values, then checks for a pending table
' delete, the shared connection registry and the command objects. Only with an open connection
' does it replay buffer files, then drain the memory queue, and otherwise write directly.
' m_DataQueue and m_UpdateQueue hold matching records at matching positions and are changed only
' under the m_DataQueue lock. ClearDataAndUpdateQueues expects its caller to hold that lock, while
' RestoreQueuedItems takes it itself.
Imports System.IO
Imports OASCommonNET
Imports ZalreZo.OASCriticalSection
Imports ZalreZo.OASDBANetworkShare

Partial Class ClassDBConn
    ''' <summary>
    ''' Single entry point for a record: AddingNewValues True passes a new record in Values with its
    ''' matching UpdateQueryArray, while False is a drain call that only works through held data.
    ''' bolDataAddedToBuffer tracks whether Values has already been queued in this call, so every
    ''' branch that queues checks it and the record is queued at most once. Values and
    ''' UpdateQueryArray are reassigned while draining, but they are ByVal, so the caller's
    ''' references are unchanged. Exits taken while localStoppingRuntime is True call
    ''' WriteBufferContents first, apart from the closing check, the empty-values exits and the
    ''' outer exception handler.
    ''' </summary>
    Private Sub ProcessValues(ByVal AddingNewValues As Boolean, ByVal Values() As Object, ByVal ImmediateWrite As Boolean, ByVal UseTagValueForConfirmation As Boolean, ByVal TagForConfirmation As String, ByVal UseTagValueForErrors As Boolean, ByVal TagForErrors As String, ByVal UpdateQueryArray() As ClassUpdateQuery, ByVal AtLeastOneRecordHasUpdate As Boolean, ByVal ConfirmWithSuccessWhenWrittenToBuffer As Boolean, ByVal localStoppingRuntime As Boolean)
        Try
            ' FlagForClosing ends the call before anything is queued, so values passed during
            ' close are not kept.
            If FlagForClosing Then Exit Sub
            Dim bolDataAddedToBuffer As Boolean = False

            If AddingNewValues Then
                ' Transaction log lines here and throughout are written only when
                ' m_LogTransactionsDataLog is on and the group filter is either empty, meaning
                ' every group, or equal to m_Name; both branches log the same text.
                If OASLogs.m_LogTransactionsDataLog Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" Then
                        OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: Adding New Values")
                    ElseIf OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                        OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: Adding New Values")
                    End If
                End If
                ' A null or zero-length Values array ends the call with nothing queued or written,
                ' so no drain happens on this call either.
                If Values Is Nothing Then Exit Sub
                If Values.GetLength(0) < 1 Then Exit Sub

                ' The confirmation and error-tag settings are stored on the instance at each
                ' new-values call, so later drain calls made with AddingNewValues False report
                ' through the settings of the most recent new record.
                m_UseTagValueForConfirmation = UseTagValueForConfirmation
                m_TagForConfirmation = TagForConfirmation
                m_UseTagValueForErrors = UseTagValueForErrors
                m_TagForErrors = TagForErrors
                m_ConfirmWithSuccessWhenWrittenToBuffer = ConfirmWithSuccessWhenWrittenToBuffer
                'No matter what, add the data to the buffer if a write occurs while writing to the buffer
                SyncLock m_DataQueue
                    ' When records are already held, the new record goes to the back of the queue
                    ' at once, so the direct-write path further down can never write it ahead of
                    ' older held records. Values is copied into a fresh array so the queued record
                    ' does not share the caller's array object.
                    If m_DataQueue.Count > 0 Then
                        If OASLogs.m_LogTransactionsDataLog Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" Then
                                OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: m_DataQueue.Count > 0")
                            ElseIf OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: m_DataQueue.Count > 0")
                            End If
                        End If
                        'Store values upon receipt
                        Dim DataObject() As Object
                        ReDim DataObject(Values.GetLength(0) - 1)
                        Values.CopyTo(DataObject, 0)
                        m_DataQueue.Enqueue(DataObject)
                        bolDataAddedToBuffer = True
                        'Store system name and time it was determined it was out of service and needed data buffering.
                        Dim UpdateQuery() As ClassUpdateQuery
                        ' Each data record gets its update-query array at the same position in
                        ' m_UpdateQueue, and both are enqueued inside the same lock, so the two
                        ' queues stay in step for the peek and dequeue pairs further down. Within
                        ' this method m_AtLeastOnceRecordContainsUpdate is cleared only when the
                        ' drain loop empties the update queue.
                        ReDim UpdateQuery(UpdateQueryArray.GetLength(0) - 1)
                        UpdateQueryArray.CopyTo(UpdateQuery, 0)
                        m_UpdateQueue.Enqueue(UpdateQuery)
                        If AtLeastOneRecordHasUpdate Then m_AtLeastOnceRecordContainsUpdate = True
                    End If
                End SyncLock
            End If

            ' A pending delete of the table named m_Name blocks all writes: the new record is
            ' queued if no earlier step did so, and the call ends without touching the database or
            ' the buffer files.
            If m_OPCSystemsDatabase.DatabaseDeletePendingName = m_Name Then
                If OASLogs.m_LogTransactionsDataLog Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" Then
                        OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: Cannot write to table as delete is pending")
                    ElseIf OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                        OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: Cannot write to table as delete is pending")
                    End If
                End If
                'Add records to buffer instead as the table will be deleted.
                If AddingNewValues And bolDataAddedToBuffer = False Then
                    SyncLock m_DataQueue
                        'Store values upon receipt
                        Dim DataObject() As Object
                        ReDim DataObject(Values.GetLength(0) - 1)
                        Values.CopyTo(DataObject, 0)
                        m_DataQueue.Enqueue(DataObject)
                        bolDataAddedToBuffer = True
                        'Store system name and time it was determined it was out of service and needed data buffering.
                        Dim UpdateQuery() As ClassUpdateQuery
                        ReDim UpdateQuery(UpdateQueryArray.GetLength(0) - 1)
                        UpdateQueryArray.CopyTo(UpdateQuery, 0)
                        m_UpdateQueue.Enqueue(UpdateQuery)
                        If AtLeastOneRecordHasUpdate Then m_AtLeastOnceRecordContainsUpdate = True
                    End SyncLock
                End If
                ' During runtime shutdown the held records are handed to WriteBufferContents
                ' before returning, here and at every later exit that tests localStoppingRuntime.
                If localStoppingRuntime Then
                    WriteBufferContents()
                End If
                Exit Sub
            End If

            Dim strBufferedFileName As String = ""

            ' With m_DoNotBufferOnError set, disk buffering is bypassed for this connection, so
            ' any buffer files left for this name are deleted. The list is filled first if it is
            ' empty. A file that cannot be deleted is skipped silently, and the list is cleared
            ' either way.
            If m_DoNotBufferOnError Then
                'Make a buffer file names path if needed
                If BufferredFileNames.Count <= 0 Then
                    GetAllBufferedFileNames(m_Name)
                End If
                If BufferredFileNames.Count > 0 Then
                    For Each FileName As String In BufferredFileNames
                        Try
                            File.Delete(FileName)
                        Catch
                        End Try
                    Next
                    BufferredFileNames.Clear()
                End If
            End If

            '--- Look for file buffer ---------------------------------
            'Only search for buffered files if the database connection is not in exclusive mode or the buffer is not used when exclusive mode.
            If OASStoreAndForward.StoreDataLogBufferToDisk And m_DoNotBufferOnError = False Then
                'get buffered file names from collection and if none create collection and then get first one.
                If BufferredFileNames.Count > 0 Then
                    ' Only the first listed file is taken. From here on, a non-empty
                    ' strBufferedFileName means older data is waiting on disk, and it steers new
                    ' values into the queue instead of the direct write.
                    strBufferedFileName = BufferredFileNames.Item(0)
                Else
                    GetAllBufferedFileNames(m_Name)
                    If BufferredFileNames.Count > 0 Then
                        strBufferedFileName = BufferredFileNames.Item(0)
                    End If
                End If
                ' ProcesingBufferFiles mirrors whether a file was found. When none is found, or
                ' disk buffering is off or bypassed, m_LastCheckBufferToWriteDirectlyTime is
                ' stamped with the current UTC time.
                If strBufferedFileName <> "" Then
                    ProcesingBufferFiles = True
                Else
                    ProcesingBufferFiles = False
                    m_LastCheckBufferToWriteDirectlyTime = DateTime.UtcNow
                End If
            Else
                ProcesingBufferFiles = False
                m_LastCheckBufferToWriteDirectlyTime = DateTime.UtcNow
            End If

            'If not storing the data then make sure not from buffer or timed call
            If AddingNewValues = False And localStoppingRuntime = False Then
                ' A drain call with nothing in memory and no buffer file on disk has no work, so
                ' it returns before any connection checks. Example: a queue count of 0 with disk
                ' buffering on and an empty strBufferedFileName gives DoNotProcess True and an
                ' exit, while the same call with a file found goes on to replay it.
                Dim DoNotProcess As Boolean = False

                'nothing in buffer and not from buffer or timed call
                If m_DataQueue.Count < 1 Then
                    DoNotProcess = True
                End If
                'Only process buffer records on timedcall if checking for buffer flag is set.
                If DoNotProcess = True AndAlso OASStoreAndForward.StoreDataLogBufferToDisk AndAlso strBufferedFileName <> "" Then
                    DoNotProcess = False
                End If
                If DoNotProcess = True Then Exit Sub
            End If

            'Check to see if the connection object has vanished for some reason due to a shutdown message and the connection state is not set yet.
            'This usually happens on a shutdown and restart.
            If m_Provider <> DBProviderTypes.mySQL _
                        And m_Provider <> DBProviderTypes.MSMQ _
                        AndAlso m_ConnectionState = ConnectionStateTypes.Open Then
                ' Even when the state is Open, the shared connection registry is checked under its
                ' lock. If m_DBConnectionNumber is missing, or for SQL Server and Oracle the entry
                ' no longer lists m_InstanceGUID in DBConnNames, this connection is marked
                ' ErrorWritingValues with the error time. That sends the call into the not-open
                ' branch below. mySQL and MSMQ skip this check.
                SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                    If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            Dim localDBObject As ClassSQLDatabaseConnection
                            localDBObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                            If Not localDBObject.DBConnNames.ContainsKey(m_InstanceGUID) Then
                                m_ConnectionState = ConnectionStateTypes.ErrorWritingValues
                                m_LastCompleteState = ConnectionStateTypes.ErrorWritingValues
                                m_LastTimeOpenedDBWithError = DateTime.UtcNow
                            End If
                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                            Dim localDBObject As ClassOracleDatabaseConnection
                            localDBObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                            If Not localDBObject.DBConnNames.ContainsKey(m_InstanceGUID) Then
                                m_ConnectionState = ConnectionStateTypes.ErrorWritingValues
                                m_LastCompleteState = ConnectionStateTypes.ErrorWritingValues
                                m_LastTimeOpenedDBWithError = DateTime.UtcNow
                            End If
                        End If
                    Else
                        m_ConnectionState = ConnectionStateTypes.ErrorWritingValues
                        m_LastCompleteState = ConnectionStateTypes.ErrorWritingValues
                        m_LastTimeOpenedDBWithError = DateTime.UtcNow
                    End If
                End SyncLock
            End If 'Check the sql connection object still exists even if the dbconnection thinks it does

            'If the connection is not open then store the incoming values
            If m_ConnectionState <> ConnectionStateTypes.Open Or strBufferedFileName <> "" Then
                If OASLogs.m_LogTransactionsDataLog Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" Then
                        If m_ConnectionState <> ConnectionStateTypes.Open Then OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: Connection is not open ConnectionState: " & m_ConnectionState.ToString)
                        If strBufferedFileName <> "" Then OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: Data Buffer Has Records to Process")
                    ElseIf OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                        If m_ConnectionState <> ConnectionStateTypes.Open Then OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: Connection is not open ConnectionState: " & m_ConnectionState.ToString)
                        If strBufferedFileName <> "" Then OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: Data Buffer Has Records to Process")
                    End If
                End If

                'Ensure records are written to buffer if a write occurs while writing to the buffer
                'Need to add the records here if not already added
                If AddingNewValues And bolDataAddedToBuffer = False Then
                    ' Entering this branch means the connection is not open or a buffer file is
                    ' waiting; either way the new record must not go straight to the database, so
                    ' it is queued if no earlier step did so.
                    SyncLock m_DataQueue
                        'Store fields and values upon receipt in case not open.
                        Dim DataObject() As Object
                        ReDim DataObject(Values.GetLength(0) - 1)
                        Values.CopyTo(DataObject, 0)
                        m_DataQueue.Enqueue(DataObject)
                        bolDataAddedToBuffer = True
                        'Store system name and time it was determined it was out of service and needed data buffering.
                        Dim UpdateQuery() As ClassUpdateQuery
                        ReDim UpdateQuery(UpdateQueryArray.GetLength(0) - 1)
                        UpdateQueryArray.CopyTo(UpdateQuery, 0)
                        m_UpdateQueue.Enqueue(UpdateQuery)
                        If AtLeastOneRecordHasUpdate Then m_AtLeastOnceRecordContainsUpdate = True
                    End SyncLock
                End If

                ' A recorded failure state, or a waiting buffer file, moves held records toward
                ' disk. A not-open state that is none of these listed error states leaves the
                ' records queued in memory only.
                If m_LastCompleteState = ConnectionStateTypes.ErrorCreatingDB _
                    Or m_LastCompleteState = ConnectionStateTypes.ErrorCreatingFields _
                    Or m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure _
                    Or m_LastCompleteState = ConnectionStateTypes.ErrorCreatingTable _
                    Or m_LastCompleteState = ConnectionStateTypes.ErrorOpeningDB _
                    Or m_LastCompleteState = ConnectionStateTypes.ErrorWritingValues _
                    Or strBufferedFileName <> "" Then
                    'Discard data if a write occurs while writing to the buffer and exclusive process is set.
                    If m_DoNotBufferOnError Then
                        ' In bypass mode the held records are discarded rather than buffered.
                        SyncLock m_DataQueue
                            ClearDataAndUpdateQueues()
                        End SyncLock
                    End If

                    'store data log data to disk because there was a detected failure.
                    If OASStoreAndForward.StoreDataLogBufferToDisk And m_DoNotBufferOnError = False Then
                        '--- Store a record --------------------------------------
                        Dim DataForFileQueuedItems() As Object
                        ' Both snapshots start with zero length, so when the time gate below stays
                        ' closed the length check afterwards sees 0 and nothing is written.
                        ReDim DataForFileQueuedItems(-1)
                        Dim UpdateDataForFileQueuedItems() As Object
                        ReDim UpdateDataForFileQueuedItems(-1)

                        'check time and if time to flush queue
                        SyncLock m_DataQueue
                            'If Queue not empty then check time to flush
                            If m_DataQueue.Count > 0 Then
                                ' The queue is flushed to disk about once a minute at most: only
                                ' when the last flush time is more than 60 seconds past, or more
                                ' than 60 seconds in the future after a clock change. Example: a
                                ' last flush at 10:00:00 with the time now 10:00:45 leaves the
                                ' records in memory. At 10:01:05 the test 10:01:00 < 10:01:05 is
                                ' true and the queue is flushed.
                                If m_ProcessValuesLastWriteTime.AddSeconds(-60) > DateTime.UtcNow _
                                    Or m_ProcessValuesLastWriteTime.AddSeconds(60) < DateTime.UtcNow Then
                                    ProcesingBufferFiles = True
                                    m_LastCheckBufferToWriteDirectlyTime = DateTime.UtcNow
                                    m_ProcessValuesLastWriteTime = DateTime.UtcNow
                                    ' Data and update queues are copied and emptied under the
                                    ' same lock, so the two snapshots have equal length and
                                    ' matching order. ConcurrentQueue.CopyTo copies oldest first.
                                    ReDim DataForFileQueuedItems(m_DataQueue.Count - 1)
                                    m_DataQueue.CopyTo(DataForFileQueuedItems, 0)
                                    ReDim UpdateDataForFileQueuedItems(m_UpdateQueue.Count - 1)
                                    m_UpdateQueue.CopyTo(UpdateDataForFileQueuedItems, 0)
                                    'Empty both queues
                                    ClearDataAndUpdateQueues()
                                End If
                            End If
                        End SyncLock

                        ' One file per flush holds the whole snapshot; its name carries m_Name and
                        ' the UTC time to the second.
                        If DataForFileQueuedItems.GetLength(0) > 0 Then
                            Dim strBufferFileName As String = "DataLog_" & m_Name & "_DataLog" & DateTime.UtcNow.ToString("yyyyMMddHHmmss") & ".dlb"
                            Try
                                Dim localTimeStampNow As DateTime
                                ' Buffering timestamps follow TimeStampIsUTC, while the file name
                                ' above always uses UTC.
                                If TimeStampIsUTC Then
                                    localTimeStampNow = DateTime.UtcNow
                                Else
                                    localTimeStampNow = DateTime.Now
                                End If
                                'create an Error and Start of Data Buffering.
                                If SystemWarningDataBufferToDisk Then
                                    OASLogs.LogSystemError(0, False, "Data Buffering", "DataLog", "Warning", 1, "Data Buffering To Disk is now enabled", False, False, "")
                                    SystemWarningDataBufferToDisk = False
                                End If
                                ' The first connection to buffer starts the shared buffering state
                                ' on m_OPCSystemsDatabase and records InitialBufferTime. Every
                                ' flush updates LastBufferTime, and this connection's name is
                                ' added once to ListOfDConnsBuffering. Buffering is reported
                                ' complete only after every listed connection has written
                                ' successfully and removed itself.
                                If Not m_OPCSystemsDatabase.DataBufferingIsActive Then
                                    OASLogs.LogSystemErrorWithStack(0, True, "Data Buffering", "DataLog", "State", 1, "Data Buffering is started", False, False, "", New StackFrame(0, True))
                                    m_OPCSystemsDatabase.InitialBufferTime = localTimeStampNow
                                    m_OPCSystemsDatabase.DataBufferingIsActive = True
                                End If
                                m_OPCSystemsDatabase.LastBufferTime = localTimeStampNow
                                SyncLock m_OPCSystemsDatabase.ListOfDConnsBuffering
                                    If m_OPCSystemsDatabase.ListOfDConnsBuffering.ContainsKey(m_Name) = False Then
                                        m_OPCSystemsDatabase.ListOfDConnsBuffering.Add(m_Name, True)
                                    End If
                                End SyncLock
                                'write queue to disk
                                Dim strPathToUse As String = OASStoreAndForward.StoreDataLogBufferPathToUse

                                ' The record array goes to the main file. When any held record
                                ' carried updates, the matching update array goes to a companion
                                ' file with '_Update' appended. Path and name are joined by plain
                                ' concatenation with no separator added.
                                File.WriteAllBytes(strPathToUse & strBufferFileName, ClassByteConvert.ToByte(DataForFileQueuedItems))
                                If m_AtLeastOnceRecordContainsUpdate Then
                                    File.WriteAllBytes(strPathToUse & strBufferFileName & "_Update", ClassByteConvert.ToByte(UpdateDataForFileQueuedItems))
                                End If
                                ' m_SystemErrorBuffer2 is set by a failed write below, so the OK
                                ' entry is logged only on the first success after a failure.
                                If m_SystemErrorBuffer2 Then
                                    m_SystemErrorBuffer2 = False
                                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "Buffer - 002", 2, "ClassDBConn: ProcessValues: StoreDataQueueToDisk for filename: " & strBufferFileName & " OK:", False, False, "")
                                End If
                                'tell checkbuffer to check buffer
                                m_CheckBufferedState = True
                            Catch ex As Exception
                                ' If either file write fails, RestoreQueuedItems puts the snapshot
                                ' back at the head of both queues, ahead of records that arrived
                                ' since, so nothing is lost and order is kept. The last-write time
                                ' was already stamped before the write, so the time gate delays
                                ' the next attempt by about a minute.
                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Buffer - 002", 2, "ClassDBConn: ProcessValues: StoreDataQueueToDisk for filename: " & strBufferFileName & " Exception", False, False, "", New StackFrame(0, True))
                                m_SystemErrorBuffer2 = True
                                m_NeedsClearTableSystemErrors = True
                                RestoreQueuedItems(DataForFileQueuedItems, UpdateDataForFileQueuedItems)
                                'Once the db is in an error state and buffering, we cannot clear it here, it must be cleared immediately via a sel 1 query to the open db function, so we do not clear the db system errors here.
                            End Try
                        End If
                        'if Queue was crashing discard records to avoid memory problems
                    Else
                        ' Reaching this branch with disk buffering on means m_DoNotBufferOnError
                        ' is set and the queues were already emptied above, so nothing is left to
                        ' do.
                        If OASStoreAndForward.StoreDataLogBufferToDisk Then
                            'Do Nothing
                        Else
                            ' Without disk buffering, the warning to configure it is logged once,
                            ' and SystemWarningDataBufferToDisk records that it was shown.
                            If m_DoNotBufferOnError = False Then
                                If SystemWarningDataBufferToDisk = False Then
                                    OASLogs.LogSystemErrorWithStack(0, True, "Data Buffering", "DataLog", "Warning", 1, "Use Configure-Options-Data Buffering to define Data Buffer To Disk.", False, False, "", New StackFrame(0, True))
                                    SystemWarningDataBufferToDisk = True
                                End If
                            End If
                            SyncLock m_DataQueue
                                'discard data if exclusive process is set.
                                If m_DoNotBufferOnError Then
                                    ClearDataAndUpdateQueues()
                                Else
                                    ' Memory holds at most MaximumDataLoggingRecords records: the
                                    ' oldest pairs are dequeued from both queues and dropped until
                                    ' the count fits. Example: with a limit of 1000 and 1003
                                    ' records held, the three oldest pairs are removed.
                                    Do Until m_DataQueue.Count <= MaximumDataLoggingRecords
                                        'no lock needed because only one reader and entire inserted in one critical region.
                                        Dim ValuesO As Object = Nothing
                                        m_DataQueue.TryDequeue(ValuesO)
                                        Dim DataValues() As Object = CType(ValuesO, Object())

                                        'no lock needed because only one reader and entire inserted in one critical region.
                                        Dim UpdateQueryArrayO As Object = Nothing
                                        m_UpdateQueue.TryDequeue(UpdateQueryArrayO)
                                        Dim UpdateQueries() As ClassUpdateQuery = CType(UpdateQueryArrayO, ClassUpdateQuery())

                                    Loop
                                End If
                            End SyncLock
                        End If
                    End If
                End If

                'Only set error tag if not writing to the buffer.
                If m_ConnectionState <> ConnectionStateTypes.Open Then
                    ' Error tag value 2 signals a connection that is not open. It is written only
                    ' when success is not confirmed on reaching the buffer, and the call then ends
                    ' without any database work.
                    If m_UseTagValueForErrors And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                        OASWriteTagValues.AddWriteValue(m_TagForErrors, 2)
                        If OASLogs.m_LogTransactionsDataLog Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" Then
                                OASLogs.LogCustomString(m_Name, "Error Tag set to " & 2)
                            ElseIf OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                OASLogs.LogCustomString(m_Name, "Error Tag set to " & 2)
                            End If
                        End If

                    End If
                    If localStoppingRuntime Then
                        WriteBufferContents()
                    End If
                    Exit Sub
                End If
            End If

            'If either MySQLCmd or SQLCmd missing then
            If (m_mySQLCmd Is Nothing And m_Provider = DBProviderTypes.mySQL) _
                Or (m_OracleCmd Is Nothing And m_Provider = DBProviderTypes.Oracle) _
                Or (m_SQLcmd Is Nothing And (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then

                ' A missing command object for the active provider is handled as a write failure.
                ' It writes error tag value 9, logs the Write - 004 system error and sets the
                ' ErrorWritingValues state, which makes the open check below queue the new record
                ' and return.
                If m_UseTagValueForErrors And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                    OASWriteTagValues.AddWriteValue(m_TagForErrors, 9)
                    If OASLogs.m_LogTransactionsDataLog Then
                        If OASLogs.m_LogTransactionsDataLog_Group = "" Then
                            OASLogs.LogCustomString(m_Name, "****** Error Tag set to " & 9)
                        ElseIf OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                            OASLogs.LogCustomString(m_Name, "****** Error Tag set to " & 9)
                        End If
                    End If

                End If
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 004", 4, "ClassDBConn: ProcessValues: Error writing values: Command object is null", False, False, "", New StackFrame(0, True))
                m_SystemErrorWrite4 = True
                'Once the db is in an error state and buffering, we cannot clear it here, it must be cleared immediately via a sel 1 query to the open db function, so we do not clear the db system errors here.
                m_NeedsClearTableSystemErrors = True
                m_ConnectionState = ConnectionStateTypes.ErrorWritingValues
                m_LastCompleteState = ConnectionStateTypes.ErrorWritingValues
                m_LastTimeOpenedDBWithError = DateTime.UtcNow

                ' The provider connection held in the shared registry is closed, ignoring close
                ' errors, and its entry is removed. While the entry stays absent, the registry
                ' check above keeps marking this connection as failed.
                SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                    If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                        If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            Dim localDBObject As ClassSQLDatabaseConnection
                            localDBObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                            Try
                                If localDBObject.SQLCn IsNot Nothing Then
                                    localDBObject.SQLCn.Close()
                                End If
                            Catch
                            End Try
                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                            Dim localDBObject As ClassOracleDatabaseConnection
                            localDBObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                            Try
                                If localDBObject.OracleCn IsNot Nothing Then
                                    localDBObject.OracleCn.Close()
                                End If

                            Catch
                            End Try
                        End If
                        m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)
                    End If
                End SyncLock

                ' An alarm keyed on m_Name plus "_DataLogDB" is queued for the alarm processor and
                ' stamped according to TimeStampIsUTC; m_LastAlarmState records that it was
                ' raised.
                Dim myAlarmToProcess As ClassAlarmToProcess
                If TimeStampIsUTC Then
                    myAlarmToProcess = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Writing Values", True, 0, DateTime.UtcNow, 0, False, False)
                Else
                    myAlarmToProcess = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Error Writing Values", True, 0, DateTime.Now, 0, False, False)
                End If
                SyncLock OASAlarms.AlarmsToProcessQueue
                    OASAlarms.AlarmsToProcessQueue.Enqueue(myAlarmToProcess)
                End SyncLock
                m_LastAlarmState = True

                If m_mySQLConn IsNot Nothing Then
                    Try
                        m_mySQLConn.Close()
                    Catch ex As Exception
                    End Try
                End If
            Else
                ' Once the command object is present again after a Write - 004 failure, the OK
                ' entry is logged a single time.
                If m_SystemErrorWrite4 Then
                    m_SystemErrorWrite4 = False
                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 004", 4, "ClassDBConn: ProcessValues: Writing values: Command object is OK", False, False, "")
                End If
            End If

            ' Only an open connection goes on to replay buffer files and the queue. Any other
            ' state, including one set just above, queues the new record and ends the call.
            If m_ConnectionState = ConnectionStateTypes.Open Then

            Else
                If AddingNewValues And bolDataAddedToBuffer = False Then
                    SyncLock m_DataQueue
                        'Store values upon receipt in case not open.
                        Dim DataObject() As Object
                        ReDim DataObject(Values.GetLength(0) - 1)
                        Values.CopyTo(DataObject, 0)
                        m_DataQueue.Enqueue(DataObject)
                        bolDataAddedToBuffer = True
                        'Store system name and time it was determined it was out of service and needed data buffering.
                        Dim UpdateQuery() As ClassUpdateQuery
                        ReDim UpdateQuery(UpdateQueryArray.GetLength(0) - 1)
                        UpdateQueryArray.CopyTo(UpdateQuery, 0)
                        m_UpdateQueue.Enqueue(UpdateQuery)
                        If AtLeastOneRecordHasUpdate Then m_AtLeastOnceRecordContainsUpdate = True
                    End SyncLock
                End If
                If OASLogs.m_LogTransactionsDataLog Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" Then
                        OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues The connection is not open")
                    ElseIf OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                        OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues The connection is not open")
                    End If
                End If
                If localStoppingRuntime Then
                    WriteBufferContents()
                End If
                Exit Sub
            End If

            Dim DataFromFile() As Object = Nothing
            Dim UpdateDataFromFile() As Object = Nothing

            ' The first listed file is taken again. When the list is empty it is refilled, which
            ' can pick up a file written by the flush above.
            If OASStoreAndForward.StoreDataLogBufferToDisk Then
                'get buffered file names from collection and if none create collection and then get first one.
                If BufferredFileNames.Count > 0 Then
                    strBufferedFileName = BufferredFileNames.Item(0)
                Else
                    GetAllBufferedFileNames(m_Name)
                    If BufferredFileNames.Count > 0 Then
                        strBufferedFileName = BufferredFileNames.Item(0)
                    End If
                End If
            End If

            'See if buffer files need to be processed first
            If strBufferedFileName <> "" Then
                ' While files are replayed, this connection counts as buffering, with the same
                ' shared-state updates as a flush to disk.
                ProcesingBufferFiles = True
                Dim localTimeStampNow As DateTime
                If TimeStampIsUTC Then
                    localTimeStampNow = DateTime.UtcNow
                Else
                    localTimeStampNow = DateTime.Now
                End If
                If m_OPCSystemsDatabase.DataBufferingIsActive = False Then
                    OASLogs.LogSystemErrorWithStack(0, True, "Data Buffering", "DataLog", "State", 1, "Data Buffering is started", False, False, "", New StackFrame(0, True))
                    m_OPCSystemsDatabase.InitialBufferTime = localTimeStampNow
                    m_OPCSystemsDatabase.DataBufferingIsActive = True
                End If
                If SystemWarningDataBufferToDisk Then
                    OASLogs.LogSystemError(0, False, "Data Buffering", "DataLog", "Warning", 1, "Data Buffering To Disk is now enabled", False, False, "")
                    SystemWarningDataBufferToDisk = False
                End If
                m_OPCSystemsDatabase.LastBufferTime = localTimeStampNow
                SyncLock m_OPCSystemsDatabase.ListOfDConnsBuffering
                    If m_OPCSystemsDatabase.ListOfDConnsBuffering.ContainsKey(m_Name) = False Then
                        m_OPCSystemsDatabase.ListOfDConnsBuffering.Add(m_Name, True)
                    End If
                End SyncLock
                If OASLogs.m_LogTransactionsDataLog Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" Then
                        OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: Logging group is disk buffering.")
                    ElseIf OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                        OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: Logging group is disk buffering.")
                    End If
                End If

                ' The new record is queued rather than written, so it waits behind the older data
                ' on disk and behind the records already held.
                If AddingNewValues And bolDataAddedToBuffer = False Then
                    SyncLock m_DataQueue
                        'Store values upon receipt in case not open.
                        Dim DataObject() As Object
                        ReDim DataObject(Values.GetLength(0) - 1)
                        Values.CopyTo(DataObject, 0)
                        m_DataQueue.Enqueue(DataObject)
                        bolDataAddedToBuffer = True
                        'Store system name and time it was determined it was out of service and needed data buffering.
                        Dim UpdateQuery() As ClassUpdateQuery
                        ReDim UpdateQuery(UpdateQueryArray.GetLength(0) - 1)
                        UpdateQueryArray.CopyTo(UpdateQuery, 0)
                        m_UpdateQueue.Enqueue(UpdateQuery)
                        If AtLeastOneRecordHasUpdate Then m_AtLeastOnceRecordContainsUpdate = True
                    End SyncLock
                End If
                'Process a maximum of 20 queued files to prevent blocking.
                Dim ProcessValuesError As Boolean = False
                Dim QueueCount As Integer = 0
                ' At most 20 files are handled per call, with QueueCount running 0 through 19. The
                ' loop also ends when no file is left, or when the current file is kept for a
                ' retry.
                Do Until QueueCount > 19 Or strBufferedFileName = ""
                    ProcessValuesError = False
                    Dim strOriginalFileName As String = ""
                    Dim UpdateDataAvailableFlag As Boolean
                    Try
                        ' A companion file named with '_Update' is looked up through
                        ' CheckForFileName. When that yields a name, the update arrays are read
                        ' from it; otherwise records are replayed without update queries. Any read
                        ' failure leaves DataFromFile Nothing, which marks the file as unreadable
                        ' below.
                        DataFromFile = ClassByteConvert.FromByte(File.ReadAllBytes(strBufferedFileName))
                        'added for compatability with older files
                        Dim strUpdateFilePath As String = strBufferedFileName
                        strUpdateFilePath &= "_Update"
                        strOriginalFileName = CheckForFileName(strUpdateFilePath)
                        If strOriginalFileName <> "" Then
                            UpdateDataFromFile = ClassByteConvert.FromByte(File.ReadAllBytes(strOriginalFileName))
                        Else
                            UpdateDataFromFile = Nothing
                        End If
                        If UpdateDataFromFile Is Nothing Then UpdateDataAvailableFlag = False Else UpdateDataAvailableFlag = True
                    Catch ex As Exception
                        DataFromFile = Nothing
                    End Try

                    Dim ErrorDetected As Boolean = False
                    ' PendingFileData and PendingFileUpdates collect, in file order, the records
                    ' that were not written, so they can be saved back to the same file.
                    Dim PendingFileData As New System.Collections.Generic.List(Of Object)
                    Dim PendingFileUpdates As New System.Collections.Generic.List(Of Object)
                    If DataFromFile IsNot Nothing Then
                        If DataFromFile.GetLength(0) > 0 Then

                            For CurrentQueueElement As Integer = 0 To DataFromFile.GetLength(0) - 1
                                ' The update array is taken from the companion at the same index,
                                ' so the companion must hold at least as many entries as the main
                                ' file.
                                Dim DataValues() As Object = CType(DataFromFile(CurrentQueueElement), Object())
                                Dim UpdateQueries() As ClassUpdateQuery
                                If UpdateDataAvailableFlag Then
                                    UpdateQueries = CType(UpdateDataFromFile(CurrentQueueElement), ClassUpdateQuery())
                                Else
                                    UpdateQueries = Nothing
                                End If

                                'File Data is alwsys to a row destination in the database
                                Dim ReturnCodeAndRowIndex As Integer = WriteDataToFile(DataValues, m_LastSuccessRowIndexOnFailure, m_LastSuccessRowIndexOnFailure, m_UsePrimaryIndex And m_UseDateAndTimeField, UpdateQueries, UpdateDataAvailableFlag)
                                ' Example: in a file of five records where index 2 returns 1 and
                                ' index 3 returns 3, index 2 is kept, then indices 3 and 4. Three
                                ' records are pending and the loop stops at index 3.
                                If ReturnCodeAndRowIndex <> 0 And ReturnCodeAndRowIndex <> 2 Then
                                    Dim LastPendingIndex As Integer = CurrentQueueElement
                                    If ReturnCodeAndRowIndex = 3 Then LastPendingIndex = DataFromFile.GetLength(0) - 1
                                    For PendingIndex As Integer = CurrentQueueElement To LastPendingIndex
                                        PendingFileData.Add(DataFromFile(PendingIndex))
                                        If UpdateDataAvailableFlag Then PendingFileUpdates.Add(UpdateDataFromFile(PendingIndex))
                                    Next
                                End If
                                'Success or exclusive process failure logged to buffer directory.
                                If ReturnCodeAndRowIndex = 0 Or ReturnCodeAndRowIndex = 2 Then
                                    '0 Success or 2 exclusive
                                    m_LastSuccessRowIndexOnFailure = -1
                                    ' ErrorDetected is set whenever any record is accepted with
                                    ' code 0 or 2, and stays set for the rest of the file.
                                    ErrorDetected = True
                                    ' An accepted write clears any outstanding database-open and
                                    ' table system errors.
                                    If m_NeedsClearDBSystemErrors Then
                                        ClearSystemErrorsForOpen(False)
                                    End If

                                    If m_NeedsClearTableSystemErrors Then
                                        ClearSystemErrorsForTable(False)
                                    End If
                                    If ReturnCodeAndRowIndex = 2 Then
                                        WriteToCSVFileInBufferDirectory(DataValues)
                                    End If
                                End If
                                'If 3 then stop processing this buffer file.
                                If ReturnCodeAndRowIndex = 3 Then
                                    ' Code 3 ends the file here; the records from this one to the
                                    ' end were already added to the pending lists.
                                    Exit For
                                End If
                                'Otherwise continue processing buffer file records.
                            Next
                        Else
                            ' An empty file counts like a fully accepted one, so it is deleted
                            ' below.
                            m_LastSuccessRowIndexOnFailure = -1
                            ErrorDetected = True
                        End If
                    Else
                        ' A file that could not be read is marked for removal, so it is deleted
                        ' rather than retried.
                        ProcessValuesError = True
                    End If
                    ' Records that were not written are kept in the buffer file for a later call.
                    If ErrorDetected AndAlso PendingFileData.Count > 0 Then
                        Try
                            ' The file is overwritten with only the pending records, and the
                            ' companion with their update arrays, ignoring write errors. Clearing
                            ' ErrorDetected keeps the file. In the five-record example indices 0
                            ' and 1 were accepted, so the file is rewritten with three records and
                            ' kept.
                            File.WriteAllBytes(strBufferedFileName, ClassByteConvert.ToByte(PendingFileData.ToArray()))
                            If UpdateDataAvailableFlag Then File.WriteAllBytes(strOriginalFileName, ClassByteConvert.ToByte(PendingFileUpdates.ToArray()))
                        Catch
                        End Try
                        ErrorDetected = False
                    End If
                    'If there was an error then do not post records in the buffer
                    If ErrorDetected = True Then ProcessValuesError = True
                    ' ProcessValuesError is reset for each file. If no record succeeded, or some
                    ' records were kept in the file, the file is kept and the loop ends, so the
                    ' next call retries it.
                    If ProcessValuesError Then
                        ' A finished or unreadable file is dropped from the head of the list and
                        ' deleted, ignoring errors, and the next listed file becomes current.
                        Try
                            BufferredFileNames.RemoveAt(0)
                            If OASLogs.m_LogTransactionsDataLog Then
                                If OASLogs.m_LogTransactionsDataLog_Group = "" Then
                                    OASLogs.LogCustomString(Me.SetName, "ClassDBConn:Buffer File processed: " & strBufferedFileName)
                                ElseIf OASLogs.m_LogTransactionsDataLog_Group = Me.SetName Then
                                    OASLogs.LogCustomString(Me.SetName, "ClassDBConn:Buffer File processed: " & strBufferedFileName)
                                End If
                            End If
                        Catch
                        End Try
                        Try
                            File.Delete(strBufferedFileName)
                        Catch
                        End Try
                        If BufferredFileNames.Count > 0 Then
                            strBufferedFileName = BufferredFileNames.Item(0)
                        Else
                            strBufferedFileName = ""
                        End If
                    Else
                        strBufferedFileName = ""
                    End If
                    QueueCount += 1
                Loop

            Else
                ' With no buffer file waiting, the held queue is drained first; when it is empty,
                ' the new record is written straight to the database.
                ProcesingBufferFiles = False
                m_LastCheckBufferToWriteDirectlyTime = DateTime.UtcNow

                If m_DataQueue.Count > 0 Then
                    If OASLogs.m_LogTransactionsDataLog Then
                        If OASLogs.m_LogTransactionsDataLog_Group = "" Then
                            OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: m_DataQueue.Count > 0")
                        ElseIf OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                            OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: m_DataQueue.Count > 0")
                        End If
                    End If
                    ' The m_DataQueue lock is held for the whole drain, so calls adding values
                    ' wait until it finishes or stops. The new record is appended behind the held
                    ' ones so the order of arrival is kept.
                    SyncLock m_DataQueue
                        If AddingNewValues And bolDataAddedToBuffer = False Then
                            'Store values upon receipt behind the queued records.
                            Dim DataObject() As Object
                            ReDim DataObject(Values.GetLength(0) - 1)
                            Values.CopyTo(DataObject, 0)
                            m_DataQueue.Enqueue(DataObject)
                            bolDataAddedToBuffer = True
                            Dim UpdateQuery() As ClassUpdateQuery
                            ReDim UpdateQuery(UpdateQueryArray.GetLength(0) - 1)
                            UpdateQueryArray.CopyTo(UpdateQuery, 0)
                            m_UpdateQueue.Enqueue(UpdateQuery)
                            If AtLeastOneRecordHasUpdate Then m_AtLeastOnceRecordContainsUpdate = True
                        End If
                        ' Each pass writes one record; the loop ends only when the queue is empty
                        ' or a write fails.
                        Do While m_DataQueue.Count > 0
                            Try
                                'no lock needed because only one reader and entire inserted in one critical region.
                                Dim ValuesO As Object = Nothing
                                ' The head record is only peeked, not removed, so a failed write
                                ' leaves it first in line for the next call. It is dequeued below
                                ' only after code 0 or 2.
                                m_DataQueue.TryPeek(ValuesO)
                                Values = CType(ValuesO, Object())

                                'no lock needed because only one reader and entire inserted in one critical region.
                                Dim UpdateQueryArrayO As Object = Nothing
                                m_UpdateQueue.TryPeek(UpdateQueryArrayO)
                                UpdateQueryArray = CType(UpdateQueryArrayO, ClassUpdateQuery())

                            Catch ex As Exception
                                ' A failure while peeking writes error tag value 10 and stops the
                                ' drain.
                                If m_UseTagValueForErrors And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                    OASWriteTagValues.AddWriteValue(m_TagForErrors, 10)
                                    If OASLogs.m_LogTransactionsDataLog Then
                                        If OASLogs.m_LogTransactionsDataLog_Group = "" Then
                                            OASLogs.LogCustomString(m_Name, "****** Error Tag set to " & 10)
                                        ElseIf OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                            OASLogs.LogCustomString(m_Name, "****** Error Tag set to " & 10)
                                        End If
                                    End If
                                End If
                                If localStoppingRuntime Then
                                    WriteBufferContents()
                                End If
                                Exit Sub 'errors will be handle by the entry to this call
                            End Try
                            If OASLogs.m_LogTransactionsDataLog Then
                                If OASLogs.m_LogTransactionsDataLog_Group = "" Then
                                    OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: WriteDataToFile from buffer.")
                                ElseIf OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                    OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: WriteDataToFile from buffer.")
                                End If
                            End If

                            ' The last argument is the instance flag for any held update, not the
                            ' flag passed with this call, because the record being written may be
                            ' an older one.
                            Dim ReturnCodeAndRowIndex As Integer = WriteDataToFile(Values, m_LastSuccessRowIndexOnFailure, m_LastSuccessRowIndexOnFailure, m_UsePrimaryIndex And m_UseDateAndTimeField, UpdateQueryArray, m_AtLeastOnceRecordContainsUpdate)

                            ' A successful write removes this connection from
                            ' ListOfDConnsBuffering. When the list is then empty, the shared
                            ' buffering state is turned off and completion is logged once.
                            If ReturnCodeAndRowIndex = 0 Or ReturnCodeAndRowIndex = 2 Then
                                SyncLock m_OPCSystemsDatabase.ListOfDConnsBuffering
                                    If m_OPCSystemsDatabase.ListOfDConnsBuffering.ContainsKey(m_Name) Then
                                        m_OPCSystemsDatabase.ListOfDConnsBuffering.Remove(m_Name)
                                    End If
                                End SyncLock
                                If m_OPCSystemsDatabase.DataBufferingIsActive = True AndAlso m_OPCSystemsDatabase.ListOfDConnsBuffering.Count < 1 Then
                                    m_OPCSystemsDatabase.DataBufferingIsActive = False
                                    OASLogs.LogSystemError(0, False, "Data Buffering", "DataLog", "State", 1, "Data Buffering is completed", True, False, "")
                                End If

                                If ReturnCodeAndRowIndex = 2 Then
                                    WriteToCSVFileInBufferDirectory(Values)
                                End If
                                'zero if write was successful at row
                                m_LastSuccessRowIndexOnFailure = -1
                                ' An exception while removing the written record ends the call.
                                Try
                                    'no lock needed because only one reader and entire inserted in one critical region.
                                    'remove processed data
                                    Dim ValuesO As Object = Nothing
                                    m_DataQueue.TryDequeue(ValuesO)
                                    Values = CType(ValuesO, Object())

                                    'no lock needed because only one reader and entire inserted in one critical region.
                                    'remove processed data
                                    Dim UpdateQueryArrayO As Object = Nothing
                                    m_UpdateQueue.TryDequeue(UpdateQueryArrayO)
                                    UpdateQueryArray = CType(UpdateQueryArrayO, ClassUpdateQuery())
                                    ' When the last update array leaves the queue, the update flag
                                    ' is cleared, so later flushes stop writing '_Update'
                                    ' companion files.
                                    If m_UpdateQueue.Count < 1 Then m_AtLeastOnceRecordContainsUpdate = False
                                Catch ex As Exception
                                    If localStoppingRuntime Then
                                        WriteBufferContents()
                                    End If
                                    Exit Sub
                                End Try
                            Else 'can't add to database or not exclusive process
                                'Dispose of the records if the flag for dispose is set instead of buffering to disk,
                                'Or if disk buffering is not active then only write message once per runtime execute
                                If OASStoreAndForward.StoreDataLogBufferToDisk Then
                                    'Do Nothing
                                Else
                                    ' On a failed write the held records stay in memory. With disk
                                    ' buffering on they wait for the next flush. Otherwise the
                                    ' configure warning is logged once, and the queue is cleared
                                    ' in bypass mode or trimmed to MaximumDataLoggingRecords by
                                    ' dropping the oldest records.
                                    If m_DoNotBufferOnError = False Then
                                        If SystemWarningDataBufferToDisk = False Then
                                            OASLogs.LogSystemErrorWithStack(0, True, "Data Buffering", "DataLog", "Warning", 1, "Use Configure-Options-Data Buffering to define Data Buffer To Disk.", False, False, "", New StackFrame(0, True))
                                            SystemWarningDataBufferToDisk = True
                                        End If
                                    End If

                                    '------ New system write back condition -----------------------------
                                    'discard data if exclusive process is set.
                                    If m_DoNotBufferOnError Then
                                        ClearDataAndUpdateQueues()
                                    Else
                                        Do Until m_DataQueue.Count <= MaximumDataLoggingRecords
                                            'no lock needed because only one reader and entire inserted in one critical region.
                                            Dim ValuesO As Object = Nothing
                                            m_DataQueue.TryDequeue(ValuesO)
                                            Values = CType(ValuesO, Object())

                                            'no lock needed because only one reader and entire inserted in one critical region.
                                            Dim UpdateQueryArrayO As Object = Nothing
                                            m_UpdateQueue.TryDequeue(UpdateQueryArrayO)
                                            UpdateQueryArray = CType(UpdateQueryArrayO, ClassUpdateQuery())

                                        Loop
                                    End If
                                End If

                                If localStoppingRuntime Then
                                    WriteBufferContents()
                                End If
                                Exit Sub

                            End If
                        Loop 'Main data queue loop
                    End SyncLock
                Else
                    If OASLogs.m_LogTransactionsDataLog Then
                        If OASLogs.m_LogTransactionsDataLog_Group = "" Then
                            OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: WriteDataToFile.")
                        ElseIf OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                            OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessValues: WriteDataToFile.")
                        End If
                    End If
                    ' With nothing held and no buffer file, the record goes straight to the
                    ' database with the update flag passed in this call.
                    Dim ReturnCodeAndRowIndex As Integer = WriteDataToFile(Values, m_LastSuccessRowIndexOnFailure, m_LastSuccessRowIndexOnFailure, m_UsePrimaryIndex And m_UseDateAndTimeField, UpdateQueryArray, AtLeastOneRecordHasUpdate)

                    'Success or exclusive process failure logged to buffer directory.
                    If ReturnCodeAndRowIndex = 0 Or ReturnCodeAndRowIndex = 2 Then
                        'zero if write was successful at row
                        m_LastSuccessRowIndexOnFailure = -1

                        ' Success clears this connection's buffering entry, and when no connection
                        ' is buffering any more it also clears the shared buffering state, just as
                        ' the drain loop does.
                        SyncLock m_OPCSystemsDatabase.ListOfDConnsBuffering
                            If m_OPCSystemsDatabase.ListOfDConnsBuffering.ContainsKey(m_Name) Then
                                m_OPCSystemsDatabase.ListOfDConnsBuffering.Remove(m_Name)
                            End If
                        End SyncLock
                        If m_OPCSystemsDatabase.DataBufferingIsActive = True AndAlso m_OPCSystemsDatabase.ListOfDConnsBuffering.Count < 1 Then
                            m_OPCSystemsDatabase.DataBufferingIsActive = False
                            OASLogs.LogSystemError(0, False, "Data Buffering", "DataLog", "State", 1, "Data Buffering is completed", True, False, "")
                        End If
                        If ReturnCodeAndRowIndex = 2 Then
                            WriteToCSVFileInBufferDirectory(Values)
                        End If
                        If localStoppingRuntime Then
                            WriteBufferContents()
                        End If
                        Exit Sub

                    Else
                        ' A failed direct write queues the record so that a later call can retry
                        ' it.
                        If AddingNewValues And bolDataAddedToBuffer = False Then
                            SyncLock m_DataQueue
                                'Store values upon receipt in case not open.
                                Dim DataObject() As Object
                                ReDim DataObject(Values.GetLength(0) - 1)
                                Values.CopyTo(DataObject, 0)
                                m_DataQueue.Enqueue(DataObject)
                                bolDataAddedToBuffer = True
                                'Store system name and time it was determined it was out of service and needed data buffering.
                                Dim UpdateQuery() As ClassUpdateQuery
                                ReDim UpdateQuery(UpdateQueryArray.GetLength(0) - 1)
                                UpdateQueryArray.CopyTo(UpdateQuery, 0)
                                m_UpdateQueue.Enqueue(UpdateQuery)
                                If AtLeastOneRecordHasUpdate Then m_AtLeastOnceRecordContainsUpdate = True
                            End SyncLock
                        End If
                        If localStoppingRuntime Then
                            WriteBufferContents()
                        End If
                        Exit Sub

                    End If

                End If 'Check to see if there is data in the buffer
            End If 'Checking buffer to write directly to open databases

            ' Paths that reach the end, such as buffer replay, also hand held records to
            ' WriteBufferContents during shutdown.
            If localStoppingRuntime Then
                WriteBufferContents()
            End If
            ' m_SystemErrorWrite5 is set by the handler below, so the next call that completes
            ' logs the Main OK entry once.
            If m_SystemErrorWrite5 Then
                m_SystemErrorWrite5 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 005", 5, "ClassDBConn: ProcessValues: Main OK", False, False, "")
            End If
        Catch ex As Exception
            ' Any exception not handled above ends the call with the Write - 005 system error and
            ' flags table system errors for clearing. Records queued before the exception stay in
            ' the queues.
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 005", 5, "ClassDBConn: ProcessValues: Main Exception", False, False, "", New StackFrame(0, True))
            m_SystemErrorWrite5 = True
            m_NeedsClearTableSystemErrors = True
            'Once the db is in an error state and buffering, we cannot clear it here, it must be cleared immediately via a sel 1 query to the open db function, so we do not clear the db system errors here.

        End Try
    End Sub

    ' Empties both queues in place. The caller holds the m_DataQueue lock.
    Private Sub ClearDataAndUpdateQueues()
        ' Both queues are cleared together, so no update array is left without its data record.
        m_DataQueue.Clear()
        m_UpdateQueue.Clear()
    End Sub

    ' Puts snapshot records back at the head of both queues, ahead of records queued since.
    Private Sub RestoreQueuedItems(ByVal DataItems() As Object, ByVal UpdateItems() As Object)
        SyncLock m_DataQueue
            ' Records that arrived after the snapshot are copied out first, then both queues are
            ' rebuilt snapshot-first. Example: a snapshot of [A, B] with [C] queued since gives
            ' [A, B, C]. Data and updates are rebuilt in the same order, so pairs stay aligned
            ' when both inputs have matching lengths.
            Dim NewerData() As Object = m_DataQueue.ToArray()
            Dim NewerUpdates() As Object = m_UpdateQueue.ToArray()
            ClearDataAndUpdateQueues()
            For Each Item As Object In DataItems
                m_DataQueue.Enqueue(Item)
            Next
            For Each Item As Object In NewerData
                m_DataQueue.Enqueue(Item)
            Next
            For Each Item As Object In UpdateItems
                m_UpdateQueue.Enqueue(Item)
            Next
            For Each Item As Object In NewerUpdates
                m_UpdateQueue.Enqueue(Item)
            Next
        End SyncLock
    End Sub

End Class
