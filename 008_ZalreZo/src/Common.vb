' Picks a concrete database connection object from a provider name, closes a connection that is
' being replaced, turns SQL connection error text into user hints, and runs a one-time delete of
' data-log records. ClassDBConnDelete_45 does all its work from its constructor. It raises the
' shared pending-delete flag, then StartDBDelete gets a provider through SetProvider, closing any
' earlier one with CloseReplacedProvider. StartDBDelete then reads the host, port, user and
' password out of the connection string and connects using a ClassDBConnectionProperties. Finally
' it pulls the table, field and cutoff value out of a bracketed DELETE string and calls
' DeleteManyRecords. The shared flags in ModuleOPCSystems_45 are reset only when the delete fails.
Imports System.Threading
#If LINUX_NOTUSED = False Then
Imports System.Net.NetworkInformation
#End If
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports System.Xml.Serialization
Imports MongoDB.Bson

''' <summary>
''' Stateless shared helpers used by connection setup and teardown code.
''' </summary>
Friend NotInheritable Class ClassCommon_45

    ''' <summary>
    ''' Turns a raw database connection error into an actionable hint for the user.
    ''' Empty if no specific hint applies.
    ''' </summary>
    Friend Shared Function FriendlyDbConnectHint(msg As String) As String
        ' A null message becomes empty, and everything is lower-cased, so the Contains checks
        ' below ignore case and an empty or null message falls through to the empty result.
        Dim m As String = (If(msg, "")).ToLowerInvariant()
        ' The branches are tested in order and the first match wins. For example, a message
        ' holding both "login failed for user" and "timed out" gets the login hint, not the
        ' timeout hint.
        If m.Contains("sspi") OrElse m.Contains("target principal name is incorrect") Then
            Return " — Windows Authentication (Kerberos/SPN) failed. Either switch this connection to SQL Server authentication (turn off Windows/Integrated authentication and enter a SQL login + password), or have your DBA register the SQL Server's SPN. Also confirm the server name/instance is exactly right, e.g. HOST\SQLEXPRESS."
        ElseIf m.Contains("login failed for user") Then
            Return " — the login was rejected: check the SQL username and password, and that the login has access to this database."
        ElseIf m.Contains("network-related") OrElse m.Contains("server was not found") OrElse
               m.Contains("error: 40") OrElse m.Contains("error: 26") OrElse m.Contains("provider: named pipes") Then
            Return " — the server/instance could not be reached: confirm the server name and instance, that SQL Server is running, and that TCP/IP is enabled and not firewalled (a named SQL Express instance also needs the SQL Server Browser service running)."
        ElseIf m.Contains("cannot open database") Then
            Return " — the server was reached but the database couldn't be opened: check the Database Name and that the login has permission to it."
        ElseIf m.Contains("certificate") OrElse m.Contains("ssl provider") OrElse m.Contains("trust") Then
            Return " — a TLS/certificate problem: install/trust the server's certificate, or (for SQL Server on a trusted network) turn on Trust Server Certificate."
        ElseIf m.Contains("timeout") OrElse m.Contains("timed out") Then
            Return " — the connection timed out: the server is unreachable or slow to respond; verify reachability and the connect timeout."
        End If
        ' Every hint above starts with a space and a dash so it can be appended after the raw
        ' error text. Returning an empty string lets callers append the result unconditionally.
        Return ""
    End Function

    ''' <summary>
    ''' Closes the connection(s) formerly held by a database slot that is about to be replaced. If the same connection object is
    ''' still registered in the shared table under another name, or is still serving one or more PubSub databases other than the
    ''' one being closed, its connection is left open. Swallows errors so a cleanup hiccup can't break the caller.
    ''' </summary>
    Friend Shared Sub CloseReplacedProvider(existing As ClassNoSQLDatabaseConnection_45, sharedTable As Dictionary(Of String, Object))
        ' A slot that held no provider has nothing to close.
        If existing Is Nothing Then Exit Sub
        Try
            If sharedTable IsNot Nothing Then
                ' Enumeration happens under a lock on the dictionary itself, which excludes only
                ' other code that locks the same dictionary object. Exit Sub inside SyncLock still
                ' releases the lock.
                SyncLock sharedTable
                    For Each kvp As KeyValuePair(Of String, Object) In sharedTable
                        ' Identity comparison: the same instance registered under any other key
                        ' keeps the connection open.
                        If Object.ReferenceEquals(kvp.Value, existing) Then Exit Sub
                    Next
                End SyncLock
            End If
            ' Only values that are Booleans set to True count as live users of the connection.
            ' Values of other types and False entries are ignored.
            For Each v As Object In existing.DBConnNames.Values
                If TypeOf v Is Boolean AndAlso CBool(v) Then Exit Sub
            Next
            ' Reached only when no other registration or live database name still uses this
            ' instance. Any exception from the checks or the close is swallowed by the empty
            ' Catch.
            existing.CloseConnection()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Exact, case-sensitive match against enumeration member names, plus two extra spellings that
    ''' also map to SQL Server. MariaDB shares the MySQL class. An unrecognised name returns
    ''' Nothing, so a caller that dereferences the result will throw.
    ''' </summary>
    Friend Shared Function SetProvider(Provider As String) As ClassNoSQLDatabaseConnection_45
        Select Case Provider
            Case ClassEnumerations_45.DBProviderTypes_45.SQLServer.ToString, "SQL_x_Server", "SQL_x_Server_x_MDSE" : Return New ClassSQLServerDatabaseConnection_45
            Case ClassEnumerations_45.DBProviderTypes_45.mySQL.ToString : Return New ClassMySQLDatabaseConnection_45
            Case ClassEnumerations_45.DBProviderTypes_45.MongoDB.ToString : Return New ClassMongoDatabaseConnection_45
            Case ClassEnumerations_45.DBProviderTypes_45.Cassandra.ToString : Return New ClassCassandraDatabaseConnection_45
            Case ClassEnumerations_45.DBProviderTypes_45.PostgreSQL.ToString : Return New ClassPostgresDatabaseConnection_45
            Case ClassEnumerations_45.DBProviderTypes_45.MariaDB.ToString : Return New ClassMySQLDatabaseConnection_45
            Case ClassEnumerations_45.DBProviderTypes_45.SQLite.ToString : Return New ClassSQLiteDatabaseConnection_45
            Case ClassEnumerations_45.DBProviderTypes_45.InfluxDB.ToString : Return New ClassInfluxDBDatabaseConnection_45
            Case ClassEnumerations_45.DBProviderTypes_45.InfluxDBv2.ToString : Return New ClassInfluxDB_V2DatabaseConnection_45
            Case ClassEnumerations_45.DBProviderTypes_45.Oracle.ToString : Return New ClassOracleDatabaseConnection_45
            Case ClassEnumerations_45.DBProviderTypes_45.Redshift.ToString : Return New ClassRedshiftDatabaseConnection_45
            Case ClassEnumerations_45.DBProviderTypes_45.Firebase.ToString : Return New ClassFirebaseDatabaseConnection_45
        End Select
        Return Nothing
    End Function

End Class

''' <summary>
''' A single instance performs one delete, synchronously, inside its constructor. No public member
''' reports the outcome, which appears only in the transaction log and in the shared flags.
''' </summary>
Public Class ClassDBConnDelete_45
    Inherits ClassEnumerations_45

    Private m_Group As String
    Private m_DBName As String
    Private m_ConnectionString As String
    ''' <summary>
    ''' Two provider enumerations are in play: m_Provider picks the connection class, and
    ''' m_DataLogProviderType drives the table-name cleaning in StartDBDelete.
    ''' </summary>
    Private m_Provider As DBProviderTypes_45
    Private m_DeleteString As String
    ''' <summary>
    ''' Stays 0 when the connection string has no "Port=" segment.
    ''' </summary>
    Private m_localPort As Integer = 0
    Private m_Host As String
    Private m_UserId As String
    Private m_Password As String
    ''' <summary>
    ''' Defaults to SQLServer and is overwritten only for the providers listed in StartDBDelete's
    ''' Select, so any other provider is cleaned with SQL Server rules.
    ''' </summary>
    Private m_DataLogProviderType As DBProviderTypes = DBProviderTypes.SQLServer
    Private m_MongoDBSrv As Boolean
    Private m_EnableSSL As Boolean = False
    Private m_SSLCertificate As String = ""
    Private m_SSLKey As String = ""

    Private localNoSQLDatabaseConnection As ClassNoSQLDatabaseConnection_45
    ''' <summary>
    ''' Holds the provider name that built localNoSQLDatabaseConnection. The connection is rebuilt
    ''' unless one exists and this name matches m_Provider.
    ''' </summary>
    Private m_LastSetProvider As String = ""

    ''' <summary>
    ''' The pending-delete flag is raised before any work is done. On success it is left raised
    ''' here, and only StartDBDelete's failure path clears it.
    ''' </summary>
    Public Sub New(ByVal GroupName As String, ByVal DBName As String, ByVal ConnectionString As String, ByVal Provider As DBProviderTypes_45, ByVal DeleteString As String, ByVal MongoDBSrv As Boolean, ByVal EnableSSL As Boolean, ByVal SSLCertificate As String, ByVal SSLKey As String)
        Try
            ModuleOPCSystems_45.DatabaseDeletePending_45 = True
            m_Group = GroupName
            m_DBName = DBName
            m_ConnectionString = ConnectionString
            m_Provider = Provider
            m_DeleteString = DeleteString
            m_MongoDBSrv = MongoDBSrv
            m_EnableSSL = EnableSSL
            m_SSLCertificate = SSLCertificate
            m_SSLKey = SSLKey
            StartDBDelete()
        Catch ex As Exception
            ' Logging requires the data-log switch to be on and the group filter to be empty or
            ' equal to the database name. The comparison uses m_DBName, not the group name.
            If OASLogs.m_LogTransactionsDataLog Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                    OASLogs.LogCustomString(m_DBName, "ClassDBConnDelete:New:", ex)
                End If
            End If
        End Try
    End Sub

    Private Function StartDBDelete() As Boolean
        Try
            If OASLogs.m_LogTransactionsDataLog Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                    OASLogs.LogCustomString(m_DBName, "DELETE Command Beginning", Nothing)
                End If
            End If

            Dim setProviderBool As Boolean = True
            If localNoSQLDatabaseConnection IsNot Nothing Then
                If m_LastSetProvider = m_Provider.ToString Then
                    setProviderBool = False
                End If
            End If
            If setProviderBool Then
                ' Passing Nothing for the shared table skips the registration check, so the old
                ' connection is closed unless one of its DBConnNames entries is True.
                ClassCommon_45.CloseReplacedProvider(localNoSQLDatabaseConnection, Nothing)
                localNoSQLDatabaseConnection = ClassCommon_45.SetProvider(m_Provider.ToString)
                m_LastSetProvider = m_Provider.ToString
            End If
            ' If SetProvider returned Nothing, this line throws and the Catch below logs the
            ' failure and resets the shared state.
            localNoSQLDatabaseConnection.Name = m_Group
            localNoSQLDatabaseConnection.GroupType = "DataLog"

            ' Each ";"-separated segment is matched by Contains, and Replace strips the key. For
            ' example, "Host=db1;Port=27017;UserId=u;Password=p" gives m_Host "db1" and
            ' m_localPort 27017. A non-numeric port makes CInt throw into the Catch.
            Dim tempConnArray() As String = m_ConnectionString.Split(";")
            For Each item As String In tempConnArray
                If item.Contains("Host=") Then
                    m_Host = item.Replace("Host=", "")
                ElseIf item.Contains("Port=") Then
                    m_localPort = CInt(item.Replace("Port=", ""))
                ElseIf item.Contains("UserId=") Then
                    m_UserId = item.Replace("UserId=", "")
                ElseIf item.Contains("Password=") Then
                    m_Password = item.Replace("Password=", "")
                End If
            Next
            ' Positional arguments: empty retention, WithTimeZone True, LogWithTimeZone False,
            ' bulk-copy and command timeouts of 30, 3 retries, reconnect 60, empty organization,
            ' and CreateDB False. Because the 18-argument constructor is used, the Windows-auth,
            ' trust-certificate and connect-timeout settings keep their defaults.
            localNoSQLDatabaseConnection.Connect(New ClassDBConnectionProperties(m_Host, m_localPort, m_DBName, m_UserId, m_Password, "", True, False, 30, 30, 3, 60, "", m_MongoDBSrv, m_EnableSSL, m_SSLCertificate, m_SSLKey, False))

            ' The delete string must look like "... FROM [t] WHERE [f] ... 'v' ...". The offsets 6
            ' and 7 are the lengths of "FROM [" and "WHERE [". For "DELETE FROM [Log1] WHERE
            ' [Stamp] < 'X'" this yields table "Log1", and the next lines give field "Stamp".
            Dim TableName As String = m_DeleteString.Substring(m_DeleteString.IndexOf("FROM [") + 6)
            TableName = TableName.Substring(0, TableName.IndexOf("] WHERE"))

            Dim ConditionFieldName As String = m_DeleteString.Substring(m_DeleteString.IndexOf("WHERE [") + 7)
            ConditionFieldName = ConditionFieldName.Substring(0, ConditionFieldName.IndexOf("]"))

            ' The value is whatever sits between the first two single quotes anywhere in the
            ' string, giving "X" in the example above.
            Dim ConditionFieldValue As String = m_DeleteString.Substring(m_DeleteString.IndexOf("'") + 1)
            ConditionFieldValue = ConditionFieldValue.Substring(0, ConditionFieldValue.IndexOf("'"))

            ' Translates the connection enumeration into the data-log enumeration for the cleaning
            ' call. Unlisted members such as InfluxDBv2, Redshift and Firebase keep the SQLServer
            ' default.
            Select Case m_Provider
                Case DBProviderTypes_45.MSMQ
                    m_DataLogProviderType = DBProviderTypes.MSMQ
                Case DBProviderTypes_45.SQLServerDesktop_MDSE
                    m_DataLogProviderType = DBProviderTypes.SQLServerDesktop_MDSE
                Case DBProviderTypes_45.SQLServer
                    m_DataLogProviderType = DBProviderTypes.SQLServer
                Case DBProviderTypes_45.MSAccess
                    m_DataLogProviderType = DBProviderTypes.MSAccess
                Case DBProviderTypes_45.Oracle
                    m_DataLogProviderType = DBProviderTypes.Oracle
                Case DBProviderTypes_45.ODBC
                    m_DataLogProviderType = DBProviderTypes.ODBC
                Case DBProviderTypes_45.mySQL
                    m_DataLogProviderType = DBProviderTypes.mySQL
                Case DBProviderTypes_45.MongoDB
                    m_DataLogProviderType = DBProviderTypes.MongoDB
                Case DBProviderTypes_45.Cassandra
                    m_DataLogProviderType = DBProviderTypes.Cassandra
                Case DBProviderTypes_45.PostgreSQL
                    m_DataLogProviderType = DBProviderTypes.PostgreSQL
                Case DBProviderTypes_45.MariaDB
                    m_DataLogProviderType = DBProviderTypes.MariaDB
                Case DBProviderTypes_45.SQLite
                    m_DataLogProviderType = DBProviderTypes.SQLite
                Case DBProviderTypes_45.InfluxDB
                    m_DataLogProviderType = DBProviderTypes.InfluxDB
            End Select
            ' The cleaned, provider-specific name is stored on the connection, while GetTable
            ' below receives the raw bracketed name.
            localNoSQLDatabaseConnection.DBTableComplete = OASDataLog.CleanDBFieldName(TableName, True, m_DataLogProviderType, True, False, ModuleCommon.CleanDBFieldTypes.Complete)
            localNoSQLDatabaseConnection.GetTable(TableName, 1)

            ' The cutoff text is parsed with DateTime.Parse under the current culture. Text that
            ' cannot be parsed throws a FormatException, which is caught below. The returned count
            ' is only logged.
            Dim DeletedCount As Integer = localNoSQLDatabaseConnection.DeleteManyRecords(ConditionFieldName, DateTime.Parse(ConditionFieldValue))
            If OASLogs.m_LogTransactionsDataLog Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                    OASLogs.LogCustomString(m_DBName, DeletedCount.ToString() & " documents deleted.", Nothing)
                    OASLogs.LogCustomString(m_DBName, "DELETE Command Completed Successfully", Nothing)
                End If
            End If

            ' The connection is closed after a successful delete.
            If localNoSQLDatabaseConnection IsNot Nothing Then localNoSQLDatabaseConnection.CloseConnection()

            Return True
        Catch ex As Exception
            If OASLogs.m_LogTransactionsDataLog Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                    OASLogs.LogCustomString(m_DBName, "Error deleting records, could not open database connection: Exception: ", ex)
                End If
            End If
            ' On any failure, the data-logging counter and both pending-delete globals are reset,
            ' so shared state no longer reports a delete in progress.
            ModuleOPCSystems_45.ProcessDataLoggingCountSinceDelete_45 = 0
            ModuleOPCSystems_45.DatabaseDeletePending_45 = False
            ModuleOPCSystems_45.DatabaseDeletePendingName_45 = ""
            If localNoSQLDatabaseConnection IsNot Nothing Then localNoSQLDatabaseConnection.CloseConnection()
        End Try
        ' Reached only through the Catch, so False always means the delete did not finish.
        Return False
    End Function
