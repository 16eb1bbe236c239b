#Region "Imports"
Imports System.IO


Imports System.Threading
Imports System.Threading.Thread
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization
Imports System.Text.Json

Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Text.Encoding
Imports System.Collections.Concurrent

Imports System.Text.RegularExpressions
Imports UAClientServerHelpers
Imports System.Net.Sockets
Imports FENREVEL_PLC_Driver
Imports Newtonsoft.Json.Linq
Imports System.ComponentModel.Design
Imports System.Security.AccessControl
Imports System.Globalization.CultureTypes
#End Region

Partial Public Class ClassDB
    Implements ISerializable
#Region "Variables"

    'Used for the delegates - and for debug and help log

    ''' <summary>
    ''' Starts as an empty array, not Nothing, so Length is 0 and a For Each over it runs zero times
    ''' before any fields are added.
    ''' </summary>
    Private m_DBFieldsArray() As ClassDBField = {}
    ''' Array of CSV data change field names and types - there is always 2 elements
    Private m_DataChangeCSVFieldsArray(1) As ClassDBField

    Private m_InfluxDBIndexedFields As String = "DateAndTime"

    Private m_InfluxDBVersion As ClassFENREVELProperties.VersionTypes = ClassFENREVELProperties.VersionTypes.V1
    Private m_InfluxDBBucket As String = ""
    Private m_InfluxDBOrg As String = ""
    Private m_InfluxDBUrl As String = ""
    Private m_InfluxDBToken As String = ""

    ''' DB URL
    Private m_Url As String = ""

#Region "General Logging Variables"
    ''' When to log data e.g. continuous, on change etc.
    Private m_LoggingType As LoggingTypeTypes = LoggingTypeTypes.Continuous

    ''' When to log data, in continuous mode this is the rate at we will log in seconds, in other modes this is used to determine the maximum delay between writing an event to the database
    Private m_LoggingRate As Double = 1.0

    ''' Set to true to in RT to find and use the logging rate tag value
    Private m_UseTagValueForLoggingRate As Boolean = False

    ''' Snapshot rate in seconds
    Private m_SnapshotTime As Double = 60.0

    ''' Do we write OPC data reads to the device?
    Private m_PerformOPCDeviceRead As Boolean = False

    ''' <summary>Values for the different logging types - only OnSnapshot uses time and it is saved as value on item</summary>
    Private m_LoggingActive As Boolean = False
    Private m_LoggingActiveActual As Boolean = False

    ''' Set to true to in RT to find and use the Activate logging tag value 
    Private m_UseTagValueToActivateLogging As Boolean = False

    ''' Tag name for activate logging in RT
    Private m_TagForActivateLogging As String = ""


    ''' Which event driven type should we log - if LoggingType is EventDrivenDigital
    Private m_EventDrivenDigitalLogType As EventDrivenDigitalLogTypes = EventDrivenDigitalLogTypes.FalseToTrue

#End Region
#Region "DB and CSV Logging Groups"
    ''' <summary>
    ''' The date and time field
    ''' </summary>
    Private m_DateTimeFieldName As String = "DateAndTime"
    Private m_DateTimeFieldHighRes As Boolean = True
    ''' With time zone or without
    Private m_WithTimeZone As Boolean = True
    ''' Only used when DateTimeAllFieldSendLocal=False -> Log time with or without time zone
    Private m_LogWithTimeZone As Boolean = False

    ''' If only Date and Time fields are used
    Private m_Date_Format As String = "yyyy-MM-dd"
    ''' <summary>
    ''' These are .NET custom format strings. HH is the 24-hour clock and fff is milliseconds, so
    ''' 1:05:09.042 pm is written as 13:05:09.042. yyyy-MM-dd gives a four-digit year and two-digit
    ''' month and day.
    ''' </summary>
    Private m_Time_Format As String = "HH:mm:ss.fff"

    ''' <summary>
    ''' If Date and Time fields are used
    ''' </summary>
    Private m_IncludeTimeField As Boolean = False
    ''' <summary>
    ''' The millisecond field starts on, while the microsecond and nanosecond fields start off.
    ''' </summary>
    Private m_TimeFieldName As String = "Time"
    Private m_UseMilliSecondFieldName As Boolean = True
    Private m_MilliSecondFieldName As String = "ms"
    Private m_UseMicroSecondFieldName As Boolean = False
    Private m_MicroSecondFieldName As String = "us"
    Private m_UseNanoSecondFieldName As Boolean = False
    Private m_NanoSecondFieldName As String = "ns"

    ''' Field name for tag name on data change CSV table
    Private m_DataChangeTagFieldName As String = "TagName" 
    ''' Field name for data value on data change CSV table
    Private m_DataChangeValueFieldName As String = "DataValue"
    ''' DB Type for data value on data change CSV table
    Private m_DataChangeValueDataType As ClassFENREVELProperties.DataTypeDBTypes = ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData
    ''' SQL Text Length for data value on data change CSV table
    Private m_DataChangeValueTextLength As Integer = 100

    ''' Tags for data change CSV table
    Private m_DataChangeTagsWithAlias() As ClassTagNamesWithAlias = {}
    Private RefreshAllLogDataNeeded As Boolean = False
    Private RefreshAllLogDataFullRefreshNeeded As Boolean = False
    Private m_DataChangeTagsWithAliasChanged As Boolean = False

    Private m_DataChangeDeadband As Double = 0

    ''' Fractional time to increment after every tag if multiple tags per time stamp is detected
    Private m_IncrementTimeWhenMultipleTagsPerField As Double = 0.001

    ''' Dont insert a tag into table/CSV file if new timestamp is equal to or less than last highest timestamp for tag 
    Private m_DisableNewTimeStampCheck As Boolean = False

    ''' Create a primary index on the tableName(dateandtime, tagname) for EventList logging to prevent duplicate events writing to database
    Private m_CreatePrimaryIndexForEventLogging As Boolean = False

    ''' Do we want to keep the logging items on the scan list when logging is disabled
    Private m_KeepItemsOnScanWhenDisabled As Boolean = False
    ''' Do we want to disable logging initial values when logging is activated - or turned on
    Private m_DisableLoggingInitialValuesOnActive As Boolean = False
    ''' Do we want to disable logging tags with null values
    Private m_DisableLoggingNullValues As Boolean = False


#End Region
#Region "DB Logging Groups"

    ''' Dont buffer data if DB replies with error saying NULLs are not allowed for a field (V2.015.002 B182)
    Private m_DoNotBufferWhenNullsAreNotAllowedInDatabase As Boolean = True

