' Implements the connection base class for Oracle. It opens one OracleConnection from a host, port
' and database, then runs schema, index, query, delete and insert work against it. The SQL is
' built from strings, with parameters bound where values go in. Connect must run first. Most later
' methods read DBTable, which GetTable fills and names, so GetTable comes before AddColumns, the
' insert, index and delete calls. The map from GetDotNetToDBField is used forward to write column
' types and in reverse to read them back. Most methods catch and log failures rather than throw.
' Error keys built from GroupType and Name are kept in m_NoSQLSystemErrors under a lock, so a
' later success logs a single "OK" line.
Imports System.Math
Imports System.Text.Json.Serialization

Public Class ClassOracleDatabaseConnection_45
    Inherits ClassNoSQLDatabaseConnection_45

    ''' <summary>
    ''' The one open connection that every query and statement in this class runs on; Connect
    ''' replaces it.
    ''' </summary>
    Private DBConnection As Oracle.ManagedDataAccess.Client.OracleConnection
    Private DBDataAdapter As Oracle.ManagedDataAccess.Client.OracleDataAdapter
    ''' <summary>
    ''' Scratch command that most methods replace with a new one on each call, so its contents can't
    ''' be relied on after calling another method such as ExecuteStmt.
    ''' </summary>
    Private DBSqlCmd As Oracle.ManagedDataAccess.Client.OracleCommand
    ''' <summary>
    ''' Kept across calls so InsertRecord can reuse the same command while the statement text stays
    ''' the same. It is created up front so its CommandText can be compared on the first call.
    ''' </summary>
    Private DBSqlCmdInsert As New Oracle.ManagedDataAccess.Client.OracleCommand
    ''' <summary>
    ''' Array-bound insert command reused by InsertManyRecords; its parameters are cleared and
    ''' rebuilt on every call.
    ''' </summary>
    Private DBSqlCmdInsertMult As New Oracle.ManagedDataAccess.Client.OracleCommand

    ''' <summary>
    ''' The EZConnect data source: Prefix, Server, ":" and Port, "/" and Database. Port 0 leaves
    ''' the port out, so the default listener port applies.
    ''' </summary>
    Friend Shared Function OracleDataSource(ByVal Prefix As String, ByVal Server As String, ByVal Port As Integer, ByVal Database As String) As String
        ' For example, Prefix "//", Server "db1", Port 1521 and Database "orcl" give
        ' "//db1:1521/orcl"; with Port 0 the result is "//db1/orcl".
        Return Prefix & Server & If(Port <> 0, ":" & Port.ToString, "") & "/" & Database
    End Function

    Public Overrides Sub Connect(ByVal dbConnProps As ClassDBConnectionProperties)

        Try

            ' Timeouts and retry settings are copied onto the instance before anything can fail,
            ' so they hold even if the open below throws.
            DBName = dbConnProps.Database

            BulkCopyTimeout = dbConnProps.BulkCopyTimeout
            Timeout = dbConnProps.Timeout
            NumberOfRetries = dbConnProps.NumberOfRetries
            ReconnectTime = dbConnProps.ReconnectTime

            ' A null user or password becomes an empty string. The data source gets the "//"
            ' prefix, giving an EZConnect descriptor built from Host, Port and Database.
            Dim OracleBuilder As New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder With {
                .UserID = If(dbConnProps.UserId, ""),
                .Password = If(dbConnProps.Password, ""),
                .DataSource = OracleDataSource("//", dbConnProps.Host, dbConnProps.Port, dbConnProps.Database)
            }
            DBConnectionString = OracleBuilder.ConnectionString

            'if the connection is already established, we close the connection
            If (DBConnection IsNot Nothing) Then
                ' Any error from closing the old connection is swallowed, so a broken earlier
                ' connection doesn't stop a new one from opening.
                Try
                    DBConnection.Close()
                Catch ex As Exception

                End Try
            End If

            DBConnection = New Oracle.ManagedDataAccess.Client.OracleConnection(DBConnectionString)
            DBConnection.Open()
            ' State becomes Open only after Open returns; any exception jumps to the catch, which
            ' sets ErrorOpeningDB instead.
            State = ClassEnumerations_45.ConnectionStateTypes_45.Open

        Catch ex As Exception
            State = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB

            ' The exception is written to the transaction log only when that log is on and its
            ' group filter is empty or names this connection family; the same check appears in
            ' every catch below.
            If OASLogs.m_LogTransactionsDataLog Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, "Connection - 001", 1, "ClassOracleDatabaseConnection: Connect: " & DBName & " Main Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                ' The key joins GroupType, Name and "DatabaseConnection1" with "_+_", so each
                ' connection records an open failure at most once in the dictionary.
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1", True)
                End If
            End SyncLock

        End Try

    End Sub

    Public Overrides Sub CloseConnection()

        Try
            If DBConnection IsNot Nothing Then
                ' Errors from closing are ignored, and State is set to Closed whether or not the
                ' close succeeded.
                DBConnection.Close()
            End If
        Catch ex As Exception

        End Try

        State = ClassEnumerations_45.ConnectionStateTypes_45.Closed

    End Sub

    Public Overrides Sub GetTable(ByVal TableName As String, Optional Limit As Integer = 1)

        Try
            ' TableExists compares without regard to case and may throw, which this catch absorbs;
            ' if the table is absent, DBTable and the record count keep their earlier values.
            If TableExists(TableName.ToLower) Then
                DBDataSet = New DataSet
                ' Reads from DBTableComplete, not from TableName, so that field must name the same
                ' table. With the default Limit of 1 the rownum filter fetches at most one row,
                ' enough to carry the column schema.
                DBSqlCmd = New Oracle.ManagedDataAccess.Client.OracleCommand("select * from " & DBTableComplete & " where rownum <= " & Limit.ToString, DBConnection)
                DBDataAdapter = New Oracle.ManagedDataAccess.Client.OracleDataAdapter(DBSqlCmd)
                DBDataAdapter.Fill(DBDataSet)
                ' The adapter puts the first result set into a table named "Table". Renaming it to
                ' TableName makes DBTable.TableName the name later statements use.
                DBTable = DBDataSet.Tables("Table")
                DBTable.TableName = TableName
                DBTableRecordCount = DBTable.Rows.Count()
            End If
        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

        End Try

    End Sub


    Public Overrides Function GetTableData(ByVal TableData As Object, ByVal Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))

        Dim AllRecords As New List(Of Dictionary(Of String, Object))
        Dim Record As Dictionary(Of String, Object) = Nothing
        ' TableData must be a DataRowCollection; the cast throws otherwise, and nothing here
        ' catches it.
        Dim DBRecords As DataRowCollection = CType(TableData, DataRowCollection)
        Dim Value As Object = Nothing

        For Each DBRecord As DataRow In DBRecords
            Record = New Dictionary(Of String, Object)
            For Each Col As TableColumn In Columns
                Try
                    Value = Nothing
                    ' Row fields are looked up by the lowercased column name. A missing field
                    ' throws inside the try, is logged, and leaves Value as Nothing, so the record
                    ' still gets that key.
                    If DBRecord(Col.Name.ToLower) IsNot DBNull.Value Then
                        If Col.Type.Equals(ClassOASProperties.DataTypeDBTypes.DateTimeData) Then
                            ' DateTime columns go through Convert.ToDateTime; database nulls
                            ' become Nothing for every type.
                            Value = Convert.ToDateTime(DBRecord(Col.Name.ToLower))
                        Else
                            Value = DBRecord(Col.Name.ToLower)
                        End If
                    End If
                Catch ex As Exception
                    If OASLogs.m_LogTransactionsDataLog Then
                        If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                    End If

                End Try
                ' Keys use Col.Name exactly as given. A name repeated in Columns makes Add throw
                ' outside the try, ending the method with an exception.
                Record.Add(Col.Name, Value)
            Next
            AllRecords.Add(Record)

        Next

        Return AllRecords

    End Function

    Public Overrides Sub CreateTable(ByVal TableName As String, ByVal Columns As List(Of TableColumn))

        Dim CreateStmt As String

        Try

            ' Only the table name goes through CleanDBFieldName; column names are written into the
            ' statement exactly as given.
            CreateStmt = "CREATE TABLE " & OASDataLog.CleanDBFieldName(TableName, True, DBProviderTypes.Oracle, True, False, ModuleCommon.CleanDBFieldTypes.Complete) & "("
            For Each Column As TableColumn In Columns
                ' For example, columns id (IntegerData, Indexed) and name (StringData) give
                ' "CREATE TABLE t(id number(10), name varchar(100), PRIMARY KEY (id))". Each
                ' Substring strips the trailing ", ", so Columns must not be empty.
                CreateStmt &= Column.Name & " " & GetDBFieldType(Column.Type) & ", "
            Next
            CreateStmt = CreateStmt.Substring(0, CreateStmt.Length - 2)
            ' Every indexed column joins one composite primary key, in the order the columns are
            ' listed.
            If Columns.Any(Function(n) n.Indexed = True) Then
                CreateStmt &= ", PRIMARY KEY ("
                For Each Column As TableColumn In Columns
                    If Column.Indexed Then
                        CreateStmt &= Column.Name & ", "
                    End If
                Next
                CreateStmt = CreateStmt.Substring(0, CreateStmt.Length - 2) & ")"
            End If
            CreateStmt &= ")"
            ExecuteStmt(CreateStmt)

            SyncLock m_NoSQLSystemErrors
                ' Clears an error recorded earlier under the "CreateTable" key and logs one "OK"
                ' line; nothing here adds that key.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "CreateTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "CreateTable")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock


        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

        End Try

    End Sub

    Public Overrides Function TableExists(ByVal TableName As String) As Boolean

        DBDataSet = New DataSet
        ' Fetches every table name the connected user owns and scans them in memory. Errors are
        ' not caught here, so callers such as GetTable must handle them.
        DBSqlCmd = New Oracle.ManagedDataAccess.Client.OracleCommand("SELECT table_name FROM user_tables", DBConnection)
        DBDataAdapter = New Oracle.ManagedDataAccess.Client.OracleDataAdapter(DBSqlCmd)
        DBDataAdapter.Fill(DBDataSet)
        For Each dr As DataRow In DBDataSet.Tables("Table").Rows
            ' Both sides are lowercased, so "MyTable" matches the stored name MYTABLE.
            If dr.Item(0).ToString.ToLower.Equals(TableName.ToLower) Then
                Return True
            End If
        Next

        Return False

    End Function

    Public Overrides Sub AddColumns(ByVal Columns As List(Of TableColumn))

        Dim AlterStmt As String

        Try
            ' Uses the table GetTable loaded. For example, two columns give "ALTER TABLE t ADD (a
            ' number(10), b float)". An empty list produces text the server rejects, and
            ' ExecuteStmt logs that error.
            AlterStmt = "ALTER TABLE " & DBTable.TableName & " ADD ("
            For Each Column As TableColumn In Columns
                AlterStmt &= Column.Name & " " & GetDBFieldType(Column.Type) & ", "
            Next
            AlterStmt = AlterStmt.Substring(0, AlterStmt.Length - 2) & ")"
            ExecuteStmt(AlterStmt)

        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

        End Try

    End Sub

    Public Overrides Function ExecuteStmt(ByVal SQLCmd As String) As Boolean

        Try
            ' Sets the session timestamp format before every statement so timestamp literals in
            ' SQLCmd are read as text such as "YYYY-MM-DD HH24:MI:SS", the layout ConvertDate
            ' produces.
            DBSqlCmd = New Oracle.ManagedDataAccess.Client.OracleCommand("alter session set nls_timestamp_format='YYYY-MM-DD HH24:MI:SS'", DBConnection)
            DBSqlCmd.ExecuteNonQuery()

            ' The same command object is reused with new text, so both statements run on
            ' DBConnection in order.
            DBSqlCmd.CommandText = SQLCmd
            DBSqlCmd.ExecuteNonQuery()

            Return True

        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

            ' Callers learn of failure only through this False; the exception itself is logged,
            ' not rethrown.
            Return False

        End Try

    End Function

    Public Overrides Function ExecuteReader(ByVal SQLCmd As String, ByVal Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))

        Try
            DBDataSet = New DataSet
            DBSqlCmd = New Oracle.ManagedDataAccess.Client.OracleCommand(SQLCmd, DBConnection)
            DBDataAdapter = New Oracle.ManagedDataAccess.Client.OracleDataAdapter(DBSqlCmd)
            DBDataAdapter.Fill(DBDataSet)
            ' DBTableRecordCount is set to the number of rows this query returned, replacing the
            ' count from the last GetTable.
            DBTableRecordCount = DBDataSet.Tables("Table").Rows.Count()

            ' Rows are mapped through GetTableData using the caller's Columns. If anything throws,
            ' the function ends without a Return and yields Nothing.
            Return GetTableData(DBDataSet.Tables("Table").Rows, Columns)

        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

        End Try

    End Function

    Public Overrides Function ExecuteStoredProc(ByVal Record As List(Of TableColumn)) As Boolean

        ' Returns False without running anything.
        Return False

    End Function

    Public Function DoesIndexExist(ByVal IndexName As String) As Boolean

        Try
            ' Both values are bound parameters rather than pasted into the text. The table name is
            ' passed as DBTable.TableName with its case unchanged.
            Dim Cmd As String = "Select count(*) From user_indexes Where table_name = :TableName and index_name = :IndexName"
            DBSqlCmd = New Oracle.ManagedDataAccess.Client.OracleCommand(Cmd, DBConnection)
            DBSqlCmd.Parameters.Add(New Oracle.ManagedDataAccess.Client.OracleParameter("TableName", DBTable.TableName))
            DBSqlCmd.Parameters.Add(New Oracle.ManagedDataAccess.Client.OracleParameter("IndexName", IndexName))
            ' ExecuteScalar returns the count; any positive count means the index exists. On an
            ' exception the function yields the default False.
            If Convert.ToInt32(DBSqlCmd.ExecuteScalar()) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

        End Try

    End Function

    Public Overrides Sub DropIndex(ByVal IndexName As String)

        Try
            ' The existence check makes the drop a no-op when the index is absent, so calling it
            ' twice does no harm.
            If DoesIndexExist(IndexName) Then
                ExecuteStmt("DROP INDEX " & IndexName)
            End If

        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

        End Try

    End Sub

    Public Overrides Sub CreateIndex(ByVal IndexName As String, ByVal Unique As Boolean, ByVal Keys As String)

        Try
            ' Returns early when an index with that name already exists, so repeated calls create
            ' it once.
            If DoesIndexExist(IndexName) Then Return

            'Create index on key
            ExecuteStmt("CREATE INDEX " & IndexName & " ON " & DBTable.TableName & "(" & Keys & ")")
        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

        End Try

    End Sub

    Public Overrides Function DeleteRecord(ByVal Query As String) As Integer

        Dim CountBefore As Integer = 0
        Dim CountAfter As Integer = 0

        Try
            ' The same count command runs before and after the delete, so the difference gives the
            ' number of rows removed.
            Dim CountCmd As New Oracle.ManagedDataAccess.Client.OracleCommand("SELECT COUNT(*) FROM " & DBTable.TableName, DBConnection)
            CountBefore = Convert.ToInt32(CountCmd.ExecuteScalar())
            ' Starting CountAfter at CountBefore makes the result 0 if anything fails after the
            ' first count.
            CountAfter = CountBefore
            ' Query is appended directly after the table name, so it must begin with a space, for
            ' example " WHERE ...". DBTable must already name a loaded table.
            ExecuteStmt("DELETE FROM " & DBTable.TableName & Query)
            CountAfter = Convert.ToInt32(CountCmd.ExecuteScalar())
            ' Reloads DBTable from the same table name so it stays loaded for later calls.
            GetTable(DBTable.TableName, 1)

        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

        End Try

        ' For example, 10 rows before and 7 after returns 3. If the very first count fails, both
        ' are 0 and 0 is returned.
        Return CountBefore - CountAfter

    End Function

    Public Overrides Function DeleteManyRecords(ByVal Field As String, ByVal DateTime As DateTime) As Integer

        ' Returns 0 without deleting anything.
        Return 0

    End Function

    Public Overrides Function InsertRecord(ByVal Record As List(Of TableColumn)) As Boolean

        Dim InsertCmd As String = ""
        Dim InsertCmdFields As String = ""
        Dim SavedTime As DateTime = DateTime.Now

        Try

            ' For columns a and b the two strings build up to "INSERT INTO t (a, b, " and " )
            ' VALUES (:a, :b, "; each loses its last two characters, giving "INSERT INTO t (a, b )
            ' VALUES (:a, :b)".
            InsertCmd = InsertCmd & "INSERT INTO " & DBTable.TableName & " ("
            InsertCmdFields = InsertCmdFields & " ) VALUES ("
            For Each Column As TableColumn In Record
                InsertCmdFields = InsertCmdFields & ":" & Column.Name & ", "
                InsertCmd = InsertCmd & Column.Name & ", "
            Next
            InsertCmd = InsertCmd.Substring(0, InsertCmd.Length - 2) & InsertCmdFields.Substring(0, InsertCmdFields.Length - 2) & ")"
            InsertCmdFields = ""
            ' A new command is made only when the statement text changes, so repeated inserts with
            ' the same columns reuse one command and its prepared state.
            If String.IsNullOrEmpty(DBSqlCmdInsert.CommandText) Or Not DBSqlCmdInsert.CommandText.Equals(InsertCmd) Then
                DBSqlCmdInsert = New Oracle.ManagedDataAccess.Client.OracleCommand(InsertCmd, DBConnection)
            End If
            ' Parameters are cleared and rebuilt each call, in the order of Record, with names
            ' that match the ":name" placeholders.
            DBSqlCmdInsert.Parameters.Clear()

            For Each col As TableColumn In Record
                Dim Param As Oracle.ManagedDataAccess.Client.OracleParameter = DBSqlCmdInsert.CreateParameter()
                Param.ParameterName = col.Name
                ' The provider type comes from GetDBType, which is passed the column type's name
                ' as text.
                Param.DbType = GetDBType(col.Type.ToString)
                Param.Value = col.Value
                DBSqlCmdInsert.Parameters.Add(Param)
            Next

            DBSqlCmdInsert.Prepare()

            ' Zero affected rows copies Last_Execute_Error into Last_InsertRecord_Error, yet the
            ' method still returns True; only an exception gives False.
            If DBSqlCmdInsert.ExecuteNonQuery() < 1 Then
                Last_InsertRecord_Error = Last_Execute_Error
            End If
            Return True

        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

            Last_InsertRecord_Error = ex.Message
            Return False

        End Try

    End Function

    Public Overrides Function InsertManyRecords(ByVal Columns As List(Of TableColumn), ByVal Values As System.Collections.Generic.List(Of System.Collections.Generic.List(Of Object))) As Boolean

        Dim cmdInsert As System.Text.StringBuilder
        Dim cmdColumns As List(Of String)
        Dim numOfColumns As Integer
        Dim dicValues As Dictionary(Of String, List(Of Object))
        Dim QueryString As String
        Dim ArrayBindCount As Integer

        Try

            cmdInsert = New System.Text.StringBuilder

            ' The names returned here must follow the order of Columns and equal each col.Name.
            ' Values are placed by position below and later looked up by col.Name.
            cmdColumns = ConvertTableColumnToString(Columns)

            'creating dictionary, associating list to each key based on the table columns values
            dicValues = New Dictionary(Of String, List(Of Object))
            ' One list of values per column. Each list becomes the array bound to that column's
            ' parameter.
            For Each col As String In cmdColumns
                dicValues.Add(col, New List(Of Object))
            Next

            QueryString = String.Join(",", cmdColumns)
            cmdInsert.Append("INSERT INTO " & DBTable.TableName & " (")
            cmdInsert.Append(QueryString)
            cmdInsert.Append(") VALUES (")
            ' Turns "a,b" into ":a,:b", so the statement becomes "INSERT INTO t (a,b) VALUES
            ' (:a,:b)" with one placeholder per column.
            cmdInsert.Append(":" & QueryString.Replace(",", ",:"))
            cmdInsert.Append(")")
            cmdInsert = cmdInsert.Replace(",)", ")")

            For Each Row As List(Of Object) In Values

                ' Empty rows are skipped, so they add no element to any column's array.
                If Not Row.Count.Equals(0) Then


                    numOfColumns = 0
                    ' Fields are matched to Columns by position, so a row with more fields than
                    ' Columns throws on the index.
                    For Each Param As Object In Row
                        ' Each field is converted to the type its column's parameter is declared
                        ' as below. SByte and short values widen to Int32, and single floats widen
                        ' to Double. A column type not listed here adds no value, so that column's
                        ' array comes out shorter.
                        Select Case Columns(numOfColumns).Type
                            Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                dicValues(cmdColumns(numOfColumns)).Add(Convert.ToDateTime(Param))
                            Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                dicValues(cmdColumns(numOfColumns)).Add(Convert.ToBoolean(Param))
                            Case ClassOASProperties.DataTypeDBTypes.StringData
                                dicValues(cmdColumns(numOfColumns)).Add(Convert.ToString(Param))
                            Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                dicValues(cmdColumns(numOfColumns)).Add(Convert.ToInt32(Param))
                            Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                dicValues(cmdColumns(numOfColumns)).Add(Convert.ToInt32(Param))
                            Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                dicValues(cmdColumns(numOfColumns)).Add(Convert.ToInt32(Param))
                            Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                dicValues(cmdColumns(numOfColumns)).Add(Convert.ToInt64(Param))
                            Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                dicValues(cmdColumns(numOfColumns)).Add(Convert.ToDouble(Param))
                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                dicValues(cmdColumns(numOfColumns)).Add(Convert.ToDouble(Param))
                        End Select
                        numOfColumns = numOfColumns + 1
                    Next

                End If
            Next

            ' The bind count ends up as the length of the last column's array, so every non-empty
            ' row must supply one value per column for the arrays to line up.
            ArrayBindCount = 0
            DBSqlCmdInsertMult.Parameters.Clear()

            For Each col As TableColumn In Columns

                Dim Param As New Oracle.ManagedDataAccess.Client.OracleParameter
                Param.ParameterName = col.Name

                Select Case col.Type
                    Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                        Param.DbType = DbType.DateTime
                    Case ClassOASProperties.DataTypeDBTypes.BooleanData
                        Param.DbType = DbType.Boolean
                    Case ClassOASProperties.DataTypeDBTypes.StringData
                        Param.DbType = DbType.String
                    Case ClassOASProperties.DataTypeDBTypes.IntegerData
                        Param.DbType = DbType.Int32
                    Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                        Param.DbType = DbType.Int32
                    Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                        Param.DbType = DbType.Int32
                    Case ClassOASProperties.DataTypeDBTypes.LongInteger
                        Param.DbType = DbType.Int64
                    Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                        Param.DbType = DbType.Double
                    Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                        Param.DbType = DbType.Double
                End Select

                ' Each parameter gets a whole array. For example, three rows of two fields give
                ' two arrays of three values, and one ExecuteNonQuery inserts three rows.
                Param.Value = dicValues(col.Name).ToArray
                ArrayBindCount = dicValues(col.Name).Count


                DBSqlCmdInsertMult.Parameters.Add(Param)


            Next

            DBSqlCmdInsertMult.ArrayBindCount = ArrayBindCount

            DBSqlCmdInsertMult.CommandText = cmdInsert.ToString
            DBSqlCmdInsertMult.Prepare()

            ' The command is attached to the current connection on every call, so a reconnect
            ' through Connect is picked up.
            DBSqlCmdInsertMult.Connection = DBConnection


            If DBSqlCmdInsertMult.ExecuteNonQuery() < 1 Then
                Last_InsertRecord_Error = Last_Execute_Error
            End If

            SyncLock m_NoSQLSystemErrors
                ' After a success, clears the failure key the catch below sets and logs one "OK"
                ' line.
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

            Return True

        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                ' The failure key is added only once, so repeated failures don't pile up keys; the
                ' next success removes it.
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords", True)
                End If
            End SyncLock

            Last_InsertManyRecords_Error = ex.Message
            Return False

        End Try


    End Function

    Public Overrides Function ColumnsInIndex(ByVal IndexName As String) As Collections.Generic.List(Of String)

        Dim Columns As New List(Of String)

        Try
            DBSqlCmd = New Oracle.ManagedDataAccess.Client.OracleCommand("Select column_name From user_ind_columns Where table_name = :TableName And index_name = :IndexName", DBConnection)
            ' Oracle's dictionary stores unquoted names in upper case, so the table and index
            ' names are uppercased to match.
            DBSqlCmd.Parameters.Add(New Oracle.ManagedDataAccess.Client.OracleParameter("TableName", DBTable.ToString.ToUpper))
            DBSqlCmd.Parameters.Add(New Oracle.ManagedDataAccess.Client.OracleParameter("IndexName", IndexName.ToUpper))
            DBDataSet = New DataSet
            DBDataAdapter = New Oracle.ManagedDataAccess.Client.OracleDataAdapter(DBSqlCmd)
            DBDataAdapter.Fill(DBDataSet)

            If DBDataSet.Tables.Count.Equals(0) Or DBDataSet.Tables("Table").Rows.Count.Equals(0) Then Return Columns
            For Each row As DataRow In DBDataSet.Tables("Table").Rows
                ' Names come back trimmed and lowercased. The list is empty when the index has no
                ' columns or the query fails.
                Columns.Add(CType(row("Column_name"), String).Trim.ToLower)
            Next

        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

        End Try

        Return Columns

    End Function

    Public Overrides Function ColumnsInTable() As Collections.Generic.List(Of TableColumn)

        Dim Columns As New List(Of TableColumn)
        Dim TypeName As String = ""

        Try

            ' Returns an empty list when no table name is loaded.
            If String.IsNullOrEmpty(DBTable.TableName) Then Return Columns

            ' The CASE rewrites NUMBER and VARCHAR2 into the text forms used by
            ' GetDotNetToDBField. For example, precision 10 gives "number(10)" and a character
            ' length of 100 gives "varchar(100)"; other types keep their dictionary name.
            DBSqlCmd = New Oracle.ManagedDataAccess.Client.OracleCommand("Select column_name, CASE WHEN data_type = 'NUMBER' THEN 'number(' || data_precision || ')' WHEN data_type = 'VARCHAR2' THEN 'varchar(' || char_length || ')' ELSE data_type END From user_tab_columns Where table_name = :TableName", DBConnection)
            DBSqlCmd.Parameters.Add(New Oracle.ManagedDataAccess.Client.OracleParameter("TableName", DBTable.ToString.ToUpper))
            DBDataSet = New DataSet
            DBDataAdapter = New Oracle.ManagedDataAccess.Client.OracleDataAdapter(DBSqlCmd)
            DBDataAdapter.Fill(DBDataSet)

            If DBDataSet.Tables.Count.Equals(0) Or DBDataSet.Tables("Table").Rows.Count.Equals(0) Then Return Columns
            For Each row As DataRow In DBDataSet.Tables("Table").Rows
                Dim Column As New TableColumn()
                ' Column names are trimmed and lowercased, and RawName gets the same value.
                Column.Name = CType(row(0), String).Trim.ToLower
                Column.RawName = Column.Name
                TypeName = CType(row(1), String)
                ' The type text read here is lowercased and must equal one of the mapped
                ' strings exactly. Otherwise GetDBFieldName throws, the catch logs "type= " with
                ' the name, and only the columns read before it are returned.
                Column.Type = GetDBFieldName(TypeName.ToLower)
                Columns.Add(Column)
            Next

        Catch ex As Exception

            If OASLogs.m_LogTransactionsDataLog Then
                ' The type text being mapped is added to the log entry, so a type with no mapping
                ' shows up there.
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "type= " & TypeName)
            End If

        End Try

        Return Columns

    End Function

    Public Overrides Function IsColumnInTable(ByVal TableName As Object, ByVal ColumnName As String) As Boolean

        ' Returns False without querying.
        Return False


    End Function

    Public Overrides Function RowCount(ByVal TableName As String) As Integer


    End Function

    Public Overrides Function GetDotNetToDBField() As System.Collections.Generic.IDictionary(Of ClassOASProperties.DataTypeDBTypes, String)

        ' The map is built on the first call and reused afterward. It is read forward by
        ' GetDBFieldType when writing columns and in reverse by GetDBFieldName when reading them.
        If DBtypeProvider Is Nothing Then
            DBtypeProvider = New Dictionary(Of ClassOASProperties.DataTypeDBTypes, String)
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.DoubleFloatData) = "float"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.BooleanData) = "number(1)"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.IntegerData) = "number(10)"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.StringData) = "varchar(100)"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.DateTimeData) = "timestamp(3)"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.SingleFloatData) = "float"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.LongInteger) = "number(38)"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.ShortInteger) = "number(10)"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.SByteInteger) = "number(10)"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.StringData) = "varchar(100)"
        End If
        Return DBtypeProvider

    End Function

    Public Overrides Function GetDBFieldType(ByVal DBFieldType As ClassOASProperties.DataTypeDBTypes) As String

        ' A type missing from the map makes the indexer throw.
        Return GetDotNetToDBField()(DBFieldType)

    End Function

    Public Overrides Function GetDBFieldName(ByVal DBFieldName As String) As ClassOASProperties.DataTypeDBTypes

        ' Several types share one text ("float", "number(10)"), so the reverse lookup returns just
        ' the first match and can't tell them apart. Text with no match makes First throw.
        Return GetDotNetToDBField().Where(Function(x) x.Value.Equals(DBFieldName)).First.Key

    End Function

    Friend Overrides Function ConvertDate(ByVal dt As DateTime) As String

        ' Values of Utc kind are formatted as they are. Others are converted with ToUniversalTime
        ' first, which treats Unspecified as local time. The output layout matches the session
        ' format set in ExecuteStmt.
        If dt.Kind = DateTimeKind.Utc Then
            Return dt.ToString("yyyy'-'MM'-'dd' 'HH':'mm':'ss")
        Else
            Return dt.ToUniversalTime.ToString("yyyy'-'MM'-'dd' 'HH':'mm':'ss")

        End If

    End Function

    Private Function CheckDBExists(ByVal connectionStr As String, ByVal dbname As String) As Boolean

        ' Opens its own short-lived connection from connectionStr instead of using DBConnection,
        ' and the Using blocks dispose of both objects.
        Using conn As Oracle.ManagedDataAccess.Client.OracleConnection = New Oracle.ManagedDataAccess.Client.OracleConnection(connectionStr)
            Using cmd As Oracle.ManagedDataAccess.Client.OracleCommand = New Oracle.ManagedDataAccess.Client.OracleCommand("SELECT DATNAME FROM pg_catalog.pg_database WHERE DATNAME = :DbName", conn)
                cmd.Parameters.Add(New Oracle.ManagedDataAccess.Client.OracleParameter("DbName", dbname))
                Try

                    conn.Open()
                    Dim result As Object = cmd.ExecuteScalar()
                    conn.Close()
                    ' With no matching row ExecuteScalar gives Nothing, so ToString throws, and
                    ' the catch turns that into False, as it does for any connection or query
                    ' error.
                    If result.ToString.Equals(dbname) Then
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


End Class