End Class

''' <summary>
''' A plain settings bag handed to a provider's Connect. Fields left unset keep the defaults
''' declared here.
''' </summary>
Public Class ClassDBConnectionProperties
    Public Host As String
    Public Port As Integer
    Public Database As String
    Public UserId As String
    Public Password As String
    Public RetentionTime As String
    Public Cluster As String
    Public AccessKeyId As String
    Public SecretAccessKey As String
    Public AmazonRegion As String
    Public WithTimeZone As Boolean
    Public LogWithTimeZone As Boolean
    Public BulkCopyTimeout As Integer = 30
    Public Timeout As Integer = 30
    ''' <summary>
    ''' Defaults to 0 retries, while StartDBDelete passes 3 explicitly.
    ''' </summary>
    Public NumberOfRetries As Integer = 0
    Public ReconnectTime As Integer = 60
    Public Organization As String
    Public MongoDBSrv As Boolean
    Public EnableSSL As Boolean = False
    Public SSLCertificate As String = ""
    Public SSLKey As String = ""
    Public CreateDB As Boolean = False
    ' MS SQL data-log options: WinNTAuthtentication is the MS SQL *Windows* authentication toggle (True = Windows auth / Integrated Security on the
    ' connection string; False = SQL-login auth). TrustServerCertificate relaxes TLS validation. ConnectTimeout is the SQL TCP connect timeout (seconds).
    Public WinNTAuthtentication As Boolean = True
    Public TrustServerCertificate As Boolean = True
    Public ConnectTimeout As Integer = 15

    ''' <summary>
    ''' Leaves every field at its declared default, with strings other than the SSL ones remaining
    ''' Nothing.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Leaves Cluster, AccessKeyId, SecretAccessKey and AmazonRegion as Nothing, and keeps
    ''' WinNTAuthtentication True, TrustServerCertificate True and ConnectTimeout 15. The Org
    ''' argument is stored in Organization.
    ''' </summary>
    Public Sub New(ByVal Host As String,
                   ByVal Port As Integer,
                   ByVal Database As String,
                   ByVal UserId As String,
                   ByVal Password As String,
                   ByVal RetentionTime As String,
                   ByVal WithTimeZone As Boolean,
                   ByVal LogWithTimeZone As Boolean,
                   ByVal BulkCopyTimeout As Integer,
                   ByVal Timeout As Integer,
                   ByVal NumberOfRetries As Integer,
                   ByVal ReconnectTime As Integer,
                   ByVal Org As String,
                   ByVal MongoDBSrv As Boolean,
                   ByVal EnableSSL As Boolean,
                   ByVal SSLCertificate As String,
                   ByVal SSLKey As String,
                   ByVal CreateDB As Boolean)
        Me.Host = Host
        Me.Port = Port
        Me.Database = Database
        Me.UserId = UserId
        Me.Password = Password
        Me.RetentionTime = RetentionTime
        Me.WithTimeZone = WithTimeZone
        Me.LogWithTimeZone = LogWithTimeZone
        Me.BulkCopyTimeout = BulkCopyTimeout
        Me.Timeout = Timeout
        Me.NumberOfRetries = NumberOfRetries
        Me.ReconnectTime = ReconnectTime
        Me.Organization = Org
        Me.MongoDBSrv = MongoDBSrv
        Me.EnableSSL = EnableSSL
        Me.SSLCertificate = SSLCertificate
        Me.SSLKey = SSLKey
        Me.CreateDB = CreateDB
    End Sub

    ''' <summary>
    ''' Sets all 25 fields, including the cloud credentials and the three SQL Server authentication
    ''' and timeout options that the shorter overload leaves at their defaults.
    ''' </summary>
    Public Sub New(ByVal Host As String,
                   ByVal Port As Integer,
                   ByVal Database As String,
                   ByVal UserId As String,
                   ByVal Password As String,
                   ByVal RetentionTime As String,
                   ByVal Cluster As String,
                   ByVal AccessKeyId As String,
                   ByVal SecretAccessKey As String,
                   ByVal AmazonRegion As String,
                   ByVal WithTimeZone As Boolean,
                   ByVal LogWithTimeZone As Boolean,
                   ByVal BulkCopyTimeout As Integer,
                   ByVal Timeout As Integer,
                   ByVal NumberOfRetries As Integer,
                   ByVal ReconnectTime As Integer,
                   ByVal Org As String,
                   ByVal MongoDBSrv As Boolean,
                   ByVal EnableSSL As Boolean,
                   ByVal SSLCertificate As String,
                   ByVal SSLKey As String,
                   ByVal CreateDB As Boolean,
                   ByVal WinNTAuthtentication As Boolean,
                   ByVal TrustServerCertificate As Boolean,
                   ByVal ConnectTimeout As Integer)
        Me.Host = Host
        Me.Port = Port
        Me.Database = Database
        Me.UserId = UserId
        Me.Password = Password
        Me.RetentionTime = RetentionTime
        Me.Cluster = Cluster
        Me.AccessKeyId = AccessKeyId
        Me.SecretAccessKey = SecretAccessKey
        Me.AmazonRegion = AmazonRegion
        Me.WithTimeZone = WithTimeZone
        Me.LogWithTimeZone = LogWithTimeZone
        Me.BulkCopyTimeout = BulkCopyTimeout
        Me.Timeout = Timeout
        Me.NumberOfRetries = NumberOfRetries
        Me.ReconnectTime = ReconnectTime
        Me.Organization = Org
        Me.MongoDBSrv = MongoDBSrv
        Me.EnableSSL = EnableSSL
        Me.SSLCertificate = SSLCertificate
        Me.SSLKey = SSLKey
        Me.CreateDB = CreateDB
        Me.WinNTAuthtentication = WinNTAuthtentication
        Me.TrustServerCertificate = TrustServerCertificate
        Me.ConnectTimeout = ConnectTimeout
    End Sub
End Class
