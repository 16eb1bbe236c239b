' Implements the database-connection base class over a single SQLite file using
' System.Data.SQLite. Connect must run first: it checks or creates the file's folder, opens one
' connection and binds the bulk-insert command to it. Every other method then builds its SQL
' against that connection, mostly against the DBTableComplete name rather than a table argument.
' DBSqlCmd, DBDataAdapter and DBDataSet are shared fields that nearly every query method
' overwrites, so calls must not interleave. Each operation records a failure as a
' GroupType_+_Name_+_Operation key in the shared m_NoSQLSystemErrors dictionary; on its next
' success it removes that key and logs one OK message, so a fault and its recovery are each
' reported once.
Imports System.Data.SQLite
Imports ZalreZo.ClassNoSQLDatabaseConnection_45

''' <summary>
''' Maps the base class's generic table operations to SQLite SQL, storing column types as the SQLite
''' type names held in GetDotNetToDBField.
''' </summary>
Public Class ClassSQLiteDatabaseConnection_45
    Inherits ClassNoSQLDatabaseConnection_45

    'SQLite Specific
    Private DBConnection As SQLiteConnection
    ''' <summary>
    ''' Replaced by each query that fills DBDataSet, so CloseConnection disposes only the last one
    ''' assigned.
    ''' </summary>
    Private DBDataAdapter As SQLiteDataAdapter

    ''' <summary>
    ''' Scratch command reassigned by almost every method, including RowCount and TableExists, so
    ''' its contents after a call belong to whichever query ran last.
    ''' </summary>
    Private DBSqlCmd As New SQLiteCommand
    ''' <summary>
    ''' Holds the last prepared INSERT; InsertRecord reuses it while the generated statement text
    ''' stays the same and replaces it otherwise.
    ''' </summary>
    Private DBSqlCmdInsert As New SQLiteCommand
    ''' <summary>
    ''' Bound to the open connection in Connect and handed to the base InsertManyRecords overload
    ''' for every bulk insert.
    ''' </summary>
    Private DBSqlCmdInsertMult As New SQLiteCommand

    ''' <summary>
    ''' Copies the settings, then runs a folder check whose failures are only logged, so opening is
    ''' still attempted. Any exception while opening sets State to ErrorOpeningDB and raises the
    ''' DatabaseConnection1 flag instead of propagating.
    ''' </summary>
    Public Overrides Sub Connect(ByVal dbConnProps As ClassDBConnectionProperties)
        Try
            'DB properties
            DBName = dbConnProps.Database
            BulkCopyTimeout = dbConnProps.BulkCopyTimeout
            Timeout = dbConnProps.Timeout
            NumberOfRetries = dbConnProps.NumberOfRetries
            ReconnectTime = dbConnProps.ReconnectTime
            DBDataNoZUnlessUTC = True

            Dim Directory As String = ""
            'Check directory path
            Try
                ' Worked example with the Windows separator: 'C:\data\x.db' has its last separator
                ' at index 7, so Directory becomes 'C:\data'. A bare file name gives -1 and a name
                ' beginning with the separator gives 0; both take the Else branch and are logged
                ' as having no valid directory.
                Dim i As Integer = DBName.LastIndexOf(System.IO.Path.DirectorySeparatorChar)
                If i > 0 Then
                    Directory = DBName.Remove(i)
                    If Not IO.Directory.Exists(Directory) Then
                        'Check to see if directory requires creation
                        If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, "Directory " & Directory & " does not exist")
                        ' Without CreateDB the missing folder is only logged, and the outcome is
                        ' left to the Open call below.
                        If dbConnProps.CreateDB Then IO.Directory.CreateDirectory(Directory)
                    Else
                        If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, "Directory " & Directory & " exists")
                    End If
                    ' Runs whenever a directory part was found, whether or not it existed or was
                    ' created, and clears a FilePathCheck flag left by an earlier failure.
                    SyncLock (m_NoSQLSystemErrors)
                        If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_FilePathCheck") Then
                            m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_FilePathCheck")
                            LogSystemError(0, False, GroupType, Name, "Directory", 1, "Directory " & Directory & " created.", False, False, "")
                        End If
                    End SyncLock
                Else
                    ' The flag is added only once, so repeated bad paths keep a single entry while
                    ' each attempt is still logged.
                    SyncLock (m_NoSQLSystemErrors)
                        If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_FilePathCheck") Then
                            m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_FilePathCheck", True)
                        End If
                    End SyncLock
                    LogSystemErrorWithStack(0, True, GroupType, Name, "Directory", 1, "Could not determine valid directory from " & DBName, False, False, "", New StackFrame(0, True))
                    If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, "Could not determine valid directory from " & DBName)
                End If
            Catch ex As Exception
                ' Errors from Exists or CreateDirectory, such as an invalid path or missing
                ' permission, land here; they are logged and Connect carries on to open the file.
                SyncLock (m_NoSQLSystemErrors)
                    If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_FilePathCheck") Then
                        m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_FilePathCheck", True)
                    End If
                End SyncLock
                LogSystemErrorWithStack(0, True, GroupType, Name, "Directory", 1, "Directory " & Directory & " does not exist and could not be created." &
                                        vbNewLine & "Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End Try

            ' DBName is used verbatim as the file path inside the connection string.
            DBConnectionString = "Data Source=" & DBName & ";Version=3;"

            'Reset DB Connection
            CloseConnection()

            'Reset the sql command objects
            DBSqlCmd = New SQLiteCommand
            ' These fresh commands have no connection. DBSqlCmdInsert keeps empty text, so the
            ' first InsertRecord builds and prepares a new statement.
            DBSqlCmdInsert = New SQLiteCommand
            DBSqlCmdInsertMult = New SQLiteCommand

            'Open the database connection
            DBConnection = New SQLiteConnection(DBConnectionString)
            ' With default settings, Open creates a missing file in an existing folder. If it
            ' throws, the State change below is skipped and control goes to the Catch.
            DBConnection.Open()
            Me.State = ConnectionStateTypes_45.Open

            ' Rebound after Open so the bulk-insert command carries the live connection; the
            ' unbound one created just above is replaced.
            DBSqlCmdInsertMult = New SQLiteCommand("", DBConnection)

            ' A successful open clears a DatabaseConnection1 flag set by a previous failed attempt
            ' and logs the recovery once.
            SyncLock (m_NoSQLSystemErrors)
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_DatabaseConnection1")
                    LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex As Exception
            Me.State = ConnectionStateTypes_45.ErrorOpeningDB
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock (m_NoSQLSystemErrors)
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DatabaseConnection1", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Each resource is released in its own Try so one failing Dispose does not stop the rest.
    ''' State ends as Closed even when every field was already Nothing.
    ''' </summary>
    Public Overrides Sub CloseConnection()
        Try
            If DBDataAdapter IsNot Nothing Then
                DBDataAdapter.Dispose()
            End If
        Catch ex As Exception
        End Try
        Try
            If DBSqlCmd IsNot Nothing Then
                DBSqlCmd.Dispose()
            End If
        Catch ex As Exception
        End Try
        Try
            If DBSqlCmdInsert IsNot Nothing Then
                DBSqlCmdInsert.Dispose()
            End If
        Catch ex As Exception
        End Try
        Try
            If DBSqlCmdInsertMult IsNot Nothing Then
                DBSqlCmdInsertMult.Dispose()
            End If
        Catch ex As Exception
        End Try
        ' Close, then Dispose, then a forced garbage collection. The fields still point at the
        ' disposed objects, so Connect must run again before any other call.
        Try
            If DBConnection IsNot Nothing Then
                DBConnection.Close()
                DBConnection.Dispose()
                GC.Collect()
            End If
        Catch ex As Exception
        End Try
        Me.State = ConnectionStateTypes_45.Closed
    End Sub

    ''' <summary>
    ''' Loads at most Limit rows of DBTableComplete into DBTable. TableName only names the DataTable
    ''' and drives the existence check, so DBTableComplete must already refer to the same table.
    ''' </summary>
    Public Overrides Sub GetTable(ByVal TableName As String, Optional ByVal Limit As Integer = 1)
        Try
            'Set the name of the table
            DBTable = New DataTable
            ' DBTable is reset first. When the table does not exist, callers get an empty
            ' DataTable carrying the requested name, and DBTableRecordCount keeps its previous
            ' value.
            DBTable.TableName = TableName

            If TableExists(TableName.ToLower) Then
                DBDataSet = New DataSet
                ' With the default Limit of 1 a single row is read, which is still enough to give
                ' DBTable its full column layout.
                DBSqlCmd = New SQLiteCommand("select * from " & DBTableComplete & " limit " & Limit.ToString, DBConnection)
                DBDataAdapter = New SQLiteDataAdapter(DBSqlCmd)
                DBDataAdapter.Fill(DBDataSet)
                ' Fill names its first result table 'Table', so that name is looked up and then
                ' renamed to TableName.
                DBTable = DBDataSet.Tables("Table")
                DBTable.TableName = TableName
                ' This counts the rows fetched, capped at Limit, not the rows in the table.
                DBTableRecordCount = DBTable.Rows.Count
            End If
            SyncLock (m_NoSQLSystemErrors)
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_GetTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_GetTable")
                    LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message & vbNewLine & "TableName: " & TableName)
            LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message & vbNewLine & "TableName: " & TableName, False, False, "", New StackFrame(0, True))
            SyncLock (m_NoSQLSystemErrors)
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_GetTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_GetTable", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Converts DataRows into one dictionary per row, keyed by each column's Name as given, while
    ''' the DataRow lookup uses the lowercased name. For example, a column named 'Value' is read
    ''' from the row's 'value' field and stored under 'Value'.
    ''' </summary>
    Public Overrides Function GetTableData(ByVal TableData As Object, ByVal Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))
        Dim TableRecords As New List(Of Dictionary(Of String, Object))
        Dim TableRecord As Dictionary(Of String, Object) = Nothing
        Dim FieldValue As Object = Nothing
        ' TableData must be a DataRowCollection; the implicit conversion throws otherwise, and
        ' nothing in this method catches that.
        Dim Rows As DataRowCollection = TableData
        For Each Row As DataRow In Rows
            TableRecord = New Dictionary(Of String, Object)
            For Each Column In Columns
                Try
                    FieldValue = Nothing
                    ' FieldValue is reset on each pass, so a DBNull, a missing column or a failed
                    ' conversion all store Nothing for that key rather than the previous column's
                    ' value.
                    If Row(Column.Name.ToLower) IsNot DBNull.Value Then
                        ' DateTime columns are stored as text, so Convert.ToDateTime parses them
                        ' back using the current culture.
                        If Column.Type.Equals(ClassOASProperties.DataTypeDBTypes.DateTimeData) Then
                            FieldValue = Convert.ToDateTime(Row(Column.Name.ToLower))
                        Else
                            FieldValue = Row(Column.Name.ToLower)
                        End If
                    End If
                Catch ex As Exception
                    If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
                End Try
                ' Add sits outside the Try, so two columns with the same Name make Add throw out
                ' of the whole method.
                TableRecord.Add(Column.Name, FieldValue)
            Next
            TableRecords.Add(TableRecord)
        Next
        Return TableRecords
    End Function

    ''' <summary>
    ''' Creates DBTableComplete; TableName appears only in the log text. At least one column is
    ''' expected, because the trailing ', ' is cut off by length.
    ''' </summary>
    Public Overrides Sub CreateTable(ByVal TableName As String, ByVal Columns As List(Of TableColumn))
        Try
            Dim Stmt As String

            ' Builds each column as 'name type', then a PRIMARY KEY clause over the Indexed
            ' columns in list order. For id (integer, indexed) and val (real) on table t it yields
            ' 'CREATE TABLE t(id integer, val real, PRIMARY KEY (id))'.
            Stmt = "CREATE TABLE " & DBTableComplete & "("
            For Each Column In Columns
                Stmt = Stmt & Column.Name & " " & GetDBFieldType(Column.Type) & ", "
            Next
            Stmt = Stmt.Substring(0, Stmt.Length - 2)
            ' ColumnsInTable searches for the ', PRIMARY KEY' text written here to find where the
            ' column list ends, so the two must stay in step.
            If Columns.Any(Function(x) x.Indexed) Then 'If there is a primary key
                Stmt = Stmt & ", PRIMARY KEY ("
                For Each Column In Columns
                    If Column.Indexed Then
                        Stmt = Stmt & Column.Name & ", "
                    End If
                Next
                Stmt = Stmt.Substring(0, Stmt.Length - 2) & ")"
            End If
            Stmt = Stmt & ")"

            ' ExecuteStmt logs and flags its own failures under ExecuteStatement and returns
            ' False. The result is not checked here, so this method's Catch sees only errors
            ' raised while building the statement.
            ExecuteStmt(Stmt)
            SyncLock (m_NoSQLSystemErrors)
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_CreateTable")
                    LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message & vbNewLine & "TableName: " & TableName)
            LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message & vbNewLine & "TableName: " & TableName, False, False, "", New StackFrame(0, True))
            SyncLock (m_NoSQLSystemErrors)
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_CreateTable", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Lists every table in sqlite_master and compares names case-insensitively, so lowercasing by
    ''' the caller changes nothing. There is no Try: a closed connection throws to the caller, and
    ''' the shared DBSqlCmd, DBDataAdapter and DBDataSet are overwritten.
    ''' </summary>
    Public Overrides Function TableExists(ByVal TableName As String) As Boolean
        'Put the table data into a dataset
        DBDataSet = New DataSet
        DBSqlCmd = New SQLiteCommand("SELECT name FROM sqlite_master WHERE type='table'", DBConnection)
        DBDataAdapter = New SQLite.SQLiteDataAdapter(DBSqlCmd)
        DBDataAdapter.Fill(DBDataSet)
        For Each Row As DataRow In DBDataSet.Tables("Table").Rows
            If Row(0).ToString.ToLower.Equals(TableName.ToLower) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Issues one ALTER TABLE per column in list order. Each goes through ExecuteStmt, which does
    ''' not throw, so a rejected column is logged there and the loop moves on to the next.
    ''' </summary>
    Public Overrides Sub AddColumns(ByVal Columns As List(Of TableColumn))
        Try
            Dim Stmt As String
            For Each Column In Columns
                Stmt = "ALTER TABLE " & DBTableComplete
                Stmt = Stmt & " ADD COLUMN " & Column.Name & " " & GetDBFieldType(Column.Type)
                ExecuteStmt(Stmt)
            Next
            SyncLock (m_NoSQLSystemErrors)
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_AddColumns") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_AddColumns")
                    LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock (m_NoSQLSystemErrors)
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_AddColumns") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_AddColumns", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Runs a statement that returns no rows on the open connection. It returns True on success; on
    ''' any error it logs the statement text, raises the ExecuteStatement flag and returns False
    ''' instead of throwing, which lets callers continue past a failed statement.
    ''' </summary>
    Public Overrides Function ExecuteStmt(ByVal SQLCmd As String) As Boolean
        Try
            DBSqlCmd = New SQLiteCommand(SQLCmd, DBConnection)
            DBSqlCmd.ExecuteNonQuery()
            SyncLock (m_NoSQLSystemErrors)
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteStatement") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ExecuteStatement")
                    LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
            Return True
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message & vbNewLine & "Statement: " & SQLCmd)
            LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message & vbNewLine & "Statement: " & SQLCmd, False, False, "", New StackFrame(0, True))
            SyncLock (m_NoSQLSystemErrors)
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteStatement") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ExecuteStatement", True)
                End If
            End SyncLock
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills DBDataSet from any query, then converts its rows with GetTableData using the given
    ''' Columns. Returns Nothing rather than an empty list when anything fails.
    ''' </summary>
    Public Overrides Function ExecuteReader(ByVal SQLCmd As String, ByVal Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))
        Try
            DBDataSet = New DataSet
            DBSqlCmd = New SQLite.SQLiteCommand(SQLCmd, DBConnection)
            DBDataAdapter = New SQLite.SQLiteDataAdapter(DBSqlCmd)
            DBDataAdapter.Fill(DBDataSet)
            ' This is the full row count of DBTableComplete, not the number of rows the query
            ' returned. RowCount replaces DBSqlCmd but leaves DBDataSet alone, so the query result
            ' is still there for the return line.
            DBTableRecordCount = RowCount(DBTableComplete)
            SyncLock (m_NoSQLSystemErrors)
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteReader") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ExecuteReader")
                    LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
            Return GetTableData(DBDataSet.Tables("Table").Rows, Columns)
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message & vbNewLine &
                        "Statement: " & SQLCmd)
            LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message & vbNewLine &
                        "Statement: " & SQLCmd, False, False, "", New StackFrame(0, True))

            SyncLock (m_NoSQLSystemErrors)
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteReader") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ExecuteReader", True)
                End If
            End SyncLock
            Return Nothing
        End Try
    End Function

    Public Overrides Function ExecuteStoredProc(ByVal Record As List(Of TableColumn)) As Boolean
        'not supported
    End Function

    ''' <summary>
    ''' IF EXISTS makes dropping an index that is not there succeed without error.
    ''' </summary>
    Public Overrides Sub DropIndex(ByVal IndexName As String)
        'DROP INDEX index_name;
        Try
            ExecuteStmt("DROP INDEX IF EXISTS " & IndexName)
            SyncLock (m_NoSQLSystemErrors)
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DropIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_DropIndex")
                    LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock (m_NoSQLSystemErrors)
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DropIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DropIndex", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Keys may arrive as a brace-wrapped key spec; braces and ':1' are stripped to leave a column
    ''' list. For example, '{a:1, b:1}' becomes 'a, b', giving 'CREATE INDEX IF NOT EXISTS ix ON
    ''' t(a, b)'. Only ':1' is removed, so any other value after a colon stays in the text.
    ''' </summary>
    Public Overrides Sub CreateIndex(ByVal IndexName As String, ByVal Unique As Boolean, ByVal Keys As String)
        'CREATE INDEX index_name ON table_name (column1, column2, column_n);

        Try
            Keys = Keys.Replace("{", "").Replace("}", "").Replace(":1", "")
            ' IF NOT EXISTS makes a repeat call with the same IndexName do nothing, even if Keys
            ' changed.
            ExecuteStmt("CREATE INDEX IF NOT EXISTS " & IndexName & " ON " & DBTableComplete & "(" & Keys & ")")
            SyncLock (m_NoSQLSystemErrors)
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_CreateIndex")
                    LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message & vbNewLine & "IndexName: " & IndexName & vbNewLine & "Keys: " & Keys)
            LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message & vbNewLine & "IndexName: " & IndexName & vbNewLine & "Keys: " & Keys, False, False, "", New StackFrame(0, True))
            SyncLock (m_NoSQLSystemErrors)
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_CreateIndex", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' ParseTableName supplies the table and Limit. The subquery is matched with "IN", so
    ''' every row it returns is used. At most the Limit oldest rows by DateAndTime are deleted,
    ''' and a Limit of 0 yields no rows and deletes nothing.
    ''' </summary>
    Public Overrides Function DeleteRecord(ByVal Query As String) As Integer
        Dim TableName As String = Nothing
        Try
            Dim Limit As Integer = 0
            ' TableName and Limit are expected to be filled by ParseTableName through its
            ' arguments. Query is then overwritten with the DELETE text, so from that point the
            ' Catch logs the built statement rather than the input.
            ParseTableName(Query, TableName, Limit)
            'Does not support differential time
            Query = "Delete From " & TableName & " WHERE rowid IN (SELECT rowid FROM " & TableName & " ORDER BY DateAndTime LIMIT " & Limit.ToString & ")"
            ' Counted against the parsed TableName before deleting, while the return line counts
            ' DBTableComplete afterwards. When both name the same table, 500 rows before and 400
            ' after returns 100.
            DBTableRecordCount = RowCount(TableName)
            ' Failures inside ExecuteStmt do not reach this Catch. With nothing deleted, the
            ' return works out to 0 when both counts name the same table.
            ExecuteStmt(Query)
            SyncLock (m_NoSQLSystemErrors)
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteRecord") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_DeleteRecord")
                    LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message & vbNewLine & "Query: " & Query)
            LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message & vbNewLine & "Query: " & Query, False, False, "", New StackFrame(0, True))
            SyncLock (m_NoSQLSystemErrors)
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteRecord") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DeleteRecord", True)
                End If
            End SyncLock
        End Try
        ' Outside the Try, so a RowCount failure here propagates to the caller.
        Return DBTableRecordCount - RowCount(DBTableComplete)
    End Function

    ''' <summary>
    ''' Deletes every row of DBTableComplete where Field compares true against the date, and returns
    ''' how many rows disappeared, computed from counts taken before and after.
    ''' </summary>
    Public Overrides Function DeleteManyRecords(ByVal Field As String, ByVal [DateTime] As DateTime) As Integer
        Try
            DBTableRecordCount = RowCount(DBTableComplete)
            ' Dates are stored as yyyy-MM-dd text, so the comparison is a text comparison and the
            ' date is written in the same form whatever the culture.
            Dim Cmd As String = "Delete From " & DBTableComplete & " WHERE " & Field & "'" & [DateTime].ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture) & "'"
            ' Field is joined directly to the opening quote, so it must carry the column and the
            ' operator. For example, 'DateAndTime<' gives WHERE DateAndTime<'...' with the date in
            ' the format above.
            ExecuteStmt(Cmd)
            SyncLock (m_NoSQLSystemErrors)
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteManyRecords") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_DeleteManyRecords")
                    LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message & vbNewLine & "Field: " & Field)
            LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock (m_NoSQLSystemErrors)
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteManyRecords") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DeleteManyRecords", True)
                End If
            End SyncLock
        End Try
        ' Outside the Try, as in DeleteRecord, so a failing count here reaches the caller.
        Return DBTableRecordCount - RowCount(DBTableComplete)
    End Function

    ''' <summary>
    ''' Builds a parameterized INSERT for the columns whose Value is non-empty, caches the prepared
    ''' command, and re-runs it with new values while the column set stays the same.
    ''' </summary>
    Public Overrides Function InsertRecord(ByVal Record As List(Of TableColumn)) As Boolean
        Dim InsertStatement As String = ""
        Dim InsertValues As String = ""
        Try
            ' Worked example: with a='1', b='' and c='x' the two strings join to 'INSERT INTO t
            ' (a, c ) VALUES (@a, @c)'. b is left out, so SQLite stores its default for that
            ' column.
            InsertStatement = "INSERT INTO " & DBTableComplete & " ("
            InsertValues = " ) VALUES ("
            For Each Column In Record
                If Not String.IsNullOrEmpty(Column.Value) Then
                    InsertValues = InsertValues & "@" & Column.Name & ", "
                    InsertStatement = InsertStatement & Column.Name & ", "
                End If
            Next
            ' Both strings end in ', ' after the loop, hence the two-character trim. At least one
            ' non-empty Value is needed; with none, the trim cuts into the fixed text and the
            ' statement fails into the Catch.
            InsertStatement = InsertStatement.Substring(0, InsertStatement.Length - 2)
            InsertValues = InsertValues.Substring(0, InsertValues.Length - 2) & ")"
            ' Normalizes a Nothing CommandText to an empty string so the Equals call below cannot
            ' hit a null reference.
            If String.IsNullOrEmpty(DBSqlCmdInsert.CommandText) Then
                DBSqlCmdInsert.CommandText = ""
            End If

            ' The statement text encodes exactly which columns are present. Matching text means
            ' the cached parameters fit this Record and only their values need updating.
            If Not DBSqlCmdInsert.CommandText.Equals(InsertStatement & InsertValues) Then
                DBSqlCmdInsert = New SQLiteCommand(InsertStatement & InsertValues, DBConnection)
                For Each Column In Record
                    If Not String.IsNullOrEmpty(Column.Value) Then
                        ' Parameters are created in the same order as the placeholders, each named
                        ' after its column.
                        Dim Param As SQLiteParameter = DBSqlCmdInsert.CreateParameter()
                        Param.ParameterName = Column.Name
                        Param.Value = Column.Value
                        DBSqlCmdInsert.Parameters.Add(Param)
                    End If
                Next
                ' Prepare compiles the statement against the connection once, so later calls with
                ' the same text just rebind values.
                DBSqlCmdInsert.Prepare()
            Else
                ' Each non-empty column's value is copied into the parameter of the same name; the
                ' inner scan stops at the first match.
                For Each Column In Record
                    If Not String.IsNullOrEmpty(Column.Value) Then
                        For Each Param As SQLiteParameter In DBSqlCmdInsert.Parameters
                            If Param.ParameterName.Equals(Column.Name) Then
                                Param.Value = Column.Value
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If

            Dim RecordsUpdated As Integer = DBSqlCmdInsert.ExecuteNonQuery

            ' Any count other than 1 copies Last_Execute_Error into Last_InsertRecord_Error, but
            ' the method still returns normally.
            If Not RecordsUpdated.Equals(1) Then
                Last_InsertRecord_Error = Last_Execute_Error
            End If

            SyncLock (m_NoSQLSystemErrors)
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertRecord") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_InsertRecord")
                    LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
            ' The Integer count converts to the Boolean result, so 0 becomes False and any nonzero
            ' count becomes True.
            Return RecordsUpdated
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message & vbNewLine & "Statement: " & InsertStatement & InsertValues)
            LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message & vbNewLine & "Statement: " & InsertStatement & InsertValues, False, False, "", New StackFrame(0, True))
            SyncLock (m_NoSQLSystemErrors)
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertRecord") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_InsertRecord", True)
                End If
            End SyncLock
            ' Set after logging so callers can read the exception text after a False return.
            Last_InsertRecord_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the base overload with the connection-bound command from Connect, so Connect
    ''' must have run first.
    ''' </summary>
    Public Overrides Function InsertManyRecords(ByVal Columns As List(Of TableColumn), ByVal Values As List(Of List(Of Object))) As Boolean
        Return InsertManyRecords(DBSqlCmdInsertMult, Columns, Values)
    End Function

    ''' <summary>
    ''' Reads the stored CREATE INDEX text for IndexName from sqlite_master and returns the names
    ''' between the first pair of parentheses, trimmed and lowercased.
    ''' </summary>
    Public Overrides Function ColumnsInIndex(ByVal IndexName As String) As List(Of String)
        Dim Columns As New List(Of String)
        Try
            DBSqlCmd = New SQLiteCommand("SELECT sql FROM sqlite_master WHERE name = @name", DBConnection)
            DBSqlCmd.Parameters.AddWithValue("@name", IndexName)
            DBDataSet = New DataSet
            DBDataAdapter = New SQLite.SQLiteDataAdapter(DBSqlCmd)
            DBDataAdapter.Fill(DBDataSet)
            Dim Row As DataRow
            Dim Str As String
            Dim Tables As Integer = DBDataSet.Tables.Count
            If Tables.Equals(0) Then
                Return Columns
            End If
            ' An unknown index leaves the result table without rows; Rows(0) then throws and the
            ' empty list is returned without logging.
            Try
                Row = DBDataSet.Tables("Table").Rows(0)
            Catch ex As Exception
                Return Columns
            End Try
            ' For an index SQLite created on its own, sql is DBNull, and this assignment throws
            ' into the outer Catch.
            Str = Row("sql")
            ' Line feeds and tabs are removed and double quotes become spaces, so quoted names
            ' split and trim like plain ones.
            Str = Str.Replace(vbLf, "").Replace(vbTab, "").Replace(ChrW(34), " ")
            ' Worked example: 'CREATE INDEX ix ON t(a, b)' becomes 'a, b)', then 'a, b', which
            ' splits into 'a' and 'b'.
            Str = Str.Substring(Str.IndexOf("(") + 1)
            Str = Str.Substring(0, Str.IndexOf(")"))
            Dim SplitStr As String() = Str.Split(",", System.StringSplitOptions.None)
            Tables = 0
            Do While Tables < SplitStr.Length
                Dim ColStr As String = SplitStr(Tables)
                Columns.Add(ColStr.Trim.ToLower)
                Tables = Tables + 1
            Loop
            SyncLock (m_NoSQLSystemErrors)
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ColumnsInIndex")
                    LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message & vbNewLine & "IndexName: " & IndexName)
            LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message & vbNewLine & "IndexName: " & IndexName, False, False, "", New StackFrame(0, True))
            SyncLock (m_NoSQLSystemErrors)
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ColumnsInIndex", True)
                End If
            End SyncLock
        End Try
        Return Columns
    End Function

    Public Overrides Function PrimaryKeyColumns() As List(Of String)
        Dim Columns As New List(Of String)
        Dim DBDataSet As New DataSet
        Dim DBSqlCmd As New SQLiteCommand("PRAGMA table_info(" & DBTableComplete & ")", DBConnection)
        Dim DBDataAdapter As New SQLiteDataAdapter(DBSqlCmd)
        DBDataAdapter.Fill(DBDataSet)
        Dim Tables As Integer = DBDataSet.Tables.Count
        If Tables.Equals(0) Then
            Return Columns
        End If
        For Each Row As DataRow In DBDataSet.Tables(0).Rows
            If CInt(Row("pk")) > 0 Then
                Columns.Add(CStr(Row("name")).Trim.ToLower)
            End If
        Next
        Return Columns
    End Function

    ''' <summary>
    ''' Rebuilds the column list of the table named by DBTable.TableName by parsing its stored
    ''' CREATE TABLE text, so GetTable must have set DBTable first.
    ''' </summary>
    Public Overrides Function ColumnsInTable() As List(Of TableColumn)
        Dim Columns As New List(Of TableColumn)
        Try
            ' An empty name returns an empty list; a DBTable that is Nothing throws here and is
            ' logged by the Catch.
            If String.IsNullOrEmpty(DBTable.TableName) Then
                Return Columns
            End If
            DBSqlCmd = New SQLiteCommand("SELECT sql FROM sqlite_master WHERE name = @name", DBConnection)
            DBSqlCmd.Parameters.AddWithValue("@name", DBTable.TableName)
            DBDataSet = New DataSet
            DBDataAdapter = New SQLite.SQLiteDataAdapter(DBSqlCmd)
            DBDataAdapter.Fill(DBDataSet)
            Dim Str As String
            Dim Count As Integer = DBDataSet.Tables.Count
            If Count.Equals(0) Then
                Return Columns
            End If
            ' A missing table leaves Rows empty, and Rows(0) throws into the outer Catch, which
            ' logs it and returns an empty list.
            Str = DBDataSet.Tables("Table").Rows(0)("sql")
            Str = Str.Replace(vbLf, "").Replace(vbTab, "").Replace(ChrW(34), " ")
            Str = Str.Substring(Str.IndexOf("(") + 1)
            ' The ', PRIMARY KEY' marker written by CreateTable ends the column list; without it,
            ' the first ')' does. For 'CREATE TABLE t(id integer, val real, PRIMARY KEY (id))' the
            ' text left is 'id integer, val real'.
            If Str.IndexOf(", PRIMARY KEY") > 0 Then
                Str = Str.Substring(0, Str.IndexOf(", PRIMARY KEY"))
            Else
                Str = Str.Substring(0, Str.IndexOf(")"))
            End If
            Dim SplitStr As String() = Str.Split(",", StringSplitOptions.None)
            Count = 0
            Do While (Count < SplitStr.Length)
                Dim ColStr As String = SplitStr(Count)
                Dim Col As New TableColumn
                ' Each piece is split on single spaces: the first word is the name, lowercased,
                ' and the second is the type. More than one space between them gives an empty
                ' second word, which GetDBFieldName cannot match.
                Col.Name = ColStr.Trim.Split(" ", StringSplitOptions.None)(0).Trim.ToLower
                Col.RawName = Col.Name
                Dim Type As String = ColStr.Trim.Split(" ", StringSplitOptions.None)(1)
                ' Several types share 'text', 'integer' and 'real', so the reverse lookup returns
                ' the first matching entry in the map, not necessarily the type the column was
                ' created with. A type not in the map, or in another letter case, makes First
                ' throw, and the columns found so far are returned.
                Col.Type = GetDBFieldName(Type)
                Columns.Add(Col)
                Count = Count + 1
            Loop
            SyncLock (m_NoSQLSystemErrors)
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ColumnsInTable")
                    LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock (m_NoSQLSystemErrors)
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ColumnsInTable", True)
                End If
            End SyncLock
        End Try
        Return Columns
    End Function

    Public Overrides Function IsColumnInTable(ByVal TableName As Object, ByVal ColumnName As String) As Boolean
        Try
            SyncLock (m_NoSQLSystemErrors)
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_IsColumnInTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_IsColumnInTable")
                    LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogTransactionsAlarmLog OrElse (m_LogTransactionsDataLog AndAlso (m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Name)) Then LogCustomString(Name, System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock (m_NoSQLSystemErrors)
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_IsColumnInTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_IsColumnInTable", True)
                End If
            End SyncLock
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The table name is concatenated into the SQL as given. ExecuteScalar returns the count as a
    ''' 64-bit value that is narrowed to Integer on return, and the shared DBSqlCmd is replaced.
    ''' </summary>
    Public Overrides Function RowCount(ByVal TableName As String) As Integer
        DBSqlCmd = New SQLiteCommand("Select count(*) From " & TableName, DBConnection)
        Return DBSqlCmd.ExecuteScalar
    End Function

    ''' <summary>
    ''' Builds the type map on first use and returns the same dictionary afterwards. It is read in
    ''' both directions: GetDBFieldType for CREATE and ALTER statements, and GetDBFieldName when
    ''' table definitions are parsed back.
    ''' </summary>
    Public Overrides Function GetDotNetToDBField() As IDictionary(Of ClassOASProperties.DataTypeDBTypes, String)
        If DBtypeProvider Is Nothing Then
            DBtypeProvider = New Dictionary(Of ClassOASProperties.DataTypeDBTypes, String)
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.DoubleFloatData) = "real"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.BooleanData) = "numeric"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.IntegerData) = "integer"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.StringData) = "text"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.DateTimeData) = "text"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.SingleFloatData) = "real"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.LongInteger) = "integer"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.ShortInteger) = "integer"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.SByteInteger) = "integer"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.NVarchar) = "text"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.Varchar) = "text"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.NChar) = "text"
        End If
        Return DBtypeProvider
    End Function

    ''' <summary>
    ''' A type missing from the map makes the indexer throw KeyNotFoundException, which the calling
    ''' method's Catch logs.
    ''' </summary>
    Public Overrides Function GetDBFieldType(ByVal DBFieldType As ClassOASProperties.DataTypeDBTypes) As String
        Return GetDotNetToDBField()(DBFieldType)
    End Function

    Public Overrides Function GetDBFieldName(ByVal DBFieldName As String) As ClassOASProperties.DataTypeDBTypes
        Return GetDotNetToDBField.First(Function(x) x.Value.Equals(DBFieldName)).Key
    End Function

    ''' <summary>
    ''' Any exception during Open or ExecuteScalar, including ToString on a Nothing result, is
    ''' caught and reported as False. Both Using blocks dispose the command and connection on every
    ''' path.
    ''' </summary>
    Private Function CheckDBExists(ByVal connectionStr As String, ByVal dbname As String) As Boolean
        Using connection As SQLiteConnection = New SQLiteConnection(connectionStr)
            Using command As SQLiteCommand = New SQLiteCommand("SELECT DATNAME FROM pg_catalog.pg_database WHERE DATNAME = @dbname", connection)
                command.Parameters.AddWithValue("@dbname", dbname)
                Try
                    connection.Open()
                    Dim result As Object = command.ExecuteScalar()
                    connection.Close()

                    If result.ToString().Equals(dbname) Then
                        Return True
                    End If

                    Return False
                Catch
                    Return False
                End Try
            End Using
        End Using
    End Function

End Class
