' Moves logged records either to disk buffer files or to the database. WriteBufferContents drains
' the data and update queues under a lock into arrays. It writes them as byte files in the buffer
' directory, marks this connection as buffering on the shared database object, and puts the batch
' back in the queues if the write fails. WriteToCSVFileInBufferDirectory writes one flat value
' array as CSV lines. WriteDataToFile picks a multi-row or a per-record database write and maps
' the multi-row result onto its own return codes.
Imports System.IO

Partial Friend Class ClassDBConn

    '************************************************************************************************************
    'AT LEAST ONE TYPE OF ASYNCHRONOUS ACTIVITY HAS OCCURED - Friend variable used to exit deep nested activities
    '************************************************************************************************************

    Private Sub WriteToCSVFileInBufferDirectory(valuesArray() As Object)
        'quick way to build a CSV file when the Storage and Forward system is enabled and the DB is unavailable
        Dim delim As String = ","
        ' Declared outside the Try so both the normal path and the Catch can close it.
        Dim x As StreamWriter = Nothing

        Try

            Dim declaredBufferDir As String

            declaredBufferDir = StoreDataLogBufferPathToUse
            ' The name carries a UTC timestamp down to milliseconds, so each call normally gets a
            ' new file; a second call in the same millisecond appends to the same file.
            Dim filename As String = declaredBufferDir & System.IO.Path.DirectorySeparatorChar & m_Name & "_" & Date.UtcNow.ToString("yyyyMMddHHmmssfff") & ".csv"
            ' The True argument opens the file for appending, creating it if it does not exist.
            x = New StreamWriter(filename, True)

            ' First three values
            ' RecordCount, LoggerID, SetID
            Dim recordCount As Integer = CInt(valuesArray(0))
            Dim loggerID As Integer = CInt(valuesArray(1))
            Dim setID As Integer = CInt(valuesArray(2))
            ' Next two
            Dim multipleRowCount As Integer = CInt(valuesArray(3))
            ' After the header slots, each record takes colunmCount + 1 slots: the timestamp, then
            ' one value per column. For example, with colunmCount 3, record 2 starts at
            ' m_NumberOfWriteHeaderRows + 8 and its cells are the next three slots.
            Dim colunmCount As Integer = CInt(valuesArray(4))

            For recordIndex As Integer = 0 To multipleRowCount - 1
                ' Build the str first
                Dim str As New System.Text.StringBuilder
                ' First column
                Dim d1 As Date = CDate(valuesArray(m_NumberOfWriteHeaderRows + recordIndex * (colunmCount + 1) + 0))
                ' The timestamp is always the first CSV column, formatted with the SQL date format
                ' plus milliseconds.
                str.Append(d1.ToString(OASDataLog.SQLDateFormat & ".fff"))
                ' All the rest column
                For cCount As Integer = 0 To colunmCount - 1
                    str.Append(delim)
                    If valuesArray(m_NumberOfWriteHeaderRows + recordIndex * (colunmCount + 1) + cCount + 1) Is Nothing Then
                        ' A Nothing value is written as the literal text NULL, not as an empty
                        ' field.
                        str.Append("NULL")
                    Else
                        Dim cellText As String = valuesArray(m_NumberOfWriteHeaderRows + recordIndex * (colunmCount + 1) + cCount + 1).ToString
                        ' A cell holding a comma, CR or LF is wrapped in double quotes and its
                        ' inner quotes are doubled, so a"b,c becomes "a""b,c".
                        If cellText.IndexOfAny(New Char() {","c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then cellText = """" & cellText.Replace("""", """""") & """"
                        str.Append(cellText)
                    End If
                Next
                ' Write the line
                x.WriteLine(str.ToString)
            Next

            Try
                If Not x Is Nothing Then x.Close()
                x = Nothing
            Catch
            End Try

        Catch ex As Exception
            ' Any exception, including a failed CInt or CDate on the header or timestamp slots,
            ' ends the write here. Lines already passed to the writer are flushed when it is
            ' closed below.
            LogSystemErrorWithStack(0, True, "DataLog", SetName, "Buffer - 002", 2, "ClassDBConn: WriteToCSVFileInBufferDirectory Exception: " & ex.Message,,,, New StackFrame(0, True))
            Try
                If Not x Is Nothing Then x.Close()
                x = Nothing
            Catch
            End Try
        End Try

    End Sub
    ''' <summary>
    ''' Does nothing once FlagForClosing is set. With m_DoNotBufferOnError, the queued data is
    ''' discarded instead of buffered.
    ''' </summary>
    Private Sub WriteBufferContents()

        Try

            If FlagForClosing Then Exit Sub

            ' Clearing the queues here also skips Section 1, whose condition requires
            ' m_DoNotBufferOnError to be False.
            If m_DoNotBufferOnError Then
                SyncLock m_DataQueue
                    ClearDataAndUpdateQueues()
                End SyncLock
            End If

            '****************************************************************
            'WHEN A DIRECT ACTIVE CONNECTION IS FOUND, CLEAR ALL BUFFER DATA
            '****************************************************************
            'SECTION 1 - Transfer to Disk buffer
            If StoreDataLogBufferToDisk And m_DoNotBufferOnError = False Then

                'MODIFIED 6/13/2011 - CHANGED TO CONVERT QUEUE TO 2DIM ARRAYS AND TRANSFER TO DISK AS A GROUP
                Dim bufferArrayValues() As Object = {}
                Dim bufferUpdateValues() As Object = {}

                SyncLock m_DataQueue
                    ' The update queue is drained only when the data queue has items, so updates
                    ' queued alone wait for the next call.
                    If m_DataQueue.Count > 0 Then

                        'set the last time it checked so its equal to the last time the process values was written
                        m_LastCheckBufferToWriteDirectlyTime = Date.UtcNow
                        ' Both timestamps are reset to now so the direct-write checks count from
                        ' this buffering moment.
                        m_ProcessValuesLastWriteTime = Date.UtcNow

                        ' MOVED FROM TRANSFER TO DISK
                        ReDim bufferArrayValues(m_DataQueue.Count - 1)

                        m_DataQueue.CopyTo(bufferArrayValues, 0)
                        ' Only the copied values are dequeued inside the lock, so values added
                        ' after the copy stay in the queue and are not lost or copied twice.
                        Dim movedItem As Object = Nothing
                        For itemIndex As Integer = 1 To bufferArrayValues.Length
                            m_DataQueue.TryDequeue(movedItem)
                        Next

                        ' When the update queue is empty, ReDim to -1 gives a zero-length array
                        ' and the loop below does nothing.
                        ReDim bufferUpdateValues(m_UpdateQueue.Count - 1)
                        m_UpdateQueue.CopyTo(bufferUpdateValues, 0)
                        For itemIndex As Integer = 1 To bufferUpdateValues.Length
                            m_UpdateQueue.TryDequeue(movedItem)
                        Next

                    End If
                End SyncLock

                ' Still zero-length when the data queue was empty, so no file is written and the
                ' buffering state is left unchanged.
                If bufferArrayValues.GetLength(0) > 0 Then
                    Dim timeNow As Date
                    ' Buffer timestamps follow the same UTC or local-time choice as the logged
                    ' values.
                    If TimeStampIsUTC Then
                        timeNow = Date.UtcNow
                    Else
                        timeNow = Date.Now
                    End If
                    ' Only the first connection to buffer sets the initial time and logs the
                    ' start; later calls just move LastBufferTime forward.
                    If m_OPCSystemsDatabase.DataBufferingIsActive = False Then
                        LogSystemErrorWithStack(0, True, "Data Buffering", "DataLog", "State", 1, "Data Buffering is started",,,, New StackFrame(0, True))

                        m_OPCSystemsDatabase.InitialBufferTime = timeNow
                        m_OPCSystemsDatabase.DataBufferingIsActive = True
                    End If
                    ' The warning is logged once each time SystemWarningDataBufferToDisk is set,
                    ' then the flag is cleared.
                    If SystemWarningDataBufferToDisk Then
                        LogSystemError(0, False, "Data Buffering", "DataLog", "Warning", 1, "Data Buffering To Disk is now enabled")
                        SystemWarningDataBufferToDisk = False
                    End If
                    m_OPCSystemsDatabase.LastBufferTime = timeNow
                    ' The dictionary is shared on the database object, so it is locked. The
                    ' ContainsKey check keeps Add from throwing on a repeated name.
                    SyncLock m_OPCSystemsDatabase.ListOfDConnsBuffering
                        If m_OPCSystemsDatabase.ListOfDConnsBuffering.ContainsKey(m_Name) = False Then
                            m_OPCSystemsDatabase.ListOfDConnsBuffering.Add(m_Name, True)
                        End If
                    End SyncLock

                    '************************************************************
                    'CONVERT TO BYTES AND STORE IN A FILE ON THE DISK
                    '************************************************************
                    Dim filename As String = FENREVELStoreAndForward.FreeDataLogBufferFileName(m_Name)

                    Try

                        Dim declaredBufferDir As String

                        declaredBufferDir = StoreDataLogBufferPathToUse

                        ' The whole data batch goes into one file whose bytes come from
                        ' ClassByteConvert.ToByte.
                        System.IO.File.WriteAllBytes(declaredBufferDir & filename, ClassByteConvert.ToByte(bufferArrayValues))

                        ' The update file shares the data file's name plus an "_Update" suffix and
                        ' is written only when m_AtLeastOnceRecordContainsUpdate is set.
                        If m_AtLeastOnceRecordContainsUpdate Then
                            'write the update buffer file
                            System.IO.File.WriteAllBytes(declaredBufferDir & filename & "_Update", ClassByteConvert.ToByte(bufferUpdateValues))
                        End If

                        ' Set only after the writes succeed.
                        m_CheckBufferedState = True
                    Catch ex As Exception
                        LogSystemErrorWithStack(0, True, "DataLog", SetName, "Buffer - 002", 2, "ClassDBConn: WriteBufferContents: StoreDataQueueToDisk for filename: " & filename & " Exception",,,, New StackFrame(0, True))
                        ' m_SystemErrorBuffer2 and m_NeedsClearTableSystemErrors mark the failure
                        ' for the connection's error handling.
                        m_SystemErrorBuffer2 = True
                        m_NeedsClearTableSystemErrors = True
                        ' The batch goes back into the queues so a later call writes it again.
                        RestoreQueuedItems(bufferArrayValues, bufferUpdateValues)
                    End Try
                End If
            End If
            ' After the outer Catch set m_SystemErrorBuffer4, the next call that gets this far
            ' logs the recovery once and clears the flag.
            If m_SystemErrorBuffer4 Then
                m_SystemErrorBuffer4 = False
                LogSystemError(0, False, "DataLog", SetName, "Buffer - 004", 4, "ClassDBConn: WriteBufferContents: Main OK")
            End If
            '****************************************************************


        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "DataLog", SetName, "Buffer - 004", 4, "ClassDBConn: WriteBufferContents: Main Exception",,,, New StackFrame(0, True))
            m_SystemErrorBuffer4 = True
            m_NeedsClearTableSystemErrors = True
        End Try

    End Sub
    ''' <summary>
    ''' valuesArray uses the same header-plus-records layout as the CSV writer. Slot 3 holds the
    ''' record count.
    ''' </summary>
    Private Function WriteDataToFile(valuesArray() As Object, FailureRowIndex As Integer, ByRef LastSuccessRowIndexOnFailure As Integer,
                                UseUniqueDateTime As Boolean, udpateArray() As ClassUpdateQuery, atLeaseOneRecordHasUpdate As Boolean) As Integer
        '*************************************************************************
        'Return codes:
        'Success = 0
        'Error = 1
        'Database Full = 2
        'Table Full = 3
        '*************************************************************************
        Try
            If FlagForClosing Then Return 1

            If m_ForceToenCA Then
                ' This changes the culture of the calling thread, and the change stays after the
                ' method returns.
                System.Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-CA")
            End If

            '******************************************************
            'Cannot copy an empty array...just exit
            If valuesArray Is Nothing Then Return 0
            ' An array too short to hold the header is treated as success with nothing written.
            If valuesArray.GetLength(0) < m_NumberOfWriteHeaderRows Then Return 0
            '******************************************************


            Dim recordOffset As Integer = 0
            Dim multipleRowCount As Integer = CInt(valuesArray(3))

            Dim DoMulipleWriteToDB As Boolean = False

            ' A multi-row write needs at least m_MultipleWriteLimit records, bulk copy turned on
            ' and a provider other than MSMQ.
            If multipleRowCount >= m_MultipleWriteLimit Then
                DoMulipleWriteToDB = True
            End If
            If m_UseSQLBulkCopy = False Then DoMulipleWriteToDB = False
            If m_Provider = DBProviderTypes.MSMQ Then DoMulipleWriteToDB = False

            'determine if the query is using a create table or if the oracle bulk insert
            Dim tempOracleBulkInsert As Boolean
            ' True for SQL Server, SQL Server Desktop, Oracle and MySQL alike, despite the
            ' variable's name.
            If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Or m_Provider = DBProviderTypes.Oracle Or m_Provider = DBProviderTypes.mySQL Then
                tempOracleBulkInsert = True
            End If

            ' Stored-procedure logging, update-first, single-record mode and any record carrying
            ' an update all force the per-record path.
            If DoMulipleWriteToDB And m_StoredProcedureLogging = False And tempOracleBulkInsert = True And m_UpdateFirst = False And m_CreateOnlyOneRecord = False And atLeaseOneRecordHasUpdate = False Then

                ' Result mapping: 0 gives 0; 2, or 1 when m_WriteSingleAfterMultipleWriteFail is
                ' set, retries record by record; 4 gives 2; 5 gives 3; anything else gives 1 and
                ' marks the connection as failing to write.
                Dim multiWriteResponseCode As Integer = MultipleWriteDataToFile(valuesArray, FailureRowIndex, LastSuccessRowIndexOnFailure, UseUniqueDateTime, recordOffset)
                '*************************************************************************
                'Return codes:
                'Success = 0
                'Error = 1
                'Database Full = 2
                'Table Full = 3
                'TimeStampNoLongerUnique = 4
                '*************************************************************************
                If multiWriteResponseCode = 0 Then
                    'success - multirecord write to db successful
                    If m_SystemErrorWrite6 Then
                        ' Each success or fallback branch clears m_SystemErrorWrite6 and logs
                        ' recovery once, if an earlier call had failed.
                        m_SystemErrorWrite6 = False
                        LogSystemError(0, False, "DataLog", SetName, "Write - 006", 6, "ClassDBConn: WriteDataToFile: Main OK")
                    End If
                    Return 0

                ElseIf multiWriteResponseCode = 2 Or (multiWriteResponseCode = 1 And m_WriteSingleAfterMultipleWriteFail) Then
                    'none write to db due to data falls before check record or error and will re-write to the database as individual records
                    If m_SystemErrorWrite6 Then
                        m_SystemErrorWrite6 = False
                        LogSystemError(0, False, "DataLog", SetName, "Write - 006", 6, "ClassDBConn: WriteDataToFile: Main OK")
                    End If
                    ' The per-record fallback receives the same arrays and recordOffset as the
                    ' multi-row attempt and returns only 0 or 1.
                    If SingleWriteDataToFile(valuesArray, FailureRowIndex, LastSuccessRowIndexOnFailure, UseUniqueDateTime, udpateArray, atLeaseOneRecordHasUpdate, recordOffset) = True Then
                        Return 0
                    Else
                        Return 1
                    End If
                ElseIf multiWriteResponseCode = 4 Then
                    If m_SystemErrorWrite6 Then
                        m_SystemErrorWrite6 = False
                        LogSystemError(0, False, "DataLog", SetName, "Write - 006", 6, "ClassDBConn: WriteDataToFile: Main OK")
                    End If
                    ' Multi-row result 4 is passed on as return code 2.
                    Return 2
                ElseIf multiWriteResponseCode = 5 Then
                    'database full - need to return
                    Return 3
                Else
                    If m_SystemErrorWrite6 Then
                        m_SystemErrorWrite6 = False
                        LogSystemError(0, False, "DataLog", SetName, "Write - 006", 6, "ClassDBConn: WriteDataToFile: Main OK")
                    End If
                    ' Both the current and the last complete state are set, so the error remains
                    ' visible after this call.
                    m_ConnectionState = ConnectionStateTypes.ErrorWritingValues
                    m_LastCompleteState = ConnectionStateTypes.ErrorWritingValues
                    ' For multi-row result 3, m_LastTimeOpenedDBWithError is set to one year
                    ' before now.
                    If multiWriteResponseCode = 3 Then m_LastTimeOpenedDBWithError = Date.UtcNow.AddYears(-1)
                    Return 1
                End If
            Else
                If m_SystemErrorWrite6 Then
                    m_SystemErrorWrite6 = False
                    LogSystemError(0, False, "DataLog", SetName, "Write - 006", 6, "ClassDBConn: WriteDataToFile: Main OK")
                End If
                ' Same per-record write as the fallback above, used when the multi-row conditions
                ' are not all met.
                If SingleWriteDataToFile(valuesArray, FailureRowIndex, LastSuccessRowIndexOnFailure, UseUniqueDateTime, udpateArray, atLeaseOneRecordHasUpdate, recordOffset) = True Then
                    Return 0
                Else
                    Return 1
                End If
            End If
        Catch ex As Exception
            ' Any unexpected exception returns 1 and sets m_SystemErrorWrite6, which a later
            ' successful call clears with a "Main OK" log.
            LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 006", 6, "ClassDBConn: WriteDataToFile: Main Exception: " & ex.Message,,,, New StackFrame(0, True))
            m_SystemErrorWrite6 = True
            Return 1
        End Try

    End Function


End Class