#End Region
#Region "DB Specific Logging Groups"

    ''' Do not buffer data values if buffer is full
    Private m_DoNotBufferOnError As Boolean = False

    ''' Do not buffer data even if connection to DB is not working
    Private m_WriteDataImmediately As Boolean = True

    Private m_DoNotBufferOnPrimaryIndexFailure As Boolean = True

    Private m_EnableTransactionIDProcessing As Boolean = False

    ''' Should we try to write sinle row if multiple row write fails? Only applies to SQL Server, MySQL, MariaDB, PostgreSQL, Oracle, Redshift and Mongodb at the time
    Private m_WriteSingleAfterMultipleWriteFail As Boolean = True

    ''' Should we log with a stored procedure?
    ''' (Only applies to MS SQL Server right now 181009)
    Private m_StoredProcedureLogging As Boolean = False

    ''' Does use a table lock during multiple writes (SQL Server and MySQL now)
    Private m_MultipleWriteWithTableLock As Boolean = False

    ''' Does use FireEvents during multiple writes (MS SQL Server now)
    Private m_MultipleWriteWithFireEvents As Boolean = False

    ''' Number of rows to use when using Bulk copy
    Private m_BulkCopyBatchSize As Integer = 0

    ''' Timeout for bulk copy
    Private m_BulkCopyTimeout As Integer = 30

#End Region
#Region "DB Connection Groups"
    ''' Timeout - sort of a watch dog timer
    Private m_Timeout As Integer = 30

    ''' Number of times to retry before giving up
    Private m_NumberOfRetries As Integer = 0

    ''' Reconnect time in seconds
    Private m_ReconnectTime As Integer = 60

    ''' Wait time after every retry 
    Private m_RetryWaitTime As Double = 1.0

    ''' Maximum rows with transaction ID that are written in a single query before switching to single data inserts
    Private m_MultipleWriteLimit As Integer = 10

    ''' Should FENREVEL obtain Application Lock on DB starup?
    Private m_UseGetAppLock As Boolean = False

#End Region
#Region "General Storage Groups"
    ''' CSV and DB - When all changes have been sent and on a time update - only log one record and that time - ignore the rest. only applies to multiple select tags
    Private m_CreateOnlyOneRecord As Boolean = False

    ''' <summary>
    ''' Time of day to log 
    ''' </summary>
    Private m_TimeOfDayToLogData As TimeSpan = TimeSpan.FromHours(0)

    ''' Should we set the date and time to be yesterday?
    Private m_SetDateAndTimeToPreviousDay As Boolean = False

    ''' Should we remove old data
    Private m_RemoveOldData As Boolean = False

    ''' If logging to DB then number of days data to save. Otherwise, number of days to save CSV files
    Private m_RemoveOldDataDays As Integer = 90

    ''' Should we remove old CSV files
    Private m_RemoveOldCSVFiles As Boolean = False
    ''' Number of Days CSV files older than this will be deleted
    Private m_RemoveOldCSVFilesDays As Integer = 90

    ''' If No Tag Alias is used 
    ''' Use Date and Time field
    Private m_UseDateAndTimeField As Boolean = True

    ''' When UseDateAndTimeField = False and query logging used in DB
    ''' Use update with a query string
    Private m_UpdateWithQueryString As Boolean = False
    ''' If update with a query string is used, should we insert a record if records do not exist that match the query string?
    Private m_InsertIfQueryRecordsDoNotExist As Boolean = True

    ''' Should we create table if it does not exist
    Private m_CreateAndVerifyTable As Boolean = True
