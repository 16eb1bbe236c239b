' Turns a buffered block of logged rows into lines of CSV text. It appends them to files whose
' names can roll over by the year, month, day, hour or minute of each row's timestamp. The
' constructor copies the settings, the field list and the flat write array into the instance.
' WriteDataToFile then walks that array row by row, opens or creates each target file, lines the
' fields up with any header already in the file, and writes one line per row. The outcome goes
' back as a FileStateTypes value plus two ByRef markers, and is also reported through OASLogs, an
' optional error tag and alarms queued on AlarmsToProcessQueue under SyncLock.
Imports System.IO
''' <summary>
''' Marked Serializable so an instance, with its copied arrays and all its settings, can be saved
''' and restored as a unit by the .NET serializers.
''' </summary>
<Serializable()> Friend Class ClassCSVLogData
    ''' <summary>
    ''' Identifies this log in several places: the transaction-log messages, the data-log group
    ''' filter, the alarm names (with _DataLogCSV appended) and the alarm text.
    ''' </summary>
    Private m_DBName As String
    ''' <summary>
    ''' Flat buffer. Slots 0 to 4 are a header, of which 0, 2, 3 and 4 are read as a field index, a
    ''' loop flag, a row count and a column count. From slot 5 on, each row takes numColumns + 1
    ''' slots: a timestamp, then one value per field in m_Fields order.
    ''' </summary>
    Private m_WriteArray() As Object
    ''' <summary>
    ''' Joined directly to m_CSVFileName with no separator added, so it must end with a directory
    ''' separator to name a folder. Any text after its last separator becomes the start of the file
    ''' name.
    ''' </summary>
    Private m_PathForCSVFileName As String = ""
    Private m_CSVFileName As String
    ''' <summary>
    ''' The six append flags add, in this order, the year, month, day, full date, hour and minute of
    ''' each row's offset-adjusted timestamp to the file name. More flags make the files roll over
    ''' more often.
    ''' </summary>
    Private m_AppendYearToCSVFileName As Boolean = False
    Private m_AppendMonthToCSVFileName As Boolean = False
    Private m_AppendDayToCSVFileName As Boolean = False
    Private m_AppendDateToCSVFileName As Boolean = False
    Private m_AppendHourToCSVFileName As Boolean = False
    Private m_AppendMinuteToCSVFileName As Boolean = False
    ''' <summary>
    ''' Used both to join the cells of a row and to split an existing file's first line when
    ''' matching its header to the fields.
    ''' </summary>
    Private m_CSVSeparatorCharacter As String = ","
    ''' <summary>
    ''' Adds the leading date and time column to every row and to the header, shaped by the date and
    ''' time formats below.
    ''' </summary>
    Private m_UseDateAndTimeField As Boolean = True
    Private m_DateTimeFieldName As String
    ''' <summary>
    ''' Applied to the leading date column and also to DateTimeData field values.
    ''' </summary>
    Private m_Date_Format As String = "yyyy-MM-dd"
    Private m_Time_Format As String = "HH:mm:ss.fff"
    ''' <summary>
    ''' When True, date and time go in two separate columns instead of one space-joined column. It
    ''' also adds one to the leading column count used to line up an existing header.
    ''' </summary>
    Private m_IncludeTimeField As Boolean = False
    Private m_TimeFieldName As String
    ''' <summary>
    ''' Each sub-second flag adds its own column after the date and time. Turning any of them on
    ''' also strips whole milliseconds from the date and time column and from the value used for
    ''' file names.
    ''' </summary>
    Private m_UseMilliSecondFieldName As Boolean
    Private m_MilliSecondFieldName As String
    Private m_UseMicroSecondFieldName As Boolean
    Private m_MicroSecondFieldName As String
    Private m_UseNanoSecondFieldName As Boolean
    Private m_NanoSecondFieldName As String
    Friend m_UseTagValueForConfirmation As Boolean
    Friend m_TagForConfirmation As String
    ''' <summary>
    ''' When set with a non-empty tag, failures write a number to this tag: 13 for creating a
    ''' directory or file, 14 for opening for append, 15 for writing a row, 16 for a missing value.
    ''' </summary>
    Private m_UseTagValueForErrors As Boolean
    Private m_TagForErrors As String
    ''' <summary>
    ''' When True, a row is only written if its timestamp is later than the last one written, judged
    ''' through LastWriteDateTime.
    ''' </summary>
    Private m_UsePrimaryIndex As Boolean = False
    Private m_IncludeMSInDateTime As Boolean = False
    ''' <summary>
    ''' Controls both writing a header to new files and reading an existing file's first line to
    ''' line up columns. When False, values are written in array order.
    ''' </summary>
    Private m_IncludeCSVHeader As Boolean = True
    Friend m_DoNotBufferOnError As Boolean = False
    ''' <summary>
    ''' Appended last to the file name, so it must include its own dot.
    ''' </summary>
    Private m_CSVFileNameExtension As String = ".csv"
    ''' <summary>
    ''' When True, an existing file is not read for its header and is recreated whenever a header is
    ''' written for it.
    ''' </summary>
    Private m_OverwriteFile As Boolean = False
    ''' <summary>
    ''' Field order matches the value order inside each row of m_WriteArray. DBFieldName is matched
    ''' against header text, and DataType picks how each value is formatted.
    ''' </summary>
    Private m_Fields() As ClassDBField
    ''' <summary>
    ''' Number of leading header slots in m_WriteArray. Row data starts at this index.
    ''' </summary>
    Private m_NumberOfWriteHeaderRows As Integer = 5
    ''' <summary>
    ''' Hours passed to AddHoursToDate before the timestamp is used for file names and the date
    ''' column. DateTimeData field values are not shifted.
    ''' </summary>
    Private m_TimeStampOffsetHours As Integer = 0
    ''' <summary>
    ''' Holds the outcome of the row being handled and is what WriteDataToFile returns.
    ''' </summary>
    Private m_FileState As FileStateTypes
    ''' <summary>
    ''' When True, suppresses the error tag values 13, 14 and 15, but not 16.
    ''' </summary>
    Friend m_ConfirmWithSuccessWhenWrittenToBuffer As Boolean = False

    ''' <summary>
    ''' Stores every setting in the instance. Both arrays are copied into newly sized arrays of the
    ''' same length, so replacing slots in the caller's arrays later does not reach this instance.
    ''' The elements themselves are shared references.
    ''' </summary>
    Public Sub New(ByVal DBName As String, ByVal PathForCSVFileName As String, ByVal CSVFileName As String, ByVal AppendYearToCSVFileName As Boolean, ByVal AppendMonthToCSVFileName As Boolean, ByVal AppendDayToCSVFileName As Boolean, ByVal AppendDateToCSVFileName As Boolean, ByVal AppendHourToCSVFileName As Boolean, ByVal AppendMinuteToCSVFileName As Boolean, ByVal CSVSeparatorCharacter As String, ByVal UseDateAndTimeField As Boolean, ByVal DateAndTimeFieldName As String, ByVal UseMilliSecondFieldName As Boolean, ByVal MilliSecondFieldName As String, ByVal UseMicroSecondFieldName As Boolean, ByVal MicroSecondFieldName As String, ByVal UseNanoSecondFieldName As Boolean, ByVal NanoSecondFieldName As String, ByVal Fields() As ClassDBField, ByVal WriteArray() As Object, ByVal UseTagValueForConfirmation As Boolean, ByVal TagForConfirmation As String, ByVal UseTagValueForErrors As Boolean, ByVal TagForErrors As String, ByVal UsePrimaryIndex As Boolean, ByVal IncludeMSInDateTime As Boolean, ByVal TimeStampOffsetHours As Integer, ByVal IncludeTimeField As Boolean, ByVal TimeFieldName As String, ByVal ConfirmWithSuccessWhenWrittenToBuffer As Boolean, ByVal IncludeCSVHeader As Boolean, ByVal DoNotBufferOnError As Boolean, ByVal CSVFileNameExtension As String, ByVal OverwriteFile As Boolean, ByVal Date_Format As String, ByVal Time_Format As String)
        Try
            m_DBName = DBName
            Try
                ' If WriteArray is Nothing, this throws first. Every assignment below is then
                ' skipped and those fields keep their declared defaults. The inner Catch logs this
                ' and the object is still created.
                ReDim m_WriteArray(WriteArray.GetLength(0) - 1)
                WriteArray.CopyTo(m_WriteArray, 0)
                m_PathForCSVFileName = PathForCSVFileName
                m_CSVFileName = CSVFileName
                m_AppendYearToCSVFileName = AppendYearToCSVFileName
                m_AppendMonthToCSVFileName = AppendMonthToCSVFileName
                m_AppendDayToCSVFileName = AppendDayToCSVFileName
                m_AppendDateToCSVFileName = AppendDateToCSVFileName
                m_AppendHourToCSVFileName = AppendHourToCSVFileName
                m_AppendMinuteToCSVFileName = AppendMinuteToCSVFileName
                m_CSVSeparatorCharacter = CSVSeparatorCharacter
                m_UseDateAndTimeField = UseDateAndTimeField
                m_DateTimeFieldName = DateAndTimeFieldName
                m_Date_Format = Date_Format
                m_Time_Format = Time_Format
                m_IncludeTimeField = IncludeTimeField
                m_TimeFieldName = TimeFieldName
                m_UseMilliSecondFieldName = UseMilliSecondFieldName
                m_MilliSecondFieldName = MilliSecondFieldName
                m_UseMicroSecondFieldName = UseMicroSecondFieldName
                m_MicroSecondFieldName = MicroSecondFieldName
                m_UseNanoSecondFieldName = UseNanoSecondFieldName
                m_NanoSecondFieldName = NanoSecondFieldName
                m_UseTagValueForConfirmation = UseTagValueForConfirmation
                m_TagForConfirmation = TagForConfirmation
                m_UseTagValueForErrors = UseTagValueForErrors
                m_TagForErrors = TagForErrors
                m_UsePrimaryIndex = UsePrimaryIndex
                m_IncludeMSInDateTime = IncludeMSInDateTime
                m_TimeStampOffsetHours = TimeStampOffsetHours
                m_ConfirmWithSuccessWhenWrittenToBuffer = ConfirmWithSuccessWhenWrittenToBuffer

                m_IncludeCSVHeader = IncludeCSVHeader
                m_DoNotBufferOnError = DoNotBufferOnError
                m_CSVFileNameExtension = CSVFileNameExtension
                m_OverwriteFile = OverwriteFile

                ' If Fields is Nothing, m_Fields stays Nothing while every other setting has
                ' already been stored.
                ReDim m_Fields(Fields.GetLength(0) - 1)
                Fields.CopyTo(m_Fields, 0)

            Catch ex As Exception
                ' Transaction messages go to the custom log when alarm-log transactions are on, or
                ' when data-log transactions are on and the group filter is empty or names this
                ' database.
                If OASLogs.m_LogTransactionsAlarmLog = True OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                    OASLogs.LogCustomString(m_DBName, "ClassCSVLogData: Constructor: Exception: " & ex.Message)
                End If
            End Try
        Catch ex As Exception
            ' Reached only when the logging in the inner Catch itself throws.
            If OASLogs.m_LogErrors = True Then
                OASLogs.LogError("ClassCSVLogData: New: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes the rows held in m_WriteArray and returns the outcome of the last row handled. Rows
    ''' with an index up to FailureRowIndex are skipped, so -1 writes every row. A caller that got 4
    ''' back in LastSuccessRowIndexOnFailure can pass 4 to resume at row 5. After each line, the two
    ''' ByRef markers take that row's index and timestamp. The early exits for an empty or
    ''' mismatched array set them to 0 and the Date default instead.
    ''' </summary>
    Friend Function WriteDataToFile(ByRef LastWriteDateTime As Date, ByVal FailureRowIndex As Integer, ByRef LastSuccessRowIndexOnFailure As Integer) As FileStateTypes
        Try
            Dim NewTimeStampDateTime As Date
            Dim CheckTimeForNewFileDateTime As Date
            Dim BaseNumColumns As Integer = 0
            Dim TimeStampMilliseconds As Long
            Dim TimeStampMicroseconds As Long
            Dim TimeStampNanoseconds As Long
            Dim rowIndex As Integer
            Dim loopIndex As Integer
            Dim fieldIndex As Integer
            Dim numRows As Integer
            Dim numColumns As Integer
            Dim IncludesPrimaryIndex As Boolean = False
            Dim clmIndex As Integer
            Dim fldIndex As Integer
            Dim strRow As String
            Dim LoadingAlreadyDoneMessage As Boolean = False
            Dim intValue As Integer
            Dim longValue As Long
            Dim shortValue As Short
            Dim byteValue As Byte
            Dim doubleValue As Double
            Dim floatValue As Single
            Dim stringValue As String
            Dim tempDateObject As Date
            Dim sw As StreamWriter = Nothing
            Dim sr As StreamReader = Nothing
            Dim FileName As String
            Dim currentFile As String = ""
            Dim FieldIndexes(-1) As Integer
            Dim FieldIndexFound() As Integer
            Dim fieldStr As String
            Dim includesheader As Boolean
            Dim LastFieldIndex As Integer
            Dim columnWritten As Boolean

            ' Stays WritePending if every row is skipped by FailureRowIndex, since nothing below
            ' assigns it then. For example, FailureRowIndex 9 with 10 rows returns WritePending.
            m_FileState = FileStateTypes.WritePending

            'start by checking to make sure this path exists, if not create it.
            Try
                ' Only the directory part, up to and including the last separator, is created.
                ' With a path of Logs\Archive\Plant, the folder Logs\Archive\ is ensured and Plant
                ' later becomes the start of the file name. A path with no separator skips this
                ' step.
                If m_PathForCSVFileName.Contains(Path.DirectorySeparatorChar) = True Then
                    Dim DirIndex As Integer = m_PathForCSVFileName.LastIndexOf(Path.DirectorySeparatorChar)
                    Dim DirStr As String = m_PathForCSVFileName.Substring(0, DirIndex + 1)
                    Dim DirInfo = New DirectoryInfo(DirStr)
                    If DirInfo.Exists = True Then
                        'all is good...do nothing
                    Else
                        Call DirInfo.Create()
                    End If
                End If
            Catch ex As Exception
                If OASLogs.m_LogTransactionsAlarmLog = True OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                    Try
                        OASLogs.LogCustomString(m_DBName, "ClassCSVFile:ClassCSVLogData: WriteDataToFile: Error Creating Directory: " & m_PathForCSVFileName & " Exception: " & ex.Message)
                    Catch ex1 As Exception
                        OASLogs.LogCustomString(m_DBName, "ClassCSVFile:ClassCSVLogData: WriteDataToFile: Error Creating Directory: PathForCSVFileName cannot be converted to a string: Exception: " & ex.Message)
                    End Try
                End If
                ' Tag value 13 marks a directory or file creation failure. It is not written when
                ' m_ConfirmWithSuccessWhenWrittenToBuffer is True.
                If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                    Call OASWriteTagValues.AddWriteValue(m_TagForErrors, 13)
                End If
                If OASLogs.m_LogErrors = True Then
                    Try
                        OASLogs.LogError("ClassCSVFile:ClassCSVLogData: WriteDataToFile: Error Creating Directory: " & m_PathForCSVFileName & " Exception: " & ex.Message)
                    Catch ex1 As Exception
                        OASLogs.LogError("ClassCSVFile:ClassCSVLogData: WriteDataToFile: Error Creating Directory: PathForCSVFileName cannot be converted to a string: Exception: " & ex.Message)
                    End Try
                End If
                ' Nothing is written and the ByRef markers are left unchanged. The alarm's time
                ' follows TimeStampIsUTC, and the shared AlarmsToProcessQueue is locked around the
                ' Enqueue.
                m_FileState = FileStateTypes.ErrorCreatingFile
                Dim NewAlarm As ClassAlarmToProcess
                If TimeStampIsUTC = True Then
                    NewAlarm = New ClassAlarmToProcess(m_DBName & "_DataLogCSV", "System", "DataLog", 0, m_DBName & " CSV Logging Error Creating Directory", True, 0, DateTime.UtcNow, 0, False, False)
                Else
                    NewAlarm = New ClassAlarmToProcess(m_DBName & "_DataLogCSV", "System", "DataLog", 0, m_DBName & " CSV Logging Error Creating Directory", True, 0, DateTime.Now, 0, False, False)
                End If
                SyncLock AlarmsToProcessQueue
                    Call AlarmsToProcessQueue.Enqueue(NewAlarm)
                End SyncLock
                Return m_FileState
            End Try

            Try
                ' Reads the header slots; slot 1 is not read. A conversion failure, or an array
                ' shorter than five slots, lands in the Catch below. fieldIndex is reused later as
                ' the column loop counter, so its value from slot 0 does not survive.
                fieldIndex = m_WriteArray(0)
                loopIndex = m_WriteArray(2)
                numRows = m_WriteArray(3)
                numColumns = m_WriteArray(4)
            Catch ex11 As Exception
                ' Treated as nothing to write. Returns SuccesfulWrite with rowIndex still 0 and
                ' NewTimeStampDateTime still the Date default, and both are copied to the caller.
                m_FileState = FileStateTypes.SuccesfulWrite
                LastSuccessRowIndexOnFailure = rowIndex
                LastWriteDateTime = NewTimeStampDateTime
                Return m_FileState   'Not actually an error...no rows to write...may just try to write a header
            End Try

            ' BaseNumColumns counts the leading timestamp columns that come before the data fields
            ' in a header. With only the date and time field and the millisecond field on, it is
            ' 2, so the third header column is the first data field.
            If m_IncludeTimeField = True Then
                BaseNumColumns = BaseNumColumns + 1
            End If
            If m_UseDateAndTimeField = True Then
                BaseNumColumns = BaseNumColumns + 1
            End If
            If m_UseMilliSecondFieldName = True Then
                BaseNumColumns = BaseNumColumns + 1
            End If
            If m_UseMicroSecondFieldName = True Then
                BaseNumColumns = BaseNumColumns + 1
            End If
            If m_UseNanoSecondFieldName = True Then
                BaseNumColumns = BaseNumColumns + 1
            End If

            ' Not changed afterwards, so the block below always runs.
            IncludesPrimaryIndex = False

            ' Any loop value other than 1 means the block holds no usable rows. The call then
            ' reports success without touching a file.
            If loopIndex <> 1 Then    'loop index is not a correct value
                m_FileState = FileStateTypes.SuccesfulWrite
                LastSuccessRowIndexOnFailure = rowIndex
                LastWriteDateTime = NewTimeStampDateTime
                Return m_FileState   'Not actually an error...no rows to write...may just try to write a header i.e no variables have changed
            End If

            If numRows < 1 Then   'No rows to write
                m_FileState = FileStateTypes.SuccesfulWrite
                LastSuccessRowIndexOnFailure = rowIndex
                LastWriteDateTime = NewTimeStampDateTime
                Return m_FileState   'Not actually an error...no rows to write...may just try to write a header i.e no variables have changed
            End If

            ' The column count in the array must equal the length of m_Fields. Row slots are
            ' computed from numColumns while formatting reads m_Fields by the same index. A
            ' mismatch writes nothing and still reports success.
            If numColumns <> m_Fields.GetLength(0) Then  'incorrect number of columns to write
                m_FileState = FileStateTypes.SuccesfulWrite
                LastSuccessRowIndexOnFailure = rowIndex
                LastWriteDateTime = NewTimeStampDateTime
                Return m_FileState   'Not actually an error...no rows to write...may just try to write a header i.e no variables have changed
            End If

            If IncludesPrimaryIndex = False Then    'create index list as we don't include the primary index

                ' FieldIndexes maps a file data column (0-based, after the leading timestamp
                ' columns) to a 1-based field number in the row; 0 means the file has a column
                ' that no field fills. FieldIndexFound is the reverse: for each field (0-based),
                ' its 1-based file column, with 0 meaning not yet placed.
                ReDim FieldIndexes(numColumns - 1)
                ReDim FieldIndexFound(numColumns - 1)
                LastFieldIndex = 0
                For rowIndex = 0 To numRows - 1
                    ' Rows up to and including FailureRowIndex were handled by an earlier call and
                    ' are passed over.
                    If rowIndex > FailureRowIndex Then    'only include this row if we didn't succeed the send the first time
                        Try
                            strRow = ""
                            'get date time stamp
                            NewTimeStampDateTime = m_WriteArray(m_NumberOfWriteHeaderRows + (rowIndex * (numColumns + 1)) + 0)
                            CheckTimeForNewFileDateTime = NewTimeStampDateTime
                            If m_UseMilliSecondFieldName = True Or m_UseMicroSecondFieldName = True Or m_UseNanoSecondFieldName = True Then
                                ' Ticks count 100 ns units. For ticks ending in 4567, Ticks Mod 10
                                ' is 7, and (4567 - 7) / 10 gives 456 microseconds within the
                                ' millisecond. 7 * 100 then gives 700 nanoseconds, while the
                                ' milliseconds come from the DateTime itself.
                                TimeStampNanoseconds = NewTimeStampDateTime.Ticks Mod 10
                                TimeStampMicroseconds = (((NewTimeStampDateTime.Ticks Mod 10000) - TimeStampNanoseconds) / 10)
                                TimeStampMilliseconds = NewTimeStampDateTime.Millisecond
                                TimeStampNanoseconds = TimeStampNanoseconds * 100
                                ' Whole milliseconds are removed from the value used for file
                                ' names and the date column, since they get their own column. With
                                ' the default time format, the fff part then shows 000.
                                CheckTimeForNewFileDateTime = CheckTimeForNewFileDateTime.AddMilliseconds(-TimeStampMilliseconds)
                            End If

                            ' The name is built as path, base name, each enabled part formatted
                            ' from the offset-adjusted timestamp in flag order, then the
                            ' extension. With base Log, only the hour flag on and a row at hour
                            ' 14, the file is Log14.csv. A later row at hour 15 in the same call
                            ' goes to Log15.csv.
                            FileName = m_PathForCSVFileName & m_CSVFileName
                            If m_AppendYearToCSVFileName = True Then
                                FileName = FileName & ModuleCommon_Utils.AddHoursToDate(CheckTimeForNewFileDateTime, m_TimeStampOffsetHours).ToString("yyyy")
                            End If
                            If m_AppendMonthToCSVFileName = True Then
                                FileName = FileName & ModuleCommon_Utils.AddHoursToDate(CheckTimeForNewFileDateTime, m_TimeStampOffsetHours).ToString("MM")
                            End If
                            If m_AppendDayToCSVFileName = True Then
                                FileName = FileName & ModuleCommon_Utils.AddHoursToDate(CheckTimeForNewFileDateTime, m_TimeStampOffsetHours).ToString("dd")
                            End If
                            If m_AppendDateToCSVFileName = True Then
                                FileName = FileName & ModuleCommon_Utils.AddHoursToDate(CheckTimeForNewFileDateTime, m_TimeStampOffsetHours).ToString("yyyyMMdd")
                            End If
                            If m_AppendHourToCSVFileName = True Then
                                FileName = FileName & ModuleCommon_Utils.AddHoursToDate(CheckTimeForNewFileDateTime, m_TimeStampOffsetHours).ToString("HH")
                            End If
                            If m_AppendMinuteToCSVFileName = True Then
                                FileName = FileName & ModuleCommon_Utils.AddHoursToDate(CheckTimeForNewFileDateTime, m_TimeStampOffsetHours).ToString("mm")
                            End If
                            FileName = FileName & m_CSVFileNameExtension
                            ' A change of name within one call closes the current writer and
                            ' rebuilds the column mapping for the new file. One block can
                            ' therefore be split across several files.
                            If currentFile <> FileName Then 'this is a new file so close the current file and open a new one
                                Try
                                    If sw IsNot Nothing Then
                                        sw.Close()
                                    End If
                                Catch ex2 As Exception
                                    'do nothing
                                End Try
                                ' Zeroing clears the previous file's mapping while keeping the
                                ' current array lengths.
                                For fldIndex = 0 To FieldIndexes.GetLength(0) - 1
                                    FieldIndexes(fldIndex) = 0
                                Next
                                For fldIndex = 0 To FieldIndexFound.GetLength(0) - 1
                                    FieldIndexFound(fldIndex) = 0
                                Next

                                Dim AppendFileExists As Boolean = False
                                Dim HeaderRowColumns() As String = Nothing
                                Dim NumHeaderColumnsInFile As Integer = 0
                                ' Only a non-empty existing file is appended to and has its header
                                ' read. When m_OverwriteFile is True, the file counts as absent,
                                ' so with headers on and at least one field it is recreated with a
                                ' fresh header.
                                If m_OverwriteFile = False Then
                                    Try
                                        Dim FileInfo As FileInfo = New FileInfo(FileName)
                                        AppendFileExists = FileInfo.Exists AndAlso FileInfo.Length > 0
                                    Catch ex2 As Exception

                                    End Try
                                End If

                                If AppendFileExists = True Then
                                    'this file already exists, need to read the headers to map the correct column numbers to the file
                                    Try
                                        ' With headers off, an existing file is appended to as it
                                        ' stands and the fields keep array order.
                                        If m_IncludeCSVHeader = True Then
                                            sr = New StreamReader(FileName)
                                            If sr IsNot Nothing Then
                                                ' The first line is split on the separator.
                                                ' FieldIndexes is resized to the number of header
                                                ' columns beyond the leading timestamp columns.
                                                HeaderRowColumns = sr.ReadLine().Split(m_CSVSeparatorCharacter)
                                                ReDim FieldIndexes(HeaderRowColumns.GetLength(0) - BaseNumColumns - 1)
                                                NumHeaderColumnsInFile = HeaderRowColumns.GetLength(0) - BaseNumColumns
                                                If NumHeaderColumnsInFile < 0 Then NumHeaderColumnsInFile = 0

                                                ' A header of one column is not matched, so every
                                                ' field is then treated as new below.
                                                If HeaderRowColumns.GetLength(0) > 1 Then    'the header indicates there are columns...might be more than 1
                                                    For clmIndex = 0 To HeaderRowColumns.GetLength(0) - 1
                                                        For fldIndex = 0 To numColumns - 1
                                                            ' Matching is by exact name. With one leading
                                                            ' column, header DateTime,B,A and fields A then B:
                                                            ' column 1 gives FieldIndexes(0) = 2 and
                                                            ' FieldIndexFound(1) = 1. Column 2 gives
                                                            ' FieldIndexes(1) = 1 and FieldIndexFound(0) = 2.
                                                            ' Values thus land under the existing headings in
                                                            ' file order.
                                                            If m_Fields(fldIndex).DBFieldName = HeaderRowColumns(clmIndex) Then
                                                                FieldIndexes(clmIndex - BaseNumColumns) = fldIndex + 1
                                                                FieldIndexFound(fldIndex) = clmIndex - BaseNumColumns + 1
                                                            End If
                                                        Next
                                                    Next
                                                End If
                                            Else 'creating a file anyway would confuse the writing process so don't
                                                NumHeaderColumnsInFile = 0
                                            End If
                                        Else
                                            NumHeaderColumnsInFile = 0
                                        End If
                                    Catch ex2 As Exception

                                    End Try
                                    ' Closing is kept apart from the read so the reader is
                                    ' released even after a read error has been swallowed.
                                    Try
                                        If sr IsNot Nothing Then
                                            sr.Close()
                                        End If
                                    Catch ex2 As Exception

                                    End Try
                                End If
                                'write the header row
                                If m_IncludeCSVHeader = True Then
                                    ' includesheader tracks whether anything has been put in
                                    ' fieldStr yet, so that a separator goes only between names.
                                    includesheader = False
                                    ' Leading names follow the same order as the row cells: the
                                    ' date and time name, then the time name, then the sub-second
                                    ' names. The time name is only added when the date and time
                                    ' field is on.
                                    If m_UseDateAndTimeField = True Then
                                        fieldStr = m_DateTimeFieldName
                                        includesheader = True
                                        If m_IncludeTimeField = True Then
                                            fieldStr = fieldStr & m_CSVSeparatorCharacter
                                            fieldStr = fieldStr & m_TimeFieldName
                                        End If
                                    Else
                                        fieldStr = ""
                                    End If
                                    If m_UseMilliSecondFieldName = True Then
                                        If includesheader = True Then fieldStr = fieldStr & m_CSVSeparatorCharacter
                                        fieldStr = fieldStr & m_MilliSecondFieldName
                                        includesheader = True
                                    End If
                                    If m_UseMicroSecondFieldName = True Then
                                        If includesheader = True Then fieldStr = fieldStr & m_CSVSeparatorCharacter
                                        fieldStr = fieldStr & m_MicroSecondFieldName
                                        includesheader = True
                                    End If
                                    If m_UseNanoSecondFieldName = True Then
                                        If includesheader = True Then fieldStr = fieldStr & m_CSVSeparatorCharacter
                                        fieldStr = fieldStr & m_NanoSecondFieldName
                                        includesheader = True
                                    End If
                                    ' An existing file's own data headings are copied in their
                                    ' current order, including ones no field matches, so the
                                    ' mapping built above still lines up.
                                    If AppendFileExists = True Then
                                        For clmIndex = BaseNumColumns To HeaderRowColumns.GetLength(0) - 1
                                            If includesheader = True Then fieldStr = fieldStr & m_CSVSeparatorCharacter
                                            fieldStr = fieldStr & HeaderRowColumns(clmIndex)
                                            includesheader = True
                                        Next
                                    End If

                                    ' Fields not found in the file get new columns after the
                                    ' existing ones. With 2 data columns in the file and field C
                                    ' missing, C gets column 3: FieldIndexes grows by one and its
                                    ' third entry points at C.
                                    LastFieldIndex = NumHeaderColumnsInFile
                                    For fldIndex = 0 To m_Fields.GetLength(0) - 1
                                        If FieldIndexFound(fldIndex) < 1 Then    'does not exist in the current file
                                            LastFieldIndex = LastFieldIndex + 1
                                            FieldIndexFound(fldIndex) = LastFieldIndex
                                            ReDim Preserve FieldIndexes(FieldIndexes.GetLength(0))
                                            FieldIndexes(LastFieldIndex - 1) = fldIndex + 1
                                            If includesheader = True Then fieldStr = fieldStr & m_CSVSeparatorCharacter
                                            fieldStr = fieldStr & m_Fields(fldIndex).DBFieldName
                                            includesheader = True
                                        End If
                                    Next

                                    ' The header is only written when the file is new. An existing
                                    ' file that gained fields keeps its first line as it was, and
                                    ' the new values are appended in extra columns.
                                    If LastFieldIndex > NumHeaderColumnsInFile Then 'we will add fields to it

                                        Try
                                            If AppendFileExists = False Then 'create a new file with this header
                                                ' Opened with append False, which creates or
                                                ' truncates the file, then the header is written and
                                                ' the writer closed. The data writer is opened
                                                ' separately below.
                                                sw = New StreamWriter(FileName, False)
                                                sw.WriteLine(fieldStr)
                                                sw.Close()
                                            End If
                                        Catch ex2 As Exception    'catches errors creating the file or writing the header
                                            If (OASLogs.m_LogTransactionsAlarmLog = True OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName))) Then
                                                Try
                                                    OASLogs.LogCustomString(m_DBName, "ClassCSVFile:ClassCSVLogData: WriteDataToFile: Error Writing to File: " & FileName & " Exception: " & ex2.Message)
                                                Catch ex3 As Exception
                                                    OASLogs.LogCustomString(m_DBName, "ClassCSVFile:ClassCSVLogData: WriteDataToFile: Error Writing to File: FileName cannot be converted to string: Exception: " & ex2.Message)
                                                End Try
                                            End If
                                            If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                                Call OASWriteTagValues.AddWriteValue(m_TagForErrors, 13)
                                            End If
                                            If OASLogs.m_LogErrors = True Then
                                                Try
                                                    OASLogs.LogError("ClassCSVFile:ClassCSVLogData: WriteDataToFile: Error Writing to File: " & FileName & " Exception: " & ex2.Message)
                                                Catch ex3 As Exception
                                                    OASLogs.LogError("ClassCSVFile:ClassCSVLogData: WriteDataToFile: Error Writing to File: FileName cannot be converted to string: Exception: " & ex2.Message)
                                                End Try
                                            End If
                                            ' Any failure creating the file or writing its header
                                            ' ends the call here with ErrorCreatingFile. Rows
                                            ' already written to earlier files in this call stay
                                            ' there, since their writer was closed at the switch.
                                            m_FileState = FileStateTypes.ErrorCreatingFile
                                            Dim NewAlarm As ClassAlarmToProcess
                                            If TimeStampIsUTC = True Then
                                                NewAlarm = New ClassAlarmToProcess(m_DBName & "_DataLogCSV", "System", "DataLog", 0, m_DBName & " CSV Logging Error Creating File", True, 0, DateTime.UtcNow, 0, False, False)
                                            Else
                                                NewAlarm = New ClassAlarmToProcess(m_DBName & "_DataLogCSV", "System", "DataLog", 0, m_DBName & " CSV Logging Error Creating File", True, 0, DateTime.Now, 0, False, False)
                                            End If
                                            SyncLock AlarmsToProcessQueue
                                                Call AlarmsToProcessQueue.Enqueue(NewAlarm)
                                            End SyncLock
                                            Try
                                                If sw IsNot Nothing Then
                                                    sw.Close()
                                                End If
                                            Catch ex4 As Exception
                                                'do nothing
                                            End Try
                                            Return m_FileState
                                        End Try
                                    End If
                                Else
                                    'create the index into the write array
                                    LastFieldIndex = 0
                                    ' With no header, data fields are written in array order.
                                    ' Three columns give FieldIndexes 1, 2, 3, and FieldIndexFound
                                    ' gets the same values.
                                    For fldIndex = 0 To numColumns - 1
                                        LastFieldIndex = LastFieldIndex + 1
                                        FieldIndexFound(fldIndex) = LastFieldIndex
                                        FieldIndexes(LastFieldIndex - 1) = fldIndex + 1
                                        includesheader = True
                                    Next
                                End If

                                If m_FileState <> FileStateTypes.ErrorCreatingFile Then
                                    Try
                                        ' Opened in append mode, so rows follow the header or the
                                        ' file's existing lines. currentFile changes only after a
                                        ' successful open.
                                        sw = New StreamWriter(FileName, True)
                                        currentFile = FileName
                                    Catch ex2 As Exception
                                        If (OASLogs.m_LogTransactionsAlarmLog = True OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName))) Then
                                            OASLogs.LogCustomString(m_DBName, "ClassCSVFile:ClassCSVLogData: WriteDataToFile: Error Opening File: Exception: " & ex2.Message)
                                        End If
                                        If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                            ' Value 14 marks a failure to open the file for
                                            ' appending.
                                            Call OASWriteTagValues.AddWriteValue(m_TagForErrors, 14)
                                        End If
                                        If OASLogs.m_LogErrors = True Then
                                            OASLogs.LogError("ClassCSVFile:ClassCSVLogData: WriteDataToFile: Error Opening File for Appending: Exception: " & ex2.Message)
                                        End If
                                        m_FileState = FileStateTypes.ErrorCreatingFile
                                        Dim NewAlarm As ClassAlarmToProcess
                                        If TimeStampIsUTC = True Then
                                            NewAlarm = New ClassAlarmToProcess(m_DBName & "_DataLogCSV", "System", "DataLog", 0, m_DBName & " CSV Logging Error Creating File", True, 0, DateTime.UtcNow, 0, False, False)
                                        Else
                                            NewAlarm = New ClassAlarmToProcess(m_DBName & "_DataLogCSV", "System", "DataLog", 0, m_DBName & " CSV Logging Error Creating File", True, 0, DateTime.Now, 0, False, False)
                                        End If
                                        SyncLock AlarmsToProcessQueue
                                            Call AlarmsToProcessQueue.Enqueue(NewAlarm)
                                        End SyncLock
                                        Try
                                            If sw IsNot Nothing Then
                                                sw.Close()
                                            End If
                                        Catch ex3 As Exception
                                            'do nothing
                                        End Try
                                        Return m_FileState
                                    End Try
                                End If
                            End If
                            'end of new file create a new file each hour

                            If m_FileState <> FileStateTypes.ErrorCreatingFile Then
                                ' With m_UsePrimaryIndex on, LastWriteDateTime advances with each
                                ' line, so timestamps within a block must increase. Rows at t, t
                                ' and t+1 write only the first and third.
                                If LastWriteDateTime < NewTimeStampDateTime Or m_UsePrimaryIndex = False Then
                                    columnWritten = False
                                    If m_UseDateAndTimeField = True Then
                                        ' Uses the millisecond-stripped time when sub-second
                                        ' columns are on, shifted by the offset hours. It becomes
                                        ' two cells or one space-joined cell depending on
                                        ' m_IncludeTimeField.
                                        tempDateObject = ModuleCommon_Utils.AddHoursToDate(CheckTimeForNewFileDateTime, m_TimeStampOffsetHours)
                                        Dim datestr As String = tempDateObject.ToString(m_Date_Format)
                                        Dim timestr As String = tempDateObject.ToString(m_Time_Format)
                                        If m_IncludeTimeField = True Then
                                            strRow = datestr & m_CSVSeparatorCharacter & timestr
                                        Else
                                            strRow = datestr & " " & timestr
                                        End If
                                        columnWritten = True
                                    Else
                                        strRow = ""
                                    End If
                                    ' Sub-second values are recomputed for each row only when a
                                    ' sub-second flag is on, which is also the only case in which
                                    ' they are written.
                                    If m_UseMilliSecondFieldName = True Then
                                        If columnWritten = True Then strRow = strRow & m_CSVSeparatorCharacter
                                        strRow = strRow & TimeStampMilliseconds.ToString("0")
                                        columnWritten = True
                                    End If
                                    If m_UseMicroSecondFieldName = True Then
                                        If columnWritten = True Then strRow = strRow & m_CSVSeparatorCharacter
                                        strRow = strRow & TimeStampMicroseconds.ToString("0")
                                        columnWritten = True
                                    End If
                                    If m_UseNanoSecondFieldName = True Then
                                        If columnWritten = True Then strRow = strRow & m_CSVSeparatorCharacter
                                        strRow = strRow & TimeStampNanoseconds.ToString("0")
                                        columnWritten = True
                                    End If
                                    ' Walks file columns rather than fields, so cells follow the
                                    ' file's header order. LastFieldIndex is the number of data
                                    ' columns the file ends up with.
                                    For fieldIndex = 0 To LastFieldIndex - 1
                                        fldIndex = FieldIndexes(fieldIndex)
                                        'we are only dealing with fields so start at 0
                                        If fldIndex < 1 Then  'field doesn't exist in write array
                                            If columnWritten = True Then
                                                strRow = strRow & m_CSVSeparatorCharacter
                                            End If
                                        Else
                                            ' A Nothing slot leaves the cell empty rather than
                                            ' failing the row.
                                            If m_WriteArray(m_NumberOfWriteHeaderRows + (rowIndex * (numColumns + 1)) + fldIndex) Is Nothing Then
                                                'no value for this element in the array can't write anything because the value is either not defined or has been written already
                                                If m_UseTagValueForErrors = True And m_TagForErrors <> "" AndAlso LoadingAlreadyDoneMessage = False Then
                                                    LoadingAlreadyDoneMessage = True
                                                    Call OASWriteTagValues.AddWriteValue(m_TagForErrors, 16)
                                                End If
                                                If columnWritten = True Then
                                                    strRow = strRow & m_CSVSeparatorCharacter
                                                End If
                                            Else
                                                ' The separator is added before conversion, so a
                                                ' value that fails to convert leaves an empty cell
                                                ' but keeps the column count.
                                                If columnWritten = True Then
                                                    strRow = strRow & m_CSVSeparatorCharacter
                                                End If
                                                Try
                                                    ' fldIndex is 1-based in the row slots, so m_Fields
                                                    ' is read at fldIndex - 1. Data types not listed
                                                    ' here leave the cell empty.
                                                    Select Case m_Fields(fldIndex - 1).DataType
                                                        Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                                            Try
                                                                ' Written in upper case as TRUE or FALSE. A value
                                                                ' CBool cannot convert leaves the cell empty.
                                                                If CBool(m_WriteArray(m_NumberOfWriteHeaderRows + (rowIndex * (numColumns + 1)) + fldIndex)) = True Then
                                                                    strRow = strRow & "TRUE"
                                                                Else
                                                                    strRow = strRow & "FALSE"
                                                                End If
                                                            Catch ex As Exception
                                                                'do nothing
                                                            End Try
                                                        Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                                            Try
                                                                ' Double and Single use their default ToString,
                                                                ' which follows the current culture's number format.
                                                                doubleValue = CDbl(m_WriteArray(m_NumberOfWriteHeaderRows + (rowIndex * (numColumns + 1)) + fldIndex))
                                                                strRow = strRow & doubleValue.ToString
                                                            Catch ex As Exception
                                                                'do nothing
                                                            End Try
                                                        Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                                            Try
                                                                floatValue = CSng(m_WriteArray(m_NumberOfWriteHeaderRows + (rowIndex * (numColumns + 1)) + fldIndex))
                                                                strRow = strRow & floatValue.ToString
                                                            Catch ex As Exception
                                                                'do nothing
                                                            End Try
                                                        Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                                            Try
                                                                ' CInt rounds halves to the nearest even integer
                                                                ' (2.5 gives 2, 3.5 gives 4) and fails outside the
                                                                ' Integer range, leaving the cell empty.
                                                                intValue = CInt(m_WriteArray(m_NumberOfWriteHeaderRows + (rowIndex * (numColumns + 1)) + fldIndex))
                                                                strRow = strRow & intValue.ToString("0")
                                                            Catch ex As Exception
                                                                'do nothing
                                                            End Try
                                                        Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar, ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar
                                                            Try
                                                                ' Strings are written unchanged, without quoting or
                                                                ' escaping.
                                                                stringValue = m_WriteArray(m_NumberOfWriteHeaderRows + (rowIndex * (numColumns + 1)) + fldIndex)
                                                                strRow = strRow & stringValue
                                                            Catch ex As Exception
                                                                'do nothing
                                                            End Try
                                                        Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                                            Try
                                                                ' The slot value is turned into a String and parsed
                                                                ' back by CDate, then written with the configured
                                                                ' date and time formats joined by a space. The
                                                                ' offset hours are not applied here.
                                                                stringValue = m_WriteArray(m_NumberOfWriteHeaderRows + (rowIndex * (numColumns + 1)) + fldIndex)
                                                                tempDateObject = CDate(stringValue)
                                                                strRow = strRow & tempDateObject.ToString(m_Date_Format) & " " & tempDateObject.ToString(m_Time_Format)
                                                            Catch ex As Exception
                                                                'do nothing
                                                            End Try
                                                        Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                                            Try
                                                                ' CLng rounds the same way as CInt. A value outside
                                                                ' the Long range leaves the cell empty.
                                                                longValue = CLng(m_WriteArray(m_NumberOfWriteHeaderRows + (rowIndex * (numColumns + 1)) + fldIndex))
                                                                strRow = strRow & longValue.ToString("0")
                                                            Catch ex As Exception
                                                                'do nothing
                                                            End Try
                                                        Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                                            Try
                                                                ' CShort accepts only -32768 to 32767. Anything
                                                                ' outside that range leaves the cell empty.
                                                                shortValue = CShort(m_WriteArray(m_NumberOfWriteHeaderRows + (rowIndex * (numColumns + 1)) + fldIndex))
                                                                strRow = strRow & shortValue.ToString("0")
                                                            Catch ex As Exception
                                                                'do nothing
                                                            End Try
                                                        Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                            Try
                                                                ' CSByte accepts only -128 to 127, so a value outside
                                                                ' that range leaves the cell empty.
                                                                strRow = strRow & CSByte(m_WriteArray(m_NumberOfWriteHeaderRows + (rowIndex * (numColumns + 1)) + fldIndex)).ToString("0")
                                                            Catch ex As Exception
                                                                'do nothing
                                                            End Try
                                                    End Select
                                                Catch ex As Exception
                                                    'do nothing for this row
                                                End Try
                                            End If
                                        End If
                                        ' Set after each data column, so every later column is
                                        ' preceded by a separator even when this one was empty.
                                        columnWritten = True
                                    Next

                                    Try
                                        ' One line per row. The markers are updated only after
                                        ' WriteLine returns, so after a failure they still name
                                        ' the last row that was written.
                                        sw.WriteLine(strRow)
                                        m_FileState = FileStateTypes.SuccesfulWrite
                                        LastSuccessRowIndexOnFailure = rowIndex
                                        LastWriteDateTime = NewTimeStampDateTime
                                        Dim NewAlarm As ClassAlarmToProcess
                                        If TimeStampIsUTC = True Then
                                            ' A success alarm is queued for every row written,
                                            ' with the sixth argument False where the error alarms
                                            ' pass True.
                                            NewAlarm = New ClassAlarmToProcess(m_DBName & "_DataLogCSV", "System", "DataLog", 0, m_DBName & " CSV Logging Succesful Write", False, 0, DateTime.UtcNow, 0, False, False)
                                        Else
                                            NewAlarm = New ClassAlarmToProcess(m_DBName & "_DataLogCSV", "System", "DataLog", 0, m_DBName & " CSV Logging Succesful Write", False, 0, DateTime.Now, 0, False, False)
                                        End If
                                        SyncLock AlarmsToProcessQueue
                                            Call AlarmsToProcessQueue.Enqueue(NewAlarm)
                                        End SyncLock
                                    Catch ex As Exception
                                        If (OASLogs.m_LogTransactionsAlarmLog = True OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName))) Then    'we only log errors, not all transactions
                                            OASLogs.LogCustomString(m_DBName, "ClassCSVFile:ClassCSVLogData: WriteDataToFile: Error Writing Values: Exception: " & ex.Message)
                                        End If
                                        If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                            ' Value 15 marks a failure writing a row.
                                            Call OASWriteTagValues.AddWriteValue(m_TagForErrors, 15)
                                        End If
                                        If OASLogs.m_LogErrors = True Then
                                            OASLogs.LogError("ClassCSVFile:ClassCSVLogData: WriteDataToFile: Error Writing Values: Exception: " & ex.Message)
                                        End If
                                        m_FileState = FileStateTypes.ErrorWritingValues
                                        Dim NewAlarm As ClassAlarmToProcess
                                        If TimeStampIsUTC = True Then
                                            NewAlarm = New ClassAlarmToProcess(m_DBName & "_DataLogCSV", "System", "DataLog", 0, m_DBName & " CSV Logging Error Writing Values", True, 0, DateTime.UtcNow, 0, False, False)
                                        Else
                                            NewAlarm = New ClassAlarmToProcess(m_DBName & "_DataLogCSV", "System", "DataLog", 0, m_DBName & " CSV Logging Error Writing Values", True, 0, DateTime.Now, 0, False, False)
                                        End If
                                        SyncLock AlarmsToProcessQueue
                                            Call AlarmsToProcessQueue.Enqueue(NewAlarm)
                                        End SyncLock
                                        Try
                                            If sw IsNot Nothing Then
                                                sw.Close()
                                            End If
                                        Catch ex2 As Exception
                                            'do nothing
                                        End Try
                                        Return m_FileState
                                    End Try
                                Else
                                    ' Rows passed over by the primary index check are reported as
                                    ' success without moving the ByRef markers.
                                    m_FileState = FileStateTypes.SuccesfulWrite
                                End If
                            End If
                        Catch ex As Exception
                            ' Any other failure in a row, such as a timestamp slot that is not a
                            ' Date, ends the call with ErrorWritingValues and no logging. Rows
                            ' already written stay written.
                            m_FileState = FileStateTypes.ErrorWritingValues
                            Try
                                If sw IsNot Nothing Then
                                    sw.Close()
                                End If
                            Catch ex2 As Exception
                                'do nothing
                            End Try
                            Return m_FileState
                        End Try
                    End If
                Next
                ' Closing flushes the buffered lines of the last file written in this call.
                Try
                    If sw IsNot Nothing Then
                        sw.Close()
                    End If
                Catch ex As Exception
                    'do nothing
                End Try
            End If
        Catch ex As Exception
            ' Catches anything outside the per-row handling, for example m_Fields being Nothing,
            ' and reports ErrorWritingValues.
            If OASLogs.m_LogErrors = True Then
                OASLogs.LogError("ClassCSVLogData: WriteDataToFile: Main Exception: " & ex.Message)
            End If
            m_FileState = FileStateTypes.ErrorWritingValues
        End Try

        ' The result reflects the last row handled, not the whole block, because any failure
        ' returns at once.
        Return m_FileState

    End Function

End Class
