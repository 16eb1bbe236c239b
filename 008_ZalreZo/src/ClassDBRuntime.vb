' Holds the configuration and running state of one logging connection that records tag data to a
' database provider, to CSV files, or both. The fields fall into groups: error flags, logging mode
' and timing, CSV naming, provider connection settings, and the dictionaries and concurrent queues
' that stage values before they are written. The constructor stores the instance identifier and
' then calls SetupMerlinFields, so that call runs once for every instance created. The read-only
' Friend properties let other code in the assembly read the provider, state, name, table, logging
' type and database flag without changing them. The Kafka namespace is imported only when the
' NotForAzureIoTEdge compile constant is True.
Imports System
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Text.Json.Serialization
Imports System.Transactions
Imports MongoDB.Driver
#If NotForAzureIoTEdge = True Then
Imports Confluent.Kafka
#End If

Partial Public Class ClassDBRuntime

    ''' <summary>
    ''' One Boolean per error code; the number at the end of each name matches the code given in its
    ''' trailing comment.
    ''' </summary>
    Private m_SystemErrorStop1 As Boolean            '1=Error Date Time Logging
    Private m_SystemErrorRefresh1 As Boolean        '1=Error Date Time Logging
    Private m_SystemErrorSetParameters3 As Boolean '3=Error Name
    Private m_SystemErrorSetParameters7 As Boolean '7=Error Driver
    Private m_SystemErrorProcess2 As Boolean        '2=Timeout on updating
    Private m_SystemErrorProcess3 As Boolean        '3=Log record due
    Private m_SystemErrorProcess4 As Boolean        '4=Quality in subscription
    Private m_SystemErrorProcess7 As Boolean        '7=DB Not defined
    Private m_SystemErrorProcess8 As Boolean        '8=Mongo Error
    Private m_SystemErrorProcess9 As Boolean        '9=Snapshot error
    Private m_SystemErrorProcess10 As Boolean
    Private m_SystemErrorProcess11 As Boolean
    Private m_SystemErrorProcess12 As Boolean
    Private m_SystemErrorProcess13 As Boolean
    Private m_SystemErrorProcess14 As Boolean
    Private m_SystemErrorProcess15 As Boolean
    Private m_SystemErrorProcess16 As Boolean
    Private m_SystemErrorProcess17 As Boolean
    Private m_SystemErrorProcess18 As Boolean        '18=Loss of sync
    Private m_SystemErrorProcess19 As Boolean        '19=Loss of message
    Private m_SystemErrorProcess20 As Boolean        '20=Failed to log data
    ''' <summary>
    ''' Error 22 is kept as a string-keyed dictionary rather than a single Boolean, so more than one
    ''' entry can be recorded at the same time.
    ''' </summary>
    Private m_SystemErrorProcess22List As New Dictionary(Of String, Object)       '22=Failed to write to csv
    Private m_SystemErrorProcess23 As Boolean        '23=DB Table not verified
    Private m_SystemErrorProcess24 As Boolean
    Private m_SystemErrorLicense1 As Boolean        '1=Not licensed
    Private m_SystemErrorMerlin4 As Boolean = False '4=Data Buffer Error
    Private m_SystemErrorLinux01 As Boolean = False
    Private m_Name As String = ""
    Friend DBConnInstanceGUID As String

    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so its length reads as zero before any fields
    ''' are assigned.
    ''' </summary>
    Private m_DBFieldsArray() As ClassDBField = {}
    ''' <summary>
    ''' A VB array declaration gives the upper bound, so this holds two elements, indexes 0 and 1,
    ''' all Nothing until assigned.
    ''' </summary>
    Private m_DataChangeCSVFieldsArray(1) As ClassDBField
    ''' <summary>
    ''' Upper bound 6 gives seven elements, indexes 0 to 6, each Nothing until filled.
    ''' </summary>
    Private m_MerlinDBFieldsArray(6) As ClassDBField

    ''' <summary>
    ''' By default logging is continuous at a rate of 1 with a snapshot time of 60, and it stays
    ''' inactive until m_LoggingActive is set.
    ''' </summary>
    Private m_LoggingType As LoggingTypeTypes = LoggingTypeTypes.Continuous
    Private m_LoggingRate As Double = 1
    Private m_SnapshotTime As Double = 60
    Private m_PerformOPCDeviceRead As Boolean = False
    Private m_LoggingActive As Boolean = False
    Private m_TagForEventDrivenLogging As String
    Private m_EventDrivenDigitalLogType As EventDrivenDigitalLogTypes = EventDrivenDigitalLogTypes.FalseToTrue
    Private m_DateTimeFieldName As String = "DateAndTime"
    Private m_DateTimeFieldHighRes As Boolean = True
    Private m_WithTimeZone As Boolean = True
    Private m_LogWithTimeZone As Boolean = False
    ''' <summary>
    ''' These are .NET custom format strings: "HH" is the 24-hour clock and "fff" is milliseconds,
    ''' so 2:05:09.123 pm on 3 March 2021 renders as "2021-03-03" and "14:05:09.123".
    ''' </summary>
    Private m_Date_Format As String = "yyyy-MM-dd"
    Private m_Time_Format As String = "HH:mm:ss.fff"
    Private m_IncludeTimeField As Boolean = False
    Private m_TimeFieldName As String = "Time"

    'used only for csv files currently
    Private m_UseMilliSecondFieldName As Boolean = True
    Private m_MilliSecondFieldName As String = "ms"
    Private m_UseMicroSecondFieldName As Boolean = False
    Private m_MicroSecondFieldName As String = "us"
    Private m_UseNanoSecondFieldName As Boolean = False
    Private m_NanoSecondFieldName As String = "ns"

    Private m_DataChangeTagFieldName As String = "TagName"
    Private m_DataChangeValueFieldName As String = "DataValue"
    Private m_DataChangeValueDataType As DataTypeTypes = DataTypeTypes.DoubleFloatData
    Private m_DataChangeValueTextLength As Integer = 100
    ''' <summary>
    ''' Starts as an empty array rather than Nothing, like m_DBFieldsArray.
    ''' </summary>
    Private m_DataChangeTagsWithAlias() As ClassTagNamesWithAlias = {}
    Private m_DataChangeTagsHashTable As New Dictionary(Of String, Object)
    Private m_MerlinTagAddedWithoutRefresh As New Dictionary(Of String, Object)
    Private m_DataChangeDeadband As Double = 0
    Private m_IncrementTimeWhenMultipleTagsPerField As Double = 0.001
    Private m_DisableNewTimeStampCheck As Boolean = False
    Private m_CreatePrimaryIndexForEventLogging As Boolean = False
    Private m_KeepItemsOnScanWhenDisabled As Boolean = False
    Private m_DisableLoggingInitialValuesOnActive As Boolean = False
    Private m_DisableLoggingNullValues As Boolean = False
    Private m_DoNotBufferWhenNullsAreNotAllowedInDatabase As Boolean = True
    Private m_DoNotBufferOnError As Boolean = False
    Private m_WriteDataImmediately As Boolean = False
    Private m_DoNotBufferOnPrimaryIndexFailure As Boolean = True
    Private m_EnableTransactionIDProcessing As Boolean = False
    Private m_WriteSingleAfterMultipleWriteFail As Boolean = True
    Private m_StoredProcedureLogging As Boolean = False
    Private m_MultipleWriteWithTableLock As Boolean = False
    Private m_MultipleWriteWithFireEvents As Boolean = False
    Private m_BulkCopyBatchSize As Integer = 0
    Private m_BulkCopyTimeout As Integer = 30
    Private m_Timeout As Integer = 30
    Private m_NumberOfRetries As Integer = 0
    Private m_ReconnectTime As Integer = 60
    Private m_RetryWaitTime As Double = 1
    Private m_MultipleWriteLimit As Integer = 10
    Private m_UseGetAppLock As Boolean = False
    Private m_CreateOnlyOneRecord As Boolean = False

    Private m_TimeOfDayToLogData As TimeSpan = TimeSpan.FromHours(0)
    ''' <summary>
    ''' Field initializers run in textual order, so this copies the value already set on the line
    ''' above, which is zero hours.
    ''' </summary>
    Private m_LastTimeOfDayToLogData As TimeSpan = m_TimeOfDayToLogData
    Private m_SetDateAndTimeToPreviousDay As Boolean = False
    Private m_RemoveOldData As Boolean = False
    Private m_RemoveOldDataDays As Integer = 90
    Private m_RemoveOldCSVFiles As Boolean = False
    Private m_RemoveOldCSVFilesDays As Integer = 90
    Private m_LastDayRemoved As Integer = 0

    Private m_UseDateAndTimeField As Boolean = True
    Private m_UpdateWithQueryString As Boolean = False
    Private m_InsertIfQueryRecordsDoNotExist As Boolean = True
    Private m_QueryString As String
    Private m_UseTagValueForQueryString As Boolean
    Private m_TagForQueryString As String
    Private m_QueryStringToUse As String
    Private m_CreateAndVerifyTable As Boolean = True

    Private m_LogToCSV As Boolean = False
    Private m_AppendYearToCSVFileName As Boolean = False
    Private m_AppendMonthToCSVFileName As Boolean = False
    Private m_AppendDayToCSVFileName As Boolean = False
    Private m_AppendDateToCSVFileName As Boolean = True
    Private m_AppendHourToCSVFileName As Boolean = False
    Private m_AppendMinuteToCSVFileName As Boolean = False
    Private m_PathForCSVFileName As String = ""
    Private m_CSVFileName As String
    Private m_CSVSeparatorCharacter As String = ","
    Private m_IncludeCSVHeader As Boolean = True
    Private m_CSVFileNameExtension As String = ".csv"
    Private m_CSVOverwriteFile As Boolean = False
    Private m_LogBooleanTrueAs1 As Boolean = False
    Private m_triggerConvertedToInt As Boolean = False

    Private m_LogToDB As Boolean = False
    Private m_DBProvider As DBProviderTypes = DBProviderTypes.SQLServer
    Private m_DBServerName As String = "localhost"
    Private m_DatabaseName As String
    Private m_TableName As String
    ''' <summary>
    ''' Each default is the usual listening port of its server: 27017 MongoDB, 9042 Cassandra, 5432
    ''' PostgreSQL, 1433 SQL Server, 1521 Oracle, 3306 MySQL and MariaDB, 8086 InfluxDB, 5439
    ''' Redshift.
    ''' </summary>
    Private m_MongoDBPort As Integer = 27017
    Private m_CassandraPort As Integer = 9042
    Private m_PostgreSQLPort As Integer = 5432
    Private m_SQLServerPort As Integer = 1433
    Private m_OraclePort As Integer = 1521
    Private m_OracleUseTNSNamesFile As Boolean = False
    Private m_OracleTNSNamesFolder As String = ""
    Private m_mySQLPort As Integer = 3306
    Private m_MariaDBPort As Integer = 3306
    Private m_InfluxDBPort As Integer = 8086
    ''' <summary>
    ''' Uses InfluxDB duration syntax, where "7d" means seven days.
    ''' </summary>
    Private m_InfluxDBRetentionTime As String = "7d"
    Private m_InfluxDBIndexedFields As String = "DateAndTime"
    Private m_InfluxDBVersion As ClassOASProperties.VersionTypes = ClassOASProperties.VersionTypes.V1
    Private m_InfluxDBBucket As String = ""
    Private m_InfluxDBOrg As String = ""
    Private m_InfluxDBUrl As String = ""
    Private m_InfluxDBToken As String = ""
    Private m_RedshiftPort As Integer = 5439
    Private m_Cluster As String = ""
    Private m_AccessKey As String = ""
    Private m_SecretKey As String = ""
    Private m_AmazonRegion As String = "us-east-2"
    Private m_Url As String = ""
    Private m_EnableSSL As Boolean = False
    Private m_SSLCertificate As String = ""
    Private m_SSLKey As String = ""
    Private m_MySQLSSLMode As ClassOASProperties.MySQLSSLModes = ClassOASProperties.MySQLSSLModes.Preferred
    Private m_MongoDBSrv As Boolean = False
    Private m_ConvertTimestampsToUTC As Boolean = False
    Private m_ConvertTimestampsToLocalTime As Boolean = False
    ''' <summary>
    ''' Windows authentication is on by default, so the user name and password fields are left unset
    ''' unless it is turned off.
    ''' </summary>
    Private m_UseWinNTAuthentication As Boolean = True
    Private m_TrustServerCertificate As Boolean = True
    Private m_ConnectTimeout As Integer = 15
    Private m_DBUserName As String
    Private m_DBPassword As String

    Private m_UseTagValueForConfirmation As Boolean
    Private m_TagForConfirmation As String
    Private m_UseTagValueForErrors As Boolean
    Private m_TagForErrors As String
    Private m_ConfirmWithSuccessWhenWrittenToBuffer As Boolean
    Private m_TimeStampOffsetHours As Integer = 0

    Private m_DataChangeTagValuesHashtable As New Dictionary(Of String, Object)
    Private m_DataChangeRowTagValuesHashtable As New Dictionary(Of String, Object)

    Private m_InsertOnlyTagsHashtable As New Dictionary(Of String, Object)

    ''' <summary>
    ''' ConcurrentQueue allows one thread to enqueue while another dequeues without an outside lock,
    ''' and the same holds for the other queues declared below.
    ''' </summary>
    Private m_DataChangeQueue As New ConcurrentQueue(Of Object)

    Private m_OneOrMoreLocalTags As Boolean = False
    Private m_LoggingActivePrevious As Boolean = False
    Private m_NumberOfWriteHeaderRows As Integer = 5

    ''' <summary>
    ''' Empty arrays rather than Nothing, so code that reads their length sees zero before any row
    ''' has been built.
    ''' </summary>
    Private m_DataToWriteArray() As Object = {}

    Private m_UpdateQueue As New ConcurrentQueue(Of Object)
    Private m_AtLeaseOneRecordContainsUpdate As Boolean
    Private m_UseUpdateQueue As Boolean = False

    Private m_DataToWriteQueue As New ConcurrentQueue(Of Object)

    Private m_DataToWriteRow() As Object = {}
    ''' <summary>
    ''' Counts the entries placed in m_DataToWriteRow and starts at zero for an empty row.
    ''' </summary>
    Private m_DataToWriteRowCount As Integer = 0

    Private m_MatchingIndex As Integer     'The index at which a datachange with the same tagname exists on the same row
    ''' <summary>
    ''' Starts at -1, which no array element can have, so it means no earlier match until a real
    ''' index is stored.
    ''' </summary>
    Private m_LastMatchingIndex As Integer = -1
    Private m_NeedsRefreshAllLogData As Boolean = False
    Private m_NumberOfContinuousValues As Integer = 0
    ''' <summary>
    ''' Each timestamp field is paired with an IsSet or Set flag, so the flag rather than the
    ''' default DateTime value shows whether a real time has been stored.
    ''' </summary>
    Private m_LastDateTime As DateTime
    Private m_LastDateTimeIsSet As Boolean = False
    Private LastValuesArray() As Object
    Private m_LastLocalDateTime As DateTime
    Private m_LastServiceTimeUpdate As DateTime
    Private m_LastServiceTimeUpdateSet As Boolean = False
    ''' <summary>
    ''' Evaluated once per instance at construction in local time, a century back, so any current
    ''' timestamp compares as later on the first check.
    ''' </summary>
    Private m_LastTimeStamp As DateTime = Date.Now.AddYears(-100)
    Private m_LastTimeStampSet As Boolean = False
    Private m_PreviousEventDrivenTagValue As Object
    Private m_PreviouslyOff As Boolean = True   'Used to determine if logging should occur immediately or wait until the snapshot interval for the very first snapshot
    Private m_LastDayLogged As Integer = 0       'Used to reset LastDayLocked back to zero after the day is changed
    Private m_LastDayLocked As Integer = 0       'Remembers the last day locked to prevent it from being locked again after LastDayLogged is re-sent back from the service
    Private m_TimeOfDayReadyToLog As Boolean = False
    Private m_TimeOfDayToCheck As DateTime        'Tells the service what time of day to check for a logging condition to occur

    Private m_LastNetworkNodeProcessed As String
    Private m_LastLogDataLoggingType As LoggingTypeTypes
    Private m_LastTimeOfRecordSet As Boolean = False
    ''' <summary>
    ''' Uses the same century-old local-time starting value as m_LastTimeStamp, paired with
    ''' m_LastTimeOfRecordSet.
    ''' </summary>
    Private m_LastTimeOfRecord As DateTime = Date.Now.AddYears(-100)
    Private m_CSVFile As ClassCSVFile
    ''' <summary>
    ''' Taken with Date.UtcNow rather than Date.Now, so it must be compared against UTC times,
    ''' unlike the local-time starting values above.
    ''' </summary>
    Private m_LastWatchDogDateTime As DateTime = Date.UtcNow
    Private m_PrevNotLicensedAlarm As Boolean = False
    Private m_ProcessValuesReportCount As Integer 'Used to report every xxx seconds when Service is receiving tag data
    Private m_EventDrivenTagIndexes As New Dictionary(Of String, Object)
    Private m_NumberOfEventDrivenRowsPerEvent As Integer = 0
    Private m_NumberOfEventDrivenColumnsPerEvent As Integer = 0
    Private m_RefreshLogCount As Integer = 0
    ''' <summary>
    ''' Unlike most state here, these are Friend fields, so other code in the assembly can read and
    ''' write them directly.
    ''' </summary>
    Friend SendAllParameters As Boolean = False
    Private m_DBConnParametersSent As Boolean = False
    Friend WriteValuesQueue As New ConcurrentQueue(Of Object)
    Friend OKToSend As Boolean = True
    Private m_PreviousDBConnActive As Boolean = False
    Private m_SnapshotQueue As New ConcurrentQueue(Of Object)
    Private m_LastNumberOfFieldsUsedForSnapshot As Integer
    Private m_FirstTimeInDataQueue As DateTime

    ''' <summary>
    ''' A general flag and a full-refresh flag, plus seven separate cause flags that each record one
    ''' reason a refresh was requested.
    ''' </summary>
    Private RefreshAllLogDataNeeded As Boolean = False
    Private RefreshAllLogDataFullRefreshNeeded As Boolean = False
    Private RefreshAllLogCause01 As Boolean = False
    Private RefreshAllLogCause02 As Boolean = False
    Private RefreshAllLogCause03 As Boolean = False
    Private RefreshAllLogCause04 As Boolean = False
    Private RefreshAllLogCause05 As Boolean = False
    Private RefreshAllLogCause06 As Boolean = False
    Private RefreshAllLogCause07 As Boolean = False

    ''' <summary>
    ''' These flags record whether a start or a set of values has happened yet, and whether alias or
    ''' field changes are still waiting to be applied.
    ''' </summary>
    Private m_RuntimeHasBeenStartAtLeastOnce As Boolean = False
    Private m_DataChangeTagsWithAliasChangedButNotYetSet As Boolean = False
    Private m_FieldsChangedButNotYetSet As Boolean = False
    Private m_SetValuesCalledOnce As Boolean = False

    Private m_TagsNotArray As New Dictionary(Of String, Object)

    Private m_OfflineNodesTags As New Dictionary(Of String, Object)

    Private m_PrevValues As New Dictionary(Of String, Object) 'Used to avoid duplicate logging when server comes on line, disables read log after connection is resumed

    ''' <summary>
    ''' The identifier is assigned before SetupMerlinFields is called, so it is already in place
    ''' when that setup runs.
    ''' </summary>
    Public Sub New(ByVal NewDBConnInstanceGUID As String)

        DBConnInstanceGUID = NewDBConnInstanceGUID
        SetupMerlinFields()

    End Sub

    ''' <summary>
    ''' Read-only, so the provider can only be changed by code inside this class.
    ''' </summary>
    Friend ReadOnly Property DBProvider As DBProviderTypes
        Get
            Return m_DBProvider
        End Get
    End Property

    ''' <summary>
    ''' Reflects m_LoggingActive, which starts False.
    ''' </summary>
    Friend ReadOnly Property LoggingActive As Boolean
        Get
            Return m_LoggingActive
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string rather than Nothing until a name is set, because m_Name is
    ''' initialized to "".
    ''' </summary>
    Friend ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    ''' <summary>
    ''' m_TableName has no initializer, so this returns Nothing until a table name is assigned.
    ''' </summary>
    Friend ReadOnly Property TableName As String
        Get
            Return m_TableName
        End Get
    End Property

    ''' <summary>
    ''' Defaults to Continuous, as set on m_LoggingType.
    ''' </summary>
    Friend ReadOnly Property LoggingType As LoggingTypeTypes
        Get
            Return m_LoggingType
        End Get
    End Property

    ''' <summary>
    ''' False by default, so database logging stays off until m_LogToDB is set.
    ''' </summary>
    Friend ReadOnly Property LogToDB As Boolean
        Get
            Return m_LogToDB
        End Get
    End Property

End Class
