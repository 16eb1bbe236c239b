' Implements the MySQL version of the connection class it inherits, on top of MySqlConnector.
' Connect builds a connection string, with optional TLS, and opens one MySqlConnection that every
' later command uses, so it must run first. The table methods create, inspect, alter, index, read,
' insert into and delete from the table named by DBTableComplete or DBTable.TableName, and
' GetTable is the method here that fills DBTable. Two lazily built maps translate DataTypeDBTypes
' values to MySQL column types and to connector parameter types, and ColumnsInTable reverses the
' first map. Most methods catch their own exceptions, log them, and add a per-operation key to the
' shared m_NoSQLSystemErrors dictionary so that a later success logs a single recovery message.
Imports MySqlConnector

Public Class ClassMySQLDatabaseConnection_45
    Inherits ClassNoSQLDatabaseConnection_45

    ''' <summary>
    ''' Opened by Connect and used by every command in the class. Each successful Connect closes it
    ''' and replaces it with a new connection object.
    ''' </summary>
    Private DBConnection As MySqlConnection
    Private DBDataAdapter As MySqlDataAdapter
    ''' <summary>
    ''' Scratch command that each query method replaces, like DBDataAdapter and DBDataSet, so after
    ''' a call it holds only the most recent statement.
    ''' </summary>
    Private DBSqlCmd As MySqlCommand
    ''' <summary>
    ''' Rebuilt on every InsertRecord call with the statement for that record's columns.
    ''' </summary>
    Private DBSqlCmdInsert As MySqlCommand = New MySqlCommand()
    ''' <summary>
    ''' Starts with no connection. Connect rebinds it to the open connection with BulkCopyTimeout,
    ''' and InsertManyRecords passes it to the base overload.
    ''' </summary>
    Private DBSqlCmdInsertMult As MySqlCommand = New MySqlCommand()

#Region "Functions.readonly"

    ''' <summary>
    ''' Copies the settings from dbConnProps, builds the connection string, closes any previous
    ''' connection and opens a new one. Failures are not rethrown: State becomes ErrorOpeningDB and
    ''' the error is logged, so callers must check State to know whether the connection can be used.
    ''' </summary>
    Public Overrides Sub Connect(dbConnProps As ClassDBConnectionProperties)
        Dim _Err As Exception
        Dim m_DBConnState As ConnectionState
        Try
            ' The connection string below wraps Uid and Pwd in single quotes and doubles any quote
            ' inside them, so a password a'b is sent as 'a''b'. A Nothing user or password becomes
            ' an empty quoted value.
            DBName = dbConnProps.Database
            BulkCopyTimeout = dbConnProps.BulkCopyTimeout
            Timeout = dbConnProps.Timeout
            NumberOfRetries = dbConnProps.NumberOfRetries
            ReconnectTime = dbConnProps.ReconnectTime
            DBDateNoZ = True

            'Make Connection
            DBConnectionString = "Server=" & dbConnProps.Host & ";" &
                "Port=" & dbConnProps.Port.ToString() & ";" &
                "Database=" & dbConnProps.Database & ";" &
                "Uid='" & If(dbConnProps.UserId, "").Replace("'", "''") & "';" &
                "Pwd='" & If(dbConnProps.Password, "").Replace("'", "''") & "'"

            ' Apply SSL/TLS connection options if enabled
            If dbConnProps.EnableSSL Then
                ' TLS settings are appended only when EnableSSL is set. Each is added as a further
                ' key=value pair after the credentials.
                Dim trustedCert = DbTrustStore.TrustedCertPath(dbConnProps.Host)

                ' A non-empty stored CA path for this host takes precedence over
                ' TrustServerCertificate and selects VerifyCA. That mode checks the server
                ' certificate chain against the given file but does not check the host name.
                If trustedCert <> "" Then
                    DBConnectionString += ";SslMode=VerifyCA;SslCa=" & trustedCert
                Else
                    ' With no stored CA, TrustServerCertificate selects Required, which encrypts
                    ' without validating the server certificate. Otherwise it selects VerifyFull,
                    ' which validates the chain and the host name.
                    DBConnectionString += ";SslMode=" & If(dbConnProps.TrustServerCertificate, "Required", "VerifyFull")
                End If

                ' The client certificate and key are added independently of the mode chosen above.
                ' Empty values leave them out of the string.
                If dbConnProps.SSLCertificate <> "" Then
                    DBConnectionString += ";SslCert=" & dbConnProps.SSLCertificate
                End If

                If dbConnProps.SSLKey <> "" Then
                    DBConnectionString += ";SslKey=" & dbConnProps.SSLKey
                End If
            End If

            ' Any earlier connection is closed first. A failure here is captured in _Err and
            ' otherwise ignored, so the reconnect still goes ahead.
            If DBConnection IsNot Nothing Then
                Try
                    DBConnection.Close()
                Catch ex As Exception
                    _Err = ex
                End Try
            End If

            ' After the Close above, this exits early only if Close failed and the old connection
            ' still reports Open. In that case State is set to Open and the old connection is
            ' kept, and the newly built connection string goes unused.
            If DBConnection IsNot Nothing Then
                m_DBConnState = DBConnection.State
                If m_DBConnState.Equals(ConnectionState.Open) Then
                    State = ClassEnumerations_45.ConnectionStateTypes_45.Open
                    Exit Sub
                End If
            End If

            ' Open throws on failure, which jumps to the catch block before State is set to Open
            ' and before the bulk command is rebound.
            DBConnection = New MySqlConnection(DBConnectionString)
            DBConnection.Open()

            State = ClassEnumerations_45.ConnectionStateTypes_45.Open
            ' The bulk-insert command must be rebound here: its field initializer created it
            ' without a connection, and each reconnect produces a new connection object.
            DBSqlCmdInsertMult = New MySqlCommand("", DBConnection)
            DBSqlCmdInsertMult.CommandTimeout = BulkCopyTimeout

            ' Recovery logging. The key is present only if an earlier Connect failed, so the OK
            ' message is written once after a run of failures rather than on every connect. The
            ' same pattern, adding the key on failure and removing it on success under GroupType,
            ' Name and the operation, repeats in the other methods.
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_DatabaseConnection1")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex1 As Exception

            ' The catch path adds the key only if it is absent, so repeated failures leave a
            ' single entry and the next success logs OK once.
            State = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB

            _Err = ex1
            If OASLogs.m_LogTransactionsAlarmLog OrElse (OASLogs.m_LogTransactionsDataLog AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", _Err, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & _Err.Message,,,, New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DatabaseConnection1", True)
                End If
            End SyncLock
        End Try


    End Sub

    ''' <summary>
    ''' Close errors are swallowed. State is set to Closed even if Close threw or there was no
    ''' connection.
    ''' </summary>
    Public Overrides Sub CloseConnection()
        Try
            If DBConnection IsNot Nothing Then
                DBConnection.Close()
            End If
        Catch ex1 As Exception
        End Try
        State = ClassEnumerations_45.ConnectionStateTypes_45.Closed
    End Sub

    ''' <summary>
    ''' Loads up to Limit rows, one by default, into DBTable and sets DBTableRecordCount to the
    ''' number of rows read. If TableExists returns False, including when its own query failed, no
    ''' rows are loaded and DBTableRecordCount keeps its previous value.
    ''' </summary>
    Public Overrides Sub GetTable(TableName As String, Optional Limit As Integer = 1)
        Try
            ' DBTable is replaced before any query runs, so a failure further down still leaves a
            ' fresh empty table named TableName.
            DBTable = New DataTable
            DBTable.TableName = TableName
            If TableExists(TableName.ToLower()) Then
                DBDataSet = New DataSet
                ' The query reads DBTableComplete rather than TableName. Both must refer to the
                ' same table for the loaded rows to match the name set on DBTable.
                DBSqlCmd = New MySqlCommand($"select * from {DBTableComplete} Limit {Limit.ToString()}", DBConnection)

                DBDataAdapter = New MySqlDataAdapter(DBSqlCmd)
                DBDataAdapter.Fill(DBDataSet)
                ' Fill stores an unnamed result under the default name "Table". The name is then
                ' replaced with the caller's TableName.
                DBTable = DBDataSet.Tables.Item("Table")
                DBTable.TableName = TableName
                DBTableRecordCount = DBTable.Rows.Count
            End If

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_GetTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_GetTable")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex1 As Exception

            If OASLogs.m_LogTransactionsAlarmLog OrElse (OASLogs.m_LogTransactionsDataLog AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex1, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex1.Message,,,, New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_GetTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_GetTable", True)
                End If
            End SyncLock
        End Try

    End Sub

    ''' <summary>
    ''' Turns rows into one dictionary per row, keyed by each TableColumn's Name as given, while the
    ''' row lookup uses the lower-cased name. Every requested column gets an entry: a DBNull value,
    ''' or a read that throws (for example a missing column), yields Nothing, and the error is only
    ''' logged. Duplicate names in Columns make record.Add throw, and that is not caught here.
    ''' </summary>
    Public Overrides Function GetTableData(TableData As Object, Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))
        Dim result = New List(Of Dictionary(Of String, Object))
        Dim record As Dictionary(Of String, Object) = Nothing
        ' TableData must be a DataRowCollection. Any other object makes this cast throw to the
        ' caller.
        Dim tableRows As DataRowCollection = CType(TableData, DataRowCollection)
        Dim field As Object = Nothing

        For Each row As DataRow In tableRows
            record = New Dictionary(Of String, Object)
            For Each col As TableColumn In Columns
                Try
                    ' Reset for each column so that, when a read throws, the value from the
                    ' previous column cannot be stored under this one.
                    field = Nothing
                    If Not (row(col.Name.ToLower()) Is DBNull.Value) Then
                        ' DateTimeData columns go through Convert.ToDateTime, so stored string
                        ' forms come back as DateTime. Values of other types are passed through as
                        ' the row holds them.
                        If col.Type.Equals(ClassOASProperties.DataTypeDBTypes.DateTimeData) Then
                            field = Convert.ToDateTime(row(col.Name.ToLower()))
                        Else
                            field = row(col.Name.ToLower())
                        End If
                    End If
                Catch ex As Exception
                    If OASLogs.m_LogTransactionsAlarmLog OrElse (OASLogs.m_LogTransactionsDataLog AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                        OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                    End If
                End Try

                record.Add(col.Name, field)
            Next
            result.Add(record)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds one CREATE TABLE statement for DBTableComplete from Columns and runs it through
    ''' ExecuteStmt. Example: ts as indexed DateTimeData and val as DoubleFloatData give CREATE
    ''' TABLE &lt;table&gt;(ts datetime(3), val double, PRIMARY KEY (ts)). ExecuteStmt catches its
    ''' own errors, so a failing statement is logged under the ExecuteStatement key and this method
    ''' still reaches its OK path.
    ''' </summary>
    Public Overrides Sub CreateTable(TableName As String, Columns As List(Of TableColumn))
        Try
            Dim sqlCreateStmt As String = "CREATE TABLE " & DBTableComplete & "("
            Dim dbType As String

            For Each col As TableColumn In Columns
                dbType = GetDBFieldType(col.Type)
                ' MySQL cannot use a TEXT column in a key without a prefix length. Indexed string
                ' columns are therefore declared as varchar(255) instead of text.
                If col.Indexed AndAlso String.Equals(dbType, "text", StringComparison.OrdinalIgnoreCase) Then
                    dbType = "varchar(255)"
                End If
                sqlCreateStmt += col.Name & " " & dbType & ", "
            Next
            ' Drops the trailing ", ". Columns must hold at least one entry for this trim to
            ' remove a separator rather than part of the table text.
            sqlCreateStmt = sqlCreateStmt.Substring(0, sqlCreateStmt.Length - 2)

            ' All indexed columns join one composite primary key, in list order. No separate
            ' indexes are created.
            If Columns.Any(Function(n) n.Indexed) Then
                sqlCreateStmt = sqlCreateStmt & ", PRIMARY KEY ("
                For Each col As TableColumn In Columns
                    If col.Indexed Then
                        sqlCreateStmt = sqlCreateStmt & col.Name & ", "
                    End If
                Next
                sqlCreateStmt = sqlCreateStmt.Substring(0, sqlCreateStmt.Length - 2) & ")"
            End If
            sqlCreateStmt = sqlCreateStmt & ")"
            ExecuteStmt(sqlCreateStmt)

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_CreateTable")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex1 As Exception
            If OASLogs.m_LogTransactionsAlarmLog OrElse (OASLogs.m_LogTransactionsDataLog AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex1, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex1.Message,,,, New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_CreateTable", True)
                End If
            End SyncLock

        End Try

    End Sub

    ''' <summary>
    ''' Lists the tables with SHOW TABLES and compares the first column of each row to TableName,
    ''' ignoring case. Any error, such as there being no open connection, returns False instead of
    ''' throwing, and nothing is logged.
    ''' </summary>
    Public Overrides Function TableExists(TableName As String) As Boolean
        Try
            DBDataSet = New DataSet
            DBSqlCmd = New MySqlCommand("Show Tables", DBConnection)
            DBDataAdapter = New MySqlDataAdapter(DBSqlCmd)
            DBDataAdapter.Fill(DBDataSet)

            For Each DBRow As DataRow In DBDataSet.Tables.Item("Table").Rows
                If DBRow.Item(0).ToString.ToLower.Equals(TableName.ToLower) Then
                    Return True
                End If
            Next

            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds all the columns in one ALTER TABLE statement, for example ALTER TABLE &lt;table&gt; ADD
    ''' COLUMN a integer, ADD COLUMN b text. An unmapped type makes GetDBFieldType throw before the
    ''' statement runs, and that is logged here; a statement that fails is logged by ExecuteStmt
    ''' instead.
    ''' </summary>
    Public Overrides Sub AddColumns(Columns As List(Of TableColumn))
        Try
            Dim sqlAlterTable As String = "ALTER TABLE " & DBTableComplete

            For Each col As TableColumn In Columns
                sqlAlterTable += " ADD COLUMN " & col.Name & " " & GetDBFieldType(col.Type) & ", "
            Next

            sqlAlterTable = sqlAlterTable.Substring(0, sqlAlterTable.Length - 2)

            ExecuteStmt(sqlAlterTable)

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_AddColumns") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_AddColumns")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex1 As Exception
            If OASLogs.m_LogTransactionsAlarmLog OrElse (OASLogs.m_LogTransactionsDataLog AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex1, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex1.Message,,,, New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_AddColumns") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_AddColumns", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Runs a statement that returns no result set on the shared connection, with Timeout as the
    ''' command timeout. Returns True on success and False after logging any error. It never throws,
    ''' so callers learn of a failure only through the return value.
    ''' </summary>
    Public Overrides Function ExecuteStmt(SQLCmd As String) As Boolean
        Try
            DBSqlCmd = New MySqlCommand(SQLCmd, DBConnection)
            DBSqlCmd.CommandTimeout = Timeout
            DBSqlCmd.ExecuteNonQuery()

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteStatement") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ExecuteStatement")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
            Return True
        Catch ex1 As Exception
            If OASLogs.m_LogTransactionsAlarmLog OrElse (OASLogs.m_LogTransactionsDataLog AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex1, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex1.Message,,,, New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteStatement") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ExecuteStatement", True)
                End If
            End SyncLock
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs a query into DBDataSet, stores its row count in DBTableRecordCount, and converts the
    ''' rows with GetTableData using Columns for names and types. On error it logs and falls off the
    ''' end of the function, which returns Nothing.
    ''' </summary>
    Public Overrides Function ExecuteReader(SQLCmd As String, Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))
        Try
            DBDataSet = New DataSet
            DBSqlCmd = New MySqlCommand(SQLCmd, DBConnection)

            DBDataAdapter = New MySqlDataAdapter(DBSqlCmd)
            DBDataAdapter.Fill(DBDataSet)

            DBTableRecordCount = DBDataSet.Tables.Item("Table").Rows.Count

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteReader") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ExecuteReader")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
            Return GetTableData(DBDataSet.Tables.Item("Table").Rows, Columns)
        Catch ex1 As Exception
            If OASLogs.m_LogTransactionsAlarmLog OrElse (OASLogs.m_LogTransactionsDataLog AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex1, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex1.Message,,,, New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteReader") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ExecuteReader", True)
                End If
            End SyncLock
        End Try
    End Function

    ''' <summary>
    ''' Calls the stored procedure named by DBTable.TableName, passing each TableColumn as an input
    ''' parameter named "@" plus its Name. The parameter type comes from GetMySQLDBType on the
    ''' enum's name. A type missing from that map throws KeyNotFoundException, which lands in the
    ''' catch block, returns False and keeps the message in Last_Execute_Error.
    ''' </summary>
    Public Overrides Function ExecuteStoredProc(Record As List(Of TableColumn)) As Boolean
        Try
            Dim param As MySqlParameter = Nothing

            DBSqlCmd = New MySqlCommand(DBTable.TableName, DBConnection)
            DBSqlCmd.CommandType = CommandType.StoredProcedure

            For Each fld As TableColumn In Record
                param = New MySqlParameter()
                param.ParameterName = "@" & fld.Name
                param.MySqlDbType = GetMySQLDBType(fld.Type.ToString())
                param.Value = fld.Value
                param.Direction = ParameterDirection.Input
                DBSqlCmd.Parameters.Add(param)
            Next

            DBSqlCmd.ExecuteNonQuery()

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteStoredProc") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ExecuteStoredProc")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
            Return True
        Catch ex1 As Exception
            If OASLogs.m_LogTransactionsAlarmLog OrElse (OASLogs.m_LogTransactionsDataLog AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex1, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex1.Message,,,, New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteStoredProc") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ExecuteStoredProc", True)
                End If
            End SyncLock
            Last_Execute_Error = ex1.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks INFORMATION_SCHEMA.STATISTICS for an index of this name on DBTable.TableName and
    ''' drops it only when the count is above zero. Both the check and the DROP use
    ''' DBTable.TableName rather than DBTableComplete, and both lookup values are passed as
    ''' parameters.
    ''' </summary>
    Public Overrides Sub DropIndex(IndexName As String)
        Try
            Dim sql As String = "Select count(*) From INFORMATION_SCHEMA.STATISTICS Where table_name = @tableName and index_name = @indexName"
            DBSqlCmd = New MySqlCommand(sql, DBConnection)
            DBSqlCmd.Parameters.AddWithValue("@tableName", DBTable.TableName)
            DBSqlCmd.Parameters.AddWithValue("@indexName", IndexName)
            If Convert.ToInt32(DBSqlCmd.ExecuteScalar) > 0 Then 'if exists drop.
                ExecuteStmt("DROP INDEX IF EXISTS " & IndexName & " ON " & DBTable.TableName)
            End If

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DropIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_DropIndex")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex1 As Exception
            If OASLogs.m_LogTransactionsAlarmLog OrElse (OASLogs.m_LogTransactionsDataLog AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex1, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex1.Message,,,, New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DropIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DropIndex", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Turns a key document into a plain column list by removing braces and every ":1". It then
    ''' issues CREATE INDEX IF NOT EXISTS through ExecuteStmt, which logs a failing statement under
    ''' its own key.
    ''' </summary>
    Public Overrides Sub CreateIndex(IndexName As String, Unique As Boolean, Keys As String)
        Try
            Keys = Keys.Replace("{", "").Replace("}", "").Replace(":1", "")

            ' All keys go into one CREATE INDEX under IndexName. Example:
            ' "{ts:1,tag:1}" yields one statement on (ts,tag).
            ExecuteStmt("CREATE INDEX IF NOT EXISTS " & IndexName & " ON " & DBTableComplete & "(" & Keys & ")")

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_CreateIndex")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex1 As Exception
            If OASLogs.m_LogTransactionsAlarmLog OrElse (OASLogs.m_LogTransactionsDataLog AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex1, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex1.Message,,,, New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_CreateIndex", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Counts the rows, runs DELETE FROM DBTableComplete with Query appended directly, and returns
    ''' how many rows went away. Query is appended with no separator, so it must start with a space,
    ''' as in " WHERE id = 5". Example: 120 rows before and 100 after returns 20. The count is taken
    ''' again even after an error.
    ''' </summary>
    Public Overrides Function DeleteRecord(Query As String) As Integer
        Try
            DBTableRecordCount = RowCount(DBTable.TableName)
            ExecuteStmt("DELETE FROM " & DBTableComplete & Query)

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteRecord") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_DeleteRecord")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex1 As Exception
            If OASLogs.m_LogTransactionsAlarmLog OrElse (OASLogs.m_LogTransactionsDataLog AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex1, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex1.Message,,,, New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteRecord") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DeleteRecord", True)
                End If
            End SyncLock
        End Try

        Return DBTableRecordCount - RowCount(DBTable.TableName)
    End Function

    ''' <summary>
    ''' Field goes right after WHERE, and the timestamp, quoted in yyyy-MM-dd HH:mm:ss.fff form,
    ''' goes right after Field. Field must therefore carry the column and the operator, for example
    ''' "ts &lt; ". A DateTime equal to Nothing, which is DateTime.MinValue, adds no value, and
    ''' Field alone becomes the condition. The return value is the drop in row count, as in
    ''' DeleteRecord.
    ''' </summary>
    Public Overrides Function DeleteManyRecords(Field As String, [DateTime] As DateTime) As Integer
        Try
            Dim value = ""
            DBTableRecordCount = RowCount(DBTable.TableName)
            If [DateTime] <> Nothing Then
                value = "'" & [DateTime].ToString("yyyy-MM-dd HH:mm:ss.fff") & "'"
            End If
            ExecuteStmt("DELETE FROM " & DBTableComplete & " WHERE " & Field & value)

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteManyRecords") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_DeleteManyRecords")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex1 As Exception
            If OASLogs.m_LogTransactionsAlarmLog OrElse (OASLogs.m_LogTransactionsDataLog AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex1, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex1.Message,,,, New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteManyRecords") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DeleteManyRecords", True)
                End If
            End SyncLock
        End Try

        Return DBTableRecordCount - RowCount(DBTable.TableName)
    End Function

    ''' <summary>
    ''' Uses the command bound in Connect, so it carries the open connection and BulkCopyTimeout.
    ''' </summary>
    Public Overrides Function InsertManyRecords(Columns As List(Of TableColumn), Values As List(Of List(Of Object))) As Boolean
        Return InsertManyRecords(DBSqlCmdInsertMult, Columns, Values)
    End Function

    Public Overrides Function InsertRecord(Record As List(Of TableColumn)) As Boolean
        Try
            Dim currentTimeStart As DateTime = Date.Now

            Dim sqlInsertRecord = ""
            Dim sqlInsertRecordValues = ""
            sqlInsertRecord += "INSERT INTO " & DBTableComplete & " ("
            sqlInsertRecordValues = sqlInsertRecordValues + " ) VALUES ("
            For Each fld As TableColumn In Record
                sqlInsertRecordValues += "@" & fld.Name & ", "
                sqlInsertRecord += fld.Name & ", "
            Next
            ' Each Substring removes the trailing ", " from its half before the halves are joined.
            ' An empty Record produces invalid SQL, which fails at execution and returns False.
            sqlInsertRecord = sqlInsertRecord.Substring(0, sqlInsertRecord.Length - 2) & sqlInsertRecordValues.Substring(0, sqlInsertRecordValues.Length - 2) & ");"
            sqlInsertRecordValues = ""

            DBSqlCmdInsert = New MySqlCommand(sqlInsertRecord, DBConnection)
            DBSqlCmdInsert.CommandTimeout = Timeout

            Dim param As MySqlParameter

            For Each field In Record
                param = DBSqlCmdInsert.CreateParameter()
                param.ParameterName = field.Name
                ' Parameter types come from GetDBType in the base class, applied to the enum's
                ' name. ExecuteStoredProc uses the MySqlDbType map in this file instead.
                param.DbType = GetDBType(field.Type.ToString())
                param.Value = field.Value
                DBSqlCmdInsert.Parameters.Add(param)
            Next

            ' A result of zero affected rows does not fail the call. The last execute error text
            ' is copied to Last_InsertRecord_Error for the caller to inspect.
            If DBSqlCmdInsert.ExecuteNonQuery() < 1 Then
                Last_InsertRecord_Error = Last_Execute_Error
            End If

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertRecord") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_InsertRecord")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
            Return True
        Catch ex1 As Exception
            If OASLogs.m_LogTransactionsAlarmLog OrElse (OASLogs.m_LogTransactionsDataLog AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex1, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex1.Message,,,, New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertRecord") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_InsertRecord", True)
                End If
            End SyncLock
            Last_InsertRecord_Error = ex1.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cached map from DataTypeDBTypes names, held as strings, to connector parameter types. It is
    ''' built on first use by GetMySQLDBTypeToDBField.
    ''' </summary>
    Private MySQLDBtypes As IDictionary(Of String, MySqlDbType)

    ''' <summary>
    ''' Fills the map once per instance, and later calls return the same dictionary. It holds
    ''' entries, such as Guid, that GetDotNetToDBField does not.
    ''' </summary>
    Friend Function GetMySQLDBTypeToDBField() As IDictionary(Of String, MySqlDbType)
        If MySQLDBtypes Is Nothing Then
            MySQLDBtypes = New Dictionary(Of String, MySqlDbType)
            MySQLDBtypes("DoubleFloatData") = MySqlDbType.Double
            MySQLDBtypes("BooleanData") = MySqlDbType.Bool
            MySQLDBtypes("IntegerData") = MySqlDbType.Int32
            MySQLDBtypes("StringData") = MySqlDbType.String
            MySQLDBtypes("DateTimeData") = MySqlDbType.DateTime
            MySQLDBtypes("SingleFloatData") = MySqlDbType.Float
            MySQLDBtypes("LongInteger") = MySqlDbType.Int64
            MySQLDBtypes("ShortInteger") = MySqlDbType.Int16
            MySQLDBtypes("SByteInteger") = MySqlDbType.Byte
            MySQLDBtypes("Guid") = MySqlDbType.Guid
            MySQLDBtypes("NChar") = MySqlDbType.VarChar
            MySQLDBtypes("Varchar") = MySqlDbType.VarChar
            MySQLDBtypes("NVarchar") = MySqlDbType.VarChar
        End If

        Return MySQLDBtypes
    End Function

    ''' <summary>
    ''' Looks up by exact, case-sensitive string. An unknown name throws KeyNotFoundException.
    ''' </summary>
    Friend Function GetMySQLDBType(DBFieldType As String) As MySqlDbType
        Return GetMySQLDBTypeToDBField()(DBFieldType)
    End Function

    ''' <summary>
    ''' Returns the trimmed, lower-cased column names of the named index on DBTableComplete, with
    ''' the index name passed as a parameter. On error it logs and returns the names collected so
    ''' far.
    ''' </summary>
    Public Overrides Function ColumnsInIndex(IndexName As String) As List(Of String)
        Dim result As New List(Of String)
        Try
            DBSqlCmd = New MySqlCommand("Show Index From " & DBTableComplete & " Where Key_name = @indexName", DBConnection)
            DBSqlCmd.Parameters.AddWithValue("@indexName", IndexName)
            DBDataSet = New DataSet
            DBDataAdapter = New MySqlDataAdapter(DBSqlCmd)
            DBDataAdapter.Fill(DBDataSet)

            ' When no rows match, for example for an index name that does not exist, an empty list
            ' comes back and the error key is left untouched.
            If DBDataSet.Tables.Count.Equals(0) Or DBDataSet.Tables.Item("Table").Rows.Count.Equals(0) Then
                Return result
            End If

            For Each DBRow As DataRow In DBDataSet.Tables.Item("Table").Rows
                result.Add(CStr(DBRow.Item("Column_name")).Trim().ToLower)
            Next

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ColumnsInIndex")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex1 As Exception
            If OASLogs.m_LogTransactionsAlarmLog OrElse (OASLogs.m_LogTransactionsDataLog AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex1, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex1.Message,,,, New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ColumnsInIndex", True)
                End If
            End SyncLock
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads the primary-key columns of DBTableComplete through SHOW KEYS. Local variables shadow
    ''' the shared fields, so this call leaves DBSqlCmd, DBDataSet and DBDataAdapter as they were.
    ''' There is no try block, so errors propagate to the caller instead of being logged.
    ''' </summary>
    Public Overrides Function PrimaryKeyColumns() As List(Of String)
        Dim result As New List(Of String)
        Dim DBDataSet As DataSet = New DataSet
        Dim DBSqlCmd As MySqlCommand
        Dim DBDataAdapter As MySqlDataAdapter

        DBSqlCmd = New MySqlCommand("SHOW KEYS FROM " & DBTableComplete & " WHERE Key_name = 'PRIMARY'", DBConnection)
        DBDataAdapter = New MySqlDataAdapter(DBSqlCmd)
        DBDataAdapter.Fill(DBDataSet)

        If DBDataSet.Tables.Count.Equals(0) Then
            Return result
        End If

        For Each DBRow As DataRow In DBDataSet.Tables(0).Rows
            result.Add(CStr(DBRow.Item("Column_name")).Trim().ToLower)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Rebuilds the TableColumn list for DBTableComplete from SHOW COLUMNS, translating each MySQL
    ''' type back to a DataTypeDBTypes value. Returns an empty list when the table has no columns,
    ''' and on error returns the columns read so far.
    ''' </summary>
    Public Overrides Function ColumnsInTable() As List(Of TableColumn)
        Dim result As New List(Of TableColumn)
        Try
            ' Without a table name on DBTable there is nothing to describe, so no query is sent.
            If String.IsNullOrEmpty(DBTable.TableName) Then
                Return result
            End If

            DBSqlCmd = New MySqlCommand("Show Columns From " & DBTableComplete, DBConnection)
            DBDataSet = New DataSet
            DBDataAdapter = New MySqlDataAdapter(DBSqlCmd)
            DBDataAdapter.Fill(DBDataSet)

            If DBDataSet.Tables.Count.Equals(0) Or DBDataSet.Tables.Item("Table").Rows.Count.Equals(0) Then
                Return result
            End If

            Dim TColumn As TableColumn
            Dim TColumnType As String
            For Each DBRow As DataRow In DBDataSet.Tables.Item("Table").Rows
                TColumn = New TableColumn
                TColumn.Name = CStr(DBRow.Item(0)).Trim().ToLower
                TColumn.RawName = TColumn.Name

                TColumnType = CStr(DBRow.Item(1))

                ' Drops any size or precision suffix. For example, "bigint(20)" becomes "bigint"
                ' and maps to LongInteger.
                If TColumnType.IndexOf("(") > 0 Then
                    TColumnType = TColumnType.Substring(0, TColumnType.IndexOf("("))
                End If

                ' These three names are rewritten to the exact strings that GetDotNetToDBField
                ' stores, because GetDBFieldName needs an exact match. Example: "varchar(255)"
                ' becomes "varchar", then "varchar(100)", which three enum values share, so the
                ' first matching entry wins. A type with no match, such as decimal, makes
                ' GetDBFieldName throw and ends the loop through the catch block.
                If TColumnType.Equals("int") Then
                    TColumnType = "integer"
                ElseIf TColumnType.Equals("datetime") Then
                    TColumnType = "datetime(3)"
                ElseIf TColumnType.Equals("varchar") Then
                    TColumnType = "varchar(100)"
                End If

                TColumn.Type = GetDBFieldName(TColumnType)
                result.Add(TColumn)
            Next

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ColumnsInTable")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex1 As Exception
            If OASLogs.m_LogTransactionsAlarmLog OrElse (OASLogs.m_LogTransactionsDataLog AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex1, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex1.Message,,,, New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ColumnsInTable", True)
                End If
            End SyncLock
        End Try
        Return result
    End Function

    Public Overrides Function IsColumnInTable(TableName As Object, ColumnName As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Counts the rows of DBTableComplete with SELECT COUNT(*). On error it logs and falls off the
    ''' end, returning 0, the Integer default. DeleteRecord and DeleteManyRecords take this count
    ''' before and after their deletes.
    ''' </summary>
    Public Overrides Function RowCount(TableName As String) As Integer
        Try

            DBDataSet = New DataSet
            DBSqlCmd = New MySqlCommand($"Select COUNT(*) FROM {DBTableComplete}", DBConnection)
            DBDataAdapter = New MySqlDataAdapter(DBSqlCmd)
            DBDataAdapter.Fill(DBDataSet)

            If DBDataSet.Tables.Item("Table").Rows.Count > 0 Then
                SyncLock m_NoSQLSystemErrors
                    If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_RowCount") Then
                        m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_RowCount")
                        OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                    End If
                End SyncLock
                ' The connector returns COUNT(*) as a 64-bit value, and CType narrows it to
                ' Integer. A count above Integer.MaxValue throws OverflowException, which the
                ' catch block turns into a return of 0.
                Return CType(DBDataSet.Tables.Item("Table").Rows(0).ItemArray(0), Integer)
            Else
                SyncLock m_NoSQLSystemErrors
                    If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_GetKeyOfLastRecord") Then
                        m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_GetKeyOfLastRecord")
                        OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                    End If
                End SyncLock
                Return ""
            End If
        Catch ex1 As Exception
            If OASLogs.m_LogTransactionsAlarmLog OrElse (OASLogs.m_LogTransactionsDataLog AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex1, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex1.Message,,,, New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_RowCount") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_RowCount", True)
                End If
            End SyncLock
        End Try

    End Function

    ''' <summary>
    ''' Builds, once, the map from DataTypeDBTypes to the column type text written into CREATE TABLE
    ''' and ALTER TABLE. datetime(3) keeps millisecond precision, which matches the .fff timestamps
    ''' that DeleteManyRecords sends.
    ''' </summary>
    Public Overrides Function GetDotNetToDBField() As IDictionary(Of ClassOASProperties.DataTypeDBTypes, String)
        If DBtypeProvider Is Nothing Then
            DBtypeProvider = New Dictionary(Of ClassOASProperties.DataTypeDBTypes, String)
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.DoubleFloatData) = "double"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.BooleanData) = "boolean"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.IntegerData) = "integer"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.StringData) = "text"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.DateTimeData) = "datetime(3)"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.SingleFloatData) = "float"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.LongInteger) = "bigint"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.ShortInteger) = "smallint"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.SByteInteger) = "tinyint"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.NChar) = "varchar(100)"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.NVarchar) = "varchar(100)"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.Varchar) = "varchar(100)"
        End If

        Return DBtypeProvider
    End Function

    ''' <summary>
    ''' A type that is not in the map, such as Guid, throws KeyNotFoundException.
    ''' </summary>
    Public Overrides Function GetDBFieldType(DBFieldType As ClassOASProperties.DataTypeDBTypes) As String
        Return GetDotNetToDBField()(DBFieldType)
    End Function

    ''' <summary>
    ''' Reverse lookup by exact string. First throws InvalidOperationException when no entry has
    ''' that value.
    ''' </summary>
    Public Overrides Function GetDBFieldName(DBFieldName As String) As ClassOASProperties.DataTypeDBTypes
        Return GetDotNetToDBField().First(Function(x) x.Value.Equals(DBFieldName)).Key
    End Function

    ''' <summary>
    ''' Moves the timestamp into the logging time basis and formats it for SQL at whole-second
    ''' precision, so milliseconds are dropped.
    ''' </summary>
    Friend Overrides Function ConvertDate(dt As DateTime) As String
        Return InLoggingBasis(dt).ToString("yyyy'-'MM'-'dd' 'HH':'mm':'ss", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Parses the text with the invariant culture and marks it Local or Utc without shifting the
    ''' clock value, so that InLoggingBasis can convert it. Example: with TimeStampIsUTC set and
    ''' isLocalTime True, the value is treated as local time and converted to UTC before formatting.
    ''' </summary>
    Friend Overrides Function ConvertDate(dt As String, isLocalTime As Boolean) As String
        Dim value As DateTime = Convert.ToDateTime(dt, System.Globalization.CultureInfo.InvariantCulture)
        value = DateTime.SpecifyKind(value, If(isLocalTime, DateTimeKind.Local, DateTimeKind.Utc))
        Return ConvertDate(value)
    End Function

    ''' <summary>
    ''' Converts toward UTC when ModuleCommon.TimeStampIsUTC is set, and toward local time
    ''' otherwise. Values of Unspecified kind are returned unchanged in both cases.
    ''' </summary>
    Private Shared Function InLoggingBasis(dt As DateTime) As DateTime
        If ModuleCommon.TimeStampIsUTC Then
            Return If(dt.Kind = DateTimeKind.Local, dt.ToUniversalTime(), dt)
        End If

        Return If(dt.Kind = DateTimeKind.Utc, dt.ToLocalTime(), dt)
    End Function

    ''' <summary>
    ''' Opens a separate connection from connectionStr, which the Using blocks dispose, and returns
    ''' True only if the query's single value equals dbname exactly. Any failure returns False,
    ''' including the no-row case, where ExecuteScalar returns Nothing and ToString throws.
    ''' </summary>
    Private Function CheckDBExists(connectionStr As String, dbname As String) As Boolean
        Using con = New MySqlConnection(connectionStr)
            Using cmd = New MySqlCommand("SELECT DATNAME FROM pg_catalog.pg_database WHERE DATNAME = @dbname", con)
                cmd.Parameters.AddWithValue("@dbname", dbname)
                Try
                    con.Open()
                    Dim _result = cmd.ExecuteScalar()
                    con.Close()
                    If _result.ToString.Equals(dbname) Then
                        Return True
                    Else
                        Return False
                    End If
                Catch ex As Exception
                    Return False
                End Try
            End Using
        End Using
    End Function


#End Region

End Class
