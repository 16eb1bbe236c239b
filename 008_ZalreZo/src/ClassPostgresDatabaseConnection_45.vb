' Provides a PostgreSQL backend for the base connection class through Npgsql. Connect must run
' first: it builds a connection string with optional SSL settings, checks through the postgres
' database that the target database exists, may create it, and then opens one pooled connection
' that the other methods share. The schema helpers build SQL text and run it through ExecuteStmt.
' Queries fill a DataSet through NpgsqlDataAdapter, and ExecuteReader turns the rows into
' dictionaries through GetTableData. Most operations record a failure under a key in
' m_NoSQLSystemErrors, then remove that key and log an "OK" system entry on their next success, so
' each problem is reported once.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Npgsql
Imports OASDBEngine

Imports ZalreZo.ModuleCommon

''' <summary>
''' All query methods reuse the same connection, command, adapter and DataSet fields, so each call
''' replaces what the previous call left in them.
''' </summary>
Public Class ClassPostgresDatabaseConnection_45
    Inherits ClassNoSQLDatabaseConnection_45

    ''' <summary>
    ''' Stays Nothing until Connect builds it. ReplaceDBConnection closes and disposes it before
    ''' each rebuild, and ExecuteStmt returns False while it is Nothing.
    ''' </summary>
    Private DBConnection As NpgsqlConnection

    Private DBDataAdapter As NpgsqlDataAdapter
    ''' <summary>
    ''' Scratch command that each query method overwrites, so it only holds the most recent
    ''' statement.
    ''' </summary>
    Private DBSqlCmd As New NpgsqlCommand
    ''' <summary>
    ''' Cached insert command. InsertRecord reuses its prepared statement while the generated SQL
    ''' text stays the same, and Connect rebinds it to every new connection.
    ''' </summary>
    Private DBSqlCmdInsert As New NpgsqlCommand
    ''' <summary>
    ''' Bound to the open connection with BulkCopyTimeout instead of Timeout.
    ''' </summary>
    Private DBSqlCmdInsertMult As New NpgsqlCommand

    ''' <summary>
    ''' Set by CheckDBExists just before it tries to open a connection to the server.
    ''' </summary>
    Private m_ConnectionTried As Boolean = False
    ''' <summary>
    ''' Set by CheckDBExists when its query throws. Together with m_ConnectionTried it lets Connect
    ''' stop before opening the main connection.
    ''' </summary>
    Private m_ConnectionFailed As Boolean = False

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' Replaces everything from "Password=" up to the next semicolon, ignoring case, so log lines
    ''' never show the password. For example "Host=h; Password=abc;Include..." becomes "Host=h;
    ''' Password=*****;Include...". Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function HidePassword(connectionString As String) As String
        If connectionString Is Nothing Then Return connectionString
        Return Regex.Replace(connectionString, "Password=[^;]*", "Password=*****", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Order matters here: copy the settings, build the base string, add SSL, check or create the
    ''' database, append the database and pooling, then open. Every exception is caught and ends
    ''' with State set to ErrorOpeningDB and the DatabaseConnection1 error key added, so a failed
    ''' connect never reaches the caller as an exception.
    ''' </summary>
    Public Overrides Sub Connect(dbConnProps As ClassDBConnectionProperties)
        Try
            DBName = dbConnProps.Database
            WithTimeZone = dbConnProps.WithTimeZone
            LogWithTimeZone = dbConnProps.LogWithTimeZone
            BulkCopyTimeout = dbConnProps.BulkCopyTimeout
            Timeout = dbConnProps.Timeout
            NumberOfRetries = dbConnProps.NumberOfRetries
            ReconnectTime = dbConnProps.ReconnectTime

            ' The base string deliberately has no Database keyword. That lets the existence check
            ' append "Database=postgres" and the final open append the real database. Each call
            ' rebuilds it from scratch, so repeated Connect calls do not stack settings.
            DBConnectionString = "Host=" & dbConnProps.Host & "; Port=" & dbConnProps.Port.ToString() & "; UserId=" & dbConnProps.UserId & "; Password=" & dbConnProps.Password & ";Include Error Detail=True;"

            ' Appended only after the existence check, so the check's connection does not carry
            ' the target database or the pool size.
            Dim pooling = "Database=" + DBName + "; Pooling=true; MaxPoolSize=1000;"

            ' A fresh command, so InsertRecord cannot reuse a statement prepared on an earlier
            ' connection.
            DBSqlCmdInsert = New NpgsqlCommand

            ' Handle SSL Connection
            If dbConnProps.EnableSSL Then
                ' With a root certificate for this host, the server certificate is verified
                ' against it (VerifyCA). Without one, TrustServerCertificate picks Require, and
                ' VerifyFull (chain and host name) is used otherwise.
                Dim rootCertPath = DbTrustStore.TrustedCertPath(dbConnProps.Host)

                If rootCertPath <> "" Then
                    ' Both SSL branches append the client certificate and key settings with
                    ' whatever values the properties hold.
                    DBConnectionString &= $" SslMode=VerifyCA; Root Certificate={rootCertPath}; SSLCertificate={dbConnProps.SSLCertificate}; SSLKey={dbConnProps.SSLKey};"
                Else
                    DBConnectionString &= $" SslMode={If(dbConnProps.TrustServerCertificate, "Require", "VerifyFull")}; SSLCertificate={dbConnProps.SSLCertificate}; SSLKey={dbConnProps.SSLKey};"
                End If
            End If

            ' Every connect log line uses this filter: it logs when alarm logging is on, or when
            ' data logging is on and the group filter is empty or equals this connection's Name.
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, "Connect: Trying connection to engine: DBConnectionString: " & HidePassword(DBConnectionString))

            ' Clears the result of any earlier Connect so that only this attempt's check can stop
            ' it.
            m_ConnectionTried = False
            m_ConnectionFailed = False

            ' Skip trying to create the Database for AWS Postgres as we usually will not have permission
            ' Simply leave the DB creation to the Admins
            If Not dbConnProps.Host.ToLower().EndsWith("amazonaws.com") Then
                ' The check connects to the always-present postgres database and looks up DBName
                ' in pg_database. It returns False both when the name is absent and when the
                ' server could not be reached.
                If Not CheckDBExists(DBConnectionString & "Database=postgres", DBConnectionString & pooling, DBName) Then
                    If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, "Connect: Database " & DBName & " did not exist")
                    ' Creation connects with the base string, which names no database, because the
                    ' target does not exist yet.
                    If dbConnProps.CreateDB Then
                        ReplaceDBConnection()

                        DBConnection = New NpgsqlConnection(DBConnectionString)

                        DBConnection.Open()

                        ' ExecuteStmt logs and returns False instead of throwing. A failed CREATE
                        ' therefore does not stop Connect here, and the problem surfaces when the
                        ' later Open fails into the Catch.
                        ExecuteStmt("CREATE DATABASE " & DBName & " WITH OWNER = postgres ENCODING = 'UTF8' CONNECTION LIMIT = -1;")
                        If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, "Connect: Creating database: " & DBName)

                        CloseConnection()

                        ' After a creation attempt these flags are cleared, so a failed existence
                        ' check does not stop the main open below.
                        m_ConnectionTried = False
                        m_ConnectionFailed = False
                    End If
                End If
            End If

            ' Stops only when the existence check ran, threw, and no creation followed.
            ' CheckDBExists has already set State to ErrorOpeningDB and added the error key. Hosts
            ' ending in amazonaws.com never run the check, so they always continue.
            If m_ConnectionTried AndAlso m_ConnectionFailed Then
                Exit Sub
            End If

            ' From here on DBConnectionString carries the database name and pooling, and
            ' ExecuteStmt relies on this full string when it reopens the connection.
            DBConnectionString &= pooling

            ReplaceDBConnection()

            ' Builds the connection from the complete string; ReplaceDBConnection above has
            ' already released any previous connection object.
            DBConnection = New NpgsqlConnection(DBConnectionString)

            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, "Connect: Trying to open database " & DBName & " DBConnectionString: " & HidePassword(DBConnectionString))

            ' If Open throws, State stays at its previous value until the Catch sets
            ' ErrorOpeningDB.
            DBConnection.Open()
            State = ConnectionStateTypes_45.Open
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, "Connect: Opened database " & DBName)
            ' Both insert commands must be rebuilt on the new connection, because a command stays
            ' tied to the connection it was created with.
            DBSqlCmdInsertMult = New NpgsqlCommand("", DBConnection)
            DBSqlCmdInsertMult.CommandTimeout = BulkCopyTimeout

            DBSqlCmdInsert = New NpgsqlCommand("", DBConnection)
            DBSqlCmdInsert.CommandTimeout = Timeout

            SyncLock m_NoSQLSystemErrors
                ' CheckDBExists uses the same DatabaseConnection1 key, so a successful open clears
                ' a failure recorded by either method.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_DatabaseConnection1")
                    LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            State = ConnectionStateTypes_45.ErrorOpeningDB
            ' The exception itself is logged under the fixed group name
            ' ClassNoSQLDatabaseConnection, and the message is also logged under this connection's
            ' Name, each with its own filter.
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, "Connect: Exception: " & ex.Message)
            LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DatabaseConnection1", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Close errors are swallowed and State becomes Closed in every case. The connection object is
    ''' kept, so ExecuteStmt can reopen it later.
    ''' </summary>
    Public Overrides Sub CloseConnection()
        Try
            If DBConnection IsNot Nothing Then DBConnection.Close()
        Catch ex As Exception
        End Try
        State = ConnectionStateTypes_45.Closed
    End Sub

    ' Drops the old connection so that a new one is built from the current DBConnectionString
    Private Sub ReplaceDBConnection()
        ' Close and Dispose each have their own guard, so a failure in one does not skip the
        ' other. The field then becomes Nothing, so nothing can use the released object.
        If DBConnection IsNot Nothing Then
            Try
                DBConnection.Close()
            Catch ex As Exception
            End Try
            Try
                DBConnection.Dispose()
            Catch ex As Exception
            End Try

            DBConnection = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Loads at most Limit rows (default 1) of TableName into DBTable, which mainly supplies the
    ''' column schema. ColumnsInTable reads DBTable's columns, and ExecuteStoredProc and
    ''' ColumnsInIndex read its TableName. If the table does not exist, DBTable stays an empty table
    ''' that carries only the name.
    ''' </summary>
    Public Overrides Sub GetTable(TableName As String, Optional Limit As Integer = 1)
        Try
            DBTable = New DataTable

            DBTable.TableName = TableName

            If TableExists(TableName) Then
                DBDataSet = New DataSet
                ' "limit 1" is enough to bring back the full column list with at most one row. The
                ' adapter names the first result table "Table", which the next lines read.
                DBSqlCmd = New NpgsqlCommand("select * from " & TableName & " limit " & Limit.ToString, DBConnection)

                DBDataAdapter = New NpgsqlDataAdapter(DBSqlCmd)
                DBDataAdapter.Fill(DBDataSet)
                DBTable = DBDataSet.Tables("Table")
                DBTable.TableName = TableName

                ' This holds the number of rows fetched, which is at most Limit, not the table's
                ' total.
                DBTableRecordCount = DBTable.Rows.Count
            End If

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_GetTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_GetTable")
                    LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_GetTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_GetTable", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Maps each row to a dictionary keyed by RawName, matching row cells to Columns by position.
    ''' Columns must therefore follow the SELECT column order. A column past the row's width throws
    ''' inside the Try and is stored as Nothing. A duplicate RawName makes dic.Add throw out of this
    ''' method. DBNull becomes Nothing.
    ''' </summary>
    Public Overrides Function GetTableData(TableData As Object, Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))

        Dim results = New List(Of Dictionary(Of String, Object))
        Dim dic As Dictionary(Of String, Object) = Nothing

        ' TableData must be a DataRowCollection; any other type throws InvalidCastException.
        Dim _rows = DirectCast(TableData, DataRowCollection)

        Dim value As Object = Nothing

        For Each row As DataRow In _rows
            dic = New Dictionary(Of String, Object)()

            For x = 0 To Columns.Count - 1
                Dim col = Columns(x)

                Try
                    value = Nothing
                    If row.ItemArray(x) IsNot DBNull.Value Then
                        ' DateTime columns pass through CDate, so a value that cannot convert is
                        ' logged and stored as Nothing.
                        If col.Type.Equals(ClassFENREVELProperties.DataTypeDBTypes.DateTimeData) Then
                            value = CDate(row.ItemArray(x))
                        Else
                            value = row.ItemArray(x)
                        End If
                    End If

                Catch ex As Exception
                    If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End Try

                dic.Add(col.RawName, value)
            Next
            results.Add(dic)
        Next
        Return results
    End Function

    ''' <summary>
    ''' Does nothing when the table already exists. Otherwise it builds one CREATE TABLE with
    ''' lowercased, cleaned column names and a composite primary key over every Indexed column. For
    ''' example, columns cleaned to a (IntegerData, indexed) and b (StringData) give "CREATE TABLE
    ''' T(a integer, b text, PRIMARY KEY (a))". Columns must not be empty, because the trims below
    ''' assume at least one trailing separator.
    ''' </summary>
    Public Overrides Sub CreateTable(TableName As String, Columns As List(Of TableColumn))
        Try

            If TableExists(TableName) Then
                Exit Sub
            End If

            Dim SqlCmdStr = "CREATE TABLE " & TableName & "("

            For Each col As TableColumn In Columns
                Dim colName = CleanDBFieldName(col.RawName.ToLower, True, DBProviderTypes.PostgreSQL, False, True, CleanDBFieldTypes.Complete)
                SqlCmdStr &= colName & " " & GetDBFieldType(col.Type) & ", "
            Next

            ' Trim Off The Last ", "
            SqlCmdStr = SqlCmdStr.Substring(0, SqlCmdStr.Length - 2)

            ' The primary key clause is added only when at least one column is Indexed, so a table
            ' with no Indexed column gets no primary key.
            If Columns.Any(Function(n) n.Indexed) Then
                SqlCmdStr &= ", PRIMARY KEY ("
                For Each col As TableColumn In Columns
                    If col.Indexed Then
                        Dim colName = CleanDBFieldName(col.RawName.ToLower, True, DBProviderTypes.PostgreSQL, False, True, CleanDBFieldTypes.Complete)
                        SqlCmdStr &= colName & ", "
                    End If
                Next

                ' Trim Off The Last ", "
                SqlCmdStr = SqlCmdStr.Substring(0, SqlCmdStr.Length - 2) & ")"

            End If

            SqlCmdStr &= ")"

            ExecuteStmt(SqlCmdStr)

            ' Reloads DBTable so its schema reflects the new table for later ColumnsInTable calls.
            GetTable(TableName, 1)

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_CreateTable")
                    LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_CreateTable", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' TableName must have the form schema.table. Double quotes are removed first, so
    ''' "public"."Data" becomes the parts public and Data. A name without a dot makes tableParts(1)
    ''' throw, and with no Try here the exception goes to the caller. The table part is compared
    ''' exactly and case-sensitively with pg_tables.tablename.
    ''' </summary>
    Public Overrides Function TableExists(TableName As String) As Boolean
        TableName = TableName.Replace("""", "")
        Dim tableParts As String() = TableName.Split(".")

        DBDataSet = New DataSet
        DBSqlCmd = New NpgsqlCommand("select * from pg_tables where schemaname=@schemaname", DBConnection)
        DBSqlCmd.Parameters.AddWithValue("schemaname", tableParts(0))
        DBDataAdapter = New NpgsqlDataAdapter(DBSqlCmd)
        DBDataAdapter.Fill(DBDataSet)

        ' Every table in the schema is fetched, and the match is done here rather than in SQL.
        For Each row As DataRow In DBDataSet.Tables("Table").Rows
            If row.Item("tablename").ToString.Equals(tableParts(1)) Then
                Return True
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' Adds all columns to DBTableComplete in one statement, for example "ALTER TABLE T ADD COLUMN
    ''' a integer, ADD COLUMN b text". Columns must not be empty, because the final trim removes the
    ''' last ", ".
    ''' </summary>
    Public Overrides Sub AddColumns(Columns As List(Of TableColumn))
        Try
            Dim SqlCmdStr = "ALTER TABLE " & DBTableComplete

            For Each col As TableColumn In Columns
                Dim colName = CleanDBFieldName(col.RawName.ToLower, True, DBProviderTypes.PostgreSQL, False, True, CleanDBFieldTypes.Complete)
                SqlCmdStr &= " ADD COLUMN " & colName & " " & GetDBFieldType(col.Type) & ", "
            Next

            SqlCmdStr = SqlCmdStr.Substring(0, SqlCmdStr.Length - 2)
            ExecuteStmt(SqlCmdStr)
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_AddColumns") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_AddColumns")
                    LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_AddColumns") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_AddColumns", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Reports failure as False instead of throwing, and stores the message in Last_Execute_Error.
    ''' Because callers see no exception, a failed statement is recorded under the ExecuteStatement
    ''' error key rather than under the caller's own key.
    ''' </summary>
    Public Overrides Function ExecuteStmt(SQLCmd As String) As Boolean

        Try
            If DBConnection Is Nothing Then Return False
            ' A connection closed by CloseConnection is reopened here from its existing connection
            ' string.
            If DBConnection.State <> Data.ConnectionState.Open Then DBConnection.Open()

            DBSqlCmd = New NpgsqlCommand(SQLCmd, DBConnection)
            DBSqlCmd.CommandTimeout = Timeout
            DBSqlCmd.ExecuteNonQuery()

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteStatement") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ExecuteStatement")
                    LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
            Return True
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteStatement") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ExecuteStatement", True)
                End If
            End SyncLock
            Last_Execute_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls the procedure named by DBTable.TableName, with one input parameter per Record column
    ''' in list order. A Record with columns a and b produces "Call T(:a,:b)". Record must not be
    ''' empty, because the final trim assumes a trailing comma.
    ''' </summary>
    Public Overrides Function ExecuteStoredProc(Record As List(Of TableColumn)) As Boolean
        Try
            Dim DBSqlParam As NpgsqlParameter = Nothing

            DBSqlCmd = New NpgsqlCommand(DBTable.TableName, DBConnection)
            DBSqlCmd.CommandType = CommandType.Text
            DBSqlCmd.CommandTimeout = Timeout

            DBSqlCmd.CommandText = "Call " & DBTable.TableName & "("

            For Each col As TableColumn In Record
                DBSqlParam = New NpgsqlParameter

                DBSqlParam.ParameterName = "@" & col.RawName
                DBSqlParam.DbType = GetDBType(col.Type.ToString)

                If col.Type.Equals(ClassFENREVELProperties.DataTypeDBTypes.DateTimeData) Then
                    ' SpecifyKind only marks the value as UTC; it does not shift the clock time.
                    DBSqlParam.Value = DateTime.SpecifyKind(CDate(col.Value), DateTimeKind.Utc)
                Else
                    DBSqlParam.Value = col.Value
                End If

                DBSqlParam.Direction = ParameterDirection.Input
                DBSqlCmd.Parameters.Add(DBSqlParam)

                ' Text command
                DBSqlCmd.CommandText &= ":" & col.RawName & ","
            Next

            'Trim Off Last ","
            DBSqlCmd.CommandText = DBSqlCmd.CommandText.Substring(0, DBSqlCmd.CommandText.Length - 1) & ")"

            DBSqlCmd.ExecuteNonQuery()


            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteStoredProc") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ExecuteStoredProc")
                    LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
            Return True
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteStoredProc") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ExecuteStoredProc", True)
                End If
            End SyncLock
            Last_Execute_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty list when the statement produced no result table, for example an UPDATE,
    ''' and returns Nothing when the query failed. PrimaryKeyColumns checks for Nothing. In
    ''' ColumnsInTable, a Nothing result throws inside its Try, and that method then returns the
    ''' empty list it has built so far.
    ''' </summary>
    Public Overrides Function ExecuteReader(SQLCmd As String, Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))

        Try
            DBDataSet = New DataSet
            DBSqlCmd = New NpgsqlCommand(SQLCmd, DBConnection)
            DBSqlCmd.CommandTimeout = Timeout
            DBDataAdapter = New NpgsqlDataAdapter(DBSqlCmd)

            DBDataAdapter.Fill(DBDataSet)

            If DBDataSet.Tables("Table") Is Nothing Then
                Return New List(Of Dictionary(Of String, Object))
            End If

            If DBDataSet.Tables("Table").Rows Is Nothing Then
                Return New List(Of Dictionary(Of String, Object))
            End If

            ' Records the full result size before conversion, so callers can read the count
            ' without walking the list.
            DBTableRecordCount = DBDataSet.Tables("Table").Rows.Count

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteReader") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ExecuteReader")
                    LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

            Return GetTableData(DBDataSet.Tables("Table").Rows, Columns)
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteReader") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ExecuteReader", True)
                End If
            End SyncLock
            Return Nothing
        End Try
    End Function

    Public Overrides Sub DropIndex(IndexName As String)
        Try
            ' IF EXISTS makes a missing index a no-op. ExecuteStmt also does not throw, so this
            ' Catch only sees errors raised outside it.
            ExecuteStmt("DROP INDEX IF EXISTS " & IndexName)
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            'Ignore not having an index
        End Try
    End Sub

    ''' <summary>
    ''' Keys may come in a document-style form: braces and ":1" markers are removed, so "{a:1,b:1}"
    ''' becomes "a,b". A schema prefix on IndexName is dropped ("s.idx" becomes "idx"). The index is
    ''' always created on DBTableComplete, whatever table IndexName mentions.
    ''' </summary>
    Public Overrides Sub CreateIndex(IndexName As String, Unique As Boolean, Keys As String)
        Try
            Keys = Keys.Replace("{", "").Replace("}", "").Replace(":1", "")
            ' Postgres requires the table name not be part of the index

            Dim parsedName = IndexName
            If parsedName.Contains(".") Then
                parsedName = parsedName.Split(".")(1)
            End If

            ExecuteStmt("CREATE INDEX IF NOT EXISTS " & parsedName & " ON " & DBTableComplete & "(" & Keys & ")")

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_CreateIndex")
                    LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_CreateIndex", True)
                End If
            End SyncLock
        End Try

    End Sub

    ''' <summary>
    ''' Query is reduced to a table name and a row count nTop, and only the nTop oldest rows by
    ''' DateAndTime are deleted. The result is the count before minus the count after: 100 rows
    ''' before and nTop 5 gives 95 after and a result of 5. "= any" matches every row sharing a
    ''' chosen DateAndTime, so ties can delete more than nTop, and the returned difference shows the
    ''' actual number.
    ''' </summary>
    Public Overrides Function DeleteRecord(Query As String) As Integer
        Dim TableName As String = Nothing

        Try
            Dim nTop = 0
            ParseTableName(Query, TableName, nTop)

            ' SINGLE DELETE OF A RECORD
            Query = "Delete From " & TableName & " WHERE DateAndTime = any (array(SELECT DateAndTime FROM " & TableName & " ORDER BY DateAndTime LIMIT " & nTop.ToString & "))"

            DBTableRecordCount = RowCount(TableName)

            ExecuteStmt(Query)
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteRecord") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_DeleteRecord")
                    LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteRecord") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DeleteRecord", True)
                End If
            End SyncLock
        End Try

        ' This count runs outside the Try, so a failure here throws to the caller.
        Return DBTableRecordCount - RowCount(TableName)
    End Function

    ''' <summary>
    ''' Field must include its comparison, for example "DateAndTime &lt; ", which gives "WHERE
    ''' DateAndTime &lt; '&lt;date&gt;'". The date is written as yyyy-MM-dd HH:mm:ss.fff whatever
    ''' the culture, which the server reads the same under any DateStyle.
    ''' </summary>
    Public Overrides Function DeleteManyRecords(Field As String, DateTime As Date) As Integer

        Try
            ' The count before deletion. With 1000 rows before and 400 after, the method returns
            ' 600.
            DBTableRecordCount = RowCount(DBTableComplete)

            Dim SQLCmd = "Delete From " & DBTableComplete & " WHERE " & Field & "'" & DateTime.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture) & "'"

            ExecuteStmt(SQLCmd)

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteManyRecords") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_DeleteManyRecords")
                    LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteManyRecords") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DeleteManyRecords", True)
                End If
            End SyncLock
        End Try

        Return DBTableRecordCount - RowCount(DBTableComplete)

    End Function

    ''' <summary>
    ''' Reuses the prepared insert when GetPrepareStmt yields the same text as last time, rebinding
    ''' each parameter by matching its name to a Record column's Name. It prepares again when any
    ''' value is Nothing or "null", because Prepare leaves such parameters out. It also prepares
    ''' again when a converted value's runtime type differs from the bound one. Returns True when
    ''' the affected-row count is nonzero.
    ''' </summary>
    Public Overrides Function InsertRecord(Record As List(Of TableColumn)) As Boolean

        Try
            Dim SqlCmdStr = GetPrepareStmt(Record, DBTableComplete, False, True)

            Dim prep = False

            ' On the first call after Connect the new command's text cannot match a generated
            ' statement, so preparation always happens then.
            If (DBSqlCmdInsert.CommandText.Equals(SqlCmdStr)) Then
                For Each param As NpgsqlParameter In DBSqlCmdInsert.Parameters
                    Dim col As TableColumn = Record.Find(Function(p) p.Name = param.ParameterName)
                    If col IsNot Nothing Then
                        If col.Value Is Nothing OrElse col.Value.Equals("null") Then
                            prep = True
                            Exit For
                        End If

                        Dim cVal As Object = ConvertStringToObject(col.Type, col.Value)

                        ' A prepared statement fixes its parameter types, so an Int32 bound
                        ' earlier followed by a Double now forces a new Prepare instead of a
                        ' rebind.
                        If param.Value IsNot Nothing AndAlso cVal IsNot Nothing AndAlso param.Value.GetType IsNot cVal.GetType Then
                            prep = True
                            Exit For
                        Else
                            param.Value = cVal
                        End If
                    End If
                Next
            Else
                prep = True
            End If

            If prep Then Prepare(DBSqlCmdInsert, Record, SqlCmdStr)

            Dim ia = DBSqlCmdInsert.ExecuteNonQuery()

            ' A count below 1 passes on Last_Execute_Error, which ExecuteStmt set and which may
            ' describe an earlier statement.
            If ia < 1 Then
                Last_InsertRecord_Error = Last_Execute_Error
            End If

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertRecord") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_InsertRecord")
                    LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

            Return ia <> 0
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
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
    ''' ByRef lets this replace the caller's field with a new command on the current connection.
    ''' Columns whose value is Nothing or the text "null" get no parameter at all. The server-side
    ''' Prepare then fixes the parameter types for later rebinding.
    ''' </summary>
    Private Sub Prepare(ByRef npgsqlCommand As NpgsqlCommand, record As List(Of TableColumn), stmt As String)
        npgsqlCommand = New NpgsqlCommand(stmt, DBConnection)
        npgsqlCommand.CommandTimeout = Timeout

        For Each theRecord As TableColumn In record
            If theRecord.Value IsNot Nothing AndAlso Not theRecord.Value.Equals("null") Then
                Dim para As NpgsqlParameter = npgsqlCommand.CreateParameter()
                para.ParameterName = theRecord.Name
                para.Value = ConvertStringToObject(theRecord.Type, theRecord.Value)
                npgsqlCommand.Parameters.Add(para)
            End If
        Next

        npgsqlCommand.Prepare()
    End Sub

    ''' <summary>
    ''' Writes each inner list into the shared Columns objects by position and inserts them through
    ''' InsertRecord. After the call, Columns therefore hold the last row's values. It stops at the
    ''' first failed row, and earlier rows stay inserted. A row longer than Columns throws, is
    ''' caught, and returns False. A shorter row leaves the remaining columns with the previous
    ''' row's values.
    ''' </summary>
    Public Overrides Function InsertManyRecords(Columns As List(Of TableColumn), Values As List(Of List(Of Object))) As Boolean
        Dim ValueCount As Integer

        Try
            For ValueRows = 0 To Values.Count - 1
                For ValueCount = 0 To Values(ValueRows).Count - 1
                    Columns(ValueCount).Value = Values(ValueRows)(ValueCount)
                Next

                If Not InsertRecord(Columns) Then
                    Last_InsertManyRecords_Error = Last_InsertRecord_Error
                    Return False
                End If
            Next

            Return True

        Catch ex As Exception
            Last_InsertManyRecords_Error = ex.Message
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Reads the index definition from pg_indexes and returns the text between its first "(" and
    ''' first ")", without spaces, lowercased and split on commas. "CREATE INDEX idx ON s.t USING
    ''' btree (a, B)" gives a and b. Schema and table both come from DBTable.TableName. Without a
    ''' dot, both are the whole name and quotes are kept. Only the first matching row is used.
    ''' </summary>
    Public Overrides Function ColumnsInIndex(IndexName As String) As List(Of String)
        Dim Result As New List(Of String)

        Try
            Dim myTableName As String = DBTable.TableName

            If myTableName.Contains(".") Then
                myTableName = myTableName.Split(".")(1).Replace("""", "")
            End If

            Dim myIndexName As String = IndexName
            If myIndexName.Contains(".") Then
                myIndexName = myIndexName.Split(".")(1).Replace("""", "")
            End If

            Dim mySchemaName As String = DBTable.TableName
            If mySchemaName.Contains(".") Then
                mySchemaName = mySchemaName.Split(".")(0).Replace("""", "")
            End If

            DBSqlCmd = New NpgsqlCommand("select indexdef from pg_indexes where tablename = @tablename And indexname = @indexname And schemaname = @schemaname", DBConnection)
            DBSqlCmd.Parameters.AddWithValue("tablename", myTableName)
            DBSqlCmd.Parameters.AddWithValue("indexname", myIndexName)
            DBSqlCmd.Parameters.AddWithValue("schemaname", mySchemaName)
            DBDataSet = New DataSet
            DBDataAdapter = New NpgsqlDataAdapter(DBSqlCmd)
            DBDataAdapter.Fill(DBDataSet)

            If DBDataSet.Tables.Count.Equals(0) = True Or DBDataSet.Tables("Table").Rows.Count.Equals(0) = True Then Return Result

            For Each row As DataRow In DBDataSet.Tables("Table").Rows
                Dim strValues As String = row.Item("indexdef").ToString

                Dim startindex As Integer = strValues.IndexOf("(")
                Dim endindex As Integer = strValues.IndexOf(")")

                strValues = strValues.Substring(startindex + 1, (endindex - startindex) - 1)

                strValues = strValues.Replace(" ", "")

                Result.AddRange(strValues.Trim.ToLower.Split(",")) 'these are the keys of the index
                Exit For
            Next

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ColumnsInIndex")
                    LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ColumnsInIndex", True)
                End If
            End SyncLock
        End Try

        Return Result

    End Function

    Public Overrides Function PrimaryKeyColumns() As List(Of String)
        ' Declare and initialize a return object for the keys
        Dim STmp = ExecuteReader("SELECT a.attname::text AS attname FROM pg_index i JOIN pg_attribute a ON a.attrelid = i.indrelid AND a.attnum = ANY(i.indkey) WHERE i.indisprimary AND i.indrelid = '" & DBTableComplete.Replace("'", "''") & "'::regclass", New List(Of TableColumn) From {New TableColumn("attname", "attname", ClassFENREVELProperties.DataTypeDBTypes.StringData, False, Nothing)})
        Dim Keys As New List(Of String)

        If STmp Is Nothing Then Return Keys
        For Each m In STmp
            If m.ContainsKey("attname") AndAlso m("attname") IsNot Nothing Then
                Keys.Add(CStr(m("attname")).Trim.ToLower)
            End If
        Next

        Return Keys
    End Function

    ''' <summary>
    ''' Uses one of two sources. After GetTable has loaded columns, it maps their .NET type names
    ''' such as Int32 or DateTime. Otherwise it queries information_schema.columns for the schema
    ''' and table in DBTable.TableName. Either way, Name is lowercased while RawName keeps the
    ''' original case.
    ''' </summary>
    Public Overrides Function ColumnsInTable() As List(Of TableColumn)
        Dim Result As New List(Of TableColumn)

        Try
            If String.IsNullOrEmpty(DBTable.TableName) = True Then
                Return Result
            End If

            If DBTable.Columns.Count.Equals(0) = True Then

                Dim cols As New List(Of TableColumn)
                cols.Add(New TableColumn("column_name", "column_name", ClassFENREVELProperties.DataTypeDBTypes.StringData, False, Nothing))
                cols.Add(New TableColumn("data_type", "data_type", ClassFENREVELProperties.DataTypeDBTypes.StringData, False, Nothing))

                Dim myTableName As String = DBTable.TableName
                If myTableName.Contains(".") Then
                    myTableName = myTableName.Split(".")(1).Replace("""", "")
                End If

                Dim mySchemaName As String = DBTable.TableName
                If mySchemaName.Contains(".") Then
                    mySchemaName = mySchemaName.Split(".")(0).Replace("""", "")
                End If

                Dim DBList As List(Of Dictionary(Of String, Object)) = ExecuteReader("Select column_name, data_type From information_schema.columns Where table_schema = '" + mySchemaName.Replace("'", "''") + "' And table_name = '" + myTableName.Replace("'", "''") + "'", cols)

                ' Each dictionary holds column_name before data_type, following the order of cols.
                ' The column is added when the data_type entry is reached, so that order must stay
                ' the same.
                For Each liTAG As Dictionary(Of String, Object) In DBList
                    Dim col As New TableColumn()

                    For Each dic As KeyValuePair(Of String, Object) In liTAG
                        If dic.Key.Equals("column_name") = True Then
                            col.Name = CStr(dic.Value).Trim.ToLower 'Name must be lower case to support all case inputs
                            col.RawName = CStr(dic.Value).Trim

                        Else
                            ' Every timestamp variant, with or without time zone, maps to
                            ' DateTime. Other server type names such as integer, text or double
                            ' precision match no case below and get the enum's default value;
                            ' boolean is the one server name that matches a case directly.
                            If dic.Value.ToString.StartsWith("timestamp") Then
                                col.Type = GetDBFieldDataTypeFromString("datetime")
                            Else
                                col.Type = GetDBFieldDataTypeFromString(CStr(dic.Value))
                            End If

                            Result.Add(col)
                        End If
                    Next
                Next


            Else
                For Each dc As DataColumn In DBTable.Columns
                    Dim col As New TableColumn()
                    col.Name = dc.ColumnName.Trim.ToLower 'Name must be lower case to support all case inputs
                    col.RawName = dc.ColumnName.Trim
                    ' Here the .NET type names produced by the adapter, such as Int32, Double,
                    ' String, Boolean and DateTime, are mapped.
                    col.Type = GetDBFieldDataTypeFromString(dc.DataType.Name)
                    Result.Add(col)
                Next
            End If

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ColumnsInTable")
                    LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ColumnsInTable", True)
                End If
            End SyncLock
        End Try

        Return Result

    End Function

    Public Overrides Function RowCount(TableName As String) As Integer
        ' There is no Try, so errors reach the caller. count(*) is a 64-bit value, and CInt throws
        ' OverflowException above 2147483647 rows.
        DBSqlCmd = New NpgsqlCommand("Select count(*) From " & TableName, DBConnection)
        Return CInt(DBSqlCmd.ExecuteScalar)
    End Function

    Public Overrides Function IsColumnInTable(TableName As Object, ColumnName As String) As Boolean

        Try
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_IsColumnInTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_IsColumnInTable")
                    LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_IsColumnInTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_IsColumnInTable", True)
                End If
            End SyncLock
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Builds the type map only while DBtypeProvider is Nothing, so WithTimeZone as it stands at
    ''' that first call decides the timestamp type. Several types share a server name: NChar,
    ''' NVarchar, Varchar and StringData all map to text, and ShortInteger and SByteInteger both map
    ''' to smallint.
    ''' </summary>
    Public Overrides Function GetDotNetToDBField() As IDictionary(Of ClassFENREVELProperties.DataTypeDBTypes, String)

        If DBtypeProvider Is Nothing Then
            DBtypeProvider = New Dictionary(Of ClassFENREVELProperties.DataTypeDBTypes, String)

            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData) = "double precision"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.BooleanData) = "boolean"       ' false, true
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.IntegerData) = "integer"     '1, 2147483647, 65537
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.StringData) = "text"   ' "Hello World", "Test 123"
            If WithTimeZone Then
                DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.DateTimeData) = "timestamp with time zone"
            Else
                DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.DateTimeData) = "timestamp without time zone"
            End If
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.SingleFloatData) = "real"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.LongInteger) = "bigint"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.ShortInteger) = "smallint"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.SByteInteger) = "smallint"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.NChar) = "text"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.NVarchar) = "text"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.Varchar) = "text"
        End If

        Return DBtypeProvider
    End Function

    Public Overrides Function GetDBFieldType(DBFieldType As ClassFENREVELProperties.DataTypeDBTypes) As String

        ' A type missing from the map throws KeyNotFoundException.
        Return GetDotNetToDBField()(DBFieldType)

    End Function

    Public Overrides Function GetDBFieldName(DBFieldName As String) As ClassFENREVELProperties.DataTypeDBTypes
        ' A reverse lookup by exact, case-sensitive name. A shared name such as "text" returns
        ' whichever matching entry enumerates first, and an unknown name makes First throw
        ' InvalidOperationException.
        Return GetDotNetToDBField().First(Function(x) x.Value.Equals(DBFieldName)).Key
    End Function

    ''' <summary>
    ''' Matches names case-insensitively. The names are mostly .NET type names, plus datetime, to
    ''' which ColumnsInTable also maps every timestamp type. Any other name leaves DotNetType at the
    ''' enum's default value.
    ''' </summary>
    Private Function GetDBFieldDataTypeFromString(DBFieldType As String) As ClassFENREVELProperties.DataTypeDBTypes
        Dim DotNetType As ClassFENREVELProperties.DataTypeDBTypes

        Select Case DBFieldType.ToLower()
            Case "single"
                DotNetType = ClassFENREVELProperties.DataTypeDBTypes.SingleFloatData
            Case "double"
                DotNetType = ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData
            Case "int16"
                DotNetType = ClassFENREVELProperties.DataTypeDBTypes.ShortInteger
            Case "int32"
                DotNetType = ClassFENREVELProperties.DataTypeDBTypes.IntegerData
            Case "int64"
                DotNetType = ClassFENREVELProperties.DataTypeDBTypes.LongInteger
            Case "boolean"
                DotNetType = ClassFENREVELProperties.DataTypeDBTypes.BooleanData      ' false, true
            Case "string"   ' "Hello World", "Test 123"
                DotNetType = ClassFENREVELProperties.DataTypeDBTypes.StringData
            Case "datetime"
                DotNetType = ClassFENREVELProperties.DataTypeDBTypes.DateTimeData

            Case Else

        End Select


        Return DotNetType

    End Function

    ''' <summary>
    ''' Opens its own short-lived connection, and the Using variable hides the DBConnection field,
    ''' so the main connection is untouched. It returns True only when pg_database has a row whose
    ''' name equals dbname exactly. Any exception sets State to ErrorOpeningDB, adds the
    ''' DatabaseConnection1 key, sets m_ConnectionFailed and returns False.
    ''' </summary>
    Private Function CheckDBExists(connectionStr As String, connectionStrWithDB As String, dbname As String) As Boolean

        Using DBConnection = New NpgsqlConnection(connectionStr)
            Try
                ' Make a DB query so each connection can check to see if the DB list has the DBName populated
                Using command = New NpgsqlCommand("SELECT DATNAME FROM pg_catalog.pg_database WHERE DATNAME = @dbname", DBConnection)
                    command.Parameters.AddWithValue("dbname", dbname)
                    ' Set before Open, so a failure to reach the server still counts as a tried
                    ' connection for the guard in Connect.
                    m_ConnectionTried = True
                    If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, "CheckDBExists: Trying to open database " & dbname & " DBConnectionString: " & HidePassword(DBConnectionString))
                    DBConnection.Open()        ' This has to be open to get the DB names
                    ' ExecuteScalar returns Nothing when no row matches, which ends as False
                    ' below.
                    Dim dbList As Object = command.ExecuteScalar()
                    DBConnection.Close()

                    If dbList IsNot Nothing AndAlso dbList.ToString().Equals(dbname) Then
                        Return True
                    End If
                End Using
            Catch ex As Exception
                State = ConnectionStateTypes_45.ErrorOpeningDB
                If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, "Connect: Exception: " & ex.Message)
                LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & dbname & " CheckDBExists Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                SyncLock m_NoSQLSystemErrors
                    If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DatabaseConnection1") Then
                        m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DatabaseConnection1", True)
                    End If
                End SyncLock

                m_ConnectionFailed = True
            End Try
        End Using
        Return False
    End Function

End Class
