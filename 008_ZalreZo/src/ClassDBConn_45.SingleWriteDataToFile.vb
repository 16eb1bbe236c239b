' Writes a buffered batch of rows, packed into one flat object array, to the configured table
' through the connection registered under m_DBConnectionNumber. Each row takes one of two paths.
' The update-first path finds the existing record, sets its values and may fall back to an insert.
' The insert path turns a key or duplicate error into an update of the record with the same
' timestamp. LastSuccessRowIndexOnFailure records the last row that needs no retry. An
' unrecoverable error marks the connection failed, drops it from the shared table and returns
' False; a finished batch then triggers old-row removal, the confirmation tag and alarm clearing.
Partial Friend Class ClassDBConn_45
    Inherits ClassEnumerations_45


    ''' <summary>
    ''' valuesArray starts with a header: slot 2 must hold 1, slot 3 holds the row count, and slot 4
    ''' holds the field count, which must match m_Fields. From m_NumberOfWriteHeaderRows on, each
    ''' row has a block of FieldCount + 1 slots: the timestamp first, then one value per field,
    ''' where Nothing means a missing value. Rows up to FailureRowIndex are skipped, and updateArray
    ''' is indexed by row. The function returns True only when the batch finishes and
    ''' m_ConnectionState is still Open at the end.
    ''' </summary>
    Private Function SingleWriteDataToFile(ByVal valuesArray() As Object, ByVal FailureRowIndex As Integer, ByRef LastSuccessRowIndexOnFailure As Integer, ByVal UseUniqueDateTime As Boolean, ByVal updateArray() As ClassUpdateQuery_45, ByVal AtLeastOneRecordHasUpdateQuery As Boolean, ByVal localHigestTransactionID As Integer) As Boolean

        Dim RowCount As Integer
        Dim FieldCount As Integer
        Dim i As Integer
        Dim FoundUniqueDateTime As Boolean
        Dim FieldCurrentIndex As Integer
        Dim tTransactionID As Integer
        Dim tValuesDateTime As Date
        Dim tValuesDateTimeNanoSeconds As Date
        Dim tValuesDateTimefromChartRows As Date
        Dim tMilliSeconds As Long
        Dim tMicroSeconds As Long
        Dim tNanoSeconds As Long
        Dim tBoolean As Boolean
        Dim tDouble As Double
        Dim tSingle As Single
        Dim tInteger As Integer
        Dim tString As String
        Dim tDateTime As Date
        Dim tLongInteger As Long
        Dim tShortInteger As Short
        Dim tSByteInteger As SByte
        Dim LocalAllValuesMissing As Boolean
        Dim UpdateString As String
        Dim insertFieldNames As Integer

        Dim CurrentNewRowIndex As Integer

        Dim FilterDefinition As MongoDB.Driver.FilterDefinition(Of MongoDB.Bson.BsonDocument) = Nothing
        Dim tValues As Dictionary(Of String, Object)
        Dim tMilliSecondValues As Dictionary(Of String, Long)

        Dim RecordsAffected As Integer

        Dim InsertError As Boolean

        Dim CurrentColumnsInTable As List(Of TableColumn)

        Dim LogString As System.Text.StringBuilder

        Dim NeedsFailureStateSet As Boolean

        Dim tStartAddingFields As Integer

        Dim ReadExecutionCount As Integer

        Dim valueForTimeThatIsListedAsNull As String

        Dim tExceptionMessage As String
        Dim tUseSingleWriteDataToFile As Boolean

        ' The parameter is passed ByVal, so this increment stays inside the call. The resulting
        ' value is the single transaction ID used for every row of the batch. It appears both in
        ' the DBTransactionID SET entry of the update path and in the value dump logged after a
        ' failed insert.
        localHigestTransactionID += 1

        ' Every failure path inside logs and returns False. The outer catch at the very end
        ' handles any exception that escapes the inner handlers, logs it as step 45 and also
        ' returns False.
        Try

            ' When closing is flagged, the batch is abandoned before any counter or state changes.
            ' LastSuccessRowIndexOnFailure keeps whatever value the caller passed, so no row is
            ' reported as written.
            If FlagForClosing = True Then
                Return False
            End If

            ' The timestamp-uniqueness check is switched off for the three narrow logging types;
            ' for every other type the caller's choice stands. Because UseUniqueDateTime is ByVal,
            ' only the local copy changes. Both the per-row uniqueness check and the duplicate-key
            ' update path read that local copy later.
            If UseUniqueDateTime = True Then
                If (m_LoggingType = LoggingTypeTypes_45.ContinuousNarrow) Or
                                (m_LoggingType = LoggingTypeTypes_45.DataChangeNarrow) Or
                                (m_LoggingType = LoggingTypeTypes_45.EventDrivenNarrow) Then
                    UseUniqueDateTime = False
                End If
            End If

            ' ReadExecutionCount is reset for each call and then set to step numbers as a row's
            ' write advances. This lets the per-row catch report which stage threw.
            m_WriteExecutionCount += 1
            ReadExecutionCount = 0

            LocalAllValuesMissing = False

            FieldCurrentIndex = 0

            CurrentNewRowIndex = 0

            NeedsFailureStateSet = False

            UpdateString = ""

            FilterDefinition = Nothing

            ' Both dictionaries are created once per call and cleared at the start of every row.
            ' tValues collects column-name to SQL-literal pairs for a SET clause.
            ' tMilliSecondValues collects the sub-second column values that an insert turns into
            ' extra columns.
            tValues = New Dictionary(Of String, Object)

            tMilliSecondValues = New Dictionary(Of String, Long)

            InsertError = False

            tUseSingleWriteDataToFile = False

            tStartAddingFields = 0

            If m_EnableTransactionIDProcessing = True Then
                FieldCurrentIndex = FieldCurrentIndex + 1
            End If

            If m_UseDateAndTimeField = True Then
                FieldCurrentIndex = FieldCurrentIndex + 1
            End If

            If m_UseMilliSecondFieldName = True Then
                FieldCurrentIndex = FieldCurrentIndex + 1
            End If

            If m_UseMicroSecondFieldName = True Then
                FieldCurrentIndex = FieldCurrentIndex + 1
            End If

            If m_UseNanoSecondFieldName = True Then
                FieldCurrentIndex = FieldCurrentIndex + 1
            End If

            InsertError = False

#Disable Warning BC42016 ' Conversion from 'Object' to 'Integer' may fail at runtime

            ' Header parsing has its own handler, so a malformed header only sets InsertError. No
            ' row is written afterwards, but the end-of-batch steps after the row loop still run.
            Try
                tTransactionID = CType(valuesArray(0), Integer)
                tTransactionID = CType(valuesArray(1), Integer)
                ' Slot 2 must equal 1; any other value marks the whole array as unusable, and no
                ' row of it is written.
                insertFieldNames = CType(valuesArray(2), Integer)
                'Grab total number of records in this array
                RowCount = CType(valuesArray(3), Integer)
                ' FieldCount also sets the row stride: each row takes FieldCount + 1 slots. It
                ' must therefore equal the number of configured m_Fields, or every offset computed
                ' below would point at the wrong value.
                FieldCount = CType(valuesArray(4), Integer)

                If insertFieldNames <> 1 Then
                    InsertError = True
                End If

                If RowCount < 1 Then
                    InsertError = True
                End If

                If FieldCount <> m_Fields.GetLength(0) Then
                    InsertError = True
                End If

                ' Forcing RowCount to 0 makes the row loop run zero times. The method then goes on
                ' to the connection-state check and can still return True, with nothing written
                ' and LastSuccessRowIndexOnFailure untouched.
                If InsertError = True Then
                    RowCount = 0
                End If

                ' Transaction logging works the same way throughout. Output is produced only when
                ' transaction logging is enabled and the group filter is either empty, meaning all
                ' groups, or equal to this group's m_DBName.
                If OASLogs.m_LogTransactionsDataLog = True Then
                    If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName) Then
                        OASLogs.LogCustomString(m_DBName, "ClassDBConn:SingleWriteDataToFile Number of Values " & RowCount.ToString, Nothing)
                    End If
                End If

                ' Recovery flags work the same way throughout. Each m_SystemErrorWriteNN flag is
                ' set when its step logs an error. The next time the step passes, it logs one
                ' matching non-error OK entry and clears the flag, so the log shows when the
                ' condition ended.
                If m_SystemErrorWrite13 = True Then
                    m_SystemErrorWrite13 = False
                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 013", 13, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " OK", False, False, "")
                End If

            Catch ex As Exception

                ' A header slot that cannot convert to Integer ends up here. InsertError then
                ' keeps every row from being written. If RowCount was already read, the rows are
                ' still visited but each one is skipped.
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 013", 13, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " Exception 01: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                m_SystemErrorWrite13 = True
                InsertError = True

            End Try

            ' Flag 46 is cleared at the start of each call with a non-error entry. This re-arms
            ' the InfluxDB null-Boolean rejection message, so it is logged at most once per call
            ' rather than once per rejected row.
            If m_SystemErrorWrite46 = True Then
                m_SystemErrorWrite46 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - InfluxDB", 46, "InfluxDB does not allow null values for Booleans.", False, False, "")
            End If

            ' LogString gathers trace text only while transaction logging applies. Several paths
            ' start a fresh builder before they append, so a trace normally covers one row.
            LogString = New System.Text.StringBuilder

            Try

                ' Each iteration handles one buffered row. A Return False inside the loop abandons
                ' the remaining rows. LastSuccessRowIndexOnFailure then stays at the last row that
                ' was written or deliberately discarded.
                For RowIndex As Integer = 0 To RowCount - 1

                    'Init the query string to ""
                    UpdateString = ""
                    tValues.Clear()
                    tMilliSecondValues.Clear()

                    'Check to see if already successful writing into database

