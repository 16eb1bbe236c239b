' Adapts the NoSQL connection base to Cassandra through the Cassandra driver. Connect builds the
' cluster and a session on the DBName keyspace, creating the keyspace when needed, and every later
' call runs CQL text or a prepared statement on that one session. Schema helpers build CREATE
' TABLE, ALTER TABLE and CREATE INDEX text from TableColumn lists, mapping platform data types to
' CQL names through one cached dictionary, and read the schema back from system_schema. Many
' statements leave their rows in cassandraRowSet, which the schema readers and GetTableData walk
' straight after, so no other execute may come between a statement and its read. Methods that use
' m_NoSQLSystemErrors file a failure under a key made of GroupType, Name and an operation suffix,
' then remove that key and log one OK line on their next success.
Imports Cassandra
Imports System.Text
Imports System.Data
Imports System.Reflection
Imports System.Globalization

Public Class ClassCassandraDatabaseConnection_45
    Inherits ClassNoSQLDatabaseConnection_45

    ''' <summary>
    ''' Built once per Connect from the host, port and optional credentials; CloseConnection shuts
    ''' it down and TableExists reads its schema metadata.
    ''' </summary>
    Public cassandraCluster As Cluster
    ''' <summary>
    ''' Bound to the DBName keyspace by Connect, so statements that name only DBTableComplete, as in
    ''' CreateIndex and InsertManyRecords, resolve inside that keyspace.
    ''' </summary>
    Public cassandraSession As Session
    ''' <summary>
    ''' Holds the rows of the latest statement run by ExecuteStmt, GetTable, ExecuteReader and
    ''' others; ColumnsInIndex, PrimaryKeyColumns and ColumnsInTable read it right after their own
    ''' ExecuteStmt call, so any execute in between would replace the rows they walk.
    ''' </summary>
    Public cassandraRowSet As RowSet = Nothing

    ''' <summary>
    ''' Copies the connection settings, opens a session on the DBName keyspace and only then sets
    ''' State to Open; any failure on the way sets State to ErrorOpeningDB and is logged rather than
    ''' thrown, so callers must check State.
    ''' </summary>
    Overrides Sub Connect(dbConnProps As ClassDBConnectionProperties)
        Try
            DBName = dbConnProps.Database
            BulkCopyTimeout = dbConnProps.BulkCopyTimeout
            Timeout = dbConnProps.Timeout
            NumberOfRetries = dbConnProps.NumberOfRetries
            ReconnectTime = dbConnProps.ReconnectTime
            DBDateLowRes = True
            DBDateNoZ = True
            ' The driver's monotonic generator gives each statement a client-side write timestamp
            ' that does not go backwards between statements.
            Dim bCluster As Builder = Cluster.Builder().WithPort(dbConnProps.Port).AddContactPoint(dbConnProps.Host).WithTimestampGenerator(New AtomicMonotonicTimestampGenerator(1000, 1000))
            ' Credentials are attached only when a user id is given; with an empty UserId the
            ' cluster connects without authentication and Password is ignored.
            If Not String.IsNullOrEmpty(dbConnProps.UserId) Then
                bCluster = bCluster.WithCredentials(dbConnProps.UserId, dbConnProps.Password)
            End If
            cassandraCluster = bCluster.Build()
            ' Any failure to open the keyspace, not only a missing one, sends control to the
            ' fallback; if the keyspace does exist, the CREATE KEYSPACE there throws and the outer
            ' handler marks the connection ErrorOpeningDB.
            Try
                cassandraSession = DirectCast(cassandraCluster.Connect(DBName), Session)
            Catch ex As Exception
                cassandraSession = DirectCast(cassandraCluster.Connect(), Session)
                ' DBName is not quoted, so Cassandra folds it to lower case, which is why the
                ' system_schema queries below compare against DBName.ToLower; SimpleStrategy with
                ' replication_factor 1 keeps a single copy of each row.
                cassandraSession.Execute("CREATE KEYSPACE " & DBName & " With REPLICATION = {'class' : 'SimpleStrategy', 'replication_factor' : 1 }")
                ' Switching to the new keyspace leaves the session in the same state as the first
                ' branch's Connect(DBName).
                cassandraSession.ChangeKeyspace(DBName)
            End Try
            State = ConnectionStateTypes_45.Open

            ' The DatabaseConnection1 key marks an outstanding connection error; it is removed and
            ' an OK line logged only on the first success after a failure, so repeated successes
            ' log nothing.
            SyncLock m_NoSQLSystemErrors
                'Clear previous error message.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_DatabaseConnection1")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception

            State = ConnectionStateTypes_45.ErrorOpeningDB

            ' The detailed exception goes to the custom log when alarm logging is on, or when data
            ' logging is on and its group filter is empty or names ClassNoSQLDatabaseConnection;
            ' the system error below is logged in every case.
            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                If FENREVELLogs.m_LogTransactionsAlarmLog OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                    FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            ' Adding the key only when absent keeps one entry per operation however often it
            ' fails, and arms the OK message for the next success.
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DatabaseConnection1", True)
                End If
            End SyncLock
        End Try
    End Sub
    ''' <summary>
    ''' Shutdown errors are swallowed and State becomes Closed even when no cluster was built, so
    ''' this can run before Connect or more than once without throwing.
    ''' </summary>
    Overrides Sub CloseConnection()
        Try
            If cassandraCluster IsNot Nothing Then
                cassandraCluster.Shutdown()
            End If
        Catch ex As Exception
        End Try
        State = ConnectionStateTypes_45.Closed
    End Sub

    ''' <summary>
    ''' Replaces DBTable with an empty DataTable named TableName and, when the table exists, fetches
    ''' at most Limit rows into cassandraRowSet and stores their number in DBTableRecordCount; the
    ''' default Limit of 1 makes the CQL end in "limit 1".
    ''' </summary>
    Overrides Sub GetTable(TableName As String, Optional Limit As Integer = 1)
        Try
            DBTable = New DataTable
            DBTable.TableName = TableName
            ' Existence is checked on TableName while the select reads DBTableComplete, so the
            ' caller keeps both naming the same table; when the table is missing, cassandraRowSet
            ' and DBTableRecordCount keep whatever values they had.
            If TableExists(TableName.ToLower) Then
                cassandraRowSet = cassandraSession.Execute("select * from " & DBName & "." & DBTableComplete & " limit " & Limit.ToString)
                DBTableRecordCount = cassandraRowSet.Count
            End If
            SyncLock m_NoSQLSystemErrors
                'Clear previous error message.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_GetTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_GetTable")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception

            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                If FENREVELLogs.m_LogTransactionsAlarmLog OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                    FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_GetTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_GetTable", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Turns a RowSet into one dictionary per row, keyed by each TableColumn's Name as given while
    ''' the row is read by the lower-cased name, since unquoted CQL column names are stored in lower
    ''' case. An empty row set gives an empty list, and a TableData that is not a RowSet makes the
    ''' DirectCast throw to the caller.
    ''' </summary>
    Public Overrides Function GetTableData(TableData As Object, Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))
        Dim completeRecordList As New List(Of Dictionary(Of String, Object))
        Dim transactionRecord As Dictionary(Of String, Object) = Nothing
        Dim rowSet As RowSet = DirectCast(TableData, RowSet)
        Dim columnValue As Object = Nothing
        For Each row In rowSet
            transactionRecord = New Dictionary(Of String, Object)
            ' Each column is read inside its own handler, so a column missing from the row or a
            ' value that fails conversion is logged and stored as Nothing while the rest of the
            ' row is still filled.
            For Each column As TableColumn In Columns
                Try
                    columnValue = Nothing
                    If row(column.Name.ToLower) IsNot Nothing AndAlso row(column.Name.ToLower) IsNot DBNull.Value Then
                        ' Timestamps arrive from the driver as DateTimeOffset; .DateTime keeps the
                        ' clock time and drops the offset, giving a value whose Kind is
                        ' Unspecified.
                        If column.Type.Equals(ClassFENREVELProperties.DataTypeDBTypes.DateTimeData) Then
                            columnValue = row(column.Name.ToLower)
                            columnValue = CType(columnValue, DateTimeOffset).DateTime
                        Else
                            columnValue = row(column.Name.ToLower)
                        End If
                    End If
                Catch ex As Exception
                    If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                        If FENREVELLogs.m_LogTransactionsAlarmLog OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                            FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                        End If
                    End If
                End Try
                ' Add sits outside the handler, so two TableColumns with the same Name raise
                ' ArgumentException out of the method.
                transactionRecord.Add(column.Name, columnValue)
            Next
            completeRecordList.Add(transactionRecord)
        Next

        Return completeRecordList
    End Function

    ''' <summary>
    ''' Builds one CREATE TABLE from Columns and runs it; with DBName db, table t, columns id int
    ''' and ts timestamp both Indexed plus val double, the text is CREATE TABLE db.t(id int, ts
    ''' timestamp, val double, PRIMARY KEY (id, ts)), where CQL makes the first key column the
    ''' partition key and the rest clustering columns.
    ''' </summary>
    Overrides Sub CreateTable(TableName As String, Columns As List(Of TableColumn))
        Try
            Dim SQLCmd As String = "CREATE TABLE " & DBName & "." & TableName & "("
            For Each column In Columns
                SQLCmd = SQLCmd & column.Name & " " & GetDBFieldType(column.Type) & ", "
            Next
            SQLCmd = SQLCmd & "PRIMARY KEY ("
            For Each column In Columns
                ' Key columns follow their order in Columns, which decides which one becomes the
                ' partition key.
                If column.Indexed Then
                    SQLCmd = SQLCmd & column.Name & ", "
                End If
            Next
            ' Dropping the last two characters removes the trailing comma and space of the key
            ' list, so at least one column must be Indexed; the two closing brackets end the key
            ' list and then the column list.
            SQLCmd = SQLCmd.Substring(0, SQLCmd.Length - 2) & "))"
            cassandraRowSet = cassandraSession.Execute(SQLCmd)

            SyncLock m_NoSQLSystemErrors
                'Clear previous error message.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_CreateTable")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                If FENREVELLogs.m_LogTransactionsAlarmLog OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                    FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_CreateTable", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Writes the time as UTC with milliseconds and a literal +0000 offset; Local and Unspecified
    ''' kinds are both shifted by ToUniversalTime, so a local 14:07:09.250 on a UTC+2 machine
    ''' becomes ...T12:07:09.250+0000.
    ''' </summary>
    Friend Overrides Function ConvertDate(ByVal dt As DateTime) As String
        If dt.Kind <> DateTimeKind.Utc Then
            dt = dt.ToUniversalTime
        End If
        ' Quoting each separator and using the invariant culture keeps the digits and separators
        ' fixed whatever the machine's regional settings.
        Return dt.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.fff'+0000'", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Parses the text with the current culture through Convert.ToDateTime and shifts to UTC only
    ''' when isLocalTime is True; otherwise the parsed clock time is written unchanged with +0000,
    ''' so the caller passes UTC text in that case.
    ''' </summary>
    Friend Overrides Function ConvertDate(ByVal dt As String, ByVal isLocalTime As Boolean) As String
        Dim cdt As DateTime = Convert.ToDateTime(dt)
        If isLocalTime Then cdt = cdt.ToUniversalTime
        Return cdt.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.fff'+0000'", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Asks the cluster's schema metadata for the table names of the DBName keyspace and compares
    ''' them with the lower-cased name, matching how Cassandra stores unquoted identifiers.
    ''' </summary>
    Overrides Function TableExists(TableName As String) As Boolean
        Dim TableList As ICollection(Of String) = cassandraCluster.Metadata.GetTables(DBName)
        If TableList.Contains(TableName.ToLower) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Adds every column in one ALTER TABLE on DBTableComplete; for a int and b text it runs ALTER
    ''' TABLE db.t ADD (a int, b text). Columns must hold at least one entry, because the trim below
    ''' always removes the last two characters.
    ''' </summary>
    Overrides Sub AddColumns(Columns As List(Of TableColumn))
        Try
            Dim SQLCmd As String = "ALTER TABLE " & DBName & "." & DBTableComplete & " ADD ("
            For Each column In Columns
                SQLCmd = SQLCmd & column.Name & " " & GetDBFieldType(column.Type) & ", "
            Next
            SQLCmd = SQLCmd.Substring(0, SQLCmd.Length - 2) & ")"
            cassandraRowSet = cassandraSession.Execute(SQLCmd)

            SyncLock m_NoSQLSystemErrors
                'Clear previous error message.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_AddColumns") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_AddColumns")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                If FENREVELLogs.m_LogTransactionsAlarmLog OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                    FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_AddColumns") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_AddColumns", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Runs any CQL text and reports success as a Boolean instead of throwing; on success the rows
    ''' stay in cassandraRowSet for the caller, and on failure cassandraRowSet keeps the previous
    ''' result because the assignment never happens.
    ''' </summary>
    Overrides Function ExecuteStmt(SQLCmd As String) As Boolean
        'SQLCmd: Is the statement to be executed.
        'This function executes the statement SQLCmd
        Try
            cassandraRowSet = cassandraSession.Execute(SQLCmd)
            SyncLock m_NoSQLSystemErrors
                'Clear previous error message.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteStatement") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ExecuteStatement")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
            Return True
        Catch ex As Exception

            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                If FENREVELLogs.m_LogTransactionsAlarmLog OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                    FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteStatement") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ExecuteStatement", True)
                End If
            End SyncLock
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends the commands asynchronously in waves of at most MaxInFlight and waits for each wave
    ''' before starting the next; with 5 commands and MaxInFlight 2 it waits after the 2nd and 4th,
    ''' then for the last one alone. A MaxInFlight of 1 or less waits after every command.
    ''' </summary>
    Public Function ExecuteStmtsConcurrently(ByVal SQLCmds As IList(Of String), ByVal MaxInFlight As Integer) As Boolean
        Try
            Dim inFlight As New List(Of Task)()
            For Each CmdStr In SQLCmds
                inFlight.Add(cassandraSession.ExecuteAsync(New SimpleStatement(CmdStr)))
                If inFlight.Count >= MaxInFlight Then
                    ' WaitAll throws an AggregateException when any statement in the wave fails;
                    ' control then leaves the loop, so later commands are never sent while earlier
                    ' waves stay applied.
                    Task.WaitAll(inFlight.ToArray())
                    inFlight.Clear()
                End If
            Next
            If inFlight.Count > 0 Then
                Task.WaitAll(inFlight.ToArray())
            End If
            Return True
        Catch ex As Exception
            ' This handler only records the message and touches neither the logs nor the error
            ' dictionary; for a failed wave the message is the AggregateException summary, not the
            ' inner driver error.
            Last_Execute_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Qualifies the table with the keyspace, forces ALLOW FILTERING and returns the rows through
    ''' GetTableData; an error returns Nothing rather than an empty list, so callers must test for
    ''' Nothing.
    ''' </summary>
    Overrides Function ExecuteReader(SQLCmd As String, Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))

        Try
            ' Every case-sensitive "FROM " gets the prefix, so SELECT * FROM t WHERE a=1 becomes
            ' SELECT * FROM db.t WHERE a=1 ALLOW FILTERING; a lower-case from is left alone, and
            ' the command must not already name the keyspace or end in a semicolon.
            SQLCmd = SQLCmd.Replace("FROM ", "FROM " & DBName & ".")
            ' ALLOW FILTERING lets Cassandra evaluate WHERE conditions on columns outside the
            ' primary key, which it otherwise rejects.
            SQLCmd = SQLCmd & " ALLOW FILTERING"
            cassandraRowSet = cassandraSession.Execute(SQLCmd)

            ' This counts only the rows already received in the current page without triggering a
            ' fetch; GetTableData then walks the RowSet, which may page in more.
            DBTableRecordCount = cassandraRowSet.GetAvailableWithoutFetching
            SyncLock m_NoSQLSystemErrors
                'Clear previous error message.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteReader") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ExecuteReader")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

            Return GetTableData(cassandraRowSet, Columns)
        Catch ex As Exception

            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                If FENREVELLogs.m_LogTransactionsAlarmLog OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                    FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteReader") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ExecuteReader", True)
                End If
            End SyncLock
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs nothing and always returns False.
    ''' </summary>
    Overrides Function ExecuteStoredProc(Record As List(Of TableColumn)) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' IF EXISTS makes dropping an absent index succeed, so only errors such as a lost session
    ''' reach the handler; the index name is qualified with DBName because CQL index names belong to
    ''' a keyspace.
    ''' </summary>
    Overrides Sub DropIndex(IndexName As String)
        Try

            cassandraSession.Execute("DROP INDEX IF EXISTS " & DBName & "." & IndexName)

            SyncLock m_NoSQLSystemErrors
                'Clear previous error message.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DropIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_DropIndex")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                If FENREVELLogs.m_LogTransactionsAlarmLog OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                    FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DropIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DropIndex", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Unique is not used, and the CREATE INDEX text omits the keyspace, so the table is found
    ''' through the session keyspace set in Connect.
    ''' </summary>
    Overrides Sub CreateIndex(IndexName As String, Unique As Boolean, Keys As String)
        Try
            ' Strips a key spec such as {a:1,b:1} down to a,b; each name then gets its own index,
            ' idx on a and idx_1 on b, because a Cassandra secondary index covers one column.
            Keys = Keys.Replace("{", "").Replace("}", "").Replace(":1", "")

            Dim listOfKeys As String() = Keys.Split(",", StringSplitOptions.None)
            Dim keyNumber As Integer = 0
            For Each key As String In listOfKeys
                ' If one index fails, those created before it remain and the rest are skipped;
                ' calling again with the same names fails on the first index that already exists.
                cassandraSession.Execute("CREATE INDEX " & If(keyNumber = 0, IndexName, IndexName & "_" & keyNumber.ToString) & " ON " & DBTableComplete & "(" & key & ")")
                keyNumber += 1
            Next

            SyncLock m_NoSQLSystemErrors
                'Clear previous error message.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_CreateIndex")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                If FENREVELLogs.m_LogTransactionsAlarmLog OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                    FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_CreateIndex", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Query is appended right after the table name, so it must begin with a space, as in " WHERE
    ''' id = 5", and must restrict the primary key as CQL DELETE requires.
    ''' </summary>
    Overrides Function DeleteRecord(Query As String) As Integer
        Dim deletedCount As Integer = 0
        Try
            Try
                ' The count runs before the delete, so the returned number is the rows matching at
                ' that moment, not a figure reported by the delete; COUNT comes back as bigint, is
                ' read as Long and narrowed by CInt.
                Dim countRowSet As RowSet = cassandraSession.Execute("SELECT COUNT(*) FROM " & DBName & "." & DBTableComplete & Query)
                DBTableRecordCount = CInt(countRowSet.First().GetValue(Of Long)(0))
            Catch ex2 As Exception
                DBTableRecordCount = 0
            End Try
            Dim SQLCmd As String = "DELETE FROM " & DBName & "." & DBTableComplete & Query
            cassandraSession.Execute(SQLCmd)
            deletedCount = DBTableRecordCount

            SyncLock m_NoSQLSystemErrors
                'Clear previous error message.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteRecord") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_DeleteRecord")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                If FENREVELLogs.m_LogTransactionsAlarmLog OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                    FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteRecord") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DeleteRecord", True)
                End If
            End SyncLock
        End Try
        ' Returns 0 when the delete itself throws, even if rows were counted, because deletedCount
        ' is set only after Execute succeeds.
        Return deletedCount
    End Function

    ''' <summary>
    ''' Runs no statement: Field and DateTime are not read, the method only clears its error key and
    ''' always returns 0.
    ''' </summary>
    Overrides Function DeleteManyRecords(ByVal Field As String, ByVal DateTime As DateTime) As Integer
        Try

            SyncLock m_NoSQLSystemErrors
                'Clear previous error message.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteManyRecords") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_DeleteManyRecords")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                If FENREVELLogs.m_LogTransactionsAlarmLog OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                    FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteManyRecords") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DeleteManyRecords", True)
                End If
            End SyncLock
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Builds an INSERT from only the columns whose Value is not empty, so empty values are left
    ''' out of the row instead of being written; at least one non-empty value is needed for the
    ''' trims below to leave a valid statement.
    ''' </summary>
    Overrides Function InsertRecord(Record As List(Of TableColumn)) As Boolean
        Try
            Dim SQLCmd As String = "INSERT INTO " & DBName & "." & DBTableComplete & " ("
            Dim SQLCmd2 As String = " ) VALUES ("

            ' Names and values are appended in the same pass, so the nth listed name always pairs
            ' with the nth value.
            For Each column In Record
                If Not String.IsNullOrEmpty(column.Value) Then
                    SQLCmd2 = SQLCmd2 & ConvertValueToString(column.Type, column.Value)
                    SQLCmd = SQLCmd & column.Name & ", "
                End If
            Next
            SQLCmd = SQLCmd.Substring(0, SQLCmd.Length - 2)
            SQLCmd2 = SQLCmd2.Substring(0, SQLCmd2.Length - 2) & ")"
            ' ExecuteStmt logs its own failures and returns False instead of throwing, so a failed
            ' insert reaches the Result check rather than the handler, and the InsertRecord key is
            ' still cleared.
            Dim Result As Boolean = ExecuteStmt(SQLCmd & SQLCmd2)
            If Not Result Then
                Last_InsertRecord_Error = Last_Execute_Error
            End If

            SyncLock m_NoSQLSystemErrors
                'Clear previous error message.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertRecord") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_InsertRecord")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

            Return Result
        Catch ex As Exception
            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                If FENREVELLogs.m_LogTransactionsAlarmLog OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                    FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertRecord") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_InsertRecord", True)
                End If
            End SyncLock
            Last_InsertRecord_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prepares the text from GetPrepareStmt once, with a ';' appended, and binds every row's raw
    ''' values to it, so each Row must list its values in the order of Columns and hold .NET types
    ''' the driver can serialise to the matching CQL types.
    ''' </summary>
    Public Function InsertManyRecordsError(Columns As List(Of TableColumn), Values As List(Of List(Of Object))) As Boolean

        Try
            ConvertTableColumnToString(Columns)
            Dim PrepStmnt = GetPrepareStmt(Columns, DBTableComplete, True, False)
            Dim RowValues As String

            Dim ps = cassandraSession.Prepare(PrepStmnt & ";")

            For i = 0 To Values.Count - 1
                Dim Row = Values(i)
                RowValues = CreateRowValues(DBTableComplete, Columns, Row)
                RowValues = RowValues.Substring(1, RowValues.Length - 2)
                RowValues = RowValues.Replace("'", """")
                RowValues = RowValues.Replace(",", ", ")
                ' Rows are sent one at a time; a failure ends the loop with earlier rows already
                ' written and returns False.
                cassandraRowSet = cassandraSession.Execute(ps.Bind(Row.ToArray))
            Next

            SyncLock m_NoSQLSystemErrors
                'Clear previous error message.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertManyRecords") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_InsertManyRecords")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
            Return True

        Catch ex As Exception

            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                If FENREVELLogs.m_LogTransactionsAlarmLog OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                    FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertManyRecords") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_InsertManyRecords", True)
                End If
            End SyncLock
            Last_InsertManyRecords_Error = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one literal INSERT per row, with the column list joined from what
    ''' ConvertTableColumnToString returns and the values text from CreateRowValues; the table name
    ''' has no keyspace prefix, so it relies on the session keyspace from Connect.
    ''' </summary>
    Overrides Function InsertManyRecords(Columns As List(Of TableColumn), Values As List(Of List(Of Object))) As Boolean

        Try

            Dim Properties = ConvertTableColumnToString(Columns)
            Dim RowValues As String

            For i = 0 To Values.Count - 1
                Dim Stmnt As String
                Dim Row = Values(i)
                Dim Cmd As New StringBuilder
                Cmd.Append("INSERT INTO " & DBTableComplete & " (")
                Cmd.Append(String.Join(",", Properties))
                Cmd.Append(") VALUES ")

                RowValues = CreateRowValues(DBTableComplete, Columns, Row)
                Cmd.Append(RowValues)

                Stmnt = Cmd.ToString

                ' Each row is its own round trip; the first failing row ends the loop, rows before
                ' it stay inserted and the method returns False with the message in
                ' Last_InsertManyRecords_Error.
                cassandraRowSet = cassandraSession.Execute(Stmnt)

            Next

            SyncLock m_NoSQLSystemErrors
                'Clear previous error message.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertManyRecords") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_InsertManyRecords")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
            Return True

        Catch ex As Exception

            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                If FENREVELLogs.m_LogTransactionsAlarmLog OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                    FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertManyRecords") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_InsertManyRecords", True)
                End If
            End SyncLock
            Last_InsertManyRecords_Error = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gathers the lower-cased names of columns with a secondary index, then appends the partition
    ''' key and clustering columns; it reads DBTable.TableName, which GetTable sets, and returns the
    ''' names collected so far whenever a query fails.
    ''' </summary>
    Overrides Function ColumnsInIndex(IndexName As String) As List(Of String)
        Dim allKeys As New List(Of String)

        Try

            ' Each row of system_schema.indexes carries an options map whose target entry names
            ' the indexed column.
            If Not ExecuteStmt("SELECT options FROM system_schema.indexes WHERE keyspace_name='" & DBName.ToLower & "' AND table_name= '" & DBTable.TableName.ToLower & "'") Then Return allKeys

            For Each row In cassandraRowSet
                Dim s As SortedDictionary(Of String, String) = row.GetValue(Of Object)(0)
                ' Targets are trimmed and lower-cased so they compare with the key column names
                ' added below.
                allKeys.Add(s("target").Trim.ToLower)
            Next
            'All columns designated part of the Key are not in the index yet, need to add them to the list.
            If Not ExecuteStmt("SELECT column_name FROM system_schema.columns WHERE keyspace_name='" & DBName.ToLower & "' AND table_name= '" & DBTable.TableName.ToLower & "' AND kind = 'partition_key' ALLOW FILTERING") Then Return allKeys
            For Each row In cassandraRowSet
                Dim s As String = row.GetValue(Of Object)(0)
                If allKeys.Contains(s) = False Then
                    allKeys.Add(s.Trim.ToLower)
                End If
            Next

            'Get the Clustered Columns
            If Not ExecuteStmt("SELECT column_name FROM system_schema.columns WHERE keyspace_name='" & DBName.ToLower & "' AND table_name= '" & DBTable.TableName.ToLower & "' AND kind = 'clustering' ALLOW FILTERING") Then Return allKeys
            For Each row In cassandraRowSet
                Dim s As String = row.GetValue(Of Object)(0)
                If allKeys.Contains(s) = False Then
                    allKeys.Add(s.Trim.ToLower)
                End If
            Next

            SyncLock m_NoSQLSystemErrors
                'Clear previous error message.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ColumnsInIndex")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception

            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                If FENREVELLogs.m_LogTransactionsAlarmLog OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                    FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ColumnsInIndex", True)
                End If
            End SyncLock
        End Try
        Return allKeys
    End Function

    ''' <summary>
    ''' Reads every column's kind for DBTable in one query and keeps those marked partition_key or
    ''' clustering, lower-cased. There is no handler here, so an exception outside ExecuteStmt, such
    ''' as DBTable being Nothing, reaches the caller.
    ''' </summary>
    Overrides Function PrimaryKeyColumns() As List(Of String)
        Dim allKeys As New List(Of String)

        If Not ExecuteStmt("SELECT column_name, kind FROM system_schema.columns WHERE keyspace_name='" & DBName.ToLower & "' AND table_name= '" & DBTable.TableName.ToLower & "'") Then Return allKeys

        If cassandraRowSet Is Nothing Then
            Return allKeys
        End If

        For Each row As Row In cassandraRowSet
            Dim kindType As String = row.GetValue(Of Object)(1)
            Select Case kindType
                Case "partition_key", "clustering"
                    allKeys.Add(row.GetValue(Of String)(0).Trim.ToLower)
            End Select
        Next
        Return allKeys
    End Function

    ''' <summary>
    ''' Lists every column of DBTable with its CQL type turned back into a platform type; an empty
    ''' table name returns an empty list without querying.
    ''' </summary>
    Overrides Function ColumnsInTable() As List(Of TableColumn)
        Dim ColumnList As New List(Of TableColumn)

        Try
            If String.IsNullOrEmpty(DBTable.TableName) Then
                Return ColumnList
            End If
            If Not ExecuteStmt("SELECT column_name, type FROM system_schema.columns WHERE keyspace_name='" & DBName.ToLower & "' AND table_name= '" & DBTable.TableName.ToLower & "'") Then Return ColumnList

            For Each row As Row In cassandraRowSet
                Dim s1 As New TableColumn
                s1.Name = row.GetValue(Of String)(0).Trim.ToLower
                s1.RawName = s1.Name
                ' A CQL type outside the map, such as uuid, makes GetDBFieldName throw and the
                ' handler returns the columns read so far.
                s1.Type = GetDBFieldName(row.GetValue(Of Object)(1))
                ColumnList.Add(s1)
            Next

            SyncLock m_NoSQLSystemErrors
                'Clear previous error message.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ColumnsInTable")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception

            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                If FENREVELLogs.m_LogTransactionsAlarmLog OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                    FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ColumnsInTable", True)
                End If
            End SyncLock
        End Try
        Return ColumnList
    End Function

    ''' <summary>
    ''' Does no lookup: it only clears its error key and always returns False whatever the
    ''' arguments.
    ''' </summary>
    Overrides Function IsColumnInTable(TableName As Object, ColumnName As String) As Boolean
        Try

            SyncLock m_NoSQLSystemErrors
                'Clear previous error message.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_IsColumnInTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_IsColumnInTable")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception

            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                If FENREVELLogs.m_LogTransactionsAlarmLog OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                    FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_IsColumnInTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_IsColumnInTable", True)
                End If
            End SyncLock
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Counts the rows of DBTableComplete, not of the TableName argument; the bigint COUNT is
    ''' converted to Integer on return, and with no handler any driver or conversion error reaches
    ''' the caller.
    ''' </summary>
    Overrides Function RowCount(TableName As String) As Integer
        cassandraRowSet = cassandraSession.Execute("select count(*) from " & DBName & "." & DBTableComplete)
        Dim countValue = cassandraRowSet.GetRows.ToList()(0).GetValue(Of Object)(0)
        Return countValue
    End Function

    ''' <summary>
    ''' Builds the platform-to-CQL type map on the first call and returns the same cached dictionary
    ''' afterwards; StringData, NChar, NVarchar and Varchar all become text.
    ''' </summary>
    Public Overrides Function GetDotNetToDBField() As IDictionary(Of ClassFENREVELProperties.DataTypeDBTypes, String)
        If DBtypeProvider Is Nothing Then
            DBtypeProvider = New Dictionary(Of ClassFENREVELProperties.DataTypeDBTypes, String)
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData) = "double"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.BooleanData) = "boolean"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.IntegerData) = "int"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.StringData) = "text"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.DateTimeData) = "timestamp"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.SingleFloatData) = "float"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.LongInteger) = "bigint"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.ShortInteger) = "smallint"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.SByteInteger) = "tinyint"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.NChar) = "text"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.NVarchar) = "text"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.Varchar) = "text"
        End If
        Return DBtypeProvider
    End Function

    ''' <summary>
    ''' Item throws KeyNotFoundException for a type missing from the map, which the handlers in
    ''' CreateTable and AddColumns catch.
    ''' </summary>
    Public Overrides Function GetDBFieldType(DBFieldType As ClassFENREVELProperties.DataTypeDBTypes) As String
        Return GetDotNetToDBField.Item(DBFieldType)
    End Function

    ''' <summary>
    ''' Reverse lookup by CQL name: First returns the first entry holding that value, so for text it
    ''' yields just one of the four types sharing it, and throws InvalidOperationException when no
    ''' entry matches.
    ''' </summary>
    Public Overrides Function GetDBFieldName(DBFieldName As String) As ClassFENREVELProperties.DataTypeDBTypes
        Return GetDotNetToDBField.First(Function(x) x.Value.Equals(DBFieldName)).Key
    End Function

End Class
