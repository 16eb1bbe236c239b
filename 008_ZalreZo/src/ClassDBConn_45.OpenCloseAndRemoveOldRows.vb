' Handles the end of an open, the close and release of a shared provider connection, and the
' deletion of old logged rows for one data-logging connection. OpenComplete runs when an open
' finishes. Unless a close or reopen is pending, it marks this instance's GUID as active on the
' shared entry in DatabaseConnectionsHastable_45, can create the table, and moves the state from
' Pending to Open. CloseConnection can flush values, then calls ReleaseProviderConnection, which
' drops the shared entry only when no other instance is still using it, queues a logging-stopped
' alarm and sets m_Closed. RemoveOldRows runs under ConnectionWriteLock and picks a delete method
' per provider, and WarnIfNarrowKeyLacksSubSecondFields checks each narrow table's key once. Each
' system-error flag pairs a failure log with one recovery log on the next success.
Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions

Partial Class ClassDBConn_45
    Inherits ClassEnumerations_45

#Region "Private Variables"

#Region "Class Variables"

#End Region

#End Region

#Region "Connection Entry Point Routines"

#Region "Connecting"

    Private Sub OpenComplete()
        Try
            ' A completion that arrives while closing is ignored, so a connection being torn down
            ' is never marked open.
            If FlagForClosing Then
                Exit Sub
            End If
            ' A reopen request consumes this completion. The flag is cleared, SetToOpenAgain is
            ' set, and a Pending state falls back to Closed instead of being promoted. The shared
            ' hashtable entry is left untouched.
            If NeedsReOpen = True Then
                NeedsReOpen = False
                SetToOpenAgain = True
                If m_ConnectionState = ConnectionStateTypes_45.Pending Then
                    If OASLogs.m_LogTransactionsDataLog = True Then
                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                            OASLogs.LogCustomString(m_DBName, "ClassDBConn:OpenComplete: Needs reopen and set to closed", Nothing)
                        End If
                    End If
                    m_ConnectionState = ConnectionStateTypes_45.Closed
                End If
                Exit Sub
            End If
            ' Step1 records how far the block got, so the error text shows the stage that threw: 6
            ' is the shared-entry update, 9 is table creation and 11 is the state change.
            Dim Step1 As Integer = 0
            Try
                Step1 = 1
                If OASLogs.m_LogTransactionsDataLog = True Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                        OASLogs.LogCustomString(m_DBName, "ClassDBConn:OpenComplete: Completed Open", Nothing)
                    End If
                End If
                Step1 = 2
                ' Several instances can share one provider entry keyed by m_DBConnectionNumber, so
                ' the table is locked. This instance's GUID is stored as True in DBConnNames,
                ' which ReleaseProviderConnection later reads as "still in use".
                SyncLock DatabaseConnectionsHastable_45
                    If DatabaseConnectionsHastable_45.ContainsKey(m_DBConnectionNumber) Then
                        Step1 = 6
                        localNoSQLDatabaseConnection = DirectCast(DatabaseConnectionsHastable_45(m_DBConnectionNumber), ClassNoSQLDatabaseConnection_45)
                        localNoSQLDatabaseConnection.SetState(ConnectionStateTypes_45.Open, m_InstanceGUID)
                        If localNoSQLDatabaseConnection.DBConnNames.ContainsKey(m_InstanceGUID) Then
                            localNoSQLDatabaseConnection.DBConnNames.Item(m_InstanceGUID) = True
                        Else
                            localNoSQLDatabaseConnection.DBConnNames.Add(m_InstanceGUID, True)
                        End If
                    End If
                End SyncLock

                ' CreateTableAndFields takes ConnectionWriteLock itself, so table creation is
                ' serialized with writes.
                If m_StoredProcedureLogging = False AndAlso m_CreateAndVerifyTable = True Then
                    Step1 = 9
                    CreateTableAndFields()
                End If

                ' Only a Pending state is promoted. The connection string, user name and password
                ' are copied into the m_Open fields, so they keep the values that were in force
                ' when the open succeeded.
                If m_ConnectionState = ConnectionStateTypes_45.Pending Then
                    Step1 = 10
                    Step1 = 11
                    m_ConnectionState = ConnectionStateTypes_45.Open

                    m_LastCompleteState = ConnectionStateTypes_45.Open
                    m_OpenConnectionString = m_ConnectionString
                    m_OpenUserName = m_UserName
                    m_OpenPassword = m_Password
                End If

                ' This pairs with the 005 failure log in the Catch below: the first success
                ' afterwards logs the same key with False instead of True, then clears the flag so
                ' the entry is not repeated.
                If m_SystemErrorOpenConnection5 = True Then
                    m_SystemErrorOpenConnection5 = False
                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 005", 5, "ClassDBConn: OpenComplete: Opening Database: Logging Group: " & m_DBName & " ServerName: " & m_ServerName & " m_Database: " & m_Database & " TableName: " & m_TableNameComplete, False, False, "")
                End If
                ' Any failure path in this method sets m_NeedsClearDBSystemErrors, and it is acted
                ' on only after a pass with no exception.
                If m_NeedsClearDBSystemErrors = True Then
                    ClearSystemErrorsForOpen(False)
                End If


            Catch ex As Exception
                ' The message is built in CR LF separated parts. Each later part sits in its own
                ' Try, so one unreadable part does not lose the rest. A missing InnerException
                ' makes the last Try append "Cannot obtain Inner Exception" instead.
                Dim errstr As String = "ClassDBConn: OpenComplete: Error Opening Database: Logging Group: " & m_DBName & " ServerName: " & m_ServerName & " m_Database: " & m_Database & " TableName: " & m_TableNameComplete & Chr(13) & Chr(10) & " Step: " & Step1.ToString & Chr(13) & Chr(10)
                Try
                    errstr = errstr & "Exception String: " & ex.ToString & Chr(13) & Chr(10)
                Catch ex1 As Exception
                    errstr = errstr & "Cannot obtain string message of exception" & Chr(13) & Chr(10)
                End Try
                Try
                    errstr = errstr & "Exception StackTrace: " & ex.StackTrace & Chr(13) & Chr(10)
                Catch ex1 As Exception
                    errstr = errstr & "Cannot obtain Stack Trace" & Chr(13) & Chr(10)
                End Try
                Try
                    errstr = errstr & "Exception InnerException: " & ex.InnerException.Message
                Catch ex1 As Exception
                    errstr = errstr & "Cannot obtain Inner Exception"
                End Try

                ' Errors in the inner block are logged under the 005 key and errors in the outer
                ' block under 006, so each recovery flag clears only its own entry.
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "OpenConnection - 005", 5, errstr, False, False, "", New StackFrame(0, True))
                m_SystemErrorOpenConnection5 = True
                m_NeedsClearDBSystemErrors = True
                If OASLogs.m_LogTransactionsDataLog = True Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                        OASLogs.LogCustomString(m_DBName, "ClassDBConn:OpenComplete: Error Opening Database: Logging Group: " & m_DBName & " ServerName: " & m_ServerName & " m_Database: " & m_Database & " TableName: " & m_TableNameComplete & " Exception: " & ex.Message, ex)
                    End If
                End If
            End Try
            ' The inner Catch swallows its exception, so this 006 recovery log still runs after an
            ' inner 005 failure.
            If m_SystemErrorOpenConnection6 = True Then
                m_SystemErrorOpenConnection6 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 006", 6, "ClassDBConn: OpenComplete: Main OK", False, False, "")
            End If
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "OpenConnection - 006", 6, "ClassDBConn: OpenComplete: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorOpenConnection6 = True
            m_NeedsClearDBSystemErrors = True
        End Try
    End Sub

    ''' <summary>
    ''' m_Closed is set at the end of CloseConnection even when that method fails, so a second call
    ''' here does nothing.
    ''' </summary>
    Friend Sub CheckToClose()
        If m_Closed = False Then
            Me.CloseConnection(False)
            Me.KillDBConn()
        End If
    End Sub

    Private Sub ReleaseProviderConnection()
        If Me.localNoSQLDatabaseConnection IsNot Nothing Then
            Try
                SyncLock DatabaseConnectionsHastable_45
                    ' This instance is marked inactive before the other users are counted, so its
                    ' own True value cannot keep the entry alive.
                    If localNoSQLDatabaseConnection.DBConnNames.ContainsKey(m_InstanceGUID) Then
                        localNoSQLDatabaseConnection.DBConnNames.Item(m_InstanceGUID) = False
                    End If
                    If Me.m_DBConnectionNumber IsNot Nothing Then
                        If DatabaseConnectionsHastable_45.ContainsKey(Me.m_DBConnectionNumber) Then
                            ' The entry is removed only if it is still this instance's object, so
                            ' a different provider stored under the same number is left alone.
                            If DatabaseConnectionsHastable_45(Me.m_DBConnectionNumber) Is Me.localNoSQLDatabaseConnection Then
                                ' The entry stays while another instance's open is pending on it
                                ' or while any DBConnNames value is True. Example: names {this:
                                ' False, other: True} keeps it; {this: False} with state Open
                                ' removes it.
                                Dim stillInUseByOtherName As Boolean =
                                    (Me.localNoSQLDatabaseConnection.State = ConnectionStateTypes_45.Pending) AndAlso
                                    (Me.localNoSQLDatabaseConnection.DBConnPendingName <> "") AndAlso
                                    (Me.localNoSQLDatabaseConnection.DBConnPendingName <> m_InstanceGUID)
                                For Each value As Object In Me.localNoSQLDatabaseConnection.DBConnNames.Values
                                    If TypeOf value Is Boolean AndAlso CBool(value) Then
                                        stillInUseByOtherName = True : Exit For
                                    End If
                                Next
                                ' Exit Try releases the lock and also skips CloseReplacedProvider,
                                ' so a provider still in use is not passed on.
                                If stillInUseByOtherName Then Exit Try
                                DatabaseConnectionsHastable_45.Remove(Me.m_DBConnectionNumber)
                            End If
                        End If
                    End If
                End SyncLock
                ClassCommon_45.CloseReplacedProvider(localNoSQLDatabaseConnection, DatabaseConnectionsHastable_45)
            Catch ex As Exception
                'NOP nothing to do if exception
            End Try
        End If
    End Sub

    Friend Sub CloseConnection(localStoppingRuntime As Boolean)
        Try


            ' When the runtime is stopping, one last ProcessValues pass runs under the write lock
            ' to flush values. It is skipped if a write is already pending.
            If localStoppingRuntime = True Then
                If Me.WriteIsPending = False Then
                    SyncLock ConnectionWriteLock()
                        ProcessValues(False, Nothing, False, False, "", False, "", Nothing, False, False, True)
                    End SyncLock
                End If
            End If
            ReleaseProviderConnection()

            ' The state becomes Closed even if the shared entry was kept for other users.
            m_ConnectionState = ConnectionStateTypes_45.Closed
            m_LastCompleteState = ConnectionStateTypes_45.Closed
            ' The "DB Logging Stopped" alarm is queued only when the last alarm state was active.
            ' It carries UTC or local time to match TimeStampIsUTC, and the shared queue is locked
            ' for the Enqueue.
            If m_LastAlarmState = True Then
                Dim tmpAlarmToProcess As ClassAlarmToProcess
                If TimeStampIsUTC = True Then
                    tmpAlarmToProcess = New ClassAlarmToProcess(m_DBName & "_DataLogDB", "System", "DataLog", 0, m_DBName & " DB Logging Stopped", False, 0, DateTime.UtcNow, 0, False, False)
                Else
                    tmpAlarmToProcess = New ClassAlarmToProcess(m_DBName & "_DataLogDB", "System", "DataLog", 0, m_DBName & " DB Logging Stopped", False, 0, DateTime.Now, 0, False, False)
                End If
                SyncLock OASAlarms.AlarmsToProcessQueue
                    OASAlarms.AlarmsToProcessQueue.Enqueue(tmpAlarmToProcess)
                End SyncLock
                m_LastAlarmState = False
            End If

            ClearValues()
            If m_SystemErrorCloseConnection1 = True Then
                m_SystemErrorCloseConnection1 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "CloseConnection - 001", 1, "ClassDBConn: CloseConnection: Main OK", False, False, "")
            End If
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "CloseConnection - 001", 1, "ClassDBConn: CloseConnection: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorCloseConnection1 = True
            m_NeedsClearDBSystemErrors = True
        End Try

        ' This sits outside the Try, so a failed close still counts as closed and CheckToClose
        ' will not retry it.
        m_Closed = True
    End Sub

