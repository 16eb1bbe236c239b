' Holds the state of one database logging connection: the settings in use (m_ fields), a parallel
' set of Set-prefixed copies of the client settings, error flags, queues, and timing and
' bookkeeping values. Properties and small Friend accessors expose part of this state. A shared
' lock table gives every instance with the same m_DBConnectionNumber one common lock object. The
' constructor records the instance GUID, flags the fr-CA culture and resets the day marker to UTC
' or local time. SetConnNumbers must run before DBConnectionNumber and ConnNumberOnly return
' anything but their defaults of "" and 0.
Option Strict Off
Option Explicit On

Imports System.Collections.Concurrent

Friend Partial Class ClassDBConn_45
    Inherits ClassEnumerations_45

#Region "Private"
    ''' <summary>
    ''' These Boolean flags, down to m_SystemErrorMongoParse, start False like every uninitialized
    ''' VB Boolean field. Each is a separate field, so setting one flag leaves all the others
    ''' unchanged.
    ''' </summary>
    Dim m_NeedsClearDBSystemErrors As Boolean
    Dim m_NeedsClearTableSystemErrors As Boolean
    Dim m_SystemErrorSetParameters1 As Boolean
    Dim m_SystemErrorSetParameters2 As Boolean
    Dim m_SystemErrorOpenConnection1 As Boolean
    Dim m_SystemErrorOpenConnection2 As Boolean
    Dim m_SystemErrorOpenConnection3 As Boolean
    Dim m_SystemErrorOpenConnection4 As Boolean
    Dim m_SystemErrorCloseConnection1 As Boolean
    Dim m_SystemErrorOpenConnection5 As Boolean
    Dim m_SystemErrorOpenConnection6 As Boolean
    Dim m_SystemErrorCreate2 As Boolean
    Dim m_SystemErrorCreate3 As Boolean
    Dim m_SystemErrorCreate4 As Boolean
    Dim m_SystemErrorCreate5 As Boolean
    Dim m_SystemErrorCreate6 As Boolean
    Dim m_SystemErrorCreate7 As Boolean
    Dim m_SystemErrorCreate8 As Boolean
    Dim m_SystemErrorCreate9 As Boolean
    Dim m_SystemErrorCreate10 As Boolean
    Dim m_SystemErrorCreateTable1 As Boolean
    Dim m_SystemErrorCreateTable2 As Boolean
    Dim m_SystemErrorCreateTable4 As Boolean
    Dim m_SystemErrorCreateTable5 As Boolean
    Dim m_SystemErrorCreateTable6 As Boolean
    Dim m_SystemErrorCreateTable7 As Boolean
    Dim m_SystemErrorCreateTable8 As Boolean
    ''' <summary>
    ''' Starts as Nothing rather than "", so a check with IsNothing and a comparison with an empty
    ''' string can give different results here.
    ''' </summary>
    Dim m_NarrowKeyCheckedTable As String = Nothing
    Dim m_SystemErrorCreateFields1 As Boolean
    Dim m_SystemErrorCreateFields2 As Boolean
    Dim m_SystemErrorCreateFields3 As Boolean
    Dim m_SystemErrorCreateFields4 As Boolean
    Dim m_SystemErrorCreateFields5 As Boolean
    Dim m_SystemErrorCreateFields6 As Boolean
    Dim m_SystemErrorCreateFields7 As Boolean
    Dim m_SystemErrorCreateFields8 As Boolean
    Dim m_SystemErrorCreateFields9 As Boolean
    Dim m_SystemErrorCreateFields10 As Boolean
    Dim m_SystemErrorCreateFields11 As Boolean
    Dim m_SystemErrorCreateFields12 As Boolean
    Dim m_SystemErrorCreateFields13 As Boolean
    Dim m_SystemErrorCreateFields14 As Boolean
    Dim m_SystemErrorCreateFields15 As Boolean
    Dim m_SystemErrorCreateFields16 As Boolean
    Dim m_SystemErrorCreateFields17 As Boolean
    Dim m_SystemErrorCreateStoredProcedure1 As Boolean
    Dim m_SystemErrorCreateStoredProcedure2 As Boolean
    Dim m_SystemErrorCreateStoredProcedure3 As Boolean
    Dim m_SystemErrorCreateStoredProcedure4 As Boolean
    Dim m_SystemErrorCreateStoredProcedure5 As Boolean
    Dim m_SystemErrorCreateStoredProcedure6 As Boolean
    Dim m_SystemErrorCreateStoredProcedure7 As Boolean
    Dim m_SystemErrorCreateStoredProcedure8 As Boolean
    Dim m_SystemErrorCreateStoredProcedure9 As Boolean
    Dim m_SystemErrorCreateStoredProcedure10 As Boolean
    Dim m_SystemErrorCreateStoredProcedure11 As Boolean
    Dim m_SystemErrorCreateStoredProcedure12 As Boolean
    Dim m_SystemErrorCreateStoredProcedure13 As Boolean
    Dim m_SystemErrorCreateStoredProcedure14 As Boolean
    Dim m_SystemErrorCreateStoredProcedure15 As Boolean
    Dim m_SystemErrorCreateStoredProcedure16 As Boolean
    Dim m_SystemErrorCreateStoredProcedure17 As Boolean
    Dim m_SystemErrorCreateStoredProcedure18 As Boolean
    Dim m_SystemErrorCreateStoredProcedure19 As Boolean
    Dim m_SystemErrorCreateStoredProcedure20 As Boolean
    Dim m_SystemErrorCreateStoredProcedure21 As Boolean
    Dim m_SystemErrorCreateStoredProcedure22 As Boolean
    Dim m_SystemErrorCreateStoredProcedure23 As Boolean
    Dim m_SystemErrorCreateStoredProcedure24 As Boolean
    Dim m_SystemErrorCreateStoredProcedure25 As Boolean
    Dim m_SystemErrorCreateStoredProcedure26 As Boolean
    Dim m_SystemErrorCreateStoredProcedure27 As Boolean
    Dim m_SystemErrorCreateStoredProcedure28 As Boolean
    Dim m_SystemErrorWrite1 As Boolean
    Dim m_SystemErrorWrite2 As Boolean
    Dim m_SystemErrorWrite3 As Boolean
    Dim m_SystemErrorWrite4 As Boolean
    Dim m_SystemErrorWrite5 As Boolean
    Dim m_SystemErrorWrite6 As Boolean
    Dim m_SystemErrorWrite7 As Boolean
    Dim m_SystemErrorWrite8 As Boolean
    Dim m_SystemErrorWrite9 As Boolean
    Dim m_SystemErrorWrite10 As Boolean
    Dim m_SystemErrorWrite11 As Boolean
    Dim m_SystemErrorWrite12 As Boolean
    Dim m_SystemErrorWrite13 As Boolean
    Dim m_SystemErrorWrite14 As Boolean
    Dim m_SystemErrorWrite15 As Boolean
    Dim m_SystemErrorWrite16 As Boolean
    Dim m_SystemErrorWrite17 As Boolean
    Dim m_SystemErrorWrite18 As Boolean
    Dim m_SystemErrorWrite19 As Boolean
    Dim m_SystemErrorWrite20 As Boolean
    Dim m_SystemErrorWrite21 As Boolean
    Dim m_SystemErrorWrite22 As Boolean
    Dim m_SystemErrorWrite23 As Boolean
    Dim m_SystemErrorWrite24 As Boolean
    Dim m_SystemErrorWrite25 As Boolean
    Dim m_SystemErrorWrite26 As Boolean
    Dim m_SystemErrorWrite27 As Boolean
    Dim m_SystemErrorWrite28 As Boolean
    Dim m_SystemErrorWrite29 As Boolean
    Dim m_SystemErrorWrite30 As Boolean
    Dim m_SystemErrorWrite31 As Boolean
    Dim m_SystemErrorWrite32 As Boolean
    Dim m_SystemErrorWrite33 As Boolean
    Dim m_SystemErrorWrite34 As Boolean
    Dim m_SystemErrorWrite35 As Boolean
    Dim m_SystemErrorWrite36 As Boolean
    Dim m_SystemErrorWrite37 As Boolean
    Dim m_SystemErrorWrite38 As Boolean
    Dim m_SystemErrorWrite39 As Boolean
    Dim m_SystemErrorWrite40 As Boolean
    Dim m_SystemErrorWrite41 As Boolean
    Dim m_SystemErrorWrite42 As Boolean
    Dim m_SystemErrorWrite43 As Boolean
    Dim m_SystemErrorWrite44 As Boolean
    Dim m_SystemErrorWrite45 As Boolean
    Dim m_SystemErrorWrite46 As Boolean
    Dim m_SystemErrorBuffer1 As Boolean
    Dim m_SystemErrorBuffer2 As Boolean
    Dim m_SystemErrorBuffer3 As Boolean
    Dim m_SystemErrorBuffer4 As Boolean
    Dim m_SystemErrorProcess1 As Boolean
    Dim m_SystemErrorMongoParse As Boolean
    Dim m_DisableAllDetailWrites As Boolean = False
    ''' <summary>
    ''' The Dictionary uses the default string comparer, which is ordinal and case-sensitive, so
    ''' keys that differ only in letter case are stored as separate entries.
    ''' </summary>
    Dim m_SystemErrorMultipleWriteDataTypeErrorActiveList As New Generic.Dictionary(Of String, Object)


    Dim m_DBName As String
    Dim m_InstanceGUID As String
    Dim m_DBConnectionNumber As String
    ''' <summary>
    ''' Starts as "" while m_CatConnectionString starts as Nothing, so string operations on this
    ''' field work before any value is assigned.
    ''' </summary>
    Dim m_ConnectionString As String = ""
    Dim m_CatConnectionString As String

    Dim m_LoggingType As LoggingTypeTypes_45
    Dim m_Provider As DBProviderTypes_45
    Dim m_ServerName As String
    Dim m_Database As String
    Dim m_TableName As String
    ''' <summary>
    ''' Typed with DBProviderTypes, not the DBProviderTypes_45 used by m_Provider, so the two fields
    ''' cannot be assigned to each other directly without a conversion.
    ''' </summary>
    Dim m_DataLogProviderType As DBProviderTypes = DBProviderTypes.SQLServer
    Dim m_TableNameComplete As String
    Dim m_localPort As Integer = 0
    Dim m_DBUserName As String
    Dim m_DBPassword As String
    Dim m_UseDateAndTimeField As Boolean = True
    Dim m_DateTimeFieldName As String
    Dim m_UseMilliSecondFieldName As Boolean
    Dim m_MilliSecondFieldName As String
    Dim m_UseMicroSecondFieldName As Boolean
    Dim m_MicroSecondFieldName As String
    Dim m_UseNanoSecondFieldName As Boolean
    Dim m_NanoSecondFieldName As String
    Dim m_UseTagValueForConfirmation As Boolean
    Dim m_TagForConfirmation As String
    Dim m_UseTagValueForErrors As Boolean
    Dim m_TagForErrors As String
    Dim m_ConfirmWithSuccessWhenWrittenToBuffer As Boolean
    Dim m_CreatePrimaryIndexForEventLogging As Boolean
    Dim m_DoNotBufferWhenNullsAreNotAllowedInDatabase As Boolean
    Dim m_DoNotBufferOnError As Boolean
    Dim m_WriteDataImmediately As Boolean
    Dim m_DoNotBufferOnPrimaryIndexFailure As Boolean
    Dim m_EnableTransactionIDProcessing As Boolean
    ''' <summary>
    ''' Defaults to True, unlike the neighbouring Boolean options, which start False.
    ''' </summary>
    Dim m_WriteSingleAfterMultipleWriteFail As Boolean = True
    Dim m_StoredProcedureLogging As Boolean = False
    Dim m_MultipleWriteWithTableLock As Boolean = False
    Dim m_MultipleWriteWithFireEvents As Boolean = False
    ''' <summary>
    ''' A batch size of 0 is the default. The timeouts below default to 30, the reconnect time to 60
    ''' and the multiple-write limit to 10.
    ''' </summary>
    Dim m_BulkCopyBatchSize As Integer = 0
    Dim m_BulkCopyTimeout As Integer = 30
    Dim m_Timeout As Integer = 30
    Dim m_NumberOfRetries As Integer = 0
    Dim m_ReconnectTime As Integer = 60
    Dim m_MultipleWriteLimit As Integer = 10
    Dim m_TimeStampOffsetHours As Integer = 0
    ''' <summary>
    ''' The indexed fields are kept both as one string and as an array. The array starts empty and
    ''' nothing in this class derives it from the string.
    ''' </summary>
    Dim m_InfluxDBIndexedFieldsAsString As String = "DateAndTime"
    Dim m_InfluxDBIndexedFields() As String = {}
    ''' <summary>
    ''' The retention time is kept as text ("7d" by default), not as a number.
    ''' </summary>
    Dim m_InfluxDBRetentionTime As String = "7d"

    Dim m_InfluxDBVersion As ClassOASProperties.VersionTypes = ClassOASProperties.VersionTypes.V1
    Dim m_InfluxDBBucket As String = ""
    Dim m_InfluxDBOrg As String = ""
    Dim m_InfluxDBUrl As String = ""
    Dim m_InfluxDBToken As String = ""

    Dim m_Cluster As String = ""
    Dim m_AccessKey As String = ""
    Dim m_SecretKey As String = ""
    ''' <summary>
    ''' The default Redshift port of 5439 and the region "us-east-2" apply until other values are
    ''' assigned.
    ''' </summary>
    Dim m_RedshiftPort As Integer = 5439
    Dim m_AmazonRegion As String = "us-east-2"

    Dim m_Url As String = ""
    Dim m_EnableSSL As Boolean = False
    Dim m_SSLCertificate As String = ""
    Dim m_SSLKey As String = ""
    Dim m_MongoDBSrv As Boolean = False

    ''' <summary>
    ''' m_Fields and both DateTime arrays are Nothing until they are assigned, so reading their
    ''' length or an element before then throws.
    ''' </summary>
    Dim m_Fields() As ClassDBField_45
    Dim m_CompleteFieldNames As New Generic.Dictionary(Of String, Object)
    Dim m_LastLoggedDateTime() As DateTime
    Dim m_PrevLastLoggedDateTime() As DateTime

    Dim m_UserName As String
    Dim m_Password As String

    Dim m_RemoveOldData As Boolean
    Dim m_RemoveOldDataRequested As Boolean = False
    Dim m_SystemErrorRemoveOldData As Boolean = False
    Dim m_RemoveOldDataDays As Integer
    ''' <summary>
    ''' The field initializer runs before the constructor body, and the constructor then overwrites
    ''' this value with the UTC or local day. For example, at 23:30 local time in UTC-5, Now.Day is
    ''' 14 but UtcNow.Day is 15.
    ''' </summary>
    Dim m_LastDayRemoved As Integer = DateTime.Now.Day
    Dim m_CreateOnlyOneRecord As Boolean
    Dim m_UpdateFirst As Boolean = False
    Dim m_CreateAndVerifyTable As Boolean = True
    Dim m_UsePrimaryIndex As Boolean = False
    Dim m_UseGetAppLock As Boolean = False
    ''' <summary>
    ''' Defaults to 5 rows.
    ''' </summary>
    Dim m_NumberOfWriteHeaderRows As Integer = 5
    Dim m_OpenConnectionString As String
    Dim m_OpenUserName As String
    Dim m_OpenPassword As String
    Dim m_ConnectionState As ConnectionStateTypes_45
    Dim m_LastCompleteState As ConnectionStateTypes_45
    ''' <summary>
    ''' These are non-generic Queues, so they hold Object items and do no locking of their own.
    ''' </summary>
    Dim m_DataQueue As New Queue
    Dim m_UpdateQueue As New Queue
    Dim m_AtLeastOnceRecordContainsUpdate As Boolean
    Dim m_InProcessValuesMaster As Boolean = False
    ''' <summary>
    ''' The size limits default to 4000 and 8000.
    ''' </summary>
    Dim m_MaxCharSize As Integer = 4000
    Dim m_MaxVarcharSize As Integer = 8000
    Dim m_DateTimeFieldHighRes As Boolean
    Dim m_WithTimeZone As Boolean = True
    Dim m_LogWithTimeZone As Boolean = False
    Dim m_ProcessValuesReportCount As Integer
    ''' <summary>
    ''' -1 stands for "no row index recorded", since valid indexes start at 0.
    ''' </summary>
    Dim m_LastSuccessRowIndexOnFailure As Integer = -1
    ''' <summary>
    ''' Set to the UTC time when the object is created, not to a past time.
    ''' </summary>
    Dim m_ProcessValuesLastWriteTime As DateTime = DateTime.UtcNow
    Dim m_TotalTime As Long
    Dim m_Executions As Long
    ''' <summary>
    ''' Both start one day before construction, so a comparison made right after construction
    ''' already sees a full day elapsed.
    ''' </summary>
    Dim m_LastTimeCreatingDB As DateTime = DateTime.UtcNow.AddDays(-1)
    Dim m_LastTimeOpenedDBWithError As DateTime = DateTime.UtcNow.AddDays(-1)
    ''' <summary>
    ''' Friend fields like this one can be read and written by other code in the assembly, not only
    ''' through this class's members.
    ''' </summary>
    Friend NeedsOpenConnectionFromNewParameters As Boolean = False
    Friend m_ParametersAreSet As Boolean = False
    Dim m_InOpenConnection As Boolean = False

    ' Client settings
    Dim SetVersionNumber As Integer
    ''' <summary>
    ''' The Set-prefixed fields are separate storage from their m_ counterparts. Assigning one
    ''' leaves the other unchanged.
    ''' </summary>
    Dim SetName As String = ""
    Dim GroupNameForInfluxDBV2 As String = ""
    Dim SetLoggingType As LoggingTypeTypes_45
    Dim SetDBProvider As DBProviderTypes_45
    Dim SetDBServerName As String
    Dim SetDatabaseName As String
    Dim SetTableName As String
    Dim SetPortNumber As Integer = 0
    Dim SetWinNTAuthtentication As Boolean ' Security setting (windows authentication vs SQL authentication)
    ''' <summary>
    ''' The connect timeout defaults to 15, while SetTimeout and SetBulkCopyTimeout default to 30.
    ''' </summary>
    Dim SetConnectTimeout As Integer = 15
    Dim SetDBUserName As String
    Dim SetDBPassword As String
    Dim SetUseDateAndTimeField As Boolean
    Dim SetDateAndTimeField As String
    Dim SetUseMilliSecondFieldName As Boolean
    Dim SetMilliSecondFieldName As String
    Dim SetUseMicroSecondFieldName As Boolean
    Dim SetMicroSecondFieldName As String
    Dim SetUseNanoSecondFieldName As Boolean
    Dim SetNanoSecondFieldName As String
    Dim SetFields() As ClassDBField_45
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
    Dim SetBulkCopyTimeout As Integer = 30
    Dim SetTimeout As Integer = 30
    Dim SetNumberOfRetries As Integer = 0
    Dim SetReconnectTime As Integer = 60
    Dim SetUserName As String
    Dim SetPassword As String
    Dim SetMultipleWriteLimit As Integer = 10
    Dim SetTimeStampOffsetHours As Integer = 0
    ''' <summary>
    ''' Stays "" and 0 until SetConnNumbers assigns both values.
    ''' </summary>
    Dim SetDBConnectionNumber As String = ""
    Dim SetConnNumberOnly As Integer = 0
    Dim SetEnableTransactionIDProcessing As Boolean = False
    ''' <summary>
    ''' The default of "DateAndTime" matches m_InfluxDBIndexedFieldsAsString.
    ''' </summary>
    Dim SetInfluxDBIndexedFields As String = "DateAndTime"
    Dim SetInfluxDBRetentionTime As String = "7d"
    Dim SetInfluxDBVersion As ClassOASProperties.VersionTypes = ClassOASProperties.VersionTypes.V1
    Dim SetInfluxDBBucket As String = ""
    Dim SetInfluxDBOrg As String = ""
    Dim SetInfluxDBUrl As String = ""
    Dim SetInfluxDBToken As String = ""
    Dim SetCluster As String = ""
    Dim SetAccessKey As String = ""
    Dim SetSecretKey As String = ""
    Dim SetRedshiftPort As Integer = 5439
    Dim SetAmazonRegion As String = "us-east-2"
    Dim SetUrl As String = ""
    Dim SetEnableSSL As Boolean = False
    Dim SetSSLCertificate As String = ""
    Dim SetSSLKey As String = ""
    Dim SetMongoDBSrv As Boolean = False
    Dim SetFirebird As Boolean = False


    Dim m_LastAlarmState As Boolean 'keep track of alarm state
    Dim SetDateTimeFieldHighRes As Boolean
    Dim SetWithTimeZone As Boolean
    Dim SetLogWithTimeZone As Boolean
    ''' <summary>
    ''' NeedsReOpen and NeedsOpenConnectionFromSetParameters are private. SetToOpenAgain and
    ''' ProcesingBufferFiles are Friend and open to the rest of the assembly.
    ''' </summary>
    Dim NeedsReOpen As Boolean = False
    Friend SetToOpenAgain As Boolean = False
    Dim NeedsOpenConnectionFromSetParameters As Boolean = False
    Friend ProcesingBufferFiles As Boolean = False


    'Process raw data writes
    Dim m_LastCheckBufferToWriteDirectlyTime As DateTime = DateTime.UtcNow
    ''' <summary>
    ''' A non-generic Queue, so callers must do their own locking when several threads touch it.
    ''' </summary>
    Friend RawWriteValuesQueue As New Queue
    Friend WaitingForUpdateRawWrite As Boolean
    Friend SetWriteValuesPending As Boolean = False
    Friend CheckSendLogCount As Integer = 0
    Friend WriteIsPending As Boolean = False
    Friend WriteQueueHasValues As Boolean = False

    ''' <summary>
    ''' A List(Of Object), so it accepts items of any type without a compile-time check.
    ''' </summary>
    Dim BufferredFileNames As New List(Of Object)
    ''' <summary>
    ''' Defaults to True.
    ''' </summary>
    Dim m_UseSQLBulkCopy As Boolean = True
    Dim m_JustSwitchingFromSQLBulkCopy As Boolean
    ''' <summary>
    ''' Set only by the constructor, and only when the current culture name is exactly "fr-CA".
    ''' </summary>
    Dim m_ForceToenCA As Boolean
