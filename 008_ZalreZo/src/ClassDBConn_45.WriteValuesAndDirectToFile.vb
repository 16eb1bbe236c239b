' Unpacks batches of raw write messages and passes each one to ProcessValues, then holds value
' rows and their update queries in two parallel queues until ProcessDirectlyToFile flushes them.
' m_DataQueue and m_UpdateQueue are always changed together under a lock on m_DataQueue, so entry
' N of one belongs with entry N of the other. ProcessDirectlyToFile drains both queues in one
' locked step and writes them to a buffer file on disk; if that write fails, RequeueBatch appends
' the batch back. When disk buffering is off, the queues are instead trimmed or cleared in memory.
' Error flags such as m_SystemErrorWrite3 remember a failure, so the next successful pass logs one
' recovery message.
Imports OASDBActivity_45

Partial Friend Class ClassDBConn_45
    Inherits ClassEnumerations_45

#Region "Private Properties Declaration"


#End Region

#Region "Delegate Destination Methods"
    ''' <summary>
    ''' Each outer element is an array of messages, and Nothing or empty elements are skipped. Each
    ''' message is a positional Object array: 0 raw values, 1 UTF-8 flag, 2 big-endian flag, 3 field
    ''' delimiter, 4-5 confirmation tag settings, 6 flat update-query data, 7-8 buffering options.
    ''' </summary>
    Private Sub SetWriteValuesOnConnection(ByVal ArrayOfArrayOfRawObjects As Object())
        If Me.FlagForClosing Then Exit Sub
        Try
            Dim EmptyArray As Boolean
            Dim RawObjects() As Object
            For Each RawObjects In ArrayOfArrayOfRawObjects
                EmptyArray = False
                If RawObjects Is Nothing Then EmptyArray = True
                ' If() short-circuits, so GetLength is never called on a Nothing element.
                Dim RangeOfRawObjects As Integer = If(EmptyArray, 0, RawObjects.GetLength(0))
                If RangeOfRawObjects < 1 Then EmptyArray = True
                If Not EmptyArray Then
                    For I As Integer = 0 To RangeOfRawObjects - 1

                        Dim MessageToDecode() As Object = RawObjects(I)
                        Dim RawBox() As Object = MessageToDecode(0)

                        Dim IsUTF8 As Boolean = MessageToDecode(1)
                        Dim IsBigEndian As Boolean = MessageToDecode(2)
                        Dim FieldDelimiter As String = MessageToDecode(3)
                        Dim UseTagValueForConfirmationLocal As Boolean = MessageToDecode(4)
                        Dim TagForConfirmationLocal As String = MessageToDecode(5)
                        Dim RawUpdateQueryArray() As Object = MessageToDecode(6)
                        ' Update queries arrive flattened as triples of activated flag, when flag
                        ' and query text; for example, 6 elements give RangeRawUpdateQueryArray =
                        ' 2. With 0 elements the array below is declared with bound -1 and is
                        ' simply empty.
                        Dim RangeRawUpdateQueryArray As Integer = CInt(RawUpdateQueryArray.GetLength(0) / 3)
                        ' I2 walks the flat array one element at a time while I1 counts whole
                        ' triples, so I2 always ends at 3 × RangeRawUpdateQueryArray.
                        Dim I2 As Integer = 0
                        Dim UpdateQueryArray(RangeRawUpdateQueryArray - 1) As ClassUpdateQuery_45
                        For I1 As Integer = 0 To RangeRawUpdateQueryArray - 1
                            Dim UpdateIsActivated As Boolean = RawUpdateQueryArray(I2)
                            I2 += 1
                            Dim UpdateWhen As Boolean = RawUpdateQueryArray(I2)
                            I2 += 1
                            Dim UpdateQuery As String = RawUpdateQueryArray(I2)
                            I2 += 1
                            UpdateQueryArray(I1) = New ClassUpdateQuery_45(UpdateIsActivated, UpdateWhen, UpdateQuery)
                        Next


                        Dim ConfirmWithSuccessWhenWrittenToBufferLocal As Boolean = MessageToDecode(7)
                        Dim DoNotBufferOnErrorLocal As Boolean = MessageToDecode(8)

                        Me.ProcessValues(True, RawBox, IsUTF8, IsBigEndian, FieldDelimiter, UseTagValueForConfirmationLocal, TagForConfirmationLocal, UpdateQueryArray, ConfirmWithSuccessWhenWrittenToBufferLocal, DoNotBufferOnErrorLocal, False)
                    Next
                End If
            Next
            ' Logs recovery only once, on the first successful call after an exception set the
            ' flag.
            If Me.m_SystemErrorWrite3 Then
                Me.m_SystemErrorWrite3 = False
                Call FENREVELLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 003", 3, "ClassDBConn: SetWriteValues: Main OK", False, False, "")
            End If
        Catch ex As Exception
            ' An exception abandons the remaining messages of this call; the flag makes the next
            ' successful call log "Main OK".
            Call FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 003", 3, "ClassDBConn: SetWriteValues: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            Me.m_SystemErrorWrite3 = True
        End Try
    End Sub

    Private Sub ProcessValuesForDirectToFile(ByVal Values() As Object, ByVal UpdateQueryArray() As ClassUpdateQuery_45, ByVal AtLeastOneRecordHasUpdate As Boolean)
        ' Nothing, an empty row or a closing connection leaves both queues untouched.
        If Values Is Nothing OrElse Values.GetLength(0) < 1 OrElse Me.FlagForClosing Then Exit Sub
        SyncLock m_DataQueue
            'two queues in sync insertions for data and updates
            Dim ValuesCloned(Values.GetLength(0) - 1) As Object
            Values.CopyTo(ValuesCloned, 0)
            Call Me.m_DataQueue.Enqueue(ValuesCloned)
            Dim UpdateQueryArrayCloned(UpdateQueryArray.GetLength(0) - 1) As ClassUpdateQuery_45
            UpdateQueryArray.CopyTo(UpdateQueryArrayCloned, 0)
            Call Me.m_UpdateQueue.Enqueue(UpdateQueryArrayCloned)
        End SyncLock
        ' Set outside the lock and never cleared here; it makes ProcessDirectlyToFile also write
        ' the "_Update" file.
        If AtLeastOneRecordHasUpdate Then Me.m_AtLeastOnceRecordContainsUpdate = True
    End Sub

    Private Sub ProcessDirectlyToFile(ByVal UseTagValueForConfirmation As Boolean, ByVal TagForConfirmation As String, ByVal UseTagValueForErrors As Boolean, ByVal TagForErrors As String, ByVal ConfirmWithSuccessWhenWrittenToBuffer As Boolean)
        Try
            If Me.FlagForClosing Then Exit Sub
            ' The options are stored before any early exit below, so they are updated even when
            ' there is nothing to flush.
            m_UseTagValueForConfirmation = UseTagValueForConfirmation
            m_TagForConfirmation = TagForConfirmation
            m_UseTagValueForErrors = UseTagValueForErrors
            m_TagForErrors = TagForErrors
            m_ConfirmWithSuccessWhenWrittenToBuffer = ConfirmWithSuccessWhenWrittenToBuffer
            If FENREVELLogs.m_LogTransactionsDataLog Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then FENREVELLogs.LogCustomString(Me.m_DBName, "ClassDBConn:ProcessDirectlyToFile", Nothing)
            End If

            ' An empty data queue means there is nothing to flush or trim.
            If m_DataQueue.Count < 1 Then Exit Sub

            ' With DoNotBufferOnError, queued rows are discarded rather than kept for a later
            ' retry.
            If Me.m_DoNotBufferOnError Then
                'do not buffer the data: clear the queues
                SyncLock Me.m_DataQueue
                    Call m_DataQueue.Clear()
                    Call m_UpdateQueue.Clear()
                End SyncLock
            End If

            If (FENREVELStoreAndForward.StoreDataLogBufferToDisk) And Not Me.m_DoNotBufferOnError Then
                'local variables for data
                Dim DataQueueToPass() As Object = Array.Empty(Of Object)()
                Dim DataQueueToPassUpdate() As Object = Array.Empty(Of Object)()

                ' Copying and clearing both queues inside one lock keeps their entries paired.
                ' Rows enqueued meanwhile wait for the next call, and the timestamps change only
                ' when data was taken.
                SyncLock Me.m_DataQueue
                    If Me.m_DataQueue.Count > 0 Then
                        m_LastCheckBufferToWriteDirectlyTime = Date.UtcNow
                        m_ProcessValuesLastWriteTime = Date.UtcNow
                        ReDim DataQueueToPass(Me.m_DataQueue.Count - 1)
                        Call Me.m_DataQueue.CopyTo(DataQueueToPass, 0)
                        Call Me.m_DataQueue.Clear()

                        ReDim DataQueueToPassUpdate(Me.m_UpdateQueue.Count - 1)
                        Call Me.m_UpdateQueue.CopyTo(DataQueueToPassUpdate, 0)
                        Call Me.m_UpdateQueue.Clear()
                    End If
                End SyncLock
                ' The array is still empty if the queue emptied between the unlocked count check
                ' and the lock.
                If DataQueueToPass.GetLength(0) > 0 Then
                    'start store block
                    Dim BufferTime As Date
                    ' TimeStampIsUTC selects the clock used for the shared buffering times.
                    If TimeStampIsUTC Then
                        BufferTime = Date.UtcNow
                    Else
                        BufferTime = Date.Now
                    End If
                    ' The start of buffering is logged once and fixes InitialBufferTime_45, while
                    ' LastBufferTime_45 below moves forward on every stored batch.
                    If Not ModuleOPCSystems_45.DataBufferingIsActive_45 Then
                        Call FENREVELLogs.LogSystemErrorWithStack(0, True, "Data Buffering", "DataLog", "State", 1, "Data Buffering is started", False, False, "", New StackFrame(0, True))
                        ModuleOPCSystems_45.InitialBufferTime_45 = BufferTime
                        ModuleOPCSystems_45.DataBufferingIsActive_45 = True
                    End If
                    If ModuleOPCSystems_45.SystemWarningDataBufferToDisk_45 Then
                        Call FENREVELLogs.LogSystemError(0, False, "Data Buffering", "DataLog", "Warning", 1, "Data Buffering To Disk is now enabled", False, False, "")
                        ModuleOPCSystems_45.SystemWarningDataBufferToDisk_45 = False
                    End If
                    ModuleOPCSystems_45.LastBufferTime_45 = BufferTime
                    ' ContainsKey guards Add, which would throw on a duplicate key when this
                    ' connection buffers again.
                    SyncLock ModuleOPCSystems_45.ListOfDConnsBuffering_45
                        If Not ModuleOPCSystems_45.ListOfDConnsBuffering_45.ContainsKey(Me.m_DBName) Then ModuleOPCSystems_45.ListOfDConnsBuffering_45.Add(Me.m_DBName, True)
                    End SyncLock
                    Dim FileToSave As String = FENREVELStoreAndForward.FreeDataLogBufferFileName(m_DBName)
                    Try
                        Dim FileNamePath As String = FENREVELStoreAndForward.StoreDataLogBufferPathToUse
                        System.IO.File.WriteAllBytes(FileNamePath & FileToSave, ClassByteConvert.ToByte(DataQueueToPass))
                        ' The update batch goes to a companion file with the "_Update" suffix, and
                        ' only once some record has carried an update.
                        If m_AtLeastOnceRecordContainsUpdate Then
                            System.IO.File.WriteAllBytes(FileNamePath & FileToSave & "_Update", ClassByteConvert.ToByte(DataQueueToPassUpdate))
                        End If
                        If Me.m_SystemErrorBuffer2 Then
                            Me.m_SystemErrorBuffer2 = False
                            Call FENREVELLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Buffer - 002", 2, "ClassDBConn: ProcessValues: StoreDataQueueToDisk for filename: " & FileToSave & " OK", False, False, "")
                        End If
                        ' m_CheckBufferedState is set only after the files were written without an
                        ' exception.
                        m_CheckBufferedState = True
                    Catch ex As Exception
                        ' The batch goes back into the queues so the next call writes it again.
                        RequeueBatch(DataQueueToPass, DataQueueToPassUpdate)
                        ' Both flags are set, so the next successful write logs "OK" and
                        ' system-error cleanup is requested.
                        Call FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Buffer - 002", 2, "ClassDBConn: ProcessValues: StoreDataQueueToDisk for filename: " & FileToSave & " Exception", False, False, "", New StackFrame(0, True))
                        Me.m_SystemErrorBuffer2 = True
                        Me.m_NeedsClearTableSystemErrors = True
                    End Try
                    'end store block
                End If
            ElseIf Not FENREVELStoreAndForward.StoreDataLogBufferToDisk Then
                ' The warning is logged once. The flag stays set until the disk branch above sees
                ' buffering enabled, logs that it is enabled, and resets the flag.
                If Not Me.m_DoNotBufferOnError Then
                    If Not ModuleOPCSystems_45.SystemWarningDataBufferToDisk_45 Then
                        Call FENREVELLogs.LogSystemErrorWithStack(0, True, "Data Buffering", "DataLog", "Warning", 1, "Use Configure-Options-Data Buffering to define Data Buffer To Disk.", False, False, "", New StackFrame(0, True))
                        ModuleOPCSystems_45.SystemWarningDataBufferToDisk_45 = True
                    End If
                End If
                SyncLock Me.m_DataQueue                                        'or to clear the internal queue because in this situation to buffer to the queue is called only if store to disk is activated
                    If Me.m_DoNotBufferOnError Then
                        Call m_DataQueue.Clear()
                        Call m_UpdateQueue.Clear()
                    Else
                        ' Without disk buffering, the memory queue is capped and the oldest pairs
                        ' are dropped from both queues together. For example, with a cap of 1000
                        ' and 1003 queued, three pairs are removed.
                        While (Me.m_DataQueue.Count > MaximumDataLoggingRecords)
                            Call m_DataQueue.Dequeue()
                            Call m_UpdateQueue.Dequeue()
                        End While
                    End If
                End SyncLock
            End If
            ' Logs recovery only after an earlier exception in this method.
            If m_SystemErrorBuffer3 Then
                m_SystemErrorBuffer3 = False
                Call FENREVELLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Buffer - 003", 3, "ClassDBConn: ProcessValues: Main OK", False, False, "")
            End If
        Catch ex As Exception
            ' The exception skips the rest of the flush, and any batch already taken out of the
            ' queues and not requeued is lost for this call.
            Call FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Buffer - 003", 3, "ClassDBConn: ProcessValues: Main Exception", False, False, "", New StackFrame(0, True))
            Me.m_SystemErrorBuffer3 = True
            Me.m_NeedsClearTableSystemErrors = True
        End Try
    End Sub

    ' Puts a batch that could not be stored back at the end of both queues, in step.
    Private Sub RequeueBatch(ByVal DataItems() As Object, ByVal UpdateItems() As Object)
        ' This takes the same lock object as every other queue change. The batch is appended at
        ' the end, behind any rows queued since the snapshot.
        SyncLock Me.m_DataQueue
            For Each QueuedValues As Object In DataItems
                Me.m_DataQueue.Enqueue(QueuedValues)
            Next
            For Each QueuedUpdate As Object In UpdateItems
                Me.m_UpdateQueue.Enqueue(QueuedUpdate)
            Next
        End SyncLock
    End Sub

#End Region

End Class
