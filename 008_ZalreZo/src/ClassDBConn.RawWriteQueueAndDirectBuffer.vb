' Queues raw write batches for a logging group and sends them either to the database write path or
' to a disk buffer. UpdateRawWriteQueue adds batches under RawWriteValuesQueueLock.
' ProcessRawWriteQueue and CheckToBufferDirectly each take the whole queue under that lock by
' copying it and swapping in a new ConcurrentQueue, so each snapshot goes to one path only.
' ProcessRawWriteQueue passes its snapshot to SetWriteValues on a background task.
' CheckToBufferDirectly unpacks records into the paired m_DataQueue and m_UpdateQueue, then has
' ProcessDirectlyToFile write them to a store-and-forward file or trim them. Failure flags log an
' error once and a matching OK message on the next success.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.Json
Imports com.OAS.Data
Imports com.OAS.RaftRPC
Imports com.OAS.Tcp
Imports com.OAS.Utils
Imports com.OAS.WebSocket
Imports Microsoft.Azure.Amqp.Framing
Imports Microsoft.Azure.Devices
Imports Microsoft.Extensions.Logging
Imports MongoDB.Bson
Imports MongoDB.Bson.IO
Imports MongoDB.Driver
Imports MQTTnet.Packets
Imports Newtonsoft.Json.Linq
Imports OASDatabase.clsCreateQueryFromTemplate
Imports OASDriverTemplate

Partial Friend Class ClassDBConn


#Region "Variables or Properties"

    ''' <summary>
    ''' Guards every read, enqueue and swap of RawWriteValuesQueue in this file, so an enqueue from
    ''' UpdateRawWriteQueue cannot fall between the copy and the swap of a drain.
    ''' </summary>
    Private ReadOnly RawWriteValuesQueueLock As New Object


