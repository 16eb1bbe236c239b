' Runs one write pass for an alarm logging connection, whose alarm packets wait in m_DataQueue.
' ProcessValues writes those packets to the database in batched transactions. When the connection
' is down or buffer files are pending, it moves the queue to disk buffer files instead, and when
' disk buffering is off it drops the oldest packets. A pending buffer file is drained before the
' live queue, and the file is deleted only once all its packets have succeeded. m_PartialPacket
' and m_PartialPacketRowsCommitted carry a partly committed packet's progress from one pass to the
' next. Once a day, rows older than the retention period are deleted.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Microsoft.Data.SqlClient

Partial Friend Class ClassAlarmDBConn

    ''' <summary>
    ''' localStoppingRuntime is True on the stopping pass. That pass skips the empty-queue early
    ''' exit, and when the connection is not open it calls WriteBufferContents before returning.
    ''' Packets taken from the queue are only peeked until their rows commit. A failure part way
    ''' through therefore leaves the packet at the head of the queue, to be retried on a later pass.
    ''' </summary>
    Private Sub ProcessValues(ByVal localStoppingRuntime As Boolean)
        ' i is the record count of the current packet, read from header cell 4. It is forced to 0
        ' whenever the packet is skipped, so the For loop over records then runs no iterations and
        ' no transaction is opened for it.
        Dim i As Integer
        ' Active holds field 5 of the record being turned into an UPDATE. ClearedValue and
        ' ClearedDateTime are added to the SET list only when it is False.
        Dim Active As Boolean
        Try
            ' The culture is set on the current thread only. The ToString calls that put dates and
            ' the ClearedValue number into SQL text, and the CDate and CDbl conversions, then use
            ' en-CA separators instead of the machine's culture. Without this, a culture with a
            ' comma decimal separator would turn a cleared value of 1.5 into ClearedValue = 1,5 in
            ' the UPDATE text.
            If m_ForceToenCA Then Thread.CurrentThread.CurrentCulture = New CultureInfo("en-CA")

            Dim row() As Object = Nothing

            Dim dataValueDate As Date
            Dim dataValueDateOff As Date
            Dim StringValue As String
            ' startTime drives the pass budget. Reading from the queue stops once
            ' Stopwatch.GetElapsedTime(startTime) passes WritePassBudgetMs, and the same timestamp
            ' gives the pass duration metric at the end. Draining a disk file is never cut short
            ' by this budget.
            Dim startTime As Long = System.Diagnostics.Stopwatch.GetTimestamp()
            ' NumRecsUpdated counts both updated and inserted rows. The pass duration metric is
            ' recorded only when it is above zero, so passes that write nothing leave the metric
            ' untouched.
            Dim NumRecsUpdated As Long = 0
            ' Set when the budget runs out right after a mid-packet commit. It makes the code
            ' after the For loop leave the While without another commit, so the packet stays at
            ' the head of the queue with its partial progress recorded.
            Dim passBudgetExceeded As Boolean = False

            Dim skipValue As Boolean
            Dim j As Integer
            Dim FinalSQLString As String
            Dim AlarmTableName As String
            Dim TagPath As String
            Dim AlarmType As String
            Dim headerValue As Integer
            Dim removeReadFile As Boolean
            ' Packets decoded from one buffer file. buffferedDataIndex walks this array one packet
            ' per loop iteration, and the loop ends when the index passes the last element.
            Dim bufferedData() As Object
            ' At most one source is read in a pass: ReadDataFromDisk when a pending file decodes
            ' to at least one packet, readFromQueue when no file is pending. A pending file that
            ' is unreadable or empty sets neither, so the loop does not run and the file is
            ' deleted at the end.
            Dim readFromQueue As Boolean
            Dim ReadDataFromDisk As Boolean
            Dim keepLooping As Boolean
            Dim buffferedDataIndex As Integer

            ' Start/stop Store and Forward to Alarm Logs
            ' Check for Store and Forward Data first and do not end until all the files are processed.

            ' If this is not a system started yet there will be no DB connection yet. LOG errors if this is the case because all data will
            ' be buffered for this Data Logger. This should not happen in the field. It is best to start the system before turning on field devices.

            If FENREVELStoreAndForward.StoreDataLogBufferToDisk = False AndAlso m_ConnectionState <> ConnectionStateTypes.Open Then
                ' Reached when disk buffering is off and the connection is not open, so nothing
                ' can be written or saved. SystemWarningAlarmBufferToDisk is a ModuleCommon-wide
                ' flag, so the warning is logged once for all connections. The flag is cleared
                ' again when a later pass buffers to disk.
                If ModuleCommon.SystemWarningAlarmBufferToDisk = False Then
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "Alarm Buffering", "AlarmLog", "Warning", 1, "Use Configure-Options-Data Buffering to define Data Buffer To Disk.", False, False, "", New StackFrame(0, True))
                    ModuleCommon.SystemWarningAlarmBufferToDisk = True
                End If

                ' Remove oldest entries with a speed that catches up
                Dim localDequeueValue As Object
                ' The cap counts queued packets, not alarm records, and the oldest packets go
                ' first. Example: with MaximumAlarmLoggingRecords at 1000 and 1003 packets queued,
                ' three TryDequeue calls drop the three oldest packets. The lock keeps the count
                ' test and the removals together against other code that locks m_DataQueue.
                SyncLock m_DataQueue
                    While (m_DataQueue.Count > ModuleCommon.MaximumAlarmLoggingRecords)
                        localDequeueValue = Nothing
                        m_DataQueue.TryDequeue(localDequeueValue)
                        row = CType(localDequeueValue, Object())
                    End While
                End SyncLock
                ' The pass ends here even on the stopping pass, so nothing below runs while the
                ' connection is down and buffering is off.
                Exit Sub
            End If
            ' FilePath names the buffer file to drain this pass: always index 0 of
            ' BufferredFileNames, which GetAllBufferedFileNames(m_Name) refills only when it is
            ' empty. FilePath stays empty when disk buffering is off, so later tests can rely on
            ' FilePath <> "" meaning that buffering is on.
            Dim FilePath As String = ""
            If FENREVELStoreAndForward.StoreDataLogBufferToDisk = True Then
                If BufferredFileNames.Count > 0 Then
                    FilePath = CStr(BufferredFileNames(0))
                Else
                    GetAllBufferedFileNames(m_Name)
                    If BufferredFileNames.Count > 0 Then
                        FilePath = CStr(BufferredFileNames(0))
                    End If
                End If

                If FilePath <> "" Then
                    ' ProcesingBufferFiles records whether this connection has disk data to drain.
                    ' It is also set to True further down whenever queue data is moved to disk.
                    ProcesingBufferFiles = True
                Else
                    ProcesingBufferFiles = False
                End If
            Else
                ProcesingBufferFiles = False
            End If

            'Skip this pass when there is nothing to write
            If localStoppingRuntime = False Then
                ' Outside the stopping pass, a pass with an empty queue and no pending file
                ' returns at once. On the stopping pass it continues even when the queue is empty,
                ' so the later checks still run, including the WriteBufferContents call made when
                ' the connection is not open.
                Dim skipTest = False
                If m_DataQueue.Count < 1 Then skipTest = True
                If skipTest = True AndAlso
                    FENREVELStoreAndForward.StoreDataLogBufferToDisk = True AndAlso FilePath <> "" Then
                    skipTest = False
                End If
                If skipTest = True Then Exit Sub
            End If

            'Check that the insert command exists for the provider, if not log the error and close the connections.
            If (m_sqlcmd Is Nothing And (m_Provider = DBProviderTypes.SQLServer Or
                                         m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Or
                 (m_cmd Is Nothing And (m_Provider = DBProviderTypes.Oracle)) Or
                  (m_mySQLCmd Is Nothing And m_Provider = DBProviderTypes.mySQL) Then
                ' Each of the three command fields is tested only together with its own providers.
                ' With Access or ODBC, none of the clauses can be true. A missing command marks
                ' both states ErrorWritingValues, which sends the data into the buffering block
                ' below. The method does not return here.
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: ProcessValues: Error writing values: " & m_Name)
                m_ConnectionState = ConnectionStateTypes.ErrorWritingValues
                m_LastCompleteState = ConnectionStateTypes.ErrorWritingValues

                ' The system alarm is raised with True in the sixth constructor argument and the
                ' UTC or local time chosen by TimeStampIsUTC. The insert path later builds the
                ' matching "Started" alarm with False in that position. m_LastAlarmState = True
                ' arms that second alarm for the first successful insert.
                Dim receivedAlarm As ClassAlarmToProcess
                If ModuleCommon.TimeStampIsUTC Then
                    receivedAlarm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB",
                        "System",
                        "System",
                        0,
                        m_Name & " DB Alarm Logging Error Writing Values",
                        True,
                        0.0,
                        System.DateTime.UtcNow,
                        0,
                        False,
                        False)
                Else
                    receivedAlarm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB",
                        "System",
                        "System",
                        0,
                        m_Name & " DB Alarm Logging Error Writing Values",
                        True,
                        0.0,
                        System.DateTime.Now,
                        0,
                        False,
                        False)
                End If

                ' The enqueue is done under the queue's own lock, the same way as in the insert
                ' path further down.
                SyncLock (FENREVELAlarms.AlarmsToProcessQueue)
                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(receivedAlarm)
                End SyncLock
                m_LastAlarmState = True

                ' Each connection object is closed in its own Try, so an error closing one still
                ' lets the others close. Close errors are discarded.
                If Not m_mySQLConn Is Nothing Then
                    Try
                        m_mySQLConn.Close()
                    Catch ex As Exception
                    End Try
                End If
                Try
                    If Not m_sqlConnection Is Nothing Then m_sqlConnection.Close()
                Catch ex As Exception
                End Try
                Try
                    If Not m_OraConn Is Nothing Then m_OraConn.Close()
                Catch ex As Exception
                End Try
            End If

            'If StoreAndForward Setting and the connection to the database is not open then buffer data
            If m_ConnectionState <> ConnectionStateTypes.Open OrElse FilePath <> "" Then
                ' bufferDataStringFinal appears only in the log messages of this block; it is not
                ' passed to WriteBufferFiles.
                Dim bufferDataStringFinal As String

                ' Data is moved to disk only when the last completed state is one of the listed
                ' errors or a buffer file is already pending. A pending file qualifies even while
                ' the connection is open. With the connection closed for any other reason, the
                ' queue is left unchanged this pass.
                If m_LastCompleteState = ConnectionStateTypes.ErrorCreatingDB OrElse
                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingFields OrElse
                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingStoredProcedure OrElse
                    m_LastCompleteState = ConnectionStateTypes.ErrorCreatingTable OrElse
                    m_LastCompleteState = ConnectionStateTypes.ErrorOpeningDB OrElse
                    m_LastCompleteState = ConnectionStateTypes.ErrorWritingValues OrElse
                    FilePath <> "" Then
                    If FENREVELStoreAndForward.StoreDataLogBufferToDisk = True Then
                        'Store and forward is set so periodically remove Collection data and write to disk
                        Dim tempDequeueArrayList() As Object = Array.Empty(Of Object)()
                        SyncLock m_DataQueue
                            ' The whole queue is moved at most once per 60 seconds, measured from
                            ' m_ProcessValuesLastWriteTime in both directions, so a clock set back
                            ' also triggers a move. Example: a last move at 12:00:00 and a time
                            ' now of 12:00:45 give no move; 12:01:01 does. With a last move at
                            ' 12:05:00 and a clock now at 12:03:00, 12:04:00 > 12:03:00, so the
                            ' queue moves.
                            If m_DataQueue.Count > 0 AndAlso
                                (m_ProcessValuesLastWriteTime.AddSeconds(-60) > System.DateTime.UtcNow OrElse m_ProcessValuesLastWriteTime.AddSeconds(60) < System.DateTime.UtcNow) Then

                                ProcesingBufferFiles = True
                                m_ProcessValuesLastWriteTime = System.DateTime.UtcNow
                                ' CopyTo copies the packets in queue order, and then the field
                                ' points to a new empty queue. The copy and the swap happen inside
                                ' one hold of the lock, so no per-packet TryDequeue loop is
                                ' needed.
                                ReDim tempDequeueArrayList(m_DataQueue.Count - 1)
                                m_DataQueue.CopyTo(tempDequeueArrayList, 0)
                                m_DataQueue = New ConcurrentQueue(Of Object)
                            End If
                        End SyncLock

                        'write the dequeued packets to disk buffer files
                        If tempDequeueArrayList.GetLength(0) > 0 Then
                            ' The name holds the connection name and a UTC timestamp to the
                            ' second, with the .alb extension.
                            bufferDataStringFinal = "AlarmLog_" & m_Name & "_AlarmLog" & System.DateTime.UtcNow.ToString("yyyyMMddHHmmss") & ".alb"
                            Try
                                Dim errorPath As DateTime
                                If TimeStampIsUTC Then
                                    errorPath = DateTime.UtcNow
                                Else
                                    errorPath = DateTime.Now
                                End If
                                ' AlarmBufferingIsActive, InitialAlarmBufferTime and
                                ' LastAlarmBufferTime are shared on m_OPCSystemsDatabase. The
                                ' "started" entry and the initial time are set only while the
                                ' shared flag is False, but LastAlarmBufferTime is refreshed on
                                ' every move. The same steps are repeated further down when a
                                ' buffer file is read.
                                If ModuleCommon.m_OPCSystemsDatabase.AlarmBufferingIsActive = False Then
                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "Alarm Buffering", "AlarmLog", "State", 1,
                                        "Alarm Buffering is started", False, False, "", New StackFrame(0, True))
                                    ModuleCommon.m_OPCSystemsDatabase.InitialAlarmBufferTime = errorPath
                                    ModuleCommon.m_OPCSystemsDatabase.AlarmBufferingIsActive = True
                                End If
                                If SystemWarningAlarmBufferToDisk Then
                                    FENREVELLogs.LogSystemError(0, False, "Alarm Buffering", "AlarmLog", "Warning", 1,
                                        "Data Buffering To Disk is now enabled", False, False, "")
                                    SystemWarningAlarmBufferToDisk = False
                                End If

                                ModuleCommon.m_OPCSystemsDatabase.LastAlarmBufferTime = errorPath
                                ' ListOfAConnsBuffering holds one key per connection that is
                                ' buffering. This connection's key is removed after it writes a
                                ' queue packet successfully, and AlarmBufferingIsActive is cleared
                                ' once the list is empty.
                                SyncLock ModuleCommon.m_OPCSystemsDatabase.ListOfAConnsBuffering
                                    If ModuleCommon.m_OPCSystemsDatabase.ListOfAConnsBuffering.ContainsKey(m_Name) = False Then
                                        ModuleCommon.m_OPCSystemsDatabase.ListOfAConnsBuffering.Add(m_Name, True)
                                    End If
                                End SyncLock

                                Dim localStoreDataLogBufferPathToUse = FENREVELStoreAndForward.StoreDataLogBufferPathToUse

                                ' Each snapshot item that is an Object() is passed to SplitPacket
                                ' with BufferFileRows; items of any other type are dropped. If the
                                ' item is the partly committed packet, its committed row count is
                                ' passed along and the partial markers are cleared, because that
                                ' packet leaves the queue and cannot be resumed from there.
                                Dim devicePackets As New List(Of Object())
                                For Each item In tempDequeueArrayList
                                    Dim partialRowCount As Integer = 0
                                    If item Is m_PartialPacket Then
                                        partialRowCount = m_PartialPacketRowsCommitted
                                        m_PartialPacket = Nothing
                                        m_PartialPacketRowsCommitted = 0
                                    End If
                                    Dim devicePacket = TryCast(item, Object())
                                    If devicePacket IsNot Nothing Then
                                        devicePackets.AddRange(SplitPacket(devicePacket, partialRowCount, BufferFileRows))
                                    End If
                                Next

                                ' When the write fails, the split packets are put back and the
                                ' IOException jumps to the Catch below. That Catch sets
                                ' m_SystemErrorBuffer2 and m_NeedsClearTableSystemErrors. The next
                                ' successful move logs the OK entry and clears the first flag, and
                                ' a later successful table write clears the table errors.
                                If WriteBufferFiles(devicePackets) = False Then
                                    ' The packets not written go back to the front of the queue.
                                    PutBackAtFront(devicePackets)
                                    Throw New IOException("Could not write the alarm log disk buffer")
                                End If

                                If m_SystemErrorBuffer2 = True Then
                                    m_SystemErrorBuffer2 = False
                                    ' The OK entry is logged only once after a failed move,
                                    ' because m_SystemErrorBuffer2 is reset right here.
                                    FENREVELLogs.LogSystemError(0, False, "AlarmLog", SetName, "Buffer - 002", 2, "ClassAlarmDBConn: ProcessValues: StoreDataQueueToDisk for filename: " & bufferDataStringFinal & " OK:", False, False, "")
                                End If
                                m_CheckBufferedState = True 'raised because data was written to disk.
                            Catch ex As Exception
                                'Log error in table writing to a file for a buffer file
                                FENREVELLogs.LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Buffer - 002", 2, "ClassAlarmDBConn: ProcessValues: StoreDataQueueToDisk for filename: " & bufferDataStringFinal & " Exception", False, False, "", New StackFrame(0, True))
                                m_SystemErrorBuffer2 = True
                                m_NeedsClearTableSystemErrors = True
                            End Try
                        End If 'tempDequeueArrayList > 0

                    ElseIf FENREVELStoreAndForward.StoreDataLogBufferToDisk = False Then
                        ' In this method's own flow, this branch is reached after the command
                        ' check above has set ErrorWritingValues, because a closed connection with
                        ' buffering off has already returned at the top. The handling is the same
                        ' as there: warn once, then trim the queue to the packet cap.
                        If SystemWarningAlarmBufferToDisk = False Then
                            FENREVELLogs.LogSystemErrorWithStack(0, True, "Alarm Buffering", "AlarmLog", "Warning", 1, "Use Configure-Options-Data Buffering to define Data Buffer To Disk.", False, False, "", New StackFrame(0, True))
                            SystemWarningAlarmBufferToDisk = True
                        End If

                        ' Remove oldest entries with a speed that catches up
                        Dim localDequeueValue As Object
                        SyncLock m_DataQueue
                            While (m_DataQueue.Count > ModuleCommon.MaximumAlarmLoggingRecords)
                                localDequeueValue = Nothing
                                m_DataQueue.TryDequeue(localDequeueValue)
                                row = CType(localDequeueValue, Object())
                            End While
                        End SyncLock
                    End If

                End If

                'If not connections open exit write process.
                If m_ConnectionState <> ConnectionStateTypes.Open Then
                    ' With the connection not open, nothing can be written, and the stopping pass
                    ' calls WriteBufferContents before returning. With the connection open and
                    ' only a pending file, execution falls through to drain that file.
                    If localStoppingRuntime Then WriteBufferContents()
                    Exit Sub
                End If
            End If

            skipValue = False
            FinalSQLString = ""
            AlarmTableName = ""
            TagPath = ""
            AlarmType = ""
            removeReadFile = False
            bufferedData = Nothing

            ' FilePath is looked up again the same way. If the list is still empty,
            ' GetAllBufferedFileNames rescans, so a file present now is drained in this pass ahead
            ' of the queue.
            If FENREVELStoreAndForward.StoreDataLogBufferToDisk = True Then
                If BufferredFileNames.Count > 0 Then
                    FilePath = CStr(BufferredFileNames(0))
                Else
                    GetAllBufferedFileNames(m_Name)
                    If BufferredFileNames.Count > 0 Then
                        FilePath = CStr(BufferredFileNames(0))
                    End If
                End If
            End If

            readFromQueue = False
            ReadDataFromDisk = False
            ' A pending file takes priority: a pass that drains a file does not read the queue at
            ' all. The whole file is processed without the time budget.
            If FilePath <> "" Then
                ProcesingBufferFiles = True
                Dim errorPath As DateTime
                If TimeStampIsUTC Then
                    errorPath = DateTime.UtcNow
                Else
                    errorPath = DateTime.Now
                End If
                If ModuleCommon.m_OPCSystemsDatabase.AlarmBufferingIsActive = False Then
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "Alarm Buffering", "AlarmLog", "State", 1,
                        "Alarm Buffering is started", False, False, "", New StackFrame(0, True))
                    ModuleCommon.m_OPCSystemsDatabase.InitialAlarmBufferTime = errorPath
                    ModuleCommon.m_OPCSystemsDatabase.AlarmBufferingIsActive = True
                End If
                If SystemWarningAlarmBufferToDisk Then
                    FENREVELLogs.LogSystemError(0, False, "Alarm Buffering", "AlarmLog", "Warning", 1,
                        "Data Buffering To Disk is now enabled", False, False, "")
                    SystemWarningAlarmBufferToDisk = False
                End If

                ModuleCommon.m_OPCSystemsDatabase.LastAlarmBufferTime = errorPath
                SyncLock ModuleCommon.m_OPCSystemsDatabase.ListOfAConnsBuffering
                    If ModuleCommon.m_OPCSystemsDatabase.ListOfAConnsBuffering.ContainsKey(m_Name) = False Then
                        ModuleCommon.m_OPCSystemsDatabase.ListOfAConnsBuffering.Add(m_Name, True)
                    End If
                End SyncLock

                Try
                    ' A file that cannot be read or decoded is treated like an empty one.
                    ' removeReadFile is set, and the file is deleted at the end of the pass
                    ' without any rows written.
                    bufferedData = ClassByteConvert.FromByte(File.ReadAllBytes(FilePath))
                Catch ex As Exception
                    bufferedData = Nothing
                End Try
                If bufferedData IsNot Nothing Then
                    If bufferedData.GetLength(0) > 0 Then
                        ReadDataFromDisk = True
                    Else
                        removeReadFile = True
                    End If
                Else
                    removeReadFile = True
                End If
            Else
                'If the queue has data then read from the concurrent queue
                readFromQueue = True
            End If

            'Loop through, grab data from the correct source and process the data.
            keepLooping = readFromQueue Or ReadDataFromDisk
            buffferedDataIndex = 0
            ' Each iteration handles one packet. A row holds the header cells first, then
            ' m_NumberOfAlarmFields cells per alarm record, so field k of record j is at
            ' m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + k. Example: with 5 header
            ' cells and 27 fields per record, field 5 of record 2 is at 5 + 54 + 5 = 64.
            While keepLooping
                'Get data
                skipValue = False
                ' Queue packets are peeked, not dequeued. The TryDequeue that removes a packet
                ' runs only after its rows commit, or at once for a packet with no records. A
                ' failed or interrupted packet is therefore retried from the head of the queue on
                ' a later pass.
                If readFromQueue Then
                    Try
                        SyncLock m_DataQueue
                            If m_DataQueue.Count > 0 Then
                                Dim deviceData As Object = Nothing
                                m_DataQueue.TryPeek(deviceData)
                                row = CType(deviceData, Object())
                            Else
                                keepLooping = False
                                'We are done with the queue, exit while loop
                                skipValue = True
                            End If
                        End SyncLock
                        ' An item that is Nothing sets skipValue, and an item that CType cannot
                        ' turn into Object() throws and is caught the same way. In both cases the
                        ' item is not dequeued here.
                        If row Is Nothing Then
                            skipValue = True
                        End If
                    Catch ex As Exception
                        skipValue = True
                    End Try
                Else
                    ' Disk packets are taken by index. Once the index passes the end, keepLooping
                    ' drops and the loop ends after this iteration.
                    If buffferedDataIndex < bufferedData.GetLength(0) Then
                        row = CType(bufferedData(buffferedDataIndex), Object())
                        buffferedDataIndex += 1
                    Else
                        keepLooping = False
                        'We are done with the bufferedData
                        skipValue = True
                    End If
                End If

                'Test the data
                If skipValue = False Then
                    ' A packet shorter than the header is skipped. A disk packet is simply passed
                    ' over; a queue packet is not dequeued.
                    If row.GetLength(0) < m_NumberOfWriteHeaderRows Then
                        skipValue = True
                    End If
                End If
                If skipValue = False Then
                    ' Cells 0 to 2 must convert to Integer, or the conversion throws to the outer
                    ' Catch, which rolls back and ends the pass. Cell 4 holds the record count i.
                    headerValue = CType(row(0), Integer)
                    headerValue = CType(row(1), Integer)
                    headerValue = CType(row(2), Integer)
                    i = CType(row(4), Integer)
                    ' A packet with zero or a negative number of records is skipped. If it came
                    ' from the queue, it is dequeued at once so it cannot hold up the packets
                    ' behind it.
                    If i < 1 Then
                        skipValue = True
                        If readFromQueue Then
                            Dim skippedPacket As Object = Nothing
                            m_DataQueue.TryDequeue(skippedPacket)
                        End If
                    End If
                End If
                If skipValue = True Then i = 0

                'Start the DB write section
                Dim startIndexReloop As Integer = 0
                ' Resume point: if this packet is the one whose earlier pass committed some of its
                ' rows, the loop starts after those rows. The match is by reference, so only the
                ' same array object resumes. Example: for 250 records with 100 committed before
                ' the budget ran out, the loop starts at j = 100.
                If i > 0 Then
                    If row Is m_PartialPacket Then
                        startIndexReloop = m_PartialPacketRowsCommitted
                    End If
                End If
                Dim localWriteCounter = 0
                ' A transaction is opened only when at least one record remains to be written. The
                ' records are then committed in batches of WriteTransactionRows.
                If i > startIndexReloop Then BeginWriteTransaction()
                For j = startIndexReloop To i - 1
                    If skipValue = False Then

                        'Add all of the column logic here for the various providers.
                        'The main structure is the database provider and then the insert command formats

                        'First check if the record should be updated
                        'Update the active field and the clearedDateTime acked AckedDateTime and AckedUser fields

                        Dim updateRecord As Boolean = False 'Set if the record needs to be updated
                        Dim needsRecordInsert As Boolean = False 'Set to true if the update is skipped or fails and the record needs to be inserted
                        Dim SkipUpdateOne As Boolean = False 'Set to true if only the comment is written with the update
                        Dim fieldAdded As Boolean = False 'Set to true once a field is added to the update statement

                        ' With one record per alarm, a clear, an acknowledge or a comment updates
                        ' the alarm's existing row instead of adding a new one. Field 1 holds the
                        ' alarm type, and only High High, High, Low, Low Low, Digital and ROC take
                        ' this path. A record of any other type, or with no type, is inserted.
                        If m_LogOneRecordPerAlarm Then
                            If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 1) Is Nothing Then
                                needsRecordInsert = True
                            Else
                                AlarmType = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 1), String)
                                If AlarmType = "High High" Or AlarmType = "High" Or AlarmType = "Low" Or AlarmType = "Low Low" Or
                                    AlarmType = "Digital" Or AlarmType = "ROC" Then
                                    ' Field 5 is the active flag and field 6 the acknowledged
                                    ' flag. An inactive record (a clear) updates, and so does an
                                    ' active record that is acknowledged. A missing active flag
                                    ' leaves the decision to the comment test below.
                                    If Not row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 5) Is Nothing Then

                                        If CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 5), Boolean) = False Then
                                            updateRecord = True
                                        Else
                                            If Not row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 6) Is Nothing AndAlso CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 6), Boolean) = True Then updateRecord = True
                                        End If
                                    End If
                                    'Write Clear or Acknowledge even if an error occurred sending the comment.
                                    If Not row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 17) Is Nothing Then
                                        StringValue = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 17), String)
                                        ' A non-empty comment in field 17 also forces an update.
                                        ' If neither a clear nor an acknowledge asked for one,
                                        ' SkipUpdateOne limits the UPDATE to the comment column.
                                        ' Otherwise the comment is written together with the state
                                        ' columns.
                                        If StringValue <> "" Then
                                            If updateRecord = False Then
                                                'When the update record is true then write the comment with the clear or acked fields. Otherwise write only the comment
                                                SkipUpdateOne = True
                                            End If
                                            updateRecord = True
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        If updateRecord Then
                            Dim updateAckedUser As String = ""
                            Dim updateAlarmText As String = ""
                            Dim updateComment As String = ""
                            Try
                                ' The SET list is built in AlarmTableName, and fieldAdded decides
                                ' whether a comma goes before the next column, giving for example
                                ' Active = 0, Acked = 1, ClearedValue = 12.5. Text values go in as
                                ' parameters, while dates and the cleared value are written into
                                ' the SQL text.
                                AlarmTableName = "UPDATE " & m_TableNameCompleteFinal & " SET "

                                'First step build the update statement and if there is an error perform the Insert operation.

                                'TagPath field
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 0) Is Nothing Then
                                    needsRecordInsert = True
                                Else
                                    TagPath = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 0), String)
                                    ' TagPath is bound as @AlarmID. Values longer than 255
                                    ' characters are cut to their first 254, so a 300-character
                                    ' path is stored as 254 characters. The insert path below cuts
                                    ' its text fields the same way.
                                    If TagPath.Length > 255 Then
                                        TagPath = TagPath.Substring(0, 254)
                                    End If
                                End If

                                If Not SkipUpdateOne Then
                                    ' A missing active flag turns the update into an insert. The
                                    ' SQL text built after this point is never executed.
                                    If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 5) Is Nothing Then 'active field
                                        needsRecordInsert = True
                                    Else
                                        Active = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 5), Boolean)
                                        If Active = False Then
                                            AlarmTableName += "Active = 0"
                                            fieldAdded = True
                                        End If
                                    End If

                                    '6 acknowledge
                                    Dim Acked As Boolean
                                    ' A missing acknowledged flag counts as not acknowledged, so
                                    ' the acked time and acked user are then left out of the SET
                                    ' list.
                                    If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 6) Is Nothing Then
                                        Acked = False
                                    Else
                                        Acked = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 6), Boolean)
                                        If Acked Then
                                            If fieldAdded Then   'true if first field added
                                                AlarmTableName += ", "
                                            End If
                                            AlarmTableName += "Acked = 1"
                                            fieldAdded = True
                                        End If

                                    End If

                                    '9 ClearedValue
                                    If needsRecordInsert = False AndAlso
                                row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 9) IsNot Nothing Then
                                        ' The cleared value and cleared time are written only for
                                        ' an inactive record. For an active record, an update can
                                        ' still set Acked = 1 and the acked columns.
                                        If Not Active Then
                                            Dim localHoldCV As Double = CDbl(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 9))
                                            If fieldAdded Then AlarmTableName += ", "
                                            AlarmTableName &= "ClearedValue = " & localHoldCV.ToString
                                            fieldAdded = True
                                        End If
                                    End If

                                    '11 ClearedDateTime
                                    If needsRecordInsert = False AndAlso row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 11) IsNot Nothing Then

                                        If Not Active Then
                                            Try
                                                ' A cleared time that does not convert to a Date, or
                                                ' whose year is before 1800, is replaced by the
                                                ' current time, UTC or local per TimeStampIsUTC.
                                                ' Example: an uninitialized Date, whose year is 1,
                                                ' becomes the current time.
                                                dataValueDate = CDate(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 11))
                                            Catch
                                                If ModuleCommon.TimeStampIsUTC Then
                                                    dataValueDate = System.DateTime.UtcNow
                                                Else
                                                    dataValueDate = System.DateTime.Now
                                                End If
                                            End Try
                                            If dataValueDate.Year < 1800 Then
                                                If ModuleCommon.TimeStampIsUTC Then
                                                    dataValueDate = System.DateTime.UtcNow
                                                Else
                                                    dataValueDate = System.DateTime.Now
                                                End If
                                            End If

                                            ' Date literal style per provider: MySQL without
                                            ' fractions, SQL Server with milliseconds (.fff),
                                            ' Access and ODBC wrapped in #, and Oracle through
                                            ' TO_DATE with second precision. SQLDateFormat comes
                                            ' from FENREVELDataLog.
                                            If m_Provider = DBProviderTypes.mySQL OrElse
                                                m_Provider = DBProviderTypes.SQLServer OrElse
                                                m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                Dim dbuildInsert As String
                                                If m_Provider = DBProviderTypes.mySQL Then
                                                    dbuildInsert = dataValueDate.ToString(FENREVELDataLog.SQLDateFormat)
                                                Else
                                                    dbuildInsert = dataValueDate.ToString(FENREVELDataLog.SQLDateFormat & ".fff")
                                                End If
                                                If fieldAdded Then AlarmTableName += ", "
                                                AlarmTableName += "ClearedDateTime = '" & dbuildInsert & "'"
                                                fieldAdded = True

                                            ElseIf m_Provider = DBProviderTypes.MSAccess OrElse
                                                m_Provider = DBProviderTypes.ODBC Then
                                                Dim dbuildInsert As String = dataValueDate.ToString(FENREVELDataLog.SQLDateFormat)

                                                If fieldAdded Then AlarmTableName += ", "
                                                AlarmTableName += "ClearedDateTime = #" & dbuildInsert & "#"
                                                fieldAdded = True

                                            ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                If fieldAdded Then AlarmTableName += ", "
                                                ' Oracle receives the time as month-day-year with a
                                                ' 24-hour clock and whole seconds, and the TO_DATE
                                                ' pattern matches the .NET format string field by
                                                ' field.
                                                AlarmTableName += "ClearedDateTime = " &
                                    "TO_DATE('" & dataValueDate.ToString("MM-dd-yyyy HH:mm:ss") & "'," &
                                    "'MM-DD-YYYY HH24:MI:SS')"
                                                fieldAdded = True
                                            End If 'end of process starting tests
                                        End If 'end of active test
                                    End If 'end of test for data set of cleardatetime

                                    '12 AckedDateTime
                                    If needsRecordInsert = False AndAlso row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 12) IsNot Nothing Then
                                        ' The acked time gets the same replacement rules and
                                        ' per-provider formatting as the cleared time, but only
                                        ' when field 6 says the alarm is acknowledged.
                                        If Acked Then
                                            Try
                                                dataValueDate = CDate(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 12))
                                            Catch
                                                If ModuleCommon.TimeStampIsUTC Then
                                                    dataValueDate = System.DateTime.UtcNow
                                                Else
                                                    dataValueDate = System.DateTime.Now
                                                End If
                                            End Try
                                            If dataValueDate.Year < 1800 Then
                                                If ModuleCommon.TimeStampIsUTC Then
                                                    dataValueDate = System.DateTime.UtcNow
                                                Else
                                                    dataValueDate = System.DateTime.Now
                                                End If
                                            End If

                                            If m_Provider = DBProviderTypes.mySQL OrElse
                                                m_Provider = DBProviderTypes.SQLServer OrElse
                                                m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                Dim dbuildInsert As String
                                                If m_Provider = DBProviderTypes.mySQL Then
                                                    dbuildInsert = dataValueDate.ToString(FENREVELDataLog.SQLDateFormat)
                                                Else
                                                    dbuildInsert = dataValueDate.ToString(FENREVELDataLog.SQLDateFormat & ".fff")
                                                End If
                                                If fieldAdded Then AlarmTableName += ", "
                                                AlarmTableName += "AckedDateTime = '" & dbuildInsert & "'"
                                                fieldAdded = True

                                            ElseIf m_Provider = DBProviderTypes.MSAccess OrElse
                                                    m_Provider = DBProviderTypes.ODBC Then
                                                Dim dbuildInsert As String = dataValueDate.ToString(FENREVELDataLog.SQLDateFormat)

                                                If fieldAdded Then AlarmTableName += ", "
                                                AlarmTableName += "AckedDateTime = #" & dbuildInsert & "#"
                                                fieldAdded = True


                                            ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                If fieldAdded Then AlarmTableName += ", "
                                                AlarmTableName += "AckedDateTime = " &
                                                    "TO_DATE('" & dataValueDate.ToString("MM-dd-yyyy HH:mm:ss") & "'," &
                                                    "'MM-DD-YYYY HH24:MI:SS')"
                                                fieldAdded = True
                                            End If 'process provider tests
                                        End If 'acked test
                                    End If

                                    '13 Acked user
                                    If needsRecordInsert = False AndAlso row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 13) IsNot Nothing Then
                                        If Acked Then
                                            StringValue = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 13), String)
                                            ' An empty acked user adds no column; any other value
                                            ' is passed as @AckedUser.
                                            If StringValue <> "" Then

                                                If fieldAdded Then AlarmTableName += ", "
                                                AlarmTableName += "AckedUser = @AckedUser"
                                                updateAckedUser = StringValue
                                                fieldAdded = True

                                            End If 'is data = "" test
                                        End If
                                    End If

                                    '4 AlarmText
                                    If needsRecordInsert = False AndAlso row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 4) IsNot Nothing Then
                                        StringValue = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 4), String)
                                        ' AlarmText belongs only to the full update; a
                                        ' comment-only update leaves it out.
                                        If StringValue <> "" Then
                                            If fieldAdded Then AlarmTableName += ", "
                                            AlarmTableName += "AlarmText = @AlarmText"
                                            updateAlarmText = StringValue
                                            fieldAdded = True
                                        End If
                                    End If
                                End If 'end of SkipUpdateOne = false section

                                '17 AlarmComment
                                If needsRecordInsert = False AndAlso row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 17) IsNot Nothing Then
                                    StringValue = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 17), String)
                                    If StringValue <> "" Then
                                        If fieldAdded Then AlarmTableName += ", "
                                        ' The comment column is AlarmComment on Oracle and Comment
                                        ' on the other providers. The parameter name is
                                        ' @AlarmComment in both cases.
                                        If m_Provider = DBProviderTypes.Oracle Then
                                            AlarmTableName += "AlarmComment = @AlarmComment"
                                        Else
                                            AlarmTableName += "Comment = @AlarmComment"
                                        End If
                                        updateComment = StringValue
                                        fieldAdded = True
                                    End If

                                End If

                                ' The WHERE clause picks the row to update, per provider. Access
                                ' matches the row for the AlarmID with the latest AlarmDateTime.
                                ' MySQL matches rows for the AlarmID whose AlarmDateTime is at or
                                ' after the record's alarm time in field 10. The remaining
                                ' providers use UPDATE ... FROM with a time margin, or match any
                                ' row for that AlarmID that is still active.
                                If needsRecordInsert = False Then
                                    If m_Provider = DBProviderTypes.MSAccess Then
                                        AlarmTableName += " WHERE (AlarmID = @AlarmID "
                                        AlarmTableName += ")"
                                        AlarmTableName += " AND AlarmDateTime = (SELECT MAX(AlarmDateTime) FROM " & m_TableNameCompleteFinal
                                        AlarmTableName += " WHERE (AlarmID = @AlarmID "
                                        AlarmTableName += "))"

                                    ElseIf m_Provider = DBProviderTypes.mySQL Then
                                        AlarmTableName += " WHERE (AlarmID = @AlarmID "
                                        Try
                                            ' MySQL uses field 10 as it is, without the 6 ms
                                            ' margin used below. If the conversion fails, the
                                            ' current time is used instead.
                                            dataValueDate = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 10), Date)
                                        Catch
                                            If ModuleCommon.TimeStampIsUTC Then
                                                dataValueDate = System.DateTime.UtcNow
                                            Else
                                                dataValueDate = System.DateTime.Now
                                            End If
                                        End Try
                                        Dim timeString3 As String = dataValueDate.ToString(FENREVELDataLog.SQLDateFormat)
                                        AlarmTableName += "AND AlarmDateTime >= " & "'" & timeString3 & "'"

                                        AlarmTableName += ")"
                                        AlarmTableName += ";"

                                    Else
                                        If m_Provider = DBProviderTypes.Oracle Then
                                            AlarmTableName += " FROM " & m_TableName
                                        Else
                                            AlarmTableName += " FROM " & m_TableNameCompleteFinal
                                        End If
                                        AlarmTableName += " WHERE (AlarmID = @AlarmID "
                                        Try
                                            dataValueDate = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 10), Date)
                                            ' Subtracting 6 ms lets a stored time that lost up to
                                            ' 6 ms, for example by rounding to the column's
                                            ' precision, still satisfy >=. Example: field 10 at
                                            ' 10:00:00.004 gives a cutoff of 09:59:59.998. If the
                                            ' conversion fails, the current time is used with no
                                            ' margin.
                                            dataValueDate = dataValueDate.AddMilliseconds(-6)
                                        Catch
                                            If ModuleCommon.TimeStampIsUTC Then
                                                dataValueDate = System.DateTime.UtcNow
                                            Else
                                                dataValueDate = System.DateTime.Now
                                            End If
                                        End Try
                                        Dim timeString2 As String = dataValueDate.ToString(FENREVELDataLog.SQLDateFormat & ".fff")
                                        AlarmTableName += "AND (AlarmDateTime >= " & "'" & timeString2 & "'"
                                        AlarmTableName += " OR Active = 1)"
                                        AlarmTableName += ")"
                                    End If
                                End If

                                ' Only MySQL and SQL Server execute the update. For Oracle, Access
                                ' and ODBC the text is built, but the final Else sets
                                ' needsRecordInsert, so those providers insert a new row for every
                                ' record.
                                If needsRecordInsert = False Then 'test second time, in case the state does not need to be written.
                                    If FENREVELLogs.m_LogTransactionsAlarmLog Then
                                        FENREVELLogs.LogTransaction(m_Name _
                                            & " ClassAlarmDBConn: Updating Alarm Record: " _
                                            & AlarmTableName)
                                    End If

                                    If m_Provider = DBProviderTypes.mySQL Then
                                        ' The update command is created once and reused. For each
                                        ' record, its CommandText and all four parameters are
                                        ' replaced, and the parameters are added even when the SET
                                        ' list does not use them. The command's Transaction is set
                                        ' to the open write transaction, because SqlClient refuses
                                        ' to run a command without one while its connection has a
                                        ' pending local transaction.
                                        If m_mySQLOneRecordUpdateCommand Is Nothing Then
                                            m_mySQLOneRecordUpdateCommand = New MySql.Data.MySqlClient.MySqlCommand
                                            m_mySQLOneRecordUpdateCommand.Connection = m_mySQLConn
                                        End If
                                        If Not m_mySQLOneRecordUpdateCommand Is Nothing Then
                                            m_mySQLOneRecordUpdateCommand.CommandText = AlarmTableName
                                            m_mySQLOneRecordUpdateCommand.Parameters.Clear()
                                            m_mySQLOneRecordUpdateCommand.Parameters.AddWithValue("@AlarmID", TagPath)
                                            m_mySQLOneRecordUpdateCommand.Parameters.AddWithValue("@AckedUser", updateAckedUser)
                                            m_mySQLOneRecordUpdateCommand.Parameters.AddWithValue("@AlarmText", updateAlarmText)
                                            m_mySQLOneRecordUpdateCommand.Parameters.AddWithValue("@AlarmComment", updateComment)
                                            m_mySQLOneRecordUpdateCommand.Transaction = m_mySQLTransaction
                                            m_mySQLOneRecordUpdateCommand.ExecuteNonQuery()
                                            FENREVELAlarmLog.AlarmLogRowsUpdated.Add(1)
                                            NumRecsUpdated += 1
                                        Else
                                            needsRecordInsert = True
                                        End If

                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                        m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        If m_sqlOneRecordUpdateCommand Is Nothing Then
                                            m_sqlOneRecordUpdateCommand = New SqlCommand
                                            m_sqlOneRecordUpdateCommand.Connection = m_sqlConnection
                                        End If
                                        If Not m_sqlOneRecordUpdateCommand Is Nothing Then
                                            m_sqlOneRecordUpdateCommand.CommandText = AlarmTableName
                                            m_sqlOneRecordUpdateCommand.Parameters.Clear()
                                            m_sqlOneRecordUpdateCommand.Parameters.AddWithValue("@AlarmID", TagPath)
                                            m_sqlOneRecordUpdateCommand.Parameters.AddWithValue("@AckedUser", updateAckedUser)
                                            m_sqlOneRecordUpdateCommand.Parameters.AddWithValue("@AlarmText", updateAlarmText)
                                            m_sqlOneRecordUpdateCommand.Parameters.AddWithValue("@AlarmComment", updateComment)
                                            m_sqlOneRecordUpdateCommand.Transaction = m_sqlTransaction
                                            m_sqlOneRecordUpdateCommand.ExecuteNonQuery()
                                            FENREVELAlarmLog.AlarmLogRowsUpdated.Add(1)
                                            NumRecsUpdated += 1
                                        Else
                                            needsRecordInsert = True
                                        End If
                                    Else
                                        needsRecordInsert = True
                                    End If
                                End If
                            Catch ex As Exception
                                ' A failed update falls back to an insert, except when the message
                                ' contains "out-of-range value". In that case the record is
                                ' neither updated nor inserted, and the loop moves on. The error
                                ' is logged with the SQL text either way.
                                If Not ex.Message.Contains("out-of-range value") Then
                                    needsRecordInsert = True
                                End If
                                If FENREVELLogs.m_LogErrors Then
                                    FENREVELLogs.LogError("ClassAlarmDBConn: ProcessValues: Error updating one record: " _
                                        & m_Name & " Exception: " & ex.Message & vbCrLf & AlarmTableName)
                                End If
                            End Try

                        Else 'End the check update and start the insert record
                            needsRecordInsert = True
                        End If

                        ' The insert binds values by position into the prepared command of the
                        ' active provider. Fields 0 to 9 go to parameters 0 to 9. Parameter 10
                        ' takes field 15, parameters 11 to 13 take fields 10 to 12, parameters 14
                        ' and 15 take fields 13 and 14, and parameters 16 and 17 take fields 16
                        ' and 17. A missing field becomes DBNull.
                        If needsRecordInsert = True Then
                            Try
                                'TagPath
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 0) Is Nothing Then
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(0).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(0).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(0).Value = DBNull.Value
                                    End If
                                Else
                                    ' Text fields 0, 1, 2, 4, 13, 14, 16, 17 and 26 are cut to 254
                                    ' characters when longer than 255. Flags, numbers and dates
                                    ' are handled separately.
                                    StringValue = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 0), String)
                                    If StringValue.Length > 255 Then
                                        StringValue = StringValue.Substring(0, 254)
                                    End If
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(0).Value = StringValue
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(0).Value = StringValue
                                    Else
                                        m_cmd.Parameters(0).Value = StringValue
                                    End If

                                End If

                                'Authority
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 1) Is Nothing Then
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(1).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(1).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(1).Value = DBNull.Value
                                    End If
                                Else
                                    StringValue = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 1), String)
                                    If StringValue.Length > 255 Then
                                        StringValue = StringValue.Substring(0, 254)
                                    End If
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(1).Value = StringValue
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(1).Value = StringValue
                                    Else
                                        m_cmd.Parameters(1).Value = StringValue
                                    End If
                                End If

                                'AlarmID
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 2) Is Nothing Then
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(2).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(2).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(2).Value = DBNull.Value
                                    End If
                                Else
                                    StringValue = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 2), String)
                                    If StringValue.Length > 255 Then
                                        StringValue = StringValue.Substring(0, 254)
                                    End If
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(2).Value = StringValue
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(2).Value = StringValue
                                    Else
                                        m_cmd.Parameters(2).Value = StringValue
                                    End If
                                End If

                                'AlarmInstance
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 3) Is Nothing Then
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(3).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(3).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(3).Value = DBNull.Value
                                    End If
                                Else
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        ' Field 3 and the other non-text fields are passed as raw
                                        ' objects, so the provider converts them to each
                                        ' parameter's type when the command runs. A value it
                                        ' cannot convert throws inside this Try and is handled by
                                        ' its Catch.
                                        m_mySQLCmd.Parameters(3).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 3)
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                           m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(3).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 3)
                                    Else
                                        m_cmd.Parameters(3).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 3)
                                    End If
                                End If

                                'AlarmText
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 4) Is Nothing Then
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(4).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(4).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(4).Value = DBNull.Value
                                    End If
                                Else
                                    StringValue = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 4), String)
                                    If StringValue.Length > 255 Then
                                        StringValue = StringValue.Substring(0, 254)
                                    End If
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(4).Value = StringValue
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(4).Value = StringValue
                                    Else
                                        m_cmd.Parameters(4).Value = StringValue
                                    End If
                                End If

                                'Active
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 5) Is Nothing Then
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(5).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(5).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(5).Value = DBNull.Value
                                    End If
                                Else
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        ' With OEM_ZALDETOR set, the Boolean is written as 1
                                        ' or 0 instead of the Boolean value; Acked follows the
                                        ' same rule.
                                        If OEM_ZALDETOR Then
                                            If CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 5), Boolean) Then
                                                m_mySQLCmd.Parameters(5).Value = 1
                                            Else
                                                m_mySQLCmd.Parameters(5).Value = 0
                                            End If
                                        Else
                                            m_mySQLCmd.Parameters(5).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 5)
                                        End If
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        If OEM_ZALDETOR Then
                                            If CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 5), Boolean) Then
                                                m_sqlcmd.Parameters(5).Value = 1
                                            Else
                                                m_sqlcmd.Parameters(5).Value = 0
                                            End If
                                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                                            If CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 5), Boolean) Then
                                                m_sqlcmd.Parameters(5).Value = 1
                                            Else
                                                m_sqlcmd.Parameters(5).Value = 0
                                            End If
                                        Else
                                            m_sqlcmd.Parameters(5).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 5)
                                        End If
                                    Else
                                        ' On the generic command, Oracle always receives 1 or
                                        ' 0. Access and ODBC receive the raw row value unless
                                        ' OEM_ZALDETOR is set.
                                        If OEM_ZALDETOR Then
                                            If CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 5), Boolean) Then
                                                m_cmd.Parameters(5).Value = 1
                                            Else
                                                m_cmd.Parameters(5).Value = 0
                                            End If
                                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                                            If CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 5), Boolean) Then
                                                m_cmd.Parameters(5).Value = 1
                                            Else
                                                m_cmd.Parameters(5).Value = 0
                                            End If
                                        Else
                                            m_cmd.Parameters(5).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 5)
                                        End If
                                    End If
                                End If

                                'Acked
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 6) Is Nothing Then
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(6).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(6).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(6).Value = DBNull.Value
                                    End If
                                Else
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        If OEM_ZALDETOR Then
                                            If CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 6), Boolean) Then
                                                m_mySQLCmd.Parameters(6).Value = 1
                                            Else
                                                m_mySQLCmd.Parameters(6).Value = 0
                                            End If
                                        Else
                                            m_mySQLCmd.Parameters(6).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 6)
                                        End If
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                    m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        If OEM_ZALDETOR Then
                                            If CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 6), Boolean) Then
                                                m_sqlcmd.Parameters(6).Value = 1
                                            Else
                                                m_sqlcmd.Parameters(6).Value = 0
                                            End If
                                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                                            If CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 6), Boolean) Then
                                                m_sqlcmd.Parameters(6).Value = 1
                                            Else
                                                m_sqlcmd.Parameters(6).Value = 0
                                            End If
                                        Else
                                            m_sqlcmd.Parameters(6).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 6)
                                        End If
                                    Else
                                        If OEM_ZALDETOR Then
                                            If CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 6), Boolean) Then
                                                m_cmd.Parameters(6).Value = 1
                                            Else
                                                m_cmd.Parameters(6).Value = 0
                                            End If
                                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                                            If CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 6), Boolean) Then
                                                m_cmd.Parameters(6).Value = 1
                                            Else
                                                m_cmd.Parameters(6).Value = 0
                                            End If
                                        Else
                                            m_cmd.Parameters(6).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 6)
                                        End If
                                    End If
                                End If

                                'Audible
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 7) Is Nothing Then
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(7).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(7).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(7).Value = DBNull.Value
                                    End If
                                Else
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(7).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 7)
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(7).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 7)
                                    Else
                                        m_cmd.Parameters(7).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 7)
                                    End If
                                End If

                                'Suppressed
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 8) Is Nothing Then
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(8).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(8).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(8).Value = DBNull.Value
                                    End If
                                Else
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(8).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 8)
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(8).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 8)
                                    Else
                                        m_cmd.Parameters(8).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 8)
                                    End If
                                End If

                                'ClearedValue
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 9) Is Nothing Then
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(9).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(9).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(9).Value = DBNull.Value
                                    End If
                                Else
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(9).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 9)
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                       m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(9).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 9)
                                    Else
                                        m_cmd.Parameters(9).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 9)
                                    End If
                                End If

                                'Value Type is CDT
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 15) Is Nothing Then 'ValueTypeIsCDT
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(10).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(10).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(10).Value = DBNull.Value
                                    End If
                                Else
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(10).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 15)
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(10).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 15)
                                    Else
                                        m_cmd.Parameters(10).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 15)
                                    End If
                                End If

                                'AlarmDateTime
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 10) Is Nothing Then
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(11).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(11).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(11).Value = DBNull.Value
                                    End If
                                Else
                                    Try
                                        ' The alarm time falls back to the current time on a bad
                                        ' value or a year before 1800, as in the update path.
                                        ' dataValueDateOff is a plain copy, so Access receives the
                                        ' same value as the other providers.
                                        dataValueDate = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 10), Date)
                                    Catch
                                        If ModuleCommon.TimeStampIsUTC Then
                                            dataValueDate = System.DateTime.UtcNow
                                        Else
                                            dataValueDate = System.DateTime.Now
                                        End If
                                    End Try
                                    If dataValueDate.Year < 1800 Then
                                        If ModuleCommon.TimeStampIsUTC Then
                                            dataValueDate = System.DateTime.UtcNow
                                        Else
                                            dataValueDate = System.DateTime.Now
                                        End If
                                    End If
                                    dataValueDateOff = dataValueDate
                                    If m_Provider = DBProviderTypes.MSAccess Then
                                        m_cmd.Parameters(11).Value = dataValueDateOff
                                    ElseIf m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(11).Value = dataValueDate
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                    m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(11).Value = dataValueDate
                                    Else
                                        m_cmd.Parameters(11).Value = dataValueDate
                                    End If
                                End If

                                'ClearedDateTime
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 11) Is Nothing Then
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(12).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                    m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(12).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(12).Value = DBNull.Value
                                    End If
                                Else
                                    ' An alarm that has not cleared yet arrives with field 11
                                    ' empty and is stored as NULL. The fallback to the current
                                    ' time applies only to a value that is present but cannot be
                                    ' used.
                                    Try
                                        dataValueDate = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 11), Date)
                                    Catch
                                        If ModuleCommon.TimeStampIsUTC Then
                                            dataValueDate = System.DateTime.UtcNow
                                        Else
                                            dataValueDate = System.DateTime.Now
                                        End If
                                    End Try
                                    If dataValueDate.Year < 1800 Then
                                        If ModuleCommon.TimeStampIsUTC Then
                                            dataValueDate = System.DateTime.UtcNow
                                        Else
                                            dataValueDate = System.DateTime.Now
                                        End If
                                    End If
                                    dataValueDateOff = dataValueDate
                                    If m_Provider = DBProviderTypes.MSAccess Then
                                        m_cmd.Parameters(12).Value = dataValueDateOff
                                    ElseIf m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(12).Value = dataValueDate
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(12).Value = dataValueDate
                                    Else
                                        m_cmd.Parameters(12).Value = dataValueDate
                                    End If
                                End If

                                'AckedDateTime
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 12) Is Nothing Then
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(13).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(13).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(13).Value = DBNull.Value
                                    End If
                                Else
                                    Try
                                        dataValueDate = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 12), Date)
                                    Catch
                                        If ModuleCommon.TimeStampIsUTC Then
                                            dataValueDate = System.DateTime.UtcNow
                                        Else
                                            dataValueDate = System.DateTime.Now
                                        End If
                                    End Try
                                    If dataValueDate.Year < 1800 Then
                                        If ModuleCommon.TimeStampIsUTC Then
                                            dataValueDate = System.DateTime.UtcNow
                                        Else
                                            dataValueDate = System.DateTime.Now
                                        End If
                                    End If
                                    dataValueDateOff = dataValueDate
                                    If m_Provider = DBProviderTypes.MSAccess Then
                                        m_cmd.Parameters(13).Value = dataValueDateOff
                                    ElseIf m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(13).Value = dataValueDate
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(13).Value = dataValueDate
                                    Else
                                        m_cmd.Parameters(13).Value = dataValueDate
                                    End If
                                End If

                                'AckedUser
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 13) Is Nothing Then
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(14).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(14).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(14).Value = DBNull.Value
                                    End If
                                Else
                                    StringValue = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 13), String)
                                    If StringValue.Length > 255 Then
                                        StringValue = StringValue.Substring(0, 254)
                                    End If
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(14).Value = StringValue
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(14).Value = StringValue
                                    Else
                                        m_cmd.Parameters(14).Value = StringValue
                                    End If
                                End If

                                'AlarmOrigin
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 14) Is Nothing Then
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(15).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(15).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(15).Value = DBNull.Value
                                    End If
                                Else
                                    StringValue = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 14), String)
                                    If StringValue.Length > 255 Then
                                        StringValue = StringValue.Substring(0, 254)
                                    End If
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(15).Value = StringValue
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(15).Value = StringValue
                                    Else
                                        m_cmd.Parameters(15).Value = StringValue
                                    End If
                                End If

                                'AlarmClass
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 16) Is Nothing Then
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(16).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(16).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(16).Value = DBNull.Value
                                    End If
                                Else
                                    StringValue = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 16), String)
                                    If StringValue.Length > 255 Then
                                        StringValue = StringValue.Substring(0, 254)
                                    End If
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(16).Value = StringValue
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(16).Value = StringValue
                                    Else
                                        m_cmd.Parameters(16).Value = StringValue
                                    End If
                                End If

                                'AlarmComment
                                If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 17) Is Nothing Then
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(17).Value = DBNull.Value
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(17).Value = DBNull.Value
                                    Else
                                        m_cmd.Parameters(17).Value = DBNull.Value
                                    End If
                                Else
                                    StringValue = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 17), String)
                                    If StringValue.Length > 255 Then
                                        StringValue = StringValue.Substring(0, 254)
                                    End If
                                    If m_Provider = DBProviderTypes.mySQL Then
                                        m_mySQLCmd.Parameters(17).Value = StringValue
                                    ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        m_sqlcmd.Parameters(17).Value = StringValue
                                    Else
                                        m_cmd.Parameters(17).Value = StringValue
                                    End If
                                End If
                                'ZALDETOR Alarm Handler
                                If m_ZALDETORGarvaRen Then
                                    'OpHours
                                    If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 18) Is Nothing Then
                                        ' Fields and parameters 18 to 26 are used only when
                                        ' m_ZALDETORGarvaRen is set. The insert command then
                                        ' needs 27 parameters, or Parameters(26) fails.
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(18).Value = DBNull.Value
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(18).Value = DBNull.Value
                                        Else
                                            m_cmd.Parameters(18).Value = DBNull.Value
                                        End If
                                    Else
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(18).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 18)
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(18).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 18)
                                        Else
                                            m_cmd.Parameters(18).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 18)
                                        End If
                                    End If

                                    'AlarmCount
                                    If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 19) Is Nothing Then
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(19).Value = DBNull.Value
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(19).Value = DBNull.Value
                                        Else
                                            m_cmd.Parameters(19).Value = DBNull.Value
                                        End If
                                    Else
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(19).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 19)
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(19).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 19)
                                        Else
                                            m_cmd.Parameters(19).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 19)
                                        End If
                                    End If

                                    'IRIdent
                                    If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 20) Is Nothing Then
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(20).Value = DBNull.Value
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(20).Value = DBNull.Value
                                        Else
                                            m_cmd.Parameters(20).Value = DBNull.Value
                                        End If
                                    Else
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(20).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 20)
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(20).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 20)
                                        Else
                                            m_cmd.Parameters(20).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 20)
                                        End If
                                    End If

                                    'IRWrOpId
                                    If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 21) Is Nothing Then
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(21).Value = DBNull.Value
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(21).Value = DBNull.Value
                                        Else
                                            m_cmd.Parameters(21).Value = DBNull.Value
                                        End If
                                    Else
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(21).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 21)
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(21).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 21)
                                        Else
                                            m_cmd.Parameters(21).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 21)
                                        End If
                                    End If

                                    'IRId
                                    If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 22) Is Nothing Then
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(22).Value = DBNull.Value
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(22).Value = DBNull.Value
                                        Else
                                            m_cmd.Parameters(22).Value = DBNull.Value
                                        End If
                                    Else
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(22).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 22)
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(22).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 22)
                                        Else
                                            m_cmd.Parameters(22).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 22)
                                        End If
                                    End If

                                    'IRAck
                                    If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 23) Is Nothing Then
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(23).Value = DBNull.Value
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(23).Value = DBNull.Value
                                        Else
                                            m_cmd.Parameters(23).Value = DBNull.Value
                                        End If
                                    Else
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(23).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 23)
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(23).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 23)
                                        Else
                                            m_cmd.Parameters(23).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 23)
                                        End If
                                    End If

                                    'IRAckTime
                                    If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 24) Is Nothing Then
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(24).Value = DBNull.Value
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(24).Value = DBNull.Value
                                        Else
                                            m_cmd.Parameters(24).Value = DBNull.Value
                                        End If
                                    Else
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(24).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 24)
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(24).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 24)
                                        Else
                                            m_cmd.Parameters(24).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 24)
                                        End If
                                    End If

                                    'IRCleared
                                    If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 25) Is Nothing Then
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(25).Value = DBNull.Value
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(25).Value = DBNull.Value
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(25).Value = DBNull.Value
                                        Else
                                            m_cmd.Parameters(25).Value = DBNull.Value
                                        End If
                                    Else
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(25).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 25)
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                        m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(25).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 25)
                                        Else
                                            m_cmd.Parameters(25).Value = row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 25)
                                        End If
                                    End If

                                    'IRClearedTime
                                    If row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 26) Is Nothing Then
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(26).Value = DBNull.Value
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(26).Value = DBNull.Value
                                        Else
                                            m_cmd.Parameters(26).Value = DBNull.Value
                                        End If
                                    Else
                                        ' IRClearedTime is written as text cut to 254 characters,
                                        ' unlike the other extra fields before it, which are
                                        ' passed as raw values.
                                        StringValue = CType(row(m_NumberOfWriteHeaderRows + j * m_NumberOfAlarmFields + 26), String)
                                        If StringValue.Length > 255 Then
                                            StringValue = StringValue.Substring(0, 254)
                                        End If
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            m_mySQLCmd.Parameters(26).Value = StringValue
                                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            m_sqlcmd.Parameters(26).Value = StringValue
                                        Else
                                            m_cmd.Parameters(26).Value = StringValue
                                        End If
                                    End If
                                End If
                                ' One insert per record, inside the current batch transaction.
                                ' Each success counts one inserted row for the metric and one for
                                ' NumRecsUpdated.
                                If m_Provider = DBProviderTypes.mySQL Then
                                    m_mySQLCmd.ExecuteNonQuery()
                                ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                 m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                    m_sqlcmd.ExecuteNonQuery()
                                Else
                                    m_cmd.ExecuteNonQuery()
                                End If
                                FENREVELAlarmLog.AlarmLogRowsInserted.Add(1)
                                NumRecsUpdated += 1

                                'this is only executed if the above code is working.
                                'This cleans the system up at start-up
                                If m_LastAlarmState = True Then
                                    ' This inactive "Started" alarm answers the active error alarm
                                    ' raised when the insert command was missing. Resetting
                                    ' m_LastAlarmState means it is sent only once per error.
                                    Dim receivedAlarm As ClassAlarmToProcess
                                    If ModuleCommon.TimeStampIsUTC Then
                                        receivedAlarm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB",
                                            "System",
                                            "System",
                                            0,
                                            m_Name & " DB Alarm Logging Started",
                                            False,
                                            0.0,
                                            System.DateTime.UtcNow,
                                            0,
                                            False,
                                            False)
                                    Else
                                        receivedAlarm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB",
                                            "System",
                                            "System",
                                            0,
                                            m_Name & " DB Alarm Logging Started",
                                            False,
                                            0.0,
                                            System.DateTime.Now,
                                            0,
                                            False,
                                            False)
                                    End If

                                    SyncLock (FENREVELAlarms.AlarmsToProcessQueue)
                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(receivedAlarm)
                                    End SyncLock
                                    m_LastAlarmState = False
                                End If
                            Catch ex As Exception
                                'Check for error due to invalid character or overflow, for these skip to next record
                                FENREVELAlarmLog.AlarmLogWriteErrors.Add(1)
                                ' The messages INVALID CHARACTER and OVERFLOW, compared in full
                                ' and ignoring case, skip only this record, and the batch goes on.
                                ' Any other error sets ErrorWritingValues and leaves the For loop,
                                ' so the open batch is rolled back after the loop.
                                FENREVELLogs.LogError(ex, "")
                                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: ProcessValues: Error writing values: " & m_Name _
                                & " Exception: " & ex.Message)
                                Select Case ex.Message.ToUpper
                                    Case "INVALID CHARACTER", "OVERFLOW"
                                    'do not set the connection state to error since records are being written.
                                    Case Else
                                        m_ConnectionState = ConnectionStateTypes.ErrorWritingValues
                                        Exit For
                                End Select
                            End Try  'end of try for inserting one record into database
                        End If 'end of needs record insert
                    End If 'end of skipValue test

                    ' Batch commit: after every WriteTransactionRows records, except after the
                    ' packet's last record, the batch is committed and the progress saved.
                    ' Example: with WriteTransactionRows at 100 and i = 250, commits follow j = 99
                    ' and j = 199, recording 100 and then 200 rows. Records 200 to 249 are
                    ' committed after the loop, which also clears the markers.
                    localWriteCounter += 1
                    If localWriteCounter >= WriteTransactionRows AndAlso j < i - 1 Then
                        localWriteCounter = 0
                        If CommitWriteTransaction() Then
                            ' Mark the rows committed so far so an interrupted packet continues after them
                            m_PartialPacket = row
                            m_PartialPacketRowsCommitted = j + 1
                            ' The time budget is checked only at these commit points and only for
                            ' queue packets. When the budget is exceeded, the loop stops with no
                            ' transaction open, and the packet keeps both its place in the queue
                            ' and its recorded progress for the next pass.
                            If readFromQueue Then
                                If System.Diagnostics.Stopwatch.GetElapsedTime(startTime).TotalMilliseconds > WritePassBudgetMs Then
                                    passBudgetExceeded = True
                                    Exit For
                                End If
                            End If
                            BeginWriteTransaction()
                        Else
                            ' A failed commit marks the connection as in error. The code after the
                            ' loop then rolls back and returns without dequeuing the packet.
                            m_ConnectionState = ConnectionStateTypes.ErrorWritingValues
                            Exit For
                        End If
                    End If
                Next j 'end of for j loop for inserting one record

                ' With the connection still open, the final batch is committed, and on success the
                ' packet is complete and its partial markers are cleared. When the loop ended on
                ' an error, the open batch is rolled back, so only rows committed at earlier batch
                ' boundaries remain.
                If m_ConnectionState = ConnectionStateTypes.Open Then
                    If passBudgetExceeded Then Exit While
                    If CommitWriteTransaction() Then
                        ' Mark the current batch as fully committed
                        m_PartialPacket = Nothing
                        m_PartialPacketRowsCommitted = 0
                    Else
                        m_ConnectionState = ConnectionStateTypes.ErrorWritingValues
                    End If
                Else
                    RollbackWriteTransaction()
                End If

                'If an error occurs then
                If m_ConnectionState <> ConnectionStateTypes.Open Then
                    ' Error exit: the packet stays where it was, at the head of the queue or in
                    ' the buffer file, for a later pass. With disk buffering on, the queue is left
                    ' whole. With buffering off and the packet read from the queue, the queue is
                    ' cut down to MaximumAlarmLoggingRecords packets from its oldest end.
                    If FENREVELStoreAndForward.StoreDataLogBufferToDisk = False AndAlso
                        ModuleCommon.SystemWarningAlarmBufferToDisk = False Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "Alarm Buffering", "AlarmLog", "Warning", 1, "Use Configure-Options-Data Buffering to define Data Buffer To Disk.", False, False, "", New StackFrame(0, True))
                        SystemWarningAlarmBufferToDisk = True
                    End If

                    If FENREVELStoreAndForward.StoreDataLogBufferToDisk = True Or
                        m_DataQueue.Count <= ModuleCommon.MaximumAlarmLoggingRecords Then
                    Else

                        ' shrink the queue
                        ' Remove oldest entries with a speed that catches up
                        If readFromQueue Then
                            Dim localDequeueValue As Object
                            While (m_DataQueue.Count > ModuleCommon.MaximumAlarmLoggingRecords)
                                localDequeueValue = Nothing
                                m_DataQueue.TryDequeue(localDequeueValue)
                                row = CType(localDequeueValue, Object())
                            End While
                        End If
                    End If
                    Exit Sub
                End If

                ' Successfully inserted or updated all rows
                If i > 0 Then

                    ' After a successful queue packet, this connection leaves
                    ' ListOfAConnsBuffering. If no connection is left in the list, the shared
                    ' buffering flag is cleared and "completed" is logged.
                    If readFromQueue Then

                        SyncLock (ModuleCommon.m_OPCSystemsDatabase.ListOfAConnsBuffering)
                            If ModuleCommon.m_OPCSystemsDatabase.ListOfAConnsBuffering.ContainsKey(m_Name) Then
                                ModuleCommon.m_OPCSystemsDatabase.ListOfAConnsBuffering.Remove(m_Name)
                            End If
                        End SyncLock

                        'If the list of connections buffering to disk = 0 then set the buffering is active flag to false.
                        If ModuleCommon.m_OPCSystemsDatabase.AlarmBufferingIsActive AndAlso
                            ModuleCommon.m_OPCSystemsDatabase.ListOfAConnsBuffering.Count < 1 Then
                            ModuleCommon.m_OPCSystemsDatabase.AlarmBufferingIsActive = False

                            FENREVELLogs.LogSystemError(0, False, "Alarm Buffering", "AlarmLog",
                                "State", 1, "Alarm Buffering is completed", True, False, "")
                        End If
                        Dim tempObject As Object = Nothing
                        ' This removes the packet that was peeked at the start of the iteration,
                        ' now that all its rows are committed.
                        m_DataQueue.TryDequeue(tempObject)
                        row = CType(tempObject, Object())
                    End If

                    ' A successful disk packet deletes nothing yet. The file is only marked here
                    ' and is deleted after the loop. Any error exit before then keeps the whole
                    ' file for a later pass.
                    If ReadDataFromDisk Then
                        removeReadFile = True
                    End If
                    ' Table errors flagged by a failed disk move are cleared after the next
                    ' successful packet from either source.
                    If (readFromQueue Or ReadDataFromDisk) AndAlso m_NeedsClearTableSystemErrors Then
                        ClearSystemErrorsForTable(False)
                    End If
                End If

                ' Between packets, the queue loop also stops once the pass budget is spent. The
                ' remaining packets wait for the next pass.
                If readFromQueue Then
                    If System.Diagnostics.Stopwatch.GetElapsedTime(startTime).TotalMilliseconds > WritePassBudgetMs Then
                        Exit While 'End this pass
                    End If
                End If
            End While

            ' The duration covers the whole pass up to this point, including any disk file drained
            ' without the budget.
            If NumRecsUpdated > 0 Then
                FENREVELAlarmLog.AlarmLogDBPassMs.Record(System.Diagnostics.Stopwatch.GetElapsedTime(startTime).TotalMilliseconds)
            End If

            ' The finished file is removed from the list and deleted, and errors from either step
            ' are ignored. RemoveAt(0) relies on FilePath having been taken from index 0 of the
            ' same list.
            If removeReadFile = True Then
                'Remove the disk buffer and the file path
                Try
                    BufferredFileNames.RemoveAt(0)
                Catch
                End Try
                Try
                    File.Delete(FilePath)
                Catch
                End Try
            End If
            ' Old rows are deleted at most once per day. m_LastDayRemoved holds the day of the
            ' month of the last attempt, UTC or local per TimeStampIsUTC. Example: after a run on
            ' day 14, the first open pass on day 15 deletes and stores 15, and later passes that
            ' day skip.
            If m_RemoveOldData Then
                Dim RemoveData As Boolean = False
                If TimeStampIsUTC Then
                    If m_LastDayRemoved <> System.DateTime.UtcNow.Day Then
                        RemoveData = True
                    End If
                Else
                    If m_LastDayRemoved <> System.DateTime.Now.Day Then
                        RemoveData = True
                    End If
                End If
                ' Deletion needs an open connection. While the connection is closed the day is not
                ' stored, so the next open pass tries again. Because the day is stored before the
                ' delete runs, a failed delete waits until the day changes.
                If RemoveData AndAlso m_ConnectionState = ConnectionStateTypes.Open Then
                    If TimeStampIsUTC Then
                        m_LastDayRemoved = System.DateTime.UtcNow.Day
                    Else
                        m_LastDayRemoved = System.DateTime.Now.Day
                    End If
                    Try
                        ' MySQL and SQL Server reuse a command created on first use. Oracle builds
                        ' a new OracleCommand for each delete and disposes of it with Using.
                        If m_Provider = DBProviderTypes.mySQL Then
                            If m_mySQLUpdateCommand Is Nothing Then
                                m_mySQLUpdateCommand = New MySql.Data.MySqlClient.MySqlCommand
                                m_mySQLUpdateCommand.Connection = m_mySQLConn
                            End If
                        ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                            m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            If m_sqlUpdateCommand Is Nothing Then
                                m_sqlUpdateCommand = New SqlCommand
                                m_sqlUpdateCommand.Connection = m_sqlConnection
                            End If
                        End If
                        ' The cutoff is now minus m_RemoveOldDataDays. MySQL uses a date-only
                        ' literal, so with 30 days a pass at 15:00 deletes rows before
                        ' midnight at the start of the day 30 days back. Oracle keeps the time
                        ' of day and deletes rows older than 15:00 on that day. SQL Server,
                        ' Access and ODBC use FENREVELDataLog.SQLShortDateFormat.
                        Try
                            ' Oracle deletes from m_TableName rather than
                            ' m_TableNameCompleteFinal, the same table name its UPDATE text uses.
                            ' The other providers use the complete name.
                            Select Case m_Provider
                                Case DBProviderTypes.mySQL
                                    FinalSQLString = "DELETE FROM " & m_TableNameCompleteFinal
                                    If TimeStampIsUTC Then
                                        FinalSQLString += " WHERE AlarmDateTime < '" &
                                                (System.DateTime.UtcNow.AddDays(-m_RemoveOldDataDays)).ToString("yyyy-MM-dd") & "'"
                                    Else
                                        FinalSQLString += " WHERE AlarmDateTime < '" &
                                                (System.DateTime.Now.AddDays(-m_RemoveOldDataDays)).ToString("yyyy-MM-dd") & "'"
                                    End If
                                Case DBProviderTypes.MSAccess
                                    FinalSQLString = "DELETE FROM " & m_TableNameCompleteFinal
                                    If TimeStampIsUTC Then
                                        FinalSQLString += " WHERE [AlarmDateTime] < #" &
                                            (System.DateTime.UtcNow.AddDays(-m_RemoveOldDataDays)).ToString(FENREVELDataLog.SQLShortDateFormat) & "#"
                                    Else
                                        FinalSQLString += " WHERE [AlarmDateTime] < #" &
                                            (System.DateTime.Now.AddDays(-m_RemoveOldDataDays)).ToString(FENREVELDataLog.SQLShortDateFormat) & "#"
                                    End If
                                Case DBProviderTypes.ODBC
                                    FinalSQLString = "DELETE FROM " & m_TableNameCompleteFinal
                                    If TimeStampIsUTC Then
                                        FinalSQLString += " WHERE [AlarmDateTime] < #" &
                                            (System.DateTime.UtcNow.AddDays(-m_RemoveOldDataDays)).ToString(FENREVELDataLog.SQLShortDateFormat) & "#"
                                    Else
                                        FinalSQLString += " WHERE [AlarmDateTime] < #" &
                                            (System.DateTime.Now.AddDays(-m_RemoveOldDataDays)).ToString(FENREVELDataLog.SQLShortDateFormat) & "#"
                                    End If
                                Case DBProviderTypes.Oracle
                                    FinalSQLString = "DELETE FROM " & m_TableName
                                    If TimeStampIsUTC Then
                                        FinalSQLString += " WHERE AlarmDateTime < TO_DATE('" & (System.DateTime.UtcNow.AddDays(-m_RemoveOldDataDays)).ToString("MM-dd-yyyy HH:mm:ss") & "','MM-DD-YYYY HH24:MI:SS')"
                                    Else
                                        FinalSQLString += " WHERE AlarmDateTime < TO_DATE('" & (System.DateTime.Now.AddDays(-m_RemoveOldDataDays)).ToString("MM-dd-yyyy HH:mm:ss") & "','MM-DD-YYYY HH24:MI:SS')"
                                    End If
                                Case DBProviderTypes.SQLServer, DBProviderTypes.SQLServerDesktop_MDSE
                                    FinalSQLString = "DELETE FROM " & m_TableNameCompleteFinal
                                    If TimeStampIsUTC Then
                                        FinalSQLString += " WHERE [AlarmDateTime] < '" &
                                            (System.DateTime.UtcNow.AddDays(-m_RemoveOldDataDays)).ToString(FENREVELDataLog.SQLShortDateFormat) & "'"
                                    Else
                                        FinalSQLString += " WHERE [AlarmDateTime] < '" &
                                            (System.DateTime.Now.AddDays(-m_RemoveOldDataDays)).ToString(FENREVELDataLog.SQLShortDateFormat) & "'"
                                    End If
                            End Select
                            If m_Provider = DBProviderTypes.mySQL Then
                                If Not m_mySQLUpdateCommand Is Nothing Then
                                    m_mySQLUpdateCommand.CommandText = FinalSQLString
                                    m_mySQLUpdateCommand.ExecuteNonQuery()
                                End If
                            ElseIf m_Provider = DBProviderTypes.Oracle Then
                                If Not m_OraConn Is Nothing Then
                                    Using cmd_update As New Oracle.ManagedDataAccess.Client.OracleCommand(FinalSQLString, m_OraConn)
                                        cmd_update.ExecuteNonQuery()
                                    End Using
                                End If
                            ElseIf m_Provider = DBProviderTypes.SQLServer OrElse
                                m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                If Not m_sqlUpdateCommand Is Nothing Then
                                    m_sqlUpdateCommand.CommandText = FinalSQLString
                                    m_sqlUpdateCommand.ExecuteNonQuery()
                                End If
                            End If
                        Catch ex As Exception
                            ' A failing delete is only logged. The rows written earlier in this
                            ' pass are not affected.
                            If FENREVELLogs.m_LogErrors Then
                                FENREVELLogs.LogError("ClassAlarmDBConn: ProcessValues: Error removing records with Delete feature" & " Exception: " & ex.Message)
                            End If
                        End Try
                    Catch ex As Exception
                        If FENREVELLogs.m_LogErrors Then
                            FENREVELLogs.LogError("ClassAlarmDBConn: ProcessValues: Error setting up Delete feature" & " Exception: " & ex.Message)
                        End If
                    End Try
                End If
            End If 'remove old data

        Catch ex As Exception
            ' Any exception not handled further in lands here, such as a header cell that does not
            ' convert. The open batch is rolled back and the pass ends. Rows committed at earlier
            ' batch boundaries stay, and the partial markers still describe them.
            RollbackWriteTransaction()
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassAlarmDBConn: ProcessValues: " _
                & "Main Exception: " & ex.Message)
        End Try
    End Sub

End Class