#End Region

#End Region

#Region "Database Responses"

    Friend Sub CreateTableAndFields()
        SyncLock ConnectionWriteLock()
            CreateTableAndFieldsOnConnection()
        End SyncLock
    End Sub

    Private Sub RemoveOldRows()
        ' This must be called inside the ConnectionWriteLock as the first task
        m_RemoveOldDataRequested = False
        ' The request flag is cleared before any work is done, so a failed delete does not leave
        ' the request set.
        Dim RemoveOldDate As Date
        Dim NowDate As Date

        ' The cutoff is midnight at the start of the day m_RemoveOldDataDays back. Example: with 7
        ' days at 14:30 on the 15th, the cutoff is 00:00 on the 8th; rows from the 8th are kept.
        ' Setting the Kind makes ToUniversalTime convert a local cutoff and leave a UTC one
        ' unchanged.
        If TimeStampIsUTC = True Then
            NowDate = Date.UtcNow
            NowDate = NowDate.AddDays(0 - m_RemoveOldDataDays)
            RemoveOldDate = Date.SpecifyKind(NowDate.Date, DateTimeKind.Utc)
        Else
            NowDate = Date.Now
            NowDate = NowDate.AddDays(0 - m_RemoveOldDataDays)
            RemoveOldDate = Date.SpecifyKind(NowDate.Date, DateTimeKind.Local)
        End If

        Try
            Dim localTableNameComplete As String = localNoSQLDatabaseConnection.DBTableComplete
            ' The stored field name is used by the SQL and Cassandra paths. MongoDB instead gets
            ' the field name cleaned by CleanDBFieldName.
            Dim localDateTimeFieldName As String = CStr(m_CompleteFieldNames.Item(m_DateTimeFieldName))

            Select Case m_Provider
                Case DBProviderTypes_45.MongoDB
                    ' MongoDB and both InfluxDB paths receive the cutoff in UTC, while Firebase
                    ' receives it with its Utc or Local kind as computed.
                    localNoSQLDatabaseConnection.DeleteManyRecords(OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, False, ModuleCommon.CleanDBFieldTypes.CleanWithoutWrap), RemoveOldDate.ToUniversalTime)
                Case DBProviderTypes_45.InfluxDB
                    DirectCast(localNoSQLDatabaseConnection, ClassInfluxDBDatabaseConnection_45).DeleteOlderThan(localTableNameComplete, RemoveOldDate.ToUniversalTime)
                Case DBProviderTypes_45.InfluxDBv2
                    DirectCast(localNoSQLDatabaseConnection, ClassInfluxDB_V2DatabaseConnection_45).DeleteOlderThan(RemoveOldDate.ToUniversalTime)
                Case DBProviderTypes_45.Firebase
                    DirectCast(localNoSQLDatabaseConnection, ClassFirebaseDatabaseConnection_45).DeleteRowsBefore(RemoveOldDate)
                Case DBProviderTypes_45.Cassandra
                    ' Cassandra supports direct time DELETE only per-partition, so delete
                    ' the old days one partition-day at a time.
                    RemoveOldCassandraRows(localTableNameComplete, localDateTimeFieldName, RemoveOldDate)
                Case Else
                    ' The default path builds one statement: DELETE FROM table WHERE field <
                    ' 'cutoff'. Redshift formats the literal with RedshiftTime, as its table
                    ' creation does, and every other provider uses SQLShortDateFormat.
                    Dim DBCmdText As String = "DELETE FROM " & localTableNameComplete & " WHERE " & localDateTimeFieldName & " < '"
                    If m_Provider = DBProviderTypes_45.Redshift Then    ' to be consistent with the table creation code
                        DBCmdText &= ClassRedshiftDatabaseConnection_45.RedshiftTime(RemoveOldDate) & "'"
                    Else
                        DBCmdText &= RemoveOldDate.ToString(OASDataLog.SQLShortDateFormat) & "'"
                    End If
                    ' A False result is turned into an exception, so it reaches the same logging
                    ' path as a thrown error.
                    If localNoSQLDatabaseConnection.ExecuteStmt(DBCmdText) = False Then
                        Throw New Exception("The statement failed: " & DBCmdText)
                    End If
            End Select

            If m_SystemErrorRemoveOldData = True Then
                m_SystemErrorRemoveOldData = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "Remove Old Data - 001", 1, "OK", False, False, "")
            End If
        Catch ex As Exception
            ' The failure text includes the cutoff, and the flag makes the next successful removal
            ' log "OK" under the same key.
            m_SystemErrorRemoveOldData = True
            OASLogs.LogSystemError(0, True, "DataLog", SetName, "Remove Old Data - 001", 1, "ClassDBConn: Removing the rows of " & m_TableNameComplete & " older than " & RemoveOldDate.ToString(OASDataLog.SQLShortDateFormat) & " failed: " & ex.Message, False, False, "")
            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                    OASLogs.LogCustomString(m_DBName, "Remove Old Data failed", ex)
                End If
            End If

        End Try

    End Sub
    ''' <summary>Cassandra cannot do DELETE "WHERE date &lt;" (a range delete needs the full
    ''' partition key), so remove old rows one whole day at a time.</summary>
    Private Sub RemoveOldCassandraRows(ByVal table As String, ByVal field As String, ByVal startDate As Date)
        ' Find the existing days (partitions) holding the date field.
        Dim selectCols As New List(Of TableColumn)
        ' This single DateTime column tells ExecuteReader how to read the field from each row.
        selectCols.Add(New TableColumn(field, field, ClassOASProperties.DataTypeDBTypes.DateTimeData, False, Nothing))
        Dim Stmt As String = "SELECT DISTINCT " & field & " FROM " & table
        Dim dayList As List(Of Dictionary(Of String, Object)) = localNoSQLDatabaseConnection.ExecuteReader(Stmt, selectCols)
        ' Nothing means the read failed. An empty list is not an error; it simply deletes nothing.
        If dayList Is Nothing Then
            Throw New Exception("The statement failed: " & Stmt)
        End If

        ' Both sides are compared in UTC. Row values are labelled UTC with SpecifyKind, without
        ' any conversion.
        Dim startUtc As Date = startDate.ToUniversalTime
        For Each dayRow As Dictionary(Of String, Object) In dayList
            If dayRow.ContainsKey(field) AndAlso dayRow.Item(field) IsNot Nothing Then
                Dim dayUtc As Date = DateTime.SpecifyKind(CDate(dayRow.Item(field)), DateTimeKind.Utc)
                ' Only days strictly before the cutoff are deleted. Example: with a cutoff on the
                ' 8th and partitions for the 6th, 7th and 8th, only the 6th and 7th are deleted.
                If Date.Compare(dayUtc, startUtc) < 0 Then
                    ' The table is prefixed with m_Database, and the partition value is written as
                    ' a literal with ConvertDate.
                    Dim DBCmdText As String = "DELETE FROM " & m_Database & "." & table & " WHERE " & field & " = '" & localNoSQLDatabaseConnection.ConvertDate(dayUtc) & "'"
                    If localNoSQLDatabaseConnection.ExecuteStmt(DBCmdText) = False Then
                        ' The first failed delete stops the loop; days already deleted stay
                        ' deleted.
                        Throw New Exception("The statement failed: " & DBCmdText)
                    End If
                End If
            End If
        Next
    End Sub
    Private Sub WarnIfNarrowKeyLacksSubSecondFields()
        ' A narrow table whose primary key lacks the enabled sub-second fields can repeat
        ' the key for two values of one tag in the same second, so a warning is logged
        ' once per table.
        Try

            ' The check runs only when a date-time field is used, the logging type is narrow, at
            ' least one sub-second field is enabled, and this table has not been checked yet.
            If m_UseDateAndTimeField = False Then Exit Sub
            If m_LoggingType <> LoggingTypeTypes_45.ContinuousNarrow AndAlso
               m_LoggingType <> LoggingTypeTypes_45.DataChangeNarrow AndAlso
               m_LoggingType <> LoggingTypeTypes_45.EventDrivenNarrow Then Exit Sub
            If m_UseMilliSecondFieldName = False AndAlso
               m_UseMicroSecondFieldName = False AndAlso
               m_UseNanoSecondFieldName = False Then Exit Sub
            If String.Equals(m_NarrowKeyCheckedTable, m_TableNameComplete, StringComparison.OrdinalIgnoreCase) Then Exit Sub

            ' The table is recorded as checked right after the key is read, even if the key is
            ' empty. If PrimaryKeyColumns throws, the table is not recorded, so the next call
            ' tries again.
            Dim KeyColumns As List(Of String) = localNoSQLDatabaseConnection.PrimaryKeyColumns()
            m_NarrowKeyCheckedTable = m_TableNameComplete          ' checked once per table
            If KeyColumns Is Nothing OrElse KeyColumns.Count = 0 Then Exit Sub

            Dim MissingSubSecondFields As New List(Of String)
            ' Lowercased field names are matched with a case-sensitive Contains, so a match
            ' depends on PrimaryKeyColumns returning lowercase names.
            If m_UseMilliSecondFieldName AndAlso Not KeyColumns.Contains(m_MilliSecondFieldName.ToLower) Then MissingSubSecondFields.Add(m_MilliSecondFieldName)
            If m_UseMicroSecondFieldName AndAlso Not KeyColumns.Contains(m_MicroSecondFieldName.ToLower) Then MissingSubSecondFields.Add(m_MicroSecondFieldName)
            If m_UseNanoSecondFieldName AndAlso Not KeyColumns.Contains(m_NanoSecondFieldName.ToLower) Then MissingSubSecondFields.Add(m_NanoSecondFieldName)
            If MissingSubSecondFields.Count = 0 Then Exit Sub            ' key already includes every enabled sub-second field

            ' The message lists the current key columns and each missing field. Example: key (tag,
            ' time) with milliseconds enabled reports the millisecond field.
            m_SystemErrorCreateTable8 = True
            OASLogs.LogSystemError(0, True, "DataLog", SetName, "CreateTable - 008", 8, "ClassDBConn: Narrow table " & m_TableNameComplete & " has the " &
                   "primary key (" & String.Join(", ", KeyColumns) & "), without " & String.Join(", ", MissingSubSecondFields) & ". " &
                   "It was created before OAS 22.2.0.3 added the sub-second fields to a narrow table's key, so two values of one tag in the " &
                   "same second repeat the key and rows are lost (refused, or on Cassandra overwritten). To fix it, log to a new table name " &
                   "so the engine creates the table with the new key, or rebuild this table's primary key to include " & String.Join(", ", MissingSubSecondFields) & ".", False, False, "")

        Catch ex As Exception
            ' A failed check is written only to the transaction log, never as a system error.
            If OASLogs.m_LogTransactionsDataLog Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                    OASLogs.LogCustomString(m_DBName, "Narrow key check failed", ex)
                End If
            End If
        End Try
    End Sub

#End Region

End Class