#End Region

    Dim m_WriteExecutionCount As Integer

    Dim m_SetConnString As String = ""

    Dim m_LastMultipleWriteDataToFileTransactionID As Integer = 0

    Friend LastTryWasOpening As Boolean = False
    Friend FlagForClosing As Boolean = False

    ''' <summary>
    ''' Starts True, so a new instance counts as closed until other code clears the flag.
    ''' </summary>
    Friend m_Closed As Boolean = True

    ''' <summary>
    ''' Nothing until it is assigned.
    ''' </summary>
    Dim localNoSQLDatabaseConnection As ClassNoSQLDatabaseConnection_45

    Dim m_LastSetProvider As String = ""
    Dim m_CheckBufferedState As Boolean = True

#Region "Write Locks"
    ''' <summary>
    ''' Shared, so one dictionary serves every instance in the process. Instances with equal
    ''' connection numbers get the same lock object.
    ''' </summary>
    Private Shared ReadOnly ConnectionWriteLocks As New ConcurrentDictionary(Of String, Object)()

    ''' <summary>
    ''' A Nothing connection number is mapped to "", so every instance whose m_DBConnectionNumber is
    ''' still unset shares a single lock. Under a race GetOrAdd may build more than one object, but
    ''' it stores and returns just one. The key is m_DBConnectionNumber, not SetDBConnectionNumber,
    ''' so SetConnNumbers does not change which lock is returned.
    ''' </summary>
    Private Function ConnectionWriteLock() As Object
        Return ConnectionWriteLocks.GetOrAdd(If(m_DBConnectionNumber, ""), Function(key) New Object())
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' True only for InfluxDB, InfluxDBv2 and Firebase. Every other provider value gives False.
    ''' </summary>
    Private ReadOnly Property RowTimeKeepsMilliseconds As Boolean
        Get
            Return (m_Provider = DBProviderTypes_45.InfluxDB) OrElse (m_Provider = DBProviderTypes_45.InfluxDBv2) OrElse (m_Provider = DBProviderTypes_45.Firebase)
        End Get
    End Property

    ''' <summary>
    ''' Returns the field directly, without taking ConnectionWriteLock.
    ''' </summary>
    Public ReadOnly Property ConnectionState() As ClassEnumerations_45.ConnectionStateTypes_45
        Get
            'can only if this is just a simple property to return a value.  cannot have a sub.  
            Return m_ConnectionState
        End Get
    End Property

    Public ReadOnly Property LastCompleteState() As ClassEnumerations_45.ConnectionStateTypes_45
        Get
            'can only if this is just a simple property to return a value.  cannot have a sub.  
            Return m_LastCompleteState
        End Get
    End Property
