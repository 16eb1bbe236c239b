' Every public operation runs inside its own Try and reports the outcome to NoteOperation, so one
' failing call is logged and recorded but does not stop the next. Reads go through QueryTable,
' which reuses the single DBConnection opened on demand by OpenedConnection and replaces the
' shared DBDataSet on each call. Statements name the table through DBTableComplete, and catalog
' lookups use the schema-less form from PlainTableName, so both must point at the same table
' before a table operation runs. Types are translated in both directions through one cached
' dictionary: GetDBFieldType when writing DDL, and a reverse lookup in ColumnsInTable when reading
' it back.
Imports Microsoft.Data.SqlClient

' The table, index and record members of the SQL Server connection (its connection, statement and
' reader members are in EngNoSQLDatabaseHandler_45.vb). They follow the other SQL providers of
' ClassNoSQLDatabaseConnection_45 (MySQL, PostgreSQL) in SQL Server's dialect; values go in as
' parameters. Each operation keeps its failure in m_NoSQLSystemErrors under
' "GroupType_+_Name_+_<operation>" and logs one "OK" on the first success after a failure.
Partial Public Class ClassSQLServerDatabaseConnection_45

    ''' <summary>
    ''' The key ties a failure to connection and operation, for example GroupType "G", Name "N" and
    ''' "GetTable" give "G_+_N_+_GetTable". A failure is logged on every call, but the key is added
    ''' once, and a later success removes it and logs a single OK.
    ''' </summary>
    Private Sub NoteOperation(ByVal Operation As String, ByVal Failure As Exception)
        Dim key As String = GroupType & "_+_" & Name & "_+_" & Operation
        If Failure Is Nothing Then
            ' The check and the removal run under one lock, so two successes on different threads
            ' cannot both find the key and log OK twice.
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(key) Then
                    m_NoSQLSystemErrors.Remove(key)
                    OASLogs.LogSystemError(0, False, GroupType, Name, Operation, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Else
            If OASLogs.m_LogTransactionsAlarmLog OrElse (OASLogs.m_LogTransactionsDataLog AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", Failure, "")
            End If
            ' StackFrame(1) is the frame of the operation that called NoteOperation, so the logged
            ' location is that operation rather than this helper.
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, Operation, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & Failure.Message, , , , New StackFrame(1, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(key) Then m_NoSQLSystemErrors.Add(key, True)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' All commands share this one connection object; it is opened only when it is not already
    ''' open.
    ''' </summary>
    Private Function OpenedConnection() As SqlConnection
        If DBConnection.State <> ConnectionState.Open Then DBConnection.Open()
        Return DBConnection
    End Function

    ''' <summary>
    ''' DBDataSet is replaced on every call, so it only holds the latest result. A statement that
    ''' returns no result set gives an empty DataTable rather than Nothing.
    ''' </summary>
    Private Function QueryTable(ByVal Sql As String, ParamArray Parameters() As SqlParameter) As DataTable
        Using cmd As New SqlCommand(Sql, OpenedConnection())
            cmd.CommandTimeout = Timeout
            cmd.Parameters.AddRange(Parameters)
            DBDataSet = New DataSet
            Using adapter As New SqlDataAdapter(cmd)
                adapter.Fill(DBDataSet)
            End Using
        End Using
        Return If(DBDataSet.Tables.Count > 0, DBDataSet.Tables(0), New DataTable)
    End Function

    ' The bare table name (without schema or brackets) for the catalog views.
    Private Function PlainTableName() As String
        ' The current table's name is preferred, and DBTableComplete is used when there is no
        ' current table. For example "[dbo].[Log]" keeps "[Log]" after the last dot and is trimmed
        ' to "Log".
        Dim n As String = If(String.IsNullOrEmpty(DBTable?.TableName), DBTableComplete, DBTable.TableName)
        n = If(n, "")
        If n.Contains("."c) Then n = n.Substring(n.LastIndexOf("."c) + 1)
        Return n.Trim("["c, "]"c, """"c)
    End Function

    ''' <summary>
    ''' DBTable is first reset to an empty table carrying the name, so a missing table still leaves
    ''' a named, empty DBTable and DBTableRecordCount unchanged.
    ''' </summary>
    Public Overrides Sub GetTable(TableName As String, Optional Limit As Integer = 1)
        Try
            DBTable = New DataTable
            DBTable.TableName = TableName
            If TableExists(TableName) Then
                ' Rows come from DBTableComplete; TableName is only the existence check and the
                ' label. With the default Limit of 1 at most one row is read, and a Limit of 0
                ' reads none.
                DBTable = QueryTable("SELECT TOP (@limit) * FROM " & DBTableComplete, New SqlParameter("@limit", Limit))
                ' Fill names its table "Table", so the caller's name is put back.
                DBTable.TableName = TableName
                DBTableRecordCount = DBTable.Rows.Count
            End If
            NoteOperation("GetTable", Nothing)
        Catch ex As Exception
            NoteOperation("GetTable", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The name is reduced like PlainTableName, for example "dbo.[Alarms]" becomes "Alarms", and
    ''' matched in any schema. Any exception, including a failed connection, gives False and is not
    ''' passed to NoteOperation.
    ''' </summary>
    Public Overrides Function TableExists(TableName As String) As Boolean
        Try
            Dim plain As String = If(TableName, "")
            If plain.Contains("."c) Then plain = plain.Substring(plain.LastIndexOf("."c) + 1)
            plain = plain.Trim("["c, "]"c, """"c)
            Dim t As DataTable = QueryTable("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @table", New SqlParameter("@table", plain))
            Return t.Rows.Count > 0 AndAlso Convert.ToInt32(t.Rows(0)(0)) > 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For example id (IntegerData, indexed) and note (StringData) give "id int NOT NULL, note
    ''' nvarchar(max), PRIMARY KEY (id)". Several indexed columns form one composite key in list
    ''' order, and none gives no key. The statement creates DBTableComplete.
    ''' </summary>
    Public Overrides Sub CreateTable(TableName As String, Columns As List(Of TableColumn))
        Try
            Dim parts As New List(Of String)
            For Each col As TableColumn In Columns
                Dim dbType As String = GetDBFieldType(col.Type)
                ' A key column cannot be nvarchar(max).
                If col.Indexed AndAlso dbType = "nvarchar(max)" Then dbType = "nvarchar(255)"
                parts.Add(col.Name & " " & dbType & If(col.Indexed, " NOT NULL", ""))
            Next
            Dim keys As List(Of String) = Columns.Where(Function(c) c.Indexed).Select(Function(c) c.Name).ToList()
            If keys.Count > 0 Then parts.Add("PRIMARY KEY (" & String.Join(", ", keys) & ")")
            ExecuteStmt("CREATE TABLE " & DBTableComplete & " (" & String.Join(", ", parts) & ")")
            NoteOperation("CreateTable", Nothing)
        Catch ex As Exception
            NoteOperation("CreateTable", ex)
        End Try
    End Sub

    Public Overrides Sub AddColumns(Columns As List(Of TableColumn))
        Try
            ' All columns go in one ALTER TABLE statement. An empty list leaves "ADD " with
            ' nothing after it, which the server rejects, and that is recorded under AddColumns.
            ExecuteStmt("ALTER TABLE " & DBTableComplete & " ADD " & String.Join(", ", Columns.Select(Function(c) c.Name & " " & GetDBFieldType(c.Type))))
            NoteOperation("AddColumns", Nothing)
        Catch ex As Exception
            NoteOperation("AddColumns", ex)
        End Try
    End Sub

    ' The stored procedure is the one named by the current table; each column is an input parameter.
    Public Overrides Function ExecuteStoredProc(Record As List(Of TableColumn)) As Boolean
        Try
            ' If DBTable is Nothing this throws and ends in the Catch with False.
            Using cmd As New SqlCommand(DBTable.TableName, OpenedConnection())
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = Timeout
                For Each fld As TableColumn In Record
                    ' Parameter names are "@" plus the column name, so they must match the
                    ' procedure's own parameter names. A Nothing value is sent as SQL NULL.
                    Dim p As New SqlParameter("@" & fld.Name, If(fld.Value, DBNull.Value))
                    p.DbType = GetDBType(fld.Type.ToString())
                    cmd.Parameters.Add(p)
                Next
                cmd.ExecuteNonQuery()
            End Using
            NoteOperation("ExecuteStoredProc", Nothing)
            Return True
        Catch ex As Exception
            NoteOperation("ExecuteStoredProc", ex)
            Last_Execute_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' OBJECT_ID resolves DBTableComplete, so an index of the same name on another table does not
    ''' count. Exceptions go to the calling operation's Try.
    ''' </summary>
    Private Function IndexExists(ByVal IndexName As String) As Boolean
        Dim t As DataTable = QueryTable("SELECT COUNT(*) FROM sys.indexes WHERE name = @index AND object_id = OBJECT_ID(@table)",
                                        New SqlParameter("@index", IndexName), New SqlParameter("@table", DBTableComplete))
        Return t.Rows.Count > 0 AndAlso Convert.ToInt32(t.Rows(0)(0)) > 0
    End Function

    Public Overrides Sub DropIndex(IndexName As String)
        Try
            ' A missing index is skipped and still counts as a success.
            If IndexExists(IndexName) Then ExecuteStmt("DROP INDEX " & IndexName & " ON " & DBTableComplete)
            NoteOperation("DropIndex", Nothing)
        Catch ex As Exception
            NoteOperation("DropIndex", ex)
        End Try
    End Sub

    ' Keys come as {a:1,b:1}; one index over those columns is made when it is not there yet.
    Public Overrides Sub CreateIndex(IndexName As String, Unique As Boolean, Keys As String)
        Try
            ' For example "{Tag:1,Time:1}" becomes "Tag,Time".
            Dim cols As String = Keys.Replace("{", "").Replace("}", "").Replace(":1", "")
            ' An existing index of that name is left as it is, even if its columns or uniqueness
            ' differ.
            If Not IndexExists(IndexName) Then
                ExecuteStmt("CREATE " & If(Unique, "UNIQUE ", "") & "INDEX " & IndexName & " ON " & DBTableComplete & " (" & cols & ")")
            End If
            NoteOperation("CreateIndex", Nothing)
        Catch ex As Exception
            NoteOperation("CreateIndex", ex)
        End Try
    End Sub

    ' Query is the rest of the statement after the table name (for example " WHERE ...").
    Public Overrides Function DeleteRecord(Query As String) As Integer
        Try
            ' The result is the row count before minus the count after, for example 50 and 47 give
            ' 3. If the DELETE fails, both counts normally match and 0 is returned.
            DBTableRecordCount = RowCount(PlainTableName())
            ExecuteStmt("DELETE FROM " & DBTableComplete & Query)
            NoteOperation("DeleteRecord", Nothing)
        Catch ex As Exception
            NoteOperation("DeleteRecord", ex)
        End Try
        Return DBTableRecordCount - RowCount(PlainTableName())
    End Function

    ' Deletes the rows whose Field is older than DateTime; returns how many went.
    Public Overrides Function DeleteManyRecords(Field As String, [DateTime] As DateTime) As Integer
        Try
            ' Only rows strictly older than the cutoff go; a row stamped exactly at it stays.
            Using cmd As New SqlCommand("DELETE FROM " & DBTableComplete & " WHERE " & Field & " < @cutoff", OpenedConnection())
                cmd.CommandTimeout = Timeout
                cmd.Parameters.Add(New SqlParameter("@cutoff", SqlDbType.DateTime2) With {.Value = [DateTime]})
                Dim deleted As Integer = cmd.ExecuteNonQuery()
                NoteOperation("DeleteManyRecords", Nothing)
                Return deleted
            End Using
        Catch ex As Exception
            NoteOperation("DeleteManyRecords", ex)
            ' A failure returns 0, the same as a run that deleted nothing; only the logged key
            ' tells them apart.
            Return 0
        End Try
    End Function

    Public Overrides Function InsertRecord(Record As List(Of TableColumn)) As Boolean
        Try
            ' Values are bound by position, for example fields Tag and Value give "INSERT INTO X
            ' (Tag, Value) VALUES (@p0, @p1)", with @p0 and @p1 filled in the same order below.
            Dim sql As String = "INSERT INTO " & DBTableComplete & " (" & String.Join(", ", Record.Select(Function(f) f.Name)) &
                                ") VALUES (" & String.Join(", ", Record.Select(Function(f, i) "@p" & i.ToString())) & ")"
            Using cmd As New SqlCommand(sql, OpenedConnection())
                cmd.CommandTimeout = Timeout
                For i As Integer = 0 To Record.Count - 1
                    Dim p As New SqlParameter("@p" & i.ToString(), If(Record(i).Value, DBNull.Value))
                    p.DbType = GetDBType(Record(i).Type.ToString())
                    cmd.Parameters.Add(p)
                Next
                ' No affected row copies Last_Execute_Error but still returns True; only an
                ' exception returns False.
                If cmd.ExecuteNonQuery() < 1 Then Last_InsertRecord_Error = Last_Execute_Error
            End Using
            NoteOperation("InsertRecord", Nothing)
            Return True
        Catch ex As Exception
            NoteOperation("InsertRecord", ex)
            Last_InsertRecord_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Column names come back in key order, trimmed and lower-cased. An unknown index or a failure
    ''' gives an empty list.
    ''' </summary>
    Public Overrides Function ColumnsInIndex(IndexName As String) As List(Of String)
        Dim result As New List(Of String)
        Try
            Dim t As DataTable = QueryTable("SELECT c.name FROM sys.indexes i JOIN sys.index_columns ic ON ic.object_id = i.object_id AND ic.index_id = i.index_id " &
                                            "JOIN sys.columns c ON c.object_id = ic.object_id AND c.column_id = ic.column_id " &
                                            "WHERE i.name = @index AND i.object_id = OBJECT_ID(@table) ORDER BY ic.key_ordinal",
                                            New SqlParameter("@index", IndexName), New SqlParameter("@table", DBTableComplete))
            For Each row As DataRow In t.Rows
                result.Add(CStr(row(0)).Trim().ToLower())
            Next
            NoteOperation("ColumnsInIndex", Nothing)
        Catch ex As Exception
            NoteOperation("ColumnsInIndex", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Catalog types are normalized to the exact strings in GetDotNetToDBField before the reverse
    ''' lookup. For example an nvarchar(255) key column created by CreateTable reads back as
    ''' "nvarchar(100)", so it becomes NVarchar, not StringData.
    ''' </summary>
    Public Overrides Function ColumnsInTable() As List(Of TableColumn)
        Dim result As New List(Of TableColumn)
        Try
            ' Without a current table name nothing is queried and the list stays empty.
            If DBTable Is Nothing OrElse String.IsNullOrEmpty(DBTable.TableName) Then Return result
            Dim t As DataTable = QueryTable("SELECT COLUMN_NAME, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @table ORDER BY ORDINAL_POSITION",
                                            New SqlParameter("@table", PlainTableName()))
            For Each row As DataRow In t.Rows
                Dim col As New TableColumn
                col.Name = CStr(row(0)).Trim().ToLower()
                col.RawName = col.Name
                Dim dataType As String = CStr(row(1)).ToLower()
                ' Non-character types have no maximum length and get 0. nvarchar(max) reports -1.
                Dim length As Integer = If(row(2) Is DBNull.Value, 0, Convert.ToInt32(row(2)))
                Select Case dataType
                    Case "nvarchar" : dataType = If(length = -1, "nvarchar(max)", "nvarchar(100)")
                    Case "varchar" : dataType = "varchar(100)"
                    Case "nchar" : dataType = "nchar(100)"
                    ' Any datetime or datetime2 precision maps to DateTimeData.
                    Case "datetime2", "datetime" : dataType = "datetime2(3)"
                End Select
                ' Every value in the map is distinct, so at most one key matches. A type missing
                ' from the map, such as decimal, falls back to StringData.
                Dim known = GetDotNetToDBField().Where(Function(x) x.Value = dataType).Select(Function(x) x.Key).ToList()
                If known.Count > 0 Then col.Type = known(0) Else col.Type = ClassOASProperties.DataTypeDBTypes.StringData
                result.Add(col)
            Next
            NoteOperation("ColumnsInTable", Nothing)
        Catch ex As Exception
            NoteOperation("ColumnsInTable", ex)
        End Try
        Return result
    End Function

    Public Overrides Function IsColumnInTable(TableName As Object, ColumnName As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The count is taken from DBTableComplete. A failure returns 0, the same as an empty table,
    ''' which DeleteRecord relies on for its difference.
    ''' </summary>
    Public Overrides Function RowCount(TableName As String) As Integer
        Try
            Dim t As DataTable = QueryTable("SELECT COUNT(*) FROM " & DBTableComplete)
            NoteOperation("RowCount", Nothing)
            Return If(t.Rows.Count > 0, Convert.ToInt32(t.Rows(0)(0)), 0)
        Catch ex As Exception
            NoteOperation("RowCount", ex)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The map is built on the first call and cached in DBtypeProvider, so every later caller gets
    ''' the same dictionary.
    ''' </summary>
    Public Overrides Function GetDotNetToDBField() As IDictionary(Of ClassOASProperties.DataTypeDBTypes, String)
        If DBtypeProvider Is Nothing Then
            DBtypeProvider = New Dictionary(Of ClassOASProperties.DataTypeDBTypes, String)
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.DoubleFloatData) = "float"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.BooleanData) = "bit"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.IntegerData) = "int"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.StringData) = "nvarchar(max)"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.DateTimeData) = "datetime2(3)"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.SingleFloatData) = "real"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.LongInteger) = "bigint"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.ShortInteger) = "smallint"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.SByteInteger) = "tinyint"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.NChar) = "nchar(100)"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.NVarchar) = "nvarchar(100)"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.Varchar) = "varchar(100)"
        End If
        Return DBtypeProvider
    End Function

    Public Overrides Function GetDBFieldType(DBFieldType As ClassOASProperties.DataTypeDBTypes) As String
        ' A type missing from the map throws KeyNotFoundException, which the calling operation's
        ' Try records.
        Return GetDotNetToDBField()(DBFieldType)
    End Function

    Public Overrides Function GetDBFieldName(DBFieldName As String) As ClassOASProperties.DataTypeDBTypes
        ' The match is exact and case-sensitive, so "NVARCHAR(100)" finds nothing. No match throws
        ' InvalidOperationException from First.
        Return GetDotNetToDBField().First(Function(x) x.Value.Equals(DBFieldName)).Key
    End Function
End Class
