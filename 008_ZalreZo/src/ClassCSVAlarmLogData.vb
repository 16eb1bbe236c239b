''' <summary>
''' Appends batches of alarm records to CSV files, choosing the file for each record from one of its
''' stored times, and keeps each file's columns in step with a fixed list of field names. The
''' constructor copies the caller's flat object array and fixes the per-alarm stride.
''' WriteDataToFile then reads the alarm count from the header slots and opens or creates each
''' target file. It maps the file's existing header names onto field indices, appends any missing
''' columns (padding older rows with blank cells), and writes one row per alarm. Failures at the
''' directory, file-creation and file-open steps are reported once per database name through shared
''' dictionaries on OASAlarmLog, and each row write attempt enqueues a status item on
''' OASAlarms.AlarmsToProcessQueue.
''' </summary>
Friend Class ClassCSVAlarmLogData
    Private m_DBName As String
    ''' <summary>
    ''' Flat layout: slots 0 to 4 form a header, of which slot 4 is read as the alarm count. Each
    ''' alarm then occupies m_NumberOfWriteDataFields consecutive slots, starting at
    ''' m_NumberOfWriteHeaderRows.
    ''' </summary>
    Private m_WriteArray() As Object
    ''' <summary>
    ''' Joined directly in front of m_CSVFileName with no separator added, so it must end in a
    ''' directory separator when it names a folder; any text after the last separator becomes a file
    ''' name prefix.
    ''' </summary>
    Private m_PathForCSVFileName As String = ""
    Private m_CSVFileName As String
    ''' <summary>
    ''' When set, the chosen alarm time is appended to the base name as yyyyMMdd, HH and mm, in that
    ''' order, so records split into per-day, per-hour or per-minute files.
    ''' </summary>
    Private m_AppendDateToCSVFileName As Boolean = False
    Private m_AppendHourToCSVFileName As Boolean = False
    Private m_AppendMinuteToCSVFileName As Boolean = False
    ''' <summary>
    ''' Alarm k's fields begin at slot 5 + k * m_NumberOfWriteDataFields; with the default stride of
    ''' 18, alarm 2 starts at slot 41.
    ''' </summary>
    Private m_NumberOfWriteHeaderRows As Integer = 5
    Private m_NumberOfWriteDataFields As Integer = 18
    ''' <summary>
    ''' Sizes the column-name and mapping arrays; it equals the stride in both modes, so every field
    ''' has exactly one possible column.
    ''' </summary>
    Private m_NumberOfAlarmFields As Integer = 18

    ''' <summary>
    ''' Set only in the constructor together with the 27-field stride; it decides whether the nine
    ''' extra column names are filled in.
    ''' </summary>
    Private m_ZALDETORGarvaRen As Boolean
    ''' <summary>
    ''' Kept across calls on the same instance. The open and write steps are skipped whenever it
    ''' holds ErrorCreatingFile, and only a row write attempt or the outer handler changes it to
    ''' another value.
    ''' </summary>
    Private m_FileState As FileStateTypes

    ''' <summary>
    ''' The array is copied into a new array of the same length, so later changes to the caller's
    ''' slots do not affect this instance, though the element objects are shared. Passing Nothing
    ''' throws from GetLength; an empty array is accepted here but makes WriteDataToFile fail when
    ''' it reads slot 0.
    ''' </summary>
    Public Sub New(ByVal DBName As String, ByVal PathForCSVFileName As String, ByVal CSVFileName As String, ByVal AppendDateToCSVFileName As Boolean, ByVal AppendHourToCSVFileName As Boolean, ByVal AppendMinuteToCSVFileName As Boolean, ByVal WriteArray As Object())
        Dim WriteArrayCount As Integer

        m_DBName = DBName
        WriteArrayCount = WriteArray.GetLength(0)
        ReDim m_WriteArray(WriteArrayCount - 1)
        WriteArray.CopyTo(m_WriteArray, 0)

        m_PathForCSVFileName = PathForCSVFileName
        m_CSVFileName = CSVFileName
        m_AppendDateToCSVFileName = AppendDateToCSVFileName
        m_AppendHourToCSVFileName = AppendHourToCSVFileName
        m_AppendMinuteToCSVFileName = AppendMinuteToCSVFileName

        ' With OEM_ZALDETOR each alarm takes 27 slots instead of 18, and nine more column names
        ' are used. The stride and the column count must change together, or every alarm after the
        ' first is read from the wrong slots.
        If OEM_ZALDETOR Then
            m_NumberOfWriteDataFields = 27
            m_NumberOfAlarmFields = 27
            m_ZALDETORGarvaRen = True
        End If

    End Sub

    ''' <summary>
    ''' Returns the final m_FileState: SuccesfulWrite or ErrorWritingValues from the last row
    ''' attempted, ErrorCreatingFile if the directory, file or open step failed, or the unchanged
    ''' earlier value when there are no alarms.
    ''' </summary>
    Friend Function WriteDataToFile() As FileStateTypes
        Dim AlarmChangeTime As DateTime
        Dim AlarmActiveLastTime As DateTime
        ' Declared outside the Try so the outer handler can close it; it holds the append writer
        ' for the current file across loop iterations while the file name stays the same.
        Dim CSVOUTFile As System.IO.StreamWriter = Nothing

        Try
            Dim NumberOfAlarms As Integer
            Dim AlarmCount As Integer
            Dim FieldCount1 As Integer
            Dim FieldCount2 As Integer
            Dim WriteString As String
            Dim NumberOfColumns As Integer
            Dim WriteNumber As Integer
            Dim WriteDouble As Double
            Dim worktext As String
            Dim cfilename As String
            ' Starts empty, so the first alarm always goes through the open-and-map step; it is
            ' set only after the append writer opens.
            Dim lastcfilename As String = ""
            Dim ColumnCount As Integer
            ' MapArray(field) holds the 1-based file column of that field, and TempMapArray(file
            ' column) holds the 1-based field index written there; 0 means no match in either.
            Dim MapArray As Integer()
            Dim TempMapArray As Integer()
            Dim ColumnNames As String()
            Dim WriteHeaderString As String = ""
            Dim CSVHeaders As String() = Nothing
            Dim FileExists As Boolean

            Dim CSVINFile As System.IO.StreamReader = Nothing

            Try
                ' Only the directory portion up to and including the last separator is created;
                ' for a path such as C:\Logs\Alarm_ that is C:\Logs\.
                If m_PathForCSVFileName.Contains(System.IO.Path.DirectorySeparatorChar) Then
                    Dim DirLastIndex As Integer = m_PathForCSVFileName.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
                    Dim tempstring As String = m_PathForCSVFileName.Substring(0, DirLastIndex + 1)
                    Dim tempdirinfo As New System.IO.DirectoryInfo(tempstring)
                    If tempdirinfo.Exists = False Then
                        tempdirinfo.Create()
                    End If
                End If
                ' Count is tested outside the lock as a cheap pre-check; the key is removed under
                ' the lock and the recovery message is logged only when this database had a
                ' recorded directory error.
                If OASAlarmLog.m_AlarmCSVCreateDirectorySystemErrors.Count > 0 Then
                    Dim tempRemoveSystemError As Boolean = False
                    SyncLock (OASAlarmLog.m_AlarmCSVCreateDirectorySystemErrors)
                        If OASAlarmLog.m_AlarmCSVCreateDirectorySystemErrors.ContainsKey(m_DBName) Then
                            OASAlarmLog.m_AlarmCSVCreateDirectorySystemErrors.Remove(m_DBName)
                            tempRemoveSystemError = True
                        End If
                    End SyncLock
                    If tempRemoveSystemError Then
                        LogSystemError(0, False, "Alarm Log", m_DBName, "Create CSV Directory", 1, "ClassAlarmCSVFile: WriteDataToFile: Directory Created", False, False, "")
                    End If
                End If
            Catch ex As Exception
                ' The method returns at once here, without reading the array.
                m_FileState = FileStateTypes.ErrorCreatingFile

                ' The key is added only if absent, so a recurring directory error logs and
                ' enqueues its system alarm only the first time, until a later success removes the
                ' key.
                Dim SendSystemError As Boolean = False
                SyncLock (OASAlarmLog.m_AlarmCSVCreateDirectorySystemErrors)
                    If Not OASAlarmLog.m_AlarmCSVCreateDirectorySystemErrors.ContainsKey(m_DBName) Then
                        OASAlarmLog.m_AlarmCSVCreateDirectorySystemErrors.Add(m_DBName, m_DBName)
                        SendSystemError = True
                    End If
                End SyncLock
                If SendSystemError Then
                    LogSystemErrorWithStack(0, True, "Alarm Log", m_DBName, "Create CSV Directory", 1, "ClassAlarmCSVFile: WriteDataToFile: Error Creating Directory Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                    Dim AlarmX As ClassAlarmToProcess
                    ' TimeStampIsUTC chooses UTC or local time for the queued item's timestamp;
                    ' the same choice is made at every enqueue below.
                    If TimeStampIsUTC Then
                        AlarmX = New ClassAlarmToProcess(m_DBName & "_AlarmLogCSV", "System", "System", 0, m_DBName & " CSV Alarm Logging Error Creating File", True, 0, Date.UtcNow, 0, False, False)
                    Else
                        AlarmX = New ClassAlarmToProcess(m_DBName & "_AlarmLogCSV", "System", "System", 0, m_DBName & " CSV Alarm Logging Error Creating File", True, 0, Date.Now, 0, False, False)
                    End If
                    SyncLock (OASAlarms.AlarmsToProcessQueue)
                        OASAlarms.AlarmsToProcessQueue.Enqueue(AlarmX)
                    End SyncLock
                End If

                Return m_FileState
            End Try

            Dim AlarmID As Integer = CType(m_WriteArray(0), Integer)
            Dim AlarmGroup As Integer = CType(m_WriteArray(2), Integer)
            ' Slot 4 gives the number of records that follow the header; a value that cannot
            ' convert to Integer throws into the outer handler.
            NumberOfAlarms = CType(m_WriteArray(4), Integer)

            Dim AlarmActive As Boolean
            Dim AlarmAcked As Boolean
            Dim NoFileString As Boolean = False

            ' With zero or a negative count nothing is opened or written, and m_FileState is
            ' returned unchanged from any earlier call.
            If NumberOfAlarms < 1 Then
                NoFileString = True
            End If

            If NoFileString = False Then

                ' Both map arrays are sized to the field count; TempMapArray is later resized to
                ' the file's header width.
                ReDim MapArray(m_NumberOfAlarmFields - 1)
                ReDim TempMapArray(m_NumberOfAlarmFields - 1)
                ReDim ColumnNames(m_NumberOfAlarmFields - 1)

                ' Names are compared with the file's header text using = and no trimming, so an
                ' existing column is reused only on an exact match; renaming one here makes each
                ' existing file gain a new column under the new name.
                ColumnNames(0) = "Alarm ID"
                ColumnNames(1) = "Alarm Type"
                ColumnNames(2) = "Alarm Group"
                ColumnNames(3) = "Priority"
                ColumnNames(4) = "Alarm Text"
                ColumnNames(5) = "Active"
                ColumnNames(6) = "Acked"
                ColumnNames(7) = "Time Delay"
                ColumnNames(8) = "Alarm Value"
                ColumnNames(9) = "Cleared Value"
                ColumnNames(10) = "Alarm Limit"
                ColumnNames(11) = "Alarm Date/Time"
                ColumnNames(12) = "Cleared Date/Time"
                ColumnNames(13) = "Acked Date/Time"
                ColumnNames(14) = "Acked User"
                ColumnNames(15) = "Units"
                ColumnNames(16) = "Document"
                ColumnNames(17) = "Comment"

                ' Indexes 18 to 26 exist only when the arrays were sized to 27 in the constructor.
                If (m_ZALDETORGarvaRen) Then
                    ColumnNames(18) = "Equipment Type"
                    ColumnNames(19) = "Building Number"
                    ColumnNames(20) = "Zone_Column"
                    ColumnNames(21) = "Level"
                    ColumnNames(22) = "ID"
                    ColumnNames(23) = "Class"
                    ColumnNames(24) = "Category"
                    ColumnNames(25) = "Manufacturer"
                    ColumnNames(26) = "AlarmGUID"
                End If


                For AlarmCount = 0 To NumberOfAlarms - 1
                    WriteString = ""
                    ' Slots 5 and 6 of each record are the active and acked flags; they decide
                    ' which stored time names the file.
                    AlarmActive = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + 5), Boolean)
                    AlarmAcked = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + 6), Boolean)
                    ' Cleared and unacked uses slot 11, active and unacked uses slot 10, and
                    ' active and acked uses slot 12. The write switch below shows that these slots
                    ' hold the cleared, alarm and acked times.
                    If AlarmActive = False And AlarmAcked = False Then
                        AlarmChangeTime = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + 11), Date)
                    ElseIf AlarmActive = True And AlarmAcked = False Then
                        AlarmChangeTime = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + 10), Date)
                    ElseIf AlarmActive = True And AlarmAcked = True Then
                        AlarmChangeTime = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + 12), Date)
                    ElseIf AlarmActive = False And AlarmAcked = True Then
                        ' Cleared and acked takes the later of the cleared and acked times; an
                        ' alarm cleared at 10:15 and acked at 10:20 is filed by 10:20.
                        AlarmActiveLastTime = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + 12), Date)
                        AlarmChangeTime = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + 11), Date)
                        If AlarmChangeTime < AlarmActiveLastTime Then
                            AlarmChangeTime = AlarmActiveLastTime
                        End If
                    End If

                    ' Example: base name Alarms with the hour and minute flags set and a chosen
                    ' time of 14:05 gives Alarms1405.csv under the path.
                    cfilename = m_PathForCSVFileName & m_CSVFileName
                    If m_AppendDateToCSVFileName = True Then
                        cfilename &= AlarmChangeTime.ToString("yyyyMMdd")
                    End If
                    If m_AppendHourToCSVFileName = True Then
                        cfilename &= AlarmChangeTime.ToString("HH")
                    End If
                    If m_AppendMinuteToCSVFileName = True Then
                        cfilename &= AlarmChangeTime.ToString("mm")
                    End If
                    cfilename &= ".csv"

                    ' The file is re-examined only when its name differs from the previous
                    ' alarm's; consecutive alarms for the same file reuse the open writer.
                    If lastcfilename <> cfilename Then
                        Try
                            If Not CSVOUTFile Is Nothing Then CSVOUTFile.Close()
                        Catch ex As Exception
                        End Try
                        ' Maps are zeroed so column positions from the previous file do not carry
                        ' over.
                        For FieldCount1 = 0 To MapArray.GetLength(0) - 1
                            MapArray(FieldCount1) = 0
                        Next
                        For FieldCount1 = 0 To TempMapArray.GetLength(0) - 1
                            TempMapArray(FieldCount1) = 0
                        Next

                        FileExists = False
                        NumberOfColumns = 0
                        WriteHeaderString = ""
                        Try
                            ' A missing file makes the StreamReader constructor throw, and the
                            ' empty Catch turns that into FileExists = False and zero existing
                            ' columns. An existing empty file makes ReadLine return Nothing, so
                            ' Split throws and is handled the same way.
                            CSVINFile = New System.IO.StreamReader(cfilename)
                            If CSVINFile IsNot Nothing Then
                                CSVHeaders = CSVINFile.ReadLine.Split(CSVDelimiter, StringSplitOptions.None)
                                FileExists = True
                                ' Example: header Alarm ID,Alarm Text,Note gives TempMapArray
                                ' {1,5,0}, MapArray(0)=1 and MapArray(4)=2, and Note stays blank
                                ' in new rows. If the file repeats a known name, both columns get
                                ' the field and MapArray keeps the later one.
                                ReDim TempMapArray(CSVHeaders.GetLength(0) - 1)
                                NumberOfColumns = CSVHeaders.GetLength(0)
                                If NumberOfColumns < 0 Then NumberOfColumns = 0
                                If CSVHeaders.GetLength(0) > 0 Then
                                    For FieldCount1 = 0 To CSVHeaders.GetLength(0) - 1
                                        For FieldCount2 = 0 To ColumnNames.GetLength(0) - 1
                                            If ColumnNames(FieldCount2) = CSVHeaders(FieldCount1) Then
                                                TempMapArray(FieldCount1) = FieldCount2 + 1
                                                MapArray(FieldCount2) = FieldCount1 + 1
                                                Exit For
                                            End If
                                        Next
                                    Next
                                End If
                            Else
                                NumberOfColumns = 0
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            ' The reader is closed before any writer is opened on the same file.
                            If CSVINFile IsNot Nothing Then CSVINFile.Close()
                        Catch ex As Exception
                        End Try

                        ' The header is rebuilt from the existing names joined with CSVDelimiter,
                        ' so new columns are appended after them in their original order.
                        If FileExists = True Then
                            For FieldCount1 = 0 To CSVHeaders.GetLength(0) - 1
                                If FieldCount1 > 0 Then
                                    WriteHeaderString &= CSVDelimiter
                                End If
                                WriteHeaderString &= CSVHeaders(FieldCount1)
                            Next
                        End If
                        ' Each unmatched field gets the next column number, in field order.
                        ' Continuing the example, the 16 unmatched fields become columns 4 to 19
                        ' and ColumnCount ends at 19; for a new file every field is added from
                        ' column 1.
                        ColumnCount = NumberOfColumns
                        For FieldCount2 = 0 To ColumnNames.GetLength(0) - 1
                            If MapArray(FieldCount2) < 1 Then
                                ColumnCount = ColumnCount + 1
                                MapArray(FieldCount2) = ColumnCount
                                ' Grows TempMapArray by one slot per added column; the row loop
                                ' reads only the first ColumnCount entries.
                                ReDim Preserve TempMapArray(TempMapArray.GetLength(0))
                                TempMapArray(ColumnCount - 1) = FieldCount2 + 1
                                If WriteHeaderString <> "" Then
                                    WriteHeaderString &= CSVDelimiter
                                End If
                                WriteHeaderString &= ColumnNames(FieldCount2)
                            End If
                        Next
                        ' Writes only when columns were added. An existing file is copied through
                        ' a .tmp file with the new header, while a new file gets only the header
                        ' line. qx records the step reached so the error message names the failing
                        ' step.
                        If ColumnCount > NumberOfColumns Then
                            Dim qx As Integer = 0
                            Try ' in case someone has the file open
                                If FileExists = True Then
                                    qx = 1
                                    ' Append False overwrites any .tmp file left from an earlier
                                    ' run.
                                    CSVOUTFile = New System.IO.StreamWriter(cfilename & ".tmp", False)
                                    qx = 2
                                    CSVOUTFile.WriteLine(WriteHeaderString)
                                    qx = 3
                                    CSVINFile = New System.IO.StreamReader(cfilename)
                                    qx = 4
                                    ' This first ReadLine consumes the old header, which the new
                                    ' header replaces.
                                    worktext = CSVINFile.ReadLine()
                                    qx = 5
                                    ' Copying ends at the first empty line or at end of file,
                                    ' because ReadLine then returns Nothing, which compares equal
                                    ' to "" in Visual Basic.
                                    Do While worktext <> ""
                                        Try
                                            worktext = CSVINFile.ReadLine()
                                            If worktext = "" Then
                                                Exit Do
                                            End If
                                            ' Example: 3 existing plus 16 added columns appends 16
                                            ' delimiters, so old rows keep their values and get
                                            ' blank cells for the new columns.
                                            For FieldCount1 = NumberOfColumns To ColumnCount - 1
                                                worktext &= CSVDelimiter
                                            Next
                                        Catch ex As Exception
                                            worktext = ""
                                        End Try
                                        If worktext = "" Then
                                            Exit Do
                                        End If
                                        CSVOUTFile.WriteLine(worktext)
                                    Loop

                                    qx = 6
                                    Try
                                        ' Both streams are closed before the copy, so neither the
                                        ' original nor the .tmp file is held open by this method
                                        ' when the original is overwritten.
                                        If Not CSVINFile Is Nothing Then CSVINFile.Close()
                                    Catch ex As Exception
                                    End Try
                                    qx = 7
                                    Try
                                        If Not CSVOUTFile Is Nothing Then CSVOUTFile.Close()
                                    Catch ex As Exception
                                    End Try

                                    qx = 8
                                    ' Overwrite True replaces the original with the rewritten
                                    ' copy, then the .tmp file is deleted.
                                    Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(cfilename & ".tmp", cfilename, True)
                                    qx = 9
                                    System.IO.File.Delete(cfilename & ".tmp")
                                Else
                                    qx = 10
                                    ' Append False creates or truncates the file with just the
                                    ' header, including an existing file whose header could not be
                                    ' read; rows follow through the append writer opened below.
                                    CSVOUTFile = New System.IO.StreamWriter(cfilename, False)
                                    qx = 11
                                    CSVOUTFile.WriteLine(WriteHeaderString)
                                    qx = 12
                                    CSVOUTFile.Close()
                                End If
                                ' Clears this database's create-file entry and logs recovery once,
                                ' mirroring the directory case.
                                If OASAlarmLog.m_AlarmCSVCreateFileSystemErrors.Count > 0 Then
                                    Dim tempRemoveSystemError As Boolean = False
                                    SyncLock (OASAlarmLog.m_AlarmCSVCreateFileSystemErrors)
                                        If OASAlarmLog.m_AlarmCSVCreateFileSystemErrors.ContainsKey(m_DBName) Then
                                            OASAlarmLog.m_AlarmCSVCreateFileSystemErrors.Remove(m_DBName)
                                            tempRemoveSystemError = True
                                        End If
                                    End SyncLock
                                    If tempRemoveSystemError Then
                                        LogSystemError(0, False, "Alarm Log", m_DBName, "Create File", 1, "ClassAlarmCSVFile: WriteDataToFile: File Created", False, False, "")
                                    End If
                                End If
                            Catch ex As Exception
                                ' Setting ErrorCreatingFile stops this and every later alarm in
                                ' the call from being opened or written, since the write step that
                                ' would change it is skipped.
                                m_FileState = FileStateTypes.ErrorCreatingFile

                                Dim SendSystemError As Boolean = False
                                SyncLock (OASAlarmLog.m_AlarmCSVCreateFileSystemErrors)
                                    If Not OASAlarmLog.m_AlarmCSVCreateFileSystemErrors.ContainsKey(m_DBName) Then
                                        OASAlarmLog.m_AlarmCSVCreateFileSystemErrors.Add(m_DBName, m_DBName)
                                        SendSystemError = True
                                    End If
                                End SyncLock
                                If SendSystemError Then
                                    LogSystemErrorWithStack(0, True, "Alarm Log", m_DBName, "Create File", 1, "ClassAlarmCSVFile: WriteDataToFile: Error Creating File Error Step: " & qx.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                    Dim AlarmX As ClassAlarmToProcess
                                    If TimeStampIsUTC Then
                                        AlarmX = New ClassAlarmToProcess(m_DBName & "_AlarmLogCSV", "System", "System", 0, m_DBName & " CSV Alarm Logging Error Creating File", True, 0, Date.UtcNow, 0, False, False)
                                    Else
                                        AlarmX = New ClassAlarmToProcess(m_DBName & "_AlarmLogCSV", "System", "System", 0, m_DBName & " CSV Alarm Logging Error Creating File", True, 0, Date.Now, 0, False, False)
                                    End If
                                    SyncLock (OASAlarms.AlarmsToProcessQueue)
                                        OASAlarms.AlarmsToProcessQueue.Enqueue(AlarmX)
                                    End SyncLock
                                End If
                            End Try
                        End If
                        ' Closes the rewrite or header writer and the reader on every path,
                        ' including after a failed rewrite, before the append writer is opened.
                        Try
                            If CSVOUTFile IsNot Nothing Then
                                CSVOUTFile.Close()
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            If CSVINFile IsNot Nothing Then
                                CSVINFile.Close()
                            End If
                        Catch ex As Exception
                        End Try

                        If m_FileState <> FileStateTypes.ErrorCreatingFile Then
                            Try
                                ' Append True creates the file if it is missing; lastcfilename is
                                ' updated only after this succeeds.
                                CSVOUTFile = New System.IO.StreamWriter(cfilename, True)
                                lastcfilename = cfilename
                                If OASAlarmLog.m_AlarmCSVOpenFileSystemErrors.Count > 0 Then
                                    Dim tempRemoveSystemError As Boolean = False
                                    SyncLock (OASAlarmLog.m_AlarmCSVOpenFileSystemErrors)
                                        If OASAlarmLog.m_AlarmCSVOpenFileSystemErrors.ContainsKey(m_DBName) Then
                                            OASAlarmLog.m_AlarmCSVOpenFileSystemErrors.Remove(m_DBName)
                                            tempRemoveSystemError = True
                                        End If
                                    End SyncLock
                                    If tempRemoveSystemError Then
                                        LogSystemError(0, False, "Alarm Log", m_DBName, "Open File", 1, "ClassAlarmCSVFile: WriteDataToFile: File Opened", False, False, "")
                                    End If
                                End If
                            Catch ex As Exception
                                ' Uses the same once-per-database latch with the open-file
                                ' dictionary, and also logs through LogError when m_LogErrors is
                                ' set.
                                m_FileState = FileStateTypes.ErrorCreatingFile
                                Dim SendSystemError As Boolean = False
                                SyncLock (OASAlarmLog.m_AlarmCSVOpenFileSystemErrors)
                                    If Not OASAlarmLog.m_AlarmCSVOpenFileSystemErrors.ContainsKey(m_DBName) Then
                                        OASAlarmLog.m_AlarmCSVOpenFileSystemErrors.Add(m_DBName, m_DBName)
                                        SendSystemError = True
                                    End If
                                End SyncLock
                                If SendSystemError Then
                                    LogSystemErrorWithStack(0, True, "Alarm Log", m_DBName, "Open File", 1, "ClassAlarmCSVFile: WriteDataToFile: Error Opening File Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                    Dim AlarmX As ClassAlarmToProcess
                                    If TimeStampIsUTC Then
                                        AlarmX = New ClassAlarmToProcess(m_DBName & "_AlarmLogCSV", "System", "System", 0, m_DBName & " CSV Alarm Logging Error Creating File", True, 0, Date.UtcNow, 0, False, False)
                                    Else
                                        AlarmX = New ClassAlarmToProcess(m_DBName & "_AlarmLogCSV", "System", "System", 0, m_DBName & " CSV Alarm Logging Error Creating File", True, 0, Date.Now, 0, False, False)
                                    End If
                                    SyncLock (OASAlarms.AlarmsToProcessQueue)
                                        OASAlarms.AlarmsToProcessQueue.Enqueue(AlarmX)
                                    End SyncLock
                                End If
                                If m_LogErrors Then LogError("ClassAlarmCSVFile: WriteDataToFile: Error Creating File Exception: " & ex.Message)
                            End Try
                        End If
                    End If
                    ' Each row is built from TempMapArray: an entry of 0 writes an empty cell,
                    ' otherwise the 1-based field index picks the value. A delimiter precedes
                    ' every cell but the first, so each row has ColumnCount cells in file column
                    ' order, and values are appended without quoting.
                    If m_FileState <> FileStateTypes.ErrorCreatingFile Then
                        For FieldCount1 = 0 To ColumnCount - 1
                            FieldCount2 = TempMapArray(FieldCount1)
                            If FieldCount2 < 1 Then
                                If FieldCount1 > 0 Then
                                    WriteString &= CSVDelimiter
                                End If
                            Else
                                Dim tempcount As Integer
                                ' Field index and data slot differ for fields 10 to 15: field 10
                                ' (Alarm Limit) is stored in slot 15, and fields 11 to 15 are in
                                ' slots 10 to 14. Example: the Acked User column, field 14, is
                                ' tested and read at slot 13.
                                Select Case FieldCount2 - 1
                                    Case 10
                                        tempcount = 15
                                    Case 11
                                        tempcount = 10
                                    Case 12
                                        tempcount = 11
                                    Case 13
                                        tempcount = 12
                                    Case 14
                                        tempcount = 13
                                    Case 15
                                        tempcount = 14
                                    Case Else
                                        tempcount = FieldCount2 - 1
                                End Select
                                ' A Nothing slot yields an empty cell but still keeps its
                                ' delimiter.
                                If m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + tempcount) Is Nothing Then
                                    If FieldCount1 > 0 Then
                                        WriteString &= CSVDelimiter
                                    End If
                                Else
                                    If FieldCount1 > 0 Then
                                        WriteString &= CSVDelimiter
                                    End If
                                    ' Text fields go through CType to String, whole numbers use
                                    ' format "0", flags become TRUE or FALSE, doubles use the
                                    ' default culture-dependent ToString, and dates use
                                    ' HistoryDateFormat or the short date plus HH:mm:ss.fffffff.
                                    Select Case FieldCount2 - 1
                                        Case 0
                                            worktext = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), String)
                                            WriteString &= worktext
                                        Case 1
                                            worktext = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), String)
                                            WriteString &= worktext
                                        Case 2
                                            worktext = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), String)
                                            WriteString &= worktext
                                        Case 3
                                            WriteNumber = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), Integer)
                                            WriteString &= WriteNumber.ToString("0")
                                        Case 4
                                            worktext = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), String)
                                            WriteString &= worktext
                                        Case 5
                                            AlarmActive = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), Boolean)
                                            If AlarmActive = True Then
                                                WriteString &= "TRUE"
                                            Else
                                                WriteString &= "FALSE"
                                            End If
                                        Case 6
                                            ' Field 6 is the acked flag; AlarmActive is only
                                            ' reused here as a temporary.
                                            AlarmActive = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), Boolean)
                                            If AlarmActive = True Then
                                                WriteString &= "TRUE"
                                            Else
                                                WriteString &= "FALSE"
                                            End If
                                        Case 7
                                            WriteNumber = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), Integer)
                                            WriteString &= WriteNumber.ToString("0")
                                        Case 8
                                            WriteDouble = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), Double)
                                            WriteString &= WriteDouble.ToString
                                        Case 9
                                            WriteDouble = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), Double)
                                            WriteString &= WriteDouble.ToString
                                        Case 10
                                            WriteDouble = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + 15), Double)
                                            WriteString &= WriteDouble.ToString
                                        Case 11
                                            ' Reusing AlarmChangeTime for output does not affect
                                            ' file choice, because this alarm's file name was
                                            ' already computed.
                                            AlarmChangeTime = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + 10), Date)
                                            If EnableHistoryDateFormat Then
                                                WriteString &= AlarmChangeTime.ToString(HistoryDateFormat)
                                            Else
                                                ' ToShortDateString follows the current culture, so
                                                ' the date part varies by machine; the time part is
                                                ' always 24-hour with seven fractional digits.
                                                WriteString &= AlarmChangeTime.ToShortDateString & " " & AlarmChangeTime.ToString("HH:mm:ss.fffffff")
                                            End If
                                        Case 12
                                            AlarmChangeTime = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + 11), Date)
                                            If EnableHistoryDateFormat Then
                                                WriteString &= AlarmChangeTime.ToString(HistoryDateFormat)
                                            Else
                                                WriteString &= AlarmChangeTime.ToShortDateString & " " & AlarmChangeTime.ToString("HH:mm:ss.fffffff")
                                            End If
                                        Case 13
                                            AlarmChangeTime = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + 12), Date)
                                            If EnableHistoryDateFormat Then
                                                WriteString &= AlarmChangeTime.ToString(HistoryDateFormat)
                                            Else
                                                WriteString &= AlarmChangeTime.ToShortDateString & " " & AlarmChangeTime.ToString("HH:mm:ss.fffffff")
                                            End If
                                        Case 14
                                            worktext = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + 13), String)
                                            WriteString &= worktext
                                        Case 15
                                            worktext = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + 14), String)
                                            WriteString &= worktext
                                        Case 16
                                            worktext = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), String)
                                            WriteString &= worktext
                                        Case 17
                                            worktext = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), String)
                                            WriteString &= worktext
                                        Case 18
                                            WriteNumber = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), Integer)
                                            WriteString &= WriteNumber.ToString("0")
                                        Case 19
                                            WriteNumber = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), Integer)
                                            WriteString &= WriteNumber.ToString("0")
                                        Case 20
                                            WriteNumber = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), Integer)
                                            WriteString &= WriteNumber.ToString("0")
                                        Case 21
                                            WriteNumber = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), Integer)
                                            WriteString &= WriteNumber.ToString("0")
                                        Case 22
                                            WriteNumber = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), Integer)
                                            WriteString &= WriteNumber.ToString("0")
                                        Case 23
                                            WriteNumber = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), Integer)
                                            WriteString &= WriteNumber.ToString("0")
                                        Case 24
                                            WriteNumber = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), Integer)
                                            WriteString &= WriteNumber.ToString("0")
                                        Case 25
                                            WriteNumber = CType(m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1), Integer)
                                            WriteString &= WriteNumber.ToString("0")
                                        Case 26
                                            ' Field 26 uses the object's own ToString, so any
                                            ' non-Nothing value is accepted.
                                            worktext = m_WriteArray(m_NumberOfWriteHeaderRows + AlarmCount * m_NumberOfWriteDataFields + FieldCount2 - 1).ToString()
                                            WriteString &= worktext
                                    End Select
                                End If
                            End If
                        Next
                        Try
                            ' Success sets SuccesfulWrite and enqueues the same-named status item
                            ' with False where the error paths pass True. A failed write sets
                            ' ErrorWritingValues but the loop continues, so a later successful row
                            ' overwrites the state.
                            CSVOUTFile.WriteLine(WriteString)
                            m_FileState = FileStateTypes.SuccesfulWrite
                            Dim AlarmX As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                AlarmX = New ClassAlarmToProcess(m_DBName & "_AlarmLogCSV", "System", "System", 0, m_DBName & " CSV Alarm Logging Sucessful Write", False, 0, Date.UtcNow, 0, False, False)
                            Else
                                AlarmX = New ClassAlarmToProcess(m_DBName & "_AlarmLogCSV", "System", "System", 0, m_DBName & " CSV Alarm Logging Sucessful Write", False, 0, Date.Now, 0, False, False)
                            End If
                            SyncLock (OASAlarms.AlarmsToProcessQueue)
                                OASAlarms.AlarmsToProcessQueue.Enqueue(AlarmX)
                            End SyncLock
                        Catch ex As Exception
                            m_FileState = FileStateTypes.ErrorWritingValues
                            Dim AlarmX As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                AlarmX = New ClassAlarmToProcess(m_DBName & "_AlarmLogCSV", "System", "System", 0, m_DBName & " CSV Alarm Logging Error Writing Values", True, 0, Date.UtcNow, 0, False, False)
                            Else
                                AlarmX = New ClassAlarmToProcess(m_DBName & "_AlarmLogCSV", "System", "System", 0, m_DBName & " CSV Alarm Logging Error Writing Values", True, 0, Date.Now, 0, False, False)
                            End If
                            SyncLock (OASAlarms.AlarmsToProcessQueue)
                                OASAlarms.AlarmsToProcessQueue.Enqueue(AlarmX)
                            End SyncLock
                            If m_LogErrors Then LogError("ClassAlarmCSVFile: WriteDataToFile: Error Writing Values Exception: " & ex.Message)
                        End Try
                    End If
                Next
            End If

            Try
                ' Closes the last append writer, flushing the rows written to it.
                If Not CSVOUTFile Is Nothing Then CSVOUTFile.Close()
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ' Any exception not caught by an inner handler, such as a failed slot conversion or an
            ' index past the end of the array, ends the batch with ErrorWritingValues; the writer
            ' is still closed, so earlier rows are flushed.
            m_FileState = FileStateTypes.ErrorWritingValues
            If m_LogErrors Then LogError("ClassAlarmCSVFile: WriteDataToFile: Main Exception: " & ex.Message)
            Try
                If Not CSVOUTFile Is Nothing Then CSVOUTFile.Close()
            Catch ex2 As Exception
            End Try
        End Try
        Return m_FileState
    End Function
End Class
