' Wraps a SQL Server connection behind the NoSQL connection base class, alongside a versioned
' serializable holder for update queries and a dynamic object that mixes declared properties with
' runtime-added ones. Connect builds and opens the connection. ExecuteStmt and ExecuteReader then
' run commands on it, and GetTableData converts rows that have already been fetched. All three
' database calls share DBConnection and DBSqlCmd and latch their error state in
' m_NoSQLSystemErrors, so a failure is reported as a system error and the first later success logs
' a matching OK entry. Connect must run before ExecuteReader, which uses DBConnection without
' checking it.
Imports System.Reflection
Imports System.Runtime.Serialization
Imports Microsoft.Data.SqlClient
''' <summary>
''' Class ClassSQLServerDatabaseConnection.
''' </summary>
''' <remarks>Generic database functions should go in here</remarks>
Partial Public Class ClassSQLServerDatabaseConnection_45
    Inherits ClassNoSQLDatabaseConnection_45
    ''' <summary>
    ''' Created on the first Connect and reused afterwards; later Connect calls close it and swap
    ''' its connection string rather than build a new object.
    ''' </summary>
    Private DBConnection As SqlConnection
    ''' <summary>
    ''' Holds the reader opened by ExecuteReader; it is closed on every exit path there so the
    ''' connection can run the next command.
    ''' </summary>
    Private DBDataAdapter As SqlDataReader
    ''' <summary>
    ''' Shared by ExecuteStmt, which always replaces it, and ExecuteReader, which may reuse whatever
    ''' command is currently stored here.
    ''' </summary>
    Private DBSqlCmd As SqlCommand
    ''' <summary>
    ''' Set after each successful open so ExecuteReader binds a fresh command to the reopened
    ''' connection; cleared once that command exists so later reads only swap the text.
    ''' </summary>
    Private m_NeedsNewSQLCmd As Boolean = True
    ''' <summary>
    ''' Raised just before Open and lowered only after it succeeds, so it stays True when the last
    ''' attempt threw.
    ''' </summary>
    Private m_ConnectionTried As Boolean = False
    Private m_ConnectionFailed As Boolean = False
    ''' <summary>
    ''' Connects to a database with the specified database connection properties.
    ''' </summary>
    ''' <param name="dbConnProps">The database connection properties.</param>
    ''' <remarks>
    ''' This method is used for connecting to the database using the provided connection properties.
    ''' It assigns the database name, WithTimeZone, LogWithTimeZone, Timeout, NumberOfRetries, and ReconnectTime
    ''' from the <paramref name="dbConnProps"/> object. It then sets the DBConnectionString based on the
    ''' properties provided in <paramref name="dbConnProps"/>. If the DBConnection object is not initialized,
    ''' a new SqlConnection is created and opened. The state of the connection is set to Open, and a log entry
    ''' is created if logging is enabled. If an exception occurs during the connection process, the state is set
    ''' to ErrorOpeningDB and a log entry is created.
    ''' </remarks>
    Public Overrides Sub Connect(dbConnProps As ClassDBConnectionProperties)
        Try
            DBName = dbConnProps.Database
            WithTimeZone = dbConnProps.WithTimeZone
            LogWithTimeZone = dbConnProps.LogWithTimeZone
            Timeout = dbConnProps.Timeout
            NumberOfRetries = dbConnProps.NumberOfRetries
            ReconnectTime = dbConnProps.ReconnectTime
            Dim LocalBuilder As New SqlClient.SqlConnectionStringBuilder()
            ' Port 0 and the SQL Server default 1433 keep the bare host; any other port is
            ' appended after a comma, so host dbhost with port 1444 gives the data source
            ' dbhost,1444.
            If dbConnProps.Port <> 0 AndAlso dbConnProps.Port <> 1433 Then
                LocalBuilder.DataSource = dbConnProps.Host + "," + dbConnProps.Port.ToString
            Else
                LocalBuilder.DataSource = dbConnProps.Host
            End If

            LocalBuilder.InitialCatalog = DBName
            ' With Windows authentication no user or password goes into the string; otherwise both
            ' come from the properties.
            If dbConnProps.WinNTAuthtentication Then
                LocalBuilder.IntegratedSecurity = True
            Else
                LocalBuilder.IntegratedSecurity = False
                LocalBuilder.UserID = dbConnProps.UserId
                LocalBuilder.Password = dbConnProps.Password
            End If
            ' Trust the database server cert
            LocalBuilder.Encrypt = SqlConnectionEncryptOption.Mandatory
            ' Encryption is always required; when the lookup gives no certificate path and the
            ' properties allow it, the server certificate is accepted without validation.
            Dim ServerCertificate As String = DbTrustStore.TrustedCertPath(dbConnProps.Host)
            If ServerCertificate = "" AndAlso dbConnProps.TrustServerCertificate Then ' No CA cert installed
                LocalBuilder.TrustServerCertificate = True
            End If
            LocalBuilder.ConnectTimeout = dbConnProps.ConnectTimeout
            DBConnectionString = LocalBuilder.ConnectionString
            ' The certificate path is appended to the finished string by hand rather than set
            ' through the builder.
            If ServerCertificate <> "" Then
                DBConnectionString &= ";ServerCertificate=" & ServerCertificate
            End If
            ' On reconnect the existing object is closed first, because the connection string may
            ' only be changed while the connection is closed; errors from that close are ignored.
            If DBConnection Is Nothing Then
                DBConnection = New Microsoft.Data.SqlClient.SqlConnection(DBConnectionString)
            Else
                If DBConnection.State <> ConnectionState.Closed Then
                    Try
                        DBConnection.Close()
                    Catch ex As Exception

                    End Try
                End If
                DBConnection.ConnectionString = DBConnectionString
            End If
            ' If Open throws, this stays True and the catch block sets m_ConnectionFailed as well.
            m_ConnectionTried = True
            DBConnection.Open()
            m_NeedsNewSQLCmd = True

            ' Logs when the alarm log is on, or when the data log is on and its group filter is
            ' empty or equals this connection's Name; the same test recurs throughout the class.
            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Name)) Then
                ' A copy of the builder is used for logging so the password is masked as *****
                ' without changing the string that was actually used.
                Dim LogBuilder As New SqlClient.SqlConnectionStringBuilder(LocalBuilder.ConnectionString)
                If LogBuilder.Password <> "" Then LogBuilder.Password = "*****"
                FENREVELLogs.LogCustomString(Name, "Connect: Trying connection to engine: DBConnectionString: " + LogBuilder.ConnectionString + If(ServerCertificate <> "", ";ServerCertificate=" & ServerCertificate, ""))
            End If
            m_ConnectionTried = False
            m_ConnectionFailed = False
            State = ClassEnumerations_45.ConnectionStateTypes_45.Open
            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Name)) Then
                FENREVELLogs.LogCustomString(Name, "Connect: Opened database " + DBName)
            End If
            ' The error key is present only after an earlier failure, so the OK system entry is
            ' written once per recovery and not on every connect.
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" + Name & "_+_DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" + Name & "_+_DatabaseConnection1")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodInfo.GetCurrentMethod.Name, 1, Me.GetType().Name + ": " + DBName + " OK")
                End If
            End SyncLock
        Catch ex As Exception
            ' State becomes ErrorOpeningDB, and the key added below keeps further failures from
            ' adding a second entry until a successful connect removes it.
            m_ConnectionFailed = True
            State = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Name)) Then
                FENREVELLogs.LogCustomString(Name, "Connect: Exception: " + ex.Message)
            End If
            ' The system error text joins the type name, database, exception message and a hint
            ' derived from that message.
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodInfo.GetCurrentMethod.Name, 1, Me.GetType().Name + ": " + DBName + " Main Exception: " + ex.Message + ClassCommon_45.FriendlyDbConnectHint(ex.Message), False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" + Name & "_+_DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" + Name & "_+_DatabaseConnection1", True)
                End If
            End SyncLock
        End Try
    End Sub
    ''' <summary>
    ''' Close errors are ignored so State always ends as Closed, even when no connection was ever
    ''' created.
    ''' </summary>
    Public Overrides Sub CloseConnection()
        Try
            If DBConnection IsNot Nothing Then DBConnection.Close()
        Catch ex As Exception
        End Try
        State = ClassEnumerations_45.ConnectionStateTypes_45.Closed
    End Sub

    ''' <summary>
    ''' Executes a SQL statement.
    ''' </summary>
    ''' <param name="SQLCmd">The SQL statement to execute.</param>
    ''' <returns>True if the statement is executed successfully, False otherwise.</returns>
    Public Overrides Function ExecuteStmt(ByVal SQLCmd As String) As Boolean
        Try
            ' Returns False without logging when Connect has never run; a connection that exists
            ' but is closed is reopened before the command runs.
            If DBConnection Is Nothing Then
                Return False
            End If
            If DBConnection.State <> ConnectionState.Open Then
                DBConnection.Open()
            End If
            ' A new command is built on every call, with Timeout as its command timeout, and it
            ' replaces the one ExecuteReader may reuse.
            DBSqlCmd = New SqlCommand(SQLCmd, DBConnection)
            DBSqlCmd.CommandTimeout = Timeout
            DBSqlCmd.ExecuteNonQuery()
            ' On success, clears a latched ExecuteStatement error and logs OK; on failure the
            ' catch latches it and keeps the message in Last_Execute_Error.
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" + Name & "_+_ExecuteStatement") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" + Name & "_+_ExecuteStatement")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodInfo.GetCurrentMethod.Name, 1, Me.GetType().Name + ": " + DBName + " OK")
                End If
            End SyncLock
            Return True
        Catch ex As Exception
            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodInfo.GetCurrentMethod.Name, 1, Me.GetType().Name + ": " + DBName + " Main Exception: " + ex.Message + ClassCommon_45.FriendlyDbConnectHint(ex.Message), False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" + Name & "_+_ExecuteStatement") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" + Name & "_+_ExecuteStatement", True)
                End If
            End SyncLock

            Last_Execute_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Executes a SQL command and returns the first row of the result as a list of dictionaries.
    ''' Each dictionary represents a row in the result set, with the column names as keys and the column values as values.
    ''' </summary>
    ''' <param name="SQLCmd">The SQL command to execute.</param>
    ''' <param name="Columns">The list of table columns.</param>
    ''' <returns>The list of dictionaries representing the result set.</returns>
    Public Overrides Function ExecuteReader(ByVal SQLCmd As String, Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))
        Try
            ' After Connect a new command is built with the current Timeout; after that only the
            ' text changes, so any command ExecuteStmt stored meanwhile is reused with its own
            ' settings.
            If m_NeedsNewSQLCmd Then
                DBSqlCmd = New SqlCommand(SQLCmd, DBConnection)
                DBSqlCmd.CommandTimeout = Timeout
                m_NeedsNewSQLCmd = False
            Else
                DBSqlCmd.CommandText = SQLCmd
            End If
            DBDataAdapter = DBSqlCmd.ExecuteReader()

            ' Looks up each column by Name once before reading; an empty Columns list gives an
            ' empty array, and a single fetched row then becomes one empty dictionary.
            Dim ColOrdinals(Columns.Count - 1) As Integer
            For I As Integer = 0 To Columns.Count - 1
                Try
                    ColOrdinals(I) = DBDataAdapter.GetOrdinal(Columns(I).Name)
                Catch
                    ' A missing column is marked -1 and logged, not treated as a failure; its key
                    ' still appears in the result with a value of Nothing.
                    ColOrdinals(I) = -1
                    If FENREVELLogs.m_LogTransactionsDatabase Then
                        FENREVELLogs.LogCustomString("Driver-" + Name, "OpenComplete: m_Name: " + Name + " The Column " + Columns(I).Name + " is missing in the table")
                    End If
                    If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReadDB: OpenComplete: m_Name: " + Name + " The Column " + Columns(I).Name + " is missing in the table")
                End Try
            Next

            ' Only the first row is read. No rows returns Nothing, the same value returned on an
            ' exception, so callers cannot tell the two cases apart.
            If DBDataAdapter.HasRows Then
                DBDataAdapter.Read()
            Else
                If DBDataAdapter IsNot Nothing Then
                    DBDataAdapter.Close()
                End If
                Return Nothing
            End If

            Dim AllValues As New List(Of Dictionary(Of String, Object))
            Dim ValuesForThisRecord As New Dictionary(Of String, Object)
            For I As Integer = 0 To Columns.Count - 1
                Dim ValueForThisRecord As Object = Nothing
                If ColOrdinals(I) > -1 Then
                    If DBDataAdapter.Item(ColOrdinals(I)) IsNot DBNull.Value Then
                        ValueForThisRecord = DBDataAdapter.Item(ColOrdinals(I))
                    End If
                End If
                ' Keys come from RawName while the lookup used Name; a repeated RawName makes Add
                ' throw, and the catch then returns Nothing.
                ValuesForThisRecord.Add(Columns(I).RawName, ValueForThisRecord)
            Next
            AllValues.Add(ValuesForThisRecord)
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" + Name & "_+_ExecuteReader") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" + Name & "_+_ExecuteReader")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, MethodInfo.GetCurrentMethod.Name, 1, Me.GetType().Name + ": " + DBName + " OK")
                End If
            End SyncLock
            If DBDataAdapter IsNot Nothing Then
                DBDataAdapter.Close()
            End If
            Return AllValues
        Catch ex As Exception
            If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, MethodInfo.GetCurrentMethod.Name, 1, Me.GetType().Name + ": " + DBName + " Main Exception: " + ex.Message + ClassCommon_45.FriendlyDbConnectHint(ex.Message), False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" + Name & "_+_ExecuteReader") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" + Name & "_+_ExecuteReader", True)
                End If
            End SyncLock
            ' The reader is closed in the catch too, in its own Try, so a failed close cannot hide
            ' the original error that was already logged.
            If DBDataAdapter IsNot Nothing Then
                Try
                    DBDataAdapter.Close()
                Catch
                End Try
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns already-fetched rows into one dictionary per row keyed by RawName, in the same shape
    ''' ExecuteReader returns; it never touches the connection.
    ''' </summary>
    Public Overrides Function GetTableData(TableData As Object, Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))
        Dim AllValues As New List(Of Dictionary(Of String, Object))
        Dim ValuesForThisRecord As Dictionary(Of String, Object) = Nothing
        ' TableData has to be a DataRowCollection; this conversion sits outside any Try, so any
        ' other type throws out of the method.
        Dim TableRows As DataRowCollection = TableData
        Dim ValueForThisRecord As Object = Nothing
        For Each row As DataRow In TableRows
            ValuesForThisRecord = New Dictionary(Of String, Object)
            For Each col In Columns
                Try
                    ValueForThisRecord = Nothing
                    ' Columns are looked up by their lowercased Name. A missing column throws
                    ' inside the Try, is logged, and leaves the value as Nothing.
                    If row.Item(col.Name.ToLower) IsNot DBNull.Value Then
                        ' Date-typed columns are converted to Date; every other type is stored
                        ' exactly as the row holds it.
                        If col.Type.Equals(ClassFENREVELProperties.DataTypeDBTypes.DateTimeData) Then
                            ValueForThisRecord = CType(row.Item(col.Name.ToLower), Date)
                        Else
                            ValueForThisRecord = row.Item(col.Name.ToLower)
                        End If
                    End If
                Catch ex As Exception
                    If FENREVELLogs.m_LogTransactionsAlarmLog OrElse (FENREVELLogs.m_LogTransactionsDataLog AndAlso (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                        FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
                    End If
                End Try
                ' Add sits outside the Try, so a RawName repeated in Columns makes the whole call
                ' throw.
                ValuesForThisRecord.Add(col.RawName, ValueForThisRecord)
            Next
            AllValues.Add(ValuesForThisRecord)
        Next
        Return AllValues
    End Function
End Class

''' <summary>
''' Custom serialization writes a version number with the fields, so the reading constructor can
''' tell which fields the stream contains.
''' </summary>
<Serializable>
Friend Class ClassUpdateQuery_45
    Implements System.Runtime.Serialization.ISerializable
    Friend UseUpdate As Boolean 'Old System used insert and overwrite. New System does updates. We need to keep both engines running at the same time.
    Friend InsertIfRecordDoesNotExist As Boolean
    Friend QueryString As String
    Public Sub New(ByVal localUseUpdate As Boolean, localInsertIfRecordDoesNotExist As Boolean, ByVal localQueryString As String)
        Try
            UseUpdate = localUseUpdate
            InsertIfRecordDoesNotExist = localInsertIfRecordDoesNotExist
            QueryString = localQueryString
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassUpdateQuery: New: Main Exception: " + ex.Message)
        End Try
    End Sub
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        Try
            ' Fields are read only for version 1 or higher; a stream without a VersionNumber or
            ' one of the fields throws, the error is logged, and the remaining fields keep their
            ' defaults.
            Dim ObjVersionNumber As Integer = info.GetInt32("VersionNumber")
            If ObjVersionNumber >= 1 Then
                UseUpdate = info.GetBoolean("UseUpdate")
                InsertIfRecordDoesNotExist = info.GetBoolean("InsertIfRecordDoesNotExist")
                QueryString = info.GetString("QueryString")
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassUpdateQuery: New: Main Exception: " + ex.Message)
        End Try
    End Sub
    Public Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            ' Must match the version check in the deserializing constructor; the key names here
            ' and there must stay identical.
            Dim VersionNumber As Integer = 1
            info.AddValue("VersionNumber", VersionNumber)
            info.AddValue("UseUpdate", UseUpdate)
            info.AddValue("InsertIfRecordDoesNotExist", InsertIfRecordDoesNotExist)
            info.AddValue("QueryString", QueryString)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassUpdateQuery: GetObjectData: Main Exception: " + ex.Message)
        End Try
    End Sub
End Class

''' <summary>
''' This class integrates with the dynamic object mechanism of the framework.
''' It also supports dynamic members - you can add new members at runtime, without a compiler error.
''' </summary>
Public Class SerializableDynamicObject
    Implements System.Dynamic.IDynamicMetaObjectProvider

    ''' <summary>
    ''' Holds the values of dynamically added members.
    ''' </summary>
    Public ReadOnly _dynamicProperties As IDictionary(Of String, Object) = New Dictionary(Of String, Object)()

    ''' <summary>
    ''' Built from the runtime type, so public instance properties of derived classes count as
    ''' declared. Select is deferred, so every Contains call walks the captured property array
    ''' again.
    ''' </summary>
    Private ReadOnly _declaredPropertyNames As IEnumerable(Of String) = Me.[GetType]().GetProperties(BindingFlags.Public Or BindingFlags.GetProperty Or BindingFlags.SetProperty Or BindingFlags.Instance).[Select](Of String)(Function(p) p.Name)

    Private Function IDynamicMetaObjectProvider_GetMetaObject(expression As System.Linq.Expressions.Expression) As System.Dynamic.DynamicMetaObject Implements System.Dynamic.IDynamicMetaObjectProvider.GetMetaObject
        Return New SerializableDynamicMetaObject(expression, Me, AddressOf GetMemberNames)
    End Function

    ''' <summary>
    ''' Sets the value of a specified property.
    ''' </summary>
    Protected Function SetValue(name As String, value As Object) As Object
        ' Declared properties are written through reflection; any other name goes to the
        ' dictionary, overwriting an earlier value with no error.
        If _declaredPropertyNames.Contains(name) Then
            Me.[GetType]().GetProperty(name).SetValue(Me, value)
            Return value
        Else
            ' Unlike AddProperty, the indexer used here adds or replaces a key and never throws
            ' for a name that already exists.
            _dynamicProperties(name) = value
            Return value
        End If
    End Function

    ''' <summary>
    ''' Returns the specified property value. The specified property can be a static property, written with C# or VB, or a dynamic property.
    ''' </summary>
    Protected Function GetValue(name As String) As Object
        If _declaredPropertyNames.Contains(name) Then
            Return Me.[GetType]().GetProperty(name).GetValue(Me)
        Else
            Dim value As Object = Nothing
            ' An unknown name leaves value as Nothing, so missing and explicitly stored Nothing
            ' values look the same.
            _dynamicProperties.TryGetValue(name, value)
            Return value
        End If
    End Function

    ''' <summary>
    ''' Returns the specified property value
    ''' </summary>
    ''' <typeparam name="T"> The type of the property</typeparam>
    Protected Function GetValue(Of T)(name As String) As T
        Dim value = GetValue(name)

        ' A missing value gives the default of T, for example 0 when T is Integer, rather than
        ' throwing.
        If value Is Nothing Then
            Return Nothing
        End If

        Return CType(value, T)
    End Function

    Private Function GetMemberNames() As IEnumerable(Of String)
        Dim dynamicNames As IEnumerable(Of String) = _dynamicProperties.Keys
        ' Declared names come first, then dynamic ones; Concat is lazy, so keys added after this
        ' call still show up when the result is enumerated.
        Return _declaredPropertyNames.Concat(dynamicNames)
    End Function

    Public Sub AddProperty(key As String, value As Object)
        ' Goes straight to the dictionary and skips the declared-property check; Add throws if the
        ' key was already set by SetValue or an earlier AddProperty.
        _dynamicProperties.Add(key, value)
    End Sub
End Class
