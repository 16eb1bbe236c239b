' Implements the NoSQL database connection base class for an InfluxDB 2.x server, mapping its
' table-style operations onto Flux queries and line-protocol writes. Connect must run first: it
' builds the client, finds or creates the organization and bucket, and prepares m_Query, a Flux
' prefix that GetTable, RowCount, TableExists, ExecuteReader and ColumnsInTable complete with a
' quoted measurement name. Writes go through CreateRowValues, which turns one row of values into
' one line-protocol string, and through a cached asynchronous write API that InsertRecord and
' InsertManyRecords share. Most operations block on the client's tasks with Wait, log failures
' with the flattened exception chain, and set or clear a per-operation key in the shared
' m_NoSQLSystemErrors dictionary so that a recovery is reported once as OK. m_LastTableName
' remembers the last table loaded by GetTable and is cleared by writes, deletes, schema calls and
' many error paths so the next GetTable queries again.
Option Explicit On
Imports InfluxDB.Client
Imports InfluxDB.Client.Api.Domain
Imports InfluxDB.Client.Core.Flux.Domain
Imports System.Text
Imports System.Globalization

''' <summary>
''' Each instance holds one client, one organization and one bucket at a time. DBTable, filled by
''' GetTable, names the measurement used by ExecuteReader, InsertRecord, InsertManyRecords,
''' ColumnsInTable, DeleteOlderThan and DeleteManyRecords, so GetTable has to run before any of
''' them.
''' </summary>
Public Class ClassInfluxDB_V2DatabaseConnection_45
    Inherits ClassNoSQLDatabaseConnection_45


    ''' <summary>
    ''' Client created by Connect; every query, write and delete goes through it, so calling any of
    ''' those before a successful Connect fails on a null reference.
    ''' </summary>
    Private DBConnection As InfluxDBClient
    Public influxDBRetentionTime As String
    Public DateTimeFieldName As String

    Private tableColumns As List(Of TableColumn)
    ''' <summary>
    ''' Last query result from GetTable or RowCount; each call overwrites it.
    ''' </summary>
    Private tables As New List(Of FluxTable)
    ''' <summary>
    ''' Organization and bucket resolved by Connect; queries pass the organization name, and writes
    ''' and deletes target this bucket.
    ''' </summary>
    Private m_Organization As Organization = Nothing
    Private m_Bucket As Bucket = Nothing
    ''' <summary>
    ''' Flux prefix ending in "r._measurement == ". Callers append a quoted measurement name and a
    ''' closing parenthesis. Because the range starts at -1s, queries built from it only see points
    ''' written within the last second.
    ''' </summary>
    Private m_Query As String = Nothing

    ''' <summary>
    ''' Write API created on first use and reused for later writes; failed writes reset it to
    ''' Nothing so the next insert asks the client for a fresh one.
    ''' </summary>
    Private m_writeAPI As WriteApiAsync
    ''' <summary>
    ''' Cleaned name of the table GetTable last loaded; an empty string forces the next GetTable to
    ''' query again.
    ''' </summary>
    Private m_LastTableName As String = ""

    ''' <summary>
    ''' Rebuilds the connection from the given properties. On success State is Open; on any failure
    ''' State becomes ErrorOpeningDB and the exception is logged, not rethrown, so callers must
    ''' check State.
    ''' </summary>
    Public Overrides Sub Connect(dbConnProps As ClassDBConnectionProperties)
        Dim TransactionLogging As StringBuilder = New StringBuilder
        m_LastTableName = ""
        Dim LogTransactions As Boolean
        ' Transaction logging applies when it is switched on and the configured group is either
        ' empty (all databases) or this database's name; the collected text is written once at the
        ' end of Connect.
        If OASLogs.m_LogTransactionsDataLog = True Then
            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = DBName Then LogTransactions = True
        End If

        Try


            ' State and cached API objects are reset before anything else, so a partly failed
            ' reconnect never leaves a stale organization, bucket or writer in place.
            State = ConnectionStateTypes_45.Closed
            m_writeAPI = Nothing
            m_Organization = Nothing
            m_Bucket = Nothing

            ' The old client is disposed before a new one is created; Dispose errors are swallowed
            ' because the client is being replaced anyway.
            If Not DBConnection Is Nothing Then
                Try
                    DBConnection.Dispose()
                Catch ex As Exception
                End Try
                DBConnection = Nothing
            End If

            DBName = dbConnProps.Database
            BulkCopyTimeout = dbConnProps.BulkCopyTimeout
            Timeout = dbConnProps.Timeout
            NumberOfRetries = dbConnProps.NumberOfRetries
            ReconnectTime = dbConnProps.ReconnectTime

            If LogTransactions Then
                TransactionLogging.AppendLine("Connect:")
            End If

            ' See if we are dealing with v1 style interface connection.
            If Not String.IsNullOrEmpty(dbConnProps.UserId) AndAlso Not String.IsNullOrEmpty(dbConnProps.Password) Then
                ' A user name and password, both non-empty, select the username/password overload;
                ' otherwise the access key is used as a token. Passing only one of the two
                ' credentials falls through to the token path.
                DBConnection = InfluxDBClientFactory.Create(dbConnProps.Host, dbConnProps.UserId, dbConnProps.Password.ToCharArray())
            Else
                DBConnection = InfluxDBClientFactory.Create(dbConnProps.Host, dbConnProps.AccessKeyId)
            End If

            If LogTransactions Then
                If DBConnection Is Nothing Then
                    TransactionLogging.AppendLine(" *** DBConnection is null")
                Else
                    TransactionLogging.AppendLine(" DBConnection is created")
                End If
            End If

            ' see if organization exists... if it does not, create it... otherwise, reuse it.
            Dim orgsTask As Task(Of List(Of Organization)) = DBConnection.GetOrganizationsApi().FindOrganizationsAsync()
            If LogTransactions Then
                TransactionLogging.AppendLine(" List of organizations obtained.")
            End If
            ' Reading Result blocks until the organization list arrives. Names are compared with
            ' String.Equals, so the match is ordinal and case-sensitive; the first match wins.
            For Each org As Organization In orgsTask.Result
                If org.Name.Equals(dbConnProps.Organization) Then
                    m_Organization = org
                    If LogTransactions Then
                        TransactionLogging.AppendLine(" Organzation found within list.")
                    End If
                    Exit For
                End If
            Next

            ' When no organization matches, one is created with the configured name and used from
            ' then on.
            If m_Organization Is Nothing Then
                If LogTransactions Then
                    TransactionLogging.AppendLine(" *** Organzation was not found, creating from Org defined in configuration.")
                End If
                Dim orgTask As Task(Of Organization) = DBConnection.GetOrganizationsApi().CreateOrganizationAsync(dbConnProps.Organization)
                orgTask.Wait()
                m_Organization = orgTask.Result
            End If
            ' State turns Open once the organization is known, before the bucket step; if the
            ' bucket step then throws, the Catch moves State to ErrorOpeningDB.
            State = ConnectionStateTypes_45.Open

            ' See if bucket exists within the organization... if it does not, create it... otherwise, reuse it.
            Dim bucketTask As Task(Of List(Of Bucket)) = DBConnection.GetBucketsApi().FindBucketsAsync(Nothing, 100)
            bucketTask.Wait()

            ' The bucket search asks for at most 100 buckets. A match on the configured database
            ' name, compared case-sensitively, reuses that bucket and builds m_Query from its
            ' name.
            For Each bkt In bucketTask.Result
                If LogTransactions Then
                    TransactionLogging.AppendLine(" Bucket: " & bkt.Name)
                End If
                If bkt.Name.Equals(dbConnProps.Database) Then
                    m_Bucket = bkt
                    m_Query = String.Format("from(bucket: ""{0}"") |> range(start: -1s) |> filter(fn: (r) => r._measurement == ", m_Bucket.Name)
                    If LogTransactions Then
                        TransactionLogging.AppendLine(" Bucket found.")
                    End If
                    Exit For
                End If
            Next
            If m_Bucket Is Nothing Then
                If LogTransactions Then
                    TransactionLogging.AppendLine(" Bucket was not found, creating bucket.")
                End If
                Dim bkt As Bucket
                With dbConnProps
                    ' The retention text is a number followed by a unit suffix and is converted to
                    ' seconds. For example "12h" gives 12*3600 = 43200 and "90d" gives 90*86400 =
                    ' 7776000. A suffix not listed here keeps the default of 2592000 seconds.
                    Dim originalRetentionTime As Integer = 2592000  '30 days
                    Try
                        If .RetentionTime.EndsWith("s") Then
                            originalRetentionTime = Convert.ToInt32(.RetentionTime.Replace("s", ""))

                        ' "min" is tested before "m", so "5min" gives 300 seconds and does not
                        ' fall into the month branch.
                        ElseIf .RetentionTime.EndsWith("min") Then
                            originalRetentionTime = Convert.ToInt32(.RetentionTime.Replace("min", "")) * 60

                        ElseIf .RetentionTime.EndsWith("h") Then
                            originalRetentionTime = Convert.ToInt32(.RetentionTime.Replace("h", "")) * 60 * 60

                        ElseIf .RetentionTime.EndsWith("d") Then
                            originalRetentionTime = Convert.ToInt32(.RetentionTime.Replace("d", "")) * 60 * 60 * 24

                        ElseIf .RetentionTime.EndsWith("w") Then
                            originalRetentionTime = Convert.ToInt32(.RetentionTime.Replace("w", "")) * 60 * 60 * 24 * 7

                        ' Months count as 30.4375 days and years, below, as 365.25 days, computed
                        ' in Double and rounded by CInt: "2m" gives 2*86400*30.4375 = 5259600
                        ' seconds.
                        ElseIf .RetentionTime.EndsWith("m") Then
                            originalRetentionTime = CInt(Convert.ToInt32(.RetentionTime.Replace("m", "")) * 60 * 60 * 24 * 30.4375)

                        ElseIf .RetentionTime.EndsWith("y") Then
                            originalRetentionTime = CInt(Convert.ToInt32(.RetentionTime.Replace("y", "")) * 60 * 60 * 24 * 365.25)

                        ' "INF" maps to the largest Integer. Parse errors and overflows such as
                        ' "30000d" (2592000000 seconds, above Integer.MaxValue) are caught by the
                        ' empty Catch below and leave the default in place.
                        ElseIf .RetentionTime.Equals("INF") Then
                            originalRetentionTime = Integer.MaxValue

                        End If
                    Catch ex As Exception
                    End Try
                    ' New buckets get a single expire rule of the computed number of seconds.
                    Dim brr = New BucketRetentionRules(BucketRetentionRules.TypeEnum.Expire, originalRetentionTime)

                    Dim newbucketTask As Task(Of Bucket) = DBConnection.GetBucketsApi().CreateBucketAsync(dbConnProps.Database, brr, m_Organization)
                    newbucketTask.Wait()
                    ' m_Query is built from the configured database name here; it is the same text
                    ' as for a found bucket because the bucket was created with that name.
                    m_Query = String.Format("from(bucket: ""{0}"") |> range(start: -1s) |> filter(fn: (r) => r._measurement == ", dbConnProps.Database)
                    bkt = newbucketTask.Result
                End With
                m_Bucket = bkt
                If LogTransactions Then
                    If m_Bucket Is Nothing Then
                        TransactionLogging.AppendLine(" *** Bucket is null.")
                    Else
                        TransactionLogging.AppendLine(" Bucket is created successfully.")
                    End If
                End If
            End If
        Catch Ex As Exception
            ' Connection failures clear the table cache and mark State so callers can tell the
            ' connection is unusable.
            m_LastTableName = ""
            State = ConnectionStateTypes_45.ErrorOpeningDB
            Dim ErrMess As String = Ex.Message
            Dim ex2 As Exception = Ex.InnerException
            ' Blocking calls wrap failures in AggregateException; joining every inner message with
            ' line breaks keeps the real cause visible in the log.
            While Not ex2 Is Nothing
                ErrMess = ErrMess & vbCrLf & ex2.Message
                ex2 = ex2.InnerException
            End While
            If LogTransactions Then
                TransactionLogging.AppendLine(" *** Main Exception: " & ErrMess)
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, Me.GetType().Name & ": " & DBName & " Main Exception: " & ErrMess, False, False, "", New StackFrame(0, True))
            ' The key is added only once, so repeated connect failures do not stack entries in the
            ' shared dictionary.
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DatabaseConnection1", True)
                End If
            End SyncLock
        End Try
        ' The collected transaction text is logged whether Connect succeeded or failed.
        If LogTransactions = True Then
            OASLogs.LogCustomString(DBName, TransactionLogging.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Disposes the client and drops the cached writer. Dispose errors are ignored, and State
    ''' always ends as Closed.
    ''' </summary>
    Public Overrides Sub CloseConnection()

        Try
            If Not DBConnection Is Nothing Then
                DBConnection.Dispose()
            End If
        Catch ex As Exception
        End Try
        m_writeAPI = Nothing
        m_LastTableName = ""
        State = ConnectionStateTypes_45.Closed
    End Sub

    ''' <summary>
    ''' Loads the given measurement into DBTable and stores the record count of the first returned
    ''' table in DBTableRecordCount. Limit is not used in the query. Failures are logged and
    ''' flagged, not thrown.
    ''' </summary>
    Public Overrides Sub GetTable(TableName As String, Optional Limit As Integer = 1)

        Try
            ' Shortcut when the same table is asked for again. The comparison uses the name as
            ' passed, while m_LastTableName holds the cleaned name, so the shortcut fires only for
            ' names that cleaning leaves unchanged.
            If m_LastTableName <> "" AndAlso TableName = m_LastTableName Then Return

            ' Cleaning happens before DBTable is rebuilt, so DBTable.TableName, which later
            ' queries and writes use, is always the cleaned name.
            TableName = CleanLoggingGroup(TableName)
            DBTable = New DataTable
            DBTable.TableName = TableName
            DBTableRecordCount = 0
            ' first let's query the database and see if the measurement exists (table name)
            Dim table = DBConnection.GetQueryApi().QueryAsync(m_Query & """" & OASDataLog.CleanDBFieldName(TableName, True, DBProviderTypes.InfluxDB, True, False, ModuleCommon.CleanDBFieldTypes.CleanWithoutWrap) & """)", m_Organization.Name, New Threading.CancellationToken())
            ' The query only covers the last second of data (see m_Query), so a measurement with
            ' no recent points gives an empty table list and a count of 0.
            table.Wait()
            tables = table.Result
            ' Only the first Flux table's records are counted; other tables, one per field or tag
            ' set, are not added.
            If tables.Count > 0 Then
                DBTableRecordCount += tables(0).Records.Count
            End If
            ' A success clears a previously flagged GetTable error and logs a single OK entry;
            ' later successes find no key and log nothing.
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_GetTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_GetTable")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.OK, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
            ' The cache is set only after a successful query, so a failed load is retried on the
            ' next call.
            m_LastTableName = TableName
        Catch Ex As Exception
            Dim ErrMess As String = Ex.Message
            Dim ex2 As Exception = Ex.InnerException
            While Not ex2 Is Nothing
                ErrMess = ErrMess & vbCrLf & ex2.Message
                ex2 = ex2.InnerException
            End While
            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = DBName Then OASLogs.LogCustomString(DBName, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod().Name & " Main Exception: " & ErrMess)
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, Me.GetType().Name & ": " & DBName & " Main Exception: " & ErrMess, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_GetTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_GetTable", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Counts records of the first table returned by the last-second query for TableName. TableName
    ''' is used as given, without CleanLoggingGroup. Any error returns 0 and clears the table cache.
    ''' </summary>
    Public Overrides Function RowCount(TableName As String) As Integer
        Try
            Dim queryTask = DBConnection.GetQueryApi().QueryAsync(m_Query & """" & TableName & """)", m_Organization.Name, New Threading.CancellationToken())
            queryTask.Wait()
            tables = queryTask.Result
            If tables.Count > 0 Then
                Return tables(0).Records.Count
            Else
                Return 0
            End If
        Catch Ex As Exception
            ' Errors here are logged under the fixed group "ClassNoSQLDatabaseConnection" rather
            ' than this database's name, and no error key is flagged.
            m_LastTableName = ""
            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection" Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", Ex, "")
                End If
            End If
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Turns Flux tables into rows, one per record of the first table. Precondition: every table
    ''' has at least as many records as the first one, because record index is used across all
    ''' tables.
    ''' </summary>
    Public Overrides Function GetTableData(TableData As Object, Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))
        Dim Table As New List(Of Dictionary(Of String, Object))
        Dim FieldData As Dictionary(Of String, Object) = Nothing
        Dim FluxTables As List(Of FluxTable) = CType(TableData, List(Of FluxTable))

        For index = 0 To FluxTables(0).Records.Count - 1
            FieldData = New Dictionary(Of String, Object)
            For i = 0 To Columns.Count - 1
                ' Indexed columns are read from the record by name, since tags appear as columns
                ' on each record.
                If Columns(i).Indexed Then
                    FieldData.Add(Columns(i).Name, FluxTables(0).Records(index).GetValueByKey(Columns(i).Name))
                Else
                    ' The "time" column comes from the record timestamp rather than a field value.
                    If Columns(i).Name.Equals("time") Then
                        FieldData.Add(Columns(i).Name, FluxTables(0).Records(index).GetTime)
                    Else
                        ' Each field lives in its own Flux table, so every table is searched for a
                        ' record at the same index whose field name equals the column and whose
                        ' time equals the first table's time. A column with no such record is left
                        ' out of the row.
                        For t = 0 To FluxTables.Count - 1
                            If Columns(i).Name.Equals(FluxTables(t).Records(index).GetField) Then
                                If FluxTables(0).Records(index).GetTime.Equals(FluxTables(t).Records(index).GetTime) Then
                                    FieldData.Add(Columns(i).Name, FluxTables(t).Records(index).GetValue)
                                End If
                            End If
                        Next
                    End If
                End If
            Next
            Table.Add(FieldData)
        Next
        ' DBTableRecordCount is set to the first table's record count, matching the number of rows
        ' returned.
        DBTableRecordCount = FluxTables(0).Records.Count
        Return Table
    End Function

    ''' <summary>
    ''' Only remembers the columns; nothing is sent to the server because InfluxDB creates a
    ''' measurement on its first write. The cache is cleared so the next GetTable queries again.
    ''' </summary>
    Public Overrides Sub CreateTable(TableName As String, Columns As List(Of TableColumn))

        m_LastTableName = ""
        Try
            tableColumns = Columns

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_CreateTable")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.OK, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch Ex As Exception
            Dim ErrMess As String = Ex.Message
            Dim ex2 As Exception = Ex.InnerException
            While Not ex2 Is Nothing
                ErrMess = ErrMess & vbCrLf & ex2.Message
                ex2 = ex2.InnerException
            End While
            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = DBName Then OASLogs.LogCustomString(DBName, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod().Name & " Main Exception: " & ErrMess)
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, Me.GetType().Name & ": " & DBName & " Main Exception: " & ErrMess, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_CreateTable", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the last-second query for the cleaned name returns any table. It has no
    ''' Try block, so query or connection failures reach the caller.
    ''' </summary>
    Public Overrides Function TableExists(TableName As String) As Boolean

        TableName = CleanLoggingGroup(TableName)

        ' first let's query the database and see if the measurement exists (table name)
        Dim queryTask = DBConnection.GetQueryApi().QueryAsync(m_Query & """" & TableName & """)", m_Organization.Name, New Threading.CancellationToken())
        queryTask.Wait()
        ' An empty result also clears the cache, so a later GetTable does not reuse data for a
        ' measurement that was not found.
        If queryTask.Result.Count > 0 Then
            Return True
        Else
            m_LastTableName = ""
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sends nothing to the server; its only effects are clearing the table cache and clearing a
    ''' flagged AddColumns error.
    ''' </summary>
    Public Overrides Sub AddColumns(Columns As List(Of TableColumn))

        'For influxdb, we don't have to alter the tables that already exists... we just need to see if they are created then insert new data.
        m_LastTableName = ""
        Try
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_AddColumns") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_AddColumns")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.OK, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch Ex As Exception
            Dim ErrMess As String = Ex.Message
            Dim ex2 As Exception = Ex.InnerException
            While Not ex2 Is Nothing
                ErrMess = ErrMess & vbCrLf & ex2.Message
                ex2 = ex2.InnerException
            End While
            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = DBName Then OASLogs.LogCustomString(DBName, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod().Name & " Main Exception: " & ErrMess)
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, Me.GetType().Name & ": " & DBName & " Main Exception: " & ErrMess, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_AddColumns") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_AddColumns", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Waits on ExecuteStmtAsync and returns True unless that throws; on failure it logs, flags
    ''' ExecuteStatement and returns False.
    ''' </summary>
    Public Overrides Function ExecuteStmt(SQLCmd As String) As Boolean
        Try
            ExecuteStmtAsync(SQLCmd).Wait()
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteStatement") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ExecuteStatement")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.OK, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
            Return True
        Catch Ex As Exception
            m_LastTableName = ""
            Dim ErrMess As String = Ex.Message
            Dim ex2 As Exception = Ex.InnerException
            While Not ex2 Is Nothing
                ErrMess = ErrMess & vbCrLf & ex2.Message
                ex2 = ex2.InnerException
            End While
            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = DBName Then OASLogs.LogCustomString(DBName, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod().Name & " Main Exception: " & ErrMess)
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, Me.GetType().Name & ": " & DBName & " Main Exception: " & ErrMess, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteStatement") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ExecuteStatement", True)
                End If
            End SyncLock
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reads rows from a measurement, returning the first (oldest) `limit` records.
    ''' </summary>
    ''' <param name="measurement">The name of the measurement to read from.</param>
    ''' <param name="limit">The maximum number of records to return.</param>
    ''' <returns>List of rows as Dictionary(Of String, Object).</returns>
    Friend Function ReadRows(measurement As String, limit As Integer) As List(Of Dictionary(Of String, Object))
        ' Returns the oldest limit points of a measurement, each as a dictionary copied from the
        ' record values. An empty list means no data; Nothing means the query failed.
        Dim resultList As New List(Of Dictionary(Of String, Object))
        Try
            ' Flux query: group, sort, and limit
            Dim flux = "from(bucket: """ & DBName & """) " &
                "|> range(start: 0) " &
                "|> filter(fn: (r) => r._measurement == """ & FluxString(measurement) & """) " &
                "|> pivot(rowKey: [""_time""], columnKey: [""_field""], valueColumn: ""_value"") " &
                "|> group() " &
                "|> sort(columns: [""_time""])"
            ' A limit of zero or less adds no limit stage and returns every point. The number is
            ' written with the invariant culture so the Flux text stays plain digits.
            If limit > 0 Then
                flux &= " |> limit(n: " & limit.ToString(CultureInfo.InvariantCulture) & ")"
            End If

            Dim queryTask As Task(Of List(Of FluxTable)) = DBConnection.GetQueryApi().QueryAsync(flux, m_Organization.Name)
            queryTask.Wait()

            For Each fluxTbl As FluxTable In queryTask.Result
                For Each record As FluxRecord In fluxTbl.Records
                    ' Each row is a new dictionary copied from the record's values, including Flux
                    ' columns such as _time and _measurement as well as the pivoted field columns.
                    resultList.Add(New Dictionary(Of String, Object)(record.Values))
                Next
            Next
        Catch Ex As Exception
            Dim ErrMess As String = Ex.Message
            Dim ex2 As Exception = Ex.InnerException
            While Not ex2 Is Nothing
                ErrMess = ErrMess & vbCrLf & ex2.Message
                ex2 = ex2.InnerException
            End While
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, Me.GetType().Name & ": " & DBName & " Main Exception: " & ErrMess, False, False, "", New StackFrame(0, True))
            Return Nothing
        End Try
        Return resultList
    End Function

    ''' <summary>
    ''' Runs the last-second query against the measurement in DBTable, not against SQLCmd itself;
    ''' SQLCmd only supplies an optional row limit through ParseTableName. Rows are shaped by
    ''' GetTableData using Columns.
    ''' </summary>
    Public Overrides Function ExecuteReader(SQLCmd As String, Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))
        Dim Table As New List(Of Dictionary(Of String, Object))
        Try
            Dim UpdatedQuery As String = m_Query
            Dim tbl As String = Nothing
            Dim num As Integer = 0
            ' ParseTableName fills tbl and num from SQLCmd; only num is used afterwards.
            ParseTableName(SQLCmd, tbl, num)
            ' A positive num inserts a limit stage before the filter. With num 10 the prefix reads
            ' "... |> range(start: -1s) |> limit(n:10) |> filter(...)".
            If num > 0 Then UpdatedQuery = UpdatedQuery.Replace("|> filter", "|> limit(n:" & num.ToString & ") |> filter")
            ' first let's query the database and see if the measurement exists (table name)
            Dim queryTask = DBConnection.GetQueryApi().QueryAsync(UpdatedQuery & """" & DBTable.TableName & """)", m_Organization.Name, New Threading.CancellationToken())

            queryTask.Wait()
            ' No tables returns an empty list without touching the error flag.
            If queryTask.Result.Count.Equals(0) Then
                Return New List(Of Dictionary(Of String, Object))
            Else
                SyncLock m_NoSQLSystemErrors
                    If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteReader") Then
                        m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ExecuteReader")
                        OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.OK, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                    End If
                End SyncLock
                ' GetTableData also updates DBTableRecordCount to the number of returned rows.
                Return GetTableData(queryTask.Result, Columns)
            End If

        Catch Ex As Exception
            m_LastTableName = ""
            Dim ErrMess As String = Ex.Message
            Dim ex2 As Exception = Ex.InnerException
            While Not ex2 Is Nothing
                ErrMess = ErrMess & vbCrLf & ex2.Message
                ex2 = ex2.InnerException
            End While
            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = DBName Then OASLogs.LogCustomString(DBName, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod().Name & " Main Exception: " & ErrMess)
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, Me.GetType().Name & ": " & DBName & " Main Exception: " & ErrMess, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteReader") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ExecuteReader", True)
                End If
            End SyncLock
        End Try
        ' Reached only after an exception, so errors and empty results both give an empty list.
        Return New List(Of Dictionary(Of String, Object))

    End Function

    ''' <summary>
    ''' Returns the points of a measurement between two times, one dictionary per timestamp, holding
    ''' the requested columns plus an optional time entry under dateKey. Errors are logged and give
    ''' the rows gathered so far.
    ''' </summary>
    Friend Function ReadHistory(measurement As String, windowStart As DateTime?, windowEnd As DateTime?, columns As List(Of TableColumn), dateKey As String) As List(Of Dictionary(Of String, Object))
        Dim data As New List(Of Dictionary(Of String, Object))
        Try
            Dim startString As String = "0"
            Dim stopString As String = "now()"
            ' Both bounds must be given to narrow the window; with either one missing the whole
            ' history from epoch to now() is read.
            If windowStart.HasValue AndAlso windowEnd.HasValue Then
                startString = windowStart.Value.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ", Globalization.CultureInfo.InvariantCulture)
                ' Flux range excludes its stop time, so one tick is added to make windowEnd
                ' inclusive: an end of 12:00:00.0000000 UTC becomes a stop of 12:00:00.0000001.
                ' Both bounds are converted to UTC and written with seven fraction digits and a Z.
                stopString = windowEnd.Value.ToUniversalTime().AddTicks(1).ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ", Globalization.CultureInfo.InvariantCulture)
            End If
            Dim flux = "from(bucket: """ & DBName & """) " &
                "|> range(start: " & startString & ", stop: " & stopString & ") " &
                "|> filter(fn: (r) => r._measurement == """ & FluxString(measurement) & """) " &
                "|> pivot(rowKey: [""_time""], columnKey: [""_field""], valueColumn: ""_value"") " &
                "|> group() " &
                "|> sort(columns: [""_time""])"
            Dim queryTask As Task(Of List(Of FluxTable)) = DBConnection.GetQueryApi().QueryAsync(flux, m_Organization.Name)
            queryTask.Wait()
            For Each fluxTbl As FluxTable In queryTask.Result
                For Each record As FluxRecord In fluxTbl.Records
                    ' Add a new dictionary to data
                    Dim tagData = New Dictionary(Of String, Object)
                    ' The record time goes into the row in local time under dateKey. An empty
                    ' dateKey or a record without time leaves it out.
                    Dim RecTime = record.GetTimeInDateTime

                    ' Add dateKey if present
                    If dateKey <> "" AndAlso RecTime.HasValue Then tagData(dateKey) = RecTime.Value.ToLocalTime
                    ' Add all columns
                    For Each col In columns
                        ' A column named like dateKey keeps the time value, and columns whose
                        ' value is Nothing are left out, so rows can hold fewer keys than columns.
                        If Not tagData.ContainsKey(col.Name) Then
                            Dim val = record.GetValueByKey(col.Name)
                            If Not val Is Nothing Then tagData.Item(col.Name) = val
                        End If
                    Next
                    data.Add(tagData)
                Next
            Next
        Catch Ex As Exception
            Dim ErrMess As String = Ex.Message
            Dim ex2 As Exception = Ex.InnerException
            While Not ex2 Is Nothing
                ErrMess = ErrMess & vbCrLf & ex2.Message
                ex2 = ex2.InnerException
            End While
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, Me.GetType().Name & ": " & DBName & " Main Exception: " & ErrMess, False, False, "", New StackFrame(0, True))
        End Try
        Return data
    End Function

    ''' <summary>
    ''' Always returns False; there are no stored procedures to run.
    ''' </summary>
    Public Overrides Function ExecuteStoredProc(Record As List(Of TableColumn)) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns the newest point of a measurement as a copied dictionary of record values, or
    ''' Nothing when the measurement has no points or the query fails.
    ''' </summary>
    Friend Function ReadLatestRow(measurement As String) As Dictionary(Of String, Object)
        Try
            ' Sorting by time descending before limit(n: 1) makes the single kept row the latest
            ' one, across all series merged by group().
            Dim flux = "from(bucket: """ & FluxString(DBName) & """) " &
                "|> range(start: 0) " &
                "|> filter(fn: (r) => r._measurement == """ & FluxString(measurement) & """) " &
                "|> pivot(rowKey: [""_time""], columnKey: [""_field""], valueColumn: ""_value"") " &
                "|> group() " &
                "|> sort(columns: [""_time""], desc: true) " &
                "|> limit(n: 1)"
            Dim queryTask As Task(Of List(Of FluxTable)) = DBConnection.GetQueryApi().QueryAsync(flux, m_Organization.Name)
            queryTask.Wait()
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ReadLatestRow") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ReadLatestRow")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.OK, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

            ' The first table that has any records supplies the result; an empty result set falls
            ' through to Nothing.
            For Each fluxTbl As FluxTable In queryTask.Result
                If fluxTbl.Records.Count > 0 Then
                    Return New Dictionary(Of String, Object)(fluxTbl.Records(0).Values)
                End If
            Next
        Catch Ex As Exception
            Dim ErrMess As String = Ex.Message
            Dim ex2 As Exception = Ex.InnerException
            While Not ex2 Is Nothing
                ErrMess = ErrMess & vbCrLf & ex2.Message
                ex2 = ex2.InnerException
            End While
            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = DBName Then OASLogs.LogCustomString(DBName, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod().Name & " Main Exception: " & ErrMess)
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, Me.GetType().Name & ": " & DBName & " Main Exception: " & ErrMess, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ReadLatestRow") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ReadLatestRow", True)
                End If
            End SyncLock
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Escapes text for a double-quoted Flux string. Backslashes are doubled before quotes are
    ''' escaped, so the backslash added in front of a quote is not doubled again: a"b\c becomes
    ''' a\"b\\c.
    ''' </summary>
    Private Shared Function FluxString(value As String) As String
        Return value.Replace("\", "\\").Replace("""", "\""")
    End Function

    ''' <summary>
    ''' Sends nothing to the server; it only clears a flagged DropIndex error and logs OK once.
    ''' </summary>
    Public Overrides Sub DropIndex(IndexName As String)
        'NO Index for InfluxDB at this time
        Try
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DropIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_DropIndex")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.OK, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch Ex As Exception
            m_LastTableName = ""
            Dim ErrMess As String = Ex.Message
            Dim ex2 As Exception = Ex.InnerException
            While Not ex2 Is Nothing
                ErrMess = ErrMess & vbCrLf & ex2.Message
                ex2 = ex2.InnerException
            End While
            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = DBName Then OASLogs.LogCustomString(DBName, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod().Name & " Main Exception: " & ErrMess)
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, Me.GetType().Name & ": " & DBName & " Main Exception: " & ErrMess, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DropIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DropIndex", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Same as DropIndex: no server call, only the CreateIndex error flag is cleared.
    ''' </summary>
    Public Overrides Sub CreateIndex(IndexName As String, Unique As Boolean, Keys As String)
        Try
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_CreateIndex")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.OK, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch Ex As Exception
            m_LastTableName = ""
            Dim ErrMess As String = Ex.Message
            Dim ex2 As Exception = Ex.InnerException
            While Not ex2 Is Nothing
                ErrMess = ErrMess & vbCrLf & ex2.Message
                ex2 = ex2.InnerException
            End While
            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = DBName Then OASLogs.LogCustomString(DBName, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod().Name & " Main Exception: " & ErrMess)
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, Me.GetType().Name & ": " & DBName & " Main Exception: " & ErrMess, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_CreateIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_CreateIndex", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' ParseTableName fills DBTableComplete from Query; the return value is the record count before
    ''' the delete minus the count after it, both from RowCount.
    ''' </summary>
    Public Overrides Function DeleteRecord(Query As String) As Integer
        'Format is measurement,tag(s) where _measurement="measurement" AND tags="tag"
        Try
            m_LastTableName = ""
            Dim num As Integer = 0
            Dim str As String = ""
            ParseTableName(Query, DBTableComplete, num)
            DBTableRecordCount = RowCount(DBTableComplete)
            Dim deleteTask As Task = DBConnection.GetDeleteApi().Delete(Date.Now, Date.Now, str, m_Bucket, m_Organization)
            deleteTask.Wait()
        Catch Ex As Exception
            Dim ErrMess As String = Ex.Message
            Dim ex2 As Exception = Ex.InnerException
            While Not ex2 Is Nothing
                ErrMess = ErrMess & vbCrLf & ex2.Message
                ex2 = ex2.InnerException
            End While
            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = DBName Then OASLogs.LogCustomString(DBName, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod().Name & " Main Exception: " & ErrMess)
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, Me.GetType().Name & ": " & DBName & " Main Exception: " & ErrMess, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteRecord") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DeleteRecord", True)
                End If
            End SyncLock
        End Try
        Return DBTableRecordCount - RowCount(DBTableComplete)
    End Function


    ''' <summary>
    ''' Deletes all records in the measurement that have a time earlier than the given datetime (UTC).
    ''' </summary>
    ''' <param name="olderThanUtc">UTC datetime. All records earlier than this will be deleted.</param>
    Friend Sub DeleteOlderThan(olderThanUtc As DateTime)
        ' Deletes every point of the DBTable measurement from epoch up to olderThanUtc.
        ' SpecifyKind relabels the value as UTC without converting it, so a local time passed in
        ' is read as UTC. There is no Try block, so failures reach the caller.
        Dim deleteApi = DBConnection.GetDeleteApi()
        Dim deleteTask As Task = deleteApi.Delete(
        New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc),
        DateTime.SpecifyKind(olderThanUtc, DateTimeKind.Utc),
        "_measurement=""" & DBTable.TableName & """",
        m_Bucket,
        m_Organization)
        deleteTask.Wait()
    End Sub

    ''' <summary>
    ''' Deletes points of the DBTable measurement from epoch up to myDateTime and returns the record
    ''' count before minus the count after, both from RowCount. Failures are logged and flagged, and
    ''' the count difference is still returned.
    ''' </summary>
    Public Overrides Function DeleteManyRecords(Field As String, myDateTime As Date) As Integer
        'Format is measurement,tag(s) where _measurement="measurement" AND tags="tag"
        Try
            m_LastTableName = ""
            DBTableRecordCount = RowCount(DBTableComplete)
            Dim deleteTask As Task = DBConnection.GetDeleteApi().Delete(New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc), myDateTime, "_measurement=""" & DBTable.TableName & """", m_Bucket, m_Organization)
            deleteTask.Wait()
        Catch Ex As Exception
            Dim ErrMess As String = Ex.Message
            Dim ex2 As Exception = Ex.InnerException
            While Not ex2 Is Nothing
                ErrMess = ErrMess & vbCrLf & ex2.Message
                ex2 = ex2.InnerException
            End While
            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = DBName Then OASLogs.LogCustomString(DBName, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod().Name & " Main Exception: " & ErrMess)
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, Me.GetType().Name & ": " & DBName & " Main Exception: " & ErrMess, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteManyRecords") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DeleteManyRecords", True)
                End If
            End SyncLock
        End Try
        Return DBTableRecordCount - RowCount(DBTableComplete)
    End Function

    ''' <summary>
    ''' Writes one row to the DBTable measurement. Returns True when the point was written or when
    ''' the row had no fields to write; returns False after logging, flagging InsertRecord and
    ''' storing the message in Last_InsertRecord_Error.
    ''' </summary>
    Public Overrides Function InsertRecord(Record As List(Of TableColumn)) As Boolean
        Dim rVals As List(Of String) = New List(Of String)
        Try
            Dim rowObjs As List(Of Object) = New List(Of Object)
            For Each kvp In Record
                ' DateTime values stay typed so CreateRowValues can read the timestamp; every
                ' other value becomes its string form, and a Nothing value converts to an empty or
                ' null string that CreateRowValues skips.
                rowObjs.Add(If(TypeOf kvp.Value Is DateTime, kvp.Value, CStr(kvp.Value)))
            Next

            Dim Rv As String = CreateRowValues(DBTable.TableName, Record, rowObjs)
            ' A row without any field cannot form a valid line, so it is treated as success
            ' without contacting the server.
            If Rv Is Nothing Then Return True
            rVals.Add(Rv)

            ' The writer is created lazily and reused across calls; InsertManyRecords shares the
            ' same field.
            If m_writeAPI Is Nothing Then m_writeAPI = DBConnection.GetWriteApiAsync()
            Dim writeTask As Task = m_writeAPI.WriteRecordsAsync(rVals, WritePrecision.Ns, m_Bucket.Name, m_Organization.Name, Nothing)
            writeTask.Wait()
            ' A write that did not complete drops the cached writer so the next call builds a
            ' fresh one, and records the task's exception message.
            If Not writeTask.Status.Equals(TaskStatus.RanToCompletion) Then
                Dim ErrMess As String = writeTask.Exception.Message
                m_writeAPI = Nothing
                If OASLogs.m_LogTransactionsDataLog = True Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = DBName Then OASLogs.LogCustomString(DBName, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod().Name & " WriteRecordsAsync: " & ErrMess)
                End If
                OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, Me.GetType().Name & ": " & DBName & " WriteRecordsAsync: " & ErrMess, False, False, "", New StackFrame(0, True))
                SyncLock m_NoSQLSystemErrors
                    If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertRecord") Then
                        m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_InsertRecord", True)
                    End If
                End SyncLock
                Last_InsertRecord_Error = ErrMess
                Return False
            Else
                SyncLock m_NoSQLSystemErrors
                    If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertRecord") Then
                        m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_InsertRecord")
                        OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.OK, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                    End If
                End SyncLock
            End If

            Return True
        Catch Ex As Exception
            m_LastTableName = ""
            ' Exceptions, including the AggregateException thrown by Wait when the write fails,
            ' also drop the writer and clear the table cache.
            m_writeAPI = Nothing
            Dim ErrMess As String = Ex.Message
            Dim ex2 As Exception = Ex.InnerException
            While Not ex2 Is Nothing
                ErrMess = ErrMess & vbCrLf & ex2.Message
                ex2 = ex2.InnerException
            End While
            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = DBName Then OASLogs.LogCustomString(DBName, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod().Name & " Main Exception: " & ErrMess)
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, Me.GetType().Name & ": " & DBName & " Main Exception: " & ErrMess, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertRecord") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_InsertRecord", True)
                End If
            End SyncLock
            Last_InsertRecord_Error = ErrMess
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a string of values for each measurement.
    ''' </summary>
    ''' <param name="TableName">Name of Measurement</param>
    ''' <param name="Columns">List of Columns... includes DateAndTime as required for influxdb, so no need to add another column during call.</param>
    ''' <param name="Record">List of Values... should match column count + 1 for DateAndTime</param>
    Private Function CreateRowValues(TableName As String, Columns As List(Of TableColumn), Record As List(Of Object)) As String
        ' Builds one line-protocol line: "measurement,tag=value ... field=value,... timestamp".
        ' Record drives the loop, so Columns needs at least as many entries as Record. Returns
        ' Nothing when no field was produced, and the callers skip such rows.
        Dim TimeInTicks As Long = 0
        Dim sbTags As New StringBuilder()
        Dim sbFields As New StringBuilder()
        Dim sbEscaped As New StringBuilder()

        For columnIndex = 0 To Record.Count - 1
            ' The DateAndTime column, if typed DateTime, becomes the point's timestamp instead of
            ' a field or tag.
            If Columns(columnIndex).Name.Equals("DateAndTime") AndAlso Columns(columnIndex).Type.Equals(ClassOASProperties.DataTypeDBTypes.DateTimeData) Then
                TimeInTicks = ToUnixEpochDate(Convert.ToDateTime(Record(columnIndex)))
            ElseIf Not String.IsNullOrEmpty(CStr(Record(columnIndex))) Then
                ' LogGroup and indexed columns become tags. Each tag starts with a comma, which
                ' directly follows the measurement name, and both key and value are escaped.
                If Columns(columnIndex).Name.Equals("LogGroup") OrElse Columns(columnIndex).Indexed Then
                    ' escape commans, equals and spaces...
                    sbTags.Append(","c)
                    sbTags.Append(EscapeLineProtocolKey(Columns(columnIndex).Name))
                    sbTags.Append("="c)
                    sbTags.Append(EscapeLineProtocolKey(Record(columnIndex).ToString))
                Else
                    ' Fields are comma-separated, so the separator is added only after the first
                    ' field.
                    If sbFields.Length > 0 Then sbFields.Append(","c)
                    sbFields.Append(EscapeLineProtocolKey(Columns(columnIndex).Name))
                    sbFields.Append("="c)

                    Select Case GetDBFieldType(Columns(columnIndex).Type)
                        Case "double"
                            ' Doubles and singles are written with the invariant culture so the
                            ' decimal separator is always a dot, whatever the machine's locale.
                            Dim d As Double = CDbl(Record(columnIndex))
                            sbFields.Append(d.ToString(CultureInfo.InvariantCulture))
                        Case "float"
                            Dim f As Single = CSng(Record(columnIndex))
                            sbFields.Append(f.ToString(CultureInfo.InvariantCulture))
                        Case "string"
                            ' String fields are wrapped in double quotes; backslashes are doubled
                            ' and embedded double quotes become single quotes so they cannot end
                            ' the string early.
                            sbFields.Append(""""c & Record(columnIndex).ToString.Replace("\", "\\").Replace("""", "'") & """") ' Field as string
                        Case Else
                            ' Types mapped to other names, such as integer and boolean, are
                            ' written with their plain ToString form. GetDBFieldType throws for a
                            ' type that has no entry in the map.
                            sbFields.Append(Record(columnIndex).ToString) ' Default
                    End Select
                End If
            End If
        Next

        ' With no fields the line would be invalid, so Nothing signals "skip this row".
        If Not sbFields.Length > 0 Then Return Nothing

        ' The measurement name is appended as is; only tag and field keys and tag values are
        ' escaped.
        sbEscaped.Append(TableName)
        sbEscaped.Append(sbTags)
        sbEscaped.Append(" ")
        sbEscaped.Append(sbFields)
        ' A zero timestamp leaves the time out, and the server then stamps the point with its own
        ' time. Otherwise six zeros are appended to the value from ToUnixEpochDate, multiplying it
        ' by one million: 1234 becomes "1234000000".
        If Not TimeInTicks.Equals(0L) Then
            sbEscaped.Append(" ")
            sbEscaped.Append(TimeInTicks.ToString)
            ' InfluxDB expects the timestamp in nanoseconds.
            sbEscaped.Append("000000")
        End If

        Return sbEscaped.ToString
    End Function

    ''' <summary>
    ''' Escapes the characters that separate parts of a line-protocol line: "Tank 1,a=b" becomes
    ''' "Tank\ 1\,a\=b".
    ''' </summary>
    Private Shared Function EscapeLineProtocolKey(text As String) As String
        Return text.Replace(",", "\,").Replace("=", "\=").Replace(" ", "\ ")
    End Function

    ''' <summary>
    ''' Builds one line protocol string per row of values and writes them to the database in one batch
    ''' </summary>
    ''' <param name="Columns">Columns that make up the measurement. Do not include DateAndTime for influxdb</param>
    ''' <param name="Values">Values to be inserted</param>
    ''' <returns>True if successful</returns>
    Public Overrides Function InsertManyRecords(Columns As List(Of TableColumn), Values As List(Of List(Of Object))) As Boolean
        ' Each row in Values goes through CreateRowValues with the same Columns, rows without
        ' fields are skipped, and all remaining lines go out in one write call. With no lines to
        ' send nothing is written and True is returned.
        Dim StepNumber As Integer = 0
        Dim TransactionLogging As StringBuilder
        Dim LogTransactions As Boolean
        Dim rowValues As List(Of String) = New List(Of String)

        ' TransactionLogging is created only when logging applies to this database; every later
        ' use is guarded by LogTransactions, so it is never touched while Nothing.
        If OASLogs.m_LogTransactionsDataLog = True Then
            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = DBName Then
                TransactionLogging = New StringBuilder
                LogTransactions = True
            End If
        End If

        Try
            '****************************************************************************************************************
            ' assemble the various line protocol strings into rowValues to send to the server
            For Each Rv In Values
                Dim Rvals As String = CreateRowValues(DBTable.TableName, Columns, Rv)
                If Rvals Is Nothing Then Continue For
                rowValues.Add(Rvals)
            Next
            ' StepNumber goes into the error text: 0 means the failure happened while lines were
            ' being built, 16 means it happened at or after the write.
            StepNumber = 16
            If rowValues.Count > 0 Then
                If LogTransactions Then
                    TransactionLogging.AppendLine("InsertManyRecords:")
                    If DBConnection Is Nothing Then TransactionLogging.AppendLine(" *** DBConnection is null.")
                End If
                ' Reuses the writer shared with InsertRecord and creates it only when missing.
                If m_writeAPI Is Nothing Then
                    m_writeAPI = DBConnection.GetWriteApiAsync()
                End If
                If LogTransactions AndAlso m_writeAPI Is Nothing Then
                    TransactionLogging.AppendLine(" *** m_writeAPI is null.")
                End If

                ' then send them in one batch to the database server
                Dim writeTask As Task = m_writeAPI.WriteRecordsAsync(rowValues.ToArray(),
                                                            WritePrecision.Ns,
                                                            m_Bucket.Name,
                                                            m_Organization.Name, Nothing)
                ' The whole batch is sent with nanosecond precision, matching the six zeros
                ' CreateRowValues appends to each timestamp.
                writeTask.Wait()
                If Not writeTask.Status.Equals(TaskStatus.RanToCompletion) Then
                    If LogTransactions Then
                        TransactionLogging.AppendLine(" *** WriteRecordsAsync did not run to completion.")
                    End If
                    Dim ErrMess As String = writeTask.Exception.Message
                    ' A write that did not complete drops the cached writer, logs and flags
                    ' InsertManyRecords, keeps the message in Last_InsertManyRecords_Error and
                    ' returns False.
                    m_writeAPI = Nothing
                    Dim ErrString = Me.GetType().Name & ": " & DBName & " WriteRecordsAsync: Step Number: " & StepNumber.ToString & vbCrLf & ErrMess & vbCrLf
                    If Values Is Nothing Then
                        ErrString = ErrString & "Values was null"
                    Else
                        Try
                            ErrString = ErrString & "Values String: " & Values.ToString
                        Catch
                            ErrString = ErrString & "Could not convert Values to string"
                        End Try
                    End If
                    If LogTransactions Then
                        TransactionLogging.AppendLine(" *** " & ErrString)
                    End If
                    OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, ErrString, False, False, "", New StackFrame(0, True))
                    SyncLock m_NoSQLSystemErrors
                        If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertManyRecords") Then
                            m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_InsertManyRecords", True)
                        End If
                    End SyncLock
                    Last_InsertManyRecords_Error = ErrMess
                    If LogTransactions Then
                        OASLogs.LogCustomString(DBName, TransactionLogging.ToString)
                    End If
                    Return False
                Else
                    SyncLock m_NoSQLSystemErrors
                        If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertManyRecords") Then
                            m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_InsertManyRecords")
                            OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.OK, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                        End If
                    End SyncLock
                End If
            End If

            ' On success the collected text is logged only if something was written to it, which
            ' happens only when lines were sent.
            If LogTransactions Then
                If TransactionLogging.Length > 0 Then
                    OASLogs.LogCustomString(DBName, TransactionLogging.ToString)
                End If
            End If

            Return True
        Catch Ex As Exception
            ' Any exception, including one from a failed Wait, clears the cache and the writer so
            ' the next batch starts with a new writer.
            m_LastTableName = ""
            m_writeAPI = Nothing
            Dim ErrMess As String = Ex.Message
            Dim ex2 As Exception = Ex.InnerException
            While Not ex2 Is Nothing
                ErrMess = ErrMess & vbCrLf & ex2.Message
                ex2 = ex2.InnerException
            End While
            Dim ErrString = Me.GetType().Name & ": " & DBName & " Main Exception: Step Number: " & StepNumber.ToString & vbCrLf & ErrMess & vbCrLf
            If Values Is Nothing Then
                ErrString = ErrString & "Values was null"
            Else
                Try
                    ErrString = ErrString & "Values String: " & Values.ToString
                Catch
                    ErrString = ErrString & "Could not convert Values to string"
                End Try
            End If
            If LogTransactions Then
                TransactionLogging.AppendLine(" *** " & ErrString)
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, ErrString, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertManyRecords") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_InsertManyRecords", True)
                End If
            End SyncLock
            Last_InsertManyRecords_Error = ErrMess

            If LogTransactions Then
                OASLogs.LogCustomString(DBName, TransactionLogging.ToString)
            End If

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Always returns an empty list, because InfluxDB has no indexes here; the call only clears a
    ''' flagged ColumnsInIndex error.
    ''' </summary>
    Public Overrides Function ColumnsInIndex(IndexName As String) As List(Of String)
        Dim columns As List(Of String) = New List(Of String)
        Try
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ColumnsInIndex")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.OK, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch Ex As Exception
            Dim ErrMess As String = Ex.Message
            Dim ex2 As Exception = Ex.InnerException
            While Not ex2 Is Nothing
                ErrMess = ErrMess & vbCrLf & ex2.Message
                ex2 = ex2.InnerException
            End While
            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = DBName Then OASLogs.LogCustomString(DBName, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod().Name & " Main Exception: " & ErrMess)
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, Me.GetType().Name & ": " & DBName & " Main Exception: " & ErrMess, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ColumnsInIndex", True)
                End If
            End SyncLock
        End Try
        Return columns
    End Function

    ''' <summary>
    ''' Derives the column list of the DBTable measurement from its last-second data: one column per
    ''' field name, then the tags as indexed string columns, and a trailing "time" column. A table
    ''' with no recent points gives only the "time" column.
    ''' </summary>
    Public Overrides Function ColumnsInTable() As List(Of TableColumn)
        Dim Columns As New List(Of TableColumn)
        Dim column As New TableColumn()
        Try
            ' A missing table name returns an empty list without even the time column.
            If String.IsNullOrEmpty(DBTable.TableName) Then Return Columns
            ' The name is cleaned again here, so DBTable.TableName and the measurement queried
            ' match the form GetTable used.
            Dim queryTask As Task(Of List(Of FluxTable)) = DBConnection.GetQueryApi().QueryAsync(m_Query & """" & CleanLoggingGroup(DBTable.TableName) & """)", m_Organization.Name, New Threading.CancellationToken())
            queryTask.Wait()

            For Each fluxTbl As FluxTable In queryTask.Result
                For Each record As FluxRecord In fluxTbl.Records
                    column = New TableColumn
                    column.Name = record.GetField
                    column.RawName = column.Name
                    ' The type comes from the data type of the table's sixth column, mapped back
                    ' through GetDBFieldName; a data type with no entry in the map throws, and the
                    ' Catch then returns the columns found so far.
                    column.Type = GetDBFieldName(fluxTbl.Columns.Item(5).DataType)
                    ' Columns are kept unique by name, so a field seen in many records or tables
                    ' is added once.
                    If Not Columns.Exists(Function(x) x.Name.Equals(column.Name)) Then Columns.Add(column)
                    For Each tag In fluxTbl.Columns
                        ' The first five columns are for record, so we are working with the raw column information (attributes and values).
                        If Not tag.Label.Equals("result") AndAlso Not tag.Label.Equals("table") AndAlso Not tag.Label.StartsWith("_") Then
                            ' Any Flux column other than result, table and the underscore-prefixed
                            ' ones is a tag; tags are marked Indexed so writes send them as tags
                            ' again.
                            column = New TableColumn
                            column.Name = tag.Label
                            column.RawName = column.Name
                            column.Type = ClassOASProperties.DataTypeDBTypes.StringData
                            column.Indexed = True
                            If Not Columns.Exists(Function(x) x.Name.Equals(column.Name)) Then Columns.Add(column)
                        End If
                    Next
                Next
            Next
            ' Tags move to the front. OrderByDescending is a stable sort, so fields and tags each
            ' keep the order in which they were first found.
            Columns = Columns.OrderByDescending(Function(x) x.Indexed).ToList
            ' add time field to DB Table
            column = New TableColumn()
            column.Name = "time"
            column.RawName = "time"
            column.Type = ClassOASProperties.DataTypeDBTypes.DateTimeData
            Columns.Add(column)
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ColumnsInTable")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.OK, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch Ex As Exception
            Dim ErrMess As String = Ex.Message
            Dim ex2 As Exception = Ex.InnerException
            While Not ex2 Is Nothing
                ErrMess = ErrMess & vbCrLf & ex2.Message
                ex2 = ex2.InnerException
            End While
            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = DBName Then OASLogs.LogCustomString(DBName, Me.GetType().Name & ": " & System.Reflection.MethodBase.GetCurrentMethod().Name & " Main Exception: " & ErrMess)
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, ErrorSeverity.Severe, Me.GetType().Name & ": " & DBName & " Main Exception: " & ErrMess, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ColumnsInTable", True)
                End If
            End SyncLock
        End Try

        Return Columns
    End Function

    ''' <summary>
    ''' Always returns False without querying the server.
    ''' </summary>
    Public Overrides Function IsColumnInTable(TableName As Object, ColumnName As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Removes the cleaned measurement's points from epoch up to a fixed end time through the
    ''' delete API, then clears the cache. Errors are not caught and reach the caller.
    ''' </summary>
    Public Sub DropTable(TableName As String)

        TableName = CleanLoggingGroup(TableName)

        Dim dropTask As Task = DBConnection.GetDeleteApi().Delete(
            New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc),
            New DateTime(2030, 4, 27, 0, 0, 0, DateTimeKind.Utc),
            "_measurement=""" & TableName & """",
            m_Bucket.Name,
            m_Organization.Name)
        dropTask.Wait()

        m_LastTableName = ""
    End Sub

    ''' <summary>
    ''' Builds the type map once and reuses it. Several types share a name, for example NChar,
    ''' NVarchar, Varchar and StringData all map to "string".
    ''' </summary>
    Public Overrides Function GetDotNetToDBField() As IDictionary(Of ClassOASProperties.DataTypeDBTypes, String)
        If DBtypeProvider Is Nothing Then
            DBtypeProvider = New Dictionary(Of ClassOASProperties.DataTypeDBTypes, String)
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.DoubleFloatData) = "double"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.BooleanData) = "boolean"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.IntegerData) = "integer"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.StringData) = "string"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.DateTimeData) = "datetime"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.SingleFloatData) = "float"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.LongInteger) = "bigint"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.ShortInteger) = "smallint"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.SByteInteger) = "tinyint"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.NChar) = "string"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.NVarchar) = "string"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.Varchar) = "string"
        End If
        Return DBtypeProvider
    End Function

    ''' <summary>
    ''' Looks up the InfluxDB type name for a data type; a type without an entry throws
    ''' KeyNotFoundException.
    ''' </summary>
    Public Overrides Function GetDBFieldType(DBFieldType As ClassOASProperties.DataTypeDBTypes) As String
        Return GetDotNetToDBField()(DBFieldType)
    End Function

    ''' <summary>
    ''' Reverse lookup through the same map. For a name shared by several types, such as "string",
    ''' the first matching entry found is returned, and an unknown name makes First throw.
    ''' </summary>
    Public Overrides Function GetDBFieldName(DBFieldName As String) As ClassOASProperties.DataTypeDBTypes
        Return GetDotNetToDBField().Where(Function(x) x.Value.Equals(DBFieldName)).First().Key
    End Function

    ''' <summary>
    ''' Non-UTC values are converted first (an unspecified kind is treated as local time), and the
    ''' quoted separators keep the output culture-independent, as in "2024-01-02 03:04:05" style
    ''' text.
    ''' </summary>
    Friend Overrides Function ConvertDate(dt As DateTime) As String
        If dt.Kind <> DateTimeKind.Utc Then
            Return dt.ToUniversalTime().ToString("yyyy'-'MM'-'dd' 'HH':'mm':'ss")
        Else
            Return dt.ToString("yyyy'-'MM'-'dd' 'HH':'mm':'ss")
        End If
    End Function

    Private Function CheckDBExists(connectionStr As String, databaseName As String) As Boolean
        Dim Exists As Boolean

        Return Exists
    End Function

    ''' <summary>
    ''' Turns a logging group name into a measurement name. An empty or Nothing name falls back to
    ''' this connection's Name, and spaces, backslashes and double quotes become underscores: "Tank
    ''' 1" becomes "Tank_1". Any exception yields an empty string.
    ''' </summary>
    Private Function CleanLoggingGroup(ByVal LoggingGroupName As String) As String
        Try
            If LoggingGroupName = "" Then
                LoggingGroupName = Name
            End If
            Return LoggingGroupName.Replace(" ", "_").Replace("\", "_").Replace("""", "_")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Async Function ExecuteStmtAsync(ByVal sql As String) As Task
    End Function

End Class