#End Region


    ''' <summary>
    ''' Adds one batch, which is an array of records in the layout SetWriteValues reads, and marks
    ''' the queue as holding values. Batches that arrive after closing has begun are dropped. The
    ''' flags are set after the lock is released, so a drain can run before WriteQueueHasValues
    ''' turns true.
    ''' </summary>
    Friend Sub UpdateRawWriteQueue(ByVal ArrayOfRawObjects() As Object)
        If FlagForClosing Then
            Exit Sub
        End If

        SyncLock RawWriteValuesQueueLock
            RawWriteValuesQueue.Enqueue(ArrayOfRawObjects)
        End SyncLock

        WaitingForUpdateRawWrite = False
        WriteQueueHasValues = True
    End Sub
    Friend Function IsMSMQ() As Boolean
        If m_Provider = DBProviderTypes.MSMQ Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Takes everything queued and writes it through SetWriteValues on a new task. WriteIsPending
    ''' makes later calls return at once while a write is in flight, until the task's continuation
    ''' clears it.
    ''' </summary>
    Friend Sub ProcessRawWriteQueue()

        If WriteIsPending Then Exit Sub
        If FlagForClosing Then Exit Sub
        WriteIsPending = True
        Dim tempObjects() As Object

        SyncLock RawWriteValuesQueueLock
            ' There is nothing to write, so the pending flag is released here, because no
            ' continuation will run to release it.
            If RawWriteValuesQueue.Count < 1 Then
                WriteIsPending = False
                WriteQueueHasValues = False
                Exit Sub
            End If
            SetWriteValuesPending = True
            ' Snapshot then replace: CopyTo fills the array in FIFO order, and the fresh queue
            ' takes new batches while the snapshot is written without the lock held.
            ReDim tempObjects(RawWriteValuesQueue.Count - 1)
            RawWriteValuesQueue.CopyTo(tempObjects, 0)
            RawWriteValuesQueue = New ConcurrentQueue(Of Object)
            WriteQueueHasValues = False
        End SyncLock


        Try
            ' The task is created first and started only after its continuation is attached.
            ' SetWriteValues gets the snapshot through the closure.
            Dim t As New Task(Sub() SetWriteValues(tempObjects))

            t.ContinueWith(Sub(tt As Task)
                               ' On success, a recovery message is logged only when the previous
                               ' write had failed. m_SystemErrorWrite1 makes the error and OK pair
                               ' log one message per change of state.
                               If tt.Status = TaskStatus.RanToCompletion Then
                                   If m_SystemErrorWrite1 Then
                                       m_SystemErrorWrite1 = False
                                       OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 001", 1, "ClassDBConn: SetWriteValuesComplete: Logging Group: " & m_Name & " ServerName: " & m_ServerName &
                                                   " Database: " & m_DatabaseName & " TableName: " & m_TableName, False, False, "")
                                   End If
                               Else
                                   Dim Msg As String
                                   ' A faulted task wraps the thrown exception in an
                                   ' AggregateException, so the message comes from InnerException.
                                   ' A cancelled task has no exception and gets a fixed text.
                                   If tt.Status = TaskStatus.Faulted Then
                                       Msg = tt.Exception.InnerException.Message
                                   Else
                                       Msg = "Unknown Exception"
                                   End If
                                   OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 001", 1, "ClassDBConn: SetWriteValuesComplete: Logging Group: " & m_Name & " ServerName: " & m_ServerName &
                                             " Database: " & m_DatabaseName & " TableName: " & m_TableName & " Exception: " & Msg, False, False, "", New StackFrame(0, True))
                                   m_SystemErrorWrite1 = True
                                   m_NeedsClearTableSystemErrors = True
                               End If

                               ' These flags are cleared whatever the outcome, so the next
                               ' ProcessRawWriteQueue call can start another write.
                               WriteIsPending = False
                               SetWriteValuesPending = False
                           End Sub)

            t.Start()

        Catch ex As Exception
            ' This runs only if creating or starting the task throws. The flag is cleared here so
            ' that later calls are not locked out.
            WriteIsPending = False
        End Try

    End Sub

    ''' <summary>
    ''' Drains the raw queue into the disk-buffer path instead of the database path. It acts when
    ''' more than 50 batches are queued, or when the last direct check is more than 60 seconds from
    ''' now in either direction, which also covers a clock that moved backwards.
    ''' </summary>
    Friend Sub CheckToBufferDirectly()

        If FlagForClosing Then
            Exit Sub
        End If

        Dim TimeCheck As Date = Date.UtcNow
        Dim ProcessDirect As Boolean = False

        ' Example: if the last check was 45 seconds ago and 30 batches are queued, ProcessDirect
        ' is False and 30 <= 50, so nothing happens. Once the last check is 61 seconds old, the 30
        ' batches are drained.
        If m_LastCheckBufferToWriteDirectlyTime < TimeCheck.AddSeconds(-60) Or m_LastCheckBufferToWriteDirectlyTime > TimeCheck.AddSeconds(60) Then
            ProcessDirect = True
        End If

        Dim BufferedRecords() As Object
        SyncLock RawWriteValuesQueueLock
            ' An empty queue clears the has-values flag even though nothing else is done.
            If RawWriteValuesQueue.Count < 1 Then
                WriteQueueHasValues = False
                Exit Sub
            End If

            If RawWriteValuesQueue.Count <= 50 And ProcessDirect = False Then
                Exit Sub
            End If

            ' This is the same copy-and-swap as in ProcessRawWriteQueue, so these batches will not
            ' also be written through SetWriteValues.
            ReDim BufferedRecords(RawWriteValuesQueue.Count - 1)
            RawWriteValuesQueue.CopyTo(BufferedRecords, 0)
            RawWriteValuesQueue = New ConcurrentQueue(Of Object)
            WriteQueueHasValues = False
        End SyncLock

        ' BufferHaveBeenProcessed records whether any non-empty batch was seen. The confirmation
        ' and error settings are reassigned for each record, so ProcessDirectlyToFile receives the
        ' values from the last record read.
        Dim BufferHaveBeenProcessed As Boolean = False
        Dim UseTagValueForConfirmation As Boolean = False
        Dim TagForConfirmation As String = ""
        Dim TagForErrors As String = ""
        Dim UseTagValueForErrors As Boolean = False
        Dim ConfirmWhenPLCHasReceived As Boolean = False

        Try

            ' Each batch is an array of records. Batches that are Nothing or empty are skipped.
            For Each singleBuffer As Object() In BufferedRecords
                Dim HasNoRecords As Boolean = False
                If singleBuffer Is Nothing Then
                    Continue For
                End If

                Dim NumberOfRecords As Integer = singleBuffer.GetLength(0)
                If NumberOfRecords < 1 Then
                    HasNoRecords = True
                End If

                If HasNoRecords Then
                    Continue For
                End If
                BufferHaveBeenProcessed = True
                For j As Integer = 0 To NumberOfRecords - 1
                    ' Record layout by index: 0 the values, 1 a confirm-on-read flag, 2 and 3 the
                    ' confirmation tag flag and name, 4 and 5 the error tag flag and name, 6 the
                    ' flat update triplets, 7 the any-update flag, 8 a confirmation flag that is
                    ' passed on as ConfirmWithSuccessWhenWrittenToBuffer.
                    Dim ArrayOfValues() As Object = singleBuffer(j)

                    Dim ArrayForProcess() As Object = ArrayOfValues(0)
                    Dim ConfirmWhenPLCHasRead As Boolean = ArrayOfValues(1)
                    UseTagValueForConfirmation = ArrayOfValues(2)
                    TagForConfirmation = ArrayOfValues(3)
                    UseTagValueForErrors = ArrayOfValues(4)
                    TagForErrors = ArrayOfValues(5)
                    Dim UpdateArray() As Object = ArrayOfValues(6)

                    ' UpdateArray holds triplets of a type flag, a query flag and a criteria
                    ' string, and m walks the flat array. A six-element array gives CInt(6 / 3) -
                    ' 1 = 1 as the upper bound, so two ClassUpdateQuery objects are built, from
                    ' elements 0 to 2 and 3 to 5.
                    Dim ArrayOfUpdateQueryArray(CInt(UpdateArray.GetLength(0) / 3) - 1) As ClassUpdateQuery
                    Dim m As Integer = 0
                    For l As Integer = 0 To ArrayOfUpdateQueryArray.GetLength(0) - 1
                        Dim TypeOfUpdate As Boolean = UpdateArray(m)
                        m += 1
                        Dim UpdateQueryArray As Boolean = UpdateArray(m)
                        m += 1
                        Dim UpdateCriteria As String = UpdateArray(m)
                        m += 1
                        ArrayOfUpdateQueryArray(l) = New ClassUpdateQuery(TypeOfUpdate, UpdateQueryArray, UpdateCriteria)
                    Next

                    Dim AtLeastOneRecordHasUpdate As Boolean = ArrayOfValues(7)
                    ConfirmWhenPLCHasReceived = ArrayOfValues(8)

                    ' This only queues the record. Nothing reaches disk until
                    ' ProcessDirectlyToFile runs after the loop.
                    ProcessValuesForDirectToFile(ArrayForProcess, ArrayOfUpdateQueryArray, AtLeastOneRecordHasUpdate)

                Next
            Next
            ' ProcessDirectlyToFile is called once for the whole drain. The timestamps restart the
            ' 60-second timer only when some record was actually queued.
            If BufferHaveBeenProcessed Then
                ProcessDirectlyToFile(UseTagValueForConfirmation, TagForConfirmation, UseTagValueForErrors, TagForErrors, ConfirmWhenPLCHasReceived)
                m_LastCheckBufferToWriteDirectlyTime = DateTime.UtcNow
                m_ProcessValuesLastWriteTime = DateTime.UtcNow
            End If

            If m_SystemErrorBuffer1 Then
                m_SystemErrorBuffer1 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Buffer - 001", 1, "ClassDBConn: CheckToBufferDirectly: Main OK", False, False, "")
            End If
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Buffer - 001", 1, "ClassDBConn: CheckToBufferDirectly: Main Exception: " & ex.Message,
                                            False, False, "", New StackFrame(0, True))
            m_SystemErrorBuffer1 = True
            m_NeedsClearTableSystemErrors = True
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the task started by ProcessRawWriteQueue. It unpacks each record in the same layout
    ''' CheckToBufferDirectly reads and hands it to ProcessValues. An exception ends the loop and is
    ''' logged here, so the task completes instead of faulting unless the logging itself throws.
    ''' </summary>
    Private Sub SetWriteValues(ByVal ArrayOfArrayOfRawObjects() As Object)
        If FlagForClosing Then
            Exit Sub
        End If

        Try
            For Each singleBuffer As Object() In ArrayOfArrayOfRawObjects
                Dim HasNoRecords As Boolean = False
                If singleBuffer Is Nothing Then
                    Continue For
                End If

                Dim NumberOfRecords As Integer = singleBuffer.GetLength(0)
                If NumberOfRecords < 1 Then
                    HasNoRecords = True
                End If

                If HasNoRecords Then
                    Continue For
                End If

                For j As Integer = 0 To NumberOfRecords - 1
                    Dim ArrayOfValues() As Object = singleBuffer(j)

                    Dim ArrayForProcess() As Object = ArrayOfValues(0)
                    Dim ConfirmWhenPLCHasRead As Boolean = ArrayOfValues(1)
                    Dim UseTagValueForConfirmation As Boolean = ArrayOfValues(2)
                    Dim TagForConfirmation As String = ArrayOfValues(3)
                    Dim UseTagValueForErrors As Boolean = ArrayOfValues(4)
                    Dim TagForErrors As String = ArrayOfValues(5)
                    Dim UpdateArray() As Object = ArrayOfValues(6)

                    Dim ArrayOfUpdateQueryArray(CInt(UpdateArray.GetLength(0) / 3) - 1) As ClassUpdateQuery
                    Dim m As Integer = 0
                    For l As Integer = 0 To ArrayOfUpdateQueryArray.GetLength(0) - 1
                        Dim TypeOfUpdate As Boolean = UpdateArray(m)
                        m += 1
                        Dim UpdateQueryArray As Boolean = UpdateArray(m)
                        m += 1
                        Dim UpdateCriteria As String = UpdateArray(m)
                        m += 1
                        ArrayOfUpdateQueryArray(l) = New ClassUpdateQuery(TypeOfUpdate, UpdateQueryArray, UpdateCriteria)
                    Next

                    Dim AtLeastOneRecordHasUpdate As Boolean = ArrayOfValues(7)
                    Dim ConfirmWithSuccessWhenWrittenToBuffer As Boolean = ArrayOfValues(8)

                    ' The leading True and trailing False are fixed for this path. Index 8 of the
                    ' record becomes ConfirmWithSuccessWhenWrittenToBuffer.
                    ProcessValues(True, ArrayForProcess, ConfirmWhenPLCHasRead, UseTagValueForConfirmation, TagForConfirmation, UseTagValueForErrors, TagForErrors, ArrayOfUpdateQueryArray, AtLeastOneRecordHasUpdate, ConfirmWithSuccessWhenWrittenToBuffer, False)
                Next
            Next

            If m_SystemErrorWrite3 Then
                m_SystemErrorWrite3 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 003", 3, "ClassDBConn: SetWriteValues: Main OK", False, False, "")
            End If
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 003", 3, "ClassDBConn: SetWriteValues: Main Exception: " & ex.Message,
                                            False, False, "", New StackFrame(0, True))
            m_SystemErrorWrite3 = True
        End Try


    End Sub

    ''' <summary>
    ''' Adds one record to m_DataQueue and its update queries to m_UpdateQueue under the same lock,
    ''' so the two queues stay aligned by position. Both arrays are copied first, so reassigning
    ''' elements in the caller's arrays later does not change the queued entries.
    ''' </summary>
    Private Sub ProcessValuesForDirectToFile(ByVal Values() As Object, ByVal UpdateQueryArray() As ClassUpdateQuery, ByVal AtLeastOneRecordHasUpdate As Boolean)
        If Values Is Nothing Then Exit Sub
        If Values.GetLength(0) < 1 Then Exit Sub

        If FlagForClosing Then Exit Sub


        SyncLock m_DataQueue
            Dim tmpValues(Values.GetLength(0) - 1) As Object
            Values.CopyTo(tmpValues, 0)
            m_DataQueue.Enqueue(tmpValues)

            Dim ArrayOfUpdateQueriesToPush(UpdateQueryArray.GetLength(0) - 1) As ClassUpdateQuery
            UpdateQueryArray.CopyTo(ArrayOfUpdateQueriesToPush, 0)

            m_UpdateQueue.Enqueue(ArrayOfUpdateQueriesToPush)
        End SyncLock

        ' This flag decides whether ProcessDirectlyToFile also writes the _Update file.
        If AtLeastOneRecordHasUpdate Then
            m_AtLeastOnceRecordContainsUpdate = True
        End If
    End Sub

    ''' <summary>
    ''' Stores the confirmation and error settings in fields, then disposes of the queued records.
    ''' With disk buffering on, it drains both queues into one data file, plus a companion _Update
    ''' file when any record had updates. With disk buffering off, it trims the queues to
    ''' MaximumDataLoggingRecords. When m_DoNotBufferOnError is set, the queued records are
    ''' discarded instead.
    ''' </summary>
    Private Sub ProcessDirectlyToFile(ByVal UseTagValueForConfirmation As Boolean, ByVal TagForConfirmation As String, ByVal UseTagValueForErrors As Boolean,
                                          ByVal TagForErrors As String, ByVal ConfirmWithSuccessWhenWrittenToBuffer As Boolean)
        Try
            If FlagForClosing Then
                Exit Sub
            End If

            m_UseTagValueForConfirmation = UseTagValueForConfirmation
            m_TagForConfirmation = TagForConfirmation

            m_UseTagValueForErrors = UseTagValueForErrors
            m_TagForErrors = TagForErrors

            m_ConfirmWithSuccessWhenWrittenToBuffer = ConfirmWithSuccessWhenWrittenToBuffer
            '-----------------------------------------------------------------------
            'Logging purposes only    DO NOT DELETE, copy and paste in Logging file
            If OASLogs.m_LogTransactionsDataLog = True Then
                ' Transaction logging covers every group when the group filter is empty, and
                ' otherwise only the named group.
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                    OASLogs.LogCustomString(m_Name, "ClassDBConn:ProcessDirectlyToFile")
                End If
            End If
            '-----------------------------------------------------------------------

            If m_DataQueue.Count < 1 Then Exit Sub
            If m_DoNotBufferOnError Then
                SyncLock m_DataQueue
                    ClearDataAndUpdateQueues()
                End SyncLock
            End If


            If OASStoreAndForward.StoreDataLogBufferToDisk And m_DoNotBufferOnError = False Then

                ' Both arrays start empty, so the GetLength test below is false when another
                ' caller emptied the queue first.
                Dim ArrayOfData(-1) As Object
                Dim ArrayOfUpdateQueryArray(-1) As Object

                SyncLock m_DataQueue
                    If m_DataQueue.Count > 0 Then
                        m_LastCheckBufferToWriteDirectlyTime = DateTime.UtcNow
                        m_ProcessValuesLastWriteTime = DateTime.UtcNow
                        ' Both queues are copied and cleared inside one lock, so ArrayOfData(i)
                        ' and ArrayOfUpdateQueryArray(i) belong to the same record.
                        ReDim ArrayOfData(m_DataQueue.Count - 1)
                        m_DataQueue.CopyTo(ArrayOfData, 0)

                        ReDim ArrayOfUpdateQueryArray(m_UpdateQueue.Count - 1)
                        m_UpdateQueue.CopyTo(ArrayOfUpdateQueryArray, 0)
                        ClearDataAndUpdateQueues()
                    End If
                End SyncLock

                If ArrayOfData.GetLength(0) > 0 Then
                    'Create File
                    Dim Now As Date
                    ' This local or UTC time only feeds the buffering timestamps kept on
                    ' m_OPCSystemsDatabase.
                    If TimeStampIsUTC Then
                        Now = DateTime.UtcNow
                    Else
                        Now = DateTime.Now
                    End If

                    ' InitialBufferTime is set only when buffering switches from inactive to
                    ' active, while LastBufferTime is updated for every file.
                    If m_OPCSystemsDatabase.DataBufferingIsActive = False Then
                        OASLogs.LogSystemErrorWithStack(0, True, "Data Buffering", "DataLog", "State", 1, "Data Buffering is started", False, False, "", New StackFrame(0, True))
                        m_OPCSystemsDatabase.InitialBufferTime = Now
                        m_OPCSystemsDatabase.DataBufferingIsActive = True
                    End If

                    ' SystemWarningDataBufferToDisk is shared with the branch below. It is set
                    ' when the disabled warning is logged and cleared here when the enabled
                    ' message is logged, so each message appears once per switch.
                    If SystemWarningDataBufferToDisk Then
                        OASLogs.LogSystemError(0, False, "Data Buffering", "DataLog", "Warning", 1, "Data Buffering To Disk is now enabled", False, False, "")
                        SystemWarningDataBufferToDisk = False
                    End If

                    m_OPCSystemsDatabase.LastBufferTime = Now

                    SyncLock m_OPCSystemsDatabase.ListOfDConnsBuffering
                        ' The ContainsKey check keeps the same group name from being added twice
                        ' when this group buffers again.
                        If m_OPCSystemsDatabase.ListOfDConnsBuffering.ContainsKey(m_Name) = False Then
                            m_OPCSystemsDatabase.ListOfDConnsBuffering.Add(m_Name, True)
                        End If
                    End SyncLock

                    ' The timestamp always comes from UTC to the second, whatever TimeStampIsUTC
                    ' says. A name already in use this second is waited out until the next second.
                    Dim Filename As String = FENREVELStoreAndForward.FreeDataLogBufferFileName(m_Name)
                    Try
                        Dim tmpStoreAndForwardPath As String = OASStoreAndForward.StoreDataLogBufferPathToUse
                        ' The data file holds the whole drained array as one byte block. The
                        ' update file uses the same name plus _Update, so the two can be matched
                        ' by name.
                        File.WriteAllBytes(tmpStoreAndForwardPath & Filename, ClassByteConvert.ToByte(ArrayOfData))
                        If m_AtLeastOnceRecordContainsUpdate Then
                            File.WriteAllBytes(tmpStoreAndForwardPath & Filename & "_Update", ClassByteConvert.ToByte(ArrayOfUpdateQueryArray))
                        End If
                        m_CheckBufferedState = True

                        If m_SystemErrorBuffer2 Then
                            m_SystemErrorBuffer2 = False
                            OASLogs.LogSystemError(0, False, "DataLog", SetName, "Buffer - 002", 2, "ClassDBConn: ProcessValues: StoreDataQueueToDisk for filename: " & Filename & " OK", False, False, "")
                        End If
                    Catch ex As Exception
                        ' The drained records go back in front of anything queued since, keeping
                        ' the data and update queues paired, so a later call writes them again.
                        RestoreQueuedItems(ArrayOfData, ArrayOfUpdateQueryArray)
                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Buffer - 002", 2, "ClassDBConn: ProcessValues: StoreDataQueueToDisk for filename: " & Filename & " Exception",
                                                        False, False, "", New StackFrame(0, True))
                        m_SystemErrorBuffer2 = True
                        m_NeedsClearTableSystemErrors = True
                    End Try


                End If
            ElseIf OASStoreAndForward.StoreDataLogBufferToDisk = False Then
                If m_DoNotBufferOnError = False Then
                    If SystemWarningDataBufferToDisk = False Then
                        OASLogs.LogSystemErrorWithStack(0, True, "Data Buffering", "DataLog", "Warning", 1, "Use Configure-Options-Data Buffering to define Data Buffer To Disk.", False, False, "", New StackFrame(0, True))
                        SystemWarningDataBufferToDisk = True
                    End If
                End If

                SyncLock m_DataQueue
                    If m_DoNotBufferOnError Then
                        ClearDataAndUpdateQueues()
                    Else
                        ' The oldest entries are dropped in pairs from both queues until at most
                        ' MaximumDataLoggingRecords remain. With a limit of 1000 and 1003 queued,
                        ' the three oldest records and their update entries are discarded.
                        Do While m_DataQueue.Count > MaximumDataLoggingRecords
                            Dim t1 As Object = Nothing
                            m_DataQueue.TryDequeue(t1)
                            Dim CurrentQueue As Object() = t1

                            Dim t2 As Object = Nothing
                            m_UpdateQueue.TryDequeue(t2)
                            Dim CurrentUpdateQueue As ClassUpdateQuery() = t2
                        Loop
                    End If
                End SyncLock
            End If

            If m_SystemErrorBuffer3 Then
                m_SystemErrorBuffer3 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Buffer - 003", 3, "ClassDBConn: ProcessValues: Main OK", False, False, "")
            End If
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Buffer - 003", 3, "ClassDBConn: ProcessValues: Main Exception",
                                            False, False, "", New StackFrame(0, True))
            m_SystemErrorBuffer3 = True
            m_NeedsClearTableSystemErrors = True
        End Try
    End Sub


#Region "NOT TO BE USED - New Writing Concept"

#End Region


End Class