#Disable Warning BC42016 ' Conversion from 'Object' to 'Date' may fail at runtime
                    ' Rows at or below FailureRowIndex were handled by an earlier attempt and are
                    ' skipped; passing -1 processes every row. For example, FailureRowIndex = 2
                    ' with RowCount = 5 processes rows 3 and 4 only.
                    If RowIndex > FailureRowIndex Then

                        Try
                            ' Row r's timestamp sits at m_NumberOfWriteHeaderRows + r *
                            ' (FieldCount + 1), and its field f at that base + f + 1. If
                            ' m_NumberOfWriteHeaderRows is 5 and FieldCount is 3, row 2 starts at
                            ' 13 and its field 1 is at 15. InsertError is never cleared inside the
                            ' loop, so once set, this row and every later row skip both the
                            ' timestamp read and the write.
                            If InsertError = False Then
                                'Set the Date and Time
                                tValuesDateTime = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + 0)
                                ' A Date tick is 100 ns, so Ticks Mod 10 is the 100 ns digit and
                                ' Ticks Mod 10000 is the ticks within the current millisecond. For
                                ' a time ending in .1234567 s: Millisecond is 123 and Ticks Mod
                                ' 10000 is 4567. The 100 ns digit is 7, so the microseconds are
                                ' (4567 - 7) / 10 = 456 and tNanoSeconds becomes 700.
                                If m_UseMilliSecondFieldName Or m_UseMicroSecondFieldName Or m_UseNanoSecondFieldName Then
                                    tNanoSeconds = tValuesDateTime.Ticks Mod 10
                                    tMicroSeconds = CLng((tValuesDateTime.Ticks Mod 10000 - tNanoSeconds) / 10)
                                    tMilliSeconds = tValuesDateTime.Millisecond
                                    tNanoSeconds = tNanoSeconds * 100
                                    ' When RowTimeKeepsMilliseconds is False, the milliseconds are
                                    ' taken out of the Date used for the timestamp column, because
                                    ' the separate sub-second columns carry them. Ticks below one
                                    ' millisecond remain, so .1234567 becomes .0004567.
                                    If RowTimeKeepsMilliseconds = True Then
                                        tValuesDateTimeNanoSeconds = tValuesDateTime
                                    Else
                                        tValuesDateTimeNanoSeconds = tValuesDateTime.AddMilliseconds(-tMilliSeconds)
                                    End If
                                Else
                                    ' Without any sub-second column, the timestamp keeps its full
                                    ' precision and the sub-second variables are not refreshed for
                                    ' this row.
                                    tValuesDateTimeNanoSeconds = tValuesDateTime
                                End If

                                tValuesDateTimefromChartRows = tValuesDateTimeNanoSeconds

                                'Check For Unique Date And Time Based Record
                                If UseUniqueDateTime = True Then
                                    FoundUniqueDateTime = False

                                    'First check to make sure that this doesn't already exist in the database
                                    'If it has already been entered, don't put it in the database
                                    Try
                                        ' The row counts as new as soon as any entry of
                                        ' m_LastLoggedDateTime differs from the row's timestamp.
                                        ' It is treated as already logged only when every entry
                                        ' equals that timestamp, or when the array has no entries.
                                        For i = 0 To m_LastLoggedDateTime.GetLength(0) - 1
                                            If m_LastLoggedDateTime(i) <> tValuesDateTime Then
                                                FoundUniqueDateTime = True
                                                Exit For
                                            End If
                                        Next i

                                        If m_SystemErrorWrite14 = True Then
                                            m_SystemErrorWrite14 = False
                                            OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 014", 14, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " OK", False, False, "")
                                        End If

                                    Catch ex As Exception

                                        ' A failure while comparing logged times is treated like a
                                        ' bad row. InsertError stops the rest of the batch, and
                                        ' m_NeedsClearTableSystemErrors is raised, as it is with
                                        ' every error logged in this method.
                                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 014", 14, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " Exception 22: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                        m_SystemErrorWrite14 = True
                                        m_NeedsClearTableSystemErrors = True
                                        InsertError = True

                                    End Try

                                    ' A row judged already logged sets InsertError. That skips not
                                    ' only this row but every later row of the batch, and none of
                                    ' them is reported through LastSuccessRowIndexOnFailure.
                                    If FoundUniqueDateTime = False Then
                                        'This record already exists based on date and time, not creating the record again
                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                            If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName) Then
                                                OASLogs.LogCustomString(m_DBName, "No Unique Date And Time Found valuesDateTime_MS: " & tValuesDateTime.ToString(OASDataLog.SQLDateFormat & ".fff"), Nothing)
                                            End If
                                        End If
                                        InsertError = True
                                    End If

                                End If
                            End If

                            If m_SystemErrorWrite15 = True Then
                                m_SystemErrorWrite15 = False
                                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 015", 15, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " OK", False, False, "")
                            End If

                        Catch ex As Exception

                            ' A timestamp slot that does not convert to Date lands here.
                            ' InsertError then skips this row and every row after it in the batch.
                            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 015", 15, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " Exception 04: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                            m_SystemErrorWrite15 = True
                            m_NeedsClearTableSystemErrors = True
                            InsertError = True

                        End Try

                        Try

                            ' ReadExecutionCount records progress through the write: 1 to 3 during
                            ' the decision, 4 and 6 on the update path, 7 and 8 on the insert
                            ' path, and 9 and 10 at the end. The catch below uses it to name the
                            ' step that threw.
                            ReadExecutionCount = 1

                            If InsertError = False Then

                                ReadExecutionCount = 2

                                Dim doAUpdate As Boolean

                                doAUpdate = False
                                Dim doUpdateInsteadOfInsert As Boolean

                                doUpdateInsteadOfInsert = False

                                ReadExecutionCount = 3

                                ' An update is attempted when m_UpdateFirst is set, or when some
                                ' row of the batch carries an update query and stored-procedure
                                ' logging is off. Otherwise the row goes straight to the insert
                                ' path.
                                If m_UpdateFirst = True Or (AtLeastOneRecordHasUpdateQuery = True And m_StoredProcedureLogging = False) Then

                                    ' m_UpdateFirst takes precedence. The record is located by the
                                    ' first configured field's value, and doUpdateInsteadOfInsert
                                    ' stays False, so any per-row queries in updateArray are
                                    ' ignored for this row.
                                    If m_UpdateFirst = True Then

                                        'Set Do update to True
                                        doAUpdate = True

                                    ElseIf AtLeastOneRecordHasUpdateQuery = True Then

                                        ' The length check keeps a short or missing updateArray
                                        ' from throwing. Such a row keeps doAUpdate False and is
                                        ' written by the insert path.
                                        If updateArray IsNot Nothing AndAlso updateArray.GetLength(0) > RowIndex Then
                                            ' A per-row query is used only when enabled and its
                                            ' text is neither empty nor the literal '?????'. Only
                                            ' then are both flags set, which sends the row into
                                            ' the query-driven update.
                                            If (updateArray(RowIndex).UseUpdate = True) And (updateArray(RowIndex).QueryString <> "?????") And (updateArray(RowIndex).QueryString <> "") Then
                                                doAUpdate = True
                                                doUpdateInsteadOfInsert = True
                                            End If
                                        End If

                                    End If

                                End If

                                ' On the update path, the code reads the existing record, builds a
                                ' SET list from this row and runs the UPDATE. It then decides
                                ' whether to insert instead, either because nothing was updated or
                                ' because the update failed.
                                If doAUpdate = True Then

                                    ReadExecutionCount = 4

                                    Try
                                        ' The trace line only reports which kind of update is
                                        ' about to run; it does not affect the update itself.
                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                            If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName) Then
                                                If doUpdateInsteadOfInsert = True Then
                                                    If updateArray(RowIndex).QueryString <> "" Then
                                                        OASLogs.LogCustomString(m_DBName, "ClassDBConn: SingleWriteDataToFile: Calling To Update Existing Record: QueryString: " & updateArray(RowIndex).QueryString, Nothing)
                                                    Else
                                                        OASLogs.LogCustomString(m_DBName, "ClassDBConn: SingleWriteDataToFile: Calling To Update Existing Record: QueryString is blank", Nothing)
                                                    End If
                                                Else
                                                    OASLogs.LogCustomString(m_DBName, "ClassDBConn: SingleWriteDataToFile: Calling To Update Existing Record: updateArray is not used", Nothing)
                                                End If
                                            End If
                                        End If

                                        ' tStartAddingFields selects the first field copied into
                                        ' the SET list. It is 0 for a row-specific query, whose
                                        ' WHERE text comes from the query. It is 1 for a key-based
                                        ' update, where field 0 supplies the WHERE key and is
                                        ' therefore not rewritten.
                                        If doUpdateInsteadOfInsert = True Then
                                            If AtLeastOneRecordHasUpdateQuery = True And updateArray(RowIndex).UseUpdate = True Then
                                                tStartAddingFields = 0
                                            Else
                                                'Need to skip the dateandtime field which is 1st in the list, need to look at fields after the dateandtime field
                                                tStartAddingFields = 1
                                            End If
                                        Else
                                            'Need to skip the dateandtime field which is 1st in the list, need to look at fields after the dateandtime field
                                            ' This is always the case when it is false
                                            tStartAddingFields = 1
                                        End If

                                        Try

                                            ' The connection is looked up afresh from the shared
                                            ' table for each row. GetTable is called whenever the
                                            ' connection's current table is unnamed or differs
                                            ' from m_TableNameComplete, so the column list read
                                            ' next belongs to this group's table.
                                            localNoSQLDatabaseConnection = DatabaseConnectionsHastable_45(m_DBConnectionNumber)
                                            If String.IsNullOrEmpty(localNoSQLDatabaseConnection.DBTable.TableName) = True Or localNoSQLDatabaseConnection.DBTable.TableName.Equals(m_TableNameComplete) = False Then
                                                localNoSQLDatabaseConnection.GetTable(m_TableNameComplete, 1)
                                            End If

                                            ' The table's column list is captured after any
                                            ' GetTable refresh and handed to both read calls
                                            ' below.
                                            CurrentColumnsInTable = localNoSQLDatabaseConnection.ColumnsInTable

                                            Dim localDataList As List(Of Dictionary(Of String, Object)) = Nothing
                                            Dim localDataDictionary As New Dictionary(Of String, Object)
                                            Dim replaceGuidString As Boolean

                                            Try

                                                replaceGuidString = False

                                                ' At this point UpdateString holds only the WHERE
                                                ' part: either the row's own query text, or ' WHERE
                                                ' <field 0 name> = <row value of field 0>'. With
                                                ' table T, field 0 named Id and a value of 42, the
                                                ' finished SELECT is 'Select * FROM T WHERE Id =
                                                ' 42'. The key value is inserted through ToString
                                                ' without quotes.
                                                If doUpdateInsteadOfInsert = True Then

                                                    If updateArray(RowIndex).UseUpdate Then

                                                        UpdateString = UpdateString & " " & updateArray(RowIndex).QueryString

                                                    Else

                                                        UpdateString = UpdateString & " WHERE " & m_Fields(0).DBFieldName & " = " & valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + 1).ToString

                                                    End If

                                                Else

                                                    UpdateString = UpdateString & " WHERE " & m_Fields(0).DBFieldName & " = " & valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + 1).ToString

                                                End If

                                                ' The SELECT prefix is later swapped for 'Update '.
                                                ' The text 'Select * FROM ' therefore has to stay
                                                ' exactly as written here, spacing included, for
                                                ' that replacement to find it.
                                                UpdateString = "Select * FROM " & m_TableNameComplete & UpdateString

                                                Select Case m_Provider
                                                    ' For MongoDB the SQL text is not used for the
                                                    ' lookup. A filter document is built instead, either
                                                    ' parsed from the row's query or as an equality
                                                    ' filter on field 0 with the row's raw value.
                                                    Case DBProviderTypes_45.MongoDB

                                                        Dim FilterDefinitionVariable As List(Of MongoDB.Bson.BsonDocument)

                                                        If doUpdateInsteadOfInsert = True Then
                                                            If updateArray(RowIndex).UseUpdate = True Then
                                                                FilterDefinition = CType(localNoSQLDatabaseConnection, ClassMongoDatabaseConnection_45).ParseForMongoDBQueryClause(updateArray(RowIndex).QueryString)
                                                                ' A query that cannot be parsed ends the whole batch
                                                                ' with False. This happens without marking the
                                                                ' connection failed, without removing it, and
                                                                ' without reporting the row through
                                                                ' LastSuccessRowIndexOnFailure.
                                                                If FilterDefinition Is Nothing Then
                                                                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "ParseForMongoDB", 1, "ClassDBConn: ParseForMongoDBQueryClause: Logging Group: " & m_DBName & " : QueryString was Nothing", False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                                    Return False
                                                                End If
                                                            Else
                                                                FilterDefinition = DirectCast(localNoSQLDatabaseConnection, ClassMongoDatabaseConnection_45) _
                                                                    .BsonDocFilter("EQ", m_Fields(0).DBFieldName, valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + 1))
                                                            End If
                                                        Else
                                                            FilterDefinition = DirectCast(localNoSQLDatabaseConnection, ClassMongoDatabaseConnection_45) _
                                                                    .BsonDocFilter("EQ", m_Fields(0).DBFieldName, valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + 1))
                                                        End If
                                                        ' Find applies the filter to the collection and
                                                        ' ToList reads every match. GetTableData converts
                                                        ' the matches into the same list-of-dictionaries
                                                        ' type the SQL reader returns, so the code below
                                                        ' treats both providers the same way.
                                                        FilterDefinitionVariable = MongoDB.Driver.IAsyncCursorSourceExtensions.ToList(MongoDB.Driver.IMongoCollectionExtensions.Find(DirectCast(localNoSQLDatabaseConnection, ClassMongoDatabaseConnection_45).DBTable, FilterDefinition))
                                                        localDataList = localNoSQLDatabaseConnection.GetTableData(FilterDefinitionVariable, CurrentColumnsInTable)

                                                    Case Else

                                                        ' Other providers run the SELECT text directly.
                                                        ' Below, only whether the returned list has at least
                                                        ' one entry decides what happens.
                                                        localDataList = localNoSQLDatabaseConnection.ExecuteReader(UpdateString, CurrentColumnsInTable)

                                                End Select

                                                ' An existing record turns the row into SET entries.
                                                ' With no match, tValues stays empty and the
                                                ' decision falls to the Else branch further down.
                                                If localDataList IsNot Nothing AndAlso localDataList.Count > 0 Then

                                                    localDataDictionary = localDataList(0)

                                                    ' The transaction ID is stored as text and the
                                                    ' timestamp as a quoted literal, because every
                                                    ' tValues entry is later concatenated verbatim into
                                                    ' 'name = value'.
                                                    If m_EnableTransactionIDProcessing = True Then
                                                        tValues.Add("DBTransactionID", localHigestTransactionID.ToString)
                                                    End If
                                                    ' With sub-second columns, the timestamp literal
                                                    ' uses SQLDateFormat alone; otherwise it adds seven
                                                    ' fractional digits. In both cases the time is
                                                    ' shifted by m_TimeStampOffsetHours through
                                                    ' AddHoursToDate before formatting.
                                                    If m_UseDateAndTimeField = True Then
                                                        If m_UseMilliSecondFieldName Or m_UseMicroSecondFieldName Or m_UseNanoSecondFieldName Then
                                                            ' In order to add hours to date this needs to be done in call, also all other DB rows are done in call for OffsetTimeStampHours
                                                            valueForTimeThatIsListedAsNull = AddHoursToDate(tValuesDateTimeNanoSeconds, m_TimeStampOffsetHours).ToString(OASDataLog.SQLDateFormat)
                                                            tValues.Add(m_DateTimeFieldName, "'" & valueForTimeThatIsListedAsNull & "'")
                                                        Else
                                                            valueForTimeThatIsListedAsNull = AddHoursToDate(tValuesDateTimeNanoSeconds, m_TimeStampOffsetHours).ToString(OASDataLog.SQLDateFormat & ".fffffff")
                                                            tValues.Add(m_DateTimeFieldName, "'" & valueForTimeThatIsListedAsNull & "'")
                                                        End If
                                                    End If
                                                    ' The sub-second entries hold the integers computed
                                                    ' from the ticks earlier in this row, for example
                                                    ' 123, 456 and 700.
                                                    If m_UseMilliSecondFieldName = True Then
                                                        tValues.Add(m_MilliSecondFieldName, tMilliSeconds.ToString)
                                                    End If
                                                    If m_UseMicroSecondFieldName = True Then
                                                        tValues.Add(m_MicroSecondFieldName, tMicroSeconds.ToString)
                                                    End If
                                                    If m_UseNanoSecondFieldName = True Then
                                                        tValues.Add(m_NanoSecondFieldName, tNanoSeconds.ToString)
                                                    End If

                                                    Try

                                                        'Loop Through all fields (columns) and get the current values based on the existing record
                                                        For FieldIndex = tStartAddingFields To FieldCount - 1
                                                            ' Fields flagged InsertOnly are never rewritten by
                                                            ' an update, and they do not get a last-logged time
                                                            ' here. Only the insert paths read their slots.
                                                            If m_Fields(FieldIndex).InsertOnly = False Then
                                                                ' Nothing in a field slot means a missing value,
                                                                ' which is handled in the Else branch below.
                                                                If valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1) IsNot Nothing Then

                                                                    Select Case m_Fields(FieldIndex).DataType

                                                                        Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                                                            tBoolean = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1)

                                                                            ' PostgreSQL gets the boolean literals true and
                                                                            ' false; every other provider gets 1 and 0.
                                                                            If m_Provider = DBProviderTypes_45.PostgreSQL Then
                                                                                If tBoolean = True Then
                                                                                    tValues.Add(m_Fields(FieldIndex).DBFieldName, "true")
                                                                                Else
                                                                                    tValues.Add(m_Fields(FieldIndex).DBFieldName, "false")
                                                                                End If
                                                                            Else
                                                                                If tBoolean = True Then
                                                                                    tValues.Add(m_Fields(FieldIndex).DBFieldName, "1")
                                                                                Else
                                                                                    tValues.Add(m_Fields(FieldIndex).DBFieldName, "0")
                                                                                End If
                                                                            End If

                                                                        Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
#Disable Warning BC42016 ' Conversion from 'Object' to 'Double' may fail at runtime
                                                                            Try
                                                                                tDouble = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1)
                                                                                ' NaN, the infinities, and values that fail to
                                                                                ' convert to Double all become an empty string.
                                                                                ' Invariant culture keeps the decimal separator as a
                                                                                ' period whatever the machine's regional settings,
                                                                                ' so 1.5 is written as 1.5, not 1,5.
                                                                                If Double.IsNaN(tDouble) Or Double.IsInfinity(tDouble) Then
                                                                                    tString = ""
                                                                                Else
                                                                                    tString = tDouble.ToString(Globalization.CultureInfo.InvariantCulture)
                                                                                End If
                                                                            Catch
                                                                                tString = ""
                                                                            End Try
                                                                            tValues.Add(m_Fields(FieldIndex).DBFieldName, tString)

                                                                        Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
