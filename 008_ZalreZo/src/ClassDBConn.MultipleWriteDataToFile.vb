' Writes a batch of timestamped rows from a flat object array into one database table in a single
' round trip, and tells the caller by an integer code whether to stop, buffer or retry row by row.
' It first checks the array header against m_Fields. It then builds one of three things, always in
' the same column order: a text INSERT (MySQL, or SQL Server with bulk copy off), a DataTable for
' bulk copy, or per-column value lists for an Oracle array-bound insert. After execution it copies
' per-column last-logged timestamps into m_LastLoggedDateTime, reports recovered errors once,
' checks the connection state, queues the daily old-data delete and sets the confirmation tag.
' Every exit goes through the EndPoint label, and the buffers kept on the instance between calls
' are cleared on most exit paths.
Imports System.Text
Imports Microsoft.Data.SqlClient

Partial Class ClassDBConn


    ''' <summary>
    ''' valuesArray holds header slots, then for each row a timestamp followed by one value per
    ''' entry of m_Fields. FailureRowIndex is the last row index already handled, so -1 processes
    ''' every row and 2 starts at row 3. localHigestTransactionID is passed ByVal, so the numbering
    ''' done here never reaches the caller; only m_LastMultipleWriteDataToFileTransactionID carries
    ''' the last number used. LastSuccessRowIndexOnFailure is assigned only on paths that reach the
    ''' write or the empty-batch branch, and every earlier exit leaves the caller's value unchanged.
    ''' </summary>
    Private Function MultipleWriteDataToFile(ByVal valuesArray() As Object, ByVal FailureRowIndex As Integer, ByRef LastSuccessRowIndexOnFailure As Integer, ByVal UseUniqueDateTime As Boolean, ByVal localHigestTransactionID As Integer) As Integer
        Dim StartTime As DateTime = Date.Now()
        Dim ExecuteProcessTime As TimeSpan
        ' 0: OK. 1: Failure but add data to Buffer and leave to timer cycle, 2: go to Single Write and write data.
        ' 4: Bad data in the DB Record, do not try to single write or buffer write, record write has failed.
        ' 5: Buffer to Priorty 0 so data record can be written when connections resorees after a schema change.
        Dim ReturnValue As Integer

        Dim valuesHeaderValue As Integer
        Dim valuesNumberOfRows As Integer
        Dim valuesNumberOfFields As Integer
        Dim valuesNumberOfValues As Integer
        Dim valueDateTime As Date
        Dim valuesDateTime_MS As Date
        Dim valueMilliSeconds As Long
        Dim valueMicroSeconds As Long
        Dim valueNanoseconds As Long

        ' Starts False through Visual Basic default initialization and is set once the first
        ' column name is appended, so every later name gets a leading separator and the first does
        ' not.
        Dim localDoneHasValueUs As Boolean
        Dim writeSQLString As StringBuilder
        ' Tracks, per row, whether a value has already gone into the statement text so the next
        ' one is preceded by a comma; it is reset to False at the start of every row.
        Dim localCommaRequired As Boolean
        Dim localUniqueDateTimeFound As Boolean
        Dim localIntValue As Integer
        Dim localDoubleValue As Double
        Dim localSingleValue As Single
        Dim localLongValue As Long
        Dim localShortValue As Short
        Dim localSByteValue As SByte
        Dim localBooleanValue As Boolean
        Dim localStringValue As String
        Dim localDateValue As Date
        Dim WriteIndex As Integer

        Dim zeroRowsToInsert As Boolean
        Dim localTempDataString As StringBuilder
        Dim localWriteTagValueBad As Boolean

        Dim localAlarmToQueue As ClassAlarmToProcess

        ' Per-column timestamp of the newest row in this batch that supplied a non-Nothing value;
        ' entries never touched keep Date.MinValue and are not copied into m_LastLoggedDateTime.
        Dim localLastLoggedDateTime() As Date

        Dim localSQLCommand As String
        Dim FieldsCount As Integer

        ' Ensures the error tag receives 16 at most once per call, however many Nothing values
        ' appear across rows and columns.
        Dim HaveConfirmedSucessOnMulti As Boolean
        ' True once any row has started a value group in the statement text; it decides whether a
        ' separator is needed before the next row and, after the loop, whether the text statement
        ' has anything to run.
        Dim DoneHasValueuesOnce As Boolean
        Dim LogFailed As Boolean
        Dim columnIndex As Integer
        Dim localDBColumnType As ClassDBField
        ' One row of values in bulk order, filled on the bulk paths and then handed to the
        ' DataTable or spread across the Oracle column lists.
        Dim WriteValues() As Object
        Dim BadWriteValue As Boolean

        ' The caller passes the highest number already in use, and incrementing first gives the
        ' first row the next one. Example: 100 passed in gives rows 101, 102 and 103.
        localHigestTransactionID = localHigestTransactionID + 1

        Try
            ' Transaction logging repeats this pattern throughout: an entry is written only when
            ' logging is on and the group filter is empty or names this channel.
            If OASLogs.m_LogTransactionsDataLog Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                    OASLogs.LogCustomString("Data-Logging-Connections", "," & Me.m_DBConnectionNumber & "," & Me.m_Name & "," & "Multliple Record Write" & "," & "Entry to Multiple Write")
                End If
            End If

            ' A connection marked for closing writes nothing. ReturnValue still holds its default
            ' 0, so the caller sees the same code as a success and LastSuccessRowIndexOnFailure is
            ' left untouched.
            If Me.FlagForClosing = True Then
                If OASLogs.m_LogTransactionsDataLog Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                        OASLogs.LogCustomString("Data-Logging-Connections", "," & Me.m_DBConnectionNumber & "," & Me.m_Name & "," & "Multliple Record Write" & "," & "*** Records Aborted - Flagged for Closing")
                    End If
                End If
                GoTo EndPoint
            End If

            ' Counts every call that got past the closing check, whether or not the write later
            ' succeeds.
            Me.m_WriteExecutionCount += 1
            ' These flags and the command text are reset explicitly at each call because they
            ' steer later branches.
            HaveConfirmedSucessOnMulti = False
            zeroRowsToInsert = False
            localSQLCommand = ""
            localWriteTagValueBad = False

            '************************************************1. Prepare ValuesArray
            ' valuesArray(2) is the number of rows (must be 1)
            ' valuesArray(3) is ValuesNumberOfValues - number of sets of value being written (type Integer)
            ' valuesArray(4) is ValuesNumberOfDBFields - number of data items being writen (type Integer)
            ' each set of values starts at m_NumberOfWriteHeaderRows + N * (ValuesNumberOfDBFields + 1) with its date and time, followed by the data values
            valuesHeaderValue = CInt(valuesArray(0))
            ' CInt raises an exception for a missing slot or a value that cannot convert, and that
            ' exception lands in the outer handler, which returns 1.
            valuesHeaderValue = CInt(valuesArray(1))
            valuesNumberOfRows = CInt(valuesArray(2))
            valuesNumberOfValues = CInt(valuesArray(3))
            valuesNumberOfFields = CInt(valuesArray(4))

            ' A header mismatch turns the batch into zero rows rather than an error: the row loop
            ' is skipped, nothing is executed, and the empty-batch branch returns 0 with
            ' LastSuccessRowIndexOnFailure set to -1. Example: m_Fields has 5 entries but
            ' valuesArray(4) says 4, so nothing is written.
            If valuesNumberOfRows <> 1 Then
                zeroRowsToInsert = True
            End If
            If valuesNumberOfValues < 1 Then
                zeroRowsToInsert = True
            End If
            If valuesNumberOfFields <> Me.m_Fields.GetLength(0) Then
                zeroRowsToInsert = True
            End If
            If zeroRowsToInsert Then
                valuesNumberOfValues = 0
            End If

            If OASLogs.m_LogTransactionsDataLog Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Me.m_Name Then
                    OASLogs.LogCustomString(Me.m_Name, "ClassDBConn:" & "MultipleWriteDataToFile" & " " & "Number of Values " & valuesNumberOfValues.ToString)
                End If
            End If

            LogFailed = False
            If OASLogs.m_LogTransactionsDataLog Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Me.m_Name Then
                    localTempDataString = New Text.StringBuilder
                    LogFailed = True
                End If
            End If

            LogFailed = False

            ' The text path is MySQL, or SQL Server or SQL Server Desktop with bulk copy off, and
            ' only that path needs the StringBuilder. The same compound test reappears before
            ' every value, sending each value either into the statement text or into WriteValues.
            If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                writeSQLString = New System.Text.StringBuilder
            End If

            ' Each path checks the objects it will use before any row is built, and a missing one
            ' returns 1 before any buffer on the instance is touched.
            If Me.m_Provider = DBProviderTypes.mySQL Then
                If Me.m_mySQLBulkCmd Is Nothing Then
                    If OASLogs.m_LogTransactionsDataLog Then
                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                            OASLogs.LogCustomString("Data-Logging-Connections", "," & Me.m_DBConnectionNumber & "," & Me.m_Name & "," & "Multliple Record Write" & "," & "*** Error - command not defined")
                        End If
                    End If
                    ReturnValue = 1
                    GoTo EndPoint
                End If
            ElseIf Me.m_Provider = DBProviderTypes.Oracle Then
                If Me.m_UseSQLBulkCopy Then
                    ' Oracle is checked only when bulk copy is on, because the array-bound insert
                    ' needs both the per-column value lists and the reusable insert command.
                    If Me.m_AllOracleBulkValues Is Nothing Or Me.m_OracleDBSqlCmdInsertMult Is Nothing Then
                        If OASLogs.m_LogTransactionsDataLog Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                                OASLogs.LogCustomString("Data-Logging-Connections", "," & Me.m_DBConnectionNumber & "," & Me.m_Name & "," & "Multliple Record Write" & "," & "*** Error - command not defined")
                            End If
                        End If
                        ReturnValue = 1
                        GoTo EndPoint
                    End If
                End If
            Else
                If Me.m_UseSQLBulkCopy = True Then
                    ' For the remaining providers the check applies only to the SQL Server kinds;
                    ' if either the DataTable or the bulk copier is absent, the write stops.
                    If (Me.m_bulkCopyTable Is Nothing Or Me.m_bulkCopy Is Nothing) And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                        If OASLogs.m_LogTransactionsDataLog Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                                OASLogs.LogCustomString("Data-Logging-Connections", "," & Me.m_DBConnectionNumber & "," & Me.m_Name & "," & "Multliple Record Write" & "," & "*** Error - command not defined")
                            End If
                        End If
                        ReturnValue = 1
                        GoTo EndPoint
                    End If
                End If
            End If

            ' Column names are appended in a fixed order: transaction ID, date and time,
            ' millisecond, microsecond, nanosecond, then m_Fields in order. The row loop appends
            ' values in exactly the same order. FieldsCount counts them: with transaction IDs,
            ' date and time, milliseconds and 3 fields it reaches 6.
            If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                FieldsCount = 0

                writeSQLString.Append("INSERT INTO " & Me.m_TableNameCompleteFinal & " (")

                If Me.m_EnableTransactionIDProcessing = True Then
                    writeSQLString.Append("DBTransactionID")
                    localDoneHasValueUs = True
                    FieldsCount = FieldsCount + 1
                End If

                If Me.m_UseDateAndTimeField = True Then
                    If localDoneHasValueUs = True Then writeSQLString.Append(", ")
                    ' m_CompleteFieldNames maps a configured field name to the text placed in the
                    ' statement, so every column name goes through it.
                    writeSQLString.Append(Me.m_CompleteFieldNames(Me.m_DateTimeFieldName))
                    localDoneHasValueUs = True
                    FieldsCount = FieldsCount + 1
                End If

                If Me.m_UseMilliSecondFieldName = True Then
                    If localDoneHasValueUs = True Then writeSQLString.Append(", ")
                    writeSQLString.Append(Me.m_CompleteFieldNames(Me.m_MilliSecondFieldName))
                    localDoneHasValueUs = True
                    FieldsCount = FieldsCount + 1
                End If

                If Me.m_UseMicroSecondFieldName = True Then
                    If localDoneHasValueUs = True Then writeSQLString.Append(", ")
                    writeSQLString.Append(Me.m_CompleteFieldNames(Me.m_MicroSecondFieldName))
                    localDoneHasValueUs = True
                    FieldsCount = FieldsCount + 1
                End If

                If Me.m_UseNanoSecondFieldName = True Then
                    If localDoneHasValueUs = True Then writeSQLString.Append(", ")
                    writeSQLString.Append(Me.m_CompleteFieldNames(Me.m_NanoSecondFieldName))
                    localDoneHasValueUs = True
                    FieldsCount = FieldsCount + 1
                End If

                ' The columns follow the order of m_Fields, which the data loop later reads by
                ' position through m_Fields(columnIndex), so the names and values stay paired.
                For Each localDBColumnType In Me.m_Fields
                    If localDoneHasValueUs = True Then writeSQLString.Append(", ")
                    writeSQLString.Append(Me.m_CompleteFieldNames(localDBColumnType.DBFieldName))
                    localDoneHasValueUs = True
                    FieldsCount = FieldsCount + 1
                Next

                ' SQL Server text closes the column list so rows can follow as SELECT lists joined
                ' by UNION ALL, as in INSERT INTO t (a, b) SELECT 1, 2 UNION ALL SELECT 3, 4.
                ' MySQL gets a VALUES list of parenthesised rows instead, as in INSERT INTO t (a,
                ' b) VALUES (1, 2), (3, 4).
                If Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                    writeSQLString.Append(") ")
                Else
                    writeSQLString.Append(") VALUES ")
                End If
            ElseIf Me.m_Provider = DBProviderTypes.Oracle Then
                ' the column value lists are reused and are cleared after the bulk insert is done
                FieldsCount = m_AllOracleBulkValues.Count
            Else
                ' The bulk DataTable's columns must line up one-for-one with the WriteValues slots
                ' built per row, because rows are added by position.
                FieldsCount = Me.m_bulkCopyTable.Columns.Count

                ' BeginLoadData suspends the DataTable's notifications, index maintenance and
                ' constraints while rows are added; EndLoadData after the loop turns them back on.
                Me.m_bulkCopyTable.BeginLoadData()
            End If

            ' Sized to the header's field count. A count of 0 gives an empty array, and the later
            ' copy loops then do nothing.
            ReDim localLastLoggedDateTime(valuesNumberOfFields - 1)

            DoneHasValueuesOnce = False

            ' rows
            For valuesNumberOfRowIndex As Integer = 0 To valuesNumberOfValues - 1
                ' Rows up to and including FailureRowIndex are skipped and produce no value group,
                ' transaction ID or timestamp update.
                If valuesNumberOfRowIndex > FailureRowIndex Then
                    ' A fresh array per row keeps a slot that is never assigned from carrying a
                    ' previous row's value.
                    ReDim WriteValues(FieldsCount - 1)
                    ' The flag is reset per row, so a rejected row never affects the next one.
                    localWriteTagValueBad = False

                    If Not localWriteTagValueBad Then
                        ' Each row takes fields + 1 slots after the header: the timestamp first,
                        ' then the values. Example: with 5 header slots and 4 fields, row 0's
                        ' timestamp is at 5 and its values at 6 to 9, while row 2's timestamp is
                        ' at 5 + 2 * 5 = 15.
                        valuesDateTime_MS = CType(valuesArray(Me.m_NumberOfWriteHeaderRows + valuesNumberOfRowIndex * (valuesNumberOfFields + 1) + 0), Date)
                        If Me.m_UseMilliSecondFieldName = True Or Me.m_UseMicroSecondFieldName = True Or Me.m_UseNanoSecondFieldName = True Then
                            ' A tick is 100 ns, so the timestamp splits into parts. Example: if
                            ' the sub-second ticks are 1234567, Ticks Mod 10 is 7 and Ticks Mod
                            ' 10000 is 4567. That gives (4567 - 7) / 10 = 456 microseconds, a
                            ' Millisecond of 123, and 7 * 100 = 700 nanoseconds.
                            valueNanoseconds = CType(valuesDateTime_MS.Ticks Mod 10, Long)
                            valueMicroSeconds = CType(((valuesDateTime_MS.Ticks Mod 10000) - valueNanoseconds) / 10, Long)
                            valueMilliSeconds = CType(valuesDateTime_MS.Millisecond, Long)
                            valueNanoseconds = CType(valueNanoseconds * 100, Long)
                            ' Only whole milliseconds are subtracted, so the ticks below a
                            ' millisecond stay in valueDateTime. The text path drops them by
                            ' formatting without fractions, and the bulk paths receive the Date
                            ' with them.
                            valueDateTime = valuesDateTime_MS.AddMilliseconds(-valueMilliSeconds)
                        Else
                            valueDateTime = valuesDateTime_MS
                        End If
                        If UseUniqueDateTime = True Then
                            ' the date and time must differ from the last logged date and time
                            localUniqueDateTimeFound = False
                            ' The row counts as unique as soon as any stored per-column timestamp
                            ' differs from it. It is rejected only when every stored entry equals
                            ' it, and also when m_LastLoggedDateTime has no entries, because the
                            ' loop then never sets the flag.
                            For columnIndex = 0 To m_LastLoggedDateTime.GetLength(0) - 1
                                If m_LastLoggedDateTime(columnIndex) <> valuesDateTime_MS Then
                                    localUniqueDateTimeFound = True
                                    Exit For
                                End If
                            Next
                            If localUniqueDateTimeFound = False Then
                                If OASLogs.m_LogTransactionsDataLog Then
                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Me.m_Name Then
                                        OASLogs.LogCustomString(Me.m_Name, "No Unique Date And Time Found " & "valuesDateTime_MS" & ": " & AddHoursToDate(valuesDateTime_MS, Me.m_TimeStampOffsetHours).ToString(ZalreZo.OASDataLog.SQLDateFormat & ".fff"))
                                    End If
                                End If
                                ' A rejected row produces no value group, no transaction ID and no
                                ' timestamp update, and the loop moves on to the next row.
                                localWriteTagValueBad = True
                            End If
                        End If
                    End If
                    If Not localWriteTagValueBad Then
                        localCommaRequired = False
                        Try
                            ' WriteIndex is the next WriteValues slot. It advances with each
                            ' column written, including on the text path, where the array is not
                            ' read.
                            WriteIndex = 0   'register index of write values loop

                            If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                ' Separators go between rows only, so the first accepted row gets
                                ' none; SQL Server joins rows with UNION ALL and MySQL with a
                                ' comma.
                                If DoneHasValueuesOnce = True Then
                                    If Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                                        writeSQLString.Append(" UNION ALL ")
                                    Else
                                        writeSQLString.Append(", ")
                                    End If
                                End If
                                DoneHasValueuesOnce = True
                                If Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                                    writeSQLString.Append("SELECT ")
                                Else
                                    writeSQLString.Append("(")
                                End If
                            End If

                            '****************************DBTransactionID
                            If Me.m_EnableTransactionIDProcessing = True Then
                                ' localCommaRequired is still False here because it was reset at
                                ' the start of the row, so no comma is written before the ID.
                                If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                    If localCommaRequired = True Then writeSQLString.Append(", ")
                                End If
                                If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                    writeSQLString.Append(localHigestTransactionID.ToString)
                                Else
                                    WriteValues(WriteIndex) = localHigestTransactionID
                                End If
                                ' Records the ID just used and then advances it, so consecutive
                                ' rows get consecutive IDs and the field ends the call holding the
                                ' last one assigned.
                                m_LastMultipleWriteDataToFileTransactionID = localHigestTransactionID
                                localHigestTransactionID = localHigestTransactionID + 1
                                WriteIndex = WriteIndex + 1
                                localCommaRequired = True
                            End If

                            '****************************Date And Time
                            ' if a Millisecond field name is used, the milliseconds are written there and removed from the date and time
                            If Me.m_UseDateAndTimeField = True Then
                                If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                    If localCommaRequired = True Then writeSQLString.Append(", ")
                                End If
                                ' A non-zero offset sends the timestamp through AddHoursToDate
                                ' with m_TimeStampOffsetHours; a zero offset skips the call
                                ' entirely.
                                If Me.m_TimeStampOffsetHours <> 0 Then
                                    If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                        ' When sub-second columns exist, the timestamp text
                                        ' carries only whole seconds because the fractions go to
                                        ' their own columns; otherwise .fff keeps the milliseconds
                                        ' in the timestamp itself.
                                        If Me.m_UseMilliSecondFieldName = True Or Me.m_UseMicroSecondFieldName = True Or Me.m_UseNanoSecondFieldName = True Then
                                            writeSQLString.Append("'" & AddHoursToDate(valueDateTime, Me.m_TimeStampOffsetHours).ToString(ZalreZo.OASDataLog.SQLDateFormat) & "'")
                                        Else
                                            writeSQLString.Append("'" & AddHoursToDate(valueDateTime, Me.m_TimeStampOffsetHours).ToString(ZalreZo.OASDataLog.SQLDateFormat & ".fff") & "'")
                                        End If
                                    Else
                                        ' Bulk paths store the Date itself and leave its
                                        ' conversion to the provider.
                                        WriteValues(WriteIndex) = AddHoursToDate(valueDateTime, Me.m_TimeStampOffsetHours)
                                    End If
                                Else
                                    If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                        If Me.m_UseMilliSecondFieldName = True Or Me.m_UseMicroSecondFieldName = True Or Me.m_UseNanoSecondFieldName = True Then
                                            writeSQLString.Append("'" & valueDateTime.ToString(ZalreZo.OASDataLog.SQLDateFormat) & "'")
                                        Else
                                            writeSQLString.Append("'" & valueDateTime.ToString(ZalreZo.OASDataLog.SQLDateFormat & ".fff") & "'")
                                        End If
                                    Else
                                        WriteValues(WriteIndex) = valueDateTime
                                    End If
                                End If
                                WriteIndex = WriteIndex + 1

                                If LogFailed = True Then
                                    localTempDataString.Append(AddHoursToDate(valueDateTime, Me.m_TimeStampOffsetHours).ToString(ZalreZo.OASDataLog.SQLDateFormat & ".fff"))
                                End If
                                localCommaRequired = True
                            End If

                            '****************************Millisecond
                            If Me.m_UseMilliSecondFieldName = True Then
                                ' Each sub-second value is written only when its column was listed
                                ' in the header, which keeps the value count equal to the column
                                ' count.
                                If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                    If localCommaRequired = True Then writeSQLString.Append(", ")
                                    writeSQLString.Append(valueMilliSeconds.ToString)
                                Else
                                    WriteValues(WriteIndex) = valueMilliSeconds
                                End If
                                WriteIndex = WriteIndex + 1
                                If LogFailed = True Then
                                    localTempDataString.Append(ModuleCommon.CSVDelimiter & valueMilliSeconds.ToString)
                                End If
                                localCommaRequired = True
                            End If

                            '****************************Microsecond
                            If Me.m_UseMicroSecondFieldName = True Then
                                If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                    If localCommaRequired = True Then writeSQLString.Append(", ")
                                    writeSQLString.Append(valueMicroSeconds.ToString)
                                Else
                                    WriteValues(WriteIndex) = valueMicroSeconds
                                End If
                                WriteIndex = WriteIndex + 1
                                If LogFailed = True Then
                                    localTempDataString.Append(ModuleCommon.CSVDelimiter & valueMicroSeconds.ToString)
                                End If
                                localCommaRequired = True
                            End If

                            '****************************Nanosecond
                            If Me.m_UseNanoSecondFieldName = True Then
                                If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                    If localCommaRequired = True Then writeSQLString.Append(", ")
                                    writeSQLString.Append(valueNanoseconds.ToString)
                                Else
                                    WriteValues(WriteIndex) = valueNanoseconds
                                End If
                                WriteIndex = WriteIndex + 1
                                If LogFailed = True Then
                                    localTempDataString.Append(ModuleCommon.CSVDelimiter & valueNanoseconds.ToString)
                                End If
                                localCommaRequired = True
                            End If

                            '****************************Data Fields
                            For columnIndex = 0 To valuesNumberOfFields - 1
                                If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                    If localCommaRequired = True Then writeSQLString.Append(", ")
                                End If
                                ' A Nothing value becomes NULL or DBNull.Value and does not update
                                ' the column's last-logged timestamp.
                                If valuesArray(Me.m_NumberOfWriteHeaderRows + valuesNumberOfRowIndex * (valuesNumberOfFields + 1) + columnIndex + 1) Is Nothing Then
                                    If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                        writeSQLString.Append("NULL")
                                    Else
                                        WriteValues(WriteIndex) = DBNull.Value
                                    End If

                                    ' The error tag gets 16 only when error tags are enabled and
                                    ' named and confirmation on buffering is off.
                                    If Me.m_UseTagValueForErrors = True And Me.m_TagForErrors <> "" And Me.m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                        If HaveConfirmedSucessOnMulti = False Then
                                            HaveConfirmedSucessOnMulti = True
                                            OASWriteTagValues.AddWriteValue(Me.m_TagForErrors, 16)
                                            If OASLogs.m_LogTransactionsDataLog Then
                                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Me.m_Name Then
                                                    OASLogs.LogCustomString(Me.m_Name, "****** Error Tag set to 16")
                                                End If
                                            End If
                                        End If
                                    End If

                                    If LogFailed = True Then
                                        localTempDataString.Append(",NULL")
                                    End If
                                Else
                                    ' Rows are processed in order, so each column ends the batch
                                    ' with the timestamp of the last row that gave it a value.
                                    localLastLoggedDateTime(columnIndex) = valuesDateTime_MS
                                    localDBColumnType = Me.m_Fields(columnIndex)
                                    BadWriteValue = False
                                    Try
                                        ' Each case converts the boxed value with CType. A value
                                        ' that cannot convert, such as 300 for an SByte column or
                                        ' text for a Double, throws, and the catch below writes
                                        ' NULL for that field only while the rest of the row is
                                        ' still written.
                                        Select Case localDBColumnType.DataType
                                            Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                                localBooleanValue = CType(valuesArray(Me.m_NumberOfWriteHeaderRows + valuesNumberOfRowIndex * (valuesNumberOfFields + 1) + columnIndex + 1), Boolean)
                                                If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                                    'booleans are written as an integer
                                                    If localBooleanValue = True Then
                                                        ' On the text path Booleans are written as the
                                                        ' literals 1 or 0; the bulk paths keep the Boolean
                                                        ' value.
                                                        writeSQLString.Append("1")
                                                    Else
                                                        writeSQLString.Append("0")
                                                    End If
                                                Else
                                                    WriteValues(WriteIndex) = localBooleanValue
                                                End If
                                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                                localDoubleValue = CType(valuesArray(Me.m_NumberOfWriteHeaderRows + valuesNumberOfRowIndex * (valuesNumberOfFields + 1) + columnIndex + 1), Double)
                                                ' NaN and infinities are not sent. They become 0
                                                ' when OEM_SetNaNToZero is set and NULL otherwise,
                                                ' and the column is marked as having an active
                                                ' data-type error.
                                                If Double.IsNaN(localDoubleValue) = True Or Double.IsInfinity(localDoubleValue) = True Then
                                                    BadWriteValue = True
                                                    If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                                        If OEM_SetNaNToZero = True Then
                                                            writeSQLString.Append("0")
                                                        Else
                                                            writeSQLString.Append("NULL")
                                                        End If
                                                    Else
                                                        If OEM_SetNaNToZero = True Then
                                                            WriteValues(WriteIndex) = 0
                                                        Else
                                                            WriteValues(WriteIndex) = DBNull.Value
                                                        End If
                                                    End If
                                                    ' The active-error list is keyed by the column index
                                                    ' as a string, for example "3", with the index as
                                                    ' the value; a column already listed is not added
                                                    ' again.
                                                    If Me.m_SystemErrorMultipleWriteDataTypeErrorActiveList.ContainsKey(CType(columnIndex, String)) = False Then
                                                        Me.m_SystemErrorMultipleWriteDataTypeErrorActiveList.Add(CType(columnIndex, String), columnIndex)
                                                    End If
                                                    ' Logged with the second argument True; the matching
                                                    ' recovery entry further down passes False for the
                                                    ' same column.
                                                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Multiple Write Data Type", columnIndex, "ClassDBConn: " & "MultipleWriteDataToFile" & ": " & "Value in field number " & columnIndex.ToString & " is NaN or Infinity in logging group " & Me.m_Name, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                    If LogFailed = True Then
                                                        localTempDataString.Append(ModuleCommon.CSVDelimiter & "value is NaN or Infinity")
                                                    End If
                                                Else
                                                    If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                                        ' InvariantCulture keeps a dot as the decimal
                                                        ' separator. On a machine whose culture uses a
                                                        ' comma, 1.5 would otherwise be written as 1,5 and
                                                        ' read as two SQL values.
                                                        writeSQLString.Append(localDoubleValue.ToString(Globalization.CultureInfo.InvariantCulture))
                                                    Else
                                                        WriteValues(WriteIndex) = localDoubleValue
                                                    End If
                                                End If

                                            Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                                localSingleValue = CType(valuesArray(Me.m_NumberOfWriteHeaderRows + valuesNumberOfRowIndex * (valuesNumberOfFields + 1) + columnIndex + 1), Single)
                                                ' Single values get the same NaN and infinity
                                                ' handling as the Double case, including the
                                                ' error-list entry and the zero-or-NULL choice.
                                                If Single.IsNaN(localSingleValue) = True Or Single.IsInfinity(localSingleValue) Then
                                                    BadWriteValue = True
                                                    If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                                        If OEM_SetNaNToZero = True Then
                                                            writeSQLString.Append("0")
                                                        Else
                                                            writeSQLString.Append("NULL")
                                                        End If
                                                    Else
                                                        If OEM_SetNaNToZero = True Then
                                                            WriteValues(WriteIndex) = 0
                                                        Else
                                                            WriteValues(WriteIndex) = DBNull.Value
                                                        End If
                                                    End If
                                                    If Me.m_SystemErrorMultipleWriteDataTypeErrorActiveList.ContainsKey(CType(columnIndex, String)) = False Then
                                                        Me.m_SystemErrorMultipleWriteDataTypeErrorActiveList.Add(CType(columnIndex, String), columnIndex)
                                                    End If
                                                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Multiple Write Data Type", columnIndex, "ClassDBConn: " & "MultipleWriteDataToFile" & ": " & "Value in field number " & columnIndex.ToString & " is NaN or Infinity in logging group " & Me.m_Name, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                    If LogFailed = True Then
                                                        localTempDataString.Append(ModuleCommon.CSVDelimiter & "value is NaN or Infinity")
                                                    End If
                                                Else
                                                    If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                                        writeSQLString.Append(localSingleValue.ToString(Globalization.CultureInfo.InvariantCulture))
                                                    Else
                                                        WriteValues(WriteIndex) = localSingleValue
                                                    End If
                                                End If
                                            Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                                localIntValue = CType(valuesArray(Me.m_NumberOfWriteHeaderRows + valuesNumberOfRowIndex * (valuesNumberOfFields + 1) + columnIndex + 1), Integer)
                                                If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                                    writeSQLString.Append(localIntValue.ToString)
                                                Else
                                                    WriteValues(WriteIndex) = localIntValue
                                                End If

                                            Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar, ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar
                                                localStringValue = CType(valuesArray(Me.m_NumberOfWriteHeaderRows + valuesNumberOfRowIndex * (valuesNumberOfFields + 1) + columnIndex + 1), String)
                                                If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                                    If Me.m_Provider = DBProviderTypes.mySQL Then
                                                        ' MySQL treats a backslash inside quotes as an
                                                        ' escape, so backslashes are doubled first and
                                                        ' single quotes doubled second. A value with one
                                                        ' backslash and one quote ends up with two of each,
                                                        ' wrapped in quotes.
                                                        writeSQLString.Append("'" & Replace(Replace(localStringValue, "\", "\\"), "'", "''") & "'")
                                                    Else
                                                        ' SQL Server only needs single quotes doubled, so
                                                        ' It's becomes 'It''s'.
                                                        writeSQLString.Append("'" & Replace(localStringValue, "'", "''") & "'")
                                                    End If
                                                Else
                                                    WriteValues(WriteIndex) = localStringValue
                                                End If

                                            Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                                Try
                                                    localDateValue = CType(valuesArray(Me.m_NumberOfWriteHeaderRows + valuesNumberOfRowIndex * (valuesNumberOfFields + 1) + columnIndex + 1), Date)
                                                    If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                                        If Me.m_Provider = DBProviderTypes.Oracle Then
                                                            ' Oracle has its own function for specifying a date format
                                                            writeSQLString.Append("TO_DATE('" & localDateValue.ToString("MM-dd-yyyy HH:mm:ss") & "','MM-DD-YYYY HH24:MI:SS')")
                                                        Else
                                                            ' Date values in the text use SQLDateFormat plus
                                                            ' .fff, keeping their milliseconds, unlike the row
                                                            ' timestamp when sub-second columns exist.
                                                            writeSQLString.Append("'" & localDateValue.ToString(ZalreZo.OASDataLog.SQLDateFormat & ".fff") & "'")
                                                        End If
                                                    Else
                                                        WriteValues(WriteIndex) = localDateValue
                                                    End If
                                                Catch
                                                    ' Rethrows so the conversion failure reaches the
                                                    ' field-level catch below, which writes the field as
                                                    ' NULL.
                                                    Throw
                                                End Try
                                            Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                                localLongValue = CType(valuesArray(Me.m_NumberOfWriteHeaderRows + valuesNumberOfRowIndex * (valuesNumberOfFields + 1) + columnIndex + 1), Long)
                                                If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                                    writeSQLString.Append(localLongValue.ToString)
                                                Else
                                                    WriteValues(WriteIndex) = localLongValue
                                                End If

                                            Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                                localShortValue = CType(valuesArray(Me.m_NumberOfWriteHeaderRows + valuesNumberOfRowIndex * (valuesNumberOfFields + 1) + columnIndex + 1), Short)
                                                If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                                    writeSQLString.Append(localShortValue.ToString)
                                                Else
                                                    WriteValues(WriteIndex) = localShortValue
                                                End If

                                            Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                localSByteValue = CType(valuesArray(Me.m_NumberOfWriteHeaderRows + valuesNumberOfRowIndex * (valuesNumberOfFields + 1) + columnIndex + 1), SByte)
                                                If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                                    writeSQLString.Append(localSByteValue.ToString)
                                                Else
                                                    WriteValues(WriteIndex) = localSByteValue
                                                End If
                                        End Select

                                        If LogFailed = True Then
                                            Try
                                                localTempDataString.Append(ModuleCommon.CSVDelimiter & valuesArray(Me.m_NumberOfWriteHeaderRows + valuesNumberOfRowIndex * (valuesNumberOfFields + 1) + columnIndex + 1).ToString)
                                            Catch
                                            End Try
                                        End If

                                        ' Only a clean value for a listed column logs recovery.
                                        ' The NaN case sets BadWriteValue, so a NaN field never
                                        ' clears its own entry.
                                        If BadWriteValue = False Then
                                            If Me.m_SystemErrorMultipleWriteDataTypeErrorActiveList.Count > 0 Then
                                                If Me.m_SystemErrorMultipleWriteDataTypeErrorActiveList.ContainsKey(CType(columnIndex, String)) = True Then
                                                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Multiple Write Data Type", columnIndex, "ClassDBConn: " & "MultipleWriteDataToFile" & ": " & "Value is valid in field number " & columnIndex.ToString & " for Data Type " & localDBColumnType.DataType.ToString & " in logging group " & Me.m_Name, False, False, "")
                                                    'the value is valid again, so remove it from the list so the error can be detected again in the future
                                                    Me.m_SystemErrorMultipleWriteDataTypeErrorActiveList.Remove(CType(columnIndex, String))
                                                End If
                                            End If
                                        End If

                                    Catch ex As Exception
                                        ' NULL value for any field with a failed value
                                        If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                            ' The failed field still takes its position, so the
                                            ' row keeps the same number of values as the column
                                            ' list.
                                            writeSQLString.Append("NULL")
                                        Else
                                            WriteValues(WriteIndex) = DBNull.Value
                                        End If
                                        ' Adds the column to the active list so that the next
                                        ' clean value for it triggers the recovery entry.
                                        If Not Me.m_SystemErrorMultipleWriteDataTypeErrorActiveList.ContainsKey(CType(columnIndex, String)) = True Then
                                            Me.m_SystemErrorMultipleWriteDataTypeErrorActiveList.Add(CType(columnIndex, String), columnIndex)
                                        End If
                                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Multiple Write Data Type", columnIndex, "ClassDBConn: " & "MultipleWriteDataToFile" & ": " & "Value in field number " & columnIndex.ToString & " is invalid for Data Type " & localDBColumnType.DataType.ToString & " in logging group " & Me.m_Name, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                        If LogFailed = True Then
                                            localTempDataString.Append(ModuleCommon.CSVDelimiter & "value is not in range of the data type")
                                        End If
                                    End Try
                                End If
                                ' WriteIndex and the comma flag advance for every field, including
                                ' NULL and failed ones, which keeps later values in their columns.
                                WriteIndex = WriteIndex + 1
                                localCommaRequired = True
                            Next

                            ' Only MySQL closes the row with a parenthesis; SQL Server rows are
                            ' bare SELECT lists.
                            If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                If Me.m_Provider = DBProviderTypes.mySQL Then
                                    writeSQLString.Append(")")
                                End If
                            ElseIf Me.m_Provider = DBProviderTypes.Oracle Then
                                ' add the row values to the column value lists
                                For WriteIndex = 0 To FieldsCount - 1
                                    ' Oracle rows are stored by column: slot i of this row is
                                    ' appended to list i. Every list therefore grows by one per
                                    ' accepted row, and all lists keep the same length.
                                    Me.m_AllOracleBulkValues(WriteIndex).Add(WriteValues(WriteIndex))
                                Next
                            Else
                                ' The whole WriteValues array is passed as the row's items, so its
                                ' length must match the table's column count.
                                Me.m_bulkCopyTable.Rows.Add(WriteValues)
                            End If

                            If LogFailed = True Then
                                OASLogs.LogCustomString(Me.m_Name, "Values: " & localTempDataString.ToString)
                            End If
                            ' A good row after an earlier row failure logs the OK entry once and
                            ' clears the flag.
                            If m_SystemErrorWrite7 = True Then
                                m_SystemErrorWrite7 = False
                                OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 007", 7, "ClassDBConn: " & "MultipleWriteDataToFile" & ": " & "OK for Individual DataRow: " & Me.m_Name, False, False, "")
                            End If
                        Catch ex As Exception
                            ' Any exception escaping a row aborts the whole batch: nothing is
                            ' executed, the bulk buffers are emptied, and code 2 is returned.
                            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 007", 7, "ClassDBConn: " & "MultipleWriteDataToFile" & ": " & "Error for Individual DataRow: " & Me.m_Name & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                            Me.m_SystemErrorWrite7 = True
                            If OASLogs.m_LogTransactionsDataLog Then
                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Me.m_Name Then
                                    If Me.m_UseMilliSecondFieldName = True Then
                                        OASLogs.LogCustomString(Me.m_Name, "****** Multiple Write Failed for Individual DataRow: " & "DateAndTime: " & AddHoursToDate(valueDateTime, Me.m_TimeStampOffsetHours).ToString(ZalreZo.OASDataLog.SQLDateFormat) & "." & valueMilliSeconds.ToString)
                                    Else
                                        OASLogs.LogCustomString(Me.m_Name, "****** Multiple Write Failed for Individual DataRow: " & "DateAndTime: " & AddHoursToDate(valueDateTime, Me.m_TimeStampOffsetHours).ToString(ZalreZo.OASDataLog.SQLDateFormat & ".fff"))
                                    End If
                                End If
                            End If
                            ' The statement text needs no clearing because the StringBuilder is
                            ' local to this call.
                            If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                                'remove all values - do not write values to database.
                            Else
                                If Me.m_Provider = DBProviderTypes.Oracle Then
                                    For Each BulkOneColumnSet In Me.m_AllOracleBulkValues.Values
                                        BulkOneColumnSet.Clear()
                                    Next
                                Else
                                    Me.m_bulkCopyTable.Rows.Clear()
                                End If
                            End If
                            If OASLogs.m_LogTransactionsDataLog Then
                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                                    OASLogs.LogCustomString("Data-Logging-Connections", "," & Me.m_DBConnectionNumber & "," & Me.m_Name & "," & "Multliple Record Write" & "," & "*** Error - Exception: " & ex.Message)
                                End If
                            End If
                            ReturnValue = 2 'Failure one row of data - go to single write process
                            GoTo EndPoint
                        End Try
                    End If
                End If
            Next


            'insert the data into the database when all of the values updates have been processed
            If Me.m_Provider = DBProviderTypes.mySQL Then
                ' Only MySQL gets its command text here; the statement holds every accepted row of
                ' the batch.
                m_mySQLBulkCmd.CommandText = writeSQLString.ToString()
            Else
                If Me.m_UseSQLBulkCopy = True And Me.m_Provider <> DBProviderTypes.Oracle Then
                    Me.m_bulkCopyTable.EndLoadData()
                End If
            End If

            Dim BulkOKFlag As Boolean
            BulkOKFlag = False
            ' The write runs only if at least one row was accepted. Otherwise the empty-batch
            ' branch below does the bookkeeping and returns 0.
            If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then
                If DoneHasValueuesOnce = True Then
                    BulkOKFlag = True
                End If
            Else
                If Me.m_Provider = DBProviderTypes.Oracle Then
                    ' The first Oracle list stands for all of them, because each accepted row adds
                    ' one value to every list.
                    If Me.m_AllOracleBulkValues(0).Count > 0 Then
                        BulkOKFlag = True
                    End If
                Else
                    If Me.m_bulkCopyTable.Rows.Count > 0 Then
                        BulkOKFlag = True
                    End If
                End If
            End If


            '*********************************Bulk Insert Occurs here
            If BulkOKFlag = True Then
                Try

                    ' Timing covers only the execute step, and the measured span feeds the
                    ' bulk-insert timing log near the end.
                    Dim StartBulkTime As DateTime = Date.Now
                    If Me.m_Provider = DBProviderTypes.mySQL Then
                        Me.m_mySQLBulkCmd.ExecuteNonQuery()
                    ElseIf Me.m_Provider = DBProviderTypes.Oracle Then
                        Dim localSQLCmd As Text.StringBuilder
                        Dim localListofColumnNames As List(Of String)
                        Dim columnName As String
                        Dim columnValueCount As Integer

                        ' Oracle without bulk copy skips straight to the post-write bookkeeping
                        ' without executing a statement.
                        If Me.m_UseSQLBulkCopy = False Then
                            GoTo BulkWriteDone
                        End If

                        localSQLCmd = New Text.StringBuilder
                        localListofColumnNames = New List(Of String)

                        ' one insert command with array bound parameters, one array of values per column
                        columnValueCount = 0
                        ' Each column's list becomes one array bound to the parameter at the same
                        ' position. The list is then cleared, so the reused lists start empty on
                        ' the next call.
                        For columnIndex = 0 To Me.m_AllOracleBulkValues.Count - 1

                            Dim AllValuesPerDBColumn = Me.m_AllOracleBulkValues(columnIndex)
                            Dim ParamDefinitionForColumn = Me.m_OracleDBSqlCmdInsertMult.Parameters(columnIndex)

                            ParamDefinitionForColumn.Value = AllValuesPerDBColumn.ToArray()

                            ' the number of values being bound
                            columnValueCount = AllValuesPerDBColumn.Count

                            'clear the list for the next use
                            AllValuesPerDBColumn.Clear()

                            localListofColumnNames.Add(ParamDefinitionForColumn.ParameterName)
                        Next

                        ' Builds the statement from the parameter names. Example: names A, B and C
                        ' give INSERT INTO t (A,B,C) VALUES (:A,:B,:C).
                        columnName = String.Join(",", localListofColumnNames)

                        localSQLCmd.Append("INSERT INTO " & Me.m_TableNameCompleteFinal & " (")
                        localSQLCmd.Append(columnName)
                        localSQLCmd.Append(") VALUES (")
                        localSQLCmd.Append(":" & columnName.Replace(",", ",:"))

                        localSQLCmd.Append(")")

                        ' StringBuilder.Replace edits the builder in place and returns it,
                        ' removing any comma directly before a closing parenthesis.
                        localSQLCmd = localSQLCmd.Replace(",)", ")")

                        ' ArrayBindCount is the number of rows in each bound array. It is taken
                        ' from the last column's count, which equals every other column's count.
                        Me.m_OracleDBSqlCmdInsertMult.ArrayBindCount = columnValueCount
                        Me.m_OracleDBSqlCmdInsertMult.CommandText = localSQLCmd.ToString

                        m_OracleDBSqlCmdInsertMult.Prepare()

                        Dim returnValueAC As Integer

                        returnValueAC = m_OracleDBSqlCmdInsertMult.ExecuteNonQuery

                        ' ExecuteNonQuery returns the affected row count; fewer than one means
                        ' nothing was inserted, and the batch is handed back with 1.
                        If returnValueAC < 1 Then
                            If OASLogs.m_LogTransactionsDataLog Then
                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                                    OASLogs.LogCustomString("Data-Logging-Connections", "," & Me.m_DBConnectionNumber & "," & Me.m_Name & "," & "Multliple Record Write" & "," & "*** Error - ExecuteNonQuery returned no results")
                                End If
                            End If
                            ReturnValue = 1  'connection fail go to buffer write
                            GoTo EndPoint
                        End If
                    Else 'SqlServer
                        If Me.m_UseSQLBulkCopy = True Then

                            ' With app locking on, each bulk copy runs inside an exclusive,
                            ' session-owned SQL Server application lock. The lock is on a resource
                            ' named by InstanceGUID and waits up to 60000 ms, so writers using the
                            ' same name take turns.
                            If Me.m_UseGetAppLock = True Then
                                ' The lock and release commands are built once and kept on the
                                ' instance. The connections table is locked while it is read, and
                                ' a command gets a connection only when that table holds this
                                ' connection number.
                                If m_SQLBulkLockCmd Is Nothing Then
                                    m_SQLBulkLockCmd = New SqlCommand
                                    SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                                        If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(Me.m_DBConnectionNumber) = True Then
                                            Dim dbConn As ClassSQLDatabaseConnection
                                            dbConn = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable(Me.m_DBConnectionNumber), ClassSQLDatabaseConnection)

                                            m_SQLBulkLockCmd.Connection = dbConn.SQLCn
                                            m_SQLBulkLockCmd.CommandType = CommandType.Text
                                            m_SQLBulkLockCmd.CommandText = "EXEC sp_getapplock @Resource = '" & ModuleCommon.InstanceGUID & "',@LockMode = 'Exclusive',@LockOwner = 'Session',@LockTimeout = 60000"
                                        End If
                                    End SyncLock
                                End If

                                If m_SQLBulkReleaseCmd Is Nothing Then
                                    m_SQLBulkReleaseCmd = New SqlCommand
                                    SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                                        If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(Me.m_DBConnectionNumber) = True Then
                                            Dim dbConn As ClassSQLDatabaseConnection
                                            dbConn = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable(Me.m_DBConnectionNumber), ClassSQLDatabaseConnection)

                                            m_SQLBulkReleaseCmd.Connection = dbConn.SQLCn
                                            m_SQLBulkReleaseCmd.CommandType = CommandType.Text
                                            m_SQLBulkReleaseCmd.CommandText = "EXEC sp_releaseapplock @Resource = '" & ModuleCommon.InstanceGUID & "',@LockOwner = 'Session'"
                                        End If
                                    End SyncLock
                                End If

                                m_SQLBulkLockCmd.ExecuteNonQuery()
                            End If
                            Dim retry As Boolean = True
                            Dim retryCounter As Integer = 0

                            ' Each attempt before the limit swallows its exception and sleeps; the
                            ' attempt at the limit is not wrapped, so its exception reaches the
                            ' catch below. Example: m_NumberOfRetries of 2 allows attempts at
                            ' counts 0 and 1 with waits, then a final one at 2. A value of 0 gives
                            ' one unwrapped attempt.
                            While retry = True
                                If retryCounter >= m_NumberOfRetries Then
                                    Me.m_bulkCopy.WriteToServer(Me.m_bulkCopyTable)
                                    Exit While
                                Else
                                    Try
                                        Me.m_bulkCopy.WriteToServer(Me.m_bulkCopyTable)
                                        Exit While
                                    Catch ex As Exception
                                    End Try
                                    ' m_RetryWaitTime is in seconds and is converted to
                                    ' milliseconds, so 2 gives a 2000 ms sleep between attempts.
                                    Threading.Thread.Sleep(CType(Me.m_RetryWaitTime * 1000, Integer))
                                End If
                                retryCounter = retryCounter + 1
                            End While

                            ' The table is emptied after a successful copy so the next call starts
                            ' with no rows.
                            Me.m_bulkCopyTable.Rows.Clear()

                            If Me.m_UseGetAppLock = True Then
                                ' On success the lock is released here; on failure the catch below
                                ' releases it.
                                m_SQLBulkReleaseCmd.ExecuteNonQuery()
                            End If

                        End If
                    End If
' Reached by falling through after any execute, and by the jump from Oracle without bulk copy.
BulkWriteDone:
                    Dim localStopTime As Date = Date.Now

                    ExecuteProcessTime = localStopTime.Subtract(StartBulkTime)
                    ' The count passed is the header's value count, which includes rows that were
                    ' skipped or rejected.
                    TestInstrumentation.IncrementDataLogPersisted(valuesNumberOfValues)

                    ' When the alarm state is set, one DB Logging Started alarm is queued under a
                    ' lock on the shared queue. It is stamped in UTC or local time to match
                    ' TimeStampIsUTC, and clearing the flag stops later successes from repeating
                    ' it.
                    If Me.m_LastAlarmState = True Then
                        If TimeStampIsUTC = True Then
                            localAlarmToQueue = New ClassAlarmToProcess(Me.m_Name & "_DataLogDB", "System", "DataLog", 0, Me.m_Name & " " & "DB Logging Started", False, 0, DateTime.UtcNow, 0, False, False)
                        Else
                            localAlarmToQueue = New ClassAlarmToProcess(Me.m_Name & "_DataLogDB", "System", "DataLog", 0, Me.m_Name & " " & "DB Logging Started", False, 0, Date.Now, 0, False, False)
                        End If
                        SyncLock OASAlarms.AlarmsToProcessQueue
                            OASAlarms.AlarmsToProcessQueue.Enqueue(localAlarmToQueue)
                        End SyncLock
                        Me.m_LastAlarmState = False
                    End If

                    ' Each set error flag gets one recovery entry, passed False, and is then
                    ' cleared, so a success reports each earlier failure's recovery only once. The
                    ' flags numbered 28 to 31 carry single-write messages but are cleared here as
                    ' well.
                    If Me.m_SystemErrorWrite8 = True Then
                        Me.m_SystemErrorWrite8 = False
                        OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 008", 8, "ClassDBConn: " & "MultipleWriteDataToFile" & ": " & Me.m_Name & " OK", False, False, "")
                    End If
                    If Me.m_SystemErrorWrite9 = True Then
                        Me.m_SystemErrorWrite9 = False
                        OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 009", 9, "ClassDBConn: " & "MultipleWriteDataToFile" & ": " & "WriteToServer" & " " & "Try: " & Me.m_Name & " OK", False, False, "")
                    End If
                    If Me.m_SystemErrorWrite28 = True Then
                        Me.m_SystemErrorWrite28 = False
                        OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 028", 28, "ClassDBConn: " & "SingleWriteDataToFile" & ": " & "First Write Try: " & Me.m_Name & " OK", False, False, "")
                    End If
                    If Me.m_SystemErrorWrite29 = True Then
                        Me.m_SystemErrorWrite29 = False
                        OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 029", 29, "ClassDBConn: " & "SingleWriteDataToFile" & ": " & "Logging Group" & ": " & Me.m_Name & " OK", False, False, "")
                    End If
                    If Me.m_SystemErrorWrite30 = True Then
                        Me.m_SystemErrorWrite30 = False
                        OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 030", 30, "ClassDBConn: " & "SingleWriteDataToFile" & ": " & "OK", False, False, "")
                    End If
                    If Me.m_SystemErrorWrite31 = True Then
                        Me.m_SystemErrorWrite31 = False
                        OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 031", 31, "ClassDBConn: " & "SingleWriteDataToFile" & ": " & "Success writing values", False, False, "")
                    End If

                Catch ex As Exception
                    Dim exceptIsInvalidName As Boolean

                    ' Set True and never changed, so every exception other than the schema-change
                    ' message takes the second branch.
                    exceptIsInvalidName = True
                    ' Any error from the release is ignored, so the classification below still
                    ' runs.
                    If Me.m_UseGetAppLock = True Then
                        Try
                            m_SQLBulkReleaseCmd.ExecuteNonQuery()
                        Catch
                        End Try
                    End If
                    ' SQL Server bulk rows are dropped so that the next call does not send these
                    ' rows again.
                    If Me.m_UseSQLBulkCopy = True And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                        Me.m_bulkCopyTable.Rows.Clear()
                    End If

                    ' A schema change on the target table returns 5. It is matched on the start of
                    ' the exception message, so the same words elsewhere in a message do not
                    ' match.
                    If ex.Message.StartsWith("Insert bulk failed due to a schema change of the target table") = True Then
                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 008", 8, "ClassDBConn: " & "MultipleWriteDataToFile" & ": " & Me.m_Name & " Buffering to RAM due to schema change. " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                        Me.m_SystemErrorWrite8 = True
                        If OASLogs.m_LogTransactionsDataLog Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                                OASLogs.LogCustomString("Data-Logging-Connections", "," & Me.m_DBConnectionNumber & "," & Me.m_Name & "," & "Multliple Record Write" & "," & "*** Error - Buffering to RAM due to schema change. " & ex.Message)
                            End If
                        End If
                        ReturnValue = 5
                        GoTo EndPoint
                    ElseIf exceptIsInvalidName = True Then
                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 009", 9, "ClassDBConn: " & "MultipleWriteDataToFile" & ": " & "Error In WriteToServer" & " " & "Try: " & Me.m_Name & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                        Me.m_SystemErrorWrite9 = True
                        If OASLogs.m_LogTransactionsDataLog Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Me.m_Name Then
                                OASLogs.LogCustomString(Me.m_Name, "MultipleWriteDataToFile: " & "Error In WriteToServer" & " " & "Try: " & Me.m_Name & " Exception: " & ex.Message)
                            End If
                        End If

                        ' check for field count mis match or schema issue, try to write single data values instead of multiple write.
                        Dim WriteFailureMessage As String = ex.Message.ToUpper
                        ' The upper-cased message is matched against substrings pointing at bad
                        ' data rather than a lost connection. A match leads to 4 or 2 depending on
                        ' m_WriteSingleAfterMultipleWriteFail; anything else gives 1. Example:
                        ' "Invalid column name" becomes INVALID COLUMN NAME and matches, and any
                        ' message containing NULL also matches.
                        If WriteFailureMessage.Contains("INDEX WAS OUT OF RANGE") = True OrElse WriteFailureMessage.Contains("INVALID COLUMN NAME") = True OrElse WriteFailureMessage.Contains("'NAN'") = True OrElse WriteFailureMessage.Contains("NULL") = True OrElse WriteFailureMessage.Contains("SQLDATETIME OVERFLOW") = True OrElse WriteFailureMessage.Contains("FAILED TO CONVERT PARAMETER") = True OrElse WriteFailureMessage.Contains("INVALID CHARACTER") = True OrElse WriteFailureMessage.Contains("THE SUPPLIED VALUE IS NOT A VALID INSTANCE") = True OrElse WriteFailureMessage.Contains("OVERFLOW ERROR") = True OrElse WriteFailureMessage.Contains("CANNOT BE CONVERTED TO TYPE") = True Then
                            If Me.m_WriteSingleAfterMultipleWriteFail = False Then
                                If OASLogs.m_LogTransactionsDataLog Then
                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                                        OASLogs.LogCustomString("Data-Logging-Connections", "," & Me.m_DBConnectionNumber & "," & Me.m_Name & "," & "Multliple Record Write" & "," & "*** Error - Single Write Try disabled, complete failure, Exception: " & ex.Message)
                                    End If
                                End If
                                ReturnValue = 4 'failed without single trys
                                GoTo EndPoint
                            Else
                                If OASLogs.m_LogTransactionsDataLog Then
                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                                        OASLogs.LogCustomString("Data-Logging-Connections", "," & Me.m_DBConnectionNumber & "," & Me.m_Name & "," & "Multliple Record Write" & "," & "*** Error - will try Single Write due to failure, Exception: " & ex.Message)
                                    End If
                                End If
                                ReturnValue = 2 'go to single write
                                GoTo EndPoint
                            End If
                        Else
                            ' Buffered for all other exeption failures
                            If OASLogs.m_LogTransactionsDataLog Then
                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                                    OASLogs.LogCustomString("Data-Logging-Connections", "," & Me.m_DBConnectionNumber & "," & Me.m_Name & "," & "Multliple Record Write" & "," & "*** Error - Exception: " & ex.Message)
                                End If
                            End If
                            ReturnValue = 1
                            GoTo EndPoint
                        End If
                    End If

                End Try
                '********************************* End of Main Write To Server bulk Insert area

                '************************************************3. Update LastLoggedDateTime values used with Buffer position tracking
                Try
                    ' Per-column timestamps are copied only after a write that did not throw.
                    ' Columns that got no value in this batch keep their older stored time.
                    For columnIndex = 0 To valuesNumberOfFields - 1
                        If localLastLoggedDateTime(columnIndex) <> Date.MinValue Then
                            Me.m_LastLoggedDateTime(columnIndex) = localLastLoggedDateTime(columnIndex)
                        End If
                    Next
                    If Me.m_SystemErrorWrite11 = True Then  'just so this does not constantly display the same error message.
                        Me.m_SystemErrorWrite11 = False
                        OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 011", 11, "ClassDBConn: " & "MultipleWriteDataToFile" & ": " & "Updating m_LastLoggedDateTime" & ": " & Me.m_Name & " OK", False, False, "")
                    End If
                Catch ex As Exception
                    ' If m_LastLoggedDateTime is shorter than the header's field count, an index
                    ' error is raised here. It is logged with both lengths and does not change the
                    ' return code.
                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 011", 11, "ClassDBConn: " & "MultipleWriteDataToFile" & ": " & "Error In updating m_LastLoggedDateTime" & ": " & Me.m_Name & " Exception: " & ex.Message & " - valuesNumberOfDBFields: " & valuesNumberOfFields.ToString() & " valuesNumberOfValues: " & valuesNumberOfValues.ToString() & " localLastLoggedDateTime Length: " & localLastLoggedDateTime.GetLength(0).ToString() & " m_LastLoggedDateTime Length: " & m_LastLoggedDateTime.GetLength(0).ToString(), False, False, "", New System.Diagnostics.StackFrame(0, True))
                    Me.m_SystemErrorWrite11 = True
                    If OASLogs.m_LogTransactionsDataLog Then
                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Me.m_Name Then
                            OASLogs.LogCustomString(Me.m_Name, "MultipleWriteDataToFile: " & "Error In updating m_LastLoggedDateTime" & ": " & Me.m_Name & " Exception: " & ex.Message & " - valuesNumberOfDBFields: " & valuesNumberOfFields.ToString() & " valuesNumberOfValues: " & valuesNumberOfValues.ToString() & " localLastLoggedDateTime Length: " & localLastLoggedDateTime.GetLength(0).ToString() & " m_LastLoggedDateTime Length: " & m_LastLoggedDateTime.GetLength(0).ToString())
                        End If
                    End If

                End Try

                ' there is no return value from the server, all values are assumed written.
                LastSuccessRowIndexOnFailure = valuesNumberOfValues - 1
            Else
                ' no values to write - update LastLoggedDateTime values used with Buffer positon tracking
                For columnIndex = 0 To valuesNumberOfFields - 1
                    ' When no row was processed, every entry here is the default Date value,
                    ' which is not copied.
                    If localLastLoggedDateTime(columnIndex) <> Date.MinValue Then
                        Me.m_LastLoggedDateTime(columnIndex) = localLastLoggedDateTime(columnIndex)
                    End If
                Next
                ' With zero values this is -1. When rows existed but were all skipped or rejected,
                ' it is the last index, the same as after a write.
                LastSuccessRowIndexOnFailure = valuesNumberOfValues - 1

                'Reset BulkData
                If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then

                Else
                    ' Clears any leftover bulk rows so the next call starts empty.
                    If Me.m_Provider = DBProviderTypes.Oracle Then
                        For Each BulkOneColumnSet In Me.m_AllOracleBulkValues.Values
                            BulkOneColumnSet.Clear()
                        Next
                    Else
                        Me.m_bulkCopyTable.Rows.Clear()
                    End If
                End If
                If OASLogs.m_LogTransactionsDataLog Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                        OASLogs.LogCustomString("Data-Logging-Connections", "," & Me.m_DBConnectionNumber & "," & Me.m_Name & "," & "Multliple Record Write" & "," & "Successful")
                    End If
                End If

                ' The empty batch returns 0 without checking the connection state or setting the
                ' confirmation tag.
                ReturnValue = 0
                GoTo EndPoint
            End If

            '*******************************************************************************************4. Check for database failure and write a test value to PLC if m_TagForErrors is not an empty string.
            If Me.m_ConnectionState <> ConnectionStateTypes.Open Then
                If Me.m_UseTagValueForErrors = True And Me.m_TagForErrors <> "" And Me.m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                    OASWriteTagValues.AddWriteValue(Me.m_TagForErrors, 12)
                    If OASLogs.m_LogTransactionsDataLog Then
                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Me.m_Name Then
                            OASLogs.LogCustomString(Me.m_Name, "****** Error Tag set to 12")
                        End If
                    End If
                End If

                If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then

                Else
                    If Me.m_Provider = DBProviderTypes.Oracle Then
                        For Each BulkOneColumnSet In Me.m_AllOracleBulkValues.Values
                            BulkOneColumnSet.Clear()
                        Next
                    Else
                        Me.m_bulkCopyTable.Rows.Clear()
                    End If
                End If
                If OASLogs.m_LogTransactionsDataLog Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                        OASLogs.LogCustomString("Data-Logging-Connections", "," & Me.m_DBConnectionNumber & "," & Me.m_Name & "," & "Multliple Record Write" & "," & "*** Error - connection is not open")
                    End If
                End If

                ReturnValue = 1
                GoTo EndPoint
            End If

            '***************************************************   Do the Remove Old Data process
            Dim localLastDayRemovedOK As Boolean
            localLastDayRemovedOK = False
            ' The delete becomes due once per day-of-month number, in UTC or local time per
            ' TimeStampIsUTC. Example: m_LastDayRemoved is 14 and today is the 15th, so the delete
            ' is due.
            If Me.m_RemoveOldData = True And Me.m_UseDateAndTimeField = True Then
                If TimeStampIsUTC = True Then
                    If Me.m_LastDayRemoved <> Date.UtcNow.Day Then
                        localLastDayRemovedOK = True
                    End If
                Else
                    If Me.m_LastDayRemoved <> Date.Now.Day Then
                        localLastDayRemovedOK = True
                    End If
                End If
            End If

            ' remove old data once a new day starts (UTC or local time) or when requested
            If Me.m_RemoveOldData = True And (localLastDayRemovedOK = True Or Me.m_RemoveOldDataRequested = True) And Me.m_UseDateAndTimeField = True Then
                ' m_LastDayRemoved is updated before queuing, so the delete is queued at most once
                ' per day unless a request flag asks for another.
                If Me.m_ConnectionState = ConnectionStateTypes.Open Then
                    If TimeStampIsUTC = True Then
                        Me.m_LastDayRemoved = Date.UtcNow.Day
                    Else
                        Me.m_LastDayRemoved = Date.Now.Day
                    End If
                    Select Case Me.m_Provider
                        Case DBProviderTypes.mySQL
                            localSQLCommand = "DELETE FROM " & Me.m_TableNameCompleteFinal
                            If TimeStampIsUTC = True Then
                                ' MySQL compares against the cutoff date formatted yyyy-MM-dd,
                                ' which it reads as midnight of that day. With m_RemoveOldDataDays
                                ' at 30, rows before midnight 30 days back are removed.
                                localSQLCommand = localSQLCommand & " WHERE " & CStr(m_CompleteFieldNames(Me.m_DateTimeFieldName)) & " < '" & Date.UtcNow.AddDays(-m_RemoveOldDataDays).ToString("yyyy-MM-dd") & "'"
                            Else
                                localSQLCommand = localSQLCommand & " WHERE " & CStr(m_CompleteFieldNames(Me.m_DateTimeFieldName)) & " < '" & Date.Now.AddDays(-m_RemoveOldDataDays).ToString("yyyy-MM-dd") & "'"
                            End If
                        Case DBProviderTypes.Oracle
                            localSQLCommand = "DELETE FROM " & Me.m_TableNameCompleteFinal
                            If TimeStampIsUTC = True Then
                                ' Oracle gets the cutoff truncated to midnight through .Date and
                                ' parsed by TO_DATE with a matching format mask.
                                localSQLCommand = localSQLCommand & " WHERE " & CStr(m_CompleteFieldNames(Me.m_DateTimeFieldName)) & " < TO_DATE('" & Date.UtcNow.AddDays(-m_RemoveOldDataDays).Date.ToString("MM-dd-yyyy HH:mm:ss") & "','MM-DD-YYYY HH24:MI:SS')"  ' oracle unique syntax.
                            Else
                                localSQLCommand = localSQLCommand & " WHERE " & CStr(m_CompleteFieldNames(Me.m_DateTimeFieldName)) & " < TO_DATE('" & Date.Now.AddDays(-m_RemoveOldDataDays).Date.ToString("MM-dd-yyyy HH:mm:ss") & "','MM-DD-YYYY HH24:MI:SS')"  ' oracle unique syntax.
                            End If
                        Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer
                            localSQLCommand = "DELETE FROM " & Me.m_TableNameCompleteFinal
                            If TimeStampIsUTC = True Then
                                ' SQL Server gets the cutoff formatted with
                                ' OASDataLog.SQLShortDateFormat, in UTC here and in local time in
                                ' the other branch.
                                Dim s As String = Date.UtcNow.AddDays(-m_RemoveOldDataDays).ToString(OASDataLog.SQLShortDateFormat)
                                localSQLCommand = localSQLCommand & " WHERE " & CStr(m_CompleteFieldNames(Me.m_DateTimeFieldName)) & " < '" & s & "'"
                            Else
                                localSQLCommand = localSQLCommand & " WHERE " & CStr(m_CompleteFieldNames(Me.m_DateTimeFieldName)) & " < '" & Date.Now.AddDays(-m_RemoveOldDataDays).ToString(OASDataLog.SQLShortDateFormat) & "'"
                            End If
                    End Select

                    ' Add the SQL Statement to the async database delete queue
                    ZalreZo.m_OPCSystemsDatabase.DatebaseDeleteQueue.Enqueue(New ClassDBDelete(Me.m_ConnectionString, localSQLCommand, Me.m_Name, Me.m_Provider, Me.m_OracleUseTNSNamesFile, Me.m_OracleTNSNamesFolder))

                    ' The manual request is cleared only after the statement is queued, and only
                    ' while the connection is open.
                    m_RemoveOldDataRequested = False
                End If
            End If

            ' The confirmation tag is set True only when it is enabled and named and confirmation
            ' on buffering is off.
            If Me.m_UseTagValueForConfirmation = True And Me.m_TagForConfirmation <> "" And Me.m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                OASWriteTagValues.AddWriteValue(Me.m_TagForConfirmation, True)
                If OASLogs.m_LogTransactionsDataLog Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Me.m_Name Then
                        OASLogs.LogCustomString(Me.m_Name, "ClassDBConn:" & "MultipleWriteDataToFile" & ": " & "Confirmation Tag set to True")
                    End If
                End If
            End If

            ' clean up the value collections for the next call
            If Me.m_Provider = DBProviderTypes.mySQL Or (Me.m_UseSQLBulkCopy = False And (Me.m_Provider = DBProviderTypes.SQLServer Or Me.m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then

            Else
                ' Clears the bulk buffers again. They are normally already empty after execution,
                ' so this only guards the next call.
                If Me.m_Provider = DBProviderTypes.Oracle Then
                    For Each BulkOneColumnSet In Me.m_AllOracleBulkValues.Values
                        BulkOneColumnSet.Clear()
                    Next
                Else
                    Me.m_bulkCopyTable.Rows.Clear()
                End If
            End If
            ' Reports recovery from a previous main exception once, then clears the flag.
            If Me.m_SystemErrorWrite12 = True Then
                Me.m_SystemErrorWrite12 = False
                OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 012", 12, "ClassDBConn: " & "MultipleWriteDataToFile" & ": " & "Main OK", False, False, "")
            End If
            ' The timing header is written once, while DBLogBulkInsertTimimg_WrittenOnce stays
            ' True. Each call then records the execute time and the time per value, so 250 ms for
            ' 50 values logs 250 and 5.
            If DBLogBulkInsertTimimg = True Then
                If DBLogBulkInsertTimimg_WrittenOnce = False Then
                    DBLogBulkInsertTimimg_WrittenOnce = True
                    OASLogs.LogCustomString("BulkInsertTiming", Nothing, CSVDelimiter & "Logging Group" & CSVDelimiter & "Provider" & CSVDelimiter & "Number of Rows" & CSVDelimiter & "Execute Query Time" & CSVDelimiter & "MS / Row")
                End If
                Dim localExecuteTime As Double = ExecuteProcessTime.TotalMilliseconds
                Dim localExecuteTimePerRow As Double = 0
                If valuesNumberOfValues > 0 Then
                    localExecuteTimePerRow = localExecuteTime / (valuesNumberOfValues)
                End If
                OASLogs.LogCustomString("BulkInsertTiming", Nothing, CSVDelimiter & SetName & CSVDelimiter & m_Provider.ToString & CSVDelimiter & valuesNumberOfValues.ToString & CSVDelimiter & localExecuteTime.ToString("0") & CSVDelimiter & localExecuteTimePerRow.ToString)
            End If

            If OASLogs.m_LogTransactionsDataLog Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                    OASLogs.LogCustomString("Data-Logging-Connections", "," & Me.m_DBConnectionNumber & "," & Me.m_Name & "," & "Multliple Record Write" & "," & "Successful")
                End If
            End If

            ReturnValue = 0

        Catch ex As Exception

            ' Any exception not caught closer in, such as a header value CInt cannot convert, ends
            ' here with code 1.
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 012", 12, "ClassDBConn: " & "MultipleWriteDataToFile" & ": " & "Main Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            Me.m_SystemErrorWrite12 = True
            If OASLogs.m_LogTransactionsDataLog Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                    OASLogs.LogCustomString("Data-Logging-Connections", "," & Me.m_DBConnectionNumber & "," & Me.m_Name & "," & "Multliple Record Write" & "," & "*** Error - Main Exception: " & ex.Message)
                End If
            End If
            ReturnValue = 1
        End Try

' Every exit, including all GoTo jumps, returns the code set before it; no cleanup runs here.
EndPoint:

        Return ReturnValue
    End Function

End Class
