' Stores queued data-log batches, which are flat object arrays whose first slots hold counts and
' whose rows follow a fixed header area. WriteBufferContents takes a snapshot of the shared data
' and update queues under one lock, saves them as byte files in the store-and-forward buffer
' directory and records the buffering state in module-level fields; if saving fails, the batch is
' put back in the queues. WriteToCSVFileInBufferDirectory renders the same array layout as CSV
' lines. WriteDataToFile chooses between a multiple-row write and a single-row write, converts the
' multiple-row result codes to its own codes, and marks the connection for reopening on failures
' it cannot retry.
Imports System.Collections.Concurrent

Partial Friend Class ClassDBConn_45 : Inherits ClassEnumerations_45

#Region "Writes"


    ''' <summary>
    ''' Each row takes columnLength + 1 slots after the first m_NumberOfWriteHeaderRows slots: a
    ''' timestamp followed by columnLength values. With H header slots and columnLength 3, row 2's
    ''' timestamp is at H + 8 and its values are at H + 9 to H + 11.
    ''' </summary>
    Private Sub WriteToCSVFileInBufferDirectory(ByVal valuesArray() As Object)

        Dim Delimeter As String = ","
        Dim streamWriter As System.IO.StreamWriter = Nothing
        Try


            Dim i As Integer
            Dim j As Integer
            Dim ValueDate As DateTime
            Dim ind, ind2 As Integer
            Dim strBuilder As System.Text.StringBuilder = New System.Text.StringBuilder
            ' Concatenating with "" turns a Nothing path into an empty string, so the file name
            ' below is relative in that case.
            Dim monitorPath As String = FENREVELStoreAndForward.StoreDataLogBufferPathToUse & ""
            ' The name carries a UTC timestamp to the millisecond, and the writer opens in append
            ' mode, so a second call in the same millisecond adds lines to the same file instead
            ' of failing.
            Dim FileName As String = monitorPath & Me.m_DBName & "_" & DateTime.UtcNow.ToString("yyyyMMddHHmmssfff") & ".csv"


            streamWriter = New System.IO.StreamWriter(FileName, True)

            Dim valuesLength As Integer, maxNumberOfNames As Integer
            Dim columnLength As Integer
            ' Slots 0 to 4 of the header hold counts. Of these, only the row count (slot 3) and
            ' the values per row (slot 4) drive the loops below.
            maxNumberOfNames = CInt(valuesArray.GetValue(0))
            valuesLength = CInt(valuesArray.GetValue(1))
            Dim countIndex As Integer
            countIndex = CInt(valuesArray.GetValue(2))
            Dim numberOfRows As Integer
            numberOfRows = CInt(valuesArray.GetValue(3))
            columnLength = CInt(valuesArray.GetValue(4))
            For ind = 0 To numberOfRows - 1
                strBuilder = New System.Text.StringBuilder

                Dim datacolsconv As Integer


                ' The row's first slot must convert with CDate. A non-date value there throws and
                ' ends the whole file in the outer Catch, so any rows already written stay in the
                ' file.
                ValueDate = CDate(valuesArray.GetValue(Me.m_NumberOfWriteHeaderRows + (ind * (columnLength + 1)) + 0))

                strBuilder.Append(ValueDate.ToString(FENREVELDataLog.SQLDateFormat & ".fff"))

                For ind2 = 0 To columnLength - 1
                    strBuilder.Append(Delimeter)
                    ' A Nothing cell is written as the literal text NULL, not as an empty field.
                    If valuesArray.GetValue(Me.m_NumberOfWriteHeaderRows + ind * (columnLength + 1) + ind2 + 1) Is Nothing Then
                        strBuilder.Append("NULL")
                    Else
                        Dim cellText As String = valuesArray.GetValue(Me.m_NumberOfWriteHeaderRows + ind * (columnLength + 1) + ind2 + 1).ToString()
                        ' A cell containing a comma, CR or LF is wrapped in quotes with inner
                        ' quotes doubled. For example, a"b,c becomes "a""b,c".
                        If cellText.IndexOfAny(New Char() {","c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then cellText = """" & cellText.Replace("""", """""") & """"
                        strBuilder.Append(cellText)
                    End If


                Next

                streamWriter.WriteLine(strBuilder.ToString())

            Next


            ' There is no Finally block, so the writer is closed here on success and again in the
            ' Catch below. Any error from Close is ignored in both places.
            Try
                If streamWriter IsNot Nothing Then
                    streamWriter.Close()
                End If
            Catch ex As Exception
            End Try

        Catch ex As Exception
            FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Buffer - 002", 2, "ClassDBConn: WriteToCSVFileInBufferDirectory: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            Try
                If streamWriter IsNot Nothing Then
                    streamWriter.Close()
                End If
            Catch ex2 As Exception
            End Try
        End Try


    End Sub


    Private Sub WriteBufferContents()
        Try

            ' Nothing is drained while the connection is closing, so queued data stays in memory.
            If Me.FlagForClosing Then Exit Sub

            ' With this flag set, both queues are emptied, and the disk branch below is also
            ' skipped, so the pending data is dropped instead of buffered.
            If Me.m_DoNotBufferOnError Then
                SyncLock Me.m_DataQueue
                    Me.m_DataQueue.Clear()
                    Me.m_UpdateQueue.Clear()
                End SyncLock
            End If


            If FENREVELStoreAndForward.StoreDataLogBufferToDisk And Not Me.m_DoNotBufferOnError Then      ' Store to disk
                Dim valuesArray() As Object
                Dim updateArray() As Object
                valuesArray = {}
                updateArray = {}
                ' The lock on m_DataQueue also guards m_UpdateQueue. Copying and clearing inside
                ' it hands the batch over as one snapshot, while producers can keep adding entries
                ' after the lock is released.
                SyncLock Me.m_DataQueue
                    If Me.m_DataQueue.Count > 0 Then
                        ' Both timestamps are refreshed only when there is something to buffer.
                        Me.m_LastCheckBufferToWriteDirectlyTime = DateTime.UtcNow
                        Me.m_ProcessValuesLastWriteTime = DateTime.UtcNow
                        ReDim valuesArray(Me.m_DataQueue.Count - 1)
                        Me.m_DataQueue.CopyTo(valuesArray, 0)
                        Me.m_DataQueue.Clear()
                        ' An empty update queue gives ReDim(-1), which is a zero-length array and
                        ' not an error.
                        ReDim updateArray(Me.m_UpdateQueue.Count - 1)
                        Me.m_UpdateQueue.CopyTo(updateArray, 0)
                        Me.m_UpdateQueue.Clear()
                    End If
                End SyncLock


                ' valuesArray is still the empty literal when the queue was empty, so no file is
                ' written.
                If valuesArray.GetLength(0) > 0 Then

                    Dim CurTime As DateTime
                    ' The buffer timestamps follow the same UTC-or-local choice as TimeStampIsUTC.
                    If TimeStampIsUTC Then
                        CurTime = DateTime.UtcNow
                    Else
                        CurTime = DateTime.Now
                    End If
                    ' Only the first buffered batch after buffering becomes inactive logs the
                    ' start and sets InitialBufferTime_45. Later batches only move
                    ' LastBufferTime_45.
                    If Not ModuleOPCSystems_45.DataBufferingIsActive_45 Then
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "Data Buffering", "DataLog", "State", 1, "Data Buffering is started", False, False, "", New StackFrame(0, True))
                        ModuleOPCSystems_45.InitialBufferTime_45 = CurTime
                        ModuleOPCSystems_45.DataBufferingIsActive_45 = True
                    End If

                    ' The warning is logged once and then cleared, so repeated batches do not
                    ' flood the log.
                    If ModuleOPCSystems_45.SystemWarningDataBufferToDisk_45 Then
                        FENREVELLogs.LogSystemError(0, False, "Data Buffering", "DataLog", "Warning", 1, "Data Buffering To Disk is now enabled", False, False, "")
                        ModuleOPCSystems_45.SystemWarningDataBufferToDisk_45 = False
                    End If

                    ModuleOPCSystems_45.LastBufferTime_45 = CurTime
                    ' The ContainsKey check keeps Add from throwing on a duplicate key when this
                    ' connection buffers again.
                    SyncLock ModuleOPCSystems_45.ListOfDConnsBuffering_45
                        If Not ModuleOPCSystems_45.ListOfDConnsBuffering_45.ContainsKey(Me.m_DBName) Then ModuleOPCSystems_45.ListOfDConnsBuffering_45.Add(Me.m_DBName, True)
                    End SyncLock

                    Dim filename As String
                    ' The name has only one-second resolution, so a name already in use is
                    ' waited out until the next second.
                    filename = FENREVELStoreAndForward.FreeDataLogBufferFileName(Me.m_DBName)

                    Try
                        Dim monitorPath As String = FENREVELStoreAndForward.StoreDataLogBufferPathToUse & ""

                        ' The update companion file shares the data file's name plus "_Update" and
                        ' is written only when some record in this connection carried an update.
                        System.IO.File.WriteAllBytes(monitorPath & filename, ClassByteConvert.ToByte(valuesArray))
                        If Me.m_AtLeastOnceRecordContainsUpdate Then
                            System.IO.File.WriteAllBytes(monitorPath & filename & "_Update", ClassByteConvert.ToByte(updateArray))
                        End If

                        ' This is set only after both files are written, so a failed write never
                        ' sets it.
                        Me.m_CheckBufferedState = True
                    Catch ex As Exception
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Buffer - 002", 2, "ClassDBConn: WriteBufferContents: StoreDataQueueToDisk for filename: " & filename & "Exception", False, False, "", New StackFrame(0, True))
                        ' The batch goes back into the queues so a later call writes it again.
                        RequeueBatch(valuesArray, updateArray)
                        ' These flags record the failure for the error bookkeeping elsewhere in
                        ' the class.
                        Me.m_SystemErrorBuffer2 = True
                        Me.m_NeedsClearTableSystemErrors = True
                    End Try

                End If

            End If

            ' After an earlier main exception set this flag, the next pass that gets through
            ' without one logs "Main OK" once and clears the flag.
            If Me.m_SystemErrorBuffer4 Then
                Me.m_SystemErrorBuffer4 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Buffer - 004", 4, "ClassDBConn: WriteBufferContents: Main OK", False, False, "")
            End If

        Catch ex As Exception
            FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Buffer - 004", 4, "ClassDBConn: WriteBufferContents: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            ' Neither the queues nor the batch are restored on this path.
            Me.m_SystemErrorBuffer4 = True
            Me.m_NeedsClearTableSystemErrors = True

        End Try

    End Sub


    ''' <summary>
    ''' Returns 0 on success, or when there is nothing to write, and 1 on failure. It also returns 2
    ''' or 3 when the multiple-row write reports 4 or 5. LastSuccessRowIndexOnFailure is passed by
    ''' reference straight to whichever write path runs.
    ''' </summary>
    Private Function WriteDataToFile(ByVal valuesArray() As Object, ByVal FailureRowIndex As Integer, ByRef LastSuccessRowIndexOnFailure As Integer, ByVal UseUniqueDateTime As Boolean, ByVal udpateArray() As ClassUpdateQuery_45, ByVal atLeaseOneRecordHasUpdate As Boolean) As Integer


        Try
            ' Closing returns the failure code, so callers keep the batch.
            If Me.FlagForClosing Then Return 1
            ' The forced culture stays on the calling thread after this call and affects its later
            ' formatting and parsing.
            If Me.m_ForceToenCA Then System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-CA")
            If valuesArray Is Nothing Then Return 0
            ' An array shorter than the header area holds no row data and counts as success.
            If valuesArray.GetLength(0) < Me.m_NumberOfWriteHeaderRows Then Return 0

            Dim offsetColumn As Integer = 0

            Me.localNoSQLDatabaseConnection.DBTableComplete = Me.m_TableNameComplete
            ' Header slot 3 is the row count, the same one the CSV writer uses.
            Dim valueCountNum As Integer = CInt(valuesArray.GetValue(3))
            Dim UseMultipleWrite As Boolean = False
            ' A multiple-row write is chosen for large batches, or for PostgreSQL with both
            ' time-zone flags on. For example, with a limit of 10, a batch of 12 rows qualifies,
            ' but disabling bulk copy below forces the single-row path anyway.
            If valueCountNum >= Me.m_MultipleWriteLimit Then
                UseMultipleWrite = True
            ElseIf (Me.m_Provider = DBProviderTypes_45.PostgreSQL) And Me.m_WithTimeZone And Me.m_LogWithTimeZone Then
                UseMultipleWrite = True
            End If
            If Not Me.m_UseSQLBulkCopy Then
                UseMultipleWrite = False
            End If
            ' Stored-procedure logging, update-first, one-record mode, or any row carrying an
            ' update always take the single-row path, because the multiple-row call receives no
            ' update array.
            If UseMultipleWrite And Not Me.m_StoredProcedureLogging And Not Me.m_UpdateFirst And Not Me.m_CreateOnlyOneRecord And Not atLeaseOneRecordHasUpdate Then

                Dim writeRes As Integer = MultipleWriteDataToFile(valuesArray, FailureRowIndex, LastSuccessRowIndexOnFailure, UseUniqueDateTime, offsetColumn)
                If writeRes = 0 Then
                    If FENREVELLogs.m_LogTransactionsDataLog Then
                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" Or FENREVELLogs.m_LogTransactionsDataLog_Group = Me.SetName Then
                            FENREVELLogs.LogCustomString(Me.SetName, "Bulk Write Successful", Nothing)
                        End If
                    End If
                    ' m_SystemErrorWrite6 is set only in this method's Catch. The next pass that
                    ' reaches a result without an exception logs "Main OK" once and clears it. The
                    ' same pattern repeats in each branch below.
                    If Me.m_SystemErrorWrite6 Then
                        Me.m_SystemErrorWrite6 = False
                        FENREVELLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 006", 6, "ClassDBConn: WriteDataToFile: Main OK", False, False, "")
                    End If
                    Return 0
                Else
                    If FENREVELLogs.m_LogTransactionsDataLog Then
                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" Or FENREVELLogs.m_LogTransactionsDataLog_Group = Me.SetName Then
                            FENREVELLogs.LogCustomString(Me.SetName, "*** Bulk Write Failure ***", Nothing)
                        End If
                    End If
                    ' Code 2 always retries row by row. Code 1 retries row by row only when
                    ' m_WriteSingleAfterMultipleWriteFail is set, and otherwise falls into the
                    ' final Else.
                    If writeRes = 2 Or (writeRes = 1 And Me.m_WriteSingleAfterMultipleWriteFail) Then

                        If Me.m_SystemErrorWrite6 Then
                            Me.m_SystemErrorWrite6 = False
                            FENREVELLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 006", 6, "ClassDBConn: WriteDataToFile: Main OK", False, False, "")
                        End If

                        If SingleWriteDataToFile(valuesArray, FailureRowIndex, LastSuccessRowIndexOnFailure, UseUniqueDateTime, udpateArray, atLeaseOneRecordHasUpdate, offsetColumn) Then
                            If FENREVELLogs.m_LogTransactionsDataLog Then
                                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" Or FENREVELLogs.m_LogTransactionsDataLog_Group = Me.SetName Then
                                    FENREVELLogs.LogCustomString(Me.SetName, "Single Write Successful", Nothing)
                                End If
                            End If
                            Return 0
                        Else
                            If FENREVELLogs.m_LogTransactionsDataLog Then
                                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" Or FENREVELLogs.m_LogTransactionsDataLog_Group = Me.SetName Then
                                    FENREVELLogs.LogCustomString(Me.SetName, "*** Single Write Failure ***", Nothing)
                                End If
                            End If
                            Return 1
                        End If

                    ElseIf writeRes = 4 Then
                        If Me.m_SystemErrorWrite6 Then
                            Me.m_SystemErrorWrite6 = False
                            FENREVELLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 006", 6, "ClassDBConn: WriteDataToFile: Main OK", False, False, "")
                        End If
                        Return 2

                    ElseIf writeRes = 5 Then
                        Return 3

                    ElseIf writeRes = 6 Then
                        If Me.m_SystemErrorWrite6 Then
                            Me.m_SystemErrorWrite6 = False
                            FENREVELLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 006", 6, "ClassDBConn: WriteDataToFile: Main OK", False, False, "")
                        End If
                        Return 0

                    Else
                        ' Any other code, such as 1 without fallback or 3, marks the connection as
                        ' in error and requests a reopen.
                        Me.m_ConnectionState = ConnectionStateTypes_45.ErrorWritingValues
                        Me.m_LastCompleteState = ConnectionStateTypes_45.ErrorWritingValues
                        ' The error-open time is backdated by 120 seconds for code 3 and by 50
                        ' seconds otherwise, so any check of time elapsed since that moment starts
                        ' that far along.
                        If writeRes = 3 Then
                            Me.m_LastTimeOpenedDBWithError = DateTime.UtcNow.AddSeconds(-120)
                        Else
                            Me.m_LastTimeOpenedDBWithError = DateTime.UtcNow.AddSeconds(-50)
                        End If

                        If Me.m_SystemErrorWrite6 Then
                            Me.m_SystemErrorWrite6 = False
                            FENREVELLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 006", 6, "ClassDBConn: WriteDataToFile: Main OK", False, False, "")
                        End If
                        Me.NeedsReOpen = True
                        Return 1
                    End If
                End If
            Else                            ' Do not use Multiple Write

                ' This clears the exception flag before the write, so "Main OK" is logged even if
                ' this single-row write then fails.
                If Me.m_SystemErrorWrite6 Then
                    Me.m_SystemErrorWrite6 = False
                    FENREVELLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 006", 6, "ClassDBConn: WriteDataToFile: Main OK", False, False, "")
                End If

                If SingleWriteDataToFile(valuesArray, FailureRowIndex, LastSuccessRowIndexOnFailure, UseUniqueDateTime, udpateArray, atLeaseOneRecordHasUpdate, offsetColumn) Then
                    If FENREVELLogs.m_LogTransactionsDataLog Then
                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" Or FENREVELLogs.m_LogTransactionsDataLog_Group = Me.SetName Then
                            FENREVELLogs.LogCustomString(Me.SetName, "Single Write Successful", Nothing)
                        End If
                    End If
                    Return 0
                Else
                    If FENREVELLogs.m_LogTransactionsDataLog Then
                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" Or FENREVELLogs.m_LogTransactionsDataLog_Group = Me.SetName Then
                            FENREVELLogs.LogCustomString(Me.SetName, "*** Single Write Failure ***", Nothing)
                        End If
                    End If
                    Return 1
                End If

            End If


        Catch ex As Exception

            ' An exception from either write path ends up here and is reported as failure code 1,
            ' without marking the connection for reopening.
            If FENREVELLogs.m_LogTransactionsDataLog Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" Or FENREVELLogs.m_LogTransactionsDataLog_Group = Me.SetName Then
                    FENREVELLogs.LogCustomString(Me.SetName, "*** WriteData Exception: " & ex.Message, Nothing)
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 006", 6, "ClassDBConn: WriteDataToFile: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            Me.m_SystemErrorWrite6 = True
            Return 1

        End Try

    End Function



#End Region

#Region "Declarations"





#End Region



End Class