#Disable Warning BC42016 ' Conversion from 'Object' to 'Single' may fail at runtime
                                                                            Try
                                                                                tSingle = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1)
                                                                                ' The Single case follows the same rules as the
                                                                                ' Double case: non-finite or unconvertible values
                                                                                ' become empty text, and finite ones are formatted
                                                                                ' in invariant culture.
                                                                                If Single.IsNaN(tSingle) Or Single.IsInfinity(tSingle) Then
                                                                                    tString = ""
                                                                                Else
                                                                                    tString = tSingle.ToString(Globalization.CultureInfo.InvariantCulture)
                                                                                End If
                                                                            Catch
                                                                                tString = ""
                                                                            End Try
                                                                            tValues.Add(m_Fields(FieldIndex).DBFieldName, tString)

                                                                        ' Values of the integer family are copied as their
                                                                        ' string form without any range or type check.
                                                                        Case ClassOASProperties.DataTypeDBTypes.IntegerData, ClassOASProperties.DataTypeDBTypes.LongInteger, ClassOASProperties.DataTypeDBTypes.ShortInteger, ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                                            tString = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1)
                                                                            tValues.Add(m_Fields(FieldIndex).DBFieldName, tString)

                                                                        Case ClassOASProperties.DataTypeDBTypes.StringData