#End Region
#Region "CSV Storage Groups"

    Private m_LogToCSV As Boolean = False
    ''' When a CSV file is created, FENREVEL automatically adds a date to the filename: _year_month_day - in DB it is always on
    Private m_AppendYearToCSVFileName As Boolean = False

    Private m_AppendMonthToCSVFileName As Boolean = False

    ''' <summary>
    ''' The year, month, day, hour and minute suffixes all start off, while
    ''' m_AppendDateToCSVFileName starts on.
    ''' </summary>
    Private m_AppendDayToCSVFileName As Boolean = False
    ''' Write a date field to all files - as last item in filename
    Private m_AppendDateToCSVFileName As Boolean = True

    Private m_AppendHourToCSVFileName As Boolean = False

    Private m_AppendMinuteToCSVFileName As Boolean = False

    ''' Path for CSV files
    Private m_PathForCSVFileName As String = "C:\"

    ''' Set to true to in RT to find and use the path for CSV
    Private m_UseTagValueToChangePathForCSVFileName As Boolean = False

    ''' Set to true to in RT to find and use the CSV file name tag
    Private m_UseTagValueToChangeCSVFileName As Boolean = False

    ''' The separator character when saving data de-limited CSV file
    Private m_CSVSeparatorCharacter As String = ","
    ''' If we save a CSV file - should it contain headers?
    Private m_IncludeCSVHeader As Boolean = True
    ''' <summary>
    ''' The extension includes its leading dot.
    ''' </summary>
    Private m_CSVFileNameExtension As String = ".csv"
    ''' Should we overwrite the existing file at midnight each night
    Private m_CSVOverwriteFile As Boolean = False

#End Region

#Region "DB Storage Groups"
    ''' Boolean - we can never have 0 but some systems want to log a 1 as true and 0 as false - used in SQLite and other DB. Enable this parameter (added 180313)
    Private m_LogBooleanTrueAs1 As Boolean = False

    'Moved 180309
    ''' Should we log to DB (on/off switch)
    Private m_LogToDB As Boolean = False

    ''' DB provider
    Private m_DBProvider As DBProviderTypes = DBProviderTypes.SQLServer

    ''' DB server name running Microsoft SQL Server
    Private m_DBServerName As String = "localhost"

    ''' The MongoDB Port Number 
    Private m_MongoDBPort As Integer = 27017

    ''' <summary>
    ''' 9042 is the well-known default port for the Cassandra native protocol.
    ''' </summary>
    Private m_CassandraPort As Integer = 9042

    ''' <summary>
    ''' 5432 is the well-known PostgreSQL default port.
    ''' </summary>
    Private m_PostgreSQLPort As Integer = 5432

    ''' <summary>
    ''' 1433 is the well-known SQL Server default TCP port.
    ''' </summary>
    Private m_SQLServerPort As Integer = 1433

    ''' <summary>
    ''' 1521 is the well-known Oracle listener default port.
    ''' </summary>
    Private m_OraclePort As Integer = 1521
    ''' If using TNSNames connection in Oracle
    Private m_OracleUseTNSNamesFile As Boolean = False
    ''' If using TNSNames connection in Oracle
    Private m_OracleTNSNamesFolder As String = ""

    ''' <summary>
    ''' MySQL and MariaDB both default to 3306, the port the two servers share.
    ''' </summary>
    Private m_mySQLPort As Integer = 3306
    Private m_MariaDBPort As Integer = 3306
    ''' <summary>
    ''' 5439 is the well-known Redshift default port, which differs from the PostgreSQL default.
    ''' </summary>
    Private m_RedshiftPort As Integer = 5439
    ''' <summary>
    ''' 8086 is the well-known InfluxDB HTTP API port.
    ''' </summary>
    Private m_InfluxDBPort As Integer = 8086
    ''' <summary>
    ''' This is an InfluxDB duration literal, where "7d" means seven days. The setter stores the
    ''' text as given, with no parse check.
    ''' </summary>
    Private m_InfluxDBRetentionTime As String = "7d"

    ''' Cassandra cluster name
    Private m_Cluster As String = ""
    ''' The username for the user that is to write to Amazon Timestream
    Private m_AccessKey As String = ""

    ''' The secret access key for Amazon Timestream
    Private m_SecretKey As String = ""

    ''' The region for Amazon Timestream
    Private m_AmazonRegion As String = "us-east-2"

    ''' Should we enable SSL
    Private m_EnableSSL As Boolean = False
    ''' Clients public key certificate file path, for Cassandra
    Private m_SSLCertificate As String = ""

    ''' Clients private encryption key file path, for Cassandra
    Private m_SSLKey As String = ""

    Private m_MySQLSSLMode As ClassFENREVELProperties.MySQLSSLModes = ClassFENREVELProperties.MySQLSSLModes.Preferred

    Private m_MongoDBSrv As Boolean = False

    ''' (added 180109) - convert the incomming DB data to local time - send with a UTC flag and FENREVEL will convert it back to local time
    Private m_ConvertTimestampsToUTC As Boolean = False

    ''' (added 180109) - expecting to recieve DB data in UTC and want to convert it to local time for plot -> the good old way the epoch used to return time data
    Private m_ConvertTimestampsToLocalTime As Boolean = False

    ''' SQL Server variables
    Private m_UseWinNTAuthentication As Boolean = True

    Private m_TrustServerCertificate As Boolean = True

    ''' The connection timeout
    Private m_ConnectTimeout As Integer = 15

    ''' <summary>
    ''' The tag name fields in this group likewise start as Nothing, and their Use flags start
    ''' False.
    ''' </summary>
    Private m_UseTagValueForDBServerName As Boolean = False

    Private m_UseTagValueForDatabaseName As Boolean = False

    Private m_UseTagValueForTableName As Boolean = False

    ''' If database does not provide UTC - what to offset in hours - unused right now
    Private m_TimeStampOffsetHours As Integer = 0
#End Region
#Region "Runtime Variables"

    ''' Is this the FENREVEL Runtime - Used to reduce RT tags with identical names
    Private m_OPCSystemsRuntimeActive As Boolean = False

    ''' Do we need to send all parameters to the UI using the delegate (set to false when all sent)
    Friend SendAllParameters As Boolean = False
#End Region
#Region "OPC Systems Class DB - Configuration Tags - Adding and changes"
    ''' Used to indicate if the fields have been changed
    Private m_FieldsChanged As Boolean = False

    Private m_OPCSystemsClassDB_TagForActivateLoggingX_Added As Boolean = False
    Private m_OPCSystemsClassDB_TagForLoggingRateXXXXX_Added As Boolean = False
    Private m_OPCSystemsClassDB_TagForPathForCSVFileNa_Added As Boolean = False
    Private m_OPCSystemsClassDB_TagForCSVFileNameXXXXX_Added As Boolean = False

    Private m_OPCSystemsClassDB_TagForDBServerNameXXXX_Added As Boolean = False
    Private m_OPCSystemsClassDB_TagForDatabaseNameXXXX_Added As Boolean = False
    Private m_OPCSystemsClassDB_TagForTableNameXXXXXXX_Added As Boolean = False
