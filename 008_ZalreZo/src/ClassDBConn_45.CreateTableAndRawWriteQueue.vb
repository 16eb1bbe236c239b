' Prepares the logging table on a shared database connection and moves queued raw rows either to
' the database or to direct buffering. CreateTableAndFieldsOnConnection builds the expected column
' layout from the timestamp and field settings, fetches the group's connection, creates or extends
' the table and reconciles its index. Each failing stage records its own connection state,
' system-error flag, optional error tag value and alarm. Producers add row batches to
' RawWriteValuesQueue through UpdateRawWriteQueue; ProcessRawWriteQueue drains the whole queue
' into a background task that writes under ConnectionWriteLock, while CheckToBufferDirectly drains
' it into the direct-to-file path once the queue is large or a minute has passed.
Imports BrateRa

Partial Friend Class ClassDBConn_45
    Inherits ClassEnumerations_45

    ''' <summary>
    ''' Runs in guarded stages: connection fetch, table and column setup, a success check, then
    ''' index reconciliation. The connection-fetch and success-check handlers exit the method, so
    ''' later stages run only after earlier ones succeed. Each m_SystemError* flag is set on failure
    ''' and cleared, with a single recovery log entry, the next time that stage succeeds, so a
    ''' repeating failure does not flood the log with recovery messages.
    ''' </summary>
    Private Sub CreateTableAndFieldsOnConnection()

        Try

            ' No table work starts once FlagForClosing is set; the queue methods below check the
            ' same flag.
            If FlagForClosing Then Exit Sub

            ' localTable is the column layout the table should have; it drives table creation, the
            ' missing-column check and the index comparison, and its Indexed flags decide which
            ' columns form the timestamp index.
            Dim localTable As New List(Of TableColumn) 'List of fields 

            If m_EnableTransactionIDProcessing Then
                ' When transaction IDs are enabled this column is first in the layout and is
                ' always marked indexed.
                localTable.Add(New TableColumn("DBTransactionID", "DBTransactionID", ClassFENREVELProperties.DataTypeDBTypes.LongInteger, True, Nothing))
            End If

            ' True only for the three narrow logging types when a date field is used; in that case
            ' the timestamp columns join the index even without m_UsePrimaryIndex.
            Dim ReadSingleTimeStampFlag As Boolean = (m_UseDateAndTimeField AndAlso (m_LoggingType = LoggingTypeTypes_45.ContinuousNarrow Or m_LoggingType = LoggingTypeTypes_45.DataChangeNarrow Or m_LoggingType = LoggingTypeTypes_45.EventDrivenNarrow))

            ' Gives the same value as the date column's Indexed flag below, so the sub-second
            ' columns are indexed exactly when the date column is. Example: narrow mode with a
            ' date field and no primary index gives True; a non-narrow mode without primary index
            ' gives False.
            Dim ReadClientDateTime As Boolean = m_UsePrimaryIndex OrElse ReadSingleTimeStampFlag

            If m_UseDateAndTimeField Then
                ' Column names come from m_CompleteFieldNames, keyed by the raw field name, while
                ' RawName keeps the raw name for the comparisons further down.
                localTable.Add(New TableColumn(m_CompleteFieldNames(m_DateTimeFieldName), m_DateTimeFieldName, ClassFENREVELProperties.DataTypeDBTypes.DateTimeData, If(m_UsePrimaryIndex, True, ReadSingleTimeStampFlag), Nothing))
            End If

            If m_UseMilliSecondFieldName Then
                localTable.Add(New TableColumn(m_CompleteFieldNames(m_MilliSecondFieldName), m_MilliSecondFieldName, ClassFENREVELProperties.DataTypeDBTypes.LongInteger, ReadClientDateTime, Nothing))
            End If

            If m_UseMicroSecondFieldName Then
                localTable.Add(New TableColumn(m_CompleteFieldNames(m_MicroSecondFieldName), m_MicroSecondFieldName, ClassFENREVELProperties.DataTypeDBTypes.LongInteger, ReadClientDateTime, Nothing))
            End If

            If m_UseNanoSecondFieldName Then
                localTable.Add(New TableColumn(m_CompleteFieldNames(m_NanoSecondFieldName), m_NanoSecondFieldName, ClassFENREVELProperties.DataTypeDBTypes.LongInteger, ReadClientDateTime, Nothing))
            End If

            Dim fieldcount As Integer = 0

            ' In narrow modes only the first configured field (fieldcount 0) is indexed, so with
            ' fields A, B and C only A joins the key; in other modes no data field is indexed.
            For Each ThisItem In m_Fields
                Dim myIsIndexed As Boolean = False

                If (m_LoggingType = LoggingTypeTypes_45.ContinuousNarrow Or m_LoggingType = LoggingTypeTypes_45.DataChangeNarrow Or m_LoggingType = LoggingTypeTypes_45.EventDrivenNarrow) AndAlso fieldcount < 1 Then
                    myIsIndexed = True
                End If
                localTable.Add(New TableColumn(m_CompleteFieldNames(ThisItem.DBFieldName), ThisItem.DBFieldName, ThisItem.DataType, myIsIndexed, Nothing))

                fieldcount += 1

            Next

            Try
                ' The group's connection is looked up by m_DBConnectionNumber; a missing entry or
                ' an object of another type makes this step throw, which lands in the handler
                ' below.
                localNoSQLDatabaseConnection = DirectCast(DatabaseConnectionsHastable_45(m_DBConnectionNumber), ClassNoSQLDatabaseConnection_45)
                localNoSQLDatabaseConnection.DBTableComplete = m_TableNameComplete
                ' Recovery log: the CreateTable - 002 flag was left by an earlier failure, so
                ' success is reported once and the flag cleared.
                If m_SystemErrorCreateTable2 Then
                    m_SystemErrorCreateTable2 = False
                    FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 002", 2, "ClassDBConn: CreateTableAndFields: Success: Logging Group: " & m_DBName, False, False, "")
                End If
            Catch ex As Exception

                If FENREVELLogs.m_LogTransactionsDataLog Then
                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                        FENREVELLogs.LogCustomString(m_DBName, Nothing, ex)
                    End If
                End If

                ' Error tag value 5 marks a failure to reach the connection; the tag is written
                ' only when error tags are on, a tag name is set and success is not confirmed on
                ' buffering.
                If m_UseTagValueForErrors And (m_TagForErrors <> "") And (Not m_ConfirmWithSuccessWhenWrittenToBuffer) Then

                    FENREVELWriteTagValues.AddWriteValue(m_TagForErrors, 5)

                    If FENREVELLogs.m_LogTransactionsDataLog Then
                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                            FENREVELLogs.LogCustomString(m_DBName, "****** Error Tag set to 5", ex)
                        End If
                    End If

                End If

                FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateTable - 002", 2, "ClassDBConn: CreateTableAndFields: Error accessing Active Connnection: Logging Group: " & m_DBName & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorCreateTable2 = True
                m_NeedsClearTableSystemErrors = True

                m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                m_LastTimeOpenedDBWithError = Date.UtcNow

                ' Under the hashtable lock the failed connection entry is removed, if still
                ' present, so this connection number no longer maps to it.
                SyncLock DatabaseConnectionsHastable_45

                    If DatabaseConnectionsHastable_45.ContainsKey(m_DBConnectionNumber) Then
                        localNoSQLDatabaseConnection = DirectCast(DatabaseConnectionsHastable_45(m_DBConnectionNumber), ClassNoSQLDatabaseConnection_45)
                        DatabaseConnectionsHastable_45.Remove(m_DBConnectionNumber)
                    End If

                End SyncLock

                Dim newalarm As ClassAlarmToProcess

                ' The alarm time is taken in UTC or local time according to TimeStampIsUTC; the
                ' message text names the failing stage.
                If TimeStampIsUTC Then

                    newalarm = New ClassAlarmToProcess(m_DBName & "_DataLogDB", "System", "DataLog", 0, m_DBName & " DB Logging Error Opening DB", True, 0.0, Date.UtcNow, 0, False, False)

                Else

                    newalarm = New ClassAlarmToProcess(m_DBName & "_DataLogDB", "System", "DataLog", 0, m_DBName & " DB Logging Error Opening DB", True, 0.0, Date.Now, 0, False, False)

                End If

                ' The alarm queue is shared with other threads, so enqueueing takes its lock.
                SyncLock FENREVELAlarms.AlarmsToProcessQueue
                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(newalarm)
                End SyncLock

                m_LastAlarmState = True

                Exit Sub

            End Try

            ' Failures from here through the column step are not caught locally; they reach the
            ' outermost handler, which logs CreateTable - 007 without changing m_ConnectionState
            ' or raising an alarm.
            localNoSQLDatabaseConnection.GetTable(m_TableNameComplete, 1)


            ' Only a missing table is created; an existing table keeps its columns and is brought
            ' up to date by the reconciliation below.
            If Not localNoSQLDatabaseConnection.TableExists(m_TableNameComplete) Then

                Select Case SetDBProvider
                    Case ClassEnumerations_45.DBProviderTypes_45.MongoDB

                        ' MongoDB has no separate create-table step; inserting a placeholder
                        ' document with myUniqueColumnValue "1" creates the collection. It is
                        ' deleted further down, once the index step has run.
                        Dim MongoDBInitColumnList As New List(Of TableColumn)

                        Dim newcolumn As New TableColumn With {.Name = "myUniqueColumnValue", .RawName = "myUniqueColumnValue", .Type = ClassFENREVELProperties.DataTypeDBTypes.StringData, .Value = "1"}

                        MongoDBInitColumnList.Add(newcolumn)

                        localNoSQLDatabaseConnection.InsertRecord(MongoDBInitColumnList)

                    Case Else
                        localNoSQLDatabaseConnection.CreateTable(m_TableNameComplete, localTable)
                End Select

            End If


            ' MongoDB documents have no fixed column set, so column reconciliation is skipped for
            ' that provider.
            Select Case SetDBProvider
                Case ClassEnumerations_45.DBProviderTypes_45.MongoDB

                    'Skip Column Adds

                Case Else

                    ' Existing columns are keyed by lower-cased raw name and mapped to their
                    ' stored spelling, so a column differing only in case counts as present; when
                    ' two names collide after lowering, the first spelling is kept.
                    Dim ExistingColumnList As List(Of TableColumn) = localNoSQLDatabaseConnection.ColumnsInTable

                    Dim AddedColumnList As New List(Of TableColumn)

                    Dim ColumnNamesDictionary As New Dictionary(Of String, Object)

                    For Each ThisItem In ExistingColumnList

                        If Not ColumnNamesDictionary.ContainsKey(ThisItem.RawName.ToLower) Then
                            ColumnNamesDictionary.Add(ThisItem.RawName.ToLower, ThisItem.RawName)
                        End If

                    Next

                    For Each ThisItem In localTable

                        If Not ColumnNamesDictionary.ContainsKey(ThisItem.RawName.ToLower) Then

                            ' For a column about to be added on PostgreSQL, the complete name is
                            ' rebuilt from the lower-cased raw name, so later writes use the
                            ' lower-case form.
                            If SetDBProvider = ClassEnumerations_45.DBProviderTypes_45.PostgreSQL Then
                                If m_CompleteFieldNames.ContainsKey(ThisItem.RawName) Then
                                    m_CompleteFieldNames(ThisItem.RawName) = FENREVELDataLog.CleanDBFieldName(ThisItem.RawName.ToLower, True, m_DataLogProviderType, False, (m_DataLogProviderType = DBProviderTypes.PostgreSQL), CleanDBFieldTypes.Complete)
                                End If
                            End If

                            AddedColumnList.Add(ThisItem)

                        Else

                            ' Example: the layout has "Temp" and the table has "temp"; no column
                            ' is added, and the complete name for "Temp" is rebuilt from "temp" so
                            ' writes use the table's own spelling.
                            If CStr(ColumnNamesDictionary(ThisItem.RawName.ToLower)) <> ThisItem.RawName Then 'If fields are different then try to change completefields

                                If m_CompleteFieldNames.ContainsKey(ThisItem.RawName) Then
                                    Dim existingRawName As String = ColumnNamesDictionary(ThisItem.RawName.ToLower)
                                    m_CompleteFieldNames(ThisItem.RawName) = FENREVELDataLog.CleanDBFieldName(existingRawName, True, m_DataLogProviderType, False, (m_DataLogProviderType = DBProviderTypes.PostgreSQL), CleanDBFieldTypes.Complete)
                                End If

                            End If

                        End If

                    Next


                    ' All missing columns go in one AddColumns call; when nothing is missing the
                    ' call is skipped.
                    If AddedColumnList.Count > 0 Then

                        localNoSQLDatabaseConnection.AddColumns(AddedColumnList)

                    End If

                    WarnIfNarrowKeyLacksSubSecondFields()

            End Select


            ' Reached only after the table and its columns are in place, so pending CreateTable -
            ' 004 and 005 flags are cleared here with a recovery entry.
            Try

                If m_SystemErrorCreateTable4 Then
                    m_SystemErrorCreateTable4 = False
                    FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 004", 4, "Success accessing table", False, False, "")
                End If

                If m_SystemErrorCreateTable5 Then
                    m_SystemErrorCreateTable5 = False
                    FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 005", 5, "Success accessing table", False, False, "")
                End If

            Catch ex As Exception

                If FENREVELLogs.m_LogTransactionsDataLog Then
                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                        FENREVELLogs.LogCustomString(m_DBName, Nothing, ex)
                    End If
                End If

                ' Error tag value 6 marks a table-stage failure, under the same tag conditions as
                ' value 5 above.
                If m_UseTagValueForErrors And (m_TagForErrors <> "") And (Not m_ConfirmWithSuccessWhenWrittenToBuffer) Then

                    FENREVELWriteTagValues.AddWriteValue(m_TagForErrors, 6)

                    If FENREVELLogs.m_LogTransactionsDataLog Then
                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                            FENREVELLogs.LogCustomString(m_DBName, "****** Error Tag set to 6", ex)
                        End If
                    End If

                End If

                FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateTable - 005", 5, "ClassDBConn: CreateTableAndFields: Error creating Table: Logging Group: " & m_DBName & " TableName: " & m_TableNameComplete & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorCreateTable5 = True
                m_NeedsClearTableSystemErrors = True

                m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorCreatingTable
                m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorCreatingTable
                m_LastTimeOpenedDBWithError = Date.UtcNow

                Dim newalarm As ClassAlarmToProcess

                If TimeStampIsUTC Then

                    newalarm = New ClassAlarmToProcess(m_DBName & "_DataLogDB", "System", "DataLog", 0, m_DBName & " DB Logging Error Creating Table", True, 0.0, Date.UtcNow, 0, False, False)

                Else

                    newalarm = New ClassAlarmToProcess(m_DBName & "_DataLogDB", "System", "DataLog", 0, m_DBName & " DB Logging Error Creating Table", True, 0.0, Date.Now, 0, False, False)

                End If

                SyncLock FENREVELAlarms.AlarmsToProcessQueue
                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(newalarm)
                End SyncLock

                m_LastAlarmState = True

                Exit Sub

            End Try

            Try

                Dim TimeStampIndexName As String = ""
                Dim ChangeIndexName As String = ""
                ' A quoted name is rebuilt with quotes around the last part only. Example: "s"."t"
                ' has its quotes stripped to s.t, becomes s.tDataTimeStamp, then s."tDataTimeStamp
                ' after the dot replacement, and finally s."tDataTimeStamp" with the closing
                ' quote.
                If m_TableNameComplete.Contains(ControlChars.Quote) Then
                    Dim TableNameComplete As String = m_TableNameComplete
                    TableNameComplete = TableNameComplete.Replace("""", "")
                    TimeStampIndexName = TableNameComplete & "DataTimeStamp"
                    TimeStampIndexName = TimeStampIndexName.Replace(".", ".""") & ControlChars.Quote
                    ChangeIndexName = TableNameComplete & "TransactionID"
                    ChangeIndexName = ChangeIndexName.Replace(".", ".""") & ControlChars.Quote
                Else
                    TimeStampIndexName = m_TableNameComplete & "DataTimeStamp"
                    ChangeIndexName = m_TableNameComplete & "TransactionID"
                End If

                ' Unless both the primary index and the date field are on, both indexes are
                ' dropped and, with transaction IDs enabled, a unique index on DBTransactionID is
                ' created under the timestamp index name; MongoDB takes a key document, the other
                ' providers a column list.
                If Not (m_UsePrimaryIndex And m_UseDateAndTimeField) Then

                    localNoSQLDatabaseConnection.DropIndex(TimeStampIndexName)
                    localNoSQLDatabaseConnection.DropIndex(ChangeIndexName)

                    If m_EnableTransactionIDProcessing Then
                        If SetDBProvider = ClassEnumerations_45.DBProviderTypes_45.MongoDB Then
                            localNoSQLDatabaseConnection.CreateIndex(TimeStampIndexName, True, "{DBTransactionID:1}")
                        Else
                            localNoSQLDatabaseConnection.CreateIndex(TimeStampIndexName, True, "DBTransactionID")
                        End If
                    End If

                    ' On MongoDB the placeholder document inserted when the collection was created
                    ' is deleted here.
                    If SetDBProvider = ClassEnumerations_45.DBProviderTypes_45.MongoDB Then
                        localNoSQLDatabaseConnection.DeleteRecord("{'myUniqueColumnValue' : '1'}")
                    End If

                Else

                    'Figure out if there is a difference - if so drop and rebuild
                    Dim PrimaryKeyColumnList As List(Of String) = localNoSQLDatabaseConnection.ColumnsInIndex(TimeStampIndexName)

                    ' The index is rebuilt when any current index column has no indexed match in
                    ' localTable (compared by complete name, ignoring case), or when any indexed
                    ' layout column is missing from the index list.
                    Dim indexChanged As Boolean = False

                    For Each ThisItem2 As String In PrimaryKeyColumnList
                        'look in local table
                        Dim isStillColumn As Boolean = False

                        For Each TC As TableColumn In localTable

                            If TC.Indexed AndAlso TC.Name.ToLower.Equals(ThisItem2.ToLower) Then
                                isStillColumn = True
                                Exit For
                            End If
                        Next

                        If isStillColumn Then Continue For
                        indexChanged = True
                        Exit For
                    Next

                    For Each ThisItem3 As TableColumn In localTable
                        ' List.Contains is case-sensitive, so this match succeeds only when
                        ' ColumnsInIndex reports the name in lower case.
                        If ThisItem3.Indexed = True AndAlso Not PrimaryKeyColumnList.Contains(ThisItem3.RawName.ToLower) Then
                            indexChanged = True
                            Exit For
                        End If
                    Next

                    If indexChanged Then

                        localNoSQLDatabaseConnection.DropIndex(TimeStampIndexName)
                        localNoSQLDatabaseConnection.DropIndex(ChangeIndexName)

                        If m_UsePrimaryIndex And m_UseDateAndTimeField Then

                            ' The indexed columns are gathered in layout order in two forms:
                            ' "A:1,B:1" for a MongoDB key document and "A,B" as a column list for
                            ' the other providers.
                            Dim myIndex As String = ""
                            Dim myIndexes As String = ""
                            For Each ThisItem3 As TableColumn In localTable
                                If ThisItem3.Indexed = True Then
                                    myIndex &= ThisItem3.RawName & ":1,"
                                    myIndexes &= ThisItem3.RawName & ","
                                End If
                            Next

                            ' The trailing comma is cut off. In this branch the date column is
                            ' always indexed, so at least one name is present and neither string
                            ' is empty.
                            myIndex = myIndex.Substring(0, myIndex.Length - 1)
                            myIndexes = myIndexes.Substring(0, myIndexes.Length - 1)
                            Try

                                Select Case SetDBProvider
                                    Case ClassEnumerations_45.DBProviderTypes_45.MongoDB
                                        localNoSQLDatabaseConnection.CreateIndex(m_TableNameComplete & "DataTimeStamp", True, "{" & myIndex & "}")
                                        localNoSQLDatabaseConnection.DeleteRecord("{'myUniqueColumnValue' : '1'}")
                                    Case Else
                                        localNoSQLDatabaseConnection.CreateIndex(TimeStampIndexName, True, myIndexes)
                                End Select

                            Catch ex As Exception
                                ' A failed index build sets the flag and is passed on to the
                                ' handler below, which aborts the setup.
                                m_SystemErrorCreateFields17 = True
                                Throw
                            End Try

                        Else
                            If m_EnableTransactionIDProcessing Then
                                Select Case SetDBProvider
                                    Case ClassEnumerations_45.DBProviderTypes_45.MongoDB
                                        localNoSQLDatabaseConnection.CreateIndex(m_TableNameComplete & "TransactionID", True, "{ DBTransactionID }")
                                    Case Else
                                        localNoSQLDatabaseConnection.CreateIndex(ChangeIndexName, True, "DBTransactionID")
                                End Select
                            End If
                        End If

                    End If

                End If

                ' Reaching this point means the index stage completed, so pending CreateFields -
                ' 017 and CreateTable - 007 flags are cleared with one recovery entry each.
                If m_SystemErrorCreateFields17 Then
                    m_SystemErrorCreateFields17 = False
                    FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateFields - 017", 17, "ClassDBConn: CreateTableAndFields: Creating Fields : Logging Group: " & m_DBName, False, False, "")
                End If

                If m_SystemErrorCreateTable7 Then
                    m_SystemErrorCreateTable7 = False
                    FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateTable - 007", 7, "ClassDBConn: CreateTableAndFields: Main OK", False, False, "")

                End If

            Catch ex As Exception


                If FENREVELLogs.m_LogTransactionsDataLog Then
                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                        FENREVELLogs.LogCustomString(m_DBName, Nothing, ex)
                    End If
                End If

                ' Error tag value 7 marks an index-stage failure, under the same tag conditions as
                ' above.
                If m_UseTagValueForErrors And (m_TagForErrors <> "") And (Not m_ConfirmWithSuccessWhenWrittenToBuffer) Then

                    FENREVELWriteTagValues.AddWriteValue(m_TagForErrors, 7)

                    If FENREVELLogs.m_LogTransactionsDataLog Then
                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                            FENREVELLogs.LogCustomString(m_DBName, "****** Error Tag set to 7", ex)
                        End If
                    End If

                End If

                ' Index failures, including the rethrow from the index build, are reported as
                ' CreateFields - 017 and leave the connection state at ErrorCreatingFields.
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateFields - 017", 17, "ClassDBConn: CreateTableAndFields: Error creating Fields 8: Logging Group: " & m_DBName & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorCreateFields17 = True
                m_NeedsClearTableSystemErrors = True

                m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorCreatingFields
                m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorCreatingFields
                m_LastTimeOpenedDBWithError = Date.UtcNow

                Dim newalarm As ClassAlarmToProcess

                If TimeStampIsUTC Then

                    newalarm = New ClassAlarmToProcess(m_DBName & "_DataLogDB", "System", "DataLog", 0, m_DBName & " DB Logging Error Creating Fields", True, 0.0, Date.UtcNow, 0, False, False)

                Else

                    newalarm = New ClassAlarmToProcess(m_DBName & "_DataLogDB", "System", "DataLog", 0, m_DBName & " DB Logging Error Creating Fields", True, 0.0, Date.Now, 0, False, False)

                End If

                SyncLock FENREVELAlarms.AlarmsToProcessQueue
                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(newalarm)
                End SyncLock

                m_LastAlarmState = True

            End Try

        Catch ex As Exception

            If FENREVELLogs.m_LogTransactionsDataLog Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                    FENREVELLogs.LogCustomString(m_DBName, Nothing, ex)
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CreateTable - 007", 7, "ClassDBConn: CreateTableAndFields: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorCreateTable7 = True
            m_NeedsClearTableSystemErrors = True

        End Try


    End Sub


    ''' <summary>
    ''' Each call enqueues one batch of rows as a single queue item; both drains copy whole items,
    ''' so a batch is never split. The flags are set after the lock is released.
    ''' </summary>
    Friend Sub UpdateRawWriteQueue(ByVal ArrayOfRawObjects() As Object)

        If FlagForClosing Then Exit Sub

        SyncLock RawWriteValuesQueue
            RawWriteValuesQueue.Enqueue(ArrayOfRawObjects)
        End SyncLock

        WaitingForUpdateRawWrite = False
        WriteQueueHasValues = True

    End Sub

    Friend Function IsMSMQ() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' WriteIsPending keeps one drain in flight: it is set here and cleared by the task
    ''' continuation, so a call arriving while a write runs returns at once and its rows stay queued
    ''' for a later call.
    ''' </summary>
    Friend Sub ProcessRawWriteQueue()

        If WriteIsPending OrElse FlagForClosing Then Exit Sub

        WriteIsPending = True

        Dim ItemToWrite() As Object

        SyncLock RawWriteValuesQueue

            ' With an empty queue both flags are cleared, so nothing stays marked as pending or
            ' waiting.
            If RawWriteValuesQueue.Count < 1 Then
                WriteIsPending = False
                WriteQueueHasValues = False
                Exit Sub
            End If

            SetWriteValuesPending = True

            ' CopyTo keeps queue order, oldest batch first, and clearing inside the same lock
            ' means batches added afterwards wait for the next drain instead of being written
            ' twice. Example: three queued batches give a three-element array.
            ReDim ItemToWrite(RawWriteValuesQueue.Count - 1)

            RawWriteValuesQueue.CopyTo(ItemToWrite, 0)

            RawWriteValuesQueue.Clear()

            WriteQueueHasValues = False 'Don't leave WriteQueueHasValues = true if Queue is cleared

        End SyncLock

        Try

            ' The task is created unstarted so its continuation is attached before SetWriteValues
            ' can run.
            Dim t1 As New Task(Sub() SetWriteValues(ItemToWrite))

            t1.ContinueWith(Sub(tt)

                                ' On success a pending Write - 001 flag is cleared with one
                                ' recovery entry. On a fault the first inner exception of the
                                ' task's AggregateException is logged, otherwise an
                                ' unknown-exception message; the error flag is set only when
                                ' m_LogErrors is on.
                                If tt.Status = TaskStatus.RanToCompletion Then
                                    If m_SystemErrorWrite1 Then
                                        m_SystemErrorWrite1 = False
                                        FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 001", 1, "ClassDBConn: SetWriteValues: Logging Group: " & m_DBName & " ServerName: " & m_ServerName & " m_Database: " & m_Database & " TableName: " & m_TableNameComplete, False, False, "")
                                    End If
                                Else
                                    If FENREVELLogs.m_LogErrors Then
                                        If tt.Status = TaskStatus.Faulted Then
                                            FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 001", 1, "ClassDBConn: SetWriteValues: Logging Group: " & m_DBName & " ServerName: " & m_ServerName & " m_Database: " & m_Database & " TableName: " & m_TableNameComplete & " Exception: " & tt.Exception.InnerException.Message, False, False, "", New StackFrame(0, True))

                                        Else
                                            FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 001", 1, "ClassDBConn: SetWriteValues: Logging Group: " & m_DBName & " ServerName: " & m_ServerName & " m_Database: " & m_Database & " TableName: " & m_TableNameComplete & " Exception Unknown", False, False, "", New StackFrame(0, True))
                                        End If

                                        m_SystemErrorWrite1 = True
                                        m_NeedsClearTableSystemErrors = True

                                    End If

                                End If

                                ' Both flags are cleared whatever the outcome, so the next call
                                ' can start another drain.
                                WriteIsPending = False
                                SetWriteValuesPending = False

                            End Sub)

            t1.Start()

        Catch ex As Exception
            ' If creating or starting the task throws, WriteIsPending is reset so later calls can
            ' drain again.
            WriteIsPending = False
        End Try

    End Sub

    ''' <summary>
    ''' Drains the queue into the direct buffering path instead of the database: each row goes to
    ''' ProcessValuesForDirectToFile, then ProcessDirectlyToFile runs once for the whole drain.
    ''' WriteIsPending is not checked here.
    ''' </summary>
    Friend Sub CheckToBufferDirectly()

        If FlagForClosing Then Exit Sub

        Dim executiontime As DateTime = Date.UtcNow

        Dim TimeSince As Boolean = False

        ' TimeSince is True when the last direct check is more than 60 s in the past, or more than
        ' 60 s in the future, as after a clock change. Example: now at 100 s and last at 30 s
        ' gives True; last at 70 s gives False.
        If m_LastCheckBufferToWriteDirectlyTime < (executiontime.AddSeconds(-60)) Or m_LastCheckBufferToWriteDirectlyTime > (executiontime.AddSeconds(60)) Then
            TimeSince = True
        End If

        Dim ItemToWrite() As Object

        SyncLock RawWriteValuesQueue

            If RawWriteValuesQueue.Count < 1 Then
                WriteQueueHasValues = False
                Exit Sub
            End If

            ' Below the threshold nothing is drained: the queue must hold more than 50 batches, or
            ' TimeSince must hold, so small queues collect for up to a minute.
            If Not (RawWriteValuesQueue.Count > 50 Or TimeSince) Then
                Exit Sub
            End If

            ReDim ItemToWrite(RawWriteValuesQueue.Count - 1)

            RawWriteValuesQueue.CopyTo(ItemToWrite, 0)

            RawWriteValuesQueue.Clear()

            WriteQueueHasValues = False 'Don't leave WriteQueueHasValues = true if Queue is cleared

        End SyncLock

        Dim singlerecord As Boolean
        Dim count As Integer

        Dim ArrayOfRawObjects() As Object
        Dim BoolVal1 As Boolean
        Dim BoolVal2 As Boolean
        Dim BoolVal3 As Boolean
        Dim BoolVal4 As Boolean
        Dim BoolOverwriteNewValue As Boolean
        Dim boolEmpty As Boolean = False

        Dim ExceptionInDirectValues As Boolean = False

        Dim LastExceptionText As String = ""
        Dim TagNameForException As String = ""


        Try

            Dim ArrayOfArrayOfRawObjects() As Object

            ' Each queued item is one batch from UpdateRawWriteQueue; a Nothing or empty batch is
            ' skipped without touching the row variables.
            For Each ArrayOfArrayOfRawObjects In ItemToWrite

                singlerecord = False
                boolEmpty = False

                If ArrayOfArrayOfRawObjects Is Nothing Then
                    boolEmpty = True
                End If

                Dim count2 As Integer = If(boolEmpty, 0, ArrayOfArrayOfRawObjects.GetLength(0)) 'Each an array representing a row of data from the reading

                If count2 < 1 Then
                    boolEmpty = True
                End If

                If Not boolEmpty Then

                    ' Set once any row is processed; ProcessDirectlyToFile below runs only when
                    ' this is True.
                    ExceptionInDirectValues = True

                    For count = 0 To count2 - 1 'Each item in the update from one execution/read 

                        ArrayOfRawObjects = ArrayOfArrayOfRawObjects(count)

                        ' Each row is an array whose element 0 holds the field values, elements 1
                        ' to 5 flags and texts, element 6 the flat where-clause array, and
                        ' elements 7 and 8 two more flags.
                        Dim ArrayOfFields As Object() = CType(ArrayOfRawObjects(0), Object())

                        BoolVal1 = CType(ArrayOfRawObjects(1), Boolean) 'SingleRecordFlag
                        BoolVal2 = CType(ArrayOfRawObjects(2), Boolean) 'TimeStampIsUTC
                        LastExceptionText = CType(ArrayOfRawObjects(3), String) 'LastExceptionText
                        BoolVal3 = CType(ArrayOfRawObjects(4), Boolean) 'CheckWhereClauses
                        TagNameForException = CType(ArrayOfRawObjects(5), String) 'TagNameForException

                        Dim ArrayOfWhereClauses As Object() = CType(ArrayOfRawObjects(6), Object())

                        Dim ArrayOfUpdateQuery() As ClassUpdateQuery_45
                        ' The where array holds flat triplets of Boolean, Boolean and String.
                        ' Example: six elements give two ClassUpdateQuery_45 objects, built from
                        ' elements 0 to 2 and 3 to 5.
                        Dim ArrayCount1 As Integer = CInt(ArrayOfWhereClauses.GetLength(0) / 3)

                        Dim myintcount2 As Integer = 0

                        ReDim ArrayOfUpdateQuery(ArrayCount1 - 1)

                        For j = 0 To ArrayCount1 - 1

                            Dim BoolVal11 As Boolean = CType(ArrayOfWhereClauses(myintcount2), Boolean)
                            myintcount2 += 1
                            Dim BoolVal12 As Boolean = CType(ArrayOfWhereClauses(myintcount2), Boolean)
                            myintcount2 += 1
                            Dim TagValue As String = CType(ArrayOfWhereClauses(myintcount2), String)
                            myintcount2 += 1

                            ArrayOfUpdateQuery(j) = New ClassUpdateQuery_45(BoolVal11, BoolVal12, TagValue)

                        Next

                        BoolVal4 = CType(ArrayOfRawObjects(7), Boolean) 'Process last exception tag
                        BoolOverwriteNewValue = CType(ArrayOfRawObjects(8), Boolean) 'If Array of Where clauses contains a field from the data then overwrite as the last value will always be the most recent (for instance an Insert and an Update where alternate states result in an insert, then an update then an insert - the insert should overwrite the first insert writing only 1 record, then the update and not write another insert - if OverwriteNewValue = true)


                        ProcessValuesForDirectToFile(ArrayOfFields, ArrayOfUpdateQuery, BoolVal4)
                    Next

                End If 'Only if there is something to write

            Next

            ' The flags and texts passed here are those of the last row read in the loop, so every
            ' row in one drain is finished with that row's settings.
            If ExceptionInDirectValues Then

                ProcessDirectlyToFile(BoolVal2, LastExceptionText, BoolVal3, TagNameForException, BoolOverwriteNewValue)

                ' Resetting the check time restarts the 60-second window that TimeSince measures.
                m_LastCheckBufferToWriteDirectlyTime = Date.UtcNow
                m_ProcessValuesLastWriteTime = Date.UtcNow

            End If

            If m_SystemErrorBuffer1 Then
                m_SystemErrorBuffer1 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Buffer - 001", 1, "ClassDBConn: CheckToBufferDirectly: Main OK", False, False, "")
            End If

        Catch ex As Exception

            ' A failure sets the Buffer - 001 flag, so the next successful drain logs recovery
            ' once.
            FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Buffer - 001", 1, "ClassDBConn: CheckToBufferDirectly: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorBuffer1 = True
            m_NeedsClearTableSystemErrors = True

        End Try
    End Sub

    ''' <summary>
    ''' Runs on the task started by ProcessRawWriteQueue; ConnectionWriteLock keeps this write from
    ''' overlapping any other code that takes the same lock while it uses the connection.
    ''' </summary>
    Private Sub SetWriteValues(ByVal ArrayOfArrayOfRawObjects() As Object)

        SyncLock ConnectionWriteLock
            SetWriteValuesOnConnection(ArrayOfArrayOfRawObjects)
        End SyncLock

    End Sub


End Class
