Imports System.Text.RegularExpressions
Imports Amazon
Imports Amazon.RedshiftDataAPIService
Imports Amazon.RedshiftDataAPIService.Model
Imports Amazon.Runtime
Imports System.Threading
Imports System.Collections.Generic
Imports System.Globalization
Imports System.ComponentModel
Imports System.Reflection

Imports MongoDB.Driver

''' <summary>
''' Connector over the Redshift Data API. Each statement is a separate service call, identified by
''' cluster, database and DbUser, with no open session between calls. DBSqlStatementResult and
''' DBDescribeResult are overwritten by every ExecuteStmt, so each result must be read before the
''' next statement runs on the same instance.
''' </summary>
Public Class ClassRedshiftDatabaseConnection_45
    Inherits ClassNoSQLDatabaseConnection_45

    ''' <summary>
    ''' db client
    ''' </summary>
    ''' <remarks></remarks>
    Private DBConnection As AmazonRedshiftDataAPIServiceClient

    ''' <summary>
    ''' db sql statement results cols
    ''' </summary>
    ''' <remarks></remarks>
    Public DBSqlStatementResult As GetStatementResultResponse = Nothing

    ''' <summary>
    ''' db command result
    ''' </summary>
    ''' <remarks></remarks>
    Public DBDescribeResult As Amazon.RedshiftDataAPIService.Model.DescribeStatementResponse = Nothing

    ''' <summary>
    ''' The DB Timeout
    ''' </summary>
    ''' <remarks></remarks>
    Private DBTimeout As New TimeSpan(0, 0, 30)

    ''' <summary>
    ''' DB sql batch insert length for any string command length greater than 90000 characters
    ''' Then break up batch insert into multiple sql command
    ''' </summary>
    ''' <remarks></remarks>
    Private Const MaxBatchSqlLength As Integer = 90000

    ''' <summary>
    ''' Redshift timestamps come back in Postgres's native text format (e.g.
    ''' "2026-04-29 01:34:18.859254+00"), not the .NET round-trip "o" form.
    ''' The raw string is parsed into a DateTime so that the value stays stable
    ''' when it is read back and formatted again.
    ''' </summary>
    Private Shared ReadOnly RedshiftTimeFormats As String() = New String() {
        "yyyy-MM-dd HH:mm:ss.FFFFFFzz",
        "yyyy-MM-dd HH:mm:ss.FFFFFFzzz",
        "yyyy-MM-dd HH:mm:ss.FFFFFF"}

    ''' <summary>
    ''' Writes a DateTime into Redshift's native textual timestamp form in UTC.
    ''' An unspecified kind is taken as UTC or local time according to
    ''' ModuleCommon.TimeStampIsUTC.
    ''' </summary>
    Friend Shared Function RedshiftTime(value As DateTime) As String
        Dim utc As DateTime
        Select Case value.Kind
            Case DateTimeKind.Utc
                utc = value
            Case DateTimeKind.Local
                utc = value.ToUniversalTime()
            Case Else
                ' An Unspecified value is either taken as already UTC or first labelled Local and
                ' converted, depending on ModuleCommon.TimeStampIsUTC.
                utc = If(ModuleCommon.TimeStampIsUTC, value, DateTime.SpecifyKind(value, DateTimeKind.Local).ToUniversalTime())
        End Select
        ' There are always six fractional digits and a "+00" suffix. For example, a Local value at
        ' 14:30 in a UTC+2 zone is written as 12:30:00.000000+00.
        Return utc.ToString("yyyy-MM-dd HH:mm:ss.ffffff", CultureInfo.InvariantCulture) & "+00"
    End Function

    ''' <summary>
    ''' Redshift-native SQL literal for a time column (see RedshiftTime).
    ''' </summary>
    Private Shared Function RedshiftTimeLiteral(value As Object) As String
        Dim dt As DateTime
        If TypeOf value Is DateTime Then
            dt = CDate(value)
        Else
            ' DateTime.Parse uses the current culture. A string carrying an offset parses to Local
            ' kind, which RedshiftTime converts back to UTC.
            dt = DateTime.Parse(value.ToString())
        End If
        Return "'" & RedshiftTime(dt) & "'"
    End Function

    ''' <summary>
    ''' Renders a column value as a SQL literal for an INSERT.  Strings
    ''' have NUL and embedded single-quotes sanitized (PostgreSQL rejects strings
    ''' containing NUL and single quotes terminate the literal) and are quoted;
    ''' time columns use the Redshift-native textual timestamp form.
    ''' </summary>
    Private Shared Function SqlLiteral(type As ClassOASProperties.DataTypeDBTypes, value As Object) As String
        ' A null or empty value becomes SQL NULL, so an empty string is never stored and reads
        ' back as Nothing.
        If value Is Nothing OrElse String.IsNullOrEmpty(CStr(value)) Then
            Return "NULL"
        ElseIf type.Equals(ClassOASProperties.DataTypeDBTypes.StringData) Then
            ' NULs are removed and single quotes doubled, so it's becomes 'it''s'.
            Return "'" & CStr(value).Replace(ChrW(0), String.Empty).Replace("'", "''") & "'"
        ElseIf type.Equals(ClassOASProperties.DataTypeDBTypes.DateTimeData) Then
            Return RedshiftTimeLiteral(value)
        End If

        ' Other types go in unquoted, formatted with the invariant culture. A Boolean becomes True or False, which
        ' Redshift takes as boolean keywords.
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Inbound counterpart to RedshiftTime.  Parses the timestamp text form back
    ''' into a DateTime of the kind declared via ModuleCommon.TimeStampIsUTC.
    ''' Falls back to the raw string on a malformed input -- the read never faults.
    ''' </summary>
    ''' <param name="value">raw textual timestamp returned by Redshift</param>
    ''' <returns>the value itself when it is null or empty, otherwise a DateTime</returns>
    Private Shared Function FromRedshiftTime(value As String) As Object
        If String.IsNullOrEmpty(value) Then Return value
        Dim parsed As DateTimeOffset
        ' The "zz" pattern matches a "+00" offset and "zzz" matches "+05:30". AssumeUniversal only
        ' matters for the pattern without an offset.
        If DateTimeOffset.TryParseExact(value, RedshiftTimeFormats, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, parsed) Then
            ' An offset is always honoured: 10:00+05:30 is 04:30 UTC, returned as Utc kind or
            ' converted to local time.
            Return If(ModuleCommon.TimeStampIsUTC, parsed.UtcDateTime, parsed.LocalDateTime)
        End If
        ' A malformed timestamp comes back as the raw String, so a DateTime column value may also
        ' be a String.
        Return value
    End Function

    ''' <summary>
    ''' Process Connect
    ''' </summary>
    ''' <param name="dbConnProps" >database connection properties to connect to DB</param>
    ''' <remarks></remarks>
    Public Overrides Sub Connect(dbConnProps As ClassDBConnectionProperties)
        Try
            'transfer datbase properties to this instance properties
            'Then can use this instance from here after
            DBConnectionProps = dbConnProps
            DBName = dbConnProps.Database
            BulkCopyTimeout = dbConnProps.BulkCopyTimeout
            Timeout = dbConnProps.Timeout
            NumberOfRetries = dbConnProps.NumberOfRetries
            ReconnectTime = dbConnProps.ReconnectTime
            ' Region takes the SDK system name, e.g. "us-east-1".
            Dim region As RegionEndpoint = Amazon.RegionEndpoint.GetBySystemName(dbConnProps.AmazonRegion)

            ' The client is built from static access keys. Every request still carries cluster,
            ' database and DbUser from DBConnectionProps.
            DBConnection = New AmazonRedshiftDataAPIServiceClient(New BasicAWSCredentials(dbConnProps.AccessKeyId, dbConnProps.SecretAccessKey), region)

            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Name) Then
                    OASLogs.LogCustomString(Name, "Connect: Trying connection to engine: " & "DBConnectionString: " & DBConnectionString)
                End If
            End If

            'check that database exists else error
            If Not CheckDBExists(DBConnectionString, DBName) Then
                ' State is left as it was, so a missing database shows only in the log.
                If OASLogs.m_LogTransactionsDataLog = True Then
                    If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Name) Then
                        OASLogs.LogCustomString(Name, "Connect: Database " & DBName & " did not exist")
                    End If
                End If
            Else
                'set state to open

                State = ClassEnumerations_45.ConnectionStateTypes_45.Open

                If OASLogs.m_LogTransactionsDataLog = True Then
                    If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Name) Then
                        OASLogs.LogCustomString(Name, "Connect: Opened database " & DBName)
                    End If
                End If
            End If
            ' Each operation has a key in m_NoSQLSystemErrors. A failure adds it once, and the
            ' next success removes it and logs one OK line, so repeated failures or successes
            ' don't flood the system log.
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1")
                    OASLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            ' Any failure, including a bad region or client construction, leaves the connection in
            ' ErrorOpeningDB.
            State = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB

            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Name) Then
                    OASLogs.LogCustomString(Name, "Connect: Exception: " & ex.Message)
                End If
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1", True)
                End If
            End SyncLock
        End Try

    End Sub

    ''' <summary>
    ''' Process CloseConnection
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub CloseConnection()
        ' Errors from Dispose are swallowed, and State becomes Closed regardless. Connect builds a
        ' new client.
        Try
            If DBConnection IsNot Nothing Then
                'Close connection and release resources
                DBConnection.Dispose()
            End If
        Catch ex As Exception

        End Try

        State = ClassEnumerations_45.ConnectionStateTypes_45.Closed
    End Sub

    ''' <summary>
    ''' Get DB Table read in the DB table definition
    ''' </summary>
    ''' <param name="TableName">table to get from the database</param>
    ''' <param name="Limit">number of records to read looking at table definition</param>
    ''' <remarks></remarks>
    Public Overloads Overrides Sub GetTable(TableName As String, Optional Limit As Integer = 1)

        Try
            'Open the table identified by TableName
            DBTable = New DataTable
            ' DBTable is replaced before the existence check, so later RowCount, DeleteRecord and
            ' ColumnsIn... calls act on this table name, even if it doesn't exist.
            DBTable.TableName = TableName

            If TableExists(TableName.ToLower) Then
                ' Limit rows fill DBSqlStatementResult; DBTable itself gets no columns here.
                ExecuteStmt("select * from " & DBTableComplete & " limit " & Limit.ToString)
            End If

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "GetTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "GetTable")
                    OASLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "GetTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "GetTable", True)
                End If
            End SyncLock
        End Try
    End Sub


    ''' <summary>
    ''' Map raw data . . . in table data format to DB table row(s) i.e. table
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetTableData(TableData As Object, Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))

        Dim TableRowData As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))
        Dim TableRowEntry As Dictionary(Of String, Object) = Nothing

        ' TableData must be a List(Of List(Of Field)), as in GetStatementResultResponse.Records;
        ' any other type throws InvalidCastException to the caller.
        Dim dataList As List(Of List(Of Field)) = CType(TableData, List(Of List(Of Field)))
        Dim data As Object = Nothing

        For Each row In dataList
            TableRowEntry = New Dictionary(Of String, Object)
            For col As Integer = 0 To Columns.Count - 1
                Try
                    ' DoubleValue is the default, so column types without a branch below (double,
                    ' single, short) are returned as Double.
                    data = row(col).DoubleValue

                    ' For string columns the order is StringValue, then NULL, then a true Boolean,
                    ' then a nonzero Long. A cell matching none of these keeps the DoubleValue.
                    If Columns(col).Type.Equals(ClassOASProperties.DataTypeDBTypes.StringData) Then 'string

                        If row(col).StringValue IsNot Nothing Then
                            data = row(col).StringValue
                        Else
                            If row(col).IsNull Then
                                data = Nothing
                            ElseIf row(col).BooleanValue Then
                                data = True
                            Else
                                If row(col).LongValue <> 0 Then
                                    data = row(col).LongValue 'long
                                End If
                            End If
                        End If

                    ElseIf Columns(col).Type.Equals(ClassOASProperties.DataTypeDBTypes.DateTimeData) Then 'datetime
                        ' Redshift returns timestamps as text in StringValue.  A NULL cell
                        ' stays Nothing; otherwise the text is parsed via FromRedshiftTime
                        ' into a DateTime of the declared kind (ModuleCommon.TimeStampIsUTC).
                        data = If(row(col).IsNull, Nothing, FromRedshiftTime(row(col).StringValue))

                    ElseIf Columns(col).Type.Equals(ClassOASProperties.DataTypeDBTypes.BooleanData) Then 'bool
                        data = row(col).BooleanValue
                    ElseIf Columns(col).Type.Equals(ClassOASProperties.DataTypeDBTypes.LongInteger) Then 'int64, the DoubleValue way was messing up the bit for negative numbers, now I have LongValue
                        ' LongValue is exact for every 64-bit value, whereas a Double loses
                        ' precision above 2^53 (9,007,199,254,740,992).
                        data = row(col).LongValue
                    ElseIf Columns(col).Type.Equals(ClassOASProperties.DataTypeDBTypes.IntegerData) Then 'int32
                        ' Int32 columns are returned boxed as Long, not Integer.
                        data = row(col).LongValue
                    End If
                Catch ex As Exception
                    data = Nothing

                    If OASLogs.m_LogTransactionsDataLog = True Then
                        If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                            OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                        End If
                    End If
                End Try
                ' Values are matched to Columns by position, not by name. A duplicate column name
                ' makes Dictionary.Add throw outside the inner Try, which ends the whole call.
                TableRowEntry.Add(Columns(col).Name, data)
            Next
            TableRowData.Add(TableRowEntry)
        Next
        Return TableRowData
    End Function

    ''' <summary>
    ''' Create the DB table
    ''' </summary>
    ''' <param name="TableName">tablename to create table name</param>
    ''' <param name="Columns">list of table columns to create</param>
    ''' <remarks></remarks>
    Public Overloads Overrides Sub CreateTable(TableName As String, Columns As List(Of TableColumn))

        Try
            ' An existing table is left unchanged and GetTable is skipped. New columns need
            ' AddColumns.
            If TableExists(TableName) Then Exit Sub
            Dim SQLCmd As String = "CREATE TABLE " & DBTableComplete & "("
            For Each Col In Columns
                SQLCmd += Col.Name & " " & GetDBFieldType(Col.Type) & ", "
            Next
            ' Drops the trailing ", " after the last column.
            SQLCmd = SQLCmd.Substring(0, SQLCmd.Length - 2)
            ' Indexed columns form one composite primary key, e.g. (a integer, b text, PRIMARY KEY
            ' (b)). Redshift keeps it only as information and does not reject duplicates.
            If Columns.Any(Function(p) p.Indexed) Then
                SQLCmd += ", PRIMARY KEY ("
                For Each Col In Columns
                    If Col.Indexed Then
                        SQLCmd += Col.Name & ", "
                    End If
                Next
                SQLCmd = SQLCmd.Substring(0, SQLCmd.Length - 2)
                SQLCmd += ")"
            End If
            SQLCmd += ")"

            ' A failed CREATE is not thrown; its text is in Last_Execute_Error and GetTable still
            ' runs.
            ExecuteStmt(SQLCmd)
            'get table as configured by the create table above
            GetTable(TableName, 1)

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "CreateTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "CreateTable")
                    OASLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "CreateTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "CreateTable", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Check if the table name exists and if not then return false
    ''' </summary>
    ''' <param name="TableName">table name</param>
    ''' <returns>true if table exists else false</returns>
    ''' <remarks></remarks>
    Public Overrides Function TableExists(TableName As String) As Boolean

        Dim listRequest = New ListTablesRequest()
        listRequest.ClusterIdentifier = DBConnectionProps.Cluster
        listRequest.Database = DBConnectionProps.Database
        listRequest.DbUser = DBConnectionProps.UserId
        ' TablePattern is lowercased to match Redshift's folding of unquoted names.
        listRequest.TablePattern = TableName.ToLower()
        ' No Try here: a failed call throws an AggregateException through .Result to the caller.
        Dim listResponse As ListTablesResponse = DBConnection.ListTablesAsync(listRequest, Nothing).Result

        If listResponse.Tables.Count > 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Add table column to the table, used for updating an old table on adding fields to a control table for instance
    ''' </summary>
    ''' <param name="Columns"></param>
    ''' <remarks></remarks>
    Public Overrides Sub AddColumns(Columns As List(Of TableColumn))
        Try
            ' One statement holds every column, e.g. ALTER TABLE t ADD COLUMN a integer, ADD
            ' COLUMN b text.
            Dim SQLCmd As String = "ALTER TABLE " & DBTableComplete
            For Each Col In Columns
                SQLCmd += " ADD COLUMN " & Col.Name & " " & GetDBFieldType(Col.Type) & ", "
            Next
            SQLCmd = SQLCmd.Substring(0, SQLCmd.Length - 2)
            ExecuteStmt(SQLCmd)

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "AddColumns") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "AddColumns")
                    OASLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "AddColumns") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "AddColumns", True)
                End If
            End SyncLock
        End Try

    End Sub


    ''' <summary>
    ''' Execute a sql statement and wait for its result
    ''' </summary>
    ''' <param name="SQLCmd">string vers of sql statement</param>
    ''' <remarks></remarks>
    Public Overloads Overrides Function ExecuteStmt(SQLCmd As String) As Boolean
        Try
            ' The result is reset first so that a failed statement, or one with no rows, never
            ' leaves the previous statement's rows for RowCount, ExecuteReader or ColumnsInTable
            ' to read.
            DBSqlStatementResult = New GetStatementResultResponse()

            Dim executeRequest As ExecuteStatementRequest = New ExecuteStatementRequest()

            executeRequest.ClusterIdentifier = DBConnectionProps.Cluster
            executeRequest.DbUser = DBConnectionProps.UserId
            executeRequest.Database = DBConnectionProps.Database
            executeRequest.Sql = SQLCmd

            Dim executeResponseTask As Task(Of ExecuteStatementResponse) = DBConnection.ExecuteStatementAsync(executeRequest, Nothing)
            executeResponseTask.Wait()

            Dim describeResponseTask As Task(Of DescribeStatementResponse) = DBConnection.DescribeStatementAsync(New DescribeStatementRequest() With {
                .Id = executeResponseTask.Result.Id
            }, Nothing)
            describeResponseTask.Wait()
            DBDescribeResult = describeResponseTask.Result

            Dim getResultTask As Task(Of GetStatementResultResponse) = Nothing
            Dim i As Integer

            ' Each poll waits 200 ms, and 151 passes (0 to 150) give about 30 seconds. A statement
            ' still pending after the last pass leaves the loop with no result set and no Error,
            ' so the call then returns False with Last_Execute_Error set.
            For i = 0 To 150
                ' PICKED, STARTED and SUBMITTED are the Data API's pending states. Any other
                ' status ends the sleeping: a FINISHED statement with no result set (DDL, INSERT,
                ' DELETE) or a FAILED one just runs the loop out at once.
                If DBDescribeResult.Status.Equals(StatusString.PICKED) Or DBDescribeResult.Status.Equals(StatusString.STARTED) Or DBDescribeResult.Status.Equals(StatusString.SUBMITTED) Then
                    Thread.Sleep(200)
                    describeResponseTask = DBConnection.DescribeStatementAsync(New DescribeStatementRequest() With {
                        .Id = executeResponseTask.Result.Id
                    }, Nothing)
                    describeResponseTask.Wait()
                    DBDescribeResult = describeResponseTask.Result
                ElseIf DBDescribeResult.HasResultSet Then
                    getResultTask = DBConnection.GetStatementResultAsync(New GetStatementResultRequest() With {
                        .Id = executeResponseTask.Result.Id
                    }, Nothing)
                    getResultTask.Wait()
                    DBSqlStatementResult = getResultTask.Result
                    Exit For
                End If
            Next

            ' Error is filled in when the statement failed on the server. That failure is returned
            ' as False with its text in Last_Execute_Error and does not reach the catch below.
            If DBDescribeResult.Error IsNot Nothing Then
                Last_Execute_Error = DBDescribeResult.Error
                Return False
            End If

            If getResultTask Is Nothing AndAlso (DBDescribeResult.Status.Equals(StatusString.PICKED) Or DBDescribeResult.Status.Equals(StatusString.STARTED) Or DBDescribeResult.Status.Equals(StatusString.SUBMITTED) OrElse DBDescribeResult.HasResultSet) Then
                Last_Execute_Error = "Statement result was not available within the wait time"
                Return False
            End If

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ExecuteStatement") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "ExecuteStatement")
                    OASLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

            Return True
        Catch ex As Exception

            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ExecuteStatement") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "ExecuteStatement", True)
                End If
            End SyncLock
            ' Task.Wait wraps service failures in an AggregateException, so this message is the
            ' wrapper's text and the service's own message is in InnerException.
            Last_Execute_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' execute a stored procedure with this command
    ''' </summary>
    ''' <param name="Record">Inputs and Outputs to use in execute</param>
    ''' <returns>true if execute worked else false and error will be logged</returns>
    ''' <remarks></remarks>
    Public Overrides Function ExecuteStoredProc(Record As List(Of TableColumn)) As Boolean

        Try

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ExecuteStoredProc") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "ExecuteStoredProc")
                    OASLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

            Return True

        Catch ex As Exception

            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If

            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ExecuteStoredProc") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "ExecuteStoredProc", True)
                End If
            End SyncLock
            Last_Execute_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Get some return data from the command
    ''' </summary>
    ''' <param name="SQLCmd">Sql command to do Select statement</param>
    ''' <param name="Columns">list of DB Columns to return and their data types</param>
    ''' <returns>returns a list of dictionary of the raw columns returned from DB</returns>
    ''' <remarks></remarks>
    Public Overrides Function ExecuteReader(SQLCmd As String, Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))
        Try
            If Not ExecuteStmt(SQLCmd) Then Throw New Exception(Last_Execute_Error)
            ' CInt throws OverflowException above 2,147,483,647 rows; the catch then returns
            ' Nothing.
            DBTableRecordCount = CInt(DBSqlStatementResult.TotalNumRows)
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ExecuteReader") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "ExecuteReader")
                    OASLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

            ' Columns must be in the SELECT's column order, since GetTableData maps by position.
            Return GetTableData(DBSqlStatementResult.Records, Columns)

        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ExecuteReader") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "ExecuteReader", True)
                End If
            End SyncLock
        End Try

        ' Nothing, not an empty list, signals a failure to callers.
        Return Nothing
    End Function

    ''' <summary>
    ''' Drops DB table Index
    ''' </summary>
    ''' <param name="IndexName"></param>
    ''' <remarks></remarks>
    Public Overrides Sub DropIndex(IndexName As String)
        Try
            ExecuteStmt("ALTER TABLE " & DBTableComplete & " DROP CONSTRAINT " & IndexName)
        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Create table index
    ''' </summary>
    ''' <param name="IndexName">index name string</param>
    ''' <param name="Unique">is index unique</param>
    ''' <param name="Keys">field name plus optionally the order or reversed order</param>
    ''' <remarks></remarks>
    Public Overrides Sub CreateIndex(IndexName As String, Unique As Boolean, Keys As String)
        Try
            ' "{tag:1,time:1}" becomes "tag,time". Unique is not used; the keys always become a
            ' primary key.
            Keys = Keys.Replace("{", "").Replace("}", "").Replace(":-1", "").Replace(":1", "")
            ' Redshift allows one primary key per table and does not enforce it, so duplicate rows
            ' are not rejected.
            ExecuteStmt("ALTER TABLE " & DBTableComplete & " ADD PRIMARY KEY (" & Keys & ")")
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "CreateIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "CreateIndex")
                    OASLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "CreateIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "CreateIndex", True)
                End If
            End SyncLock
        End Try
    End Sub


    ''' <summary>
    ''' Delete a DB record, found by where the column is equal to the value
    ''' </summary>
    ''' <param name="Query">The SQL where clause to delete records based on some test</param>
    ''' <remarks>the records deleted</remarks>
    Public Overrides Function DeleteRecord(Query As String) As Integer
        Try
            ' DBTable must already be set, by GetTable or CreateTable, before a delete.
            DBTableRecordCount = RowCount(DBTable.TableName)
            ' Query is appended directly after the table name, so it must begin with a space, e.g.
            ' " WHERE id = 5".
            ExecuteStmt("DELETE FROM " & DBTableComplete & Query)
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DeleteRecord") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "DeleteRecord")
                    OASLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DeleteRecord") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "DeleteRecord", True)
                End If
            End SyncLock
        End Try
        ' Returns the count before minus the count after. Rows written by others between the two
        ' counts change the result, and this still runs after a caught exception.
        Return DBTableRecordCount - RowCount(DBTable.TableName)
    End Function

    ''' <summary>
    ''' Delete multiple records in table
    ''' </summary>
    ''' <param name="Field">Field name</param>
    ''' <param name="DateTime">Date to delete before this date</param>
    ''' <returns>returns number of records deleted</returns>
    ''' <remarks></remarks>
    Public Overrides Function DeleteManyRecords(Field As String, DateTime As DateTime) As Integer
        Try
            Dim RecordCount As Integer = RowCount(DBTable.TableName)
            ' The comparison is strict, so a row stamped exactly at DateTime stays. The literal is
            ' UTC, in the same form the inserts use.
            ExecuteStmt("DELETE FROM " & DBTableComplete & " WHERE " & Field & " < " & RedshiftTimeLiteral(DateTime))
            Return RecordCount - RowCount(DBTable.TableName)
        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DeleteManyRecords") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "DeleteManyRecords", True)
                End If
            End SyncLock
        End Try
        ' Zero is returned both when nothing matched and on failure.
        Return 0
    End Function

    ''' <summary>
    ''' insert a record into the table
    ''' </summary>
    ''' <param name="Record">the record of data objects to insert</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InsertRecord(Record As List(Of TableColumn)) As Boolean
        Try
            Dim SQLCmd As String = "INSERT INTO " & DBTableComplete & " ("
            Dim ValueStr As String = " ) VALUES ("


            ' see if Record has string value that has a zero byte in it and replace the zero bytes removing them
            For Each Col In Record
                ' This rewrites the caller's TableColumn values in place. A string made only of
                ' NULs becomes empty and its column is then left out of the INSERT.
                If Col.Value IsNot Nothing AndAlso Col.Type.Equals(ClassOASProperties.DataTypeDBTypes.StringData) Then
                    Col.Value = Col.Value.ToString.Replace(Chr(0), "")
                End If
            Next

            For Each Col In Record

                'If it has a value
                'Build the sql insert string

                If Not String.IsNullOrEmpty(CStr(Col.Value)) Then
                    ' build the value as a validated literal (times use the Redshift-native
                    ' form, strings are sanitized for NUL / quote)
                    ValueStr = ValueStr & SqlLiteral(Col.Type, Col.Value) & ", "
                    SQLCmd = SQLCmd & Col.Name & ", "
                End If
            Next

            ' Drops the trailing ", " from both lists; the VALUES list also gets its closing
            ' bracket here.
            SQLCmd = SQLCmd.Substring(0, SQLCmd.Length - 2)
            ValueStr = ValueStr.Substring(0, ValueStr.Length - 2) & ")"

            ' A failed statement is not thrown, so its text comes through Last_Execute_Error.
            If ExecuteStmt(SQLCmd & ValueStr) = False Then
                Last_InsertRecord_Error = Last_Execute_Error
                Return False
            End If

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "InsertRecord") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "InsertRecord")
                    OASLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
            Return True
        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "InsertRecord") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "InsertRecord", True)
                End If
            End SyncLock
            Last_InsertRecord_Error = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' insert many records into the db
    ''' </summary>
    ''' <param name="Columns">the columns to insert values into</param>
    ''' <param name="Values">the values to insert correspond to columns . . the lists may be null</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InsertManyRecords(Columns As List(Of TableColumn), Values As List(Of List(Of Object))) As Boolean
        Try
            ' build batch insert string and run ExecuteStmt
            ' if the SQL command string gets longer than MaxBatchSqlLength characters
            ' then the rows are inserted one at a time instead
            Dim StmtValues As New System.Text.StringBuilder
            Dim Columnes As List(Of String) = ConvertTableColumnToString(Columns)

            ' start the insert statement
            StmtValues.Append("INSERT INTO " & DBTableComplete & " (")
            ' set the columns to insert
            StmtValues.Append(String.Join(",", Columnes))
            StmtValues.Append(") VALUES ")
            ' add number of rows of values to insert
            For i = 0 To Values.Count - 1
                If i > 0 Then
                    StmtValues.Append(", ")
                End If
                StmtValues.Append("(")
                ' inside the brackets is one row with number of insert items
                '  ... the value objects need to be a list such that it has column sorted Values for that row
                ' ... which implies this list should relate to a table and the DBTable definition to match types
                For c = 0 To Columns.Count - 1
                    If c > 0 Then
                        StmtValues.Append(", ")
                    End If
                    ' A row shorter than Columns is padded with NULL; values beyond Columns.Count
                    ' are ignored.
                    Dim CurrentValue = If(c < Values(i).Count, Values(i)(c), Nothing)

                    StmtValues.Append(SqlLiteral(Columns(c).Type, CurrentValue))
                Next
                StmtValues.Append(")")
            Next
            ' the SQL command is built
            Dim CommandText = StmtValues.ToString
            ' The length check covers the whole statement including the INSERT header. Above 90000
            ' characters every row goes through InsertRecord, which leaves out empty columns
            ' instead of writing NULL.
            If CommandText.Length > MaxBatchSqlLength Then
                ' Do the insert one record at a time
                For ri = 0 To Values.Count - 1
                    For ci = 0 To Columns.Count - 1
                        ' Columns' Value properties are overwritten for each row, so the caller's
                        ' list holds the last row's values afterwards.
                        Columns(ci).Value = If(ci < Values(ri).Count, Values(ri)(ci), Nothing)
                    Next
                    ' The first failing row stops the loop. Rows already inserted stay in the
                    ' table, because no transaction wraps them.
                    If Not InsertRecord(Columns) Then
                        Last_InsertManyRecords_Error = Last_InsertRecord_Error
                        Return False
                    End If
                Next
                Return True
            End If
            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Name) Then
                    ' The full command, up to 90000 characters, is written to the transaction log.
                    OASLogs.LogCustomString(Name, "InsertManyRecords CommandText: " & CommandText)
                End If
            End If

            If ExecuteStmt(CommandText) = False Then
                Last_InsertManyRecords_Error = Last_Execute_Error
                Return False
            End If

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords")
                    OASLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
            Return True
        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords", True)
                End If
            End SyncLock
            Last_InsertManyRecords_Error = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Get the column names of an index
    ''' </summary>
    ''' <param name="IndexName">index name</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ColumnsInIndex(IndexName As String) As List(Of String)
        Dim ReturnList As New List(Of String)
        Try

            Dim SQLcmd As String = "select KCU.column_name From information_schema.table_constraints As TC "
            SQLcmd += "inner join information_schema.key_column_usage AS KCU "
            SQLcmd += "on KCU.constraint_catalog = TC.constraint_catalog "
            SQLcmd += "And KCU.constraint_schema = TC.constraint_schema And KCU.constraint_name = TC.constraint_name "
            SQLcmd += "where TC.constraint_type = 'PRIMARY KEY' and "
            ' Returns the primary key columns of DBTable in key order, whatever IndexName is. The
            ' table name is lowercased and its quotes doubled for the literal.
            SQLcmd += "lower(TC.table_name) = '" & DBTable.TableName.ToLower.Replace("'", "''") & "' order by KCU.ordinal_position"

            Dim ReturnColumns As New List(Of TableColumn)
            Dim Col As New TableColumn("column_name", "column_name", ClassOASProperties.DataTypeDBTypes.StringData, False, Nothing)
            ReturnColumns.Add(Col)
            ' ReturnData is Nothing if the read failed, and Count then throws into the catch,
            ' leaving ReturnList empty.
            Dim ReturnData As List(Of Dictionary(Of String, Object)) = ExecuteReader(SQLcmd, ReturnColumns)

            If ReturnData.Count > 0 Then
                For Each td In ReturnData
                    For Each kvp In td
                        ReturnList.Add(kvp.Value.ToString)
                    Next
                Next
            End If

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ColumnsInIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "ColumnsInIndex")
                    OASLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ColumnsInIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "ColumnsInIndex", True)
                End If
            End SyncLock
        End Try
        Return ReturnList
    End Function

    ''' <summary>
    ''' Get the columns in a table and their data types
    ''' </summary>
    ''' <returns>a list of the table columns and their types</returns>
    ''' <remarks></remarks>
    Public Overrides Function ColumnsInTable() As List(Of TableColumn)
        Dim ReturnList As New List(Of TableColumn)
        Try
            ' If no table definition retrieved then return nothing
            If String.IsNullOrEmpty(DBTable.TableName) Then Return ReturnList

            ' pg_table_def only lists tables in schemas on the search_path. The name is lowercased
            ' because Redshift folds unquoted identifiers to lower case.
            ExecuteStmt("select * from pg_table_def where tablename = '" & DBTable.TableName.ToLower.Replace("'", "''") & "'")
            Dim NumofRows As Long = DBSqlStatementResult.TotalNumRows

            If NumofRows.Equals(0L) Then Return ReturnList

            For Each DataRow As List(Of Field) In DBSqlStatementResult.Records
                Dim TableCol As New TableColumn
                ' pg_table_def columns are schemaname, tablename, column, type and so on, so index
                ' 2 is the column name and index 3 its type.
                TableCol.Name = DataRow(2).StringValue
                TableCol.RawName = TableCol.Name
                TableCol.Type = GetDBFieldDataTypeFromString(DataRow(3).StringValue)
                ReturnList.Add(TableCol)
            Next
            ' Restore extended properties to same table columns list
            Dim iColCount = DBTable.Columns.Count
            If iColCount.Equals(0) Then Return ReturnList

            ' Add the table columns after adding the pre columns
            For Each DBColumn As DataColumn In DBTable.Columns
                Dim TableCol As New TableColumn
                TableCol.Name = DBColumn.ColumnName.Trim.ToLower
                TableCol.RawName = TableCol.Name
                TableCol.Type = GetDBFieldDataTypeFromString(DBColumn.DataType.Name)
                ReturnList.Add(TableCol)
            Next

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ColumnsInTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "ColumnsInTable")
                    OASLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ColumnsInTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "ColumnsInTable", True)
                End If
            End SyncLock
        End Try

        Return ReturnList
    End Function

    ''' <summary>
    ''' Test if a column is in the table
    ''' </summary>
    ''' <param name="TableName">table being tested</param>
    ''' <param name="ColumnName">column name to test</param>
    ''' <returns>true if column is in the table else false</returns>
    ''' <remarks></remarks>
    Public Overrides Function IsColumnInTable(TableName As Object, ColumnName As String) As Boolean

        Try

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "IsColumnInTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "IsColumnInTable")
                    OASLogs.LogSystemError(0, False, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "IsColumnInTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "IsColumnInTable", True)
                End If
            End SyncLock
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Get the record count for any table in the current application domain
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function RowCount(TableName As String) As Integer
        Try
            ' Counts DBTableComplete, the current table, whatever TableName is passed.
            ExecuteStmt("select count(*) from " & DBTableComplete)
            If DBSqlStatementResult.TotalNumRows < 1 Then Return 0
            ' Reads the single count(*) cell. CInt throws for more than 2,147,483,647 rows, and
            ' that path returns 0.
            Return CInt(DBSqlStatementResult.Records(0)(0).LongValue)
        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog = True Then
                If (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection") Then
                    OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                End If
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodBase.GetCurrentMethod.Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "RowCount") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "RowCount", True)
                End If
            End SyncLock
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Get the dictionary of DB data types
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetDotNetToDBField() As IDictionary(Of ClassOASProperties.DataTypeDBTypes, String)

        ' The map is built once per instance and cached in DBtypeProvider.
        If DBtypeProvider Is Nothing Then

            DBtypeProvider = New Dictionary(Of ClassOASProperties.DataTypeDBTypes, String)
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.DoubleFloatData) = "double precision"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.BooleanData) = "boolean"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.IntegerData) = "integer"
            ' Because Redshift turns TEXT into VARCHAR(256), these columns hold at most 256 bytes.
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.StringData) = "text"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.DateTimeData) = "timestamp with time zone"

            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.SingleFloatData) = "real"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.LongInteger) = "bigint"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.ShortInteger) = "smallint"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.SByteInteger) = "smallint"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.NChar) = "text"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.NVarchar) = "text"
            DBtypeProvider(ClassOASProperties.DataTypeDBTypes.Varchar) = "text"

        End If
        Return DBtypeProvider
    End Function

    ''' <summary>
    ''' Get the DB field type for any of the enumerated DB field types
    ''' </summary>
    ''' <param name="DBFieldType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetDBFieldType(DBFieldType As ClassOASProperties.DataTypeDBTypes) As String

        ' A type not in the map throws KeyNotFoundException, which the calling method's catch
        ' logs.
        Return GetDotNetToDBField()(DBFieldType)
    End Function

    ''' <summary>
    ''' Get the DB field enumerated type from the raw string field name
    ''' </summary>
    ''' <param name="DBFieldName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetDBFieldName(DBFieldName As String) As ClassOASProperties.DataTypeDBTypes

        ' First throws InvalidOperationException for an unknown name. "text" and "smallint" are
        ' shared by several types, so this reverse lookup can't tell them apart.
        Return GetDotNetToDBField().First(Function(kvp) kvp.Value.Equals(DBFieldName)).Key

    End Function

    ''' <summary>
    ''' Get database field data type from DB returned type
    ''' </summary>
    ''' <param name="DBFieldType">the string value to get data from</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetDBFieldDataTypeFromString(DBFieldType As String) As ClassOASProperties.DataTypeDBTypes

        ' An unmatched name falls through and returns the default value of the enum type.
        Select Case DBFieldType.ToLower

            Case "single" 'float
                Return ClassOASProperties.DataTypeDBTypes.SingleFloatData
            Case "double" 'double
                Return ClassOASProperties.DataTypeDBTypes.DoubleFloatData
            Case "int16" 'shortint
                Return ClassOASProperties.DataTypeDBTypes.ShortInteger
            Case "int32" 'long
                Return ClassOASProperties.DataTypeDBTypes.IntegerData
            Case "integer"
                Return ClassOASProperties.DataTypeDBTypes.IntegerData
            Case "int64" 'same as longinteger
                Return ClassOASProperties.DataTypeDBTypes.LongInteger
            Case "boolean" 'bool
                Return ClassOASProperties.DataTypeDBTypes.BooleanData
            Case "string" 'string
                Return ClassOASProperties.DataTypeDBTypes.StringData
            Case "datetime" 'datetime
                Return ClassOASProperties.DataTypeDBTypes.DateTimeData
            Case "timestamp with time zone" 'datetime
                Return ClassOASProperties.DataTypeDBTypes.DateTimeData
            ' Redshift stores a TEXT column as VARCHAR(256), so the type created for StringData
            ' reads back under this name.
            Case "character varying(256)"
                Return ClassOASProperties.DataTypeDBTypes.StringData
            Case "bigint"
                Return ClassOASProperties.DataTypeDBTypes.LongInteger
            Case "double precision"
                Return ClassOASProperties.DataTypeDBTypes.DoubleFloatData
            Case "real"
                Return ClassOASProperties.DataTypeDBTypes.SingleFloatData
            Case "smallint"
                Return ClassOASProperties.DataTypeDBTypes.ShortInteger
        End Select
    End Function

    ''' <summary>
    ''' Check that databases can be listed on the cluster for the configured database and user
    ''' </summary>
    ''' <param name="connectionStr">the connection string to the database</param>
    ''' <param name="dbname">the name of the database which may or not exist</param>
    ''' <returns>true if databases were listed else false</returns>
    ''' <remarks></remarks>
    Private Function CheckDBExists(connectionStr As String, dbname As String) As Boolean

        ' Passes when the cluster lists at least one database for the configured user.
        ' connectionStr and dbname are not used in the request.
        Try

            Dim listRequest = New ListDatabasesRequest()
            listRequest.ClusterIdentifier = DBConnectionProps.Cluster
            listRequest.Database = DBConnectionProps.Database
            listRequest.DbUser = DBConnectionProps.UserId

            Dim listResponseTask As Task(Of ListDatabasesResponse) = DBConnection.ListDatabasesAsync(listRequest, Nothing)
            listResponseTask.Wait()

            If listResponseTask.Result.Databases.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any exception, credentials or network alike, is passed on to Connect's catch.
            Throw
        End Try

    End Function

End Class
