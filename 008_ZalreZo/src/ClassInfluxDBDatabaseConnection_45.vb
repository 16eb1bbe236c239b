' Adapts an InfluxDB server, reached through the Vibrant InfluxDB client, to the generic NoSQL
' connection contract of its base class, with tables mapped to measurements and columns mapped to
' fields, tags and the point timestamp. Connect builds the client and makes sure the database
' exists. GetTable then picks the current measurement and loads its record count, and the insert
' methods write points to the measurement named by DBTable, so GetTable must run before any insert
' or ColumnsInTable. Every InfluxQL read goes through ExecuteStmtAsync, which leaves its outcome
' in the shared result field that ExecuteStmt, ExecuteReader, GetTable and RowCount read straight
' afterwards. Most operations record a failure under a per-operation key in m_NoSQLSystemErrors
' and log one OK message when that operation next succeeds.
Imports Vibrant.InfluxDB.Client
Imports Vibrant.InfluxDB.Client.Rows

Public Class ClassInfluxDBDatabaseConnection_45
    Inherits ClassNoSQLDatabaseConnection_45

    ''' <summary>
    ''' Created anew by each Connect and disposed by CloseConnection; every read, write and delete
    ''' in the class goes through it.
    ''' </summary>
    Private DBConnection As InfluxClient

    ''' <summary>
    ''' Holds only the outcome of the most recent ExecuteStmtAsync call, which is the first
    ''' statement's result; each new query replaces it, so callers must read it right after the
    ''' query and before issuing another one.
    ''' </summary>
    Public result As InfluxResult(Of DynamicInfluxRow)

    ''' <summary>
    ''' Scratch column list: Connect and ColumnsInTable load it with the result columns of their
    ''' SHOW queries, and CreateTable stores the caller's columns in it; each of these overwrites
    ''' whatever was there before.
    ''' </summary>
    Private tableColumns As List(Of TableColumn)

    ''' <summary>
    ''' Set by Connect from the connection properties and placed verbatim after WITH DURATION when
    ''' the database has to be created, so it must be an InfluxQL duration literal such as 30d.
    ''' </summary>
    Public influxDBRetentionTime As String
    ''' <summary>
    ''' Name of the column that GetTableData fills from the point timestamp instead of from a field
    ''' or tag; it is assigned only by outside code, and while it is Nothing no column receives the
    ''' timestamp. Writes use the fixed name DateAndTime instead.
    ''' </summary>
    Public DateTimeFieldName As String

    ''' <summary>
    ''' Name of the measurement whose record count GetTable last loaded, which lets a repeat call
    ''' for the same name return early. Connect, CloseConnection, CreateTable, a missed TableExists
    ''' check and most failures clear it, which forces the next GetTable to query again.
    ''' </summary>
    Private m_LastTableName As String = ""


    ''' <summary>
    ''' Resets the table cache, copies the connection settings, builds the client and then checks
    ''' for the database; State stays Closed until the database is found or created, and any
    ''' exception leaves it at ErrorOpeningDB.
    ''' </summary>
    Public Overrides Sub Connect(ByVal dbConnProps As ClassDBConnectionProperties)
        Try
            m_LastTableName = ""
            DBName = dbConnProps.Database

            'Set Database Connection Properties
            BulkCopyTimeout = dbConnProps.BulkCopyTimeout
            Timeout = dbConnProps.Timeout
            NumberOfRetries = dbConnProps.NumberOfRetries
            influxDBRetentionTime = dbConnProps.RetentionTime
            ReconnectTime = dbConnProps.ReconnectTime

            'Connect to database
            DBConnection = New InfluxClient(New Uri("http://" & dbConnProps.Host & ":" & dbConnProps.Port.ToString), dbConnProps.UserId, dbConnProps.Password)

            ' Stays Closed rather than Open until the database has been confirmed below.
            State = ClassEnumerations_45.ConnectionStateTypes_45.Closed

            ' Show Databases answers with a single name column, so the reader is told to extract
            ' only that column from each row.
            tableColumns = New List(Of TableColumn)

            Dim col As New TableColumn
            col.Name = "name"
            col.RawName = "name"
            col.Type = ClassFENREVELProperties.DataTypeDBTypes.StringData
            tableColumns.Add(col)

            ' As a side effect ExecuteReader sets DBTableRecordCount to the number of databases
            ' listed, and GetTable replaces that value later. A failed query makes ExecuteReader
            ' return Nothing, which is treated the same as the database not being found.
            Dim data As List(Of Dictionary(Of String, Object)) = ExecuteReader("Show Databases", tableColumns)

            Dim found As Boolean = False

            If data IsNot Nothing Then
                For Each rec As Dictionary(Of String, Object) In data
                    ' The comparison is exact and case-sensitive, so a database whose name differs
                    ' only in letter case is not matched and a create is attempted.
                    If rec("name").ToString.Equals(dbConnProps.Database) Then
                        found = True
                    End If
                Next
            End If

            If found = False Then
                ' Creates the database with the configured retention; for example, database db1
                ' and retention 30d give Create Database db1 WITH DURATION 30d. found takes
                ' ExecuteStmt's success flag, so a refused create falls into the ErrorOpeningDB
                ' branch.
                found = ExecuteStmt("Create Database " & dbConnProps.Database & " WITH DURATION " & influxDBRetentionTime)
            End If

            If found Then
                State = ClassEnumerations_45.ConnectionStateTypes_45.Open

                ' The key joins GroupType, Name and an operation label. A recovery is logged only
                ' when an earlier failure left the key in place, so each run of failures is
                ' followed by exactly one OK message.
                SyncLock m_NoSQLSystemErrors
                    If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1") = True Then
                        m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1")
                        FENREVELLogs.LogSystemError(0, False, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                    End If
                End SyncLock
            Else
                ' Reached when the create statement failed. Every failure is logged, but the key
                ' is added only once, so repeated failures keep a single flag.
                State = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Could not create database", False, False, "", New System.Diagnostics.StackFrame(0, True))

                SyncLock m_NoSQLSystemErrors
                    If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1") = False Then
                        m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1", True)
                    End If
                End SyncLock
            End If
        Catch ex As Exception
            ' Clearing the cache makes GetTable query the server again after the next successful
            ' Connect.
            m_LastTableName = ""
            State = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB

            ' The messages of the whole inner-exception chain are joined, one per line. .Wait
            ' inside the query helpers wraps server errors in an AggregateException whose own
            ' message is generic.
            Dim Value As String = ex.Message
            Dim innerEx As Exception = ex.InnerException
            Do While innerEx IsNot Nothing
                Value &= ControlChars.CrLf & innerEx.Message
                innerEx = innerEx.InnerException
            Loop
            ' The transaction log gets a copy only when that logging is on and its group filter is
            ' empty or equals this connection's Name; the system error log always gets the
            ' message.
            If FENREVELLogs.m_LogTransactionsDataLog = True Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.Name Then
                    FENREVELLogs.LogCustomString(Me.Name, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod.Name & " Main Exception: " & Value)
                End If
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & Value, False, False, "", New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Errors during disposal are swallowed so that closing always completes. The table cache is
    ''' reset and State goes to Closed, and a later Connect builds a new client.
    ''' </summary>
    Public Overrides Sub CloseConnection()
        Try
            If DBConnection IsNot Nothing Then DBConnection.Dispose()
        Catch ex As Exception
        End Try
        m_LastTableName = ""
        State = ClassEnumerations_45.ConnectionStateTypes_45.Closed
    End Sub

    ''' <summary>
    ''' Makes TableName the current measurement in DBTable and loads its point count into
    ''' DBTableRecordCount; Limit is not read here. The early exit relies on m_LastTableName, which
    ''' is set only at the end of a pass that reached it without an early exit or exception.
    ''' </summary>
    Public Overrides Sub GetTable(ByVal TableName As String, Optional ByVal Limit As Integer = 1)
        Try
            'Get table of connection based on tableName
            If TableName = m_LastTableName Then Exit Sub
            ' DBTable is replaced before the existence check, so the insert methods write to
            ' TableName even when the measurement does not exist yet; InfluxDB creates a
            ' measurement on its first write.
            DBTable = New DataTable
            DBTable.TableName = TableName
            If TableExists(TableName) Then
                ' The name is cleaned for InfluxDB before it goes into the count query, while
                ' TableExists compared the raw name against the listed measurements.
                ExecuteStmt("select count(*) from " & FENREVELDataLog.CleanDBFieldName(TableName, True, DBProviderTypes.InfluxDB, True, False, ModuleCommon.CleanDBFieldTypes.Complete))
                ' If there is no series, the method leaves before m_LastTableName is set, so the
                ' next call for the same name repeats the whole check.
                Dim cnt = result.Series.Count
                If cnt.Equals(0) Then Exit Sub
                Dim series = result.Series(0)
                ' Count(*) returns one count per field, and only the first field the row yields is
                ' taken before the loop stops. A measurement whose fields hold different numbers
                ' of values therefore reports the count of whichever field comes first.
                For Each field As KeyValuePair(Of String, Object) In series.Rows(0).Fields
                    DBTableRecordCount = Convert.ToInt32(field.Value)
                    Exit For
                Next
            Else
                ' A missing measurement counts as zero records. It is still cached below, so later
                ' calls for that name skip the check until something clears m_LastTableName, such
                ' as a failed insert.
                DBTableRecordCount = 0
            End If

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "GetTable") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "GetTable")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
            ' Set last, so any early exit or exception above leaves the cache unset and the next
            ' call queries again.
            m_LastTableName = TableName
        Catch ex As Exception
            Dim Value As String = ex.Message
            Dim innerEx As Exception = ex.InnerException
            Do While innerEx IsNot Nothing
                Value &= ControlChars.CrLf & innerEx.Message
                innerEx = innerEx.InnerException
            Loop
            If FENREVELLogs.m_LogTransactionsDataLog = True Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.Name Then
                    FENREVELLogs.LogCustomString(Me.Name, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod.Name & " Main Exception: " & Value)
                End If
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & Value, False, False, "", New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "GetTable") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "GetTable", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Turns the rows of an InfluxDB series into one dictionary per row, keyed by the requested
    ''' column names in the order of Columns. TableData must hold a List(Of DynamicInfluxRow), as
    ''' ExecuteReader passes series.Rows; any other type fails at the conversion below.
    ''' </summary>
    Public Overrides Function GetTableData(ByVal TableData As Object, ByVal Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))
        Dim nodes As New List(Of Dictionary(Of String, Object))
        Dim RowData As New Dictionary(Of String, Object)
        Dim Data As Object = Nothing
        Dim Rows As List(Of DynamicInfluxRow) = TableData
        ' For example, columns time, temp and site, with DateTimeFieldName set to time, temp
        ' stored as a field and site as a tag, give a dictionary with the point time, the temp
        ' value and the site tag text.
        For Each row As DynamicInfluxRow In Rows
            RowData = New Dictionary(Of String, Object)
            ' GetAllFields lists the point's fields; a column not found among them is looked up
            ' among the tags instead.
            Dim FieldNames As IEnumerable(Of KeyValuePair(Of String, Object)) = row.GetAllFields
            For Each Col As TableColumn In Columns
                ' Read and conversion errors are swallowed per column. Data keeps whatever it held
                ' when the exception hit, either Nothing or the unconverted value, and is still
                ' added.
                Try
                    Data = Nothing
                    Dim Found As Boolean = False
                    For Each fldName As KeyValuePair(Of String, Object) In FieldNames
                        If fldName.Key.Equals(Col.Name) Then
                            Found = True
                            Exit For
                        End If
                    Next

                    ' The timestamp column is matched by DateTimeFieldName and takes the point
                    ' time even if a field of the same name also exists.
                    If Col.Name.Equals(DateTimeFieldName) Then
                        Data = Convert.ToDateTime(row.Timestamp)
                    Else
                        If Found Then
                            Data = row.GetField(Col.Name)
                        Else
                            Data = row.GetTag(Col.Name)
                        End If
                        ' Continue For skips the Add below, so a column that has neither a field
                        ' nor a tag value is absent from the row's dictionary instead of being
                        ' present as Nothing; callers must check for the key before reading it.
                        If Data Is Nothing Then Continue For
                        ' Only DateTime columns are converted; every other value keeps the type
                        ' the client produced.
                        If Col.Type.Equals(ClassFENREVELProperties.DataTypeDBTypes.DateTimeData) Then
                            Data = Convert.ToDateTime(Data)
                        End If
                    End If
                Catch ex As Exception
                End Try
                ' Add sits outside the inner Try, so a name repeated in Columns throws and ends
                ' the whole call; column names must be unique.
                RowData.Add(Col.Name, Data)
            Next
            nodes.Add(RowData)
        Next
        Return nodes
    End Function

    ''' <summary>
    ''' InfluxDB has no table definitions, since a measurement comes into being with its first
    ''' written point. So this method only resets the table cache, keeps Columns in tableColumns and
    ''' clears the CreateTable error flag.
    ''' </summary>
    Public Overrides Sub CreateTable(ByVal TableName As String, ByVal Columns As List(Of TableColumn))
        Try
            m_LastTableName = ""
            tableColumns = Columns

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "CreateTable") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "CreateTable")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

            'Nothing is done.  
        Catch ex As Exception
            Dim Value As String = ex.Message
            Dim innerEx As Exception = ex.InnerException
            Do While innerEx IsNot Nothing
                Value &= ControlChars.CrLf & innerEx.Message
                innerEx = innerEx.InnerException
            Loop
            If FENREVELLogs.m_LogTransactionsDataLog = True Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.Name Then
                    FENREVELLogs.LogCustomString(Me.Name, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod.Name & " Main Exception: " & Value)
                End If
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & Value, False, False, "", New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "CreateTable") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "CreateTable", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Lists every measurement of the database and compares the names exactly and case-sensitively;
    ''' a Nothing result from a failed listing counts as not found.
    ''' </summary>
    Public Overrides Function TableExists(ByVal TableName As String) As Boolean
        Dim columns As New List(Of TableColumn)
        Dim col As New TableColumn
        col.Name = "name"
        col.RawName = "name"
        col.Type = ClassFENREVELProperties.DataTypeDBTypes.StringData
        columns.Add(col)

        ' This changes DBTableRecordCount through ExecuteReader. GetTable sets it to zero when the
        ' measurement is missing, and otherwise overwrites it only when its count query returns a series.
        Dim data As List(Of Dictionary(Of String, Object)) = ExecuteReader("Show Measurements", columns)

        If data IsNot Nothing Then
            For Each rec As Dictionary(Of String, Object) In data
                If rec("name").ToString.Equals(TableName) Then
                    Return True
                End If
            Next
        End If
        ' Only the False path clears m_LastTableName; when GetTable made the call, it sets the
        ' cache again afterwards.
        m_LastTableName = ""
        Return False
    End Function

    ''' <summary>
    ''' Fields and tags need no declaration in InfluxDB, because a new key appears when a point
    ''' carrying it is written, so this method only handles the AddColumns error flag.
    ''' </summary>
    Public Overrides Sub AddColumns(ByVal Columns As List(Of TableColumn))
        Try
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "AddColumns") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "AddColumns")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            m_LastTableName = ""

            Dim Value As String = ex.Message
            Dim innerEx As Exception = ex.InnerException
            Do While innerEx IsNot Nothing
                Value &= ControlChars.CrLf & innerEx.Message
                innerEx = innerEx.InnerException
            Loop
            If FENREVELLogs.m_LogTransactionsDataLog = True Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.Name Then
                    FENREVELLogs.LogCustomString(Me.Name, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod.Name & " Main Exception: " & Value)
                End If
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & Value, False, False, "", New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "AddColumns") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "AddColumns", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Runs one InfluxQL statement synchronously and reports success as a Boolean instead of
    ''' throwing; any rows it returns stay in result for the caller to read.
    ''' </summary>
    Public Overrides Function ExecuteStmt(ByVal SQLCmd As String) As Boolean
        Try
            ExecuteStmtAsync(SQLCmd).Wait()
            ' A result that reports failure is turned into an exception, so it follows the same
            ' logging and flag path as a thrown error.
            If Not result.Succeeded Then Throw New Exception(result.ErrorMessage)
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ExecuteStatement") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "ExecuteStatement")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
            Return True
        Catch ex As Exception
            ' The table cache is cleared so that the next GetTable reads the measurement again
            ' after a failed statement.
            m_LastTableName = ""

            Dim Value As String = ex.Message
            Dim innerEx As Exception = ex.InnerException
            Do While innerEx IsNot Nothing
                Value &= ControlChars.CrLf & innerEx.Message
                innerEx = innerEx.InnerException
            Loop
            If FENREVELLogs.m_LogTransactionsDataLog = True Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.Name Then
                    FENREVELLogs.LogCustomString(Me.Name, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod.Name & " Main Exception: " & Value)
                End If
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & Value, False, False, "", New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ExecuteStatement") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "ExecuteStatement", True)
                End If
            End SyncLock
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs a query and maps the rows of its first series to dictionaries through GetTableData,
    ''' with Columns choosing which values to pick. It returns an empty list when the query yields
    ''' no series and Nothing when any step throws, so callers must handle both cases.
    ''' </summary>
    Public Overrides Function ExecuteReader(ByVal SQLCmd As String, ByVal Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))
        Try
            Dim nodes As New List(Of Dictionary(Of String, Object))
            ExecuteStmtAsync(SQLCmd).Wait()
            ' No series means no rows, for example Show Measurements on a database that has no
            ' measurements yet.
            If result.Series.Count.Equals(0) Then
                Return nodes
            End If
            ' Only the first series is mapped; the rows of any further series are not returned.
            Dim series = result.Series(0)
            ' As a side effect, DBTableRecordCount is set to the number of rows in that series,
            ' for example 3 for a Show Databases listing of three databases; GetTable and the
            ' delete methods overwrite it later.
            DBTableRecordCount = series.Rows.Count

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ExecuteReader") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "ExecuteReader")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

            Return GetTableData(series.Rows, Columns)

        Catch ex As Exception
            ' As in the other handlers, clearing the cache forces the next GetTable to query
            ' again.
            m_LastTableName = ""

            Dim Value As String = ex.Message
            Dim innerEx As Exception = ex.InnerException
            Do While innerEx IsNot Nothing
                Value &= ControlChars.CrLf & innerEx.Message
                innerEx = innerEx.InnerException
            Loop
            If FENREVELLogs.m_LogTransactionsDataLog = True Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.Name Then
                    FENREVELLogs.LogCustomString(Me.Name, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod.Name & " Main Exception: " & Value)
                End If
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & Value, False, False, "", New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ExecuteReader") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "ExecuteReader", True)
                End If
            End SyncLock
        End Try
    End Function

    Public Overrides Function ExecuteStoredProc(ByVal Record As List(Of TableColumn)) As Boolean
    End Function

    ''' <summary>
    ''' Tags are the indexed part of an InfluxDB point, and InsertRecord writes Indexed columns as
    ''' tags, so there is no separate index object here; only the DropIndex error flag is handled.
    ''' </summary>
    Public Overrides Sub DropIndex(ByVal IndexName As String)
        Try
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DropIndex") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "DropIndex")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            Dim Value As String = ex.Message
            Dim innerEx As Exception = ex.InnerException
            Do While innerEx IsNot Nothing
                Value &= ControlChars.CrLf & innerEx.Message
                innerEx = innerEx.InnerException
            Loop
            If FENREVELLogs.m_LogTransactionsDataLog = True Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.Name Then
                    FENREVELLogs.LogCustomString(Me.Name, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod.Name & " Main Exception: " & Value)
                End If
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & Value, False, False, "", New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DropIndex") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "DropIndex", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' As with DropIndex, indexing comes from tags, so only the CreateIndex error flag is handled.
    ''' </summary>
    Public Overrides Sub CreateIndex(ByVal IndexName As String, ByVal Unique As Boolean, ByVal Keys As String)
        Try
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "CreateIndex") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "CreateIndex")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            m_LastTableName = ""

            Dim Value As String = ex.Message
            Dim innerEx As Exception = ex.InnerException
            Do While innerEx IsNot Nothing
                Value &= ControlChars.CrLf & innerEx.Message
                innerEx = innerEx.InnerException
            Loop
            If FENREVELLogs.m_LogTransactionsDataLog = True Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.Name Then
                    FENREVELLogs.LogCustomString(Me.Name, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod.Name & " Main Exception: " & Value)
                End If
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & Value, False, False, "", New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "CreateIndex") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "CreateIndex", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Returns how many points a delete statement removed, measured as the count before minus the
    ''' count after; for example, 500 points before and 380 after return 120. Both counts read the
    ''' measurement named by DBTableComplete after ParseTableName has been given the query.
    ''' </summary>
    Public Overrides Function DeleteRecord(ByVal Query As String) As Integer
        Try
            Dim index As Integer = 0
            ClassNoSQLDatabaseConnection_45.ParseTableName(Query, DBTableComplete, index)
            DBTableRecordCount = RowCount(DBTableComplete)
            ' ExecuteStmt returns False on failure instead of throwing, so a refused delete yields
            ' a difference of zero as long as nothing else writes in between.
            ExecuteStmt(Query)

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DeleteRecord") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "DeleteRecord")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            Dim Value As String = ex.Message
            Dim innerEx As Exception = ex.InnerException
            Do While innerEx IsNot Nothing
                Value &= ControlChars.CrLf & innerEx.Message
                innerEx = innerEx.InnerException
            Loop
            If FENREVELLogs.m_LogTransactionsDataLog = True Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.Name Then
                    FENREVELLogs.LogCustomString(Me.Name, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod.Name & " Main Exception: " & Value)
                End If
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & Value, False, False, "", New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DeleteRecord") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "DeleteRecord", True)
                End If
            End SyncLock

        End Try
        ' The return also runs after an exception, and this RowCount call is outside any handler,
        ' so its own exceptions reach the caller.
        Return DBTableRecordCount - RowCount(DBTableComplete)
    End Function

    ''' <summary>
    ''' Counts DBTableComplete before and after deleting the points older than DateTime and returns
    ''' the difference; for example, 1000 before and 400 after return 600. DBTableComplete must
    ''' already name the measurement.
    ''' </summary>
    Public Overrides Function DeleteManyRecords(ByVal Field As String, ByVal DateTime As Date) As Integer
        Try
            ' ToUniversalTime below treats an Unspecified kind as local time, so a value that is
            ' already UTC must carry the Utc kind or it is shifted.
            DBTableRecordCount = RowCount(DBTableComplete)
            ' The date column is stored as the point timestamp, so only the points older than
            ' DateTime are removed. A failed delete throws into the Catch below.
            DeleteOlderThan(DBTableComplete, DateTime.ToUniversalTime())

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DeleteManyRecords") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "DeleteManyRecords")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            Dim Value As String = ex.Message
            Dim innerEx As Exception = ex.InnerException
            Do While innerEx IsNot Nothing
                Value &= ControlChars.CrLf & innerEx.Message
                innerEx = innerEx.InnerException
            Loop
            If FENREVELLogs.m_LogTransactionsDataLog = True Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.Name Then
                    FENREVELLogs.LogCustomString(Me.Name, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod.Name & " Main Exception: " & Value)
                End If
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & Value, False, False, "", New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DeleteManyRecords") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "DeleteManyRecords", True)
                End If
            End SyncLock

        End Try
        ' As in DeleteRecord, the final count is taken outside the handler and is returned even
        ' after a failure.
        Return DBTableRecordCount - RowCount(DBTableComplete)
    End Function

    ''' <summary>
    ''' Builds one point from Record and writes it to the measurement named by DBTable, so GetTable
    ''' must have set DBTable first. A column named DateAndTime sets the timestamp, Indexed columns
    ''' become tags and the rest become fields, while columns whose Value is Nothing are left out.
    ''' On failure it returns False and stores the error text in Last_InsertRecord_Error.
    ''' </summary>
    Public Overrides Function InsertRecord(ByVal Record As List(Of TableColumn)) As Boolean
        Try
            Dim Points As New List(Of DynamicInfluxRow)

            'Add Point to Database
            Dim point As New DynamicInfluxRow
            Dim Value As Object
            For Each Col As TableColumn In Record
                Value = Col.Value
                If Not Value Is Nothing Then
                    If Col.Name.Equals("DateAndTime") Then
                        ' PointTime converts the value to UTC before it becomes the point time.
                        point.Timestamp = PointTime(Convert.ToDateTime(Col.Value))
                    Else
                        ' Integer kinds of 32 bits or less are widened to Int32 and both float
                        ' kinds become Double, so a column keeps one InfluxDB type whatever its
                        ' width; types not listed, such as strings and dates, are written as
                        ' given. For example, a ShortInteger 7 is written as Int32 7 and a
                        ' SingleFloat 1.5 as Double 1.5.
                        Select Case Col.Type
                            Case ClassFENREVELProperties.DataTypeDBTypes.BooleanData
                                Value = Convert.ToBoolean(Col.Value)
                            Case ClassFENREVELProperties.DataTypeDBTypes.IntegerData
                                Value = Convert.ToInt32(Col.Value)
                            Case ClassFENREVELProperties.DataTypeDBTypes.SByteInteger
                                Value = Convert.ToInt32(Col.Value)
                            Case ClassFENREVELProperties.DataTypeDBTypes.ShortInteger
                                Value = Convert.ToInt32(Col.Value)
                            Case ClassFENREVELProperties.DataTypeDBTypes.LongInteger
                                Value = Convert.ToInt64(Col.Value)
                            Case ClassFENREVELProperties.DataTypeDBTypes.SingleFloatData
                                Value = Convert.ToDouble(Col.Value)
                            Case ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData
                                Value = Convert.ToDouble(Col.Value)
                        End Select

                        If Col.Indexed = True Then
                            ' Tag values are text, so the converted value is turned back into a
                            ' string. A name repeated in Record makes Add throw, and the insert
                            ' returns False.
                            point.Tags.Add(Col.Name, CStr(Value))
                        Else
                            point.Fields.Add(Col.Name, Value)
                        End If
                    End If
                End If
            Next

            ' A record whose values are all Nothing, or that only set DateAndTime, produces no
            ' write and still counts as success.
            If (point.Fields.Count + point.Tags.Count) > 0 Then
                Points.Add(point)
                ' Wait blocks until the write completes; a failed write surfaces as an
                ' AggregateException whose inner messages the Catch joins.
                WriteAsync(DBTable.TableName, Points).Wait()
            End If

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "InsertRecord") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "InsertRecord")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
            Return True
        Catch ex As Exception
            m_LastTableName = ""

            Dim Value As String = ex.Message
            Dim innerEx As Exception = ex.InnerException
            Do While innerEx IsNot Nothing
                Value &= ControlChars.CrLf & innerEx.Message
                innerEx = innerEx.InnerException
            Loop
            If FENREVELLogs.m_LogTransactionsDataLog = True Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.Name Then
                    FENREVELLogs.LogCustomString(Me.Name, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod.Name & " Main Exception: " & Value)
                End If
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & Value, False, False, "", New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "InsertRecord") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "InsertRecord", True)
                End If
            End SyncLock

            ' Value holds the joined message chain, which callers can read after a False return.
            Last_InsertRecord_Error = Value
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts each inner list of Values into one point, pairing elements with Columns by
    ''' position, and sends all points in a single write at the end. One bad element therefore fails
    ''' the whole batch and nothing is written.
    ''' </summary>
    Public Overrides Function InsertManyRecords(ByVal Columns As List(Of TableColumn), ByVal Values As List(Of List(Of Object))) As Boolean
        ' StepNumber goes into the error message to show how far the failing row got. 4 means
        ' Columns(cnt) failed, for example on a row longer than Columns. 6 means CDate could not
        ' parse a date. 9 means CBool could not read a boolean. 10 to 15 mean a numeric conversion
        ' failed. 17 or 18 mean a repeated column name. 20 means the write itself failed.
        Dim StepNumber As Integer = 0
        Try
            ' Collects the points of every row before the single write at the end.
            Dim Points As New List(Of DynamicInfluxRow)

            'Add Point to Database
            For Each ds As List(Of Object) In Values
                StepNumber = 1
                ' An empty row adds no point and is skipped without error.
                If ds.Count.Equals(0) Then
                    'No data
                    StepNumber = 2
                Else
                    ' cnt is the position shared by both lists, so the third element of a row goes
                    ' to Columns(2).
                    Dim cnt As Integer = 0
                    Dim point As New DynamicInfluxRow
                    StepNumber = 3
                    ' Elements are taken as String by implicit conversion, so a non-string value
                    ' is turned into text before it is parsed.
                    For Each element As String In ds
                        StepNumber = 4
                        Dim Col As TableColumn = Columns(cnt)
                        Dim Value As Object = element
                        StepNumber = 5
                        ' The literal text null, not Nothing, marks a missing value. The column is
                        ' left out of this point, and cnt still advances so later elements stay
                        ' aligned.
                        If Not element = "null" Then
                            If Col.Name.Equals("DateAndTime") Then
                                StepNumber = 6
                                ' CDate and the numeric conversions below parse with the current
                                ' culture, so date and decimal separators in the text must match
                                ' it.
                                point.Timestamp = PointTime(CDate(element))
                            Else
                                StepNumber = 7
                                ' Booleans are converted as InsertRecord does, so the field keeps
                                ' one type in the measurement.
                                Select Case Col.Type
                                    Case ClassFENREVELProperties.DataTypeDBTypes.BooleanData
                                        StepNumber = 9
                                        Value = CBool(element)
                                    Case ClassFENREVELProperties.DataTypeDBTypes.IntegerData
                                        StepNumber = 10
                                        Value = Convert.ToInt32(element)
                                    Case ClassFENREVELProperties.DataTypeDBTypes.SByteInteger
                                        StepNumber = 11
                                        Value = Convert.ToInt32(element)
                                    Case ClassFENREVELProperties.DataTypeDBTypes.ShortInteger
                                        StepNumber = 12
                                        Value = Convert.ToInt32(element)
                                    Case ClassFENREVELProperties.DataTypeDBTypes.LongInteger
                                        StepNumber = 13
                                        Value = Convert.ToInt64(element)
                                    Case ClassFENREVELProperties.DataTypeDBTypes.SingleFloatData
                                        StepNumber = 14
                                        Value = Convert.ToDouble(element)
                                    Case ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData
                                        StepNumber = 15
                                        Value = Convert.ToDouble(element)
                                End Select

                                ' For example, columns DateAndTime, temp as DoubleFloatData and
                                ' site as Indexed with the row null, 21.5, A give a point with no
                                ' timestamp set, a Double field temp of 21.5 and a tag site of A.
                                StepNumber = 16
                                If Col.Indexed = True Then
                                    StepNumber = 17
                                    point.Tags.Add(Col.Name, CStr(Value))
                                Else
                                    StepNumber = 18
                                    point.Fields.Add(Col.Name, Value)
                                End If
                            End If
                        End If
                        cnt += 1
                    Next
                    StepNumber = 19
                    ' A row whose elements were all null, or that only set the timestamp, is
                    ' dropped from the batch.
                    If (point.Fields.Count + point.Tags.Count) > 0 Then
                        Points.Add(point)
                    End If
                End If
            Next

            StepNumber = 20
            ' One write carries the whole batch; with no points, nothing is sent and the call
            ' still succeeds.
            If Points.Count > 0 Then WriteAsync(DBTable.TableName, Points).Wait()

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
            Return True
        Catch ex As Exception
            m_LastTableName = ""

            Dim Value As String = ex.Message
            Dim innerEx As Exception = ex.InnerException
            Do While innerEx IsNot Nothing
                Value &= ControlChars.CrLf & innerEx.Message
                innerEx = innerEx.InnerException
            Loop
            ' The log message includes StepNumber so it shows how far the failing row got, using
            ' the meanings listed at the top of the method.
            Dim msg As String = Me.GetType().Name & ": " & DBName & " Main Exception: Step Number: " & StepNumber.ToString & ControlChars.CrLf & Value & ControlChars.CrLf
            If Values Is Nothing Then
                msg &= "Values was null"
            Else
                Try
                    msg &= "Values String: " & Values.ToString
                Catch exi As Exception
                    msg &= "Could not convert Values to string"
                End Try
            End If

            If FENREVELLogs.m_LogTransactionsDataLog = True Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.Name Then
                    FENREVELLogs.LogCustomString(Me.Name, msg)
                End If
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, msg, False, False, "", New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords", True)
                End If
            End SyncLock

            ' Value holds the joined message chain, which callers can read after a False return.
            Last_InsertManyRecords_Error = Value
            Return False
        End Try
    End Function

    Public Overrides Function ColumnsInIndex(ByVal IndexName As String) As List(Of String)
        Dim cols As New List(Of String)
        Try
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ColumnsInIndex") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "ColumnsInIndex")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            Dim Value As String = ex.Message
            Dim innerEx As Exception = ex.InnerException
            Do While innerEx IsNot Nothing
                Value &= ControlChars.CrLf & innerEx.Message
                innerEx = innerEx.InnerException
            Loop
            If FENREVELLogs.m_LogTransactionsDataLog = True Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.Name Then
                    FENREVELLogs.LogCustomString(Me.Name, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod.Name & " Main Exception: " & Value)
                End If
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & Value, False, False, "", New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ColumnsInIndex") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "ColumnsInIndex", True)
                End If
            End SyncLock
        End Try
        Return cols
    End Function

    ''' <summary>
    ''' Describes the measurement in DBTable.TableName, which GetTable sets, as a list of columns.
    ''' Its field keys come first, with types mapped back through GetDBFieldName, and then its tag
    ''' keys with no type set. An empty name returns an empty list, and on an exception the columns
    ''' gathered so far are returned.
    ''' </summary>
    Public Overrides Function ColumnsInTable() As List(Of TableColumn)
        Dim cols As New List(Of TableColumn)
        Try
            If String.IsNullOrEmpty(DBTable.TableName) Then Return cols
            tableColumns = New List(Of TableColumn)
            Dim col As New TableColumn
            col.Name = "fieldKey"
            col.RawName = "fieldKey"
            col.Type = ClassFENREVELProperties.DataTypeDBTypes.StringData
            tableColumns.Add(col)
            col = New TableColumn
            col.Name = "fieldType"
            col.RawName = "fieldType"
            col.Type = ClassFENREVELProperties.DataTypeDBTypes.StringData
            tableColumns.Add(col)

            ' Show Field Keys returns fieldKey and fieldType for each field. The measurement name
            ' is used as stored in DBTable, without the cleaning that GetTable applies to its
            ' count query.
            Dim data As List(Of Dictionary(Of String, Object)) = ExecuteReader("Show Field Keys From " & DBTable.TableName, tableColumns)
            ' A measurement with no fields returns at once, so its tags are not listed and the
            ' ColumnsInTable flag is not cleared.
            Dim cnt = data.Count
            If cnt.Equals(0) Then
                Return cols
            End If
            For Each field As Dictionary(Of String, Object) In data
                col = New TableColumn
                col.Name = CStr(field("fieldKey"))
                col.RawName = col.Name
                ' GetDBFieldName returns the first type whose InfluxDB name matches. So float
                ' comes back as SingleFloatData even for values InsertRecord wrote from a
                ' DoubleFloat column, and integer comes back as IntegerData. A type name missing
                ' from the map makes First throw, which ends in the Catch with the fields read so
                ' far.
                col.Type = GetDBFieldName(CStr(field("fieldType")))
                cols.Add(col)
            Next

            tableColumns = New List(Of TableColumn)
            col = New TableColumn
            col.Name = "tagKey"
            col.RawName = "tagKey"
            col.Type = ClassFENREVELProperties.DataTypeDBTypes.StringData
            tableColumns.Add(col)
            ' The tag query reuses tableColumns with only tagKey; InfluxDB tag values are always
            ' strings, and the Type of these columns is left at its default.
            data = ExecuteReader("Show Tag Keys From " & DBTable.TableName, tableColumns)
            cnt = data.Count
            ' With no tags, the method returns the field columns before it reaches the flag
            ' bookkeeping.
            If cnt.Equals(0) Then
                Return cols
            End If
            For Each field As Dictionary(Of String, Object) In data
                col = New TableColumn
                col.Name = CStr(field("tagKey"))
                col.RawName = col.Name
                cols.Add(col)
            Next

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ColumnsInTable") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "ColumnsInTable")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            Dim Value As String = ex.Message
            Dim innerEx As Exception = ex.InnerException
            Do While innerEx IsNot Nothing
                Value &= ControlChars.CrLf & innerEx.Message
                innerEx = innerEx.InnerException
            Loop
            If FENREVELLogs.m_LogTransactionsDataLog = True Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.Name Then
                    FENREVELLogs.LogCustomString(Me.Name, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod.Name & " Main Exception: " & Value)
                End If
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Me.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & Value, False, False, "", New System.Diagnostics.StackFrame(0, True))

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ColumnsInTable") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "ColumnsInTable", True)
                End If
            End SyncLock
        End Try
        Return cols
    End Function

    Public Overrides Function IsColumnInTable(ByVal TableName As Object, ByVal ColumnName As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Counts the points of TableName by adding up the first count of every row in every series
    ''' that Count(*) returns; no series gives 0. The name goes into the query unchanged, and
    ''' exceptions are not handled here, so they reach the caller.
    ''' </summary>
    Public Overrides Function RowCount(ByVal TableName As String) As Integer
        Dim cnt As Integer
        ExecuteStmtAsync("Select Count(*) From " & TableName).Wait()
        For Each series As InfluxSeries(Of DynamicInfluxRow) In result.Series
            For Each Row As IInfluxRow In series.Rows
                For Each Field As KeyValuePair(Of String, Object) In Row.GetAllFields
                    ' The value goes through text and Double before Integer, so a count returned
                    ' as either a Long or a Double converts; CInt throws above Integer.MaxValue.
                    ' For example, two rows whose first counts are 120 and 80 give 200.
                    cnt += CInt(CDbl(CStr(Field.Value)))
                    Exit For
                Next
            Next
        Next
        Return cnt
    End Function
    ''' <summary>
    ''' Builds the type-to-name map once and keeps it in DBtypeProvider, so later calls return the
    ''' same dictionary. Several types share the name string, which only matters for reverse lookups
    ''' in GetDBFieldName.
    ''' </summary>
    Public Overrides Function GetDotNetToDBField() As IDictionary(Of ClassFENREVELProperties.DataTypeDBTypes, String)
        If DBtypeProvider Is Nothing Then
            DBtypeProvider = New Dictionary(Of ClassFENREVELProperties.DataTypeDBTypes, String)
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData) = "double"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.BooleanData) = "boolean"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.IntegerData) = "integer"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.StringData) = "string"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.DateTimeData) = "datetime"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.SingleFloatData) = "float"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.LongInteger) = "bigint"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.ShortInteger) = "smallint"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.SByteInteger) = "tinyint"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.NChar) = "string"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.NVarchar) = "string"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.Varchar) = "string"
        End If
        Return DBtypeProvider
    End Function

    ''' <summary>
    ''' Indexing throws KeyNotFoundException for a type that is not in the map.
    ''' </summary>
    Public Overrides Function GetDBFieldType(ByVal DBFieldType As ClassFENREVELProperties.DataTypeDBTypes) As String
        Dim t = GetDotNetToDBField()
        Return t(DBFieldType)
    End Function

    ''' <summary>
    ''' Reverse lookup by value: the first entry whose name equals DBFieldName wins, and no match
    ''' makes First throw InvalidOperationException.
    ''' </summary>
    Public Overrides Function GetDBFieldName(ByVal DBFieldName As String) As ClassFENREVELProperties.DataTypeDBTypes
        Dim t = GetDotNetToDBField()
        Return t.First(Function(v) v.Value.Equals(DBFieldName)).Key
    End Function

    ''' <summary>
    ''' Returns the instant in UTC. A Local or Unspecified value is converted by ToUniversalTime,
    ''' which treats Unspecified as local time, and a Utc value is returned unchanged.
    ''' </summary>
    Private Shared Function PointTime(ByVal dt As Date) As DateTime
        If Not dt.Kind.Equals(DateTimeKind.Utc) Then Return dt.ToUniversalTime()
        Return dt
    End Function

    ''' <summary>
    ''' Formats in UTC as year-month-day hour:minute:second with quoted separators, so the current
    ''' culture cannot change them; fractional seconds are dropped.
    ''' </summary>
    Friend Overrides Function ConvertDate(ByVal dt As Date) As String
        If Not dt.Kind.Equals(DateTimeKind.Utc) Then Return dt.ToUniversalTime().ToString("yyyy'-'MM'-'dd' 'HH':'mm':'ss")
        Return dt.ToString("yyyy'-'MM'-'dd' 'HH':'mm':'ss")
    End Function

    Private Function CheckDBExists(ByVal connectionStr As String, ByVal dbname As String) As Boolean
    End Function

    ''' <summary>
    ''' SpecifyKind only relabels the value as UTC without shifting it, so olderThanUtc must already
    ''' be in UTC, which DeleteManyRecords ensures. GetAwaiter().GetResult() blocks and rethrows the
    ''' original exception instead of an AggregateException. The local result hides the shared
    ''' field, which stays untouched; a Nothing result counts as success.
    ''' </summary>
    Friend Sub DeleteOlderThan(ByVal measurement As String, ByVal olderThanUtc As Date)
        Dim result = DBConnection _
            .DeleteOlderThanAsync(DBName, measurement, DateTime.SpecifyKind(olderThanUtc, DateTimeKind.Utc)) _
            .GetAwaiter().GetResult()

        If result IsNot Nothing AndAlso Not result.Succeeded Then
            Throw New Exception("InfluxDB DELETE from " & measurement & " failed: " & result.ErrorMessage)
        End If
    End Sub


    ''' <summary>
    ''' Stores only the first statement's result in the shared result field, so each call should
    ''' carry a single statement. ConfigureAwait(False) keeps the continuation off the caller's
    ''' context, which lets the synchronous callers block on Wait without deadlocking on a
    ''' single-threaded context.
    ''' </summary>
    Public Async Function ExecuteStmtAsync(ByVal sql As String) As Task
        result = (Await DBConnection.ReadAsync(Of DynamicInfluxRow)(DBName, sql).ConfigureAwait(False)).Results(0)
    End Function


    ''' <summary>
    ''' Writes the rows into measurement tableName of database DBName; callers block on it with
    ''' Wait.
    ''' </summary>
    Public Async Function WriteAsync(ByVal tableName As String, ByVal rows As IEnumerable(Of DynamicInfluxRow)) As Task
        Await DBConnection.WriteAsync(DBName, tableName, rows).ConfigureAwait(False)
    End Function

End Class
