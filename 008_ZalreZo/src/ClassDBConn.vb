' Holds the state of one database logging connection: its settings, connection and command objects
' for SQL Server, MySQL and Oracle, thread-safe queues of pending values, and a large set of
' Boolean error flags. Most settings exist twice, as Set-prefixed fields and as m_-prefixed
' fields, and the two sets start with matching defaults. The code here exposes the connection
' state read-only, stores the instance identifier and connection numbers, and at construction
' fixes the culture handling and the starting day for old-data removal. The connection-number
' accessors read only the Set-prefixed fields written by SetConnNumbers.
Imports Microsoft.Data.SqlClient

Friend Partial Class ClassDBConn
    'Errors
    Private m_NeedsClearDBSystemErrors As Boolean
    Private m_NeedsClearTableSystemErrors As Boolean

    Private m_SystemErrorSetParameters1 As Boolean
    Private m_SystemErrorSetParameters2 As Boolean
    Private m_SystemErrorOpenConnection1 As Boolean
    Private m_SystemErrorOpenConnection2 As Boolean
    Private m_SystemErrorOpenConnection3 As Boolean
    Private m_SystemErrorOpenConnection4 As Boolean
    Private m_SystemErrorCloseConnection1 As Boolean
    Private m_SystemErrorOpenConnection5 As Boolean
    Private m_SystemErrorOpenConnection6 As Boolean
    Private m_SystemErrorCreate2 As Boolean
    Private m_SystemErrorCreate3 As Boolean
    Private m_SystemErrorCreate4 As Boolean
    Private m_SystemErrorCreate5 As Boolean
    Private m_SystemErrorCreate6 As Boolean
    Private m_SystemErrorCreate7 As Boolean
    Private m_SystemErrorCreate8 As Boolean
    Private m_SystemErrorCreate9 As Boolean
    Private m_SystemErrorCreate10 As Boolean
    Private m_SystemErrorCreateTable1 As Boolean
    Private m_SystemErrorCreateTable2 As Boolean
    Private m_SystemErrorCreateTable3 As Boolean
    Private m_SystemErrorCreateTable4 As Boolean
    Private m_SystemErrorCreateTable5 As Boolean
    Private m_SystemErrorCreateTable6 As Boolean
    Private m_SystemErrorCreateTable7 As Boolean
    Private m_SystemErrorCreateFields1 As Boolean
    Private m_SystemErrorCreateFields2 As Boolean
    Private m_SystemErrorCreateFields3 As Boolean
    Private m_SystemErrorCreateFields4 As Boolean
    Private m_SystemErrorCreateFields5 As Boolean
    Private m_SystemErrorCreateFields6 As Boolean
    Private m_SystemErrorCreateFields7 As Boolean
    Private m_SystemErrorCreateFields8 As Boolean
    Private m_SystemErrorCreateFields9 As Boolean
    Private m_SystemErrorCreateFields10 As Boolean
    Private m_SystemErrorCreateFields11 As Boolean
    Private m_SystemErrorCreateFields12 As Boolean
    Private m_SystemErrorCreateFields13 As Boolean
    Private m_SystemErrorCreateFields14 As Boolean
    Private m_SystemErrorCreateFields15 As Boolean
    Private m_SystemErrorCreateFields16 As Boolean
    Private m_SystemErrorCreateFields17 As Boolean
    Private m_SystemErrorCreateStoredProcedure1 As Boolean
    Private m_SystemErrorCreateStoredProcedure2 As Boolean
    Private m_SystemErrorCreateStoredProcedure3 As Boolean
    Private m_SystemErrorCreateStoredProcedure4 As Boolean
    Private m_SystemErrorCreateStoredProcedure5 As Boolean
    Private m_SystemErrorCreateStoredProcedure6 As Boolean
    Private m_SystemErrorCreateStoredProcedure7 As Boolean
    Private m_SystemErrorCreateStoredProcedure8 As Boolean
    Private m_SystemErrorCreateStoredProcedure9 As Boolean
    Private m_SystemErrorCreateStoredProcedure10 As Boolean
    Private m_SystemErrorCreateStoredProcedure11 As Boolean
    Private m_SystemErrorCreateStoredProcedure12 As Boolean
    Private m_SystemErrorCreateStoredProcedure13 As Boolean
    Private m_SystemErrorCreateStoredProcedure14 As Boolean
    Private m_SystemErrorCreateStoredProcedure15 As Boolean
    Private m_SystemErrorCreateStoredProcedure16 As Boolean
    Private m_SystemErrorCreateStoredProcedure17 As Boolean
    Private m_SystemErrorCreateStoredProcedure18 As Boolean
    Private m_SystemErrorCreateStoredProcedure19 As Boolean
    Private m_SystemErrorCreateStoredProcedure20 As Boolean
    Private m_SystemErrorCreateStoredProcedure21 As Boolean
    Private m_SystemErrorCreateStoredProcedure22 As Boolean
    Private m_SystemErrorCreateStoredProcedure23 As Boolean
    Private m_SystemErrorCreateStoredProcedure24 As Boolean
    Private m_SystemErrorCreateStoredProcedure25 As Boolean
    Private m_SystemErrorCreateStoredProcedure26 As Boolean
    Private m_SystemErrorCreateStoredProcedure27 As Boolean
    Private m_SystemErrorCreateStoredProcedure28 As Boolean

    Private m_SystemErrorWrite1 As Boolean
    Private m_SystemErrorWrite2 As Boolean
    Private m_SystemErrorWrite3 As Boolean
    Private m_SystemErrorWrite4 As Boolean
    Private m_SystemErrorWrite5 As Boolean
    Private m_SystemErrorWrite6 As Boolean
    Private m_SystemErrorWrite7 As Boolean
    Private m_SystemErrorWrite8 As Boolean
    Private m_SystemErrorWrite9 As Boolean
    Private m_SystemErrorWrite10 As Boolean
    Private m_SystemErrorWrite11 As Boolean
    Private m_SystemErrorWrite12 As Boolean
    Private m_SystemErrorWrite13 As Boolean
    Private m_SystemErrorWrite14 As Boolean
    Private m_SystemErrorWrite15 As Boolean
    Private m_SystemErrorWrite16 As Boolean
    Private m_SystemErrorWrite17 As Boolean
    Private m_SystemErrorWrite18 As Boolean
    Private m_SystemErrorWrite19 As Boolean
    Private m_SystemErrorWrite20 As Boolean
    Private m_SystemErrorWrite21 As Boolean
    Private m_SystemErrorWrite22 As Boolean
    Private m_SystemErrorWrite23 As Boolean
    Private m_SystemErrorWrite24 As Boolean
    Private m_SystemErrorWrite25 As Boolean
    Private m_SystemErrorWrite26 As Boolean
    Private m_SystemErrorWrite27 As Boolean
    Private m_SystemErrorWrite28 As Boolean
    Private m_SystemErrorWrite29 As Boolean
    Private m_SystemErrorWrite30 As Boolean
    Private m_SystemErrorWrite31 As Boolean
    Private m_SystemErrorWrite32 As Boolean
    Private m_SystemErrorWrite33 As Boolean
    Private m_SystemErrorWrite34 As Boolean
    Private m_SystemErrorWrite35 As Boolean
    Private m_SystemErrorWrite36 As Boolean
    Private m_SystemErrorWrite37 As Boolean
    Private m_SystemErrorWrite38 As Boolean
    Private m_SystemErrorWrite39 As Boolean
    Private m_SystemErrorWrite40 As Boolean
    Private m_SystemErrorWrite41 As Boolean
    Private m_SystemErrorWrite42 As Boolean
    Private m_SystemErrorWrite43 As Boolean
    Private m_SystemErrorWrite44 As Boolean
    Private m_SystemErrorWrite45 As Boolean
    Private m_SystemErrorBuffer1 As Boolean
    Private m_SystemErrorBuffer2 As Boolean
    Private m_SystemErrorBuffer3 As Boolean
    Private m_SystemErrorBuffer4 As Boolean

    Private m_SystemErrorProcess1 As Boolean
    ''' <summary>
    ''' The explicit False matches the Boolean default, so the field starts cleared like the flags
    ''' above.
    ''' </summary>
    Private m_DisableAllDetailWrites As Boolean = False
    ''' <summary>
    ''' Created per instance and empty at construction; the default comparer makes its String keys
    ''' case-sensitive.
    ''' </summary>
    Private m_SystemErrorMultipleWriteDataTypeErrorActiveList As New Dictionary(Of String, Object)
    Private m_Name As String
    Private m_InstanceGUID As String

    ''' <summary>
    ''' Separate MySQL connection objects are kept for different uses, and each is Nothing until it
    ''' is assigned.
    ''' </summary>
    Private m_mySQLConn As MySqlConnector.MySqlConnection
    Private m_sqlCreateConnection As Microsoft.Data.SqlClient.SqlConnection
    Private m_CreatemySQLConnection As MySqlConnector.MySqlConnection
    Private m_DeletemySQLConnection As MySqlConnector.MySqlConnection

    ''' <summary>
    ''' One command field per provider, each Nothing until assigned.
    ''' </summary>
    Private m_SQLcmd As Microsoft.Data.SqlClient.SqlCommand
    Private m_OracleCmd As Oracle.ManagedDataAccess.Client.OracleCommand
    Private m_mySQLCmd As MySqlConnector.MySqlCommand

    Private m_mySQLBulkCmd As MySqlConnector.MySqlCommand
    Private m_SQLBulkLockCmd As Microsoft.Data.SqlClient.SqlCommand
    Private m_SQLBulkReleaseCmd As Microsoft.Data.SqlClient.SqlCommand

    ''' <summary>
    ''' Initialising to Nothing matches the default for reference fields, so these commands do not
    ''' exist until they are built.
    ''' </summary>
    Private m_SQLUpdateCommand As Microsoft.Data.SqlClient.SqlCommand = Nothing
    Private m_OracleUpdateCommand As Oracle.ManagedDataAccess.Client.OracleCommand = Nothing
    Private m_mySQLUpdateCommand As MySqlConnector.MySqlCommand = Nothing
    Private m_mySQLDeleteCommand As MySqlConnector.MySqlCommand = Nothing

    Private m_sqlCreate_cmd As Microsoft.Data.SqlClient.SqlCommand
    Private m_bulkCopyTable As DataTable

    ''' <summary>
    ''' Declared without New, so it stays Nothing until assigned, and any use before that throws a
    ''' NullReferenceException.
    ''' </summary>
    Private m_AllOracleBulkValues As Dictionary(Of Integer, List(Of Object))
    Private m_bulkCopy As Microsoft.Data.SqlClient.SqlBulkCopy
    Private m_OracleDBSqlCmdInsertMult As Oracle.ManagedDataAccess.Client.OracleCommand
    Private m_MaxCharSize As Integer = 4000
    Private m_MaxVarcharSize As Integer = 8000

    Private m_DBConnectionNumber As String
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so string operations on it do not throw
    ''' before it is set, unlike m_ServerName and m_DatabaseName, which start as Nothing.
    ''' </summary>
    Private m_ConnectionString As String = ""
    Private m_MSMQ_QueueName As String = ""
    Private m_LoggingType As LoggingTypeTypes
    Private m_Provider As DBProviderTypes
    Private m_ServerName As String
    Private m_DatabaseName As String
    ''' <summary>
    ''' Defaults to SQLServer, whereas m_Provider has no initializer and so starts at the enum's
    ''' zero value.
    ''' </summary>
    Private m_DataLogProviderType As DBProviderTypes = DBProviderTypes.SQLServer
    Private m_DatabaseNameClean As String
    Private m_DatabaseNameComplete As String
    Private m_OracleUseTNSNamesFile As Boolean
    Private m_OracleTNSNamesFolder As String
    Private m_TableName As String
    Private m_TableNameClean As String
    Private m_TableNameComplete As String
    ''' <summary>
    ''' The schema part of the table name starts as dbo until it is replaced.
    ''' </summary>
    Private m_TableCleanSchema As String = "dbo"
    Private m_TableCleanShortName As String
    Private m_TableNameCompleteFinal As String
    Private m_ConnectTimeout As Integer = 15
    Private m_PortNumber As Integer = 0
    Private m_DBUserName As String
    Private m_DBPassword As String
    Private m_UseDateAndTimeField As Boolean = True
    Private m_DateTimeFieldName As String
    Private m_DateTimeFieldHighRes As Boolean
    Private m_WithTimeZone As Boolean = True
    Private m_LogWithTimeZone As Boolean = False
    Private m_UseMilliSecondFieldName As Boolean
    Private m_MilliSecondFieldName As String
    Private m_UseMicroSecondFieldName As Boolean
    Private m_MicroSecondFieldName As String
    Private m_UseNanoSecondFieldName As Boolean
    Private m_NanoSecondFieldName As String
    Private m_UseTagValueForConfirmation As Boolean
    Private m_TagForConfirmation As String
    Private m_UseTagValueForErrors As Boolean
    Private m_TagForErrors As String
    Private m_ConfirmWithSuccessWhenWrittenToBuffer As Boolean
    Private m_CreatePrimaryIndexForEventLogging As Boolean
    Private m_DoNotBufferWhenNullsAreNotAllowedInDatabase As Boolean
    Private m_DoNotBufferOnError As Boolean
    Private m_WriteDataImmediately As Boolean
    Private m_DoNotBufferOnPrimaryIndexFailure As Boolean
    Private m_EnableTransactionIDProcessing As Boolean
    Private m_WriteSingleAfterMultipleWriteFail As Boolean = True
    Private m_StoredProcedureLogging As Boolean = False
    Private m_MultipleWriteWithTableLock As Boolean = False
    Private m_MultipleWriteWithFireEvents As Boolean = False
    Private m_BulkCopyBatchSize As Integer = 0
    Private m_BulkCopyTimeout As Integer = 30

    Private m_Timeout As Integer = 30

    ''' <summary>
    ''' These defaults match SetNumberOfRetries, SetReconnectTime, SetRetryWaitTime and
    ''' SetMultipleWriteLimit. m_RetryWaitTime is a Double, so it can hold a fractional wait.
    ''' </summary>
    Private m_NumberOfRetries As Integer = 0
    Private m_ReconnectTime As Integer = 60
    Private m_RetryWaitTime As Double = 1
    Private m_MultipleWriteLimit As Integer = 10
    Private m_TimeStampOffsetHours As Integer = 0
    ''' <summary>
    ''' The field array has no size, so it is Nothing until an array is assigned, and indexing it
    ''' before that throws.
    ''' </summary>
    Private m_Fields() As ClassDBField
    Private m_CompleteFieldNames As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Both timestamp arrays start as Nothing, and neither has a length until it is assigned.
    ''' </summary>
    Private m_LastLoggedDateTime() As DateTime
    Private m_PrevLastLoggedDateTime() As DateTime
    Private m_UserName As String
    Private m_Password As String
    Private m_RemoveOldData As Boolean = False
    Private m_RemoveOldDataRequested As Boolean = False
    Private m_RemoveOldDataDays As Integer = 90
    Private m_LastDayRemoved As Integer = 0
    Private m_CreateOnlyOneRecord As Boolean
    Private m_UpdateFirst As Boolean = False
    Private m_CreateAndVerifyTable As Boolean = True
    Private m_UsePrimaryIndex As Boolean = False
    Private m_UseGetAppLock As Boolean = False
    Private m_NumberOfWriteHeaderRows As Integer = 5

    Private m_OpenConnectionString As String  'For SQL Server only this is the private connection string with password. 
    Private m_OpenUserName As String
    Private m_OpenPassword As String
    ''' <summary>
    ''' Friend fields like these can be read and changed by any code in the same assembly, not only
    ''' by this class.
    ''' </summary>
    Friend NeedsOpenConnectionFromNewParameters As Boolean = False
    Friend m_ParametersAreSet As Boolean = False
    Private m_InOpenConnection As Boolean = False
    Private m_ConnectionState As ConnectionStateTypes
    Private m_LastCompleteState As ConnectionStateTypes
    ''' <summary>
    ''' ConcurrentQueue allows enqueue and dequeue from several threads without extra locking, and
    ''' both queues start empty for each instance.
    ''' </summary>
    Private m_DataQueue As New Concurrent.ConcurrentQueue(Of Object)
    Private m_UpdateQueue As New Concurrent.ConcurrentQueue(Of Object)
    Private m_AtLeastOnceRecordContainsUpdate As Boolean
    Private m_InProcessValuesMaster As Boolean = False
    Private m_ProcessValuesReportCount As Integer
    ''' <summary>
    ''' Starts at -1, which lies below any valid zero-based row index.
    ''' </summary>
    Private m_LastSuccessRowIndexOnFailure As Integer = -1
    ''' <summary>
    ''' Set to the UTC time at construction, so time measured from it starts at the moment the
    ''' object is created.
    ''' </summary>
    Private m_ProcessValuesLastWriteTime As DateTime = DateTime.UtcNow
    Private m_TotalTime As Long
    Private m_Executions As Long
    ''' <summary>
    ''' These start in the past, one day and one year before construction. For an instance created
    ''' at 12:00 UTC, m_LastTimeCreatingDB is 12:00 UTC on the previous day, so an elapsed-time
    ''' check against it already sees 24 hours.
    ''' </summary>
    Private m_LastTimeCreatingDB As DateTime = DateTime.UtcNow.AddDays(-1)
    Private m_LastTimeOpenedDBWithError As DateTime = DateTime.UtcNow.AddYears(-1)

    ''' <summary>
    ''' There is no setter, so the state can only be changed by code inside this class.
    ''' </summary>
    Public ReadOnly Property ConnectionState() As ConnectionStateTypes
        Get
            Return m_ConnectionState
        End Get
    End Property
    ''' <summary>
    ''' Kept separately from ConnectionState, with its own read-only accessor.
    ''' </summary>
    Public ReadOnly Property LastCompleteState() As ConnectionStateTypes
        Get
            Return m_LastCompleteState
        End Get
    End Property

    ''' <summary>
    ''' Both decisions are made once, from the thread and clock at construction time, so a later
    ''' culture change does not affect m_ForceToenCA.
    ''' </summary>
    Public Sub New(SetIntanceGUID As String)
        ' Only an exact match of the current thread's culture name with fr-CA sets the flag.
        ' Otherwise the field keeps its default of False.
        If System.Threading.Thread.CurrentThread.CurrentCulture.Name = "fr-CA" Then
            m_ForceToenCA = True
        End If
        m_InstanceGUID = SetIntanceGUID
        ' m_LastDayRemoved holds the day of the month, from 1 to 31, taken from the UTC or the
        ' local clock according to TimeStampIsUTC. An instance built on the 14th holds 14.
        If TimeStampIsUTC Then
            m_LastDayRemoved = DateTime.UtcNow.Day
        Else
            m_LastDayRemoved = DateTime.Now.Day
        End If
    End Sub
    ''' <summary>
    ''' Returns the Set-prefixed value, which stays an empty string until SetConnNumbers runs, not
    ''' m_DBConnectionNumber.
    ''' </summary>
    Friend Function DBConnectionNumber() As String
        Return SetDBConnectionNumber
    End Function
    ''' <summary>
    ''' Returns 0 until SetConnNumbers has supplied a number.
    ''' </summary>
    Friend Function ConnNumberOnly() As Integer
        Return SetConnNumberOnly
    End Function
    Friend Function InstanceGUID() As String
        Return m_InstanceGUID
    End Function
    ''' <summary>
    ''' The count is taken at the moment of the call, so other threads can change the queue right
    ''' after it is read.
    ''' </summary>
    Friend Function DataQueueCount() As Integer
        Return m_DataQueue.Count
    End Function
    ''' <summary>
    ''' Returns m_SetConnString, which starts as an empty string.
    ''' </summary>
    Friend Function SetConnString() As String
        Return m_SetConnString
    End Function
    ''' <summary>
    ''' Both numbers are set in one call, so DBConnectionNumber and ConnNumberOnly are updated
    ''' together.
    ''' </summary>
    Friend Sub SetConnNumbers(NewDBConnectionNumber As String, NewConnNumberOnly As Integer)
        SetDBConnectionNumber = NewDBConnectionNumber
        SetConnNumberOnly = NewConnNumberOnly
    End Sub

    ''' <summary>
    ''' Dim at class level declares a Private field, so all of these Set-prefixed values are private
    ''' to the class, like the m_-prefixed ones.
    ''' </summary>
    Dim SetVersionNumber As Integer

    Dim SetName As String = ""
    Dim SetLoggingType As LoggingTypeTypes
    Dim SetDBProvider As DBProviderTypes
    Dim SetDBServerName As String
    Dim SetDatabaseName As String
    Dim SetOracleUseTNSNamesFile As Boolean = False
    Dim SetOracleTNSNamesFolder As String = ""
    Dim SetTableName As String
    Dim SetPortNumber As Integer = 0
    ''' <summary>
    ''' The MySQL SSL mode starts as Preferred rather than the enum's zero value.
    ''' </summary>
    Dim SetMySQLSSLMode As ClassOASProperties.MySQLSSLModes = ClassOASProperties.MySQLSSLModes.Preferred
    Dim SetWinNTAuthtentication As Boolean
    ''' <summary>
    ''' Starts True, unlike SetWinNTAuthtentication, which has no initializer and starts False.
    ''' </summary>
    Dim SetTrustServerCertificate As Boolean = True
    Dim SetConnectTimeout As Integer = 15
    Dim SetDBUserName As String
    Dim SetDBPassword As String
    Dim SetUseDateAndTimeField As Boolean
    Dim SetDateAndTimeField As String
    Dim SetDateTimeFieldHighRes As Boolean
    Dim SetWithTimeZone As Boolean
    Dim SetLogWithTimeZone As Boolean
    Dim SetUseMilliSecondFieldName As Boolean
    Dim SetMilliSecondFieldName As String
    Dim SetUseMicroSecondFieldName As Boolean
    Dim SetMicroSecondFieldName As String
    Dim SetUseNanoSecondFieldName As Boolean
    Dim SetNanoSecondFieldName As String
    Dim SetFields() As ClassDBField
    Dim SetRemoveOldData As Boolean
    Dim SetRemoveOldDataDays As Integer
    Dim SetCreateOnlyOneRecord As Boolean
    Dim SetUpdateFirst As Boolean
    Dim SetUsePrimaryIndex As Boolean
    Dim SetUseGetAppLock As Boolean
    Dim SetCreateAndVerifyTable As Boolean
    Dim SetDoNotBufferWhenNullsAreNotAllowedInDatabase As Boolean
    Dim SetDoNotBufferOnError As Boolean
    Dim SetWriteDataImmediately As Boolean
    Dim SetDoNotBufferOnPrimaryIndexFailure As Boolean
    Dim SetWriteSingleAfterMultipleWriteFail As Boolean
    Dim SetStoredProcedureLogging As Boolean
    Dim SetMultipleWriteWithTableLock As Boolean
    Dim SetMultipleWriteWithFireEvents As Boolean
    Dim SetBulkCopyBatchSize As Integer
    ''' <summary>
    ''' These defaults match the m_-prefixed counterparts, m_BulkCopyTimeout, m_Timeout,
    ''' m_NumberOfRetries, m_ReconnectTime, m_RetryWaitTime, m_MultipleWriteLimit and
    ''' m_TimeStampOffsetHours, so the two sets agree before any parameters are applied.
    ''' </summary>
    Dim SetBulkCopyTimeout As Integer = 30
    Dim SetTimeout As Integer = 30
    Dim SetNumberOfRetries As Integer = 0
    Dim SetReconnectTime As Integer = 60
    Dim SetRetryWaitTime As Double = 1
    Dim SetUserName As String
    Dim SetPassword As String
    Dim SetMultipleWriteLimit As Integer = 10
    Dim SetTimeStampOffsetHours As Integer = 0
    Dim SetDBConnectionNumber As String = ""
    Dim SetConnNumberOnly As Integer = 0
    Dim SetEnableTransactionIDProcessing As Boolean = False
    Dim SetFirebird As Boolean = False
    Private m_LastAlarmState As Boolean
    ''' <summary>
    ''' Private, while SetToOpenAgain just below is Friend and can also be changed elsewhere in the
    ''' assembly.
    ''' </summary>
    Private NeedsReOpen As Boolean = False
    Friend SetToOpenAgain As Boolean = False
    Private NeedsOpenConnectionFromSetParameters As Boolean = False
    Friend ProcesingBufferFiles As Boolean = False

    Private m_LastCheckBufferToWriteDirectlyTime As DateTime = DateTime.UtcNow

    ''' <summary>
    ''' A Friend concurrent queue, so code elsewhere in the assembly can enqueue into it from any
    ''' thread.
    ''' </summary>
    Friend RawWriteValuesQueue As New Concurrent.ConcurrentQueue(Of Object)
    Friend WaitingForUpdateRawWrite As Boolean
    Friend SetWriteValuesPending As Boolean = False
    Friend CheckSendLogCount As Integer = 0
    Friend WriteIsPending As Boolean = False
    Friend WriteQueueHasValues As Boolean = False

    ''' <summary>
    ''' Holds Object entries rather than strings, so items read from it must be converted before use
    ''' as names.
    ''' </summary>
    Private BufferredFileNames As New List(Of Object)
    ''' <summary>
    ''' Starts True, unlike most flags here, which default to False.
    ''' </summary>
    Private m_UseSQLBulkCopy As Boolean = True
    Private m_ForceToenCA As Boolean
    Private m_WriteExecutionCount As Integer
    Private m_SetConnString As String = ""
    Private m_LastMultipleWriteDataToFileTransactionID As Integer = 0
    Friend LastTryWasOpening As Boolean = False
    Friend FlagForClosing As Boolean = False
    ''' <summary>
    ''' Starts True, while m_ConnectionState has no initializer and holds the enum's zero value.
    ''' </summary>
    Friend m_Closed As Boolean = True
    Private mySQLVersionLess57 As Boolean = False
    ''' <summary>
    ''' Starts True when the instance is created.
    ''' </summary>
    Private m_CheckBufferedState As Boolean = True
End Class
