' Writes one record of data-log values, with its matching array of update queries, to a database
' connection. When the connection is unavailable, the record goes to an in-memory queue and from
' there to buffer files on disk. m_DataQueue and m_UpdateQueue are enqueued, dequeued and cleared
' in pairs under the m_DataQueue lock, so the Nth record stays paired with the Nth update array.
' Each call first decides whether the new record must be queued, then checks that the connection
' is still registered in DatabaseConnectionsHastable_45. It then either spills the queue to a .dlb
' file or writes in order: the oldest buffer file first, then the queued records, and the new
' record directly only when both are empty. Flags such as m_SystemErrorBuffer2 pair each error log
' with one recovery log, and ModuleOPCSystems_45 tracks which databases are still buffering.
Option Explicit On
Option Strict Off

Imports System.Security
Imports System.Security.Permissions
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml.Serialization
Imports System.Diagnostics
Partial Class ClassDBConn_45
    Inherits ClassEnumerations_45
    ''' <summary>
    ''' AddingNewValues True submits one record; False is a retry pass that only drains the queue
    ''' and buffer files. Values holds one record's field values and UpdateQueryArray its update
    ''' queries, and both are copied into new arrays before queuing. The confirmation and error tag
    ''' settings are kept in fields for later passes. With localStoppingRuntime set,
    ''' WriteBufferContents runs before most exits on shutdown.
    ''' </summary>
    Private Sub ProcessValues(ByVal AddingNewValues As Boolean, ByVal Values As Object(), ByVal ImmediateWrite As Boolean, ByVal UseTagValueForConfirmation As Boolean, _
        ByVal TagForConfirmation As String, ByVal UseTagValueForErrors As Boolean, ByVal TagForErrors As String, ByVal UpdateQueryArray() As ClassUpdateQuery_45, _
        ByVal AtLeastOneRecordHasUpdate As Boolean, ByVal ConfirmWithSuccessWhenWrittenToBuffer As Boolean, ByVal localStoppingRuntime As Boolean)
        ' Set once the new record has been copied into m_DataQueue. Every later enqueue point
        ' checks it, so one call never queues the same values twice even when several fallback
        ' paths are taken.
        Dim AddedNewEntryToBuffer As Boolean
        ' Path of the oldest buffer file for this database, or an empty string when no file is
        ' waiting. A non-empty value forces that file to be replayed before anything else is
        ' written.
        Dim FileListName As String

        ' Exits below use Exit Try or Return, so the final Catch is where any unexpected exception
        ' is logged as Write - 005.
        Try
            'Exit if closing
            If Me.FlagForClosing = True Then
                Exit Try
            End If

            AddedNewEntryToBuffer = False

            ' With AddingNewValues False this is a retry pass; Values and UpdateQueryArray are
            ' then reused as scratch variables further down.
            If AddingNewValues = True Then
                If OASLogs.m_LogTransactionsDataLog = True Then
                    ' An empty log group means transaction logging covers every database;
                    ' otherwise only the database whose name matches is logged. The same filter
                    ' wraps each LogCustomString call in this method.
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                        OASLogs.LogCustomString(m_DBName, "ClassDBConn:ProcessValues: Adding New Values", Nothing)
                    End If
                End If

                'We are adding new value, not processing this queue again
                If Values Is Nothing Then Exit Try
                ' An empty record array leaves without queuing or writing anything.
                If Values.GetLength(0) < 1 Then Exit Try
                ' These settings are stored in fields so that retry passes, which bring no
                ' settings of their own, report success and errors with the values from the last
                ' added record.
                m_UseTagValueForConfirmation = UseTagValueForConfirmation
                m_TagForConfirmation = TagForConfirmation
                m_UseTagValueForErrors = UseTagValueForErrors
                m_TagForErrors = TagForErrors
                m_ConfirmWithSuccessWhenWrittenToBuffer = ConfirmWithSuccessWhenWrittenToBuffer

                'Add this entry to the data buffer queue
                SyncLock (m_DataQueue)
                    ' When older records are already waiting, the new one goes to the tail so it
                    ' is written after them. When the queue is empty it is held back here and may
                    ' be written directly further down.
                    If m_DataQueue.Count > 0 Then
                        'Queue up the values for later writing
                        If OASLogs.m_LogTransactionsDataLog = True Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                                OASLogs.LogCustomString(m_DBName, "ClassDBConn:ProcessValues: m_DataQueue.Count > 0", Nothing)
                            End If
                        End If

                        'We have entries in queue, add this one to queue also
                        Dim tmpValues(Values.GetLength(0) - 1) As Object
                        Values.CopyTo(tmpValues, 0)

                        m_DataQueue.Enqueue(DirectCast(tmpValues, Object()))
                        AddedNewEntryToBuffer = True

                        ' UpdateQueryArray must not be Nothing when values are added: GetLength
                        ' would throw, and the outer Catch would log Write - 005 before the record
                        ' is queued.
                        Dim tmpUpdateValues(UpdateQueryArray.GetLength(0) - 1) As ClassUpdateQuery_45
                        UpdateQueryArray.CopyTo(tmpUpdateValues, 0)

                        ' Enqueued right after the data record, so position N in m_UpdateQueue
                        ' belongs to position N in m_DataQueue.
                        m_UpdateQueue.Enqueue(DirectCast(tmpUpdateValues, ClassUpdateQuery_45()))

                        If AtLeastOneRecordHasUpdate = True Then
                            ' Turned on whenever a queued record carries updates, and cleared only
                            ' when the drain loop empties m_UpdateQueue. It decides whether an
                            ' _Update file is written beside a spilled buffer file, and it is
                            ' passed to WriteDataToFile for queued records.
                            m_AtLeastOnceRecordContainsUpdate = True
                        End If

                    End If
                End SyncLock

            End If

            'Check if delete is pending, do not write data in this case
            If ModuleOPCSystems_45.DatabaseDeletePendingName_45 = m_DBName Then

                If OASLogs.m_LogTransactionsDataLog = True Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                        OASLogs.LogCustomString(m_DBName, "ClassDBConn:ProcessValues: Cannot write to table as delete is pending", Nothing)
                    End If
                End If

                If AddingNewValues = True And AddedNewEntryToBuffer = False Then
                    'Queue up the values for later writing
                    SyncLock (m_DataQueue)

                        Dim tmpValues(Values.GetLength(0) - 1) As Object
                        Values.CopyTo(tmpValues, 0)

                        ' Queued even while the delete is pending, so the record keeps its place
                        ' behind older ones.
                        m_DataQueue.Enqueue(DirectCast(tmpValues, Object()))
                        AddedNewEntryToBuffer = True

                        Dim tmpUpdateValues(UpdateQueryArray.GetLength(0) - 1) As ClassUpdateQuery_45
                        UpdateQueryArray.CopyTo(tmpUpdateValues, 0)

                        m_UpdateQueue.Enqueue(DirectCast(tmpUpdateValues, ClassUpdateQuery_45()))

                        If AtLeastOneRecordHasUpdate = True Then
                            m_AtLeastOnceRecordContainsUpdate = True
                        End If

                    End SyncLock
                End If

                'Write to disk if it is stopping the runtime
                If localStoppingRuntime = True Then
                    ' When the runtime is stopping, WriteBufferContents runs before this exit; the
                    ' same call precedes most later exits so the queue is handled on shutdown.
                    WriteBufferContents()
                End If
                Exit Try
            End If

            ' Reset on every call; it stays empty unless disk buffering is on and a buffer file
            ' for this database is found.
            FileListName = ""

            'If buffer is disabled, then delete buffer related files
            If m_DoNotBufferOnError = True Then
                ' The name list is refilled only when it is empty, so names found on an earlier
                ' call are reused without another lookup.
                If BufferredFileNames.Count <= 0 Then
                    Call GetAllBufferedFileNames(m_DBName)
                End If
                If BufferredFileNames.Count > 0 Then
                    'Clear buffer file list and buffer files as we have clear data and no buffer is allowed
                    For Each Filename As String In BufferredFileNames
                        Try
                            System.IO.File.Delete(Filename)
                        Catch ex As Exception

                        End Try
                    Next
                    BufferredFileNames.Clear()
                End If
            End If

            ' Only the first name in BufferredFileNames is handled per call;
            ' GetAllBufferedFileNames refills the list for this database when it runs empty.
            If OASStoreAndForward.StoreDataLogBufferToDisk = True And m_DoNotBufferOnError = False Then
                If BufferredFileNames.Count > 0 Then
                    FileListName = BufferredFileNames.Item(0)
                Else
                    Call GetAllBufferedFileNames(m_DBName)
                    If BufferredFileNames.Count > 0 Then
                        FileListName = BufferredFileNames.Item(0)
                    End If
                End If

                ' ProcesingBufferFiles reports whether a replay is pending. When none is,
                ' m_LastCheckBufferToWriteDirectlyTime is stamped with the current UTC time.
                If FileListName <> "" Then
                    ProcesingBufferFiles = True
                Else
                    ProcesingBufferFiles = False
                    m_LastCheckBufferToWriteDirectlyTime = DateTime.UtcNow
                End If
            Else
                ProcesingBufferFiles = False
                m_LastCheckBufferToWriteDirectlyTime = DateTime.UtcNow
            End If

            ' A retry pass outside shutdown has nothing to do when the memory queue is empty and
            ' no buffer file is waiting. In that case it leaves before touching the connection.
            If AddingNewValues = False And localStoppingRuntime = False Then
                'Exit this routine if this is not adding new values routine and there is no data in the queue and no buffer file exists on disk
                Dim StoreAndForwardEmpty As Boolean = False

                If m_DataQueue.Count < 1 Then
                    StoreAndForwardEmpty = True
                End If

                If StoreAndForwardEmpty = True Then
                    If OASStoreAndForward.StoreDataLogBufferToDisk Then
                        If FileListName <> "" Then
                            StoreAndForwardEmpty = False
                        End If
                    End If
                End If

                If StoreAndForwardEmpty = True Then
                    Exit Try
                End If

            End If

            ' An Open state is checked against the shared connection table. If the entry is gone,
            ' or its DBConnNames no longer lists this instance's GUID, the state switches to
            ' ErrorWritingValues so the buffering branch below takes over.
            If m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Open Then
                SyncLock ModuleOPCSystems_45.DatabaseConnectionsHastable_45
                    If ModuleOPCSystems_45.DatabaseConnectionsHastable_45.ContainsKey(Me.m_DBConnectionNumber) Then

                        ' localNoSQLDatabaseConnection is the field whose State is tested further
                        ' down; it is refreshed here from the shared table.
                        localNoSQLDatabaseConnection = DirectCast(ModuleOPCSystems_45.DatabaseConnectionsHastable_45.Item(Me.m_DBConnectionNumber), ClassNoSQLDatabaseConnection_45)
                        If localNoSQLDatabaseConnection.DBConnNames.ContainsKey(m_InstanceGUID) = False Then
                            m_ConnectionState = ConnectionStateTypes_45.ErrorWritingValues
                            m_LastCompleteState = ConnectionStateTypes_45.ErrorWritingValues
                            ' m_LastTimeOpenedDBWithError is stamped each time this method
                            ' switches the state to ErrorWritingValues.
                            m_LastTimeOpenedDBWithError = DateTime.UtcNow
                        End If
                    Else

                        m_ConnectionState = ConnectionStateTypes_45.ErrorWritingValues
                        m_LastCompleteState = ConnectionStateTypes_45.ErrorWritingValues
                        m_LastTimeOpenedDBWithError = DateTime.UtcNow
                    End If
                End SyncLock
            End If

            ' Two reasons lead into the buffering branch: the connection is not open, or a buffer
            ' file must be replayed first.
            If m_ConnectionState <> ConnectionStateTypes_45.Open Or FileListName <> "" Then
                'Connection is not open queue up the values for later writing
                If OASLogs.m_LogTransactionsDataLog = True Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                        If m_ConnectionState <> ConnectionStateTypes_45.Open Then
                            OASLogs.LogCustomString(m_DBName, "ClassDBConn:ProcessValues: Connection is not open ConnectionState: " & m_ConnectionState.ToString(), Nothing)
                        End If
                        If FileListName <> "" Then
                            OASLogs.LogCustomString(m_DBName, "ClassDBConn:ProcessValues: Data Buffer Has Records to Process", Nothing)
                        End If
                    End If
                End If

                ' The new record is queued so it is never written ahead of an older buffer file or
                ' while the connection is down.
                If AddingNewValues = True And AddedNewEntryToBuffer = False Then
                    'Queue up the values for later writing
                    SyncLock (m_DataQueue)

                        Dim tmpValues(Values.GetLength(0) - 1) As Object
                        Values.CopyTo(tmpValues, 0)

                        m_DataQueue.Enqueue(DirectCast(tmpValues, Object()))
                        AddedNewEntryToBuffer = True

                        Dim tmpUpdateValues(UpdateQueryArray.GetLength(0) - 1) As ClassUpdateQuery_45
                        UpdateQueryArray.CopyTo(tmpUpdateValues, 0)

                        m_UpdateQueue.Enqueue(DirectCast(tmpUpdateValues, ClassUpdateQuery_45()))

                        If AtLeastOneRecordHasUpdate = True Then
                            m_AtLeastOnceRecordContainsUpdate = True
                        End If

                    End SyncLock
                End If

                'Clear the data logging queue if do not write on error has been enabled
                'Check if the connection error type is configuration related, if yes then clear the buffer and do not process it. Buffering is not activated in this case
                If m_LastCompleteState = ConnectionStateTypes_45.ErrorCreatingDB Or _
                    m_LastCompleteState = ConnectionStateTypes_45.ErrorCreatingFields Or _
                    m_LastCompleteState = ConnectionStateTypes_45.ErrorCreatingStoredProcedure Or _
                    m_LastCompleteState = ConnectionStateTypes_45.ErrorCreatingTable Or _
                    m_LastCompleteState = ConnectionStateTypes_45.ErrorOpeningDB Or _
                    m_LastCompleteState = ConnectionStateTypes_45.ErrorWritingValues Or _
                    FileListName <> "" Then

                    'Check if memory buffer should be cleared
                    If m_DoNotBufferOnError = True Then
                        SyncLock (m_DataQueue)
                            m_DataQueue.Clear()
                            m_UpdateQueue.Clear()
                        End SyncLock

                    End If

                    ' Disk buffering moves the whole queue into one file. Both arrays start empty,
                    ' so the file write below is skipped when the time gate holds the queue back.
                    If OASStoreAndForward.StoreDataLogBufferToDisk = True And m_DoNotBufferOnError = False Then
                        Dim gdatableuffer() As Object
                        Dim gdatablueUpdatefer() As Object

                        gdatableuffer = New Object() {}
                        gdatablueUpdatefer = New Object() {}

                        SyncLock (m_DataQueue)

                            'M_ProcessValuesLastWriteTime is set when store and forward data is written to the file. This is the write to disk variable
                            'Note that DataQueue Count (thread) can be changed after file has been read from the disk
                            If m_DataQueue.Count > 0 Then
                                ' The queue is spilled at most once per 60 seconds. It is also
                                ' spilled when the last write time lies more than 60 seconds in
                                ' the future after a clock change. Example: last spill at
                                ' 12:00:00; at 12:00:30 neither test is true and the records stay
                                ' queued; at 12:01:05, 12:00:00 plus 60 s is earlier than now, so
                                ' the spill happens.
                                If DateTime.Compare(m_ProcessValuesLastWriteTime.AddSeconds(-60), DateTime.UtcNow) > 0 Or DateTime.Compare(m_ProcessValuesLastWriteTime.AddSeconds(60), DateTime.UtcNow) < 0 Then

                                    'Do not write files too often
                                    'Store queued data and clear queued data
                                    ProcesingBufferFiles = True
                                    m_LastCheckBufferToWriteDirectlyTime = DateTime.UtcNow
                                    m_ProcessValuesLastWriteTime = DateTime.UtcNow
                                    ' Copy and Clear run under one lock. Any enqueue from another
                                    ' thread also takes this lock, so a concurrent record lands
                                    ' either in this batch or in the emptied queue, never in both.
                                    ReDim gdatableuffer(m_DataQueue.Count - 1)
                                    m_DataQueue.CopyTo(gdatableuffer, 0)
                                    m_DataQueue.Clear()

                                    ReDim gdatablueUpdatefer(m_UpdateQueue.Count - 1)
                                    m_UpdateQueue.CopyTo(gdatablueUpdatefer, 0)
                                    m_UpdateQueue.Clear()
                                End If

                            End If

                        End SyncLock

                        If gdatableuffer.GetLength(0) > 0 Then

                            ' The name carries the UTC time to the second as 14 digits
                            ' (yyyyMMddHHmmss) between DataLog_<name>_DataLog and .dlb. The update
                            ' queries go to the same name with _Update appended.
                            Dim FileNameForStoreForward As String = "DataLog_" & m_DBName & "_DataLog" & Date.UtcNow.ToString("yyyyMMddHHmmss") & ".dlb"
                            Try
                                Dim CurrentTime As Date

                                ' TimeStampIsUTC picks UTC or local time for the shared buffer
                                ' start and last-buffer times; the file name above always uses
                                ' UTC.
                                If TimeStampIsUTC Then
                                    CurrentTime = Date.UtcNow
                                Else
                                    CurrentTime = Date.Now
                                End If

                                ' SystemWarningDataBufferToDisk_45 is set when disk buffering is
                                ' found unconfigured. Seeing it set here means buffering has since
                                ' been enabled, so one notice is logged and the flag is cleared.
                                If SystemWarningDataBufferToDisk_45 = True Then
                                    OASLogs.LogSystemError(0, False, "Data Buffering", "DataLog", "Warning", 1, "Data Buffering To Disk is now enabled", False, False, "")
                                    SystemWarningDataBufferToDisk_45 = False
                                End If

                                ' DataBufferingIsActive_45 and InitialBufferTime_45 are
                                ' module-level. Only the first spill or replay while the flag is
                                ' off sets the start time, while every one updates
                                ' LastBufferTime_45 and adds this database to
                                ' ListOfDConnsBuffering_45.
                                If DataBufferingIsActive_45 = False Then
                                    OASLogs.LogSystemErrorWithStack(0, True, "Data Buffering", "DataLog", "State", 1, "Data Buffering is started", False, False, "", New StackFrame(0, True))
                                    ModuleOPCSystems_45.InitialBufferTime_45 = CurrentTime
                                    ModuleOPCSystems_45.DataBufferingIsActive_45 = True
                                End If

                                ModuleOPCSystems_45.LastBufferTime_45 = CurrentTime
                                SyncLock ModuleOPCSystems_45.ListOfDConnsBuffering_45
                                    If ModuleOPCSystems_45.ListOfDConnsBuffering_45.ContainsKey(m_DBName) = False Then
                                        ModuleOPCSystems_45.ListOfDConnsBuffering_45.Add(m_DBName, True)
                                    End If
                                End SyncLock

                                ' The path is joined to the file name by plain concatenation, so
                                ' StoreDataLogBufferPathToUse has to end with a directory
                                ' separator.
                                Dim localFilePath As String = OASStoreAndForward.StoreDataLogBufferPathToUse

                                System.IO.File.WriteAllBytes(localFilePath & FileNameForStoreForward, ClassByteConvert.ToByte(gdatableuffer))
                                ' The _Update file is written only when some queued record carried
                                ' update queries. On replay, a missing _Update file means the
                                ' records are written without updates.
                                If m_AtLeastOnceRecordContainsUpdate = True Then
                                    System.IO.File.WriteAllBytes(localFilePath & FileNameForStoreForward & "_Update", ClassByteConvert.ToByte(gdatablueUpdatefer))
                                End If

                                ' m_SystemErrorBuffer2 is raised by the Catch below; the next
                                ' successful spill clears it and logs one recovery message.
                                If m_SystemErrorBuffer2 = True Then
                                    m_SystemErrorBuffer2 = False
                                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "Buffer - 002", 2, "ClassDBConn: ProcessValues: StoreDataQueueToDisk for filename: " & FileNameForStoreForward & " OK:", False, False, "")
                                End If
                                m_CheckBufferedState = True
                            Catch ex As Exception
                                ' The batch goes back into the queues so a later call writes it again.
                                RequeueBatch(gdatableuffer, gdatablueUpdatefer)
                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Buffer - 002", 2, "ClassDBConn: ProcessValues: StoreDataQueueToDisk for filename: " & FileNameForStoreForward & " Exception", False, False, "", New StackFrame(0, True))
                                ' Raising m_SystemErrorBuffer2 arms the recovery message above.
                                ' m_NeedsClearTableSystemErrors makes a later successful write
                                ' call ClearSystemErrorsForTable.
                                m_SystemErrorBuffer2 = True
                                m_NeedsClearTableSystemErrors = True
                            End Try
                        End If
                    ElseIf OASStoreAndForward.StoreDataLogBufferToDisk = False Then
                        If m_DoNotBufferOnError = False Then
                            ' The configuration warning is logged once, then suppressed by
                            ' SystemWarningDataBufferToDisk_45 until disk buffering is enabled.
                            If SystemWarningDataBufferToDisk_45 = False Then
                                OASLogs.LogSystemErrorWithStack(0, True, "Data Buffering", "DataLog", "Warning", 1, "Use Configure-Options-Data Buffering to define Data Buffer To Disk.", False, False, "", New StackFrame(0, True))
                                SystemWarningDataBufferToDisk_45 = True
                            End If
                        End If

                        SyncLock (m_DataQueue)
                            If m_DoNotBufferOnError = True Then
                                m_DataQueue.Clear()
                                m_UpdateQueue.Clear()
                            Else
                                Dim LRecordset() As Object
                                Dim LUpdateRecordset() As ClassUpdateQuery_45
                                ' The oldest records are dropped in pairs from both queues.
                                ' Example: with MaximumDataLoggingRecords at 1000 and 1003 queued,
                                ' three records and their update arrays are discarded, leaving the
                                ' newest 1000.
                                While m_DataQueue.Count > MaximumDataLoggingRecords
                                    LRecordset = DirectCast(m_DataQueue.Dequeue(), Object())
                                    LUpdateRecordset = DirectCast(m_UpdateQueue.Dequeue(), ClassUpdateQuery_45())
                                End While
                            End If
                        End SyncLock
                    End If
                End If

                ' With an open connection and a pending buffer file, execution continues to the
                ' replay below. A connection that is not open ends the call here.
                If m_ConnectionState <> ConnectionStateTypes_45.Open Then
                    If localStoppingRuntime Then
                        WriteBufferContents()
                    End If
                    Exit Try

                End If
            End If

            ' Even with an Open state, the shared connection object itself must be open. If it is
            ' not, the error tag receives 9 (unless m_ConfirmWithSuccessWhenWrittenToBuffer is
            ' set), the state becomes ErrorWritingValues and a system alarm is queued.
            If Not localNoSQLDatabaseConnection.State.Equals(ConnectionStateTypes_45.Open) Then
                If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                    Call OASWriteTagValues.AddWriteValue(m_TagForErrors, 9)
                    If OASLogs.m_LogTransactionsDataLog = True Then
                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                            OASLogs.LogCustomString(m_DBName, "****** Error Tag set to 9", Nothing)
                        End If
                    End If
                End If

                ' Write - 004 is logged on every call that finds the connection object not open;
                ' m_SystemErrorWrite4 arms the one-time recovery message below.
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 004", 4, "ClassDBConn: ProcessValues: Error writing values: Command object is null", False, False, "", New StackFrame(0, True))
                m_SystemErrorWrite4 = True
                m_NeedsClearTableSystemErrors = True
                m_ConnectionState = ConnectionStateTypes_45.ErrorWritingValues
                m_LastCompleteState = ConnectionStateTypes_45.ErrorWritingValues
                m_LastTimeOpenedDBWithError = DateTime.UtcNow

                ' The entry is removed from the shared table. The check near the top of the next
                ' call then finds no key and keeps the state at ErrorWritingValues instead of
                ' using this connection object again.
                SyncLock ModuleOPCSystems_45.DatabaseConnectionsHastable_45
                    If ModuleOPCSystems_45.DatabaseConnectionsHastable_45.ContainsKey(Me.m_DBConnectionNumber) Then
                        localNoSQLDatabaseConnection = DirectCast(ModuleOPCSystems_45.DatabaseConnectionsHastable_45.Item(Me.m_DBConnectionNumber), ClassNoSQLDatabaseConnection_45)
                        ModuleOPCSystems_45.DatabaseConnectionsHastable_45.Remove(Me.m_DBConnectionNumber)
                    End If
                End SyncLock

                ' The alarm is named after the database plus _DataLogDB and stamped in UTC or
                ' local time according to TimeStampIsUTC; m_LastAlarmState records that it was
                ' raised.
                Dim AlarmToProcess As ClassAlarmToProcess
                If TimeStampIsUTC Then
                    AlarmToProcess = New ClassAlarmToProcess(m_DBName & "_DataLogDB", "System", "DataLog", 0, m_DBName & " DB Logging Error Writing Values", True, 0, DateTime.UtcNow, 0, False, False)
                Else
                    AlarmToProcess = New ClassAlarmToProcess(m_DBName & "_DataLogDB", "System", "DataLog", 0, m_DBName & " DB Logging Error Writing Values", True, 0, DateTime.Now, 0, False, False)
                End If

                SyncLock OASAlarms.AlarmsToProcessQueue
                    OASAlarms.AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                End SyncLock
                m_LastAlarmState = True
            ElseIf m_SystemErrorWrite4 = True Then
                m_SystemErrorWrite4 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 004", 4, "ClassDBConn: ProcessValues: Writing values: Command object is OK", False, False, "")
            End If

            ' The state can still be non-open here after the checks above switched it, so the
            ' record is queued and the call ends without writing.
            If m_ConnectionState <> ConnectionStateTypes_45.Open Then
                If AddingNewValues = True And AddedNewEntryToBuffer = False Then
                    'Queue up the values for later writing
                    SyncLock (m_DataQueue)

                        Dim tmpValues(Values.GetLength(0) - 1) As Object
                        Values.CopyTo(tmpValues, 0)

                        m_DataQueue.Enqueue(DirectCast(tmpValues, Object()))
                        AddedNewEntryToBuffer = True

                        Dim tmpUpdateValues(UpdateQueryArray.GetLength(0) - 1) As ClassUpdateQuery_45
                        UpdateQueryArray.CopyTo(tmpUpdateValues, 0)

                        m_UpdateQueue.Enqueue(DirectCast(tmpUpdateValues, ClassUpdateQuery_45()))

                        If AtLeastOneRecordHasUpdate = True Then
                            m_AtLeastOnceRecordContainsUpdate = True
                        End If

                    End SyncLock
                End If

                If OASLogs.m_LogTransactionsDataLog = True Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                        OASLogs.LogCustomString(m_DBName, "ClassDBConn:ProcessValues The connection is not open", Nothing)
                    End If
                End If

                'Write to disk if it is stopping the runtime
                If localStoppingRuntime = True Then
                    WriteBufferContents()
                End If
                Exit Try
            End If

            Dim Records() As Object
            Dim UpdateRecords() As Object
            Records = Nothing
            UpdateRecords = Nothing

            ' FileListName is looked up again. When BufferredFileNames is empty,
            ' GetAllBufferedFileNames refills it for this database before the first name is taken.
            If OASStoreAndForward.StoreDataLogBufferToDisk Then
                'Check if buffer file exists, read from file
                If BufferredFileNames.Count > 0 Then
                    FileListName = BufferredFileNames.Item(0)
                Else
                    Call GetAllBufferedFileNames(m_DBName)
                    If BufferredFileNames.Count > 0 Then
                        FileListName = BufferredFileNames.Item(0)
                    End If
                End If
            End If

            ' A waiting buffer file takes priority: only that file is replayed in this call, and
            ' the new record waits in the queue, so data is written oldest first.
            If FileListName <> "" Then
                ProcesingBufferFiles = True

                Dim CurrentTime As Date

                If TimeStampIsUTC Then
                    CurrentTime = Date.UtcNow
                Else
                    CurrentTime = Date.Now
                End If

                If DataBufferingIsActive_45 = False Then
                    OASLogs.LogSystemErrorWithStack(0, True, "Data Buffering", "DataLog", "State", 1, "Data Buffering is started", False, False, "", New StackFrame(0, True))
                    ModuleOPCSystems_45.InitialBufferTime_45 = CurrentTime
                    ModuleOPCSystems_45.DataBufferingIsActive_45 = True
                End If

                If SystemWarningDataBufferToDisk_45 = True Then
                    OASLogs.LogSystemError(0, False, "Data Buffering", "DataLog", "Warning", 1, "Data Buffering To Disk is now enabled", False, False, "")
                    SystemWarningDataBufferToDisk_45 = False
                End If

                ' Replaying keeps this database in ListOfDConnsBuffering_45. It is removed only
                ' after a record is written from the memory queue or directly.
                ModuleOPCSystems_45.LastBufferTime_45 = CurrentTime
                SyncLock ModuleOPCSystems_45.ListOfDConnsBuffering_45
                    If ModuleOPCSystems_45.ListOfDConnsBuffering_45.ContainsKey(m_DBName) = False Then
                        ModuleOPCSystems_45.ListOfDConnsBuffering_45.Add(m_DBName, True)
                    End If
                End SyncLock

                If OASLogs.m_LogTransactionsDataLog = True Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                        OASLogs.LogCustomString(m_DBName, "ClassDBConn:ProcessValues: Logging group is disk buffering.", Nothing)
                    End If
                End If

                'Check if this is new adding new value routine and if the Buffer file is created
                If AddingNewValues = True And AddedNewEntryToBuffer = False Then
                    'Queue up the values for later writing
                    SyncLock (m_DataQueue)

                        Dim tmpValues(Values.GetLength(0) - 1) As Object
                        Values.CopyTo(tmpValues, 0)

                        m_DataQueue.Enqueue(DirectCast(tmpValues, Object()))
                        AddedNewEntryToBuffer = True

                        Dim tmpUpdateValues(UpdateQueryArray.GetLength(0) - 1) As ClassUpdateQuery_45
                        UpdateQueryArray.CopyTo(tmpUpdateValues, 0)

                        m_UpdateQueue.Enqueue(DirectCast(tmpUpdateValues, ClassUpdateQuery_45()))

                        If AtLeastOneRecordHasUpdate = True Then
                            m_AtLeastOnceRecordContainsUpdate = True
                        End If

                    End SyncLock
                End If

                ' Declared outside the Try so the rewrite of unwritten records below uses the same
                ' _Update file name.
                Dim CheckFileUpdateName As String = ""
                Try
                    ' The file holds an array of records, each itself an Object array of values.
                    ' Any read or conversion error leaves Records Nothing, and the file is then
                    ' discarded below.
                    Records = DirectCast(ClassByteConvert.FromByte(System.IO.File.ReadAllBytes(FileListName)), Object())

                    CheckFileUpdateName = FileListName & "_Update"
                    ' An empty result from CheckForFileName is treated as no update file for this
                    ' buffer file.
                    CheckFileUpdateName = CheckForFileName(CheckFileUpdateName)

                    If CheckFileUpdateName <> "" Then
                        UpdateRecords = DirectCast(ClassByteConvert.FromByte(System.IO.File.ReadAllBytes(CheckFileUpdateName)), Object())
                    Else
                        UpdateRecords = Nothing
                    End If

                    If UpdateRecords Is Nothing Then
                        ' The parameter is reused as a per-file flag: records from a file without
                        ' an _Update companion are written with no update queries.
                        AtLeastOneRecordHasUpdate = False
                    Else
                        AtLeastOneRecordHasUpdate = True
                    End If

                Catch ex As Exception

                    Records = Nothing

                End Try

                ' DeleteFile turns on at the first record written successfully. PendingRecords and
                ' PendingUpdateRecords collect the records to keep, in file order and
                ' index-aligned with each other.
                Dim DeleteFile As Boolean = False
                Dim PendingRecords As New List(Of Object)
                Dim PendingUpdateRecords As New List(Of Object)

                If Not Records Is Nothing Then

                    If Records.GetLength(0) > 0 Then

                        For i As Integer = 0 To Records.GetLength(0) - 1
                            ' Records are replayed in file order, and the i-th update array
                            ' belongs to the i-th record.
                            Values = DirectCast(Records(i), Object())

                            If AtLeastOneRecordHasUpdate = True Then
                                UpdateQueryArray = DirectCast(UpdateRecords(i), ClassUpdateQuery_45())
                            Else
                                UpdateQueryArray = Nothing
                            End If

                            ' A return of 0 or 2 counts as written, and 2 also copies the
                            ' values to a CSV file in the buffer directory. A return of 3
                            ' stops the replay of this file, and any other value moves on to
                            ' the next record. The file is deleted after the loop if at least
                            ' one record returned 0 or 2 and none is left unwritten; unwritten
                            ' records are written back to it. If none did, it stays first in
                            ' the list and is replayed on the next call.
                            Dim WriteReturn As Integer = WriteDataToFile(Values, m_LastSuccessRowIndexOnFailure, m_LastSuccessRowIndexOnFailure, m_UsePrimaryIndex And m_UseDateAndTimeField, UpdateQueryArray, AtLeastOneRecordHasUpdate)
                            If WriteReturn <> 0 And WriteReturn <> 2 Then
                                ' Example: in a file of 5 records, records 0 and 1 return 0,
                                ' record 2 returns 1 and record 3 returns 3. Record 2 is kept,
                                ' then records 3 and 4 are kept and the loop ends, so the file is
                                ' rewritten with records 2, 3 and 4.
                                Dim LastPendingIndex As Integer = i
                                If WriteReturn = 3 Then LastPendingIndex = Records.GetLength(0) - 1
                                For PendingIndex As Integer = i To LastPendingIndex
                                    PendingRecords.Add(Records(PendingIndex))
                                    If AtLeastOneRecordHasUpdate = True Then PendingUpdateRecords.Add(UpdateRecords(PendingIndex))
                                Next
                            End If

                            If WriteReturn = 0 Or WriteReturn = 2 Then
                                ' A success resets m_LastSuccessRowIndexOnFailure to -1 and clears
                                ' any database or table errors that earlier failures left flagged.
                                m_LastSuccessRowIndexOnFailure = -1

                                DeleteFile = True

                                If m_NeedsClearDBSystemErrors Then
                                    Call ClearSystemErrorsForOpen(False)
                                End If

                                If m_NeedsClearTableSystemErrors Then
                                    Call ClearSystemErrorsForTable(False)
                                End If

                                If WriteReturn = 2 Then
                                    WriteToCSVFileInBufferDirectory(Values)
                                End If
                            End If
                            If WriteReturn = 3 Then
                                Exit For
                            End If
                        Next
                    Else
                        ' A file with an empty record array counts as fully written and is
                        ' deleted.
                        m_LastSuccessRowIndexOnFailure = -1
                        DeleteFile = True
                    End If
                Else
                    'Clear the directory if file name does not contain records
                    Try
                        ' RemoveAt(0) drops this file from the front of the list even if the
                        ' delete then fails; an exception from either step is ignored.
                        BufferredFileNames.RemoveAt(0)
                    Catch ex As Exception

                    End Try
                    Try
                        System.IO.File.Delete(FileListName)
                    Catch ex As Exception

                    End Try
                End If

                ' Records that were not written are kept in the buffer file for a later call.
                If DeleteFile = True And PendingRecords.Count > 0 Then
                    Try
                        ' The data file and the _Update file are rewritten from the same pending
                        ' indices so their entries stay paired. Clearing DeleteFile keeps the file
                        ' first in the list for the next call.
                        System.IO.File.WriteAllBytes(FileListName, ClassByteConvert.ToByte(PendingRecords.ToArray()))
                        If AtLeastOneRecordHasUpdate = True Then System.IO.File.WriteAllBytes(CheckFileUpdateName, ClassByteConvert.ToByte(PendingUpdateRecords.ToArray()))
                    Catch ex As Exception

                    End Try
                    DeleteFile = False
                End If

                ' The file is dropped only when no record is pending. RemoveAt(0) relies on this
                ' file still being first in BufferredFileNames.
                If DeleteFile = True Then
                    Try
                        BufferredFileNames.RemoveAt(0)
                    Catch ex As Exception

                    End Try
                    Try
                        System.IO.File.Delete(FileListName)
                    Catch ex As Exception

                    End Try
                End If

            Else

                'Not Processing Buffer file
                ProcesingBufferFiles = False
                m_LastCheckBufferToWriteDirectlyTime = DateTime.UtcNow

                ' If the queue had records when the call started, the new record was added to its
                ' tail there, so this drain writes it in order after the older ones.
                If m_DataQueue.Count > 0 Then

                    If OASLogs.m_LogTransactionsDataLog = True Then
                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                            OASLogs.LogCustomString(m_DBName, "ClassDBConn:ProcessValues: m_DataQueue.Count > 0", Nothing)
                        End If
                    End If

                    'Write the queued data in order
                    SyncLock (m_DataQueue)

                        ' The whole drain runs under the queue lock, so threads adding values wait
                        ' until it ends. Each record is read with Peek and dequeued only after a
                        ' successful write, so a failure leaves it at the head for the next pass.
                        While m_DataQueue.Count > 0

                            Try
                                Values = DirectCast(m_DataQueue.Peek(), Object())

                                UpdateQueryArray = DirectCast(m_UpdateQueue.Peek(), ClassUpdateQuery_45())
                            Catch ex As Exception
                                ' A failed Peek sets the error tag to 10, under the same
                                ' conditions as the 9 above, and leaves the method. Return inside
                                ' SyncLock still releases the lock.
                                If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                    Call OASWriteTagValues.AddWriteValue(m_TagForErrors, 10)
                                    If OASLogs.m_LogTransactionsDataLog = True Then
                                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                                            OASLogs.LogCustomString(m_DBName, "****** Error Tag set to 10", ex)
                                        End If
                                    End If
                                End If

                                'Write to disk if it is stopping the runtime
                                If localStoppingRuntime = True Then
                                    WriteBufferContents()
                                End If
                                Return
                            End Try

                            If OASLogs.m_LogTransactionsDataLog = True Then
                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                                    OASLogs.LogCustomString(m_DBName, "ClassDBConn:ProcessValues: WriteDataToFile from buffer.", Nothing)
                                End If
                            End If

                            ' The module-level update flag is passed instead of the parameter,
                            ' because a queued record may come from an earlier call that carried
                            ' updates.
                            Dim WriteReturnTemp As Integer = WriteDataToFile(Values, m_LastSuccessRowIndexOnFailure, m_LastSuccessRowIndexOnFailure, m_UsePrimaryIndex And m_UseDateAndTimeField, UpdateQueryArray, m_AtLeastOnceRecordContainsUpdate)
                            If WriteReturnTemp = 0 Or WriteReturnTemp = 2 Then
                                'Removing from queue as data has been written to disk

                                SyncLock ModuleOPCSystems_45.ListOfDConnsBuffering_45
                                    ' After a successful write this database leaves
                                    ' ListOfDConnsBuffering_45. When no database is left, the
                                    ' shared buffering state ends with one completion message.
                                    If ModuleOPCSystems_45.ListOfDConnsBuffering_45.ContainsKey(m_DBName) Then
                                        ModuleOPCSystems_45.ListOfDConnsBuffering_45.Remove(m_DBName)
                                    End If
                                End SyncLock

                                If ModuleOPCSystems_45.DataBufferingIsActive_45 = True AndAlso ModuleOPCSystems_45.ListOfDConnsBuffering_45.Count < 1 Then
                                    ModuleOPCSystems_45.DataBufferingIsActive_45 = False
                                    OASLogs.LogSystemError(0, False, "Data Buffering", "DataLog", "State", 1, "Data Buffering is completed", True, False, "")
                                End If

                                If WriteReturnTemp = 2 Then
                                    WriteToCSVFileInBufferDirectory(Values)
                                End If
                                m_LastSuccessRowIndexOnFailure = -1

                                Try
                                    ' Dequeue removes the record just written. When the update
                                    ' queue runs empty, the update flag is cleared so later spills
                                    ' write no _Update file.
                                    Values = DirectCast(m_DataQueue.Dequeue(), Object())

                                    UpdateQueryArray = DirectCast(m_UpdateQueue.Dequeue(), ClassUpdateQuery_45())
                                    If m_UpdateQueue.Count < 1 Then
                                        m_AtLeastOnceRecordContainsUpdate = False
                                    End If

                                Catch ex As Exception

                                    'Write to disk if it is stopping the runtime
                                    If localStoppingRuntime = True Then
                                        WriteBufferContents()
                                    End If
                                    Return
                                End Try

                            Else
                                'Check if buffer is enabled to disk, if not do not buffer
                                If OASStoreAndForward.StoreDataLogBufferToDisk = False Then
                                    If m_DoNotBufferOnError = False Then
                                        If SystemWarningDataBufferToDisk_45 = False Then
                                            OASLogs.LogSystemErrorWithStack(0, True, "Data Buffering", "DataLog", "Warning", 1, "Use Configure-Options-Data Buffering to define Data Buffer To Disk.", False, False, "", New StackFrame(0, True))
                                            SystemWarningDataBufferToDisk_45 = True
                                        End If
                                    End If

                                    'Check if memory buffer should be cleared
                                    If m_DoNotBufferOnError = True Then
                                        ' The drain loop already holds the m_DataQueue lock, so
                                        ' the queues are cleared and trimmed here without locking
                                        ' again.
                                        m_DataQueue.Clear()
                                        m_UpdateQueue.Clear()
                                    Else

                                        Dim LRecordset() As Object
                                        Dim LUpdateRecordset() As ClassUpdateQuery_45
                                        While m_DataQueue.Count > MaximumDataLoggingRecords
                                            LRecordset = DirectCast(m_DataQueue.Dequeue(), Object())
                                            LUpdateRecordset = DirectCast(m_UpdateQueue.Dequeue(), ClassUpdateQuery_45())
                                        End While

                                    End If
                                End If

                                'Write to disk if it is stopping the runtime
                                If localStoppingRuntime = True Then
                                    WriteBufferContents()
                                End If
                                Exit Try
                            End If
                        End While

                    End SyncLock
                Else

                    'Store the data
                    If OASLogs.m_LogTransactionsDataLog = True Then
                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                            OASLogs.LogCustomString(m_DBName, "ClassDBConn:ProcessValues: WriteDataToFile.", Nothing)
                        End If
                    End If

                    ' With an empty queue, the new record is written directly using the caller's
                    ' update arrays and flag.
                    Dim WriteReturnTemp As Integer = WriteDataToFile(Values, m_LastSuccessRowIndexOnFailure, m_LastSuccessRowIndexOnFailure, m_UsePrimaryIndex And m_UseDateAndTimeField, UpdateQueryArray, AtLeastOneRecordHasUpdate)
                    If WriteReturnTemp = 0 Or WriteReturnTemp = 2 Then
                        m_LastSuccessRowIndexOnFailure = -1

                        SyncLock ModuleOPCSystems_45.ListOfDConnsBuffering_45
                            If ModuleOPCSystems_45.ListOfDConnsBuffering_45.ContainsKey(m_DBName) Then
                                ModuleOPCSystems_45.ListOfDConnsBuffering_45.Remove(m_DBName)
                            End If
                        End SyncLock

                        If ModuleOPCSystems_45.DataBufferingIsActive_45 = True AndAlso ModuleOPCSystems_45.ListOfDConnsBuffering_45.Count < 1 Then
                            ModuleOPCSystems_45.DataBufferingIsActive_45 = False
                            OASLogs.LogSystemError(0, False, "Data Buffering", "DataLog", "State", 1, "Data Buffering is completed", True, False, "")
                        End If

                        If WriteReturnTemp = 2 Then
                            WriteToCSVFileInBufferDirectory(Values)
                        End If

                        'Write to disk if it is stopping the runtime
                        If localStoppingRuntime = True Then
                            ' A direct write ends the call here, so the Write - 005 recovery
                            ' message below is not reached on this path.
                            WriteBufferContents()
                        End If
                        Exit Try
                    Else

                        'Queue up the values for later writing
                        If AddingNewValues = True And AddedNewEntryToBuffer = False Then
                          SyncLock (m_DataQueue)

                            Dim tmpValues(Values.GetLength(0) - 1) As Object
                            Values.CopyTo(tmpValues, 0)

                            m_DataQueue.Enqueue(DirectCast(tmpValues, Object()))
                            AddedNewEntryToBuffer = True

                            Dim tmpUpdateValues(UpdateQueryArray.GetLength(0) - 1) As ClassUpdateQuery_45
                            UpdateQueryArray.CopyTo(tmpUpdateValues, 0)

                            m_UpdateQueue.Enqueue(DirectCast(tmpUpdateValues, ClassUpdateQuery_45()))

                            If AtLeastOneRecordHasUpdate = True Then
                                m_AtLeastOnceRecordContainsUpdate = True
                            End If

                          End SyncLock
                        End If

                        'Write to disk if it is stopping the runtime
                        If localStoppingRuntime = True Then
                            WriteBufferContents()
                        End If
                        Exit Try
                    End If
                End If
            End If

            'Needed for control
            If localStoppingRuntime = True Then
                WriteBufferContents()
            End If

            ' m_SystemErrorWrite5 is raised by the outer Catch; the next call that reaches this
            ' point clears it with one recovery message.
            If m_SystemErrorWrite5 = True Then
                m_SystemErrorWrite5 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 005", 5, "ClassDBConn: ProcessValues: Main OK", False, False, "")
            End If

        Catch ex As Exception
            ' Any unexpected exception ends the call here. m_NeedsClearTableSystemErrors makes a
            ' later successful write clear table errors.
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 005", 5, "ClassDBConn: ProcessValues: Main Exception", False, False, "", New StackFrame(0, True))
            m_SystemErrorWrite5 = True
            m_NeedsClearTableSystemErrors = True
        End Try

    End Sub

End Class