#End Region


#Region "Public"
    ''' <summary>
    ''' The culture check is an exact string comparison. "fr-FR" or "fr" leave m_ForceToenCA False.
    ''' </summary>
    Public Sub New(ByVal SetIntanceGUID As String)
        Dim CultureName As String = System.Threading.Thread.CurrentThread.CurrentCulture.Name
        If CultureName = "fr-CA" Then
            m_ForceToenCA = True
        End If
        m_InstanceGUID = SetIntanceGUID
        ' When TimeStampIsUTC is True, the day marker follows UTC. Otherwise it keeps the local
        ' day, replacing the value set by the field initializer.
        If TimeStampIsUTC Then
            m_LastDayRemoved = DateTime.UtcNow.Day
        Else
            m_LastDayRemoved = DateTime.Now.Day
        End If
    End Sub

#End Region

#Region "Internal"

    ''' <summary>
    ''' Returns SetDBConnectionNumber, not m_DBConnectionNumber, so the result comes from
    ''' SetConnNumbers and can differ from the key that ConnectionWriteLock uses.
    ''' </summary>
    Friend Function DBConnectionNumber() As String
        Return SetDBConnectionNumber
    End Function

    ''' <summary>
    ''' Returns 0 until SetConnNumbers has been called.
    ''' </summary>
    Friend Function ConnNumberOnly() As Integer
        Return SetConnNumberOnly
    End Function

    Friend Function InstanceGUID() As String
        Return m_InstanceGUID
    End Function

    ''' <summary>
    ''' Reads Count without any lock, so the value can be out of date if another thread changes the
    ''' queue.
    ''' </summary>
    Friend Function DataQueueCount() As Integer

        Return m_DataQueue.Count

    End Function


    ''' <summary>
    ''' Returns "" until m_SetConnString is assigned.
    ''' </summary>
    Friend Function SetConnString() As String
        Return m_SetConnString
    End Function

    ''' <summary>
    ''' Assigns both Set values together and leaves m_DBConnectionNumber untouched.
    ''' </summary>
    Friend Sub SetConnNumbers(ByVal NewDBConnectionNumber As String, ByVal NewConnNumberOnly As Integer)

        SetDBConnectionNumber = NewDBConnectionNumber
        SetConnNumberOnly = NewConnNumberOnly
    End Sub
#End Region
End Class