#Disable Warning BC42016 ' Conversion from 'Object' to 'String' may fail at runtime
                                                                            tString = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1)
                                                                            ' Strings go through QuoteSqlText, which wraps them
                                                                            ' in single quotes and doubles any quote inside, so
                                                                            ' the text cannot end the literal early.
                                                                            tValues.Add(m_Fields(FieldIndex).DBFieldName, QuoteSqlText(tString))

                                                                        Case ClassOASProperties.DataTypeDBTypes.DateTimeData

                                                                            ' A value that does not convert to Date is skipped
                                                                            ' silently, so that column is left out of the SET
                                                                            ' list entirely.
                                                                            Try
                                                                                tDateTime = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1)
                                                                                tString = tDateTime.ToString(OASDataLog.SQLDateFormat & ".fffffff")
                                                                                tValues.Add(m_Fields(FieldIndex).DBFieldName, "'" & tString & "'")
                                                                            Catch ex As Exception

                                                                            End Try

                                                                    End Select

                                                                Else

                                                                    'InfluxDB cannot handle null values for booleans
                                                                    If m_Fields(FieldIndex).DataType = ClassOASProperties.DataTypeDBTypes.BooleanData AndAlso m_Provider = DBProviderTypes_45.InfluxDB Then
                                                                        ' A missing Boolean on InfluxDB abandons the whole
                                                                        ' SET list. The rejection is logged once per call.
                                                                        If m_SystemErrorWrite46 = False Then
                                                                            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - InfluxDB", 46, "InfluxDB does not allow null values for Booleans, record was rejected.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                                            m_SystemErrorWrite46 = True
                                                                            m_NeedsClearTableSystemErrors = True
                                                                        End If
                                                                        ' Clearing tValues before leaving the loop means no
                                                                        ' UPDATE runs for this row. The row then goes to the
                                                                        ' no-match branch below, even though a record was
                                                                        ' found.
                                                                        tValues.Clear()
                                                                        Exit For
                                                                    End If

                                                                    ' Any other missing value still adds its column,
                                                                    ' with an empty value text.
                                                                    tValues.Add(m_Fields(FieldIndex).DBFieldName, "")

                                                                End If

                                                                ' m_LastLoggedDateTime is indexed by field position.
                                                                ' It records the timestamp at which each
                                                                ' non-InsertOnly field was last handled, whether its
                                                                ' value was present or missing. The uniqueness check
                                                                ' and the duplicate-key update path both read it.
                                                                m_LastLoggedDateTime(FieldIndex) = tValuesDateTime

                                                            End If

                                                        Next FieldIndex

                                                        If m_SystemErrorWrite20 = True Then
                                                            m_SystemErrorWrite20 = False
                                                            OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 020", 20, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " OK", False, False, "")
                                                        End If

                                                    Catch ex As Exception

                                                        ' A failure while building the SET list sets
                                                        ' InsertError. The statement-building code below
                                                        ' still runs with whatever entries tValues already
                                                        ' holds, and later rows are skipped.
                                                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 020", 20, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " Exception 13: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                        m_SystemErrorWrite20 = True
                                                        m_NeedsClearTableSystemErrors = True
                                                        InsertError = True

                                                    End Try

                                                End If

                                                Dim AttemptAnInsert As Boolean

                                                AttemptAnInsert = False

                                                ' Only a non-empty SET list leads to an UPDATE
                                                ' statement; the Else branch decides between insert
                                                ' and nothing.
                                                If tValues.Count > 0 Then

                                                    'We have to check to see if the record already exists in the Database, if it does update it instead of insert

                                                    Try

                                                        Dim tExecuteSuccess As Boolean

                                                        tExecuteSuccess = False

                                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                                            If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName) Then
                                                                LogString = New System.Text.StringBuilder
                                                                LogString.AppendLine("ClassDBConn: SingleWriteDataToFile: Before Update Record:")
                                                                LogString.AppendLine("UpdateString before Select replace: " & UpdateString)
                                                                LogString.AppendLine()

                                                                ' tExecuteSuccess is set only when transaction
                                                                ' logging applies to this group, and it gates the
                                                                ' LogString appends that follow. It says nothing
                                                                ' about whether the statement ran.
                                                                tExecuteSuccess = True
                                                            End If
                                                        End If

                                                        ' The lookup SELECT is reused as the UPDATE. For
                                                        ' example, 'Select * FROM T WHERE Id = 42' becomes
                                                        ' 'Update T WHERE Id = 42'. The SET list is spliced
                                                        ' in before ' WHERE ' next, and both replacements
                                                        ' ignore case.
                                                        UpdateString = UpdateString.Replace("Select * FROM ", "Update ", StringComparison.CurrentCultureIgnoreCase)

                                                        If tExecuteSuccess = True Then
                                                            LogString.AppendLine("UpdateString after Select replace: " & UpdateString)
                                                            LogString.AppendLine()
                                                        End If

                                                        ' UpdateVals joins every tValues entry as 'name =
                                                        ' value' with commas, for example "Val1 = 1.5,Val2 =
                                                        ' 'on'". Each ' WHERE ' in UpdateString then gets '
                                                        ' Set <list>' in front of it, giving "Update T Set
                                                        ' Val1 = 1.5,Val2 = 'on' WHERE Id = 42". A row query
                                                        ' without a space-delimited WHERE gets no SET
                                                        ' clause.
                                                        Dim UpdateVals As String = ""
                                                        For Each kvp As KeyValuePair(Of String, Object) In tValues
                                                            UpdateVals = UpdateVals & kvp.Key & " = " & CStr(kvp.Value) & ","
                                                        Next
                                                        ' Remove the trailing comma
                                                        UpdateVals = UpdateVals.Substring(0, UpdateVals.Length - 1)

                                                        If tExecuteSuccess = True Then
                                                            LogString.AppendLine("UpdateVals: " & UpdateVals)
                                                            LogString.AppendLine()
                                                        End If

                                                        'Insert the Set clause before the WHERE clause
                                                        UpdateString = UpdateString.Replace(" WHERE ", " Set " & UpdateVals & " WHERE ", StringComparison.CurrentCultureIgnoreCase)

                                                        If tExecuteSuccess = True Then
                                                            LogString.AppendLine("UpdateString after WHERE replace: " & UpdateString)
                                                            LogString.AppendLine()
                                                        End If

                                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                                            If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName) Then
                                                                OASLogs.LogCustomString(m_DBName, LogString.ToString, Nothing)
                                                            End If
                                                        End If

                                                        ' MongoDB translates the SQL-style UPDATE text
                                                        ' itself and returns the number of documents
                                                        ' changed. Other providers only report success or
                                                        ' failure, which is mapped to 1 or 0 so the same
                                                        ' RecordsAffected test applies to both.
                                                        Select Case m_Provider
                                                            Case DBProviderTypes_45.MongoDB

                                                                RecordsAffected = DirectCast(localNoSQLDatabaseConnection, ClassMongoDatabaseConnection_45) _
                                                                    .UpdateDocsUsingSQLCmd(UpdateString)

                                                            Case Else

                                                                If localNoSQLDatabaseConnection.ExecuteStmt(UpdateString) = True Then
                                                                    RecordsAffected = 1
                                                                Else
                                                                    RecordsAffected = 0
                                                                End If

                                                        End Select
                                                        ' When nothing was updated, a row-specific query
                                                        ' falls back to an insert only if its
                                                        ' InsertIfRecordDoesNotExist is set. A key-based
                                                        ' update always falls back to an insert. A
                                                        ' row-specific, update-only query ends with neither
                                                        ' an insert nor a change to
                                                        ' LastSuccessRowIndexOnFailure.
                                                        If RecordsAffected < 1 Then

                                                            If doUpdateInsteadOfInsert = True Then

                                                                If updateArray(RowIndex).UseUpdate = True Then

                                                                    If updateArray(RowIndex).InsertIfRecordDoesNotExist = True Then

                                                                        AttemptAnInsert = True
                                                                        If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                            OASLogs.LogCustomString(m_DBName, "ClassDBConn: SingleWriteDataToFile: Update Record not found, have to Insert New Record: UpdateString: " & UpdateString, Nothing)
                                                                        End If

                                                                    End If

                                                                Else

                                                                    AttemptAnInsert = True
                                                                    If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                        OASLogs.LogCustomString(m_DBName, "ClassDBConn: SingleWriteDataToFile: Update Record not found, have to Insert New Record: UpdateString: " & UpdateString, Nothing)
                                                                    End If

                                                                End If

                                                            Else

                                                                AttemptAnInsert = True
                                                                If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                    OASLogs.LogCustomString(m_DBName, "ClassDBConn: SingleWriteDataToFile: Update Record not found, have to Insert New Record: UpdateString: " & UpdateString, Nothing)
                                                                End If

                                                            End If

                                                        Else

                                                            If OASLogs.m_LogTransactionsDataLog = True Then
                                                                If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName) Then
                                                                    OASLogs.LogCustomString(m_DBName, "ClassDBConn: SingleWriteDataToFile: Successful Update Record: UpdateString: " & UpdateString, Nothing)
                                                                End If
                                                            End If

                                                            ' A successful update marks the row as done, so the
                                                            ' earlier rows of the batch up to this one need no
                                                            ' retry.
                                                            LastSuccessRowIndexOnFailure = RowIndex

                                                        End If

                                                        If m_SystemErrorWrite21 = True Then
                                                            m_SystemErrorWrite21 = False
                                                            OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 021", 21, "ClassDBConn: SingleWriteDataToFile: Writing values in Update Method: " & m_DBName & " OK UpdateString: " & UpdateString, False, False, "")
                                                        End If

                                                    Catch ex As Exception

                                                        ' A failed update is first logged to both the system
                                                        ' error log and the transaction log, with the full
                                                        ' statement text, before the message is classified.
                                                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 021", 21, "ClassDBConn: SingleWriteDataToFile: Error writing values in Update Method: " & m_DBName & " Exception: " & ex.Message & " UpdateString: " & UpdateString, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                        m_SystemErrorWrite21 = True
                                                        m_NeedsClearTableSystemErrors = True
                                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                                            If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName) Then
                                                                OASLogs.LogCustomString(m_DBName, "ClassDBConn: SingleWriteDataToFile: Error writing values in Update Method: " & m_DBName & " Exception: " & ex.Message & " UpdateString: " & UpdateString, ex)
                                                            End If
                                                        End If

                                                        'If this is a Network and/or a Local Area Network then the writes are assumed to be more solid and stable than the PC Clients.
                                                        If m_DoNotBufferOnError = True Then
                                                            ' With m_DoNotBufferOnError, every failed update
                                                            ' marks its row done at once. Otherwise only a
                                                            ' message containing 'too large or too small' does;
                                                            ' that check is case-sensitive on the original
                                                            ' message.
                                                            LastSuccessRowIndexOnFailure = RowIndex
                                                        Else
                                                            'If the writes fail due to a Duplicate Field, then the record is only attempted once and is now discarded since it cannot be added to the database.
                                                            If ex.Message.Contains("too large or too small") Then
                                                                LastSuccessRowIndexOnFailure = RowIndex
                                                            End If
                                                        End If

                                                        ' The message is upper-cased so the keyword checks
                                                        ' below match whatever casing the database driver
                                                        ' uses.
                                                        tExceptionMessage = ex.Message
                                                        tExceptionMessage = tExceptionMessage.ToUpper

                                                        tUseSingleWriteDataToFile = False

                                                        ' tUseSingleWriteDataToFile is set when the message
                                                        ' names a key or unique-constraint violation, a
                                                        ' duplicate, a failed parameter conversion, an
                                                        ' invalid character or instance, an overflow, an
                                                        ' invalid column, an incorrect stream, a logic or
                                                        ' syntax error, or NULL while
                                                        ' m_DoNotBufferWhenNullsAreNotAllowedInDatabase is
                                                        ' set. For example, 'Violation of UNIQUE KEY
                                                        ' constraint' upper-cases to a text containing
                                                        ' 'UNIQUE KEY' and matches.
                                                        If ((m_DoNotBufferWhenNullsAreNotAllowedInDatabase = True) And (tExceptionMessage.Contains("NULL"))) Or (tExceptionMessage.Contains("PRIMARY KEY")) Or (tExceptionMessage.Contains("UNIQUE KEY")) _
                                                            Or (tExceptionMessage.Contains("UNIQUE CONSTRAINT")) Or (tExceptionMessage.Contains("DUPLICATE")) Or (tExceptionMessage.Contains("FAILED TO CONVERT PARAMETER")) Or (tExceptionMessage.Contains("INVALID CHARACTER")) _
                                                            Or (tExceptionMessage.Contains("THE SUPPLIED VALUE IS NOT A VALID INSTANCE")) Or (tExceptionMessage.Contains("OVERFLOW ERROR")) Or (tExceptionMessage.Contains("INVALID COLUMN NAME")) _
                                                            Or (tExceptionMessage.Contains("STREAM IS INCORRECT")) Or (tExceptionMessage.Contains("LOGIC ERROR")) _
                                                            Or (tExceptionMessage.Contains("SYNTAX ERROR")) Then
                                                            tUseSingleWriteDataToFile = True
                                                        End If

                                                        If tUseSingleWriteDataToFile = True Then

                                                            'If the writes fail due to a Duplicate Field, then the record is only attempted once and is now discarded since it cannot be added to the database.
                                                            If ((m_DoNotBufferWhenNullsAreNotAllowedInDatabase = True) And (tExceptionMessage.Contains("NULL"))) _
                                                                            Or (tExceptionMessage.Contains("STREAM IS INCORRECT")) _
                                                                            Or ((m_DoNotBufferOnPrimaryIndexFailure = True) And ((tExceptionMessage.Contains("PRIMARY KEY")) Or (tExceptionMessage.Contains("UNIQUE KEY")))) _
                                                                            Or ((m_DoNotBufferOnPrimaryIndexFailure = True) And (tExceptionMessage.Contains("UNIQUE CONSTRAINT"))) _
                                                                            Or (tExceptionMessage.Contains("LOGIC ERROR")) Or (tExceptionMessage.Contains("SYNTAX ERROR")) Then

                                                                ' A subset of the listed errors discards the row by
                                                                ' marking it done: NULL with the null flag, STREAM
                                                                ' IS INCORRECT, LOGIC ERROR and SYNTAX ERROR, plus
                                                                ' key or unique-constraint violations when
                                                                ' m_DoNotBufferOnPrimaryIndexFailure is set. With
                                                                ' that flag off, a PRIMARY KEY violation falls
                                                                ' through to the branch that may try an insert.
                                                                LastSuccessRowIndexOnFailure = RowIndex
                                                                'Don't try the insert since it has already failed once and it cannot work then.

                                                            Else

                                                                ' The remaining listed errors, such as DUPLICATE or
                                                                ' FAILED TO CONVERT PARAMETER, lead to an insert
                                                                ' attempt. The exception is a row-specific update
                                                                ' without InsertIfRecordDoesNotExist, which is
                                                                ' marked done and dropped.
                                                                If doUpdateInsteadOfInsert = True Then

                                                                    If updateArray(RowIndex).UseUpdate = True Then

                                                                        If updateArray(RowIndex).InsertIfRecordDoesNotExist = True Then

                                                                            AttemptAnInsert = True

                                                                        Else

                                                                            'No call back for this
                                                                            LastSuccessRowIndexOnFailure = RowIndex

                                                                        End If

                                                                    Else

                                                                        AttemptAnInsert = True

                                                                    End If

                                                                Else

                                                                    AttemptAnInsert = True

                                                                End If

                                                            End If

                                                        Else

                                                            'Flag DB as Failure if open and not try to rewrite rows
                                                            If doUpdateInsteadOfInsert = True Then

                                                                ' An error outside the keyword list fails the
                                                                ' connection only for a row-specific, update-only
                                                                ' query. Every other case still tries an insert with
                                                                ' the same connection.
                                                                If updateArray(RowIndex).UseUpdate = True Then

                                                                    'Only Insert the Update Attempt on a specific record failure if InsertIfRecordDoesNotExist = TRUE or another issue
                                                                    If updateArray(RowIndex).InsertIfRecordDoesNotExist = True Then
                                                                        AttemptAnInsert = True
                                                                    Else
                                                                        'Had to fail for Updates only
                                                                        'Mark Database as Failure Condition
                                                                        m_ConnectionState = ConnectionStateTypes_45.ErrorWritingValues
                                                                        ' In the failure state, both connection-state fields
                                                                        ' become ErrorWritingValues and the UTC failure time
                                                                        ' is stored. The same three assignments recur in
                                                                        ' each connection-failure branch of this method.
                                                                        m_LastCompleteState = ConnectionStateTypes_45.ErrorWritingValues
                                                                        m_LastTimeOpenedDBWithError = DateTime.UtcNow

                                                                        'Lock the Connection Hashtable during a delete
                                                                        SyncLock DatabaseConnectionsHastable_45

                                                                            'Removing the Connection from the Hashtable here will force a new connection to be created the next time around
                                                                            'Hide this connection from other things.
                                                                            If DatabaseConnectionsHastable_45.ContainsKey(m_DBConnectionNumber) = True Then
                                                                                ' The shared table is locked for the check and the
                                                                                ' remove, so other code that locks the same table
                                                                                ' cannot interleave with them. Afterwards no
                                                                                ' connection is registered under
                                                                                ' m_DBConnectionNumber.
                                                                                DatabaseConnectionsHastable_45.Remove(m_DBConnectionNumber)
                                                                            End If

                                                                        End SyncLock

                                                                        ' The error tag receives 11 only when error tags are
                                                                        ' enabled, a tag name is set and confirmation is not
                                                                        ' tied to buffer writes. Every error-tag write in
                                                                        ' this method checks these same three conditions.
                                                                        If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                                                            OASWriteTagValues.AddWriteValue(m_TagForErrors, 11)
                                                                            If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                                OASLogs.LogCustomString(m_DBName, "****** Error Tag set to 11", Nothing)
                                                                            End If
                                                                        End If
                                                                        ' Returning here leaves LastSuccessRowIndexOnFailure
                                                                        ' at the previous row, so this row and all later
                                                                        ' rows remain unreported.
                                                                        Return False

                                                                    End If
                                                                Else
                                                                    AttemptAnInsert = True
                                                                End If

                                                            Else
                                                                AttemptAnInsert = True

                                                            End If

                                                        End If

                                                    End Try

                                                Else

                                                    ' This branch covers a row with no existing record,
                                                    ' and also a SET list emptied by a missing InfluxDB
                                                    ' Boolean. Only a row-specific query with
                                                    ' InsertIfRecordDoesNotExist leads to an insert;
                                                    ' otherwise the row is neither written nor marked
                                                    ' done.
                                                    If doUpdateInsteadOfInsert = True Then
                                                        If AtLeastOneRecordHasUpdateQuery = True And updateArray(RowIndex).InsertIfRecordDoesNotExist = True Then
                                                            'IF here and no records existed to be updated then we need to create a new record
                                                            AttemptAnInsert = True
                                                        End If
                                                    End If

                                                End If

                                                ' The fallback insert builds its column list from
                                                ' the whole row, independently of the SET list, and
                                                ' writes it through InsertRecord or the stored
                                                ' procedure.
                                                If AttemptAnInsert = True Then

                                                    If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                        OASLogs.LogCustomString(m_DBName, "ClassDBConn: SingleWriteDataToFile: Call to Insert Record", Nothing)
                                                    End If

                                                    'Insert a New Record With the Values Entered Above
                                                    Try
                                                        'Process the Date and Time Field
                                                        If m_UseDateAndTimeField = True Then
                                                            If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                LogString.Append(AddHoursToDate(tValuesDateTimeNanoSeconds, m_TimeStampOffsetHours).ToString(OASDataLog.SQLDateFormat & ".fff"))
                                                            End If
                                                            CurrentNewRowIndex = 1
                                                        Else
                                                            CurrentNewRowIndex = 0
                                                        End If

                                                        ' Each enabled sub-second column is queued in
                                                        ' tMilliSecondValues and later emitted as a
                                                        ' LongInteger column. The same value is appended to
                                                        ' the trace with CSVDelimiter.
                                                        If m_UseMilliSecondFieldName = True Then
                                                            tMilliSecondValues.Add(m_MilliSecondFieldName, tMilliSeconds)
                                                            CurrentNewRowIndex = CurrentNewRowIndex + 1
                                                            If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                LogString.Append(CSVDelimiter & tMilliSeconds.ToString)
                                                            End If
                                                        End If

                                                        If m_UseMicroSecondFieldName = True Then
                                                            tMilliSecondValues.Add(m_MicroSecondFieldName, tMicroSeconds)
                                                            CurrentNewRowIndex = CurrentNewRowIndex + 1
                                                            If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                LogString.Append(CSVDelimiter & tMicroSeconds.ToString)
                                                            End If
                                                        End If

                                                        If m_UseNanoSecondFieldName = True Then
                                                            tMilliSecondValues.Add(m_NanoSecondFieldName, tNanoSeconds)
                                                            CurrentNewRowIndex = CurrentNewRowIndex + 1
                                                            If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                LogString.Append(CSVDelimiter & tNanoSeconds.ToString)
                                                            End If
                                                        End If

                                                        Try
                                                            'Loop Through all fields (columns) and enter values
                                                            For FieldIndex = 0 To FieldCount - 1
                                                                ' Before this row's time overwrites a field's
                                                                ' last-logged time, that time is saved into
                                                                ' m_PrevLastLoggedDateTime. Missing values leave the
                                                                ' last-logged time unchanged.
                                                                m_PrevLastLoggedDateTime(FieldIndex) = m_LastLoggedDateTime(FieldIndex)
                                                                If valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1) Is Nothing Then
                                                                    ' The first missing value in the call writes 16 to
                                                                    ' the error tag. LocalAllValuesMissing then blocks
                                                                    ' further 16 writes and the 11 write in this path's
                                                                    ' insert-failure catch for the rest of the call.
                                                                    If (m_UseTagValueForErrors = True) AndAlso ((m_TagForErrors <> "") And (m_ConfirmWithSuccessWhenWrittenToBuffer = False)) AndAlso ((LocalAllValuesMissing = False)) Then
                                                                        LocalAllValuesMissing = True
                                                                        OASWriteTagValues.AddWriteValue(m_TagForErrors, 16) 'Sets errors Tags values to 16, Some values reported bad quality from the PLC while data is being logged.  Missing or Bad Quality Values are not logged to the database but logging is still active
                                                                        If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                            OASLogs.LogCustomString(m_DBName, "****** Error Tag set to 16", Nothing)
                                                                        End If
                                                                    End If
                                                                    If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                        LogString.Append(",NULL")
                                                                    End If
                                                                Else
                                                                    m_LastLoggedDateTime(FieldIndex) = tValuesDateTime
                                                                    If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                        LogString.Append(CSVDelimiter + valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1).ToString)
                                                                    End If
                                                                End If

                                                            Next FieldIndex
                                                            If m_SystemErrorWrite22 = True Then
                                                                m_SystemErrorWrite22 = False
                                                                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 022", 22, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " OK", False, False, "")
                                                            End If

                                                        Catch ex As Exception

                                                            ' A failure here sets InsertError and skips the
                                                            ' remaining rows, but the insert of this row below
                                                            ' still runs.
                                                            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 022", 22, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " Exception 14: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                            m_SystemErrorWrite22 = True
                                                            m_NeedsClearTableSystemErrors = True
                                                            InsertError = True

                                                        End Try

                                                        ' The connection is read again from the shared
                                                        ' table, and its table is checked again, before the
                                                        ' column list for the insert is built.
                                                        localNoSQLDatabaseConnection = DatabaseConnectionsHastable_45(m_DBConnectionNumber)
                                                        If String.IsNullOrEmpty(localNoSQLDatabaseConnection.DBTable.TableName) = True Or localNoSQLDatabaseConnection.DBTable.TableName.Equals(m_TableNameComplete) = False Then
                                                            localNoSQLDatabaseConnection.GetTable(m_TableNameComplete, 1)
                                                        End If

                                                        ' InsertStartTime and InsertEndTime only feed the
                                                        ' transaction-log timing entry. That entry reports
                                                        ' the batch's RowCount, not the single row written.
                                                        Dim InsertStartTime As DateTime = DateTime.Now
                                                        Dim TableColumns As New List(Of TableColumn)

                                                        ' When enabled, the timestamp column comes first. It
                                                        ' is named through m_CompleteFieldNames and takes
                                                        ' the raw value of the row's timestamp slot.
                                                        If m_UseDateAndTimeField = True Then
                                                            Dim newTableColumn As New TableColumn
                                                            With newTableColumn
                                                                .Name = CType(m_CompleteFieldNames(m_DateTimeFieldName), String)
                                                                .RawName = m_DateTimeFieldName
                                                                .Type = ClassOASProperties.DataTypeDBTypes.DateTimeData
                                                                .Value = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + 0)
                                                            End With
                                                            TableColumns.Add(newTableColumn)
                                                        End If

                                                        ' InfluxDBv2 targets get an extra indexed LogGroup
                                                        ' tag column that holds GroupNameForInfluxDBV2.
                                                        If SetDBProvider = DBProviderTypes_45.InfluxDBv2 Then
                                                            Dim newTableColumn As New TableColumn
                                                            With newTableColumn
                                                                .Name = "LogGroup"
                                                                .RawName = "LogGroup"
                                                                .Type = ClassOASProperties.DataTypeDBTypes.StringData
                                                                .Value = GroupNameForInfluxDBV2
                                                                .Indexed = True
                                                            End With
                                                            TableColumns.Add(newTableColumn)
                                                        End If

                                                        ' Sub-second values become LongInteger columns named
                                                        ' exactly as configured; m_CompleteFieldNames is not
                                                        ' consulted for them.
                                                        For Each kvp As KeyValuePair(Of String, Long) In tMilliSecondValues
                                                            Dim newTableColumn As New TableColumn
                                                            With newTableColumn
                                                                .Name = kvp.Key
                                                                .RawName = kvp.Key
                                                                .Type = ClassOASProperties.DataTypeDBTypes.LongInteger
                                                                .Value = kvp.Value
                                                            End With
                                                            TableColumns.Add(newTableColumn)
                                                        Next kvp

                                                        ' Field columns are appended for non-null values
                                                        ' only, so a missing value produces no column at all
                                                        ' in this insert.
                                                        For FieldIndex = 0 To FieldCount - 1

                                                            Dim localFieldEntry As ClassDBField_45
                                                            Dim tempValue As Object

                                                            localFieldEntry = m_Fields(FieldIndex)

                                                            tempValue = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1)
                                                            If tempValue IsNot Nothing Then

                                                                Dim newTableColumn As New TableColumn
                                                                With newTableColumn
                                                                    .Name = CType(m_CompleteFieldNames(localFieldEntry.DBFieldName), String)
                                                                    .RawName = localFieldEntry.DBFieldName
                                                                    .Type = localFieldEntry.DataType
                                                                    .Value = tempValue
                                                                End With
                                                                TableColumns.Add(newTableColumn)

                                                            End If

                                                        Next FieldIndex

                                                        ' SetColumnIndexes runs once, on the finished list,
                                                        ' after every column has been appended.
                                                        SetColumnIndexes(TableColumns)

                                                        'PERFORM INSERT RECORD
                                                        If m_StoredProcedureLogging Then
                                                            ' A False result from either write call is turned
                                                            ' into an exception carrying
                                                            ' Last_InsertRecord_Error, so every insert failure
                                                            ' reaches the same catch.
                                                            If localNoSQLDatabaseConnection.ExecuteStoredProc(TableColumns) = False Then

                                                                Throw New Exception(localNoSQLDatabaseConnection.Last_InsertRecord_Error)
                                                            End If

                                                        Else
                                                            If localNoSQLDatabaseConnection.InsertRecord(TableColumns) = False Then

                                                                ' Only the direct insert sets NeedsReOpen before
                                                                ' throwing; a failing stored procedure does not.
                                                                NeedsReOpen = True
                                                                Throw New Exception(localNoSQLDatabaseConnection.Last_InsertRecord_Error)

                                                            End If
                                                        End If

                                                        Dim InsertEndTime As DateTime = DateTime.Now
                                                        Dim InsertDuration As TimeSpan = InsertEndTime.Subtract(InsertStartTime)

                                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                                            If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName) Then
                                                                OASLogs.LogCustomString(m_DBName, "ClassDBConn:SingleWriteDataToFile Number of records " & RowCount.ToString & " insert time in Milliseconds: " & InsertDuration.TotalMilliseconds.ToString, Nothing)
                                                            End If
                                                        End If

                                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                                            If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName) Then
                                                                If m_UseMilliSecondFieldName Then
                                                                    OASLogs.LogCustomString(m_DBName, "Record Logged Successfully: DateAndTime: " & AddHoursToDate(tValuesDateTimeNanoSeconds, m_TimeStampOffsetHours).ToString(OASDataLog.SQLDateFormat) & "." & tMilliSeconds.ToString, Nothing)
                                                                Else
                                                                    OASLogs.LogCustomString(m_DBName, "Record Logged Successfully: DateAndTime: " & AddHoursToDate(tValuesDateTimeNanoSeconds, m_TimeStampOffsetHours).ToString(OASDataLog.SQLDateFormat & ".fff"), Nothing)
                                                                End If
                                                            End If
                                                        End If

                                                        ' The row counts as written as soon as the insert
                                                        ' returns True, regardless of the failed update
                                                        ' before it.
                                                        LastSuccessRowIndexOnFailure = RowIndex

                                                        If m_SystemErrorWrite23 = True Then
                                                            m_SystemErrorWrite23 = False
                                                            OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 023", 23, "ClassDBConn: SingleWriteDataToFile: Writing values: " & m_DBName & " OK", False, False, "")
                                                        End If

                                                    Catch ex As Exception

                                                        ' An insert failure here is not classified by its
                                                        ' message. NeedsFailureStateSet sends it to the
                                                        ' connection-failure block after the enclosing try.
                                                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 023", 23, "ClassDBConn: SingleWriteDataToFile: Error writing values: " & m_DBName & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                        m_SystemErrorWrite23 = True
                                                        m_NeedsClearTableSystemErrors = True
                                                        NeedsFailureStateSet = True
                                                        ' This 11 write is skipped if a missing value
                                                        ' already wrote 16 during this call. The
                                                        ' connection-failure block after the try writes 11
                                                        ' without that check.
                                                        If (m_UseTagValueForErrors = True) AndAlso ((m_TagForErrors <> "") And (m_ConfirmWithSuccessWhenWrittenToBuffer = False)) AndAlso (LocalAllValuesMissing = False) Then
                                                            LocalAllValuesMissing = True
                                                            OASWriteTagValues.AddWriteValue(m_TagForErrors, 11)
                                                            If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                OASLogs.LogCustomString(m_DBName, "****** Error Tag set to 11", Nothing)
                                                            End If
                                                        End If

                                                    End Try

                                                End If

                                                If m_SystemErrorWrite24 = True Then
                                                    m_SystemErrorWrite24 = False
                                                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 024", 24, "ClassDBConn: SingleWriteDataToFile: Writing values in Update Method: " & m_DBName & " OK UpdateString: " & UpdateString, False, False, "")
                                                End If

                                            Catch ex As Exception

                                                ' Any other exception on the update path, for
                                                ' example during the lookup or while building the
                                                ' SQL, also requests connection-failure handling.
                                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 024", 24, "ClassDBConn: SingleWriteDataToFile: Error writing values in Update Method: " & m_DBName & " Exception: " & ex.Message & " UpdateString: " & UpdateString, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                m_SystemErrorWrite24 = True
                                                m_NeedsClearTableSystemErrors = True
                                                If OASLogs.m_LogTransactionsDataLog = True Then
                                                    If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName) Then
                                                        OASLogs.LogCustomString(m_DBName, "ClassDBConn: SingleWriteDataToFile: Error writing values in Update Method: " & m_DBName & " Exception: " & ex.Message & " UpdateString: " & UpdateString, Nothing)
                                                    End If
                                                End If
                                                NeedsFailureStateSet = True

                                            End Try

                                            ' This block handles connection failure on the update
                                            ' path. With m_DoNotBufferOnError the failed row is
                                            ' marked done. Then the connection is marked failed
                                            ' and removed, the error tag gets 11, and the batch
                                            ' stops with False.
                                            If NeedsFailureStateSet = True Then
                                                'Flag DB as Failure
                                                If m_DoNotBufferOnError = True Then
                                                    'If this is a Network and/or a Local Area Network then the writes are assumed to be more solid and stable than the PC Clients.

                                                    LastSuccessRowIndexOnFailure = RowIndex
                                                End If
                                                'Mark Database as Failure Condition
                                                m_ConnectionState = ConnectionStateTypes_45.ErrorWritingValues
                                                m_LastCompleteState = ConnectionStateTypes_45.ErrorWritingValues
                                                m_LastTimeOpenedDBWithError = DateTime.UtcNow

                                                'Lock the Connection Hashtable during a delete
                                                SyncLock DatabaseConnectionsHastable_45

                                                    'Removing the Connection from the Hashtable here will force a new connection to be created the next time around
                                                    'Hide this connection from other things.
                                                    If DatabaseConnectionsHastable_45.ContainsKey(m_DBConnectionNumber) = True Then
                                                        ' The entry is read into
                                                        ' localNoSQLDatabaseConnection just before it is
                                                        ' removed, so the variable still refers to the
                                                        ' dropped connection afterwards.
                                                        localNoSQLDatabaseConnection = DatabaseConnectionsHastable_45(m_DBConnectionNumber)
                                                        DatabaseConnectionsHastable_45.Remove(m_DBConnectionNumber)
                                                    End If

                                                End SyncLock

                                                ' Unlike the tag write in the insert catch above,
                                                ' this one does not check LocalAllValuesMissing.
                                                If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                                    OASWriteTagValues.AddWriteValue(m_TagForErrors, 11)
                                                    If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                        OASLogs.LogCustomString(m_DBName, "****** Error Tag set to 11", Nothing)
                                                    End If
                                                End If
                                                ' Returning here keeps the remaining rows from
                                                ' running against the connection that has just been
                                                ' removed.
                                                Return False

                                            Else

                                                If m_SystemErrorWrite25 = True Then
                                                    m_SystemErrorWrite25 = False
                                                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 025", 25, "ClassDBConn: SingleWriteDataToFile: Writing values: " & m_DBName & " OK", False, False, "")
                                                End If

                                            End If

                                        Catch ex As Exception

                                            ' Catch 025 covers failures in the connection lookup
                                            ' and in the failure handling itself. It applies the
                                            ' same row marking, failure state, connection removal
                                            ' and tag rules, and stops the batch.
                                            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 025", 25, "ClassDBConn: SingleWriteDataToFile: Error writing values: " & m_DBName & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                            m_SystemErrorWrite25 = True
                                            m_NeedsClearTableSystemErrors = True
                                            If m_DoNotBufferOnError = True Then
                                                LastSuccessRowIndexOnFailure = RowIndex
                                            Else
                                                'If the writes fail due to a Duplicate Field, then the record is only attempted once and is now discarded since it cannot be added to the database.
                                                If ex.Message.Contains("too large or too small") Then
                                                    LastSuccessRowIndexOnFailure = RowIndex
                                                End If
                                            End If

                                            'Mark Database as Failure Condition
                                            m_ConnectionState = ConnectionStateTypes_45.ErrorWritingValues
                                            m_LastCompleteState = ConnectionStateTypes_45.ErrorWritingValues
                                            m_LastTimeOpenedDBWithError = DateTime.UtcNow

                                            'Lock the Connection Hashtable during a delete
                                            SyncLock DatabaseConnectionsHastable_45

                                                'Removing the Connection from the Hashtable here will force a new connection to be created the next time around
                                                'Hide this connection from other things.
                                                If DatabaseConnectionsHastable_45.ContainsKey(m_DBConnectionNumber) = True Then
                                                    DatabaseConnectionsHastable_45.Remove(m_DBConnectionNumber)
                                                End If

                                            End SyncLock

                                            If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                                OASWriteTagValues.AddWriteValue(m_TagForErrors, 11)
                                                If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                    OASLogs.LogCustomString(m_DBName, "****** Error Tag set to 11", Nothing)
                                                End If
                                            End If
                                            Return False

                                        End Try

                                        If m_SystemErrorWrite26 = True Then
                                            m_SystemErrorWrite26 = False
                                            OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 026", 26, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " OK", False, False, "")
                                        End If

                                    Catch ex As Exception

                                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 026", 26, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " Exception 07: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                        m_SystemErrorWrite26 = True
                                        m_NeedsClearTableSystemErrors = True
                                        InsertError = True

                                    End Try
                                    ' Step 6 is reached only when the update path completes
                                    ' without returning.
                                    ReadExecutionCount = 6

                                Else
                                    ' Insert only path
                                    ReadExecutionCount = 7

                                    ' The insert path writes the row directly. A key or duplicate
                                    ' error switches to updating the record that has the same
                                    ' timestamp.
                                    Try

                                        'Process the Date and Time Field
                                        tMilliSecondValues.Clear()

                                        Dim tDoTheInsert As Boolean

                                        tDoTheInsert = False

                                        If AtLeastOneRecordHasUpdateQuery = False Or m_StoredProcedureLogging = True Or doUpdateInsteadOfInsert = False Then
                                            tDoTheInsert = True
                                        Else
                                            If updateArray(RowIndex).UseUpdate = False Or updateArray(RowIndex).InsertIfRecordDoesNotExist = True Then
                                                tDoTheInsert = True
                                            End If
                                        End If


                                        If tDoTheInsert = True Then
                                            'Yes INSERT Record

                                            Try
                                                ' LogString restarts for each inserted row while
                                                ' transaction logging applies, so the trace holds
                                                ' only this row.
                                                If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                    LogString = New System.Text.StringBuilder
                                                End If

                                                ' The trace begins with the offset timestamp in
                                                ' seven fractional digits. The sub-second values and
                                                ' each field value follow, separated by
                                                ' CSVDelimiter, with ',NULL' for missing values.
                                                If m_UseDateAndTimeField = True Then
                                                    If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                        LogString.Append(AddHoursToDate(tValuesDateTimeNanoSeconds, m_TimeStampOffsetHours).ToString(OASDataLog.SQLDateFormat & ".fffffff"))
                                                    End If
                                                    CurrentNewRowIndex = 1
                                                Else
                                                    CurrentNewRowIndex = 0
                                                End If

                                                If m_UseMilliSecondFieldName = True Then
                                                    tMilliSecondValues.Add(m_MilliSecondFieldName, tMilliSeconds)
                                                    CurrentNewRowIndex = CurrentNewRowIndex + 1
                                                    If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                        LogString.Append(CSVDelimiter & tMilliSeconds.ToString)
                                                    End If
                                                End If

                                                If m_UseMicroSecondFieldName = True Then
                                                    tMilliSecondValues.Add(m_MicroSecondFieldName, tMicroSeconds)
                                                    CurrentNewRowIndex = CurrentNewRowIndex + 1
                                                    If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                        LogString.Append(CSVDelimiter & tMicroSeconds.ToString)
                                                    End If
                                                End If

                                                If m_UseNanoSecondFieldName = True Then
                                                    tMilliSecondValues.Add(m_NanoSecondFieldName, tNanoSeconds)
                                                    CurrentNewRowIndex = CurrentNewRowIndex + 1
                                                    If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                        LogString.Append(CSVDelimiter & tNanoSeconds.ToString)
                                                    End If
                                                End If

                                                Try
                                                    'Loop Through all fields (columns) and enter values
                                                    For FieldIndex = 0 To FieldCount - 1

                                                        ' m_PrevLastLoggedDateTime keeps each field's
                                                        ' earlier last-logged time so the catch below can
                                                        ' restore it if this insert fails.
                                                        m_PrevLastLoggedDateTime(FieldIndex) = m_LastLoggedDateTime(FieldIndex)

                                                        If valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1) Is Nothing Then

                                                            ' The 16 tag rule matches the update fallback, and
                                                            ' both use the same LocalAllValuesMissing flag for
                                                            ' the whole call.
                                                            If (m_UseTagValueForErrors = True) AndAlso ((m_TagForErrors <> "") And (m_ConfirmWithSuccessWhenWrittenToBuffer = False)) AndAlso (LocalAllValuesMissing = False) Then
                                                                LocalAllValuesMissing = True
                                                                OASWriteTagValues.AddWriteValue(m_TagForErrors, 16) 'Sets errors Tags values to 16, Some values reported bad quality from the PLC while data is being logged.  Missing or Bad Quality Values are not logged to the database but logging is still active
                                                                If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                    OASLogs.LogCustomString(m_DBName, "****** Error Tag set to 16", Nothing)
                                                                End If
                                                            End If
                                                            If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                LogString.Append(",NULL")
                                                            End If
                                                        Else
                                                            m_LastLoggedDateTime(FieldIndex) = tValuesDateTime
                                                            If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                LogString.Append(CSVDelimiter + valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1).ToString)
                                                            End If
                                                        End If

                                                    Next FieldIndex

                                                    If m_SystemErrorWrite27 = True Then
                                                        m_SystemErrorWrite27 = False
                                                        OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 027", 27, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " OK", False, False, "")
                                                    End If

                                                Catch ex As Exception

                                                    ' A failure while saving the last-logged times sets
                                                    ' InsertError. The insert below still runs for this
                                                    ' row, and later rows are skipped.
                                                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 027", 27, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " Exception 15: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                    m_SystemErrorWrite27 = True
                                                    m_NeedsClearTableSystemErrors = True
                                                    InsertError = True

                                                End Try

                                                ' Without a registered connection, the row cannot be
                                                ' written. The failure state is set and the batch
                                                ' ends with False; there is nothing to remove. The
                                                ' row is marked done only under
                                                ' m_DoNotBufferOnError.
                                                If ModuleOPCSystems_45.DatabaseConnectionsHastable_45.ContainsKey(m_DBConnectionNumber) = False Then
                                                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 025", 25, "ClassDBConn: SingleWriteDataToFile: Connection not available: " & m_DBName, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                    m_SystemErrorWrite25 = True
                                                    m_NeedsClearTableSystemErrors = True
                                                    If m_DoNotBufferOnError = True Then
                                                        LastSuccessRowIndexOnFailure = RowIndex
                                                    End If
                                                    'Mark Database as Failure Condition
                                                    m_ConnectionState = ConnectionStateTypes_45.ErrorWritingValues
                                                    m_LastCompleteState = ConnectionStateTypes_45.ErrorWritingValues
                                                    m_LastTimeOpenedDBWithError = DateTime.UtcNow

                                                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                                        OASWriteTagValues.AddWriteValue(m_TagForErrors, 11)
                                                        If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                            OASLogs.LogCustomString(m_DBName, "****** Error Tag set to 11", Nothing)
                                                        End If
                                                    End If
                                                    Return False
                                                End If

                                                localNoSQLDatabaseConnection = DatabaseConnectionsHastable_45(m_DBConnectionNumber)
                                                ' A connection without a DataTable gets an empty one
                                                ' named after the table, so the name checks on the
                                                ' next line have an object to test.
                                                If localNoSQLDatabaseConnection.DBTable Is Nothing Then
                                                    localNoSQLDatabaseConnection.DBTable = New DataTable(m_TableNameComplete)
                                                End If
                                                If String.IsNullOrEmpty(localNoSQLDatabaseConnection.DBTable.TableName) = True Or localNoSQLDatabaseConnection.DBTable.TableName.Equals(m_TableNameComplete) = False Then
                                                    localNoSQLDatabaseConnection.GetTable(m_TableNameComplete, 1)
                                                End If

                                                Dim InsertStartTime As DateTime = DateTime.Now
                                                Dim TableColumns As New List(Of TableColumn)

                                                ' Here the timestamp column takes
                                                ' tValuesDateTimeNanoSeconds, the Date after the
                                                ' optional millisecond removal.
                                                If m_UseDateAndTimeField = True Then
                                                    Dim newTableColumn As New TableColumn
                                                    With newTableColumn
                                                        .Name = CType(m_CompleteFieldNames(m_DateTimeFieldName), String)
                                                        .RawName = m_DateTimeFieldName
                                                        .Type = ClassOASProperties.DataTypeDBTypes.DateTimeData
                                                        .Value = tValuesDateTimeNanoSeconds
                                                    End With
                                                    TableColumns.Add(newTableColumn)
                                                End If

                                                If SetDBProvider = DBProviderTypes_45.InfluxDBv2 Then
                                                    Dim newTableColumn As New TableColumn
                                                    With newTableColumn
                                                        .Name = "LogGroup"
                                                        .RawName = "LogGroup"
                                                        .Type = ClassOASProperties.DataTypeDBTypes.StringData
                                                        .Value = GroupNameForInfluxDBV2
                                                        .Indexed = True 'since this field must be filtered on in a Flux Query, it needs an index for the flux query call in InfluxDBv2
                                                    End With
                                                    TableColumns.Add(newTableColumn)
                                                End If

                                                For Each kvp As KeyValuePair(Of String, Long) In tMilliSecondValues
                                                    Dim newTableColumn As New TableColumn
                                                    With newTableColumn
                                                        .Name = kvp.Key
                                                        .RawName = kvp.Key
                                                        .Type = ClassOASProperties.DataTypeDBTypes.LongInteger
                                                        .Value = kvp.Value
                                                    End With
                                                    TableColumns.Add(newTableColumn)
                                                Next kvp


                                                For FieldIndex = 0 To FieldCount - 1

                                                    Dim localFieldEntry As ClassDBField_45
                                                    Dim tempValue As Object

                                                    localFieldEntry = m_Fields(FieldIndex)

                                                    tempValue = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1)
                                                    ' With stored-procedure logging, every field becomes
                                                    ' a column, missing ones with a Nothing value, so
                                                    ' every field is passed. Otherwise missing values
                                                    ' are left out.
                                                    If m_StoredProcedureLogging = True OrElse tempValue IsNot Nothing Then

                                                        'InfluxDB cannot handle null values for booleans
                                                        If valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1) Is Nothing Then
                                                            ' A missing Boolean on InfluxDB empties the whole
                                                            ' column list, so nothing is written for this row.
                                                            If localFieldEntry.DataType = ClassOASProperties.DataTypeDBTypes.BooleanData AndAlso m_Provider = DBProviderTypes_45.InfluxDB Then
                                                                If m_SystemErrorWrite46 = False Then
                                                                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - InfluxDB", 46, "InfluxDB does not allow null values for Booleans, record was rejected.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                                    m_SystemErrorWrite46 = True
                                                                    m_NeedsClearTableSystemErrors = True
                                                                End If
                                                                TableColumns.Clear()
                                                                Exit For
                                                            End If
                                                        End If

                                                        Dim newTableColumn As New TableColumn
                                                        With newTableColumn
                                                            .Name = CType(m_CompleteFieldNames(localFieldEntry.DBFieldName), String)
                                                            .RawName = localFieldEntry.DBFieldName
                                                            .Type = localFieldEntry.DataType
                                                            .Value = tempValue
                                                        End With
                                                        TableColumns.Add(newTableColumn)

                                                    End If

                                                Next FieldIndex

                                                ' An empty column list skips the write entirely. The
                                                ' row is then neither written nor marked done, and
                                                ' no error is raised.
                                                If TableColumns.Count > 0 Then

                                                    SetColumnIndexes(TableColumns)

                                                    If m_StoredProcedureLogging Then
                                                        If localNoSQLDatabaseConnection.ExecuteStoredProc(TableColumns) = False Then

                                                            Throw New Exception(localNoSQLDatabaseConnection.Last_InsertRecord_Error)

                                                        End If
                                                    Else
                                                        ' Unlike the update fallback, a failed direct insert
                                                        ' on this path does not set NeedsReOpen before
                                                        ' throwing.
                                                        If localNoSQLDatabaseConnection.InsertRecord(TableColumns) = False Then

                                                            Throw New Exception(localNoSQLDatabaseConnection.Last_InsertRecord_Error)

                                                        End If

                                                    End If

                                                    Dim InsertEndTime As DateTime = DateTime.Now
                                                    Dim InsertDuration As TimeSpan = InsertEndTime.Subtract(InsertStartTime)

                                                    If OASLogs.m_LogTransactionsDataLog = True Then
                                                        If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName) Then
                                                            OASLogs.LogCustomString(m_DBName, "ClassDBConn:SingleWriteDataToFile Number of records " & RowCount.ToString & " insert time in Milliseconds: " & InsertDuration.TotalMilliseconds.ToString, Nothing)
                                                        End If
                                                    End If

                                                    If OASLogs.m_LogTransactionsDataLog = True Then
                                                        If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName) Then
                                                            If m_UseMilliSecondFieldName Then
                                                                OASLogs.LogCustomString(m_DBName, "Record Logged Successfully: DateAndTime: " & tValuesDateTimeNanoSeconds.ToString(OASDataLog.SQLDateFormat) & "." & tMilliSeconds.ToString, Nothing)
                                                            Else
                                                                OASLogs.LogCustomString(m_DBName, "Record Logged Successfully: DateAndTime: " & tValuesDateTimeNanoSeconds.ToString(OASDataLog.SQLDateFormat & ".fff"), Nothing)
                                                            End If
                                                        End If
                                                    End If

                                                    ' Marking the row here lets a later attempt start
                                                    ' after it, even though the batch continues.
                                                    LastSuccessRowIndexOnFailure = RowIndex

                                                    ' A successful insert clears four recovery flags at
                                                    ' once, 28 to 31, since this insert's failure
                                                    ' handling logs those errors.
                                                    If m_SystemErrorWrite28 = True Then
                                                        m_SystemErrorWrite28 = False
                                                        OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 028", 28, "ClassDBConn: SingleWriteDataToFile: First Write Try: " & m_DBName & " OK", False, False, "")
                                                    End If

                                                    If m_SystemErrorWrite29 = True Then
                                                        m_SystemErrorWrite29 = False
                                                        OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 029", 29, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " OK", False, False, "")
                                                    End If

                                                    If m_SystemErrorWrite30 = True Then
                                                        m_SystemErrorWrite30 = False
                                                        OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 030", 30, "ClassDBConn: SingleWriteDataToFile: OK", False, False, "")
                                                    End If

                                                    If m_SystemErrorWrite31 = True Then
                                                        m_SystemErrorWrite31 = False
                                                        OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 031", 31, "ClassDBConn: SingleWriteDataToFile: Success writing values", False, False, "")
                                                    End If

                                                End If

                                            Catch ex As Exception

                                                'If this is a Network and/or a Local Area Network then the writes are assumed to be more solid and stable than the PC Clients.
                                                If m_DoNotBufferOnError = True Then
                                                    ' After an insert failure, the row is marked done
                                                    ' first when m_DoNotBufferOnError is set or the
                                                    ' message contains 'too large or too small'.
                                                    LastSuccessRowIndexOnFailure = RowIndex
                                                Else
                                                    'If the writes fail due to a Duplicate Field, then the record is only attempted once and is now discarded since it cannot be added to the database.
                                                    If ex.Message.Contains("too large or too small") Then
                                                        LastSuccessRowIndexOnFailure = RowIndex
                                                    End If
                                                End If

                                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 028", 28, "ClassDBConn: SingleWriteDataToFile: Error In First Write Try: " & m_DBName & " Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                m_SystemErrorWrite28 = True
                                                m_NeedsClearTableSystemErrors = True
                                                If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                    If m_UseMilliSecondFieldName Then
                                                        OASLogs.LogCustomString(m_DBName, "****** Record Write Failed: DateAndTime: " & AddHoursToDate(tValuesDateTimeNanoSeconds, m_TimeStampOffsetHours).ToString(OASDataLog.SQLDateFormat) & "." & tMilliSeconds.ToString & " Exception: ", ex)
                                                    Else
                                                        OASLogs.LogCustomString(m_DBName, "****** Record Write Failed: DateAndTime: " & AddHoursToDate(tValuesDateTimeNanoSeconds, m_TimeStampOffsetHours).ToString(OASDataLog.SQLDateFormat & ".fff") & " Exception: ", ex)
                                                    End If
                                                End If

                                                ' Each field's last-logged time is restored to the
                                                ' value saved before the insert, so the uniqueness
                                                ' check does not count the failed row as logged.
                                                Try
                                                    For FieldIndex = 0 To FieldCount - 1
                                                        m_LastLoggedDateTime(FieldIndex) = m_PrevLastLoggedDateTime(FieldIndex)
                                                    Next FieldIndex

                                                Catch ex1 As Exception

                                                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 029", 29, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " Exception 16: " & ex1.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                    m_SystemErrorWrite29 = True
                                                    m_NeedsClearTableSystemErrors = True
                                                    InsertError = True

                                                End Try

                                                'Only retry the Write again if not bad fields in use
                                                tExceptionMessage = ex.Message
                                                ' The message is upper-cased once; every keyword
                                                ' test below compares against this copy.
                                                tExceptionMessage = tExceptionMessage.ToUpper

                                                tUseSingleWriteDataToFile = False

                                                ' Key and duplicate errors are routed to the
                                                ' update-existing branch below. Under
                                                ' stored-procedure logging they take the ordinary
                                                ' path instead.
                                                If m_StoredProcedureLogging = False Then
                                                    If tExceptionMessage.Contains("PRIMARY KEY") Or tExceptionMessage.Contains("UNIQUE KEY") Then
                                                        tUseSingleWriteDataToFile = True
                                                    ElseIf tExceptionMessage.Contains("DUPLICATE") Then
                                                        tUseSingleWriteDataToFile = True
                                                    End If
                                                End If

                                                If tUseSingleWriteDataToFile = False Then

                                                    Try

                                                        ' A dump of every value in the failed row is built,
                                                        ' except when the message is the connection-not-open
                                                        ' error. It is logged as error 30 unless
                                                        ' m_DisableAllDetailWrites is set. Any exception
                                                        ' while building the dump is ignored.
                                                        If tExceptionMessage.Contains("CONNECTION MUST BE OPEN FOR THIS OPERATION") = False Then

                                                            Dim tBuffer As String

                                                            tBuffer = "ClassDBConn: SingleWriteDataToFile: Values To Be Written: " & vbCrLf

                                                            If m_EnableTransactionIDProcessing = True Then
                                                                tBuffer = tBuffer & "DBTransactionID: " & localHigestTransactionID.ToString & vbCrLf
                                                            End If

                                                            If m_UseDateAndTimeField = True Then
                                                                tBuffer = tBuffer & m_DateTimeFieldName & ": "

                                                                If m_UseMilliSecondFieldName = True Then
                                                                    tBuffer = tBuffer & AddHoursToDate(tValuesDateTimeNanoSeconds, m_TimeStampOffsetHours).ToString(OASDataLog.SQLDateFormat) & vbCrLf
                                                                    tBuffer = tBuffer & m_MilliSecondFieldName & ": "
                                                                    tBuffer = tBuffer & tMilliSeconds.ToString & vbCrLf
                                                                Else
                                                                    tBuffer = tBuffer & AddHoursToDate(tValuesDateTimeNanoSeconds, m_TimeStampOffsetHours).ToString(OASDataLog.SQLDateFormat & ".fff") & vbCrLf
                                                                End If

                                                            End If

                                                            If m_UseMicroSecondFieldName = True Then
                                                                tBuffer = tBuffer & m_MicroSecondFieldName & ": "
                                                                tBuffer = tBuffer & tMicroSeconds.ToString & vbCrLf
                                                            End If

                                                            If m_UseNanoSecondFieldName = True Then
                                                                tBuffer = tBuffer & m_NanoSecondFieldName & ": "
                                                                tBuffer = tBuffer & tNanoSeconds.ToString & vbCrLf
                                                            End If


                                                            Try
                                                                'Loop Through all fields (columns) and list the values
                                                                For FieldIndex = 0 To FieldCount - 1

                                                                    tBuffer = tBuffer & m_Fields(FieldIndex).DBFieldName & ": "
                                                                    ' Missing values are listed as 'Bad Quality' instead
                                                                    ' of a value.
                                                                    If valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1) Is Nothing Then
                                                                        'Null Value
                                                                        tBuffer = tBuffer & "Bad Quality" & vbCrLf
                                                                    Else
                                                                        tBuffer = tBuffer & valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1).ToString & vbCrLf
                                                                    End If

                                                                Next FieldIndex

                                                            Catch ex1 As Exception
                                                                InsertError = True
                                                            End Try

                                                            If m_DisableAllDetailWrites = False AndAlso tExceptionMessage.Contains("CONNECTION MUST BE OPEN FOR THIS OPERATION") = False Then

                                                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 030", 30, tBuffer, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                                m_SystemErrorWrite30 = True
                                                                m_NeedsClearTableSystemErrors = True

                                                            End If

                                                        End If

                                                    Catch ex2 As Exception

                                                    End Try

                                                    'If the writes fail due to a Duplicate Field, then the record is only attempted once and is now discarded since it cannot be added to the database.
                                                    If (m_DoNotBufferWhenNullsAreNotAllowedInDatabase = True And (tExceptionMessage.Contains("NULL"))) Or tExceptionMessage.Contains("OVERFLOW") Or tExceptionMessage.Contains("FAILED TO CONVERT PARAMETER") _
                                                                    Or tExceptionMessage.Contains("INVALID CHARACTER") Or tExceptionMessage.Contains("THE SUPPLIED VALUE IS NOT A VALID INSTANCE") Or tExceptionMessage.Contains("OVERFLOW ERROR") _
                                                                    Or tExceptionMessage.Contains("STREAM IS INCORRECT") _
                                                                    Or ((tExceptionMessage.Contains("PRIMARY KEY")) Or (tExceptionMessage.Contains("UNIQUE KEY"))) And (m_DoNotBufferOnPrimaryIndexFailure = True) _
                                                                    Or (tExceptionMessage.Contains("LOGIC ERROR")) _
                                                                    Or (tExceptionMessage.Contains("SYNTAX ERROR")) Then

                                                        ' The listed data errors discard the row. VB's And
                                                        ' binds tighter than Or, so the key test reads
                                                        ' (PRIMARY KEY or UNIQUE KEY) and
                                                        ' m_DoNotBufferOnPrimaryIndexFailure. Those keywords
                                                        ' reach this test only under stored-procedure
                                                        ' logging, since otherwise they are routed to the
                                                        ' update branch.
                                                        LastSuccessRowIndexOnFailure = RowIndex
                                                        'Record is discarded

                                                    Else

                                                        ' Any other insert error fails the connection. Error
                                                        ' 31 is logged, the connection is marked failed and
                                                        ' removed, the tag gets 11, and the batch stops.
                                                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 031", 31, "ClassDBConn: SingleWriteDataToFile: Error writing values", False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                        m_SystemErrorWrite31 = True
                                                        m_NeedsClearTableSystemErrors = True

                                                        'Mark Database as Failure Condition
                                                        m_ConnectionState = ConnectionStateTypes_45.ErrorWritingValues
                                                        m_LastCompleteState = ConnectionStateTypes_45.ErrorWritingValues
                                                        m_LastTimeOpenedDBWithError = DateTime.UtcNow

                                                        'Lock the Connection Hashtable during a delete
                                                        SyncLock DatabaseConnectionsHastable_45

                                                            'Removing the Connection from the Hashtable here will force a new connection to be created the next time around
                                                            'Hide this connection from other things.
                                                            If DatabaseConnectionsHastable_45.ContainsKey(m_DBConnectionNumber) = True Then
                                                                DatabaseConnectionsHastable_45.Remove(m_DBConnectionNumber)
                                                            End If

                                                        End SyncLock

                                                        If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                                            OASWriteTagValues.AddWriteValue(m_TagForErrors, 11)
                                                            If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                OASLogs.LogCustomString(m_DBName, "****** Error Tag set to 11", Nothing)
                                                            End If
                                                        End If
                                                        ' This return leaves the failed row unmarked, so it
                                                        ' and all later rows stay unreported.
                                                        Return False

                                                    End If

                                                Else

                                                    ' The update-existing branch needs a timestamp
                                                    ' column for its WHERE clause. Without
                                                    ' m_UseDateAndTimeField, the key error is only
                                                    ' logged and the row stays unmarked.
                                                    If m_UseDateAndTimeField = True Then
                                                        'The record already exists, update the existing record instead
                                                        Try

                                                            Try

                                                                NeedsFailureStateSet = False
                                                                ' This builds "UPDATE <table> SET a = 1, b = 'x'
                                                                ' WHERE ..." one field at a time.
                                                                UpdateString = "UPDATE " & m_TableNameComplete & " SET "
                                                                Dim AddCommma As Boolean

                                                                ' AddCommma both places the ', ' separators and
                                                                ' records whether any assignment was added, which
                                                                ' decides later whether the statement runs.
                                                                AddCommma = False

                                                                Try

                                                                    For FieldIndex = 0 To FieldCount - 1

                                                                        ' A field is set only when its restored last-logged
                                                                        ' time differs from the row's timestamp, and only
                                                                        ' with the uniqueness check on. With
                                                                        ' UseUniqueDateTime False, no field qualifies and no
                                                                        ' statement runs.
                                                                        If (m_LastLoggedDateTime(FieldIndex) <> tValuesDateTime) And (UseUniqueDateTime = True) Then

                                                                            If valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1) IsNot Nothing Then

                                                                                If AddCommma = True Then
                                                                                    UpdateString = UpdateString & ", "
                                                                                End If
                                                                                ' Literals follow the field type: PostgreSQL
                                                                                ' booleans as true or false and others as 1 or 0,
                                                                                ' floats in invariant culture, strings quoted,
                                                                                ' date-times with three fractional digits, and
                                                                                ' integers through their typed ToString.
                                                                                Select Case m_Fields(FieldIndex).DataType
                                                                                    Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                                                                        tBoolean = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1)
                                                                                        If m_Provider = DBProviderTypes_45.PostgreSQL Then
                                                                                            If tBoolean = True Then
                                                                                                UpdateString = UpdateString & m_Fields(FieldIndex).DBFieldName & " = true"
                                                                                            Else
                                                                                                UpdateString = UpdateString & m_Fields(FieldIndex).DBFieldName & " = false"
                                                                                            End If
                                                                                        Else
                                                                                            If tBoolean = True Then
                                                                                                UpdateString = UpdateString & m_Fields(FieldIndex).DBFieldName & " = 1"
                                                                                            Else
                                                                                                UpdateString = UpdateString & m_Fields(FieldIndex).DBFieldName & " = 0"
                                                                                            End If
                                                                                        End If
                                                                                        AddCommma = True
                                                                                    Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                                                                        ' Here a non-finite or unconvertible float becomes
                                                                                        ' SQL NULL. When OEM_SetNaNToZero is set, a
                                                                                        ' non-finite value becomes 0 instead.
                                                                                        tString = "NULL"
                                                                                        Try
                                                                                            tDouble = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1)
                                                                                            If Double.IsNaN(tDouble) Or Double.IsInfinity(tDouble) Then
                                                                                                If OEM_SetNaNToZero = True Then
                                                                                                    tString = "0"
                                                                                                End If
                                                                                            Else
                                                                                                tString = tDouble.ToString(Globalization.CultureInfo.InvariantCulture)
                                                                                            End If
                                                                                        Catch

                                                                                        End Try
                                                                                        UpdateString = UpdateString & m_Fields(FieldIndex).DBFieldName & " = " & tString
                                                                                        AddCommma = True
                                                                                    Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                                                                        tString = "NULL"
                                                                                        Try
                                                                                            tSingle = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1)
                                                                                            If Single.IsNaN(tSingle) Or Single.IsInfinity(tSingle) Then
                                                                                                If OEM_SetNaNToZero = True Then
                                                                                                    tString = "0"
                                                                                                End If
                                                                                            Else
                                                                                                tString = tSingle.ToString(Globalization.CultureInfo.InvariantCulture)
                                                                                            End If
                                                                                        Catch

                                                                                        End Try
                                                                                        UpdateString = UpdateString & m_Fields(FieldIndex).DBFieldName & " = " & tString
                                                                                        AddCommma = True
                                                                                    ' Integer types are converted to their own .NET type
                                                                                    ' first. A value outside that type's range throws
                                                                                    ' into the field-loop catch, which sets InsertError.
                                                                                    Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                                                                        tInteger = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1)
                                                                                        UpdateString = UpdateString & m_Fields(FieldIndex).DBFieldName & " = " & tInteger.ToString
                                                                                        AddCommma = True
                                                                                    Case ClassOASProperties.DataTypeDBTypes.StringData
                                                                                        tString = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1)
                                                                                        UpdateString = UpdateString & m_Fields(FieldIndex).DBFieldName & " = " & QuoteSqlText(tString)
                                                                                        AddCommma = True
                                                                                    Case ClassOASProperties.DataTypeDBTypes.DateTimeData

                                                                                        Try
                                                                                            tDateTime = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1)
                                                                                            ' This path writes three fractional digits, where
                                                                                            ' the update-first path writes seven.
                                                                                            tString = tDateTime.ToString(OASDataLog.SQLDateFormat & ".fff")
                                                                                            UpdateString = UpdateString & m_Fields(FieldIndex).DBFieldName & " = '" & tString & "'"
                                                                                            AddCommma = True
                                                                                        Catch ex5 As Exception

                                                                                        End Try

                                                                                    Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                                                                        tLongInteger = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1)
                                                                                        UpdateString = UpdateString & m_Fields(FieldIndex).DBFieldName & " = " & tLongInteger.ToString
                                                                                        AddCommma = True
                                                                                    Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                                                                        tShortInteger = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1)
                                                                                        UpdateString = UpdateString & m_Fields(FieldIndex).DBFieldName & " = " & tShortInteger.ToString
                                                                                        AddCommma = True
                                                                                    Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                                                        tSByteInteger = valuesArray(m_NumberOfWriteHeaderRows + (RowIndex * (FieldCount + 1)) + FieldIndex + 1)
                                                                                        UpdateString = UpdateString & m_Fields(FieldIndex).DBFieldName & " = " & tSByteInteger.ToString
                                                                                        AddCommma = True
                                                                                End Select
                                                                                ' Only fields actually written here get their
                                                                                ' last-logged time set to this row's timestamp.
                                                                                m_LastLoggedDateTime(FieldIndex) = tValuesDateTime
                                                                            Else
                                                                                ' A missing InfluxDB Boolean resets AddCommma and
                                                                                ' leaves the loop, so no UPDATE runs even if earlier
                                                                                ' fields were added.
                                                                                If m_Fields(FieldIndex).DataType = ClassOASProperties.DataTypeDBTypes.BooleanData AndAlso m_Provider = DBProviderTypes_45.InfluxDB Then
                                                                                    If m_SystemErrorWrite46 = False Then
                                                                                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - InfluxDB", 46, "InfluxDB does not allow null values for Booleans, record was rejected.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                                                        m_SystemErrorWrite46 = True
                                                                                        m_NeedsClearTableSystemErrors = True
                                                                                    End If
                                                                                    AddCommma = False
                                                                                    Exit For
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    Next FieldIndex

                                                                    If m_SystemErrorWrite36 = True Then
                                                                        m_SystemErrorWrite36 = False
                                                                        OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 036", 36, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " OK", False, False, "")
                                                                    End If

                                                                Catch ex6 As Exception

                                                                    ' After this catch, the WHERE clause is still
                                                                    ' appended and the statement can run with the
                                                                    ' assignments built before the failure.
                                                                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 036", 36, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " Exception 21: " & ex6.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                                    m_SystemErrorWrite36 = True
                                                                    m_NeedsClearTableSystemErrors = True
                                                                    InsertError = True

                                                                End Try

                                                                ' The WHERE clause finds the record by timestamp.
                                                                ' With sub-second columns, it matches the offset
                                                                ' timestamp in SQLDateFormat and then each enabled
                                                                ' sub-second column, for example ' AND <ms> = 123
                                                                ' AND <us> = 456 AND <ns> = 700'. Otherwise it
                                                                ' matches the timestamp with three fractional
                                                                ' digits.
                                                                If m_UseMilliSecondFieldName = True Or m_UseMicroSecondFieldName = True Or m_UseNanoSecondFieldName = True Then
                                                                    UpdateString = UpdateString & " WHERE " & m_DateTimeFieldName & " = '" & AddHoursToDate(tValuesDateTimeNanoSeconds, m_TimeStampOffsetHours).ToString(OASDataLog.SQLDateFormat) & "'"
                                                                    If m_UseMilliSecondFieldName = True Then
                                                                        UpdateString = UpdateString & " AND " & m_MilliSecondFieldName & " = " & tMilliSeconds.ToString("0")
                                                                    End If
                                                                    If m_UseMicroSecondFieldName = True Then
                                                                        UpdateString = UpdateString & " AND " & m_MicroSecondFieldName & " = " & tMicroSeconds.ToString("0")
                                                                    End If
                                                                    If m_UseNanoSecondFieldName = True Then
                                                                        UpdateString = UpdateString & " AND " & m_NanoSecondFieldName & " = " & tNanoSeconds.ToString("0")
                                                                    End If
                                                                Else
                                                                    UpdateString = UpdateString & " WHERE " & m_DateTimeFieldName & " = '" & AddHoursToDate(tValuesDateTimeNanoSeconds, m_TimeStampOffsetHours).ToString(OASDataLog.SQLDateFormat & ".fff") & "'"
                                                                End If

                                                                ' The statement runs only when at least one
                                                                ' assignment was added. Its result is not checked,
                                                                ' and the row is marked done once the call returns.
                                                                If AddCommma = True Then
                                                                    localNoSQLDatabaseConnection.ExecuteStmt(UpdateString)
                                                                    LastSuccessRowIndexOnFailure = RowIndex
                                                                End If

                                                                If m_SystemErrorWrite37 = True Then
                                                                    m_SystemErrorWrite37 = False
                                                                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 037", 37, "ClassDBConn: SingleWriteDataToFile: Writing values in Update Method: " & m_DBName & " OK UpdateString: " & UpdateString, False, False, "")
                                                                End If

                                                            Catch ex3 As Exception

                                                                'If this is a Network and/or a Local Area Network then the writes are assumed to be more solid and stable than the PC Clients.
                                                                If m_DoNotBufferOnError = True Then
                                                                    LastSuccessRowIndexOnFailure = RowIndex
                                                                Else
                                                                    'If the writes fail due to a Duplicate Field, then the record is only attempted once and is now discarded since it cannot be added to the database.
                                                                    If ex.Message.Contains("too large or too small") Then
                                                                        LastSuccessRowIndexOnFailure = RowIndex
                                                                    End If
                                                                End If
                                                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 037", 37, "ClassDBConn: SingleWriteDataToFile: Error writing values in Update Method: " & m_DBName & " Exception: " & ex3.Message & " UpdateString: " & UpdateString, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                                m_SystemErrorWrite37 = True
                                                                m_NeedsClearTableSystemErrors = True
                                                                ' A syntax error in the generated statement discards
                                                                ' the row. Any other error fails the connection and
                                                                ' stops the batch with False.
                                                                If ex3.Message.ToUpper.Contains("INCORRECT SYNTAX NEAR") Then
                                                                    LastSuccessRowIndexOnFailure = RowIndex
                                                                Else
                                                                    'Mark DB with Failure
                                                                    'Mark Database as Failure Condition
                                                                    m_ConnectionState = ConnectionStateTypes_45.ErrorWritingValues
                                                                    m_LastCompleteState = ConnectionStateTypes_45.ErrorWritingValues
                                                                    m_LastTimeOpenedDBWithError = DateTime.UtcNow

                                                                    'Lock the Connection Hashtable during a delete
                                                                    SyncLock DatabaseConnectionsHastable_45

                                                                        'Removing the Connection from the Hashtable here will force a new connection to be created the next time around
                                                                        'Hide this connection from other things.
                                                                        If DatabaseConnectionsHastable_45.ContainsKey(m_DBConnectionNumber) = True Then
                                                                            localNoSQLDatabaseConnection = DatabaseConnectionsHastable_45(m_DBConnectionNumber)
                                                                            DatabaseConnectionsHastable_45.Remove(m_DBConnectionNumber)
                                                                        End If

                                                                    End SyncLock

                                                                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then

                                                                        OASWriteTagValues.AddWriteValue(m_TagForErrors, 11)
                                                                        If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                            OASLogs.LogCustomString(m_DBName, "****** Error Tag set to 11", Nothing)
                                                                        End If

                                                                    End If

                                                                    Return False
                                                                End If
                                                            End Try

                                                            If m_SystemErrorWrite38 = True Then
                                                                m_SystemErrorWrite38 = False
                                                                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 038", 38, "ClassDBConn: SingleWriteDataToFile: Writing values: " & m_DBName & " OK", False, False, "")
                                                            End If

                                                        Catch ex4 As Exception

                                                            ' Catch 038 marks the row only under the same two
                                                            ' conditions as before. It writes 11 to the tag and
                                                            ' marks the connection failed, but does not remove
                                                            ' it from the shared table before returning False.
                                                            If m_DoNotBufferOnError = True Then
                                                                LastSuccessRowIndexOnFailure = RowIndex
                                                            Else
                                                                If ex.Message.Contains("too large or too small") Then
                                                                    LastSuccessRowIndexOnFailure = RowIndex
                                                                End If
                                                            End If

                                                            If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                                                OASWriteTagValues.AddWriteValue(m_TagForErrors, 11)
                                                                If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                                                                    OASLogs.LogCustomString(m_DBName, "****** Error Tag set to 11", Nothing)
                                                                End If
                                                            End If

                                                            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 038", 38, "ClassDBConn: SingleWriteDataToFile: Error writing values: " & m_DBName & " Exception: " & ex4.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                                            m_SystemErrorWrite38 = True
                                                            m_NeedsClearTableSystemErrors = True
                                                            'Mark Database as Failure Condition
                                                            m_ConnectionState = ConnectionStateTypes_45.ErrorWritingValues
                                                            m_LastCompleteState = ConnectionStateTypes_45.ErrorWritingValues
                                                            m_LastTimeOpenedDBWithError = DateTime.UtcNow

                                                            Return False

                                                        End Try

                                                    End If

                                                End If

                                            End Try

                                        End If

                                        If m_SystemErrorWrite39 = True Then
                                            m_SystemErrorWrite39 = False
                                            OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 039", 39, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " OK", False, False, "")
                                        End If

                                    Catch ex As Exception

                                        ' Unexpected failures on the insert path outside the inner
                                        ' handlers set InsertError, which skips every remaining
                                        ' row.
                                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 039", 39, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " Exception 08: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                        m_SystemErrorWrite39 = True
                                        m_NeedsClearTableSystemErrors = True
                                        InsertError = True

                                    End Try

                                    ReadExecutionCount = 8

                                End If

                                ReadExecutionCount = 9

                            End If

                            ReadExecutionCount = 10

                            If m_SystemErrorWrite40 = True Then
                                m_SystemErrorWrite40 = False
                                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 040", 40, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " OK", False, False, "")
                            End If

                        Catch ex As Exception
                            ' Step 3 is the update decision, which indexes updateArray by row. Its
                            ' report therefore adds the array length and the row index, which show
                            ' whether the entry was out of range.
                            If ReadExecutionCount = 3 Then
                                Dim tBuffer As String
                                tBuffer = "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " Error Step: " & ReadExecutionCount.ToString & vbCrLf
                                If updateArray Is Nothing Then
                                    tBuffer = tBuffer & "updateArray is nothing" & vbCrLf
                                Else
                                    tBuffer = tBuffer & "updateArray length: " & updateArray.GetLength(0).ToString & vbCrLf
                                End If
                                tBuffer = tBuffer & "RowIndex: " & RowIndex.ToString & vbCrLf
                                tBuffer = tBuffer & " Exception 05: " & ex.Message
                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 040", 40, tBuffer, False, False, "", New System.Diagnostics.StackFrame(0, True))
                            Else
                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 040", 40, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " Error Step: " & ReadExecutionCount.ToString & " Exception 05: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                            End If
                            m_SystemErrorWrite40 = True
                            m_NeedsClearTableSystemErrors = True
                            ' InsertError stops the later rows, while the method itself continues
                            ' to the end-of-batch checks.
                            InsertError = True

                        End Try

                        Try

                            If (m_CreateOnlyOneRecord = True) And (m_UseDateAndTimeField = True) And (m_StoredProcedureLogging = False) Then

                                Try
                                    'SYNTAX: DELETE FROM table_name WHERE [condition];
                                    UpdateString = "DELETE FROM " & m_TableNameComplete
                                    UpdateString = UpdateString & " WHERE " & m_DateTimeFieldName & " < '" & AddHoursToDate(tValuesDateTimeNanoSeconds, m_TimeStampOffsetHours).ToString(OASDataLog.SQLDateFormat) & "'"
                                    If OASLogs.m_LogTransactionsDataLog = True Then
                                        If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName) Then
                                            OASLogs.LogCustomString(m_DBName, "Syntax for removing old records: " & UpdateString, Nothing)
                                        End If
                                    End If
                                    If m_SystemErrorWrite41 = True Then
                                        m_SystemErrorWrite41 = False
                                        OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 041", 41, "ClassDBConn: SingleWriteDataToFile: Removing all records for Log Only One Record: OK", False, False, "")
                                    End If

                                Catch ex As Exception

                                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 041", 41, "ClassDBConn: SingleWriteDataToFile: Error removing all records for Log Only One Record: Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                    m_SystemErrorWrite41 = True
                                    m_NeedsClearTableSystemErrors = True

                                End Try

                            End If

                            If m_SystemErrorWrite42 = True Then
                                m_SystemErrorWrite42 = False
                                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 042", 42, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " OK", False, False, "")
                            End If

                        Catch ex As Exception

                            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 042", 42, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " Exception 06: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                            m_SystemErrorWrite42 = True
                            m_NeedsClearTableSystemErrors = True
                            InsertError = True

                        End Try

                    End If

                Next RowIndex 'Buffered Write Loop

                If m_SystemErrorWrite43 = True Then
                    m_SystemErrorWrite43 = False
                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 043", 43, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " OK", False, False, "")
                End If

            Catch ex As Exception

                ' An exception escaping the row loop ends the call with False without changing the
                ' connection state.
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 043", 43, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " Exception 02: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                m_SystemErrorWrite43 = True
                m_NeedsClearTableSystemErrors = True
                Return False
            End Try

            'If Not In Failure State Remove Old Data
            Try
                ' Even after a full loop, the call succeeds only while the connection is Open. A
                ' failure state set by an earlier call, or in this one, makes it return False and
                ' writes 12 to the error tag.
                If m_ConnectionState <> ConnectionStateTypes_45.Open Then
                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                        OASWriteTagValues.AddWriteValue(m_TagForErrors, 12)
                        If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                            OASLogs.LogCustomString(m_DBName, "****** Error Tag set to 12", Nothing)
                        End If
                    End If
                    Return False
                End If

                Dim RemoveOldData As Boolean

                ' Old-row removal runs at most once per day. m_LastDayRemoved holds the day of the
                ' month of the last run, read in UTC or local time according to TimeStampIsUTC. If
                ' it holds 14 and today is the 15th, removal runs; a call on the 14th of a later
                ' month, with no run in between, is skipped.
                RemoveOldData = False
                If (m_RemoveOldData = True) And (m_UseDateAndTimeField = True) And (m_StoredProcedureLogging = False) Then
                    If ModuleCommon.TimeStampIsUTC Then
                        If m_LastDayRemoved <> Date.UtcNow.Day Then
                            RemoveOldData = True
                        End If
                    Else
                        If m_LastDayRemoved <> Date.Now.Day Then
                            RemoveOldData = True
                        End If
                    End If

                End If

                ' m_RemoveOldDataRequested forces a run whatever the day. It still requires
                ' m_RemoveOldData, a timestamp column, no stored-procedure logging and an Open
                ' connection.
                If (m_RemoveOldData = True) And (RemoveOldData = True Or m_RemoveOldDataRequested = True) And (m_UseDateAndTimeField = True) And (m_StoredProcedureLogging = False) Then
                    If m_ConnectionState = ConnectionStateTypes_45.Open Then

                        If ModuleCommon.TimeStampIsUTC Then
                            ' The day is recorded before RemoveOldRows runs. A removal that throws
                            ' is therefore not retried until the next day, unless a run is
                            ' requested.
                            m_LastDayRemoved = Date.UtcNow.Day
                        Else
                            m_LastDayRemoved = Date.Now.Day
                        End If
                        RemoveOldRows()
                    End If
                End If

                ' The confirmation tag is set True after every batch that reaches this point,
                ' including one in which no row was written.
                If (m_UseTagValueForConfirmation = True) And (m_TagForConfirmation <> "") And (m_ConfirmWithSuccessWhenWrittenToBuffer = False) Then

                    OASWriteTagValues.AddWriteValue(m_TagForConfirmation, True)
                    If (OASLogs.m_LogTransactionsDataLog = True) AndAlso ((OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_DBName)) Then
                        OASLogs.LogCustomString(m_DBName, "ClassDBConn:SingleWriteDataToFile: Confirmation Tag set to True", Nothing)
                    End If

                End If

                ' This controls the Alarm logging state.
                ' Clear any faulted alarm state on successful write.
                If m_LastAlarmState = True Then

                    ' A previously raised logging alarm is answered with a 'DB Logging Started'
                    ' entry.
                    Dim NewAlarmToProcess As ClassAlarmToProcess

                    If ModuleCommon.TimeStampIsUTC Then
                        NewAlarmToProcess = New ClassAlarmToProcess(m_DBName & "_DataLogDB", "System", "DataLog", 0, m_DBName & " DB Logging Started", False, 0, Date.UtcNow, 0, False, False)
                    Else
                        NewAlarmToProcess = New ClassAlarmToProcess(m_DBName & "_DataLogDB", "System", "DataLog", 0, m_DBName & " DB Logging Started", False, 0, DateTime.Now, 0, False, False)
                    End If

                    ' The entry is queued under a lock on the shared alarm queue, and
                    ' m_LastAlarmState is cleared so that the entry is queued only once per alarm
                    ' episode.
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(NewAlarmToProcess)
                    End SyncLock

                    m_LastAlarmState = False

                End If

                If m_SystemErrorWrite44 = True Then
                    m_SystemErrorWrite44 = False
                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 044", 44, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " OK", False, False, "")
                End If

            Catch ex As Exception

                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 044", 44, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " Exception 03: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                m_SystemErrorWrite44 = True
                m_NeedsClearTableSystemErrors = True
                Return False
            End Try

            If m_SystemErrorWrite45 = True Then
                m_SystemErrorWrite45 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 045", 45, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " Main OK", False, False, "")
            End If

            ' True means the loop finished, the connection is Open and the end-of-batch steps
            ' succeeded. Individual rows may still have been skipped without being written.
            Return True

        Catch ex As Exception

            ' Step 45 is the last-resort handler. It returns False without marking the connection
            ' failed or changing LastSuccessRowIndexOnFailure.
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 045", 45, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_DBName & " Main Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            m_SystemErrorWrite45 = True
            m_NeedsClearTableSystemErrors = True
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Turns a string into a single-quoted SQL literal by doubling any quote inside it, so it's
    ''' becomes 'it''s'. Both UPDATE builders in this class use it for string fields.
    ''' </summary>
    Private Shared Function QuoteSqlText(ByVal value As String) As String
        ' Nothing becomes the empty literal '' instead of throwing on Replace.
        If value Is Nothing Then
            Return "''"
        End If
        Return "'" & value.Replace("'", "''") & "'"
    End Function

End Class