#End Region

    ''' <summary>
    ''' A HashSet holds each tag name once, so adding the same missing tag again leaves the set
    ''' unchanged and Add returns False.
    ''' </summary>
    Private m_MissingTagsLogged As HashSet(Of String) = New HashSet(Of String)
    ''' <summary>
    ''' Date.MinValue marks that no missing-tag check has run yet.
    ''' </summary>
    Private m_LastMissingTagCheck As Date = Date.MinValue

#End Region


#Region "Properties" ' ========================================================================================================

    ''' <summary>
    ''' The setters in this region share one rule: the flag is raised only when the new value
    ''' differs, so writing the same value again sends nothing. They only ever set SendAllParameters
    ''' to True, never back to False. There is no range check, so 0 or a negative port is stored and
    ''' flagged like any other value.
    ''' </summary>
    Public Property InfluxDBPort() As Integer
        Get
            Return m_InfluxDBPort
        End Get
        Set(ByVal value As Integer)
            ' The result of the comparison is kept in a local because the field is overwritten
            ' before the flag is raised. Comparing after the assignment would always see equal
            ' values and never flag a change.
            Dim SendParameters As Boolean = False

            If m_InfluxDBPort <> value Then
                SendParameters = True
            End If

            m_InfluxDBPort = value

            If SendParameters = True Then SendAllParameters = True
        End Set
    End Property

    Public Property RedshiftPort() As Integer
        Get
            Return m_RedshiftPort
        End Get
        Set(ByVal value As Integer)
            Dim SendParameters As Boolean = False

            If m_RedshiftPort <> value Then
                SendParameters = True
            End If

            m_RedshiftPort = value

            If SendParameters = True Then SendAllParameters = True
        End Set
    End Property
    ''' <summary>
    ''' Cassandra cluster name
    ''' </summary>
    ''' <value>The AmazonTimestream Cluster to write to.</value>
    ''' <returns>The AmazonTimestream Cluster to write to.</returns>
    Public Property Cluster() As String
        Get
            Return m_Cluster
        End Get
        Set(ByVal Value As String)
            ' Used by AmazonTimestream
            Dim SendParameters As Boolean = False

            ' VB string <> treats Nothing and "" as equal, so moving between them counts as no
            ' change and raises no flag, even though the field still takes the new value.
            If m_Cluster <> Value Then
                SendParameters = True
            End If

            m_Cluster = Value

            If SendParameters = True Then SendAllParameters = True

        End Set
    End Property

    ''' <summary>
    ''' The Access Key for Amazon
    ''' </summary>
    ''' <value>The Access Key for Amazon</value>
    ''' <returns>The Access Key for Amazon</returns>
    Public Property AccessKey() As String
        Get
            Return m_AccessKey
        End Get
        Set(ByVal Value As String)
            ' Used by Amazon
            Dim SendParameters As Boolean = False

            If m_AccessKey <> Value Then
                SendParameters = True
            End If

            m_AccessKey = Value

            If SendParameters = True Then SendAllParameters = True

        End Set
    End Property

    ''' <summary>
    ''' The secret access key for Amazon
    ''' </summary>
    ''' <value>The secret access key for Amazon</value>
    ''' <returns>The secret access key for Amazon</returns>
    Public Property SecretKey() As String
        Get
            Return m_SecretKey
        End Get
        Set(ByVal Value As String)
            ' Used by Amazon
            Dim SendParameters As Boolean = False

            If m_SecretKey <> Value Then
                SendParameters = True
            End If

            m_SecretKey = Value

            If SendParameters = True Then SendAllParameters = True

        End Set
    End Property

    ''' <summary>
    ''' To enable SSL - or not to enable SSL
    ''' </summary>
    ''' <value>To enable SSL - or not to enable SSL</value>
    ''' <returns>To enable SSL - or not to enable SSL</returns>
    Public Property EnableSSL() As Boolean
        Get
            Return m_EnableSSL
        End Get
        Set(ByVal Value As Boolean)

            Dim SendParameters As Boolean = False

            If m_EnableSSL <> Value Then
                SendParameters = True
            End If

            m_EnableSSL = Value

            If SendParameters = True Then SendAllParameters = True

        End Set
    End Property

    ''' <summary>
    ''' The client public key certificate file path
    ''' </summary>
    ''' <value>The client public key certificate file path</value>
    ''' <returns>The client public key certificate file path</returns>
    Public Property SSLCertificate() As String
        Get
            Return m_SSLCertificate
        End Get
        Set(ByVal Value As String)
            Dim SendParameters As Boolean = False

            If m_SSLCertificate <> Value Then
                SendParameters = True
            End If

            m_SSLCertificate = Value

            If SendParameters = True Then SendAllParameters = True

        End Set
    End Property

    ''' <summary>
    ''' Clients private encryption key file path
    ''' </summary>
    ''' <value>Clients private encryption key file path</value>
    ''' <returns>Clients private encryption key file path</returns>
    Public Property SSLKey() As String
        Get
            Return m_SSLKey
        End Get
        Set(ByVal Value As String)
            Dim SendParameters As Boolean = False

            If m_SSLKey <> Value Then
                SendParameters = True
            End If

            m_SSLKey = Value

            If SendParameters = True Then SendAllParameters = True

        End Set
    End Property

    Public Property MongoDBSrv() As Boolean
        Get
            Return m_MongoDBSrv
        End Get
        Set(ByVal Value As Boolean)

            Dim SendParameters As Boolean = False

            If m_MongoDBSrv <> Value Then
                SendParameters = True
            End If

            m_MongoDBSrv = Value

            If SendParameters = True Then SendAllParameters = True

        End Set
    End Property

    ''' <summary>
    ''' The AmazonRegion
    ''' </summary>
    ''' <value>The AmazonRegion</value>
    ''' <returns>The AmazonRegion</returns>
    Public Property AmazonRegion() As String
        Get
            Return m_AmazonRegion
        End Get
        Set(ByVal Value As String)
            ' Used by AmazonTimestream
            Dim SendParameters As Boolean = False

            If m_AmazonRegion <> Value Then
                SendParameters = True
            End If

            m_AmazonRegion = Value

            If SendParameters = True Then SendAllParameters = True
        End Set
    End Property


    ''' <summary>
    ''' The retention time for InfluxDB
    ''' </summary>
    ''' <value>The retention time</value>
    ''' <returns>The retention time</returns>
    Public Property InfluxDBRetentionTime() As String
        Get
            Return m_InfluxDBRetentionTime
        End Get
        Set(ByVal Value As String)
            Dim SendParameters As Boolean = False

            If m_InfluxDBRetentionTime <> Value Then
                SendParameters = True
            End If

            m_InfluxDBRetentionTime = Value

            If SendParameters = True Then SendAllParameters = True
        End Set
    End Property
    ''' <summary>
    ''' The IndexFields are fields that will be copied to the TAGS table in InfluxDB with the same name
    ''' </summary>
    ''' <value>The IndexFields</value>
    ''' <returns>The IndexFields</returns>
    Public Property InfluxDBIndexedFields() As String
        Get
            Return m_InfluxDBIndexedFields
        End Get
        Set(ByVal Value As String)
            Dim SendParameters As Boolean = False

            If m_InfluxDBIndexedFields <> Value Then
                SendParameters = True
            End If

            m_InfluxDBIndexedFields = Value

            If SendParameters = True Then SendAllParameters = True
        End Set
    End Property


    Public Property InfluxDBVersion() As ClassFENREVELProperties.VersionTypes
        Get
            Return m_InfluxDBVersion
        End Get
        Set(ByVal Value As ClassFENREVELProperties.VersionTypes)

            Dim SendParameters As Boolean = False

            If m_InfluxDBVersion <> Value Then
                SendParameters = True
            End If

            m_InfluxDBVersion = Value

            If SendParameters = True Then SendAllParameters = True

        End Set
    End Property


    ''' <summary>
    ''' The InfluxDBBucket
    ''' </summary>
    ''' <value>The InfluxDBBucket</value>
    ''' <returns>The InfluxDBBucket</returns>
    Public Property InfluxDBBucket() As String
        Get
            Return m_InfluxDBBucket
        End Get
        Set(ByVal Value As String)
            ' Used by InfluxDB
            Dim SendParameters As Boolean = False

            If m_InfluxDBBucket <> Value Then
                SendParameters = True
            End If

            m_InfluxDBBucket = Value

            If SendParameters = True Then SendAllParameters = True
        End Set
    End Property
    ''' <summary>
    ''' The InfluxDBOrg
    ''' </summary>
    ''' <value>The InfluxDBOrg</value>
    ''' <returns>The InfluxDBOrg</returns>
    Public Property InfluxDBOrg() As String
        Get
            Return m_InfluxDBOrg
        End Get
        Set(ByVal Value As String)
            ' Used by InfluxDB
            Dim SendParameters As Boolean = False

            If m_InfluxDBOrg <> Value Then
                SendParameters = True
            End If

            m_InfluxDBOrg = Value

            If SendParameters = True Then SendAllParameters = True
        End Set
    End Property


    ''' <summary>
    ''' The InfluxDBUrl
    ''' </summary>
    ''' <value>The InfluxDBUrl</value>
    ''' <returns>The InfluxDBUrl</returns>
    Public Property InfluxDBUrl() As String
        Get
            Return m_InfluxDBUrl
        End Get
        Set(ByVal Value As String)
            ' Used by InfluxDB
            Dim SendParameters As Boolean = False

            If m_InfluxDBUrl <> Value Then
                SendParameters = True
            End If

            m_InfluxDBUrl = Value

            If SendParameters = True Then SendAllParameters = True
        End Set
    End Property


    ''' <summary>
    ''' The InfluxDBToken
    ''' </summary>
    ''' <value>The InfluxDBToken</value>
    ''' <returns>The InfluxDBToken</returns>
    Public Property InfluxDBToken() As String
        Get
            Return m_InfluxDBToken
        End Get
        Set(ByVal Value As String)
            ' Used by InfluxDB
            Dim SendParameters As Boolean = False

            If m_InfluxDBToken <> Value Then
                SendParameters = True
            End If

            m_InfluxDBToken = Value

            If SendParameters = True Then SendAllParameters = True
        End Set
    End Property


    ''' <summary>
    ''' DB URL
    ''' </summary>
    ''' <value>DB URL</value>
    ''' <returns>DB URL</returns>
    Public Property Url() As String
        Get
            Return m_Url
        End Get
        Set(ByVal Value As String)
            ' Used by Kafka, MQTT and Azure Event Hub
            Dim SendParameters As Boolean = False

            If m_Url <> Value Then
                SendParameters = True
            End If

            m_Url = Value

            If SendParameters = True Then SendAllParameters = True
        End Set
    End Property


    Public Property UseWinNTAuthentication() As Boolean
        Get
            Return m_UseWinNTAuthentication
        End Get
        Set(ByVal Value As Boolean)

            Dim SendParameters As Boolean = False

            If m_UseWinNTAuthentication <> Value Then
                SendParameters = True
            End If

            m_UseWinNTAuthentication = Value

            If SendParameters = True Then SendAllParameters = True

        End Set
    End Property

    Public Property TrustServerCertificate() As Boolean
        Get
            Return m_TrustServerCertificate
        End Get
        Set(ByVal Value As Boolean)

            Dim SendParameters As Boolean = False

            If m_TrustServerCertificate <> Value Then
                SendParameters = True
            End If

            m_TrustServerCertificate = Value

            If SendParameters = True Then SendAllParameters = True

        End Set
    End Property


    Public Property MySQLSSLMode() As ClassFENREVELProperties.MySQLSSLModes
        Get
            Return m_MySQLSSLMode
        End Get
        Set(ByVal Value As ClassFENREVELProperties.MySQLSSLModes)
            Dim SendParameters As Boolean = False

            If m_MySQLSSLMode <> Value Then
                SendParameters = True
            End If

            m_MySQLSSLMode = Value

            If SendParameters = True Then SendAllParameters = True
        End Set
    End Property

    ''' <summary>
    ''' The connection timeout
    ''' </summary>
    ''' <value>The connection timeout</value>
    ''' <returns>The connection timeout</returns>
    Public Property ConnectTimeout() As Integer
        Get
            Return m_ConnectTimeout
        End Get
        Set(ByVal Value As Integer)

            Dim SendParameters As Boolean = False

            If m_ConnectTimeout <> Value Then
                SendParameters = True
            End If

            m_ConnectTimeout = Value

            If SendParameters = True Then SendAllParameters = True

        End Set
    End Property

    ''' <summary>
    ''' DBUserName
    ''' </summary>
    ''' <value>The DBUserName</value>
    ''' <returns>The DBUserName</returns>
    Public Property DBUserName() As String
        Get
            Return m_DBUserName
        End Get
        Set(ByVal Value As String)
            Dim SendParameters As Boolean = False

            ' m_DBUserName has no initializer and holds Nothing until first set. Assigning "" then
            ' stores "" without raising the flag.
            If m_DBUserName <> Value Then
                SendParameters = True
            End If

            m_DBUserName = Value

            If SendParameters = True Then SendAllParameters = True

        End Set
    End Property


    ''' <summary>
    ''' Password
    ''' </summary>
    ''' <value>The Password</value>
    ''' <returns>The Password</returns>
    ''' <remarks>The is the password saved</remarks>
    Public Property DBPassword() As String
        Get
            ' Returns Nothing, not "", until a value is assigned, so callers that need a string
            ' should allow for both.
            Return m_DBPassword
        End Get
        Set(ByVal Value As String)
            Dim SendParameters As Boolean = False

            If m_DBPassword <> Value Then
                SendParameters = True
            End If

            m_DBPassword = Value

            If SendParameters = True Then SendAllParameters = True

        End Set
    End Property


    Public Property UseTagValueForDBServerName() As Boolean
        Get
            Return m_UseTagValueForDBServerName
        End Get
        Set(ByVal Value As Boolean)
            Dim SendParameters As Boolean = False

            If m_UseTagValueForDBServerName <> Value Then
                SendParameters = True
            End If

            m_UseTagValueForDBServerName = Value

            If SendParameters = True Then
                ' Unlike most setters here, the tag-driven server, database and table name
                ' settings report through PropertyChanged with a name instead of setting
                ' SendAllParameters. The literal is the property's own name, so keep it in step if
                ' the property is renamed.
                PropertyChanged("UseTagValueForDBServerName")
            End If


        End Set
    End Property

    Public Property TagForDBServerName() As String
        Get
            ' Like the user name, m_TagForDBServerName starts as Nothing, and the first assignment
            ' of "" is not flagged.
            Return m_TagForDBServerName
        End Get
        Set(ByVal Value As String)
            Dim SendParameters As Boolean = False

            If m_TagForDBServerName <> Value Then
                SendParameters = True
            End If

            m_TagForDBServerName = Value

            If SendParameters = True Then
                ' Same PropertyChanged route as UseTagValueForDBServerName, passing this
                ' property's name.
                PropertyChanged("TagForDBServerName")
            End If
        End Set
    End Property

    Public Property UseTagValueForDatabaseName() As Boolean
        Get
            Return m_UseTagValueForDatabaseName
        End Get
        Set(ByVal Value As Boolean)
            Dim SendParameters As Boolean = False

            If m_UseTagValueForDatabaseName <> Value Then
                SendParameters = True
            End If

            m_UseTagValueForDatabaseName = Value

            If SendParameters = True Then
                PropertyChanged("UseTagValueForDatabaseName")
            End If
        End Set
    End Property

    Public Property TagForDatabaseName() As String
        Get
            Return m_TagForDatabaseName
        End Get
        Set(ByVal Value As String)
            Dim SendParameters As Boolean = False

            If m_TagForDatabaseName <> Value Then
                SendParameters = True
            End If

            m_TagForDatabaseName = Value

            If SendParameters = True Then
                PropertyChanged("TagForDatabaseName")
            End If
        End Set
    End Property

    Public Property UseTagValueForTableName() As Boolean
        Get
            Return m_UseTagValueForTableName
        End Get
        Set(ByVal Value As Boolean)
            Dim SendParameters As Boolean = False

            If m_UseTagValueForTableName <> Value Then
                SendParameters = True
            End If

            m_UseTagValueForTableName = Value

            If SendParameters = True Then
                PropertyChanged("UseTagValueForTableName")
            End If
        End Set
    End Property

    Public Property TagForTableName() As String
        Get
            Return m_TagForTableName
        End Get
        Set(ByVal Value As String)
            Dim SendParameters As Boolean = False

            If m_TagForTableName <> Value Then
                SendParameters = True
            End If

            m_TagForTableName = Value

            If SendParameters = True Then
                PropertyChanged("TagForTableName")
            End If
        End Set
    End Property


    Public Property UseTagValueForConfirmation() As Boolean
        Get
            Return m_UseTagValueForConfirmation
        End Get
        Set(ByVal Value As Boolean)
            Dim SendParameters As Boolean = False

            If m_UseTagValueForConfirmation <> Value Then
                SendParameters = True
            End If

            m_UseTagValueForConfirmation = Value

            ' The confirmation and error tag settings raise SendAllParameters directly, not
            ' PropertyChanged like the server, database and table name tags.
            If SendParameters = True Then SendAllParameters = True
        End Set
    End Property

    Public Property TagForConfirmation() As String
        Get
            Return m_TagForConfirmation
        End Get
        Set(ByVal Value As String)
            Dim SendParameters As Boolean = False

            If m_TagForConfirmation <> Value Then
                SendParameters = True
            End If

            m_TagForConfirmation = Value

            If SendParameters = True Then SendAllParameters = True
        End Set
    End Property


    Public Property UseTagValueForErrors() As Boolean
        Get
            Return m_UseTagValueForErrors
        End Get
        Set(ByVal Value As Boolean)
            Dim SendParameters As Boolean = False

            If m_UseTagValueForErrors <> Value Then
                SendParameters = True
            End If

            m_UseTagValueForErrors = Value

            If SendParameters = True Then SendAllParameters = True
        End Set
    End Property

    Public Property TagForErrors() As String
        Get
            Return m_TagForErrors
        End Get
        Set(ByVal Value As String)
            Dim SendParameters As Boolean = False

            If m_TagForErrors <> Value Then
                SendParameters = True
            End If

            m_TagForErrors = Value

            If SendParameters = True Then SendAllParameters = True
        End Set
    End Property

    ''' <summary>
    ''' Confirm with success if a write to database failes but it is successfully written to the database buffer
    ''' </summary>
    ''' <value>Confirm with success if a write to database failes but it is successfully written to the database buffer</value>
    ''' <returns>Confirm with success if a write to database failes but it is successfully written to the database buffer</returns>
    Public Property ConfirmWithSuccessWhenWrittenToBuffer() As Boolean
        Get
            Return m_ConfirmWithSuccessWhenWrittenToBuffer
        End Get
        Set(ByVal Value As Boolean)

            Dim SendParameters As Boolean = False

            If m_ConfirmWithSuccessWhenWrittenToBuffer <> Value Then
                SendParameters = True
            End If

            m_ConfirmWithSuccessWhenWrittenToBuffer = Value

            If SendParameters = True Then SendAllParameters = True

        End Set
    End Property

    ''' <summary>
    ''' If database does not provide UTC - what to offset in hours
    ''' </summary>
    ''' <value>If database does not provide UTC - what to offset in hours</value>
    ''' <returns>If database does not provide UTC - what to offset in hours</returns>
    Public Property TimeStampOffsetHours() As Integer
        Get
            ' Holds whole hours only, so an offset such as +5:30 cannot be represented.
            Return m_TimeStampOffsetHours
        End Get
        Set(ByVal Value As Integer)

            Dim SendParameters As Boolean = False

            If m_TimeStampOffsetHours <> Value Then
                SendParameters = True
            End If

            m_TimeStampOffsetHours = Value

            If SendParameters = True Then SendAllParameters = True

        End Set
    End Property


    ''' <summary>
    ''' The separator character when saving data de-limited CSV file
    ''' </summary>
    ''' <value>The separator character when saving data de-limited CSV file</value>
    ''' <returns>The separator character when saving data de-limited CSV file</returns>
    Public Property CSVSeparatorCharacter() As String
        Get
            Return m_CSVSeparatorCharacter
        End Get
        Set(ByVal Value As String)
            ' Both Nothing and "" become ",". The default is applied before the comparison, so
            ' clearing the separator while it is already "," raises no change flag. Any non-empty
            ' string, including one longer than a single character, is stored as given.
            If Value = "" Then Value = ","
            Dim SendParameters As Boolean = False

            If m_CSVSeparatorCharacter <> Value Then
                SendParameters = True
            End If

            m_CSVSeparatorCharacter = Value

            If SendParameters = True Then SendAllParameters = True
        End Set
    End Property
