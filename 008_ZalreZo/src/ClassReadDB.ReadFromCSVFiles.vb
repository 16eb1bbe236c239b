' Reads time-stamped rows from one or more delimited text files and files them into m_ResultData
' in one of two ways. In full-history mode it stores each parsed row with its time. In sampled
' mode it keeps one summarised value per field for each fixed-length interval. The list of files
' comes from a base name plus date and time parts, stepped across the requested range. Each file's
' header is then matched to the requested fields, and each row's timestamp and values are parsed
' in turn. In sampled mode, per-field arrays carry the running statistic and the held value across
' rows and across files, and intervals are closed as row times pass them. Intervals left over up
' to the end time are filled at the end, the row count goes into m_ResultData(3), and m_DataReady
' is set last.
Partial Friend Class ClassReadDB
    ''' <summary>
    ''' Takes all inputs from class fields, not parameters, so m_StartDateTime, m_EndDateTime,
    ''' m_NumberOfFields, the field name, type and statistic arrays, and the file-name flags must be
    ''' set before the call. In full-history mode the routine resizes m_ResultData itself. In
    ''' sampled mode it only writes into it, up to index base + F * m_ProcessNumberOfSamples + F -
    ''' 1, where F is m_NumberOfFields and base is m_NumberOfHeaderRows + F *
    ''' m_NumberOfFieldsPerPoint. The array must already be at least that long there.
    ''' </summary>
    Private Sub ReadFromCSVFiles()
        ' Purpose of this subroutine is to read data from CSV files.

        Try

            ' Starts empty and grows by one element per period in the name loop, so its length is
            ' the number of files to try and its order is time order.
            Dim FileNames() As String = {}

            Dim CSVFileNameTemp As String
            Dim CSVFullFileName As String

            Dim ExitWithException As Boolean

            Dim CurrentDate As Date

            ' Header columns of the file being read; positions in this array are the column
            ' numbers later stored in CurrentSampleTimeValueInArray.
            Dim FileFields() As String

            Dim CurrentLine As String
            Dim Fields() As String

            Dim CurrentRowFileStream As System.IO.StreamReader = Nothing

            Dim ii As Integer

            ' StatCounter, StatDoubleValue and StatLastFieldDateTime are indexed by requested
            ' field. StatCounter counts values taken in the current interval. StatDoubleValue
            ' holds that interval's running sum, extreme or last value. StatLastFieldDateTime is
            ' the time of the field's latest counted value and decides when a held value is too
            ' old.
            Dim StatCounter() As Integer = {}
            Dim StatDoubleValue() As Double = {}
            Dim StatLastFieldDateTime() As Date = {}

            Dim CheckStatsFields As Boolean

            ' Maps each requested field to its column in the current file's data lines; 0 means
            ' the field is absent, because column 0 carries the date.
            Dim CurrentSampleTimeValueInArray() As Integer = {}

            Dim DT_TimeValueMilliseconds As Integer
            Dim DT_TimeValueMicroseconds As Integer
            Dim DT_TimeValueNanoseconds As Integer

            ' Result value per field in sampled mode. It survives across intervals and files, so
            ' an interval with no new rows repeats the previous result until staleness sets it to
            ' 0.
            Dim TimeValue() As Object = {}

            Dim DoubleValue As Double
            Dim SingleValue As Single
            Dim LongValue As Long
            Dim ShortValue As Short
            Dim SByteValue As SByte

            Dim StringValue As String
            Dim BooleanValue As Boolean

            Dim IntegerValue As Integer

            ' Used only as the fallback culture for timestamps that do not match the configured
            ' date and time formats exactly.
            Dim CulP As IFormatProvider

            Dim ArrayIndex As Integer '  Array element number.

            Dim SearchField As String

            Dim CurrentRowTime As Date

            ' Start of the interval currently being filled in sampled mode; it advances by the
            ' process sample rate each time an interval is closed.
            Dim CurrentStartDateTime As Date = m_StartDateTime
            Dim NextSampleTime As Date
            Dim DoneEvaluatingData As Boolean
            ' Starts False. While it is False, Avg statistics replace the accumulator instead of
            ' adding to it, and the numeric Avg result is not divided by the count. It turns True
            ' once an interval has been closed or a row inside the current interval has been
            ' written.
            Dim DoStatsOnLastValue As Boolean

            Dim EndTime As Date

            ' NumberOfExtractedRows is the index of the next result row to write and, at the end,
            ' the row count stored at m_ResultData(3).
            Dim NumberOfExtractedRows As Integer
            Dim NumberOfReadRows As Integer

            If m_ReturnFullHistory = False Then
                ' Sample rates are in seconds and a DateTime tick is 100 ns, so seconds times
                ' 10,000,000 gives ticks. A rate of 10 puts the first boundary 100,000,000 ticks,
                ' 10 s, after the start. Full-history mode does not use NextSampleTime.
                NextSampleTime = m_StartDateTime.AddTicks(m_ProcessSampleRate * 10000000.0)
            End If
            NumberOfExtractedRows = 0

            ' Every per-field array gets one slot per requested field, indices 0 to
            ' m_NumberOfFields - 1.
            ReDim StatCounter(m_NumberOfFields - 1)
            ReDim StatDoubleValue(m_NumberOfFields - 1)
            ReDim TimeValue(m_NumberOfFields - 1)
            ReDim StatLastFieldDateTime(m_NumberOfFields - 1)
            ReDim CurrentSampleTimeValueInArray(m_NumberOfFields - 1)

            Dim DT_TimeValueMillisecondIndex As Integer = -1
            Dim DT_TimeValueMicrosecondIndex As Integer = -1
            Dim DT_TimeValueNanosecondIndex As Integer = -1

            NumberOfReadRows = 0

            ' Highest row index the full-history buffer can hold so far; -1 means this routine has
            ' allocated nothing yet, so the first stored row forces a resize.
            Dim LastPopulatedArray As Integer = -1

            ' StatLastFieldDateTime begins at the start time. For non-event data, a field that
            ' never yields a value is therefore treated as stale once an interval starts more than
            ' the expected sample rate after m_StartDateTime.
            For ArrayIndex = 0 To m_NumberOfFields - 1
                StatCounter(ArrayIndex) = 0
                StatDoubleValue(ArrayIndex) = 0.0
                TimeValue(ArrayIndex) = Nothing
                StatLastFieldDateTime(ArrayIndex) = m_StartDateTime
            Next

            ' Built from locale identifier 1033 with user overrides enabled, and passed to
            ' Convert.ToDateTime when the exact parse of a timestamp fails.
            CulP = New System.Globalization.CultureInfo(1033, True)

            ' EndTime is pushed one file period past m_EndDateTime so the name loop, which stops
            ' when CurrentDate reaches EndTime, still produces the file holding the end time. The
            ' period is the finest unit in the name: minute, then hour, then day or date, then
            ' month, then year. With hourly names, a start of 10:30 and an end of 12:15 give
            ' EndTime 13:15, and the loop yields hours 10, 11 and 12.
            EndTime = m_EndDateTime

            If m_AppendYearToCSVFileName Then
                If m_AppendMonthToCSVFileName Then
                    ' The day flag and the date flag are treated alike; either one makes a day the
                    ' period when neither the hour nor the minute flag is set.
                    If m_AppendDayToCSVFileName Or m_AppendDateToCSVFileName Then
                        If m_AppendHourToCSVFileName Then
                            If m_AppendMinuteToCSVFileName Then
                                ' Any branch with the minute flag set steps one minute, whatever
                                ' coarser flags are also present.
                                EndTime = EndTime.AddMinutes(1.0)
                            Else
                                EndTime = EndTime.AddHours(1.0)
                            End If
                        Else
                            If m_AppendMinuteToCSVFileName Then
                                EndTime = EndTime.AddMinutes(1.0)
                            Else
                                EndTime = EndTime.AddDays(1.0)
                            End If
                        End If
                    Else
                        If m_AppendHourToCSVFileName Then
                            If m_AppendMinuteToCSVFileName Then
                                EndTime = EndTime.AddMinutes(1.0)
                            Else
                                EndTime = EndTime.AddHours(1.0)
                            End If
                        Else
                            If m_AppendMinuteToCSVFileName Then
                                EndTime = EndTime.AddMinutes(1.0)
                            Else
                                ' Year and month with no finer part make a calendar month the
                                ' period.
                                EndTime = EndTime.AddMonths(1)
                            End If
                        End If
                    End If
                Else
                    If m_AppendDayToCSVFileName Or m_AppendDateToCSVFileName Then
                        If m_AppendHourToCSVFileName Then
                            If m_AppendMinuteToCSVFileName Then
                                EndTime = EndTime.AddMinutes(1.0)
                            Else
                                EndTime = EndTime.AddHours(1.0)
                            End If
                        Else
                            If m_AppendMinuteToCSVFileName Then
                                EndTime = EndTime.AddMinutes(1.0)
                            Else
                                EndTime = EndTime.AddDays(1.0)
                            End If
                        End If
                    Else
                        If m_AppendHourToCSVFileName Then
                            If m_AppendMinuteToCSVFileName Then
                                EndTime = EndTime.AddMinutes(1.0)
                            Else
                                EndTime = EndTime.AddHours(1.0)
                            End If
                        Else
                            If m_AppendMinuteToCSVFileName Then
                                EndTime = EndTime.AddMinutes(1.0)
                            Else
                                ' Year alone makes a calendar year the period.
                                EndTime = EndTime.AddYears(1)
                            End If
                        End If
                    End If
                End If
            Else
                If m_AppendMonthToCSVFileName Then
                    If m_AppendDayToCSVFileName Or m_AppendDateToCSVFileName Then
                        If m_AppendHourToCSVFileName Then
                            If m_AppendMinuteToCSVFileName Then
                                EndTime = EndTime.AddMinutes(1.0)
                            Else
                                EndTime = EndTime.AddHours(1.0)
                            End If
                        Else
                            If m_AppendMinuteToCSVFileName Then
                                EndTime = EndTime.AddMinutes(1.0)
                            Else
                                EndTime = EndTime.AddDays(1.0)
                            End If
                        End If
                    Else
                        If m_AppendHourToCSVFileName Then
                            If m_AppendMinuteToCSVFileName Then
                                EndTime = EndTime.AddMinutes(1.0)
                            Else
                                EndTime = EndTime.AddHours(1.0)
                            End If
                        Else
                            If m_AppendMinuteToCSVFileName Then
                                EndTime = EndTime.AddMinutes(1.0)
                            Else
                                EndTime = EndTime.AddMonths(1)
                            End If
                        End If
                    End If
                Else
                    If m_AppendDayToCSVFileName Or m_AppendDateToCSVFileName Then
                        If m_AppendHourToCSVFileName Then
                            If m_AppendMinuteToCSVFileName Then
                                EndTime = EndTime.AddMinutes(1.0)
                            Else
                                EndTime = EndTime.AddHours(1.0)
                            End If
                        Else
                            If m_AppendMinuteToCSVFileName Then
                                EndTime = EndTime.AddMinutes(1.0)
                            Else
                                EndTime = EndTime.AddDays(1.0)
                            End If
                        End If
                    Else
                        If m_AppendHourToCSVFileName Then
                            If m_AppendMinuteToCSVFileName Then
                                EndTime = EndTime.AddMinutes(1.0)
                            Else
                                EndTime = EndTime.AddHours(1.0)
                            End If
                        Else
                            ' With no name flag at all, EndTime stays equal to m_EndDateTime; the
                            ' single-file branch below does not use it.
                            If m_AppendMinuteToCSVFileName Then
                                EndTime = EndTime.AddMinutes(1.0)
                            End If
                        End If
                    End If
                End If
            End If

            Try

                If m_ReturnFullHistory = False Then

                    If m_EventData Then
                        If ModuleCommon.WEBTrendHistoryReturnAllValues Then

                            Dim p As Integer

                            p = m_ExpectedNumberOfSamples

                        End If
                    Else
                        If Not (m_ExpectedNumberOfSamples > 3600 And ModuleCommon.WEBTrendHistoryReturnAllValues = False) Then

                            Dim p As Integer

                            p = m_ExpectedNumberOfSamples

                        End If
                    End If

                End If

                ' Figure out the file names for the requested times.
                If (m_PathForCSVFileName & m_CSVFileName).EndsWith(m_CSVFileNameExtension) Then
                    ' Strips the extension from the combined path and name so the date parts can
                    ' be placed before it. With path "Data\", name "Log.csv" and extension ".csv"
                    ' the stem is "Data\Log"; a name that lacks the extension is used whole as the
                    ' stem.
                    CSVFileNameTemp = (m_PathForCSVFileName & m_CSVFileName).Substring(0, (m_PathForCSVFileName & m_CSVFileName).Length - m_CSVFileNameExtension.Length)
                Else
                    CSVFileNameTemp = (m_PathForCSVFileName & m_CSVFileName)
                End If
                ' Builds one name per period, starting at the start time. Each name is the stem,
                ' then each enabled part in the fixed order year, month, day, date, hour, minute,
                ' then the extension. Year, month and day together give stem + yyyy + MM + dd +
                ' extension. Setting both the day flag and the date flag appends the day twice,
                ' once as dd and once inside yyyyMMdd.
                If m_AppendYearToCSVFileName Or m_AppendMonthToCSVFileName Or m_AppendDayToCSVFileName Or m_AppendDateToCSVFileName Or m_AppendHourToCSVFileName Or _
                        m_AppendMinuteToCSVFileName Then

                    ' CurrentDate keeps the start's time of day while stepping, so each name is
                    ' formatted from the start time shifted by whole periods rather than from
                    ' period boundaries.
                    CurrentDate = m_StartDateTime

                    Do While CurrentDate < EndTime

                        ' Grows the array by one; the new last slot gets this step's name at the
                        ' assignment below.
                        ReDim Preserve FileNames(FileNames.GetLength(0))

                        CSVFullFileName = CSVFileNameTemp

                        If m_AppendYearToCSVFileName Then
                            CSVFullFileName &= CurrentDate.ToString("yyyy")
                        End If
                        If m_AppendMonthToCSVFileName Then
                            CSVFullFileName &= CurrentDate.ToString("MM")
                        End If
                        If m_AppendDayToCSVFileName Then
                            CSVFullFileName &= CurrentDate.ToString("dd")
                        End If
                        If m_AppendDateToCSVFileName Then
                            CSVFullFileName &= CurrentDate.ToString("yyyyMMdd")
                        End If
                        If m_AppendHourToCSVFileName Then
                            CSVFullFileName &= CurrentDate.ToString("HH")
                        End If
                        If m_AppendMinuteToCSVFileName Then
                            CSVFullFileName &= CurrentDate.ToString("mm")
                        End If

                        CSVFullFileName &= m_CSVFileNameExtension

                        FileNames(FileNames.GetLength(0) - 1) = CSVFullFileName
                        ' Steps CurrentDate by the same period used to extend EndTime, so the loop
                        ' visits each file once, from the start period through the end period.
                        If m_AppendYearToCSVFileName Then
                            If m_AppendMonthToCSVFileName Then
                                If m_AppendDateToCSVFileName Or m_AppendDayToCSVFileName Then
                                    If m_AppendHourToCSVFileName Then
                                        If m_AppendMinuteToCSVFileName Then
                                            CurrentDate = CurrentDate.AddMinutes(1.0)
                                        Else
                                            CurrentDate = CurrentDate.AddHours(1.0)
                                        End If
                                    Else
                                        If m_AppendMinuteToCSVFileName Then
                                            CurrentDate = CurrentDate.AddMinutes(1.0)
                                        Else
                                            CurrentDate = CurrentDate.AddDays(1.0)
                                        End If
                                    End If
                                Else
                                    If m_AppendHourToCSVFileName Then
                                        If m_AppendMinuteToCSVFileName Then
                                            CurrentDate = CurrentDate.AddMinutes(1.0)
                                        Else
                                            CurrentDate = CurrentDate.AddHours(1.0)
                                        End If
                                    Else
                                        If m_AppendMinuteToCSVFileName Then
                                            CurrentDate = CurrentDate.AddMinutes(1.0)
                                        Else
                                            ' AddMonths clamps the day to the length of the target
                                            ' month, which does not change the year and month
                                            ' parts written into the name.
                                            CurrentDate = CurrentDate.AddMonths(1)
                                        End If
                                    End If
                                End If
                            Else
                                If m_AppendDateToCSVFileName Or m_AppendDayToCSVFileName Then
                                    If m_AppendHourToCSVFileName Then
                                        If m_AppendMinuteToCSVFileName Then
                                            CurrentDate = CurrentDate.AddMinutes(1.0)
                                        Else
                                            CurrentDate = CurrentDate.AddHours(1.0)
                                        End If
                                    Else
                                        If m_AppendMinuteToCSVFileName Then
                                            CurrentDate = CurrentDate.AddMinutes(1.0)
                                        Else
                                            CurrentDate = CurrentDate.AddDays(1.0)
                                        End If
                                    End If
                                Else
                                    If m_AppendHourToCSVFileName Then
                                        If m_AppendMinuteToCSVFileName Then
                                            CurrentDate = CurrentDate.AddMinutes(1.0)
                                        Else
                                            CurrentDate = CurrentDate.AddHours(1.0)
                                        End If
                                    Else
                                        If m_AppendMinuteToCSVFileName Then
                                            CurrentDate = CurrentDate.AddMinutes(1.0)
                                        Else
                                            CurrentDate = CurrentDate.AddYears(1)
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            If m_AppendMonthToCSVFileName Then
                                If m_AppendDateToCSVFileName Or m_AppendDayToCSVFileName Then
                                    If m_AppendHourToCSVFileName Then
                                        If m_AppendMinuteToCSVFileName Then
                                            CurrentDate = CurrentDate.AddMinutes(1.0)
                                        Else
                                            CurrentDate = CurrentDate.AddHours(1.0)
                                        End If
                                    Else
                                        If m_AppendMinuteToCSVFileName Then
                                            CurrentDate = CurrentDate.AddMinutes(1.0)
                                        Else
                                            CurrentDate = CurrentDate.AddDays(1.0)
                                        End If
                                    End If
                                Else
                                    If m_AppendHourToCSVFileName Then
                                        If m_AppendMinuteToCSVFileName Then
                                            CurrentDate = CurrentDate.AddMinutes(1.0)
                                        Else
                                            CurrentDate = CurrentDate.AddHours(1.0)
                                        End If
                                    Else
                                        If m_AppendMinuteToCSVFileName Then
                                            CurrentDate = CurrentDate.AddMinutes(1.0)
                                        Else
                                            CurrentDate = CurrentDate.AddMonths(1)
                                        End If
                                    End If
                                End If
                            Else
                                If m_AppendDateToCSVFileName Or m_AppendDayToCSVFileName Then
                                    If m_AppendHourToCSVFileName Then
                                        If m_AppendMinuteToCSVFileName Then
                                            CurrentDate = CurrentDate.AddMinutes(1.0)
                                        Else
                                            CurrentDate = CurrentDate.AddHours(1.0)
                                        End If
                                    Else
                                        If m_AppendMinuteToCSVFileName Then
                                            CurrentDate = CurrentDate.AddMinutes(1.0)
                                        Else
                                            CurrentDate = CurrentDate.AddDays(1.0)
                                        End If
                                    End If
                                Else
                                    If m_AppendHourToCSVFileName Then
                                        If m_AppendMinuteToCSVFileName Then
                                            CurrentDate = CurrentDate.AddMinutes(1.0)
                                        Else
                                            CurrentDate = CurrentDate.AddHours(1.0)
                                        End If
                                    Else
                                        If m_AppendMinuteToCSVFileName Then
                                            CurrentDate = CurrentDate.AddMinutes(1.0)
                                        Else
                                            Exit Do
                                        End If
                                    End If
                                End If
                            End If

                        End If

                    Loop

                Else
                    ' With no date parts in the name there is a single file, stem plus extension,
                    ' and it is read whatever range was requested.
                    ReDim FileNames(0)
                    FileNames(0) = CSVFileNameTemp & m_CSVFileNameExtension
                End If

                Dim ParsingComplete As Boolean
                ParsingComplete = False

                Try

                    ' Files are read in the order built above, so in sampled mode rows reach the
                    ' interval logic in file order. TimeValue, the statistics,
                    ' CurrentStartDateTime and NumberOfExtractedRows all carry over from one file
                    ' to the next.
                    For Each CSVFullFileName In FileNames

                        If Not ParsingComplete Then

                            For ArrayIndex = 0 To m_NumberOfFields - 1
                                CurrentSampleTimeValueInArray(ArrayIndex) = -1
                            Next

                            ' The time-fraction columns are located afresh for each file because
                            ' the header can differ between files; -1 means the column is absent
                            ' and its part counts as zero.
                            DT_TimeValueMillisecondIndex = -1
                            DT_TimeValueMicrosecondIndex = -1
                            DT_TimeValueNanosecondIndex = -1
                            ' Becomes True only when at least one requested field names a header
                            ' column; a file where nothing matches is closed without reading its
                            ' data lines.
                            CheckStatsFields = False

                            Try

                                ' If the file cannot be opened, or it is empty so ReadLine returns
                                ' Nothing and Split fails, the exception is swallowed below.
                                ' CheckStatsFields then stays False and that file adds nothing.
                                CurrentRowFileStream = New System.IO.StreamReader(CSVFullFileName)
                                If Not CurrentRowFileStream Is Nothing Then
                                    ' The first line is the header; its split positions are the
                                    ' column numbers applied to every later line of this file.
                                    FileFields = CurrentRowFileStream.ReadLine.Split(m_CSVSepartorCharacter)
                                    ' This resize discards the -1 markers set above and fills the
                                    ' array with 0, one slot per requested field. A field
                                    ' missing from the header therefore maps to column 0. Column 0
                                    ' always holds the date, so the > 0 test below treats such a
                                    ' field as absent.
                                    ReDim CurrentSampleTimeValueInArray(m_NumberOfFields - 1)
                                    If FileFields.GetLength(0) > 0 Then
                                        ' Compares each requested name with each header name
                                        ' exactly, case included. When a name appears in several
                                        ' columns, the first one after column 0 is kept, because a
                                        ' slot is only written while it still holds 0.
                                        For ArrayIndex = 0 To m_DBFieldNamesArray.GetLength(0) - 1
                                            For ii = 0 To FileFields.GetLength(0) - 1
                                                If m_DBFieldNamesArray(ArrayIndex) = FileFields(ii) Then
                                                    If CurrentSampleTimeValueInArray(ArrayIndex) = 0 Then
                                                        CurrentSampleTimeValueInArray(ArrayIndex) = ii
                                                    End If
                                                    CheckStatsFields = True
                                                Else
                                                    ' The time-fraction columns are looked up inside the
                                                    ' same double loop, in the branch where the header
                                                    ' is not the current requested field; a later
                                                    ' matching column replaces an earlier one.
                                                    If m_UseMilliSecondFieldName Then
                                                        If m_MilliSecondFieldName = FileFields(ii) Then
                                                            DT_TimeValueMillisecondIndex = ii
                                                        End If
                                                    End If
                                                    If m_UseMicroSecondFieldName Then
                                                        If m_MicroSecondFieldName = FileFields(ii) Then
                                                            DT_TimeValueMicrosecondIndex = ii
                                                        End If
                                                    End If
                                                    If m_UseNanoSecondFieldName Then
                                                        If m_NanoSecondFieldName = FileFields(ii) Then
                                                            DT_TimeValueNanosecondIndex = ii
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        Next
                                    End If
                                End If
                            Catch ex As Exception

                            End Try

                            If CheckStatsFields Then
                                Try

                                    ' Reads one data line per pass. Reading of the current file
                                    ' stops at end of file, at a line with fewer than two fields,
                                    ' or at a timestamp that cannot be parsed; the outer loop then
                                    ' moves to the next file.
                                    Do While CheckStatsFields

                                        CurrentLine = CurrentRowFileStream.ReadLine()

                                        If CurrentLine Is Nothing Then
                                            Exit Do
                                        End If

                                        Fields = CurrentLine.Split(m_CSVSepartorCharacter)

                                        ' A blank or single-column line clears CheckStatsFields,
                                        ' which skips this line and ends the loop at its next
                                        ' test.
                                        If Fields.GetLength(0) < 2 Then
                                            CheckStatsFields = False
                                        End If

                                        If CheckStatsFields Then
                                            Try

                                                ' Reset for each line. It becomes True when reading
                                                ' the time fractions, filing the time or closing
                                                ' intervals throws, and then the line's field values
                                                ' are skipped.
                                                ExitWithException = False

                                                NumberOfReadRows += 1

                                                ' Date and time formats are joined with one space,
                                                ' and the same combined format is used whether the
                                                ' time sits in its own column or inside column 0.
                                                Dim DateFormatString As String = m_Date_Format & " " & m_Time_Format

                                                If m_IncludeTimeField Then
                                                    Try
                                                        ' With a separate time column, columns 0 and 1 are
                                                        ' joined with a space and parsed exactly with the
                                                        ' invariant culture. If that fails, a looser
                                                        ' conversion with CulP is tried; if that fails too,
                                                        ' Exit Do stops reading this file.
                                                        CurrentDate = System.DateTime.ParseExact(Fields(0) & " " & Fields(1), DateFormatString, System.Globalization.CultureInfo.InvariantCulture)
                                                    Catch ex As Exception
                                                        Try
                                                            CurrentDate = Convert.ToDateTime(Fields(0) & " " & Fields(1), CulP)
                                                        Catch ex2 As Exception
                                                            Exit Do
                                                        End Try
                                                    End Try
                                                Else
                                                    Try
                                                        ' Without a time column, column 0 alone must carry
                                                        ' both date and time for the exact parse; the
                                                        ' fallback conversion also accepts a date on its
                                                        ' own, which yields midnight.
                                                        CurrentDate = System.DateTime.ParseExact(Fields(0), DateFormatString, System.Globalization.CultureInfo.InvariantCulture)
                                                    Catch ex As Exception
                                                        Try
                                                            CurrentDate = Convert.ToDateTime(Fields(0), CulP)
                                                        Catch ex2 As Exception
                                                            Exit Do
                                                        End Try
                                                    End Try
                                                End If
                                                ' Fraction cells are converted implicitly from text
                                                ' to Integer; non-numeric text throws, is caught
                                                ' below and sets ExitWithException. When the flag is
                                                ' off or the column is absent, that part is 0.
                                                If m_UseMilliSecondFieldName Then
                                                    If DT_TimeValueMillisecondIndex > -1 Then
                                                        DT_TimeValueMilliseconds = Fields(DT_TimeValueMillisecondIndex)
                                                    Else
                                                        DT_TimeValueMilliseconds = 0
                                                    End If
                                                Else
                                                    DT_TimeValueMilliseconds = 0
                                                End If
                                                If m_UseMicroSecondFieldName Then
                                                    If DT_TimeValueMicrosecondIndex > -1 Then
                                                        DT_TimeValueMicroseconds = Fields(DT_TimeValueMicrosecondIndex)
                                                    Else
                                                        DT_TimeValueMicroseconds = 0
                                                    End If
                                                Else
                                                    DT_TimeValueMicroseconds = 0
                                                End If
                                                If m_UseNanoSecondFieldName Then
                                                    If DT_TimeValueNanosecondIndex > -1 Then
                                                        DT_TimeValueNanoseconds = Fields(DT_TimeValueNanosecondIndex)
                                                    Else
                                                        DT_TimeValueNanoseconds = 0
                                                    End If
                                                Else
                                                    DT_TimeValueNanoseconds = 0
                                                End If

                                                ' Converts the fractions to 100 ns ticks:
                                                ' milliseconds times 10,000, microseconds times 10,
                                                ' nanoseconds divided by 100. With 5 ms, 3 us and
                                                ' 300 ns the offset is 50,000 + 30 + 3 = 50,033
                                                ' ticks. The Double sum is rounded to a whole tick
                                                ' when passed to AddTicks.
                                                CurrentRowTime = CurrentDate.AddTicks(DT_TimeValueMilliseconds * 10000 + _
                                                                             DT_TimeValueMicroseconds * 10 + _
                                                                             DT_TimeValueNanoseconds / 100)

                                                ' Full-history mode stores each line that parses
                                                ' with its own time and values. Row times are not
                                                ' compared with the requested start or end here.
                                                If m_ReturnFullHistory Then

                                                    ' Rows are written at index NumberOfExtractedRows,
                                                    ' so the buffer is enlarged as soon as that index
                                                    ' passes the last allocated row.
                                                    If LastPopulatedArray < NumberOfExtractedRows Then

                                                        ' Expanding array if needed.
                                                        If LastPopulatedArray < 500 Then
                                                            ' Growing in chunks limits ReDim Preserve copies:
                                                            ' from -1 the capacity goes 99, 199 up to 599, then
                                                            ' 1599, 2599 up to 5599, then by 10,000 at a time.
                                                            LastPopulatedArray = LastPopulatedArray + 100
                                                        Else
                                                            If LastPopulatedArray < 5000 Then
                                                                LastPopulatedArray = LastPopulatedArray + 1000
                                                            Else
                                                                LastPopulatedArray = LastPopulatedArray + 10000
                                                            End If
                                                        End If

                                                        ' Each full-history row takes F + 1 slots, the time
                                                        ' followed by one value per field, after the base
                                                        ' area of m_NumberOfHeaderRows + F *
                                                        ' m_NumberOfFieldsPerPoint. The bound covers rows 0
                                                        ' to LastPopulatedArray plus F spare slots. With F =
                                                        ' 2, 10 header slots, 2 per point and
                                                        ' LastPopulatedArray 99, the upper bound is 10 + 4 +
                                                        ' 3 * 100 + 2 = 316.
                                                        ReDim Preserve m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * (LastPopulatedArray + 1) + m_NumberOfFields)

                                                    End If

                                                    ' The time goes in the row's first slot; the values
                                                    ' follow at the same offset plus ArrayIndex + 1.
                                                    m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * NumberOfExtractedRows) = CurrentRowTime    ' Add time to array.

                                                Else

                                                    ' A row at or past NextSampleTime closes the current
                                                    ' interval. Every interval ending at or before the row
                                                    ' time gets the values held in TimeValue, so a gap with
                                                    ' no rows repeats the last result. With a start of 0
                                                    ' s and a 10 s rate, a row at 12 s fills row 0
                                                    ' only. It leaves
                                                    ' CurrentStartDateTime at 10 s and NextSampleTime at
                                                    ' 20 s.
                                                    If CurrentRowTime >= NextSampleTime Then

                                                        ' Each pass closes the current interval once the
                                                        ' interval that follows it begins at or before the
                                                        ' row time. The cap check means at most
                                                        ' m_ProcessNumberOfSamples + 1 result rows are
                                                        ' filled in sampled mode.
                                                        Do While (CurrentStartDateTime.AddTicks(m_ProcessSampleRate * 10000000.0) <= CurrentRowTime) And (NumberOfExtractedRows <= m_ProcessNumberOfSamples)

                                                            For ArrayIndex = 0 To m_NumberOfFields - 1
                                                                ' Sampled rows carry no time slot. Each takes
                                                                ' exactly F slots after the base, so row n, field k
                                                                ' sits at base + F * n + k. The statistics are
                                                                ' cleared right after so the next interval starts
                                                                ' empty.
                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + m_NumberOfFields * NumberOfExtractedRows + ArrayIndex) = TimeValue(ArrayIndex)
                                                                StatCounter(ArrayIndex) = 0
                                                                StatDoubleValue(ArrayIndex) = 0.0
                                                                DoStatsOnLastValue = True
                                                                If Not m_EventData Then
                                                                    ' Non-event data is zeroed once the interval start
                                                                    ' passes the field's last value time plus the
                                                                    ' expected sample rate. With an expected rate of 5 s
                                                                    ' and a last value at 10 s, closing the interval
                                                                    ' that starts at 20 s writes the held value and then
                                                                    ' sets it to 0. Event data keeps its held value.
                                                                    If CurrentStartDateTime > StatLastFieldDateTime(ArrayIndex).AddTicks(m_ExpectedSampleRate * 10000000.0) Then
                                                                        TimeValue(ArrayIndex) = 0
                                                                    End If
                                                                End If
                                                            Next

                                                            ' Moves to the next interval; together with the
                                                            ' increment below this keeps result row n tied to
                                                            ' the interval starting at start + n times the rate.
                                                            CurrentStartDateTime = CurrentStartDateTime.AddTicks(m_ProcessSampleRate * 10000000.0)

                                                            NumberOfExtractedRows = NumberOfExtractedRows + 1

                                                        Loop
                                                        ' After the loop the current interval holds the row
                                                        ' time. In the example above, the 12 s row is
                                                        ' folded into the interval that starts at 10 s.
                                                        NextSampleTime = CurrentStartDateTime.AddTicks(m_ProcessSampleRate * 10000000.0)

                                                    End If

                                                End If

                                            Catch ex As Exception
                                                ' The line's field values are skipped, but in
                                                ' sampled mode the result recompute and write
                                                ' further down still run for this line.
                                                ExitWithException = True
                                            End Try

                                            If Not ExitWithException Then
                                                For ArrayIndex = 0 To m_NumberOfFields - 1
                                                    ' A field missing from this file is not updated by
                                                    ' this line and keeps its previous statistics and
                                                    ' result.
                                                    If CurrentSampleTimeValueInArray(ArrayIndex) > 0 Then
                                                        Try
                                                            ' Each update uses the column found for this field
                                                            ' in the current file's header.
                                                            SearchField = m_DBFieldNamesArray(ArrayIndex)
                                                            ' This is how to handle a bad time value element.
                                                            DoneEvaluatingData = False
                                                            ' A requested field with an empty name is never
                                                            ' read.
                                                            If SearchField <> "" Then
                                                                ' An empty cell does not count as a sample. In
                                                                ' full-history mode the slot is set to Nothing; in
                                                                ' sampled mode the field's statistics and last value
                                                                ' time are left unchanged.
                                                                If Fields(CurrentSampleTimeValueInArray(ArrayIndex)) = "" Then
                                                                    DoneEvaluatingData = True    ' Empty field.
                                                                    If m_ReturnFullHistory Then
                                                                        m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * NumberOfExtractedRows + ArrayIndex + 1) = Nothing
                                                                    End If
                                                                Else
                                                                    ' Cell text is converted implicitly to the field's
                                                                    ' declared type. Text that does not convert throws,
                                                                    ' the catch at the end sets DoneEvaluatingData, and
                                                                    ' the value is neither stored nor counted.
                                                                    Select Case m_DBFieldTypesArray(ArrayIndex)
                                                                        Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                                                            ' Booleans are stored as 1 or 0 in full-history
                                                                            ' mode. In sampled mode StatDoubleValue holds a
                                                                            ' numeric code for the statistic, which is turned
                                                                            ' back into a result once all fields of the line are
                                                                            ' read.
                                                                            BooleanValue = Fields(CurrentSampleTimeValueInArray(ArrayIndex))
                                                                            If m_ReturnFullHistory Then
                                                                                If BooleanValue Then
                                                                                    m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * NumberOfExtractedRows + ArrayIndex + 1) = 1
                                                                                Else
                                                                                    m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * NumberOfExtractedRows + ArrayIndex + 1) = 0
                                                                                End If
                                                                            Else
                                                                                Select Case m_TypeOfStatProcess(ArrayIndex)
                                                                                    ' For Avg the accumulator counts true values, which
                                                                                    ' the result step divides by the sample count, and a
                                                                                    ' false value adds nothing. While DoStatsOnLastValue
                                                                                    ' is False, the accumulator is instead reset to 1 or
                                                                                    ' 0 by the latest value.
                                                                                    Case TypeOfStatProcessTypes.Avg   ' Average
                                                                                        If BooleanValue Then
                                                                                            If DoStatsOnLastValue Then
                                                                                                StatDoubleValue(ArrayIndex) += 1.0
                                                                                            Else
                                                                                                StatDoubleValue(ArrayIndex) = 1.0
                                                                                            End If
                                                                                        Else
                                                                                            If Not DoStatsOnLastValue Then
                                                                                                StatDoubleValue(ArrayIndex) = 0.0
                                                                                            End If
                                                                                        End If
                                                                                    ' Max becomes 1 at the first true value and stays 1
                                                                                    ' until the interval is cleared.
                                                                                    Case TypeOfStatProcessTypes.Max   ' Max
                                                                                        If BooleanValue Then
                                                                                            StatDoubleValue(ArrayIndex) = 1.0
                                                                                        End If
                                                                                    ' Min uses -1 as a lasting marker for any false
                                                                                    ' value, and a true value sets 1 only while no false
                                                                                    ' has been seen. For true, false, true the
                                                                                    ' accumulator goes 1, -1, -1, and the result step
                                                                                    ' reports 0.
                                                                                    Case TypeOfStatProcessTypes.Min  ' Min
                                                                                        If BooleanValue Then
                                                                                            If StatDoubleValue(ArrayIndex) >= 0 Then
                                                                                                StatDoubleValue(ArrayIndex) = 1
                                                                                            End If
                                                                                        Else
                                                                                            StatDoubleValue(ArrayIndex) = -1
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.LastSample ' Last
                                                                                        If BooleanValue Then
                                                                                            StatDoubleValue(ArrayIndex) = 1.0
                                                                                        Else
                                                                                            StatDoubleValue(ArrayIndex) = 0.0
                                                                                        End If
                                                                                End Select
                                                                            End If
                                                                        Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                                                            DoubleValue = Fields(CurrentSampleTimeValueInArray(ArrayIndex))
                                                                            If m_ReturnFullHistory Then
                                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * NumberOfExtractedRows + ArrayIndex + 1) = DoubleValue
                                                                            Else
                                                                                Select Case m_TypeOfStatProcess(ArrayIndex)
                                                                                    ' Numeric Avg sums values for later division by
                                                                                    ' StatCounter; before DoStatsOnLastValue turns True,
                                                                                    ' the accumulator holds only the latest value.
                                                                                    Case TypeOfStatProcessTypes.Avg
                                                                                        If DoStatsOnLastValue Then
                                                                                            StatDoubleValue(ArrayIndex) += DoubleValue
                                                                                        Else
                                                                                            StatDoubleValue(ArrayIndex) = DoubleValue
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.Max
                                                                                        ' A StatCounter of 0 marks the first value of this
                                                                                        ' interval. That value seeds the maximum, so an
                                                                                        ' all-negative series is not compared against the
                                                                                        ' cleared 0.0.
                                                                                        If StatCounter(ArrayIndex) = 0 Then
                                                                                            StatDoubleValue(ArrayIndex) = DoubleValue
                                                                                        Else
                                                                                            If StatDoubleValue(ArrayIndex) < DoubleValue Then
                                                                                                StatDoubleValue(ArrayIndex) = DoubleValue
                                                                                            End If
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.Min
                                                                                        ' Seeding works the same way for the minimum, so the
                                                                                        ' cleared 0.0 does not win over an all-positive
                                                                                        ' series.
                                                                                        If StatCounter(ArrayIndex) = 0 Then
                                                                                            StatDoubleValue(ArrayIndex) = DoubleValue
                                                                                        Else
                                                                                            If StatDoubleValue(ArrayIndex) > DoubleValue Then
                                                                                                StatDoubleValue(ArrayIndex) = DoubleValue
                                                                                            End If
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.LastSample
                                                                                        StatDoubleValue(ArrayIndex) = DoubleValue
                                                                                End Select
                                                                            End If
                                                                        Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                                                            ' Single, Integer, Long, Short and SByte values
                                                                            ' follow the same statistic rules as Double after
                                                                            ' conversion, with the accumulator kept as a Double.
                                                                            SingleValue = Fields(CurrentSampleTimeValueInArray(ArrayIndex))
                                                                            If m_ReturnFullHistory Then
                                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * NumberOfExtractedRows + ArrayIndex + 1) = SingleValue
                                                                            Else
                                                                                Select Case m_TypeOfStatProcess(ArrayIndex)
                                                                                    Case TypeOfStatProcessTypes.Avg
                                                                                        If DoStatsOnLastValue Then
                                                                                            StatDoubleValue(ArrayIndex) += SingleValue
                                                                                        Else
                                                                                            StatDoubleValue(ArrayIndex) = SingleValue
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.Max
                                                                                        If StatCounter(ArrayIndex) = 0 Then
                                                                                            StatDoubleValue(ArrayIndex) = SingleValue
                                                                                        Else
                                                                                            If StatDoubleValue(ArrayIndex) < SingleValue Then
                                                                                                StatDoubleValue(ArrayIndex) = SingleValue
                                                                                            End If
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.Min
                                                                                        If StatCounter(ArrayIndex) = 0 Then
                                                                                            StatDoubleValue(ArrayIndex) = SingleValue
                                                                                        Else
                                                                                            If StatDoubleValue(ArrayIndex) > SingleValue Then
                                                                                                StatDoubleValue(ArrayIndex) = SingleValue
                                                                                            End If
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.LastSample
                                                                                        StatDoubleValue(ArrayIndex) = SingleValue
                                                                                End Select
                                                                            End If
                                                                        Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                                                            IntegerValue = Fields(CurrentSampleTimeValueInArray(ArrayIndex))
                                                                            If m_ReturnFullHistory Then
                                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * NumberOfExtractedRows + ArrayIndex + 1) = IntegerValue
                                                                            Else
                                                                                Select Case m_TypeOfStatProcess(ArrayIndex)
                                                                                    Case TypeOfStatProcessTypes.Avg
                                                                                        If DoStatsOnLastValue Then
                                                                                            StatDoubleValue(ArrayIndex) += CDbl(IntegerValue)
                                                                                        Else
                                                                                            StatDoubleValue(ArrayIndex) = CDbl(IntegerValue)
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.Max
                                                                                        If StatCounter(ArrayIndex) = 0 Then
                                                                                            StatDoubleValue(ArrayIndex) = CDbl(IntegerValue)
                                                                                        Else
                                                                                            If StatDoubleValue(ArrayIndex) < CDbl(IntegerValue) Then
                                                                                                StatDoubleValue(ArrayIndex) = CDbl(IntegerValue)
                                                                                            End If
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.Min
                                                                                        If StatCounter(ArrayIndex) = 0 Then
                                                                                            StatDoubleValue(ArrayIndex) = CDbl(IntegerValue)
                                                                                        Else
                                                                                            If StatDoubleValue(ArrayIndex) > CDbl(IntegerValue) Then
                                                                                                StatDoubleValue(ArrayIndex) = CDbl(IntegerValue)
                                                                                            End If
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.LastSample
                                                                                        StatDoubleValue(ArrayIndex) = CDbl(IntegerValue)
                                                                                End Select
                                                                            End If
                                                                        ' Text fields are not summarised. In sampled mode
                                                                        ' the latest cell becomes the result directly, and
                                                                        ' the result step leaves it alone because text types
                                                                        ' have no case there.
                                                                        Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar, ClassOASProperties.DataTypeDBTypes.Varchar, _
                                                                        ClassOASProperties.DataTypeDBTypes.NVarchar

                                                                            StringValue = Fields(CurrentSampleTimeValueInArray(ArrayIndex))
                                                                            If m_ReturnFullHistory Then
                                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * NumberOfExtractedRows + ArrayIndex + 1) = StringValue
                                                                            Else
                                                                                TimeValue(ArrayIndex) = StringValue
                                                                            End If
                                                                        ' Date-time columns are never stored: full-history
                                                                        ' slots get Nothing, and DoneEvaluatingData keeps
                                                                        ' them from being counted.
                                                                        Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                                                            DoneEvaluatingData = True
                                                                            If m_ReturnFullHistory Then
                                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * NumberOfExtractedRows + ArrayIndex + 1) = Nothing
                                                                            End If
                                                                        Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                                                            LongValue = Fields(CurrentSampleTimeValueInArray(ArrayIndex))
                                                                            If m_ReturnFullHistory Then
                                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * NumberOfExtractedRows + ArrayIndex + 1) = LongValue
                                                                            Else
                                                                                Select Case m_TypeOfStatProcess(ArrayIndex)
                                                                                    Case TypeOfStatProcessTypes.Avg
                                                                                        If DoStatsOnLastValue Then
                                                                                            StatDoubleValue(ArrayIndex) += CDbl(LongValue)
                                                                                        Else
                                                                                            StatDoubleValue(ArrayIndex) = CDbl(LongValue)
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.Max
                                                                                        If StatCounter(ArrayIndex) = 0 Then
                                                                                            StatDoubleValue(ArrayIndex) = CDbl(LongValue)
                                                                                        Else
                                                                                            If StatDoubleValue(ArrayIndex) < CDbl(LongValue) Then
                                                                                                StatDoubleValue(ArrayIndex) = CDbl(LongValue)
                                                                                            End If
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.Min
                                                                                        If StatCounter(ArrayIndex) = 0 Then
                                                                                            StatDoubleValue(ArrayIndex) = CDbl(LongValue)
                                                                                        Else
                                                                                            If StatDoubleValue(ArrayIndex) > CDbl(LongValue) Then
                                                                                                StatDoubleValue(ArrayIndex) = CDbl(LongValue)
                                                                                            End If
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.LastSample
                                                                                        StatDoubleValue(ArrayIndex) = CDbl(LongValue)
                                                                                End Select
                                                                            End If
                                                                        Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                                                            ' Text outside -32768 to 32767 fails conversion and
                                                                            ' is handled like any unconvertible cell.
                                                                            ShortValue = Fields(CurrentSampleTimeValueInArray(ArrayIndex))
                                                                            If m_ReturnFullHistory Then
                                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * NumberOfExtractedRows + ArrayIndex + 1) = ShortValue
                                                                            Else
                                                                                Select Case m_TypeOfStatProcess(ArrayIndex)
                                                                                    Case TypeOfStatProcessTypes.Avg
                                                                                        If DoStatsOnLastValue Then
                                                                                            StatDoubleValue(ArrayIndex) += CDbl(ShortValue)
                                                                                        Else
                                                                                            StatDoubleValue(ArrayIndex) = CDbl(ShortValue)
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.Max
                                                                                        If StatCounter(ArrayIndex) = 0 Then
                                                                                            StatDoubleValue(ArrayIndex) = CDbl(ShortValue)
                                                                                        Else
                                                                                            If StatDoubleValue(ArrayIndex) < CDbl(ShortValue) Then
                                                                                                StatDoubleValue(ArrayIndex) = CDbl(ShortValue)
                                                                                            End If
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.Min
                                                                                        If StatCounter(ArrayIndex) = 0 Then
                                                                                            StatDoubleValue(ArrayIndex) = CDbl(ShortValue)
                                                                                        Else
                                                                                            If StatDoubleValue(ArrayIndex) > CDbl(ShortValue) Then
                                                                                                StatDoubleValue(ArrayIndex) = CDbl(ShortValue)
                                                                                            End If
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.LastSample
                                                                                        StatDoubleValue(ArrayIndex) = CDbl(ShortValue)
                                                                                End Select
                                                                            End If
                                                                        Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                                            ' Text outside -128 to 127 fails conversion and is
                                                                            ' handled like any unconvertible cell.
                                                                            SByteValue = Fields(CurrentSampleTimeValueInArray(ArrayIndex))
                                                                            If m_ReturnFullHistory Then
                                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * NumberOfExtractedRows + ArrayIndex + 1) = SByteValue
                                                                            Else
                                                                                Select Case m_TypeOfStatProcess(ArrayIndex)
                                                                                    Case TypeOfStatProcessTypes.Avg
                                                                                        If DoStatsOnLastValue Then
                                                                                            StatDoubleValue(ArrayIndex) += CDbl(SByteValue)
                                                                                        Else
                                                                                            StatDoubleValue(ArrayIndex) = CDbl(SByteValue)
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.Max
                                                                                        If StatCounter(ArrayIndex) = 0 Then
                                                                                            StatDoubleValue(ArrayIndex) = CDbl(SByteValue)
                                                                                        Else
                                                                                            If StatDoubleValue(ArrayIndex) < CDbl(SByteValue) Then
                                                                                                StatDoubleValue(ArrayIndex) = CDbl(SByteValue)
                                                                                            End If
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.Min
                                                                                        If StatCounter(ArrayIndex) = 0 Then
                                                                                            StatDoubleValue(ArrayIndex) = CDbl(SByteValue)
                                                                                        Else
                                                                                            If StatDoubleValue(ArrayIndex) > CDbl(SByteValue) Then
                                                                                                StatDoubleValue(ArrayIndex) = CDbl(SByteValue)
                                                                                            End If
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes.LastSample
                                                                                        StatDoubleValue(ArrayIndex) = CDbl(SByteValue)
                                                                                End Select
                                                                            End If
                                                                    End Select

                                                                    ' Only values that converted and were not skipped
                                                                    ' count toward the interval and refresh the
                                                                    ' staleness time; full-history mode keeps no
                                                                    ' statistics.
                                                                    If (Not m_ReturnFullHistory) And (Not DoneEvaluatingData) Then
                                                                        StatCounter(ArrayIndex) += 1
                                                                        StatLastFieldDateTime(ArrayIndex) = CurrentRowTime
                                                                    End If
                                                                End If
                                                            End If
                                                        Catch ex As Exception
                                                            ' The field is skipped for this line only; the
                                                            ' remaining fields are still read.
                                                            DoneEvaluatingData = True
                                                        End Try
                                                    End If
                                                Next
                                            End If

                                            ' After each data line, the result is recomputed for
                                            ' every field that has taken values in the current
                                            ' interval, so TimeValue reflects the interval so far.
                                            If Not m_ReturnFullHistory Then
                                                For ArrayIndex = 0 To m_NumberOfFields - 1
                                                    If StatCounter(ArrayIndex) > 0 Then
                                                        SearchField = m_DBFieldNamesArray(ArrayIndex)
                                                        Select Case m_DBFieldTypesArray(ArrayIndex)
                                                            Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                                                Select Case m_TypeOfStatProcess(ArrayIndex)
                                                                    Case TypeOfStatProcessTypes.Avg
                                                                        ' Boolean Avg is the fraction of true values; 2 true
                                                                        ' out of 3 counted samples gives 2 / 3. Unlike the
                                                                        ' numeric Avg below, it is divided even while
                                                                        ' DoStatsOnLastValue is False.
                                                                        TimeValue(ArrayIndex) = StatDoubleValue(ArrayIndex) / StatCounter(ArrayIndex)
                                                                    Case Else
                                                                        ' Max, Min and LastSample map a positive accumulator
                                                                        ' to 1 and anything else, including the -1 Min
                                                                        ' marker, to 0.
                                                                        If StatDoubleValue(ArrayIndex) > 0.0 Then
                                                                            TimeValue(ArrayIndex) = 1
                                                                        Else
                                                                            TimeValue(ArrayIndex) = 0
                                                                        End If
                                                                End Select
                                                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData, ClassOASProperties.DataTypeDBTypes.IntegerData, ClassOASProperties.DataTypeDBTypes.SingleFloatData, _
                                                            ClassOASProperties.DataTypeDBTypes.LongInteger, ClassOASProperties.DataTypeDBTypes.ShortInteger, ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                                Select Case m_TypeOfStatProcess(ArrayIndex)
                                                                    Case TypeOfStatProcessTypes.Avg
                                                                        ' Values 4 and 6 with the flag True give 10 / 2 = 5.
                                                                        ' With the flag False the accumulator holds only the
                                                                        ' latest value, which is reported as is.
                                                                        If DoStatsOnLastValue Then
                                                                            TimeValue(ArrayIndex) = StatDoubleValue(ArrayIndex) / StatCounter(ArrayIndex)
                                                                        Else
                                                                            TimeValue(ArrayIndex) = StatDoubleValue(ArrayIndex)
                                                                        End If
                                                                    Case TypeOfStatProcessTypes.Max
                                                                        TimeValue(ArrayIndex) = StatDoubleValue(ArrayIndex)
                                                                    Case TypeOfStatProcessTypes.Min
                                                                        TimeValue(ArrayIndex) = StatDoubleValue(ArrayIndex)
                                                                    Case TypeOfStatProcessTypes.LastSample
                                                                        TimeValue(ArrayIndex) = StatDoubleValue(ArrayIndex)
                                                                End Select
                                                        End Select
                                                    Else
                                                        ' A field with no values in this interval keeps its
                                                        ' previous result unless it has gone stale, using
                                                        ' the same test as the interval-closing loop.
                                                        If Not m_EventData Then
                                                            If CurrentStartDateTime > StatLastFieldDateTime(ArrayIndex).AddTicks(m_ExpectedSampleRate * 10000000.0) Then
                                                                TimeValue(ArrayIndex) = 0
                                                            End If
                                                        End If
                                                    End If
                                                Next

                                                ' The current result row is overwritten after each
                                                ' line inside the current interval, so it ends up
                                                ' with the statistic of all values seen before the
                                                ' interval closes. Lines earlier than the start time
                                                ' are not written. Their values still feed the first
                                                ' interval's statistics, because counters are only
                                                ' cleared when an interval closes.
                                                If (CurrentRowTime >= CurrentStartDateTime) And (CurrentRowTime < NextSampleTime) And (NumberOfExtractedRows <= m_ProcessNumberOfSamples) Then
                                                    For ArrayIndex = 0 To m_NumberOfFields - 1
                                                        m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + m_NumberOfFields * NumberOfExtractedRows + ArrayIndex) = TimeValue(ArrayIndex)
                                                    Next
                                                    DoStatsOnLastValue = True
                                                End If

                                            Else
                                                ' In full-history mode the row index advances once
                                                ' per accepted data line, after its time and values
                                                ' have been filed at the old index.
                                                NumberOfExtractedRows += 1
                                            End If

                                        End If

                                    Loop

                                Catch ex As Exception
                                    ' An unexpected error while reading ends reading of this file;
                                    ' the remaining files are still tried.
                                    CheckStatsFields = False
                                End Try

                            End If

                            ' Closed in its own handler so a failure during reading still releases
                            ' the file before the next one is opened.
                            Try
                                If Not CurrentRowFileStream Is Nothing Then
                                    CurrentRowFileStream.Close()
                                End If
                            Catch ex As Exception

                            End Try

                        End If

                    Next

                    ' After all files, sampled mode fills intervals from the current one through
                    ' m_EndDateTime with the held values. Stale non-event values are zeroed after
                    ' each write, and the same m_ProcessNumberOfSamples cap applies. With no rows
                    ' read, a start of 0 s, end of 30 s and rate of 10 s give four rows, for 0,
                    ' 10, 20 and 30 s.
                    If Not m_ReturnFullHistory Then
                        Do While (CurrentStartDateTime <= m_EndDateTime) And (NumberOfExtractedRows <= m_ProcessNumberOfSamples)
                            For ArrayIndex = 0 To m_NumberOfFields - 1
                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + m_NumberOfFields * NumberOfExtractedRows + ArrayIndex) = TimeValue(ArrayIndex)
                                If Not m_EventData Then
                                    If CurrentStartDateTime > StatLastFieldDateTime(ArrayIndex).AddTicks(m_ExpectedSampleRate * 10000000.0) Then
                                        TimeValue(ArrayIndex) = 0
                                    End If
                                End If
                            Next
                            CurrentStartDateTime = CurrentStartDateTime.AddTicks(m_ProcessSampleRate * 10000000.0)
                            NumberOfExtractedRows = NumberOfExtractedRows + 1
                        Loop
                    End If


                    ' The row count is stored here and again after the inner handler, so
                    ' m_ResultData(3) holds the rows written so far even when an exception cuts
                    ' processing short.
                    m_ResultData(3) = NumberOfExtractedRows

                Catch ex As Exception

                End Try

                m_ResultData(3) = NumberOfExtractedRows

            Catch ex As Exception

                ' Errors outside the per-file handlers are logged. The routine then still trims
                ' the buffer and sets m_DataReady, so callers receive whatever was filed before
                ' the failure.
                If OASLogs.m_LogTransactionsReadDB Then
                    OASLogs.LogCustomString("ReadDB" & m_Name, "ReadFromCSVFiles: Exception: " & ex.Message)
                End If
                If OASLogs.m_LogErrors Then
                    OASLogs.LogError("ClassReadDB: ReadFromCSVFiles: Exception: " & ex.Message)
                End If
            End Try
            If m_ReturnFullHistory Then

                ' Shrinks the full-history buffer to exactly NumberOfExtractedRows rows plus the
                ' same F spare slots used while growing; with no rows it keeps the base area plus
                ' F slots.
                ReDim Preserve m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * NumberOfExtractedRows + m_NumberOfFields)

            End If
            ' Set only after the result array has its final size, marking m_ResultData as ready to
            ' read.
            m_DataReady = True

        Catch ex As Exception

            ' Failures that reach this handler skip the line above, so m_DataReady is left as it
            ' was.
            If OASLogs.m_LogTransactionsReadDB Then
                OASLogs.LogCustomString("ReadDB" & m_Name, "ReadFromCSVFiles: Main Exception: " & ex.Message)
            End If

            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassReadDB: ReadFromCSVFiles: Main Exception: " & ex.Message)
            End If
        End Try

    End Sub
End Class
