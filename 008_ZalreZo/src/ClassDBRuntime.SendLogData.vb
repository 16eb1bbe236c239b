' Turns the batch of logged values buffered in m_DataToWriteArray into one outgoing object array,
' then hands it to the database writer queue, a CSV file, or both. Narrow logging types are
' reshaped into time, alias and value triples. Other types are copied as they are, and event,
' daily and row-change types then get their row timestamps rewritten. Snapshot logging holds rows
' in m_SnapshotQueue and emits them only when asked. After the license check the batch is sent,
' the confirmation and error tags are written, and the shared buffer is reset, while
' FENREVELDataLog.m_LastSendLogDataStep records progress.
Imports BrateRa
Imports System.Text
Imports System.Collections.Concurrent

Partial Public Class ClassDBRuntime

#Region "Send Log Data Routine"
    ''' <summary>
    ''' The m_LoggingType field decides how dbarray is laid out. The LogDataLoggingType argument
    ''' decides which CSV writer call is made and how the buffer is reset after sending. A
    ''' localNumberOfTagsPerField or localNumberOfDBFields of 0 means the value is derived from
    ''' m_DBFieldsArray. SendData gates the actual send, and LogSnapShotData makes queued snapshot
    ''' rows be emitted. Any exception that escapes the inner handlers is logged as Process - 020
    ''' and is not rethrown.
    ''' </summary>
    Private Sub SendLogData(ByVal TimeStamp As Date, ByVal localNumberOfTagsPerField As Integer, ByVal localNumberOfDBFields As Integer, ByVal LogDataLoggingType As LoggingTypeTypes, ByVal ImmediateWrite As Boolean, ByVal LogSnapShotData As Boolean, ByVal SendData As Boolean) 'ClassDBRuntime
        Try
            ' Progress marker kept in a shared field. Each later stage overwrites it, so after a
            ' failure or stall it holds the number of the last stage reached. The outer handler
            ' sets it to 35.
            FENREVELDataLog.m_LastSendLogDataStep = 1
            'The narrow format data log sends data in the following form:
            '       Length of array is RowsPerEvent * NumberOfValuesPerRow +1
            '       Position 0 = 1 (Not Magic Numbers)
            '       Position 1 = Matching Index which contains the system ID*Modulus+Requestor Type
            '       Position 2 = 1
            '       Position 3 = Number of events logged
            '       Position 4 = Number of values per event
            '       Then there is a set of 3 values for each row of data
            '       Position 5,8,11,14...(5+2+(3*EventNumber)):      Value of the data
            '       Position 6,9,12,15,18..(5+2+(3*EventNumber)):    Tag Alias if used
            '       Position 7,10,13,16,19....(5+2+(3*EventNumber)): Date and Time

            '       While the other log formats send data in the following format:
            '       Position 0 = Number of event triggers, or rows of data for For each Row, we have data for Analogs then Digitals (Only for Event Driven Data Logging)
            '       Position 1 = Matching Index
            '       Position 2 = Number of fields or data result records
            '       Position 3 = Number of event driven rows per event
            '       Position 4 = Number of event driven columns per event
            '       Position 5 = Index of first row of data, or Date and Time if there is only one row of data.
            '       Position 6(5+1) = Number of values taken or the value of the first field
            '       Position 7(5+2) = Date and time foe event trigger / Value of second line (5+(2*TotalNumberOfTagsPerRow)
            '       Positoin 8(5+3) = number of values taken or value of the second value on first data  (5+(3*TotalNumberOfTagsPerRow)
            '       Position 5+(n), 5+(n+1), 5+(4), 5+(n+i).... = next date / time and next value

            If m_DataToWriteArray.GetLength(0) < 1 Then
                ' An empty buffer ends the call before any marker, tag or snapshot queue is
                ' touched. A buffer that is Nothing throws at GetLength instead, and the outer
                ' handler reports it.
                Exit Sub
            End If

            FENREVELDataLog.m_LastSendLogDataStep = 2
            Dim localDateAndTimeOfLog As Date
            Dim localFieldIndex As Integer
            ' Collects the narrow-format trace text so that it is written with a single
            ' LogCustomString call rather than one call per value.
            Dim sbdbarray As New StringBuilder
            'Initialize dbarray which is fully allocated to hold all the data to write
            Dim dbarray(m_DataToWriteArray.GetLength(0) - 1) As Object

            ' In the source buffer each event is a timestamp followed by that event's column
            ' values, so each event takes columns+1 slots starting at index 5.
            If m_LoggingType = LoggingTypeTypes.ContinuousNarrow Or m_LoggingType = LoggingTypeTypes.EventDrivenNarrow Then
                FENREVELDataLog.m_LastSendLogDataStep = 3
                ' Header indexes 3 and 4 of the buffer give the event count and the values per
                ' event. CType throws if they are not numeric, and the outer handler reports that.
                Dim localNumberOfEvents As Integer = CType(m_DataToWriteArray(3), Integer)
                Dim localNumberOfColumnsPerEvent As Integer = CType(m_DataToWriteArray(4), Integer)
                ' The output needs 5 header slots plus three slots for every event and column.
                ' Example: 2 events of 3 columns give an upper bound of 4 + 18 = 22, so 23
                ' elements.
                ReDim dbarray(4 + (localNumberOfEvents * localNumberOfColumnsPerEvent * 3))
                ' Indexes 0 to 2 are passed through unchanged from the source header.
                dbarray(0) = m_DataToWriteArray(0)
                dbarray(1) = m_DataToWriteArray(1)
                dbarray(2) = m_DataToWriteArray(2)
                ' The output header counts triples, not events: 2 events of 3 columns give 6 here.
                ' Index 4 is set to the constant 2 rather than to the source column count.
                dbarray(3) = localNumberOfEvents * localNumberOfColumnsPerEvent
                dbarray(4) = 2

                ' Trace text is built only when transaction logging is on, SendData is set, and
                ' the group filter is empty or equals this log's name. The same three-part test
                ' guards every Append below.
                If FENREVELLogs.m_LogTransactionsDataLog Then
                    If SendData Then
                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                            If m_LoggingType = LoggingTypeTypes.EventDrivenNarrow Then
                                sbdbarray.AppendLine("SendLogData for EventDrivenNarrow:")
                            Else
                                sbdbarray.AppendLine("SendLogData for ContinuousNarrow:")
                            End If
                        End If
                    End If
                End If


                ' With zero events the header is still sent, but no triples are filled and
                ' m_LastTimeOfRecord keeps its previous value.
                If localNumberOfEvents > 0 Then
                    ' The last event's timestamp sits at 5 + (events − 1) × (columns + 1). With 2
                    ' events of 3 columns that is index 9.
                    m_LastTimeOfRecord = CType(m_DataToWriteArray(5 + ((localNumberOfEvents - 1) * (localNumberOfColumnsPerEvent + 1))), Date)
                    ' UTC conversion wins when both options are set. A value of Unspecified kind
                    ' is never converted, and a value already of the target kind is kept as is.
                    If m_ConvertTimestampsToUTC Then
                        If m_LastTimeOfRecord.Kind = DateTimeKind.Local Then
                            m_LastTimeOfRecord = m_LastTimeOfRecord.ToUniversalTime()
                        End If
                    ElseIf m_ConvertTimestampsToLocalTime Then
                        If m_LastTimeOfRecord.Kind = DateTimeKind.Utc Then
                            m_LastTimeOfRecord = m_LastTimeOfRecord.ToLocalTime()
                        End If
                    End If
                    ' Marks that m_LastTimeOfRecord now holds a real record time rather than its
                    ' initial value.
                    m_LastTimeOfRecordSet = True

                    ' Alias names are matched to columns by position, so columns beyond the end of
                    ' the alias list get an empty alias.
                    Dim localNumberOfTagsWithAlias As Integer = m_DataChangeTagsWithAlias.GetLength(0)
                    ' Events form the outer loop and columns the inner one, so triples come out
                    ' grouped by event, then ordered by column.
                    For localEventIndex As Integer = 0 To localNumberOfEvents - 1
                        For localColumnIndex As Integer = 0 To localNumberOfColumnsPerEvent - 1
                            ' The triple for event e and column c starts at 5 + 3c + 3e × columns
                            ' and is ordered time, alias, value. With 3 columns, event 1 column 2
                            ' starts at 5 + 6 + 9 = 20, giving time at 20, alias at 21 and value
                            ' at 22, the last slot allocated. Each event's timestamp is repeated
                            ' in every one of its triples.
                            dbarray(5 + (localColumnIndex * 3) + (localEventIndex * (3 * localNumberOfColumnsPerEvent))) = m_DataToWriteArray(5 + (localEventIndex * (localNumberOfColumnsPerEvent + 1)))
                            localDateAndTimeOfLog = CType(m_DataToWriteArray(5 + (localEventIndex * (localNumberOfColumnsPerEvent + 1))), Date)
                            If FENREVELLogs.m_LogTransactionsDataLog Then
                                If SendData Then
                                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                        sbdbarray.Append(" Date: ")
                                        sbdbarray.AppendLine(localDateAndTimeOfLog.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                                    End If
                                End If
                            End If

                            If localNumberOfTagsWithAlias > localColumnIndex Then
                                dbarray(5 + (localColumnIndex * 3) + (localEventIndex * (3 * localNumberOfColumnsPerEvent)) + 1) = m_DataChangeTagsWithAlias(localColumnIndex).AliasName
                                If FENREVELLogs.m_LogTransactionsDataLog Then
                                    If SendData Then
                                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                            sbdbarray.Append(" Alias: ")
                                            sbdbarray.AppendLine(m_DataChangeTagsWithAlias(localColumnIndex).AliasName)
                                        End If
                                    End If
                                End If
                            Else
                                ' An empty string, not Nothing, is stored, so a missing alias does
                                ' not trip the null scan that later blocks the success
                                ' confirmation.
                                dbarray(5 + (localColumnIndex * 3) + (localEventIndex * (3 * localNumberOfColumnsPerEvent)) + 1) = ""
                                If FENREVELLogs.m_LogTransactionsDataLog Then
                                    If SendData Then
                                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                            sbdbarray.AppendLine(" *** Alias: localNumberOfTagsWithAlias: " & localNumberOfTagsWithAlias.ToString & " is <= localFieldIndex: " & localColumnIndex.ToString)
                                        End If
                                    End If
                                End If
                            End If

                            ' The value for column c of event e sits at that event's timestamp
                            ' slot plus c + 1. With 3 columns, event 1 column 2 reads source index
                            ' 9 + 3 = 12.
                            dbarray(5 + (localColumnIndex * 3) + (localEventIndex * (3 * localNumberOfColumnsPerEvent)) + 2) = m_DataToWriteArray(5 + (localEventIndex * (localNumberOfColumnsPerEvent + 1)) + (localColumnIndex + 1))

                            If FENREVELLogs.m_LogTransactionsDataLog Then
                                If SendData Then
                                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                        sbdbarray.Append(" Value: ")
                                        ' A Nothing value is traced as text here but is still
                                        ' copied into the triple. There it later makes the null
                                        ' scan set error code 16.
                                        If m_DataToWriteArray(5 + (localEventIndex * (localNumberOfColumnsPerEvent + 1)) + (localColumnIndex + 1)) IsNot Nothing Then
                                            sbdbarray.AppendLine(m_DataToWriteArray(5 + (localEventIndex * (localNumberOfColumnsPerEvent + 1)) + (localColumnIndex + 1)).ToString)
                                        Else
                                            sbdbarray.AppendLine(" value is null")
                                        End If
                                        sbdbarray.AppendLine("")

                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
                If FENREVELLogs.m_LogTransactionsDataLog Then
                    If SendData Then
                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                            ' Written once after all triples are built. The builder stays empty
                            ' when the guard failed, so nothing is logged then.
                            If sbdbarray.Length > 0 Then
                                FENREVELLogs.LogCustomString(m_Name, sbdbarray.ToString)
                            End If
                        End If
                    End If
                End If


            Else
                ' Non-narrow layouts are sent unchanged. Only Continuous also refreshes
                ' m_LastTimeOfRecord from its last event, using the same columns+1 stride and the
                ' same time-kind rules as the narrow branch.
                If m_LoggingType = LoggingTypeTypes.Continuous Then
                    'For continuous logging, the date should reflect the date and time of the last record
                    'The following code sets the time of record to the last record
                    Dim localNumberOfEvents As Integer = CType(m_DataToWriteArray(3), Integer)
                    Dim localNumberOfColumnsPerEvent As Integer = CType(m_DataToWriteArray(4), Integer)
                    If localNumberOfEvents > 0 Then
                        m_LastTimeOfRecord = CType(m_DataToWriteArray(5 + ((localNumberOfEvents - 1) * (localNumberOfColumnsPerEvent + 1))), Date)
                        If m_ConvertTimestampsToUTC Then
                            If m_LastTimeOfRecord.Kind = DateTimeKind.Local Then
                                m_LastTimeOfRecord = m_LastTimeOfRecord.ToUniversalTime()
                            End If
                        ElseIf m_ConvertTimestampsToLocalTime Then
                            If m_LastTimeOfRecord.Kind = DateTimeKind.Utc Then
                                m_LastTimeOfRecord = m_LastTimeOfRecord.ToLocalTime()
                            End If
                        End If
                        m_LastTimeOfRecordSet = True
                    End If
                End If
                FENREVELDataLog.m_LastSendLogDataStep = 4
                ' dbarray was allocated with the source length, so this copy fills it exactly.
                m_DataToWriteArray.CopyTo(dbarray, 0)
            End If


            If dbarray.GetLength(0) > 0 Then

                FENREVELDataLog.m_LastSendLogDataStep = 5
                'Past start Use Check
                If m_LoggingType = LoggingTypeTypes.EventDriven Or m_LoggingType = LoggingTypeTypes.SpecificTimeOfDay Or m_LoggingType = LoggingTypeTypes.DataChangeRow Then
                    ' In the event-driven, specific-time and row-change layouts, the
                    ' m_NumberOfWriteHeaderRows header slots are followed by one row per tag
                    ' index. Each row has fields+1 slots, and its first slot is the row timestamp
                    ' that is rewritten below.
                    FENREVELDataLog.m_LastSendLogDataStep = 6
                    ' A zero argument is replaced by the largest NumberOfTags among
                    ' m_DBFieldsArray, and never by less than 1. Example: fields with 1, 3 and 2
                    ' tags give 3.
                    If localNumberOfTagsPerField = 0 Then
                        'At least it needs to be 1
                        localNumberOfTagsPerField = 1
                        'Then find the number of tags per field
                        For Each LocalDBField As ClassDBField In m_DBFieldsArray
                            If LocalDBField.NumberOfTags > localNumberOfTagsPerField Then
                                localNumberOfTagsPerField = LocalDBField.NumberOfTags
                            End If
                        Next LocalDBField
                    End If

                    ' A zero field count likewise falls back to the number of configured fields.
                    If localNumberOfDBFields = 0 Then
                        localNumberOfDBFields = m_DBFieldsArray.GetLength(0)
                    End If

                    'Past Number of tags per field and number of dbfields
                    FENREVELDataLog.m_LastSendLogDataStep = 7
                    ' A failure while rewriting timestamps is only traced. The batch then
                    ' continues with whatever timestamps were already stored.
                    Try

                        'localFieldIndex = Number of tags (total NOT mutiple) - 1
                        If m_SetDateAndTimeToPreviousDay And Not (m_LoggingType = LoggingTypeTypes.DataChangeRow) Then
                            FENREVELDataLog.m_LastSendLogDataStep = 8
                            ' Midnight of the previous day plus 86399 seconds is 23:59:59 of the
                            ' previous day. Example: a TimeStamp on the 10th at 08:15 gives the
                            ' 9th at 23:59:59.
                            Dim el As Date = TimeStamp.Date.AddDays(-1)
                            el = el.AddSeconds(86399)
                            localDateAndTimeOfLog = el
                            ' Row i's timestamp sits at header + (fields + 1) × i. With an
                            ' increment of 1 second and 3 tags, the rows get 23:59:59, 00:00:00
                            ' and 00:00:01, and the last two fall on TimeStamp's own date.
                            For localFieldIndex = 0 To localNumberOfTagsPerField - 1
                                'Sets the first value (0) to the time calculated above (knowing that if the value is an array, the columns (0,1,2,3) are the same for all elements of the array.
                                dbarray(m_NumberOfWriteHeaderRows + 0 + (((localNumberOfDBFields + 1) * localFieldIndex))) = localDateAndTimeOfLog
                                ' These traces test only the transaction and group settings, not
                                ' SendData.
                                If FENREVELLogs.m_LogTransactionsDataLog Then
                                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                        FENREVELLogs.LogCustomString(m_Name, "ClassDBRuntime:SendLogData: Setting previous date to :" & localDateAndTimeOfLog.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                                    End If
                                End If
                                ' The increment is added after the row is set, so row 0 gets the
                                ' base time itself.
                                localDateAndTimeOfLog = localDateAndTimeOfLog.AddSeconds(m_IncrementTimeWhenMultipleTagsPerField)
                            Next
                        ElseIf m_LoggingType = LoggingTypeTypes.SpecificTimeOfDay Then
                            FENREVELDataLog.m_LastSendLogDataStep = 9
                            ' The row time is TimeStamp's date plus the configured time of day,
                            ' whatever TimeStamp's own time is. Example: a TimeStamp at 08:15 with
                            ' a 06:00 setting still stamps 06:00 on that date.
                            Dim TempDT As Date = TimeStamp.Date
                            TempDT = TempDT.Add(m_TimeOfDayToLogData)
                            localDateAndTimeOfLog = TempDT
                            For localFieldIndex = 0 To localNumberOfTagsPerField - 1
                                'Sets the first value (0) to the time calculated above (knowing that if the value is an array, the columns (0,1,2,3) are the same for all elements of the array.
                                dbarray(m_NumberOfWriteHeaderRows + 0 + ((localNumberOfDBFields + 1) * localFieldIndex)) = localDateAndTimeOfLog
                                If FENREVELLogs.m_LogTransactionsDataLog Then
                                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                        FENREVELLogs.LogCustomString(m_Name, "ClassDBRuntime:SendLogData: Logging at SpecificTimeOfDay :" & localDateAndTimeOfLog.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                                    End If
                                End If
                                localDateAndTimeOfLog = localDateAndTimeOfLog.AddSeconds(m_IncrementTimeWhenMultipleTagsPerField)
                            Next
                        Else
                            ' With one tag per field the stored timestamp is kept. With several,
                            ' every row is re-stamped from a single base, spaced by the increment.
                            If localNumberOfTagsPerField > 1 Then
                                'Added this to be sure that the different values are logged sequentially, and only do it for fields with multiple tags
                                'Set the time for the multiple tags to be different from each other.
                                localDateAndTimeOfLog = CType(dbarray(m_NumberOfWriteHeaderRows + 0 + (localNumberOfDBFields + 1)), Date)
                                For localFieldIndex = 0 To localNumberOfTagsPerField - 1
                                    'Sets the first value (0) to the time calculated above
                                    dbarray(m_NumberOfWriteHeaderRows + 0 + ((localNumberOfDBFields + 1) * localFieldIndex)) = localDateAndTimeOfLog
                                    localDateAndTimeOfLog = localDateAndTimeOfLog.AddSeconds(m_IncrementTimeWhenMultipleTagsPerField)
                                Next

                            End If
                        End If
                    Catch ex As Exception
                        If FENREVELLogs.m_LogTransactionsDataLog Then
                            If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                FENREVELLogs.LogCustomString(m_Name, "ClassDBRuntime:SendLogData: Exception 001 :" & ex.Message)
                            End If
                        End If
                    End Try
                End If


                Try
                    FENREVELDataLog.m_LastSendLogDataStep = 10
                    ' Snapshot is detected from m_LoggingType as well. Its layout is the header
                    ' slots followed by rows of fields+1 values.
                    If m_LoggingType = LoggingTypeTypes.Snapshot Then
                        Dim localLoggingRate As Integer
                        Dim LocalActualMe As Integer = CType(dbarray(0), Integer)
                        Dim LocalPermissions As Integer = CType(dbarray(2), Integer)
                        ' Header index 3 is the row count and index 4 the field count, so each row
                        ' spans fields+1 slots.
                        Dim localNumberOfDataRows As Integer = CType(dbarray(3), Integer)
                        Dim localNumberNumberOfFieldsUsedForSnapshot As Integer = CType(dbarray(4), Integer)
                        'dbarray(5) = Date and time of first record
                        'dbarray(6) = Number of values for the first row, if an array
                        'dbarray(7) = Value of first row of data
                        FENREVELDataLog.m_LastSendLogDataStep = 11
                        'Fix error where the number of fields changed (if it did not do it, it would blow up when it tried to enqueue it
                        If m_LastNumberOfFieldsUsedForSnapshot <> localNumberNumberOfFieldsUsedForSnapshot Then
                            ' When the row width changes, the queue is replaced. Rows of the old
                            ' width are dropped, so every row left in the queue has
                            ' m_LastNumberOfFieldsUsedForSnapshot + 1 entries when it is read
                            ' back.
                            m_SnapshotQueue = New ConcurrentQueue(Of Object)
                        End If
                        FENREVELDataLog.m_LastSendLogDataStep = 12
                        ' Stored after the comparison, so the next call checks for a width change
                        ' against this batch. The emit step also sizes its rows from this value.
                        m_LastNumberOfFieldsUsedForSnapshot = localNumberNumberOfFieldsUsedForSnapshot
                        Dim localRowIndex As Integer
                        Dim localSnapshotFieldIndex As Integer

                        For localRowIndex = 0 To localNumberOfDataRows - 1
                            ' Each row gets its own array of fields+1 elements, copied from header
                            ' + row × (fields + 1). With 4 fields, row 2 starts 10 slots after the
                            ' header.
                            Dim localDataArray(localNumberNumberOfFieldsUsedForSnapshot) As Object
                            For localSnapshotFieldIndex = 0 To localNumberNumberOfFieldsUsedForSnapshot
                                localDataArray(localSnapshotFieldIndex) = dbarray(m_NumberOfWriteHeaderRows + ((localRowIndex * (localNumberNumberOfFieldsUsedForSnapshot + 1)) + localSnapshotFieldIndex))
                            Next
                            ' Rows are enqueued in batch order, so the oldest row is dequeued
                            ' first.
                            m_SnapshotQueue.Enqueue(localDataArray)
                        Next

                        FENREVELDataLog.m_LastSendLogDataStep = 13
                        ' The number of rows kept is the snapshot time divided by the logging
                        ' rate, rounded to the nearest whole number with ties to even by
                        ' Convert.ToInt32, with a floor of 1. Example: 60 / 5 keeps the latest 12
                        ' rows.
                        localLoggingRate = Convert.ToInt32(m_SnapshotTime / m_LoggingRate)
                        If localLoggingRate < 1 Then
                            localLoggingRate = 1
                        End If

                        'Keep the number of snapshot values correct
                        FENREVELDataLog.m_LastSendLogDataStep = 14
                        ' Removing from the front drops the oldest rows, so the queue holds a
                        ' sliding window of the most recent ones.
                        While m_SnapshotQueue.Count > localLoggingRate
                            Dim MyValue As Object
                            m_SnapshotQueue.TryDequeue(MyValue)
                        End While


                        ' The current snapshot batch is not written directly. dbarray is emptied,
                        ' so nothing reaches the writer unless LogSnapShotData rebuilds it from
                        ' the queue below.
                        FENREVELDataLog.m_LastSendLogDataStep = 15
                        'Now clear it out if it is not for mode 2
                        ReDim dbarray(-1)
                        m_NumberOfContinuousValues = 0

                        ' The buffer is reallocated with room for the header plus
                        ' m_NumberOfEventDrivenRowsPerEvent rows of columns+1 slots. Its header is
                        ' reset to zero events so that the producer starts a fresh batch.
                        ReDim m_DataToWriteArray(m_NumberOfWriteHeaderRows - 1 + ((m_NumberOfEventDrivenColumnsPerEvent + 1) * m_NumberOfEventDrivenRowsPerEvent))
                        ' These header values match those written when snapshot output is rebuilt:
                        ' 1, the matching index, 1, zero rows and the column count.
                        m_DataToWriteArray(0) = 1
                        m_DataToWriteArray(1) = m_MatchingIndex
                        m_DataToWriteArray(2) = 1
                        m_DataToWriteArray(3) = 0 '0 Rows of data because 0 events have been logged
                        m_DataToWriteArray(4) = m_NumberOfEventDrivenColumnsPerEvent

                    Else
                        ' For every other logging type, the snapshot queue is replaced by an empty
                        ' one on each call.
                        FENREVELDataLog.m_LastSendLogDataStep = 16
                        'Fix error where the next log enqueued information before the snapshot time (configured log time)
                        m_SnapshotQueue = New ConcurrentQueue(Of Object)
                    End If
                Catch ex As Exception
                    ' Snapshot handling failures are traced only. Processing goes on to the
                    ' snapshot emit and send stages.
                    FENREVELDataLog.m_LastSendLogDataStep = 17
                    If FENREVELLogs.m_LogTransactionsDataLog Then
                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                            FENREVELLogs.LogCustomString(m_Name, "ClassDBRuntime:SendLogData: Exception 010:" & ex.Message)
                        End If
                    End If
                End Try

            End If


            ' Emits all queued snapshot rows as one batch, using the same header layout they were
            ' queued from. An empty queue leaves dbarray as prepared above.
            If LogSnapShotData Then
                FENREVELDataLog.m_LastSendLogDataStep = 18
                Try
                    If m_SnapshotQueue.Count > 0 Then
                        FENREVELDataLog.m_LastSendLogDataStep = 19
                        ' The size is the header slots plus one row of fields+1 slots per queued
                        ' item. Example: with 5 header slots, 3 rows of 4 fields give an upper
                        ' bound of 5 + 15 − 1 = 19.
                        ReDim dbarray(m_NumberOfWriteHeaderRows + (m_SnapshotQueue.Count * (m_LastNumberOfFieldsUsedForSnapshot + 1)) - 1)
                        dbarray(0) = 1
                        dbarray(1) = m_MatchingIndex
                        dbarray(2) = 1
                        ' The row count is read before draining, so it agrees with the size
                        ' allocated above.
                        dbarray(3) = m_SnapshotQueue.Count
                        dbarray(4) = m_LastNumberOfFieldsUsedForSnapshot

                        'dbarray(5) = Date and time of first record
                        'dbarray(6) = Number of values for the first row, if an array
                        'dbarray(7) = Value of first row of data
                        Dim localRowIndex As Integer
                        Dim localSnapshotFieldIndex As Integer

                        ' The For limit is evaluated once, so the loop runs for the count taken
                        ' before draining, even though each TryDequeue lowers Count.
                        For localRowIndex = 0 To m_SnapshotQueue.Count - 1
                            Dim localDataArray() As Object = Nothing
                            Dim MyValue As Object = Nothing
                            ' Each dequeued item is an Object array built above, with one entry
                            ' per slot of the current row width.
                            m_SnapshotQueue.TryDequeue(MyValue)
                            localDataArray = MyValue
                            For localSnapshotFieldIndex = 0 To m_LastNumberOfFieldsUsedForSnapshot
                                dbarray(m_NumberOfWriteHeaderRows + ((localRowIndex * (m_LastNumberOfFieldsUsedForSnapshot + 1)) + localSnapshotFieldIndex)) = localDataArray(localSnapshotFieldIndex)
                            Next
                        Next


                    End If

                Catch ex As Exception
                    If FENREVELLogs.m_LogTransactionsDataLog Then
                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                            FENREVELLogs.LogCustomString(m_Name, "ClassDBRuntime:SendLogData: Snapshot recording Exception:" & ex.Message)
                        End If
                    End If
                End Try

            End If

            FENREVELDataLog.m_LastSendLogDataStep = 20
            ' Only a non-empty batch goes through licensing, sending and buffer reset. An emptied
            ' snapshot batch skips all of these.
            If dbarray.GetLength(0) > 0 Then
                FENREVELDataLog.m_LastSendLogDataStep = 21
                'Licensed Mode
                If FENREVELLicense.DataLog_License Or Not FENREVELLicense.LicenseScanned Then
                    ' Edge-triggered. After a not-licensed alarm was raised, the first licensed
                    ' pass queues a matching record with the Licensed text and False where the
                    ' raise passed True. It then clears the flag, so this record is queued only
                    ' once.
                    If m_PrevNotLicensedAlarm Then

                        Dim AlarmToProcess As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            AlarmToProcess = New ClassAlarmToProcess(m_Name & "_DataLogDB_NotLicensed", "System", "DataLog", 0, m_Name & " " & OEMSettings.OEM_Short_Product_Name & " Data Logging Licensed", False, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            AlarmToProcess = New ClassAlarmToProcess(m_Name & "_DataLogDB_NotLicensed", "System", "DataLog", 0, m_Name & " " & OEMSettings.OEM_Short_Product_Name & " Data Logging Licensed", False, 0.0, Date.Now, 0, False, False)
                        End If

                        ' The alarm queue is shared, so the enqueue is done under its lock.
                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                        End SyncLock
                        m_PrevNotLicensedAlarm = False
                    End If
                    FENREVELDataLog.m_LastSendLogDataStep = 22
                    Try
                        ' With SendData off, nothing is sent, the tags are left untouched, and the
                        ' buffer is not reset at this point.
                        If SendData Then
                            ' The confirmation tag is queued as False before each send. It is set
                            ' True further down only when success is confirmed at buffer time.
                            If m_UseTagValueForConfirmation And m_TagForConfirmation <> "" Then
                                FENREVELWriteTagValues.AddWriteValue(m_TagForConfirmation, CType(False, Object))
                                If FENREVELLogs.m_LogTransactionsDataLog Then
                                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                        FENREVELLogs.LogCustomString(m_Name, "Confirmation Tag set to False")
                                    End If
                                End If
                            End If

                            If m_UseTagValueForErrors And m_TagForErrors <> "" Then
                                ' The error tag is queued as 1 or 0, following
                                ' SetDataLogErrorTagTo1, before the data goes out.
                                If SetDataLogErrorTagTo1 Then
                                    FENREVELWriteTagValues.AddWriteValue(m_TagForErrors, CType(1, Object))
                                    If FENREVELLogs.m_LogTransactionsDataLog Then
                                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                            FENREVELLogs.LogCustomString(m_Name, "Error Tag set to 1")
                                        End If
                                    End If
                                Else
                                    FENREVELWriteTagValues.AddWriteValue(m_TagForErrors, CType(0, Object))
                                    If FENREVELLogs.m_LogTransactionsDataLog Then
                                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                            FENREVELLogs.LogCustomString(m_Name, "Error Tag set to 0")
                                        End If
                                    End If
                                End If
                            End If

                            ' The database path packages the batch for the writer queue rather
                            ' than writing it here.
                            If m_LogToDB Then

                                FENREVELDataLog.m_LastSendLogDataStep = 23
                                If FENREVELLogs.m_LogTransactionsDataLog Then
                                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                        FENREVELLogs.LogCustomString(m_Name, "ClassDBRuntime:SendLogData There are values to process")
                                    End If
                                End If

                                ' Starts empty, so the flattening loop does nothing when the
                                ' update queue is off.
                                Dim UpdateQueueToLoadUpdateArray() As ClassUpdateQuery = {}
                                If m_UseUpdateQueue = True Then
                                    SyncLock m_UpdateQueue
                                        ' ReDim to Count − 1 gives an empty array when the queue
                                        ' is empty. Otherwise the queued updates are copied out
                                        ' and the queue is replaced with a new one, so they travel
                                        ' with this batch only.
                                        ReDim UpdateQueueToLoadUpdateArray(m_UpdateQueue.Count - 1)
                                        If m_UpdateQueue.Count > 0 Then
                                            m_UpdateQueue.CopyTo(UpdateQueueToLoadUpdateArray, 0)
                                            m_UpdateQueue = New ConcurrentQueue(Of Object)
                                        End If
                                    End SyncLock
                                End If

                                ' Nine positional slots: the batch, the immediate flag, the
                                ' confirmation and error tag settings, the flattened updates, the
                                ' update flag and the confirm-on-buffer flag. Any reorder must
                                ' match the code that dequeues WriteValuesQueue.
                                Dim ObjectToWrite(8) As Object
                                ' The dbarray reference itself is queued. This method does not
                                ' modify dbarray after this point.
                                ObjectToWrite(0) = dbarray
                                ObjectToWrite(1) = ImmediateWrite
                                ObjectToWrite(2) = m_UseTagValueForConfirmation
                                ObjectToWrite(3) = m_TagForConfirmation
                                ObjectToWrite(4) = m_UseTagValueForErrors
                                ObjectToWrite(5) = m_TagForErrors
                                Dim ArrayLength As Integer = UpdateQueueToLoadUpdateArray.GetLength(0)
                                ' Three slots are used per update: UseUpdate,
                                ' InsertIfRecordDoesNotExist and QueryString. Two updates give an
                                ' upper bound of 5, so six slots, and none gives −1, an empty
                                ' array.
                                Dim localAllocationDimension As Integer = ((ArrayLength * 3) - 1)
                                Dim UpdateArray(localAllocationDimension) As Object
                                Dim indexIntoUpdateArray As Integer = 0

                                Dim lcUpdate As ClassUpdateQuery
                                For j = 0 To ArrayLength - 1
                                    lcUpdate = UpdateQueueToLoadUpdateArray(j)
                                    UpdateArray(indexIntoUpdateArray) = lcUpdate.UseUpdate
                                    indexIntoUpdateArray = indexIntoUpdateArray + 1
                                    UpdateArray(indexIntoUpdateArray) = lcUpdate.InsertIfRecordDoesNotExist
                                    indexIntoUpdateArray = indexIntoUpdateArray + 1
                                    UpdateArray(indexIntoUpdateArray) = lcUpdate.QueryString
                                    indexIntoUpdateArray = indexIntoUpdateArray + 1
                                Next
                                'Above is the code that loads the array with three sets of data for every record
                                ObjectToWrite(6) = UpdateArray
                                ObjectToWrite(7) = m_AtLeaseOneRecordContainsUpdate
                                ObjectToWrite(8) = m_ConfirmWithSuccessWhenWrittenToBuffer
                                ' Until the connection parameters have been sent, each package
                                ' also raises SendAllParameters and both change flags.
                                FENREVELDataLog.m_LastSendLogDataStep = 24
                                'Send all DB parameters if they have not been sent yet
                                If m_DBConnParametersSent = False Then
                                    SendAllParameters = True
                                    DBConnParameterHasChanged_45 = True
                                    DBConnParameterHasChanged_Local = True
                                End If
                                FENREVELDataLog.m_LastSendLogDataStep = 25
                                ' OKToSend is cleared before the package is queued.
                                OKToSend = False
                                SyncLock WriteValuesQueue
                                    WriteValuesQueue.Enqueue(ObjectToWrite)
                                End SyncLock
                                ' The flag is reset after queueing, so the next package reports
                                ' only updates queued after this one.
                                FENREVELDataLog.m_LastSendLogDataStep = 26

                                'And, set the m_AtLeaseOneRecordContainsUpdate to false
                                m_AtLeaseOneRecordContainsUpdate = False
                            End If

                            If m_LogToCSV Then
                                'If csvfile is nothing (does not exist, create it and write values
                                If m_CSVFile Is Nothing Then
                                    ' The CSV writer is created on first use and kept for later
                                    ' calls.
                                    m_CSVFile = New ClassCSVFile(m_Name)
                                End If

                                If m_RemoveOldCSVFiles Then
                                    ' Only the day of the month is compared, so cleanup runs on
                                    ' the first call of any day whose number differs from the last
                                    ' cleanup day.
                                    If Not m_LastDayRemoved = (Date.Now.Day) Then
                                        m_LastDayRemoved = Date.Now.Day
                                        DeleteCSVFiles()
                                    End If
                                End If

                                FENREVELDataLog.m_LastSendLogDataStep = 27
                                ' The CSV call is chosen from the LogDataLoggingType argument, not
                                ' from m_LoggingType. Narrow types use m_DataChangeCSVFieldsArray.
                                ' Merlin forces the date field on, named evtDate, and uses
                                ' m_MerlinDBFieldsArray. EventDriven and DataChangeRow use
                                ' m_DBFieldsArray.
                                If LogDataLoggingType = LoggingTypeTypes.DataChangeNarrow Or LogDataLoggingType = LoggingTypeTypes.ContinuousNarrow Or LogDataLoggingType = LoggingTypeTypes.EventDrivenNarrow Then
                                    m_CSVFile.WriteValues(m_Name, m_PathForCSVFileName, m_CSVFileName, m_AppendYearToCSVFileName, m_AppendMonthToCSVFileName, m_AppendDayToCSVFileName, m_AppendDateToCSVFileName, m_AppendHourToCSVFileName, m_AppendMinuteToCSVFileName, m_CSVSeparatorCharacter, m_UseDateAndTimeField, m_DateTimeFieldName, m_UseMilliSecondFieldName, m_MilliSecondFieldName, m_UseMicroSecondFieldName, m_MicroSecondFieldName, m_UseNanoSecondFieldName, m_NanoSecondFieldName, m_DataChangeCSVFieldsArray, dbarray, m_UseTagValueForConfirmation, m_TagForConfirmation, m_UseTagValueForErrors, m_TagForErrors, False, Not (m_UseMilliSecondFieldName Or m_UseMicroSecondFieldName Or m_UseNanoSecondFieldName), ImmediateWrite, m_TimeStampOffsetHours, m_IncludeTimeField, m_TimeFieldName, m_ConfirmWithSuccessWhenWrittenToBuffer, m_IncludeCSVHeader, m_DoNotBufferOnError, m_CSVFileNameExtension, m_CSVOverwriteFile, m_Date_Format, m_Time_Format)
                                ElseIf LogDataLoggingType = LoggingTypeTypes.Merlin Then
                                    m_CSVFile.WriteValues(m_Name, m_PathForCSVFileName, m_CSVFileName, m_AppendYearToCSVFileName, m_AppendMonthToCSVFileName, m_AppendDayToCSVFileName, m_AppendDateToCSVFileName, m_AppendHourToCSVFileName, m_AppendMinuteToCSVFileName, m_CSVSeparatorCharacter, True, "evtDate", m_UseMilliSecondFieldName, m_MilliSecondFieldName, m_UseMicroSecondFieldName, m_MicroSecondFieldName, m_UseNanoSecondFieldName, m_NanoSecondFieldName, m_MerlinDBFieldsArray, dbarray, m_UseTagValueForConfirmation, m_TagForConfirmation, m_UseTagValueForErrors, m_TagForErrors, False, Not (m_UseMilliSecondFieldName Or m_UseMicroSecondFieldName Or m_UseNanoSecondFieldName), ImmediateWrite, m_TimeStampOffsetHours, m_IncludeTimeField, m_TimeFieldName, m_ConfirmWithSuccessWhenWrittenToBuffer, m_IncludeCSVHeader, m_DoNotBufferOnError, m_CSVFileNameExtension, m_CSVOverwriteFile, m_Date_Format, m_Time_Format)
                                Else
                                    If LogDataLoggingType = LoggingTypeTypes.EventDriven Or LogDataLoggingType = LoggingTypeTypes.DataChangeRow Then
                                        ' EventDriven and DataChangeRow pass False in the argument
                                        ' after the error tag name, as the narrow and Merlin calls
                                        ' do. All remaining types pass True there and add
                                        ' m_LoggingRate < 1 to the sub-second test that follows
                                        ' it.
                                        m_CSVFile.WriteValues(m_Name, m_PathForCSVFileName, m_CSVFileName, m_AppendYearToCSVFileName, m_AppendMonthToCSVFileName, m_AppendDayToCSVFileName, m_AppendDateToCSVFileName, m_AppendHourToCSVFileName, m_AppendMinuteToCSVFileName, m_CSVSeparatorCharacter, m_UseDateAndTimeField, m_DateTimeFieldName, m_UseMilliSecondFieldName, m_MilliSecondFieldName, m_UseMicroSecondFieldName, m_MicroSecondFieldName, m_UseNanoSecondFieldName, m_NanoSecondFieldName, m_DBFieldsArray, dbarray, m_UseTagValueForConfirmation, m_TagForConfirmation, m_UseTagValueForErrors, m_TagForErrors, False, Not (m_UseMilliSecondFieldName Or m_UseMicroSecondFieldName Or m_UseNanoSecondFieldName), ImmediateWrite, m_TimeStampOffsetHours, m_IncludeTimeField, m_TimeFieldName, m_ConfirmWithSuccessWhenWrittenToBuffer, m_IncludeCSVHeader, m_DoNotBufferOnError, m_CSVFileNameExtension, m_CSVOverwriteFile, m_Date_Format, m_Time_Format)
                                    Else
                                        'Fix so that high speed data changes are not stored in the buffer.
                                        m_CSVFile.WriteValues(m_Name, m_PathForCSVFileName, m_CSVFileName, m_AppendYearToCSVFileName, m_AppendMonthToCSVFileName, m_AppendDayToCSVFileName, m_AppendDateToCSVFileName, m_AppendHourToCSVFileName, m_AppendMinuteToCSVFileName, m_CSVSeparatorCharacter, m_UseDateAndTimeField, m_DateTimeFieldName, m_UseMilliSecondFieldName, m_MilliSecondFieldName, m_UseMicroSecondFieldName, m_MicroSecondFieldName, m_UseNanoSecondFieldName, m_NanoSecondFieldName, m_DBFieldsArray, dbarray, m_UseTagValueForConfirmation, m_TagForConfirmation, m_UseTagValueForErrors, m_TagForErrors, True, Not (m_UseMilliSecondFieldName Or m_UseMicroSecondFieldName Or m_UseNanoSecondFieldName) And m_LoggingRate < 1, ImmediateWrite, m_TimeStampOffsetHours, m_IncludeTimeField, m_TimeFieldName, m_ConfirmWithSuccessWhenWrittenToBuffer, m_IncludeCSVHeader, m_DoNotBufferOnError, m_CSVFileNameExtension, m_CSVOverwriteFile, m_Date_Format, m_Time_Format)
                                    End If
                                End If
                            End If

                            ' Success is confirmed at buffer time only when DB or CSV output is on
                            ' and the confirm-on-buffer option is set.
                            If (m_LogToDB Or m_LogToCSV) AndAlso m_ConfirmWithSuccessWhenWrittenToBuffer Then
                                'Avoid confirming success when a null object is among the values to write
                                FENREVELDataLog.m_LastSendLogDataStep = 28
                                ' Runs only when a tag is configured to receive the outcome.
                                If m_UseTagValueForErrors Or m_UseTagValueForConfirmation Then

                                    Dim NullFound As Boolean = False
                                    If dbarray IsNot Nothing Then
                                        ' Scans every slot except the last for Nothing and stops
                                        ' at the first hit. With 10 slots it checks indexes 0 to
                                        ' 8. A hit queues error code 16 and suppresses the True
                                        ' confirmation.
                                        For j = 0 To dbarray.GetLength(0) - 2
                                            If dbarray(j) Is Nothing Then 'Null value in the data to write
                                                If m_UseTagValueForErrors And m_TagForErrors <> "" Then
                                                    FENREVELWriteTagValues.AddWriteValue(CType(m_TagForErrors, String), CType(16, Object))
                                                    If FENREVELLogs.m_LogTransactionsDataLog Then
                                                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                            FENREVELLogs.LogCustomString(m_Name, "Error Tag set to 16") 'Null Value in Data passed to write value
                                                        End If
                                                    End If
                                                End If
                                                NullFound = True
                                                Exit For
                                            End If
                                        Next
                                    End If


                                    If Not NullFound Then
                                        If m_UseTagValueForConfirmation And m_TagForConfirmation <> "" Then
                                            FENREVELWriteTagValues.AddWriteValue(CType(m_TagForConfirmation, String), CType(True, Object))
                                            If FENREVELLogs.m_LogTransactionsDataLog Then
                                                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                    FENREVELLogs.LogCustomString(m_Name, "Confirmation Tag set to True with ConfirmWithSuccessWhenWrittenToBuffer")
                                                End If
                                            End If
                                        End If
                                    End If

                                End If
                            End If

                            FENREVELDataLog.m_LastSendLogDataStep = 29
                            ' Continuous, ContinuousNarrow and Snapshot buffers are cleared after
                            ' sending, so the producer refills from a zero-event header. The size
                            ' formula matches the snapshot reset above.
                            If LogDataLoggingType = LoggingTypeTypes.Continuous Or LogDataLoggingType = LoggingTypeTypes.ContinuousNarrow Or LogDataLoggingType = LoggingTypeTypes.Snapshot Then
                                FENREVELDataLog.m_LastSendLogDataStep = 30
                                m_NumberOfContinuousValues = 0

                                'Reinitialize the data to write array once the values have been sent
                                ReDim m_DataToWriteArray(m_NumberOfWriteHeaderRows - 1 + ((m_NumberOfEventDrivenColumnsPerEvent + 1) * m_NumberOfEventDrivenRowsPerEvent))
                                m_DataToWriteArray(0) = 1
                                m_DataToWriteArray(1) = m_MatchingIndex
                                m_DataToWriteArray(2) = 1
                                m_DataToWriteArray(3) = 0 '0 Rows of data because 0 events have been logged
                                m_DataToWriteArray(4) = m_NumberOfEventDrivenColumnsPerEvent
                            End If

                            ' DataChangeNarrow and Merlin buffers become empty arrays instead.
                            ' Other types are not reset at this point.
                            If LogDataLoggingType = LoggingTypeTypes.DataChangeNarrow Or LogDataLoggingType = LoggingTypeTypes.Merlin Then
                                ReDim m_DataToWriteArray(-1)
                            End If
                        End If

                    Catch ex As Exception
                    End Try
                    ' Exceptions in the send section are swallowed without a trace, leaving
                    ' m_LastSendLogDataStep at the stage reached. A license error flagged earlier
                    ' is then reported once as cleared.
                    If m_SystemErrorLicense1 Then
                        m_SystemErrorLicense1 = False
                        FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "License - 001", 1, "ClassDBRuntime: SendLogData: Licensed", False, False, "")
                    End If
                Else
                    ' Without a license the batch is dropped. Error tag 1 is queued whether or not
                    ' SendData is set.
                    FENREVELDataLog.m_LastSendLogDataStep = 31
                    'Error Code and Log for Not Licensed
                    If m_UseTagValueForErrors And m_TagForErrors <> "" Then
                        FENREVELWriteTagValues.AddWriteValue(m_TagForErrors, CType(1, Object))
                        If FENREVELLogs.m_LogTransactionsDataLog Then
                            If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                FENREVELLogs.LogCustomString(m_Name, "****** Error Tag set to 1")
                            End If
                        End If
                    End If

                    If FENREVELLogs.m_LogTransactionsDataLog Then
                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                            FENREVELLogs.LogCustomString(m_Name, "ClassDBRuntime:SendLogData: Not Licensed")
                        End If
                    End If

                    ' Logged with a stack frame on every unlicensed call. m_SystemErrorLicense1
                    ' lets the licensed path report the recovery once.
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "License - 001", 1, "ClassDBRuntime: SendLogData: Not Licensed", False, False, "", New Diagnostics.StackFrame(0, True))
                    m_SystemErrorLicense1 = True
                    ' The alarm, by contrast, is raised only on the first unlicensed call. It
                    ' stays raised until a licensed pass queues the matching Licensed record.
                    If m_PrevNotLicensedAlarm = False Then
                        m_PrevNotLicensedAlarm = True
                        Dim AlarmToProcess As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            AlarmToProcess = New ClassAlarmToProcess(m_Name & "_DataLogDB_NotLicensed", "System", "DataLog", 0, m_Name & " " & OEMSettings.OEM_Short_Product_Name & " Data Logging Not Licensed", True, 0.0, Date.UtcNow, 0, False, False)
                        Else
                            AlarmToProcess = New ClassAlarmToProcess(m_Name & "_DataLogDB_NotLicensed", "System", "DataLog", 0, m_Name & " " & OEMSettings.OEM_Short_Product_Name & " Data Logging Not Licensed", True, 0.0, Date.Now, 0, False, False)
                        End If

                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                        End SyncLock
                    End If

                    ' Pending update queries are discarded and the update flag is cleared, so they
                    ' are not sent once a license appears.
                    FENREVELDataLog.m_LastSendLogDataStep = 32
                    'Clean up pending updates when logging is not licensed
                    If m_UseUpdateQueue Then
                        SyncLock m_UpdateQueue
                            m_UpdateQueue = New ConcurrentQueue(Of Object)
                        End SyncLock
                    End If
                    m_AtLeaseOneRecordContainsUpdate = False

                    FENREVELDataLog.m_LastSendLogDataStep = 33
                    ' Buffers are reset the same way as after a licensed send, so unlicensed
                    ' batches are lost rather than accumulated.
                    If LogDataLoggingType = LoggingTypeTypes.Continuous Or LogDataLoggingType = LoggingTypeTypes.ContinuousNarrow Or LogDataLoggingType = LoggingTypeTypes.Snapshot Then
                        FENREVELDataLog.m_LastSendLogDataStep = 34
                        m_NumberOfContinuousValues = 0

                        ReDim m_DataToWriteArray(m_NumberOfWriteHeaderRows - 1 + ((m_NumberOfEventDrivenColumnsPerEvent + 1) * m_NumberOfEventDrivenRowsPerEvent))
                        m_DataToWriteArray(0) = 1
                        m_DataToWriteArray(1) = m_MatchingIndex
                        m_DataToWriteArray(2) = 1
                        m_DataToWriteArray(3) = 0 '0 Rows of data because 0 events have been logged
                        m_DataToWriteArray(4) = m_NumberOfEventDrivenColumnsPerEvent

                    End If

                    If LogDataLoggingType = LoggingTypeTypes.DataChangeNarrow Or LogDataLoggingType = LoggingTypeTypes.Merlin Then
                        ReDim m_DataToWriteArray(-1)
                    End If
                End If

            End If

            FENREVELDataLog.m_LastSendLogDataStep = 34
            ' Reports recovery once after an earlier main exception.
            If m_SystemErrorProcess20 Then
                m_SystemErrorProcess20 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 020", 20, "ClassDBRuntime: SendLogData: Main OK", False, False, "")
            End If

        Catch ex As Exception

            FENREVELDataLog.m_LastSendLogDataStep = 35
            ' Any failure that reaches this handler is logged with a stack frame and is not
            ' rethrown. The flag makes the next pass that gets this far log Main OK.
            FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 020", 20, "ClassDBRuntime: SendLogData: Main Exception: " & ex.Message, False, False, "", New Diagnostics.StackFrame(0, True))
            m_SystemErrorProcess20 = True
        End Try

    End Sub

#End Region

End Class
