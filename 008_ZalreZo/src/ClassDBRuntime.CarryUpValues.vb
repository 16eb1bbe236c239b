Imports System.Collections.Concurrent

Partial Public Class ClassDBRuntime

    ''' <summary>
    ''' Each flag records that its numbered process step failed. It is set in that step's exception
    ''' handler and cleared on the next success, which logs one OK message, so recovery is logged
    ''' once per failure.
    ''' </summary>

    ''' <summary>
    ''' Seconds, as the conversions to ticks and milliseconds below show.
    ''' </summary>



    ''' <summary>
    ''' Drains the write queue into the array after the header rows, fills the header, sends, and
    ''' resets the row count. Exceptions are logged, not rethrown.
    ''' </summary>
    Private Sub PutQueueIntoWriteArrayAndSend(ByVal CurrentTime As DateTime, ByVal SendData As Boolean)

        Try
            '   REDEFINE ARRAY  - INCLUDE SPACE FOR EMPTY AND HEADER ROWS

            ReDim m_DataToWriteArray(m_NumberOfWriteHeaderRows + m_DataToWriteQueue.Count)
            '   PUT QUEUE INTO ARRAY

            m_DataToWriteQueue.CopyTo(m_DataToWriteArray, m_NumberOfWriteHeaderRows)
            '   CREATE NEW QUEUE

            m_DataToWriteQueue = New ConcurrentQueue(Of Object)
            '   LAY DOWN MATCHING INDEX AND CLEAR OUT CONTINUOUS VALUES

            m_DataToWriteArray((0)) = 1 'No Continuous Values
            ' Slots 0 to 4 are header fields written after the copy. Queued data starts at
            ' m_NumberOfWriteHeaderRows, so that count must cover these five slots.
            m_DataToWriteArray((1)) = m_MatchingIndex
            m_DataToWriteArray((2)) = 1 'No Continuous Values - but this row must be here when doing a read
            ' Slot 3 holds the number of data rows. Example: 4 queued records with 2 rows per
            ' event give 8.
            m_DataToWriteArray((3)) = m_DataToWriteRowCount * m_NumberOfEventDrivenRowsPerEvent
            m_DataToWriteArray((4)) = m_NumberOfEventDrivenColumnsPerEvent
            '   SEND DATA

            SendLogData(CurrentTime, m_NumberOfEventDrivenRowsPerEvent, m_NumberOfEventDrivenColumnsPerEvent, m_LoggingType, True, False, SendData)
            ' The count is reset only after SendLogData returns; if it throws, the count stays.
            m_DataToWriteRowCount = 0

            If m_SystemErrorProcess11 Then
                m_SystemErrorProcess11 = False
                OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 011", 11, "ClassDBRuntime: PutQueueIntoWriteArrayAndSend: Main OK", False, False, "")
            End If

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 011", 11, "ClassDBRuntime: PutQueueIntoWriteArrayAndSend: Main Exception: " + ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            m_SystemErrorProcess11 = True
        End Try

    End Sub

    ''' <summary>
    ''' Resynchronises m_LastDateTime when the sample time is far from it. Once a logging interval
    ''' has passed, it adds one event of last values per missed interval and updates slot 3 and the
    ''' update queue. Each stage logs its own failure, and only the due time step and the fallback
    ''' gap step end the call early.
    ''' </summary>
    Private Sub CarryUpValues(ByVal TimeStamp As Date)

        Dim ColumnIndex As Integer
        Dim RowIndex As Integer
        Dim RowData As Object()
        Dim CurrentDate As DateTime
        Dim TimeGap As TimeSpan
        Dim WatchdogMinutes As Integer
        Dim FlagDateFutureOrPast As Boolean
        Dim CatchExceptionFlag As Boolean

        Try

            FlagDateFutureOrPast = False
            CatchExceptionFlag = False

            Try
                ' The watchdog window is three logging intervals in minutes, never less than 5.
                ' Example: a 60 second rate gives 3, which is raised to 5, and a 600 second rate
                ' gives 30. CInt rounds half to even.
                WatchdogMinutes = CInt(m_LoggingRate * 3 / 60)
                If WatchdogMinutes < 5 Then
                    ' The step value is written to a shared field, so the last one set shows how
                    ' far processing got.
                    OASDataLog.m_LastProcessDataChangeValuesStep = 1800
                    WatchdogMinutes = 5
                End If

                If m_SystemErrorProcess12 Then
                    m_SystemErrorProcess12 = False
                    OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 012", 12, "ClassDBRuntime: CarryUpValues: The minutes being set for the watchdog was OK", False, False, "")
                End If

            Catch ex As Exception
                OASDataLog.m_LastProcessDataChangeValuesStep = 1801
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 012", 12, "ClassDBRuntime: CarryUpValues: The minutes being set for the watchdog has failed: " + ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                m_SystemErrorProcess12 = True
                CatchExceptionFlag = True
            End Try

            'See if we are way off into the future or past because of incorrect times from the device - if this happens - take the next time stamp and try to make it 
            'a whole number when compared to the m_LoggingRate of the log

            Try
                OASDataLog.m_LastProcessDataChangeValuesStep = 1802
                'Get the time gap
                TimeGap = m_LastDateTime.Subtract(TimeStamp)
                If m_SystemErrorProcess13 Then
                    m_SystemErrorProcess13 = False
                    OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 013", 13, "ClassDBRuntime: CarryUpValues: m_LastDateTime is within range", False, False, "")
                End If

            Catch ex As Exception
                OASDataLog.m_LastProcessDataChangeValuesStep = 1803
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 013", 13, "ClassDBRuntime: CarryUpValues: m_LastDateTime is way off of now: " + ex.Message + " m_LastDateTime : " + m_LastDateTime.ToString + " TimeStamp : " + TimeStamp.ToString, False, False, "", New System.Diagnostics.StackFrame(0, True))
                m_SystemErrorProcess13 = True
                FlagDateFutureOrPast = True
            End Try

            ' If the watchdog window could not be set, the rebase check is skipped entirely.
            If Not CatchExceptionFlag Then
                OASDataLog.m_LastProcessDataChangeValuesStep = 1804
                ' Rebase when the last logged time is more than the window ahead of or behind the
                ' sample, or when the gap could not be computed. This keeps a bad device time from
                ' producing a long run of filled intervals.
                If TimeGap.TotalMinutes > WatchdogMinutes Or TimeGap.TotalMinutes < -WatchdogMinutes Or FlagDateFutureOrPast Then
                    OASDataLog.m_LastProcessDataChangeValuesStep = 1805
                    'IF THIS IS THE CASE THEN SET m_LastDateTime TO THE NEXT WHOLE VALUE OF THE m_LoggingRateOfThisLog

                    Try
                        ' The rate is passed in milliseconds.
                        m_LastDateTime = GetBaseDate(TimeStamp, (m_LoggingRate * 1000))
                        OASDataLog.m_LastProcessDataChangeValuesStep = 1806

                        If OASLogs.m_LogTransactionsDataLog Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                OASLogs.LogCustomString(m_Name, "ClassDBRuntime: CarryUpValues: Getting Base Date with Timestamp: TimeStamp: " + TimeStamp.ToString("MM/dd/yyyy HH:mm:ss.fff") + " m_LastDateTime: " + m_LastDateTime.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                            End If
                        End If

                        OASDataLog.m_LastProcessDataChangeValuesStep = 1807

                        'See if there are any values to carry up and write at the desired time
                        If m_NumberOfContinuousValues > 0 Then
                            ' Makes room for two events of rows after the header. Example: 5
                            ' header rows, 3 columns and 2 rows give 5 + 2 * 4 * 2 = 21 slots.
                            ' Preserve keeps the header.
                            OASDataLog.m_LastProcessDataChangeValuesStep = 1808

                            'Carry up the last values
                            ReDim Preserve m_DataToWriteArray(m_NumberOfWriteHeaderRows + (2 * (1 + m_NumberOfEventDrivenColumnsPerEvent) * m_NumberOfEventDrivenRowsPerEvent) - 1)
                            OASDataLog.m_LastProcessDataChangeValuesStep = 1809

                            If Not LastValuesArray Is Nothing Then

                                OASDataLog.m_LastProcessDataChangeValuesStep = 1810

                                CurrentDate = m_LastDateTime
                                Try
                                    ' In the carried-up layout, row r starts at
                                    ' m_NumberOfWriteHeaderRows + r * (1 + columns) with its
                                    ' timestamp, followed by the column values. Example: 5 header
                                    ' rows and 3 columns put row 0 at 5 to 8 and row 1 at 9 to 12.
                                    For RowIndex = 0 To m_NumberOfEventDrivenRowsPerEvent - 1
                                        'Note the check for length is being done in the ClassDataToSend when a sample is being collected - the associative array should have a column for each tag in the field
                                        RowData = CType(LastValuesArray(RowIndex), Object())
                                        For ColumnIndex = 0 To m_NumberOfEventDrivenColumnsPerEvent - 1
                                            m_DataToWriteArray(m_NumberOfWriteHeaderRows + 1 + (RowIndex * (1 + m_NumberOfEventDrivenColumnsPerEvent)) + ColumnIndex) = RowData(ColumnIndex)
                                        Next

                                        'Add timestamp at beginning of row - if m_IncrementTimeWhenMultipleTagsPerField is not zero - then
                                        'Add sufficient time to create a small gap for the beginning of the next event driven row - can be used for a time series chart in Excel

                                        m_DataToWriteArray(m_NumberOfWriteHeaderRows + (RowIndex * (1 + m_NumberOfEventDrivenColumnsPerEvent))) = CurrentDate
                                        CurrentDate = CurrentDate.AddSeconds(m_IncrementTimeWhenMultipleTagsPerField)
                                    Next
                                Catch ex As Exception
                                    ' A failure while filling rows is swallowed, and the rows
                                    ' filled so far stay.
                                    OASDataLog.m_LastProcessDataChangeValuesStep = 1811
                                End Try
                            End If

                            OASDataLog.m_LastProcessDataChangeValuesStep = 1812
                            ' Exactly one event is now in the array, so the gap fill below appends
                            ' after it. This is set even if the row fill above failed.
                            m_NumberOfContinuousValues = 1

                            If m_UpdateWithQueryString And Not m_StoredProcedureLogging Then
                                OASDataLog.m_LastProcessDataChangeValuesStep = 1813
                                m_AtLeaseOneRecordContainsUpdate = True
                            End If

                            If m_UseUpdateQueue Then
                                OASDataLog.m_LastProcessDataChangeValuesStep = 1814
                                ' The lock makes the count check and the enqueues one step for
                                ' other code that locks this queue. Entries are added until there
                                ' is one per data row, and none are removed here.
                                SyncLock m_UpdateQueue
                                    Do While m_UpdateQueue.Count < m_NumberOfContinuousValues * m_NumberOfEventDrivenRowsPerEvent
                                        ' The first argument is true only for query string updates
                                        ' without stored procedure logging.
                                        m_UpdateQueue.Enqueue(New ClassUpdateQuery(m_UpdateWithQueryString And Not m_StoredProcedureLogging, m_InsertIfQueryRecordsDoNotExist, m_QueryStringToUse))
                                    Loop
                                End SyncLock
                            End If

                            OASDataLog.m_LastProcessDataChangeValuesStep = 1815
                            ' One event is now reported.
                            m_DataToWriteArray((3)) = m_NumberOfEventDrivenRowsPerEvent
                        End If

                        If m_SystemErrorProcess14 Then
                            m_SystemErrorProcess14 = False
                            OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 014", 14, "ClassDBRuntime: CarryUpValues: OK 1", False, False, "")
                        End If

                    Catch ex As Exception
                        OASDataLog.m_LastProcessDataChangeValuesStep = 1816
                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 014", 14, "ClassDBRuntime: CarryUpValues: Exception 1: " + ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                        m_SystemErrorProcess14 = True

                        If OASLogs.m_LogTransactionsDataLog Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                OASLogs.LogCustomString(m_Name, "ClassDBRuntime: CarryUpValues: Exception 1: " + ex.Message)
                            End If
                        End If

                        ' The base is reset even after a failure, so the due time check below
                        ' starts from the sample time.
                        m_LastDateTime = GetBaseDate(TimeStamp, (m_LoggingRate * 1000))
                        If OASLogs.m_LogTransactionsDataLog Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                OASLogs.LogCustomString(m_Name, "ClassDBRuntime: CarryUpValues: Getting Base Date with Timestamp - caused by exception: TimeStamp: " + TimeStamp.ToString("MM/dd/yyyy HH:mm:ss.fff") + " m_LastDateTime: " + m_LastDateTime.ToString("MM/dd/yyyy HH:mm:ss.fff") + " Exception: " + ex.Message)
                            End If
                        End If
                    End Try
                End If
            End If

            Dim m_LastDateTimePlusLoggingRate As Date
            Dim FinalTimestamp As Date

            OASDataLog.m_LastProcessDataChangeValuesStep = 1817
            Try
                ' The logging rate is in seconds, and 10,000,000 ticks make a second. Example: a
                ' 60 second rate adds 600,000,000 ticks. If this fails, nothing is carried or
                ' logged for this sample.
                m_LastDateTimePlusLoggingRate = m_LastDateTime.AddTicks(CLng(m_LoggingRate * 10000000))
                FinalTimestamp = TimeStamp

                If m_SystemErrorProcess15 Then
                    m_SystemErrorProcess15 = False
                    OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 015", 15, "ClassDBRuntime: CarryUpValues: OK 2", False, False, "")
                End If
            Catch ex As Exception
                OASDataLog.m_LastProcessDataChangeValuesStep = 1818
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 015", 15, "ClassDBRuntime: CarryUpValues: Exception 2: " + ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                m_SystemErrorProcess15 = True
                Exit Sub
            End Try

            'See if we should be logging this time stamp
            If TimeStamp >= m_LastDateTimePlusLoggingRate Then
                OASDataLog.m_LastProcessDataChangeValuesStep = 1819
                'Do this to make sure there are no gaps in the logging messages produced if there is a temporary time shift
                If m_NumberOfContinuousValues < 1 Then
                    OASDataLog.m_LastProcessDataChangeValuesStep = 1820
                    Try
                        'Carry up the last values
                        ReDim Preserve m_DataToWriteArray(m_NumberOfWriteHeaderRows + ((1 + m_NumberOfEventDrivenColumnsPerEvent) * m_NumberOfEventDrivenRowsPerEvent) - 1)
                        OASDataLog.m_LastProcessDataChangeValuesStep = 1821

                        If Not LastValuesArray Is Nothing Then
                            OASDataLog.m_LastProcessDataChangeValuesStep = 1822

                            ' The seeded event is stamped with the base time of the sample.
                            CurrentDate = GetBaseDate(TimeStamp, (m_LoggingRate * 1000))

                            OASDataLog.m_LastProcessDataChangeValuesStep = 1823
                            Try
                                For RowIndex = 0 To m_NumberOfEventDrivenRowsPerEvent - 1
                                    'Note the check for length is being done in the ClassDataToSend when a sample is being collected - the associative array should have a column for each tag in the field
                                    RowData = CType(LastValuesArray(RowIndex), Object())
                                    For ColumnIndex = 0 To m_NumberOfEventDrivenColumnsPerEvent - 1
                                        m_DataToWriteArray(m_NumberOfWriteHeaderRows + 1 + (RowIndex * (1 + m_NumberOfEventDrivenColumnsPerEvent)) + ColumnIndex) = RowData(ColumnIndex)
                                    Next

                                    'Add timestamp at beginning of row - if m_IncrementTimeWhenMultipleTagsPerField is not zero - then
                                    'Add sufficient time to create a small gap for the beginning of the next event driven row - can be used for a time series chart in Excel

                                    m_DataToWriteArray(m_NumberOfWriteHeaderRows + (RowIndex * (1 + m_NumberOfEventDrivenColumnsPerEvent))) = CurrentDate
                                    CurrentDate = CurrentDate.AddSeconds(m_IncrementTimeWhenMultipleTagsPerField)
                                Next
                            Catch ex As Exception
                            End Try
                        End If

                        OASDataLog.m_LastProcessDataChangeValuesStep = 1824
                        ' A count of 0 with slot 3 at 0 leaves the seeded event unreported. The
                        ' gap fill below starts at row 0, restamps it and counts it.
                        m_NumberOfContinuousValues = 0
                        m_DataToWriteArray((3)) = 0 'There are no more event values because we cannot handle events without more measurements - no sense in logging this data

                        If m_SystemErrorProcess16 Then
                            m_SystemErrorProcess16 = False
                            OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 016", 16, "ClassDBRuntime: CarryUpValues: OK 3", False, False, "")
                        End If

                    Catch ex As Exception
                        OASDataLog.m_LastProcessDataChangeValuesStep = 1825
                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 016", 16, "ClassDBRuntime: CarryUpValues: Exception 3: " + ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                        m_SystemErrorProcess16 = True
                    End Try
                End If

                OASDataLog.m_LastProcessDataChangeValuesStep = 1826

                'We can carry up the last values and log them
                Dim m_NewBaseDate As Date
                'We have to see if we missed logging more than one well rounded time stamps (time interval based such as every minute for example)
                m_NewBaseDate = m_LastDateTime
                Dim m_TimeGapDifference As TimeSpan


                '   FILL IN EVERY MISSING RECORD BETWEEN NOW AND LAST

                Dim IntervalsGap As Integer

                Try
                    OASDataLog.m_LastProcessDataChangeValuesStep = 1827
                    m_TimeGapDifference = FinalTimestamp.Subtract(m_LastDateTime)
                    ' Counts whole intervals elapsed by integer division of ticks, so a partial
                    ' interval is dropped. Example: a 60 second rate and a 150 second gap give
                    ' 1,500,000,000 \ 600,000,000 = 2.
                    IntervalsGap = CInt(m_TimeGapDifference.Ticks \ CLng(m_LoggingRate * 10000000))
                    If m_SystemErrorProcess17 Then
                        m_SystemErrorProcess17 = False
                        OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 017", 17, "ClassDBRuntime: CarryUpValues: OK 4", False, False, "")
                    End If

                Catch ex As Exception
                    OASDataLog.m_LastProcessDataChangeValuesStep = 1828
                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 017", 17, "ClassDBRuntime: CarryUpValues: Exception 4: " + ex.Message + " finalTimeStamp: " + FinalTimestamp.ToString() + " m_LastDateTime: " + m_LastDateTime.ToString() + " m_LoggingRate: " + m_LoggingRate.ToString(), False, False, "", New System.Diagnostics.StackFrame(0, True))
                    m_SystemErrorProcess17 = True

                    ' Fallback: rebase on the sample time and count again. If that fails too, this
                    ' sample adds nothing.
                    Try
                        'This takes care of a potential race condition - if some epoch code is executed after the code that checks for the TimeStamp
                        'Just as the time hits an whole increment
                        m_LastDateTime = GetBaseDate(FinalTimestamp, (m_LoggingRate * 1000))
                        m_TimeGapDifference = FinalTimestamp.Subtract(m_LastDateTime)
                        IntervalsGap = CInt(m_TimeGapDifference.Ticks \ CLng(m_LoggingRate * 10000000))
                    Catch exx As Exception
                        Exit Sub
                    End Try

                End Try

                'See if we missed any logging intervals
                OASDataLog.m_LastProcessDataChangeValuesStep = 1829

                If IntervalsGap > 0 Then
                    OASDataLog.m_LastProcessDataChangeValuesStep = 1830
                    'Holds the base date value of the last logged record and will be the reference recv_timestamp when the carried up variables are logged

                    Dim LastDateTimeTemp As Date

                    Try
                        LastDateTimeTemp = m_NewBaseDate
                        m_NewBaseDate = m_NewBaseDate.AddTicks(CLng(m_LoggingRate * 10000000.0R * IntervalsGap))
                        OASDataLog.m_LastProcessDataChangeValuesStep = 1831

                        ' The array must hold the header plus (IntervalsGap +
                        ' m_NumberOfContinuousValues + 1) events, each row being one timestamp
                        ' followed by the columns. The extra event is room for the last copy
                        ' below, which writes one event ahead. Example: 5 header rows, a gap of 2,
                        ' 1 value, 2 rows and 3 columns give 5 + 4 * 2 * 4 = 37 slots. The array
                        ' only ever grows here.
                        If m_DataToWriteArray.GetLength(0) < (m_NumberOfWriteHeaderRows + ((IntervalsGap + m_NumberOfContinuousValues + 1) * m_NumberOfEventDrivenRowsPerEvent * (1 + m_NumberOfEventDrivenColumnsPerEvent))) Then
                            OASDataLog.m_LastProcessDataChangeValuesStep = 1832
                            ReDim Preserve m_DataToWriteArray(m_NumberOfWriteHeaderRows + ((IntervalsGap + m_NumberOfContinuousValues + 1) * m_NumberOfEventDrivenRowsPerEvent * (1 + m_NumberOfEventDrivenColumnsPerEvent)) - 1)
                        End If

                        Dim FirstRow As Integer
                        Dim LastRow As Integer
                        OASDataLog.m_LastProcessDataChangeValuesStep = 1833
                        For iCounter As Integer = 0 To IntervalsGap - 1 Step 1
                            ' The time is advanced before use, so the first filled interval is one
                            ' logging rate after the last logged one.
                            LastDateTimeTemp = LastDateTimeTemp.AddTicks(CLng(m_LoggingRate * 10000000.0R))

                            CurrentDate = LastDateTimeTemp
                            ' FirstRow is the first row of the next uncounted event, and LastRow
                            ' is the same row one event later.
                            FirstRow = m_NumberOfContinuousValues * m_NumberOfEventDrivenRowsPerEvent
                            LastRow = FirstRow + m_NumberOfEventDrivenRowsPerEvent
                            OASDataLog.m_LastProcessDataChangeValuesStep = 1834

                            For RowIndex = 0 To m_NumberOfEventDrivenRowsPerEvent - 1 Step 1
                                For ColumnIndex = 0 To m_NumberOfEventDrivenColumnsPerEvent - 1 Step 1
                                    ' Each pass copies the values of the row at FirstRow into the
                                    ' same row one event later, then stamps the row at FirstRow.
                                    ' After the last interval, the final event holds values but no
                                    ' timestamp and lies past the row count written to slot 3.
                                    m_DataToWriteArray(m_NumberOfWriteHeaderRows + (LastRow * (m_NumberOfEventDrivenColumnsPerEvent + 1)) + 1 + ColumnIndex) = m_DataToWriteArray(m_NumberOfWriteHeaderRows + (FirstRow * (m_NumberOfEventDrivenColumnsPerEvent + 1)) + 1 + ColumnIndex)
                                Next

                                'Add timestamp at beginning of row - if m_IncrementTimeWhenMultipleTagsPerField is not zero - then
                                'Add sufficient time to create a small gap for the beginning of the next event driven row - can be used for a time series chart in Excel
                                m_DataToWriteArray(m_NumberOfWriteHeaderRows + (FirstRow * (m_NumberOfEventDrivenColumnsPerEvent + 1))) = CurrentDate
                                ' Rows within an event are spaced by
                                ' m_IncrementTimeWhenMultipleTagsPerField seconds; zero gives
                                ' every row the interval's time.
                                CurrentDate = CurrentDate.AddSeconds(m_IncrementTimeWhenMultipleTagsPerField)

                                FirstRow += 1 '   Increment to next row in data
                                LastRow = FirstRow + m_NumberOfEventDrivenRowsPerEvent '   Increment to next row to place on queue
                            Next

                            m_NumberOfContinuousValues += 1
                            OASDataLog.m_LastProcessDataChangeValuesStep = 1835
                        Next

                        If m_SystemErrorProcess18 Then
                            m_SystemErrorProcess18 = False
                            OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 018", 18, "ClassDBRuntime: CarryUpValues: OK 5", False, False, "")
                        End If

                    Catch ex As Exception
                        OASDataLog.m_LastProcessDataChangeValuesStep = 1836
                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 018", 18, "ClassDBRuntime: CarryUpValues: Exception 5: " + ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                        m_SystemErrorProcess18 = True
                    End Try

                    ' This is set whenever intervals were due, even if the fill above failed.
                    If m_UpdateWithQueryString And Not m_StoredProcedureLogging Then
                        OASDataLog.m_LastProcessDataChangeValuesStep = 1837
                        m_AtLeaseOneRecordContainsUpdate = True
                    End If

                    If m_UseUpdateQueue Then
                        OASDataLog.m_LastProcessDataChangeValuesStep = 1838
                        SyncLock m_UpdateQueue
                            Do While m_UpdateQueue.Count < m_NumberOfContinuousValues * m_NumberOfEventDrivenRowsPerEvent
                                m_UpdateQueue.Enqueue(New ClassUpdateQuery(m_UpdateWithQueryString And Not m_StoredProcedureLogging, m_InsertIfQueryRecordsDoNotExist, m_QueryStringToUse))
                            Loop
                        End SyncLock
                    End If

                    OASDataLog.m_LastProcessDataChangeValuesStep = 1839
                    ' Header slot 3 is the number of data rows. Example: 3 events of 2 rows give
                    ' 6.
                    m_DataToWriteArray((3)) = m_NumberOfContinuousValues * m_NumberOfEventDrivenRowsPerEvent
                    ' The last filled interval becomes the new base, so the next sample is due one
                    ' logging rate after it.
                    m_LastDateTime = LastDateTimeTemp

                End If
            End If

            If m_SystemErrorProcess19 Then
                m_SystemErrorProcess19 = False
                OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 019", 19, "ClassDBRuntime: CarryUpValues: Main OK", False, False, "")
            End If

        Catch ex As Exception
            OASDataLog.m_LastProcessDataChangeValuesStep = 1840
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 019", 19, "ClassDBRuntime: CarryUpValues: Main Exception: " + ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            m_SystemErrorProcess19 = True
        End Try

    End Sub

End Class