#End Region

#Region "Methods" ' ===========================================================================================================
    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal Name As String)

        ' The constructor takes only the name, so every other setting starts from its declared
        ' default until a setter changes it.
        m_Name = Name
        Init()

        ' Only the exact Windows default "C:\" is rewritten to "/home/" on Linux, and a path
        ' already holding anything else is kept. If neither LinuxOS nor WinOS is true, the path
        ' stays "C:\".
        If FENREVELSystem.LinuxOS Then
            If m_PathForCSVFileName = "C:\" Then m_PathForCSVFileName = "/home/"
        Else
            If FENREVELSystem.WinOS Then
                If m_PathForCSVFileName = "/home/" Then m_PathForCSVFileName = "C:\"
            End If
        End If

        ' This runs last, after the name, the instance GUID and the CSV path are set.
        ' m_DataChangeCSVFieldsArray already has two slots (indices 0 and 1) from its declaration
        ' before this call.
        SetupCSVDataChangeFields()
    End Sub

    ''' <summary>
    ''' Gives the instance the identity used for the delegates and the debug and help log. Calling
    ''' it again keeps the GUID, because a new one is made only when none is held.
    ''' </summary>
    Private Sub Init()

        ' In VB a Nothing string compares equal to "", so a field never assigned also gets a GUID
        ' here. A non-empty value is left as it is.
        If DBConnInstanceGUID = "" Then
            ' Guid.ToString() with no format gives 36 characters: 32 lower-case hex digits in
            ' groups of 8-4-4-4-12, joined by hyphens.
            DBConnInstanceGUID = Guid.NewGuid.ToString()
        End If

    End Sub
#End Region

End Class
