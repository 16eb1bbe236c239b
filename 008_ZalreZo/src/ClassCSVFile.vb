' Buffers CSV log records for one group and writes them out from a one-second timer, so callers
' never wait on file output unless they ask for an immediate write. WriteValues snapshots each
' record into a ClassCSVLogData and queues it, and ProcessValues does the writing. ProcessValues
' first replays any disk buffer files listed for the group in the shared
' DataBufferFileNamesHashtable, then drains the in-memory queue head by head. When a write fails,
' the pending queue can be spilled to a new buffer file, which a later run replays. A flag under
' m_ProcessValuesLock keeps timer ticks and immediate writes from running ProcessValues at the
' same time.
Imports ZalreZo.ModuleCommon
Class ClassCSVFile
    ''' <summary>
    ''' Holds the result of the most recent write attempt from either the buffer-file phase or the
    ''' queue phase, so readers see the state of the last record tried, not of the whole batch.
    ''' </summary>
    Private m_FileState As FileStateTypes
    Public ReadOnly Property FileState() As FileStateTypes
        Get
            Return m_FileState
        End Get
    End Property

    ''' <summary>
    ''' FIFO of ClassCSVLogData records waiting to be written. ProcessValues only peeks at the head
    ''' and dequeues it after a write is settled, so a failed record stays first in line for the
    ''' next run.
    ''' </summary>
    Private m_DataQueue As New System.Collections.Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Starts roughly 27 years (10000 days) before construction and is passed to every
    ''' WriteDataToFile call.
    ''' </summary>
    Private m_LastWriteDateTime As DateTime = DateTime.Now.AddDays(-10000)
    ''' <summary>
    ''' -1 means no record is part-way through a failed write. Every successful write resets it to
    ''' -1, and it is passed to WriteDataToFile on each call.
    ''' </summary>
    Private m_LastSuccessRowIndexOnFailure As Integer = -1
    ''' <summary>
    ''' Set while a ProcessValues run is active. Only set under m_ProcessValuesLock, and cleared on
    ''' every exit path of a run.
    ''' </summary>
    Private m_InProcessValues As Boolean = False
    Private m_ProcessValuesLock As New Object

    Private m_DBName As String

    ''' <summary>
    ''' Created stopped (Infinite due time and period). Init starts it, after which ProcessValues
    ''' runs on a thread-pool thread about once per second.
    ''' </summary>
    Private ProcessValuesTimer As New System.Threading.Timer(AddressOf ProcessValues, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
    ''' <summary>
    ''' UTC time of the last spill of the queue to disk. Because it starts at construction, the
    ''' time-based spill in ProcessValues cannot fire during the first minute unless the clock moves
    ''' backward.
    ''' </summary>
    Private m_ProcessValuesLastWriteTime As DateTime = DateTime.UtcNow

    ''' <summary>
    ''' The group name is the key used for disk buffer lookups until a later WriteValues call
    ''' replaces it.
    ''' </summary>
    Public Sub New(ByVal GroupName As String)
        MyBase.New()
        m_DBName = GroupName
        Init()
    End Sub

    Private Sub Init()
        ' First tick after 1000 ms, then every 1000 ms for the life of the object.
        ProcessValuesTimer.Change(1000, 1000)
    End Sub
    Friend Sub WriteValues(ByVal DBName As String, ByVal PathForCSVFileName As String, ByVal CSVFileName As String, ByVal AppendYearToCSVFileName As Boolean, ByVal AppendMonthToCSVFileName As Boolean, ByVal AppendDayToCSVFileName As Boolean, ByVal AppendDateToCSVFileName As Boolean, ByVal AppendHourToCSVFileName As Boolean, ByVal AppendMinuteToCSVFileName As Boolean, ByVal CSVSeparatorCharacter As String, ByVal UseDateAndTimeField As Boolean, ByVal DateAndTimeFieldName As String, ByVal UseMilliSecondFieldName As Boolean, ByVal MilliSecondFieldName As String, ByVal UseMicroSecondFieldName As Boolean, ByVal MicroSecondFieldName As String, ByVal UseNanoSecondFieldName As Boolean, ByVal NanoSecondFieldName As String, ByVal Fields() As ClassDBField, ByVal Values() As Object, ByVal UseTagValueForConfirmation As Boolean, ByVal TagForConfirmation As String, ByVal UseTagValueForErrors As Boolean, ByVal TagForErrors As String, ByVal UsePrimaryIndex As Boolean, ByVal IncludeMSInDateTime As Boolean, ByVal ImmediateWrite As Boolean, ByVal TimeStampOffsetHours As Integer, ByVal IncludeTimeField As Boolean, ByVal TimeFieldName As String, ByVal ConfirmWithSuccessWhenWrittenToBuffer As Boolean, ByVal IncludeCSVHeader As Boolean, ByVal DoNotBufferOnError As Boolean, ByVal CSVFileNameExtension As String, ByVal CSVOverwriteFile As Boolean, ByVal Date_Format As String, ByVal Time_Format As String)
        Try
            ' A call with no values queues nothing and does not trigger an immediate write.
            If Values Is Nothing Then
                Exit Sub
            End If

            ' Copies the array so the queued record does not change if the caller later fills the
            ' same array with new values. Only references are copied, so the element objects
            ' themselves are shared.
            Dim LocalValues(0 To Values.GetLength(0) - 1) As Object
            Values.CopyTo(LocalValues, 0)

            ' The latest DBName becomes the group key that ProcessValues uses to find disk buffer
            ' files.
            m_DBName = DBName

            SyncLock (m_DataQueue)
                m_DataQueue.Enqueue(New ClassCSVLogData(DBName, PathForCSVFileName, CSVFileName, AppendYearToCSVFileName, AppendMonthToCSVFileName, AppendDayToCSVFileName, AppendDateToCSVFileName, AppendHourToCSVFileName, AppendMinuteToCSVFileName, CSVSeparatorCharacter, UseDateAndTimeField, DateAndTimeFieldName, UseMilliSecondFieldName, MilliSecondFieldName, UseMicroSecondFieldName, MicroSecondFieldName, UseNanoSecondFieldName, NanoSecondFieldName, Fields, LocalValues, UseTagValueForConfirmation, TagForConfirmation, UseTagValueForErrors, TagForErrors, UsePrimaryIndex, IncludeMSInDateTime, TimeStampOffsetHours, IncludeTimeField, TimeFieldName, ConfirmWithSuccessWhenWrittenToBuffer, IncludeCSVHeader, DoNotBufferOnError, CSVFileNameExtension, CSVOverwriteFile, Date_Format, Time_Format))
            End SyncLock

            ' Runs on the caller's thread. If a timer run is already active, this call returns at
            ' once and the new record waits for that run or the next tick.
            If ImmediateWrite Then
                ProcessValues(Nothing)
            End If

        Catch ex As Exception
            If m_LogErrors Then
                LogError("ClassCSVFile: WriteValues: Main Exception: " & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Two phases: replay every buffered file for the group in list order, then write queued
    ''' records. Queued records are held back while a buffer file is left unfinished, so newer data
    ''' is never written ahead of older buffered data.
    ''' </summary>
    Private Sub ProcessValues(ByVal state As Object)
        Dim bufferVersion As Integer
        Dim startRun As Boolean = False
        ' Claims the run under the lock. A second caller sees the flag set, leaves startRun False
        ' and does nothing.
        SyncLock m_ProcessValuesLock
            If Not m_InProcessValues Then
                m_InProcessValues = True
                startRun = True
            End If
        End SyncLock
        If startRun Then
            Try
                Dim CSVLogData As ClassCSVLogData = Nothing
                Dim DataBufferedOnDisk As Boolean = False
                Dim diskBufferFileName As String = ""
                Dim FileData() As Object = Nothing

                ' Disk buffering is optional. When it is off, the run goes straight to the queue
                ' with DataBufferedOnDisk False.
                If StoreDataLogBufferToDisk Then
                    Try
                        Dim DiskBufferEntries As List(Of Object)
                        ' The shared table maps a group name to its list of buffer file names. A
                        ' missing entry gets an empty list, so later lookups can assume the key
                        ' exists.
                        SyncLock DataBufferFileNamesHashtable
                            If DataBufferFileNamesHashtable.ContainsKey(m_DBName) Then
                                DiskBufferEntries = CType(DataBufferFileNamesHashtable.Item(m_DBName), List(Of Object))
                            Else
                                DiskBufferEntries = New List(Of Object)
                                DataBufferFileNamesHashtable.Add(m_DBName, DiskBufferEntries)
                            End If
                        End SyncLock

                        If DiskBufferEntries.Count > 0 Then
                            diskBufferFileName = CType(DiskBufferEntries.Item(0), String)
                        Else
                            ' When the list is empty, GetAllBufferedFileNames is called. The
                            ' re-check reads the same list object held in the table, so new names
                            ' are only picked up if that call adds them to this instance.
                            GetAllBufferedFileNames(m_DBName, True)
                            If DiskBufferEntries.Count > 0 Then
                                diskBufferFileName = CType(DiskBufferEntries.Item(0), String)
                            End If
                        End If

                    Catch ex As Exception
                        diskBufferFileName = ""
                    End Try

                    ' Handles one file per pass. After a full success the next name is loaded;
                    ' after a failure the name is cleared, which ends the loop.
                    While Not diskBufferFileName = ""

                        ' Marks that buffered data is pending. It is only set back to False once
                        ' the file has been fully written and deleted.
                        DataBufferedOnDisk = True
                        Try
                            If (m_LogTransactionsAlarmLog Or (m_LogTransactionsDataLog And (m_LogTransactionsDataLog_Group = "" Or m_LogTransactionsDataLog_Group = m_DBName))) Then
                                LogCustomString(m_DBName, "ClassCSVFile:ProcessValues: Trying to process buffered file")
                            End If

                            ' The whole file is deserialized into an object array of records. If
                            ' reading or converting fails, FileData becomes Nothing.
                            FileData = ClassByteConvert.FromByte(System.IO.File.ReadAllBytes(diskBufferFileName))

                            If (m_LogTransactionsAlarmLog Or (m_LogTransactionsDataLog And (m_LogTransactionsDataLog_Group = "" Or m_LogTransactionsDataLog_Group = m_DBName))) Then
                                LogCustomString(m_DBName, "ClassCSVFile:ProcessValues: Trying to process buffered file with version: " & bufferVersion.ToString)
                            End If

                        Catch ex As Exception
                            If (m_LogTransactionsAlarmLog Or (m_LogTransactionsDataLog And (m_LogTransactionsDataLog_Group = "" Or m_LogTransactionsDataLog_Group = m_DBName))) Then
                                LogCustomString(m_DBName, "ClassCSVFile:ProcessValues: diskBufferFileName: " & diskBufferFileName & " Exception")
                            End If
                            If m_LogErrors Then
                                LogError("ClassCSVFile: ProcessValues: Error Extracting Buffered Data from File: FileName: " & diskBufferFileName & " Exception")
                            End If
                            FileData = Nothing
                        End Try


                        ' Stays True only while every record in the file writes successfully. On
                        ' the first failure the file is rewritten with the records not yet written.
                        Dim tempFileStateSuccess As Boolean = True

                        ' A file that could not be read counts as a success below, so it is
                        ' deleted and the next file is tried.
                        If Not FileData Is Nothing Then
                            If FileData.GetLength(0) > 0 Then
                                ' Records are written in stored order. The loop stops at the first
                                ' record that does not report SuccesfulWrite.
                                For CurrentItemIndex As Integer = 0 To FileData.GetLength(0) - 1
                                    CSVLogData = CType(FileData(CurrentItemIndex), ClassCSVLogData)

                                    Try
                                        If Not CSVLogData Is Nothing Then
                                            If (m_LogTransactionsAlarmLog Or (m_LogTransactionsDataLog And (m_LogTransactionsDataLog_Group = "" Or m_LogTransactionsDataLog_Group = m_DBName))) Then
                                                LogCustomString(m_DBName, "ClassCSVFile:ProcessValues: localCSVLogData.WriteDataToFile")
                                            End If

                                            m_FileState = CSVLogData.WriteDataToFile(m_LastWriteDateTime, m_LastSuccessRowIndexOnFailure, m_LastSuccessRowIndexOnFailure)

                                            If (m_LogTransactionsAlarmLog Or (m_LogTransactionsDataLog And (m_LogTransactionsDataLog_Group = "" Or m_LogTransactionsDataLog_Group = m_DBName))) Then
                                                LogCustomString(m_DBName, "ClassCSVFile:ProcessValues: after localCSVLogData.WriteDataToFile: m_FileState: " & m_FileState.ToString)
                                            End If
                                        Else
                                            If (m_LogTransactionsAlarmLog Or (m_LogTransactionsDataLog And (m_LogTransactionsDataLog_Group = "" Or m_LogTransactionsDataLog_Group = m_DBName))) Then
                                                LogCustomString(m_DBName, "ClassCSVFile:ProcessValues: localCSVLogData is null")
                                            End If

                                            ' A null entry in the file is treated as a failed
                                            ' write, so it stays at the head of the rewritten
                                            ' file.
                                            m_FileState = FileStateTypes.ErrorWritingValues
                                        End If
                                    Catch ex As Exception
                                        If (m_LogTransactionsAlarmLog Or (m_LogTransactionsDataLog And (m_LogTransactionsDataLog_Group = "" Or m_LogTransactionsDataLog_Group = m_DBName))) Then
                                            LogCustomString(m_DBName, "ClassCSVFile:ProcessValues: Error processing CSV WriteDataToFile: Exception: " & ex.Message)
                                        End If
                                        m_FileState = FileStateTypes.ErrorWritingValues
                                    End Try

                                    If m_FileState = FileStateTypes.SuccesfulWrite Then
                                        m_LastSuccessRowIndexOnFailure = -1
                                        tempFileStateSuccess = True
                                    Else
                                        If (m_LogTransactionsAlarmLog Or (m_LogTransactionsDataLog And (m_LogTransactionsDataLog_Group = "" Or m_LogTransactionsDataLog_Group = m_DBName))) Then
                                            LogCustomString(m_DBName, "ClassCSVFile:ProcessValues: Checking for localCSVLogData.WriteDataToFile state: m_FileState: " & m_FileState.ToString)
                                        End If
                                        tempFileStateSuccess = False
                                        Try
                                            ' Keeps the failed record and everything after it.
                                            ' Example: with 5 records and a failure at index 2,
                                            ' the array has 5 - 1 - 2 + 1 = 3 slots and receives
                                            ' records 2, 3 and 4; records 0 and 1 are not written
                                            ' again.
                                            Dim remainingFileData(0 To FileData.GetLength(0) - 1 - CurrentItemIndex) As Object
                                            Array.Copy(FileData, CurrentItemIndex, remainingFileData, 0, remainingFileData.Length)
                                            ' Overwrites the buffer file in place. If this write
                                            ' fails, the file keeps its original contents and the
                                            ' records already written will be replayed.
                                            System.IO.File.WriteAllBytes(diskBufferFileName, ClassByteConvert.ToByte(remainingFileData))
                                        Catch ex As Exception

                                        End Try
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            tempFileStateSuccess = True
                        End If

                        ' Every record was written, or the file was unreadable: the file is
                        ' deleted and the next name is loaded.
                        If tempFileStateSuccess Then
                            If (m_LogTransactionsAlarmLog Or (m_LogTransactionsDataLog And (m_LogTransactionsDataLog_Group = "" Or m_LogTransactionsDataLog_Group = m_DBName))) Then
                                LogCustomString(m_DBName, "ClassCSVFile:ProcessValues: Removing disk buffer file after success")
                            End If

                            Try
                                System.IO.File.Delete(diskBufferFileName)
                            Catch ex As Exception

                            End Try

                            diskBufferFileName = ""
                            Try
                                Dim DiskBufferEntries As List(Of Object)
                                SyncLock DataBufferFileNamesHashtable
                                    If DataBufferFileNamesHashtable.ContainsKey(m_DBName) Then
                                        DiskBufferEntries = CType(DataBufferFileNamesHashtable.Item(m_DBName), List(Of Object))
                                    Else
                                        DiskBufferEntries = New List(Of Object)
                                        DataBufferFileNamesHashtable.Add(m_DBName, DiskBufferEntries)
                                    End If
                                End SyncLock

                                Try
                                    ' Drops the name just handled. The name is assumed to be at
                                    ' index 0; an exception here is ignored.
                                    DiskBufferEntries.RemoveAt(0)
                                Catch ex As Exception

                                End Try

                                If DiskBufferEntries.Count > 0 Then
                                    diskBufferFileName = CType(DiskBufferEntries.Item(0), String)
                                Else
                                    ' Same refill as before the loop, so files created while the
                                    ' replay was running are also picked up.
                                    GetAllBufferedFileNames(m_DBName, True)
                                    If DiskBufferEntries.Count > 0 Then
                                        diskBufferFileName = CType(DiskBufferEntries.Item(0), String)
                                    End If
                                End If

                            Catch ex As Exception
                                diskBufferFileName = ""
                            End Try

                            DataBufferedOnDisk = False
                        Else
                            If (m_LogTransactionsAlarmLog Or (m_LogTransactionsDataLog And (m_LogTransactionsDataLog_Group = "" Or m_LogTransactionsDataLog_Group = m_DBName))) Then
                                LogCustomString(m_DBName, "ClassCSVFile:ProcessValues: Error writing to file from diskBufferFileName: " & diskBufferFileName)
                            End If
                            diskBufferFileName = ""
                            ' Always buffer in this scenario to not overwrite files
                            DataBufferedOnDisk = True
                        End If
                    End While
                End If

                ' Snapshot of the queue length. It is refreshed after each record, so the loop
                ' ends once the queue is empty.
                Dim localDataBufferCount As Integer
                SyncLock (m_DataQueue)
                    localDataBufferCount = m_DataQueue.Count
                End SyncLock

                Dim successfulWriteTagForConfirmation As Boolean = False
                Dim tagForConfirmationName As String = ""

                ' Each pass works only on the head record, all under the queue lock.
                While localDataBufferCount > 0
                    Try
                        SyncLock (m_DataQueue)
                            Dim headDataItem As Object = Nothing
                            ' The head is only read here. It is removed further down once its
                            ' outcome is decided.
                            m_DataQueue.TryPeek(headDataItem)
                            CSVLogData = CType(headDataItem, ClassCSVLogData)
                            ' While buffered data is pending, no write is tried, and m_FileState
                            ' keeps its last value.
                            If (Not DataBufferedOnDisk) Then

                                Try
                                    m_FileState = CSVLogData.WriteDataToFile(m_LastWriteDateTime, m_LastSuccessRowIndexOnFailure, m_LastSuccessRowIndexOnFailure)

                                    ' Only the first successful record that has a confirmation tag
                                    ' set (and does not confirm on buffering) supplies the tag.
                                    ' The tag is written once, after the loop.
                                    If (m_FileState = FileStateTypes.SuccesfulWrite And successfulWriteTagForConfirmation = False) Then

                                        If m_FileState = FileStateTypes.SuccesfulWrite Then
                                            If CSVLogData.m_UseTagValueForConfirmation And Not CSVLogData.m_TagForConfirmation = "" And Not CSVLogData.m_ConfirmWithSuccessWhenWrittenToBuffer Then
                                                tagForConfirmationName = CSVLogData.m_TagForConfirmation
                                                successfulWriteTagForConfirmation = True
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    If (m_LogTransactionsAlarmLog Or (m_LogTransactionsDataLog And (m_LogTransactionsDataLog_Group = "" Or m_LogTransactionsDataLog_Group = m_DBName))) Then
                                        LogCustomString(m_DBName, "ClassCSVFile:ProcessValues: Error writing to file Exception")
                                    End If
                                    m_FileState = FileStateTypes.ErrorWritingValues
                                End Try
                            End If

                            ' Evaluates as (success and nothing pending on disk) or
                            ' DoNotBufferOnError. With DoNotBufferOnError set, a failed record is
                            ' dequeued and dropped rather than retried or buffered.
                            If m_FileState = FileStateTypes.SuccesfulWrite And Not DataBufferedOnDisk Or CSVLogData.m_DoNotBufferOnError Then
                                m_LastSuccessRowIndexOnFailure = -1

                                Try
                                    Dim localDataChangeDirectItem As Object = Nothing
                                    m_DataQueue.TryDequeue(localDataChangeDirectItem)
                                    CSVLogData = CType(localDataChangeDirectItem, ClassCSVLogData)
                                Catch ex As Exception

                                End Try
                            Else
                                ' The head record was not removed, so the run stops here and the
                                ' queue stays as it is, unless a spill to disk happens below.
                                If StoreDataLogBufferToDisk Then
                                    ' Check Timing
                                    If (m_DataQueue.Count > 0 AndAlso (m_ProcessValuesLastWriteTime.AddMinutes(-1) > DateTime.UtcNow) Or (m_ProcessValuesLastWriteTime.AddMinutes(1) < DateTime.UtcNow)) Then
                                        If (m_LogTransactionsAlarmLog Or (m_LogTransactionsDataLog And (m_LogTransactionsDataLog_Group = "" Or m_LogTransactionsDataLog_Group = m_DBName))) Then
                                            LogCustomString(m_DBName, "ClassCSVFile:ProcessValues: Buffering due to time difference")
                                        End If

                                        m_ProcessValuesLastWriteTime = DateTime.UtcNow

                                        ' File name is "DataCSV_", the group, "_DataCSV", a
                                        ' 14-digit UTC timestamp to the second, and ".dlb".
                                        Dim filename As String = "DataCSV_" & m_DBName & "_DataCSV" & DateTime.UtcNow.ToString("yyyyMMddHHmmss") & ".dlb"
                                        Try
                                            ' The array is sized from the queue count at this
                                            ' moment, and CopyTo fills it in FIFO order, so a
                                            ' later replay writes the records in their original
                                            ' order.
                                            Dim tempCSVLogDataSerialize(0 To m_DataQueue.Count - 1) As Object
                                            m_DataQueue.CopyTo(tempCSVLogDataSerialize, 0)
                                            ' The queue is swapped for an empty one once its
                                            ' contents are written. From then on the captured
                                            ' records exist only in the buffer file.
                                            System.IO.File.WriteAllBytes(StoreDataLogBufferPathToUse & filename, ClassByteConvert.ToByte(tempCSVLogDataSerialize))
                                            ' Only reached when the file was written. If writing
                                            ' failed, the old queue is kept and retried on the
                                            ' next run.
                                            m_DataQueue = New System.Collections.Concurrent.ConcurrentQueue(Of Object)
                                        Catch ex As Exception
                                            If m_LogErrors Then
                                                LogError("ClassCSVFile: ProcessValues: StoreDataQueueToDisk for filename: " & filename & " Exception")
                                            End If
                                        End Try
                                    End If

                                End If
                                ' Clears the flag outside m_ProcessValuesLock and leaves without
                                ' reaching the confirmation write, so a tag captured earlier in
                                ' this run is not written.
                                m_InProcessValues = False
                                Exit Sub
                            End If

                            localDataBufferCount = m_DataQueue.Count

                        End SyncLock

                    Catch ex As Exception
                        ' Any unexpected error ends the run with the head record still queued for
                        ' the next tick.
                        m_InProcessValues = False
                        Exit Sub
                    End Try
                End While

                ' At most one confirmation write per run, after the queue has been fully drained.
                If successfulWriteTagForConfirmation Then
                    AddWriteValue(tagForConfirmationName, True)
                End If
            Catch ex As Exception
                If m_LogErrors Then
                    LogError("ClassCSVFile: ProcessValues: Main Exception")
                End If
            End Try
            ' Reached after normal completion or an outer exception, so the next tick can start a
            ' run.
            m_InProcessValues = False
        End If
    End Sub

    ''' <summary>
    ''' Discards every record still waiting in memory. Buffer files already on disk are left alone
    ''' and are still replayed by ProcessValues.
    ''' </summary>
    Friend Sub ClearValues()
        Try
            SyncLock (m_DataQueue)
                m_DataQueue = New System.Collections.Concurrent.ConcurrentQueue(Of Object)
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

End Class
