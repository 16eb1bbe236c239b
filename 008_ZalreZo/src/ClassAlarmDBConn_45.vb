' Queues alarm records from the host and writes them through a single
' ClassNoSQLDatabaseConnection_45 chosen by provider, either as a new row or as an UPDATE of the
' alarm's latest row. SetParameters only stages settings in the Set* fields. ProcessValuesMaster
' runs on each pass and decides whether OpenConnection must copy those settings into the m_*
' fields and reconnect, or whether ProcessValues should drain the queue. When the connection is
' not Open, the queue is either capped at MaximumAlarmLoggingRecords or, with disk buffering,
' dumped to .alb files that ProcessValues replays oldest first. SQL inserts collect in
' m_PendingInserts and FlushAlarmInserts writes them.
Imports System.Collections.Concurrent
Imports System.Threading
Imports MongoDB.Bson
Imports MongoDB.Driver

''' <summary>
''' Connection state belongs to each instance, but buffering status is shared between connections:
''' AlarmBufferingIsActive_45, the buffer times, SystemWarningDataBufferToDisk_45 and
''' ListOfAConnsBuffering_45. Each group adds its name to ListOfAConnsBuffering_45 under SyncLock
''' while it buffers and removes it again once it writes from its memory queue, so buffering is
''' reported complete only when the list empties.
''' </summary>
Class ClassAlarmDBConn_45
    Inherits ClassEnumerations_45

    ''' <summary>
    ''' Set when writing a buffer file fails. The next record whose alarms are written calls
    ''' ClearSystemErrorsForTable, which logs OK for whichever of the two buffer errors is showing
    ''' and resets this flag.
    ''' </summary>
    Private m_NeedsClearTableSystemErrors As Boolean
    ''' <summary>
    ''' Marks a logged Buffer - 002 error, raised when a queue dump cannot be written to disk. It is
    ''' cleared by the next successful dump in ProcessValues or by ClearSystemErrorsForTable.
    ''' </summary>
    Private m_SystemErrorBuffer2 As Boolean
    ''' <summary>
    ''' Marks a logged Buffer - 004 error, raised when WriteBufferContents fails outside its file
    ''' write. WriteBufferContents or ClearSystemErrorsForTable clears it.
    ''' </summary>
    Private m_SystemErrorBuffer4 As Boolean

    ''' <summary>
    ''' Each m_SystemError_* flag makes its step log the error once when the failure begins and an
    ''' OK entry once when that step next succeeds. A failure repeated on every pass therefore
    ''' appears a single time in the system error log. AlarmRecordsWritten clears this write flag
    ''' after any successful insert or batch.
    ''' </summary>
    Private m_SystemError_WritingValues As Boolean

    Private m_SystemError_ProcessValues As Boolean
    Private m_SystemError_RemovingRecords As Boolean
    Private m_SystemError_SetParameters As Boolean
    Private m_SystemError_SetParametersMain As Boolean

    Private m_SystemError_OpenConnection As Boolean
    Private m_SystemError_CloseConnection As Boolean
    Private m_SystemError_OpenComplete As Boolean
    Private m_SystemError_OpenCompleteMain As Boolean
    Private m_SystemError_SetWriteValues As Boolean
    Private m_SystemError_UpdatingOneRecord As Boolean
    Private m_SystemError_ProcessValuesMaster As Boolean

    'Configurable parameters
    Private m_DBName As String
    Private m_InstanceGUID As String
    Private mongoCollection As IMongoCollection(Of BsonDocument)
    ''' <summary>
    ''' OpenConnection always sets this to an empty string. OpenComplete copies it into
    ''' m_OpenConnectionString, which the unchanged-settings check in OpenConnection compares
    ''' against.
    ''' </summary>
    Private m_ConnectionString As String '  Must be set in subclass
    Private m_CatConnectionString As String '  Must be set in subclass (ODBC Catalog connection string)
    ''' <summary>
    ''' Every provider branch in this class tests m_Provider. m_DataLogProviderType is its
    ''' translation to the older DBProviderTypes enum.
    ''' </summary>
    Private m_Provider As ClassEnumerations_45.DBProviderTypes_45 '  Must be set in subclass
    Private m_ServerName As String
    Private m_Database As String
    Private m_TableName As String
    ''' <summary>
    ''' Used only to clean the table name in OpenConnection. Both Influx variants translate to
    ''' DBProviderTypes.InfluxDB.
    ''' </summary>
    Private m_DataLogProviderType As DBProviderTypes = DBProviderTypes.SQLServer
    ''' <summary>
    ''' The table name after CleanDBFieldName for the provider. UPDATE, DELETE, the TableExists
    ''' check and DBTableComplete all use it, while Cassandra inserts use m_Database.m_TableName
    ''' instead.
    ''' </summary>
    Private m_TableNameComplete As String
    Private m_CleanTableName As String
    ''' <summary>
    ''' Stays 0 unless a version 3 or later settings array supplies a port.
    ''' </summary>
    Private m_localPort As Integer = 0
    Private m_UserName As String
    Private m_Password As String
    Private m_DBUserName As String
    Private m_DBPassword As String
    ''' <summary>
    ''' When True, a state change of an alarm that was already logged updates its latest row instead
    ''' of adding another. ProcessValues makes this choice for each alarm.
    ''' </summary>
    Private m_LogOneRecordPerAlarm As Boolean = False
    Private m_MongoDBSrv As Boolean = False
    Private m_EnableSSL As Boolean = False
    Private m_SSLCertificate As String = ""
    Private m_SSLKey As String = ""
    Private m_MySQLSSLMode As ClassFENREVELProperties.MySQLSSLModes = ClassFENREVELProperties.MySQLSSLModes.Preferred
    Private m_InfluxDBBucket As String = ""
    Private m_InfluxDBOrg As String = ""
    Private m_InfluxDBUrl As String = ""
    Private m_InfluxDBToken As String = ""
    Private m_Url As String = ""
    Private m_SecretKey As String = ""
    ''' <summary>
    ''' The cleaned group name, written as the LogGroup column of every InfluxDBv2 point.
    ''' </summary>
    Private m_LogGroupForInfluxDBV2 As String = ""
    ''' <summary>
    ''' The DateAndTime given to the last Firebase row. Each new row must get a later millisecond,
    ''' so no two rows share a timestamp.
    ''' </summary>
    Private m_LastFirebaseRowTime As DateTime = DateTime.MinValue
    Private m_Cluster As String = ""
    Private m_AccessKey As String = ""
    Private m_AmazonRegion As String = "us-east-2"
    Private m_RemoveOldData As Boolean
    Private m_RemoveOldDataDays As Integer
    ''' <summary>
    ''' Day of the month of the last old-data purge, and a purge runs whenever the current day
    ''' differs. OpenConnection resets it to 0, which no day equals, so the first pass after an open
    ''' purges.
    ''' </summary>
    Private m_LastDayRemoved As Integer = 0

    ''' <summary>
    ''' Number of fields before the first alarm of a record: index 0 is the version, 1 the class, 2
    ''' the event and 4 the alarm count. A record shorter than this is skipped. Alarm z starts at
    ''' this value plus z times m_NumberOfAlarmFields, so with 18 fields alarm 2 starts at 5 + 36 =
    ''' 41.
    ''' </summary>
    Private m_NumberOfWriteHeaderRows As Integer = 5
    ''' <summary>
    ''' The constructor raises this to 27 when OEM_ZALDETOR is set. Every offset into a record
    ''' depends on it, so it must match the sender's layout.
    ''' </summary>
    Private m_NumberOfAlarmFields As Integer = 18
    Private m_OpenConnectionString As String ' Must be set in sub class - set to ConectionString property when connection is open
    Private m_OpenUserName As String
    Private m_OpenPassword As String
    ''' <summary>
    ''' Only Open lets ProcessValues write to the database. Pending makes OpenConnection defer a
    ''' settings change until OpenComplete runs.
    ''' </summary>
    Private m_ConnectionState As ClassEnumerations_45.ConnectionStateTypes_45
    ''' <summary>
    ''' Outcome of the last finished open or write. Its error values make ProcessValues move queued
    ''' records to disk, and a successful dump copies it back into m_ConnectionState so the reopen
    ''' logic sees the failure.
    ''' </summary>
    Private m_LastCompleteState As ClassEnumerations_45.ConnectionStateTypes_45
    ''' <summary>
    ''' Pending records, oldest first, each an Object() copy made by WriteValues. ProcessValues
    ''' peeks at the head and removes it only after all its alarms were written. A record that fails
    ''' therefore stays first and is retried whole on a later pass.
    ''' </summary>
    Private m_DataQueue As Queue = New Queue
    ''' <summary>
    ''' True with the 27-field layout. Only then does the insert column loop continue past
    ''' EquipmentType.
    ''' </summary>
    Private m_ZALDETORAeroTech As Boolean
    Private m_ProcessValuesReportCount As Integer
    ''' <summary>
    ''' Both backoff stamps start a day in the past, so the 60-second retry hold in OpenConnection
    ''' cannot block the first open.
    ''' </summary>
    Private m_LastTimeCreatingDB As DateTime = DateTime.UtcNow.AddDays(-1)
    Private m_LastTimeOpenedDBWithError As DateTime = DateTime.UtcNow.AddDays(-1)


#Region "Public Declarations"
    Delegate Sub CreateOpenMethod()
    Delegate Sub OpenMethod_2()
    Delegate Sub OpenMethod()
#End Region

    Public ReadOnly Property ConnectionState() As ClassEnumerations_45.ConnectionStateTypes_45
        Get
            Return m_ConnectionState
        End Get
    End Property

    Public ReadOnly Property LastCompleteState() As ClassEnumerations_45.ConnectionStateTypes_45
        Get
            Return m_LastCompleteState
        End Get
    End Property

    ''' <summary>
    ''' Set by SetParameters. It is cleared once OpenConnection commits the new settings, or finds
    ''' them unchanged on an Open connection. While it is True, ProcessValuesMaster keeps calling
    ''' OpenConnection on every pass.
    ''' </summary>
    Friend NeedsOpenConnectionFromNewParameters As Boolean = False
    ''' <summary>
    ''' False until a SetParameters call converts every value without error. OpenConnection does
    ''' nothing while it is False.
    ''' </summary>
    Friend m_ParametersAreSet As Boolean = False

    ''' <summary>
    ''' Staged copies of the incoming settings. OpenConnection compares them with the m_* fields and
    ''' copies them across only when it really reconnects, so an open connection keeps its old
    ''' settings until that moment.
    ''' </summary>
    Private SetVersionNumber As Integer
    Private SetName As String
    Private SetDBProvider As ClassEnumerations_45.DBProviderTypes_45
    Private SetDBServerName As String
    Private SetDatabaseName As String
    Private SetTableName As String
    Private SetPortNumber As Integer = 0
    Private SetWinNTAuthtentication As Boolean
    Private SetConnectTimeout As Integer = 15
    Private SetDBUserName As String
    Private SetDBPassword As String
    Private SetRemoveOldData As Boolean
    Private SetRemoveOldDataDays As Integer
    Private SetLogOnlyOneRecordPerAlarm As Boolean
    Private SetMongoDBSrv As Boolean
    Private SetEnableSSL As Boolean = False
    Private SetSSLCertificate As String = ""
    Private SetSSLKey As String = ""
    Private SetInfluxDBBucket As String = ""
    Private SetInfluxDBOrg As String = ""
    Private SetInfluxDBUrl As String = ""
    Private SetInfluxDBToken As String = ""
    Private SetUrl As String = ""
    Private SetSecretKey As String = ""
    Private SetCluster As String = ""
    Private SetAccessKey As String = ""
    Private SetAmazonRegion As String = "us-east-2"
    Private SetUserName As String
    Private SetPassword As String
    ''' <summary>
    ''' True once the Error Opening DB alarm has been raised. The next successful write raises
    ''' Logging Started and the next close raises Logging Stopped, and each clears the flag so each
    ''' message goes out once.
    ''' </summary>
    Private m_LastAlarmState As Boolean
    ''' <summary>
    ''' Set when OpenConnection is called while an open is still Pending. OpenComplete then drops
    ''' that open, marks the state Closed and requests a new one.
    ''' </summary>
    Private NeedsReOpen As Boolean = False
    ''' <summary>
    ''' Asks ProcessValuesMaster to call OpenConnection on its next pass. It is set after an open
    ''' that did not reach Open, after a queue dump to disk, and by OpenComplete when it drops an
    ''' open.
    ''' </summary>
    Private SetToOpenAgain As Boolean = False
    ''' <summary>
    ''' Set only by SetParameters and consumed by ProcessValuesMaster for exactly one OpenConnection
    ''' call.
    ''' </summary>
    Private NeedsOpenConnectionFromSetParameters As Boolean = False
    ''' <summary>
    ''' Set when the constructing thread uses fr-CA. ProcessValues then switches its own thread to
    ''' en-CA, so Double.ToString in the generated SQL writes 1.5 rather than 1,5, which would read
    ''' as two separate values in a VALUES or SET list.
    ''' </summary>
    Private m_ForceToenCA As Boolean

    ''' <summary>
    ''' Full paths of this group's .alb files, sorted so the oldest is first. Item 0 is the file
    ''' being replayed, and it is removed from the list and deleted once it has been read through.
    ''' </summary>
    Private BufferredFileNames As New Generic.List(Of Object)
    ''' <summary>
    ''' True while a buffer file exists for this group or a dump is in progress. It is Friend, so
    ''' other code can tell that this group is replaying buffered data.
    ''' </summary>
    Friend ProcesingBufferFiles As Boolean = False

    ''' <summary>
    ''' Time budget for draining the memory queue on one pass. Once it is reached, ProcessValues
    ''' returns and resumes on the next pass. A shutdown call ignores it.
    ''' </summary>
    Const MaxQueueWriteMsPerPass As Integer = 500

    ''' <summary>
    ''' Time of the last queue dump. ProcessValues dumps again only once this is more than 60
    ''' seconds old, or more than 60 seconds in the future after a clock change. It starts at
    ''' construction time, so no dump happens in the first minute.
    ''' </summary>
    Private m_ProcessValuesLastWriteTime As DateTime = DateTime.UtcNow

    'Batch insert accumulator: statements with identical prefixes are multi-row
    'inserted to avoid round-tripping every record individually.
    Private ReadOnly m_PendingInserts As New Generic.List(Of Generic.KeyValuePair(Of String, String))
    ''' <summary>
    ''' The CREATE TABLE statement built with the latest queued insert. FlushAlarmInserts runs it
    ''' when the table is missing.
    ''' </summary>
    Private m_PendingInsertCreate As String = ""
    ''' <summary>
    ''' One multi-row statement holds at most 500 rows and about 60000 characters. FlushAlarmInserts
    ''' starts a new statement when either limit is reached or the column list changes.
    ''' </summary>
    Private Const MaxRowsPerInsert As Integer = 500
    Private Const MaxCharsPerInsert As Integer = 60000
    'Max simultaneous Cassandra requests in flight; see
    'ClassCassandraDatabaseConnection_45.ExecuteStmtsConcurrently.
    Private Const MaxCassandraInFlight As Integer = 32

    ''' <summary>
    ''' Provider-specific connection created by ClassCommon_45.SetProvider. It is replaced only when
    ''' the provider changes, so a reconnect with the same provider reuses the object.
    ''' </summary>
    Private localNoSQLDatabaseConnection As ClassNoSQLDatabaseConnection_45
    ''' <summary>
    ''' Name of the provider that localNoSQLDatabaseConnection was built for.
    ''' </summary>
    Private m_LastSetProvider As String = ""

    ''' <summary>
    ''' When True, GetAllBufferedFileNames rescans the buffer folder. It starts True and is set
    ''' again after each buffer file is written.
    ''' </summary>
    Private m_CheckBufferedState As Boolean = True

    ''' <summary>
    ''' Captures the culture and OEM layout once. m_LastDayRemoved starts at today's day of the
    ''' month in the same clock, UTC or local, that the purge check in ProcessValues uses.
    ''' </summary>
    Public Sub New(ByVal SetIntanceGUID As String)
        If Threading.Thread.CurrentThread.CurrentCulture.Name = "fr-CA" Then
            m_ForceToenCA = True
        End If

        m_InstanceGUID = SetIntanceGUID

        If TimeStampIsUTC Then
            m_LastDayRemoved = DateTime.UtcNow.Day
        Else
            m_LastDayRemoved = DateTime.Now.Day
        End If
        ' Switches to the 27-field alarm layout. This must happen before any record is parsed,
        ' because every offset into a record uses m_NumberOfAlarmFields.
        If OEM_ZALDETOR Then
            m_NumberOfAlarmFields = 27
            m_ZALDETORAeroTech = True
        End If
    End Sub

    ''' <summary>
    ''' Unpacks the settings array into the Set* fields and connects nothing. The flags raised at
    ''' the end make ProcessValuesMaster call OpenConnection, which decides whether anything really
    ''' changed.
    ''' </summary>
    Friend Sub SetParameters(ByVal objectArray() As Object)      '  Set parameters to values from Frame
        Try
            If objectArray Is Nothing Then
                Exit Sub
            End If

            ' An array with fewer than 14 entries is ignored silently, so the previous settings
            ' and m_ParametersAreSet stay as they were.
            If objectArray.GetLength(0) < 14 Then
                Exit Sub
            End If

            ' Cleared first so that OpenConnection ignores a half-filled set of Set* fields if a
            ' conversion fails partway.
            m_ParametersAreSet = False

            Try
                SetVersionNumber = CInt(objectArray(0))
                SetName = CStr(objectArray(1))
                ' Incoming values above InfluxDB are shifted up by one, so the sender's numbering
                ' never produces the enum member right after InfluxDB. For example, a value of
                ' InfluxDB + 1 becomes InfluxDB + 2. Version 4 arrays can still reach InfluxDBv2
                ' through the type string read below.
                SetDBProvider = CInt(objectArray(2))
                If SetDBProvider > DBProviderTypes_45.InfluxDB Then
                    SetDBProvider = SetDBProvider + 1
                End If

                SetDBServerName = CStr(objectArray(3))
                SetDatabaseName = CStr(objectArray(4))
                SetTableName = CStr(objectArray(5))
                SetWinNTAuthtentication = CBool(objectArray(6))
                SetDBUserName = CStr(objectArray(7))
                SetDBPassword = CStr(objectArray(8))
                SetRemoveOldData = CBool(objectArray(9))
                SetRemoveOldDataDays = CInt(objectArray(10))
                SetLogOnlyOneRecordPerAlarm = CBool(objectArray(11))
                SetUserName = CStr(objectArray(12))
                SetPassword = CStr(objectArray(13))

                If SetVersionNumber >= 3 Then
                    ' Versions below 3 keep the last port, which is 0 until a port is supplied.
                    SetPortNumber = CInt(objectArray(17))
                End If

                ' Indexes 18 and 22 to 25 are read for every version, so the array needs at least
                ' 26 entries. A shorter one throws into the inner Catch, which logs the error and
                ' leaves m_ParametersAreSet False.
                SetConnectTimeout = CInt(objectArray(18))

                SetMongoDBSrv = CBool(objectArray(22))

                SetEnableSSL = CBool(objectArray(23))
                SetSSLCertificate = CStr(objectArray(24))
                SetSSLKey = CStr(objectArray(25))

                If SetVersionNumber >= 4 Then
                    ' At least 35 entries are needed for indexes 28 to 34. Otherwise the Influx,
                    ' URL and secret settings keep their previous values.
                    If objectArray.GetLength(0) > 34 Then
                        Dim localInfuxDBType As String = CStr(objectArray(28))
                        SetInfluxDBBucket = CStr(objectArray(29))
                        SetInfluxDBOrg = CStr(objectArray(30))
                        SetInfluxDBUrl = CStr(objectArray(31))
                        SetInfluxDBToken = CStr(objectArray(32))
                        SetUrl = CStr(objectArray(33))
                        SetSecretKey = CStr(objectArray(34))

                        If SetDBProvider = ClassEnumerations_45.DBProviderTypes_45.InfluxDB Then
                            ' Only the exact string V2 selects InfluxDBv2. Any other text keeps
                            ' plain InfluxDB.
                            If localInfuxDBType = "V2" Then
                                SetDBProvider = ClassEnumerations_45.DBProviderTypes_45.InfluxDBv2
                            End If
                        End If
                    End If
                End If
                If SetVersionNumber >= 5 Then
                    ' Indexes 35 to 37 need at least 38 entries. Otherwise the cluster, access key
                    ' and region keep their previous values.
                    If objectArray.GetLength(0) > 37 Then
                        SetCluster = CStr(objectArray(35))
                        SetAccessKey = CStr(objectArray(36))
                        SetAmazonRegion = CStr(objectArray(37))
                    End If
                End If

                ' Both open requests are raised. The one-shot flag forces one OpenConnection call,
                ' and NeedsOpenConnectionFromNewParameters stays set until the settings are
                ' committed.
                m_ParametersAreSet = True
                NeedsOpenConnectionFromNewParameters = True
                NeedsOpenConnectionFromSetParameters = True

                If m_LogTransactionsAlarmLog Then
                    LogCustomString(m_DBName, "AlarmConn:SetParameters")
                End If

                If m_SystemError_SetParameters Then
                    LogSystemError(0, False, "AlarmLog", SetName, "Set Parameters", 1, "OK", False, False, "")
                    m_SystemError_SetParameters = False
                End If
            Catch ex As Exception
                If m_LogTransactionsAlarmLog Then
                    LogCustomString(m_DBName, "AlarmConn:SetParameters: Exception: " & ex.Message)
                End If
                If Not m_SystemError_SetParameters Then
                    LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Set Parameters", 1, "Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                    m_SystemError_SetParameters = True
                End If
                Exit Sub
            End Try

            If m_SystemError_SetParametersMain Then
                LogSystemError(0, False, "AlarmLog", SetName, "Set Parameters Main", 1, "OK", False, False, "")
                m_SystemError_SetParametersMain = False
            End If

        Catch ex As Exception
            If m_LogTransactionsAlarmLog Then
                LogCustomString(m_DBName, "AlarmConn:SetParameters: Main Exception: " & ex.Message)
            End If
            If Not m_SystemError_SetParametersMain Then
                LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Set Parameters Main", 1, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemError_SetParametersMain = True
            End If
        End Try
    End Sub

#Region "Open Connection"
    ''' <summary>
    ''' Commits the staged settings and connects, unless nothing changed, an open is already
    ''' pending, or an error less than 60 seconds old holds retries back. It ends in Open (after
    ''' OpenComplete), Pending, Closed or ErrorOpeningDB. Any result other than Open sets
    ''' SetToOpenAgain, so ProcessValuesMaster tries again on its next pass.
    ''' </summary>
    Private Sub OpenConnection()
        Dim localCatConnectionString As String
        Dim localConnectionString As String

        If Not m_ParametersAreSet Then     '  Can't do anything until the parameters are set
            Return
        End If

        Try
            ' These settings take effect immediately, even when the check below finds the
            ' connection unchanged and returns early.
            m_DBName = SetName

            m_RemoveOldData = SetRemoveOldData
            m_RemoveOldDataDays = SetRemoveOldDataDays

            m_LogOneRecordPerAlarm = SetLogOnlyOneRecordPerAlarm

            m_MongoDBSrv = SetMongoDBSrv

            m_EnableSSL = SetEnableSSL
            m_SSLCertificate = SetSSLCertificate
            m_SSLKey = SetSSLKey

            localCatConnectionString = ""
            localConnectionString = ""

            ' (local) is rewritten to localhost before it is compared with m_ServerName or passed
            ' to Connect.
            If SetDBServerName = "(local)" Then
                SetDBServerName = "localhost"
            End If

            m_Provider = SetDBProvider

            ' This mapping only feeds CleanDBFieldName. A provider not listed keeps the previous
            ' m_DataLogProviderType.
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
                Case DBProviderTypes_45.InfluxDB, DBProviderTypes_45.InfluxDBv2
                    m_DataLogProviderType = DBProviderTypes.InfluxDB
                Case DBProviderTypes_45.Firebase
                    m_DataLogProviderType = DBProviderTypes.Firebase
                Case DBProviderTypes_45.Redshift
                    m_DataLogProviderType = DBProviderTypes.Redshift
            End Select

            ' The provider object is rebuilt only when the provider name changes, and
            ' CloseReplacedProvider receives the old object first. A new object also rules out the
            ' early return below, so a provider change always reconnects.
            Dim NewNoSQLObject As Boolean = True
            If Not localNoSQLDatabaseConnection Is Nothing Then
                If m_LastSetProvider = m_Provider.ToString Then
                    NewNoSQLObject = False
                End If
            End If
            If NewNoSQLObject Then
                ClassCommon_45.CloseReplacedProvider(localNoSQLDatabaseConnection, Nothing)
                localNoSQLDatabaseConnection = ClassCommon_45.SetProvider(m_Provider.ToString)
                m_LastSetProvider = m_Provider.ToString
            End If

            localNoSQLDatabaseConnection.Name = SetName
            localNoSQLDatabaseConnection.GroupType = "AlarmLog"
            ' This is the table name from the previous commit. It is set again further down, once
            ' the new table name has been cleaned.
            localNoSQLDatabaseConnection.DBTableComplete = m_TableNameComplete

            ' If an Open or Pending connection already uses exactly these settings and the same
            ' provider object, nothing is reconnected. The new-parameters flag is cleared only
            ' when the state is Open, so a Pending match is checked again on the next pass.
            If (m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Open Or
                m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Pending) And
                (localConnectionString = m_OpenConnectionString) And
                (SetDBUserName = m_DBUserName) And
                (SetDBPassword = m_DBPassword) And
                (SetUserName = m_OpenUserName) And
                (SetPassword = m_OpenPassword) And
                (m_ServerName = SetDBServerName) And
                (m_Database = SetDatabaseName) And
                (m_TableName = SetTableName) And
                (m_localPort = SetPortNumber) And
                (m_InfluxDBBucket = SetInfluxDBBucket) And
                (m_InfluxDBOrg = SetInfluxDBOrg) And
                (m_InfluxDBUrl = SetInfluxDBUrl) And
                (m_InfluxDBToken = SetInfluxDBToken) And
                (m_Url = SetUrl) And
                (m_SecretKey = SetSecretKey) And
                (m_Cluster = SetCluster) And
                (m_AccessKey = SetAccessKey) And
                (m_AmazonRegion = SetAmazonRegion) And
                Not NewNoSQLObject Then
                If m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Open Then
                    NeedsOpenConnectionFromNewParameters = False
                End If
                Exit Sub
            End If
            ' A settings change during a pending open is deferred. NeedsReOpen makes OpenComplete
            ' drop that open and request another one, which then uses the new settings.
            If m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Pending Then
                If m_LogTransactionsAlarmLog Then
                    LogCustomString(m_DBName, "AlarmConn:OpenConnection: Waiting for Connection Pending")
                End If
                NeedsReOpen = True
                Exit Sub
            End If
            ' Opens are held off for 60 seconds after a stamp, and ErrorOpeningDB is reported
            ' meanwhile. A stamp 30 seconds old blocks the call, while one 61 seconds old does
            ' not. A stamp more than one second in the future, left by a clock change, is moved a
            ' day back instead of blocking.
            If m_LastTimeCreatingDB > DateTime.UtcNow.AddSeconds(-60) Then
                If m_LastTimeCreatingDB > DateTime.UtcNow.AddSeconds(1) Then
                    m_LastTimeCreatingDB = DateTime.UtcNow.AddDays(-1)
                Else
                    If m_ConnectionState <> ClassEnumerations_45.ConnectionStateTypes_45.Pending Then
                        m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                    End If
                    Exit Sub
                End If
            End If
            ' The same 60-second hold, keyed on the last failed open or write.
            If m_LastTimeOpenedDBWithError > DateTime.UtcNow.AddSeconds(-60) Then
                If m_LastTimeOpenedDBWithError > DateTime.UtcNow.AddSeconds(1) Then
                    m_LastTimeOpenedDBWithError = DateTime.UtcNow.AddDays(-1)
                Else
                    If m_ConnectionState <> ClassEnumerations_45.ConnectionStateTypes_45.Pending Then
                        m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                    End If
                    Exit Sub
                End If
            End If
            ' From here on the staged settings are committed, so the unchanged check above matches
            ' them on later calls.
            m_CatConnectionString = localCatConnectionString
            m_ConnectionString = localConnectionString

            m_ServerName = SetDBServerName
            m_Database = SetDatabaseName
            m_TableName = SetTableName
            m_localPort = SetPortNumber
            m_InfluxDBBucket = SetInfluxDBBucket
            m_InfluxDBOrg = SetInfluxDBOrg
            m_InfluxDBUrl = SetInfluxDBUrl
            m_InfluxDBToken = SetInfluxDBToken
            m_Url = SetUrl
            m_SecretKey = SetSecretKey
            m_Cluster = SetCluster
            m_AccessKey = SetAccessKey
            m_AmazonRegion = SetAmazonRegion
            m_LogGroupForInfluxDBV2 = CleanLoggingGroupName(SetName)


            ' CleanDBFieldName gives the provider-specific table name used in every statement. The
            ' MongoDB purge later strips square brackets from it.
            m_TableNameComplete = CleanDBFieldName(m_TableName, True, m_DataLogProviderType, True, False, CleanDBFieldTypes.Complete)

            m_CleanTableName = CleanLoggingGroupName(m_TableName)

            localNoSQLDatabaseConnection.DBTableComplete = m_TableNameComplete

            m_UserName = SetUserName
            m_Password = SetPassword

            m_DBUserName = SetDBUserName
            m_DBPassword = SetDBPassword

            ' No day of the month is 0, so the daily purge runs on the first Open pass after this
            ' reconnect.
            m_LastDayRemoved = 0
            NeedsOpenConnectionFromNewParameters = False

            ' Set before Connect so that OpenComplete, called below when Connect succeeds at once,
            ' sees Pending and promotes it to Open.
            m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Pending

            Select Case m_Provider
                Case ClassEnumerations_45.DBProviderTypes_45.InfluxDBv2
                    ' Retention passed for the bucket: INF when old data is kept, otherwise the
                    ' day count with a d suffix, so 30 days becomes 30d. The daily purge in
                    ' ProcessValues skips InfluxDBv2.
                    Dim localRemoveOldDataDays As String = "INF"
                    If m_RemoveOldData Then
                        localRemoveOldDataDays = m_RemoveOldDataDays.ToString & "d"
                    End If
                    Dim config As New ClassDBConnectionProperties(m_InfluxDBUrl, 0, m_InfluxDBBucket, "", "", localRemoveOldDataDays, True, False, 30, 30, 3, 60, m_InfluxDBOrg, False, False, "", "", True)
                    ' The InfluxDBv2 token travels in AccessKeyId.
                    config.AccessKeyId = m_InfluxDBToken
                    localNoSQLDatabaseConnection.Connect(config)

                Case ClassEnumerations_45.DBProviderTypes_45.Firebase
                    Dim config As New ClassDBConnectionProperties(m_Url, 0, SetDatabaseName, "", "", "", True, False, 30, 30, 3, 60, "", False, False, "", "", True)
                    ' The Firebase secret travels in SecretAccessKey, and the database name is
                    ' passed as given rather than as a server setting.
                    config.SecretAccessKey = m_SecretKey
                    localNoSQLDatabaseConnection.Connect(config)

                Case ClassEnumerations_45.DBProviderTypes_45.Redshift
                    ' Redshift receives the database credentials as well as the cluster, access
                    ' key, secret and region.
                    Dim config As New ClassDBConnectionProperties(SetDBServerName, m_localPort, SetDatabaseName, SetDBUserName, SetDBPassword, "", True, False, 30, 30, 3, 60, "", False, False, "", "", True)
                    config.Cluster = m_Cluster
                    config.AccessKeyId = m_AccessKey
                    config.SecretAccessKey = m_SecretKey
                    config.AmazonRegion = m_AmazonRegion
                    localNoSQLDatabaseConnection.Connect(config)

                Case Else
                    localNoSQLDatabaseConnection.Connect(New ClassDBConnectionProperties(SetDBServerName, m_localPort, SetDatabaseName, SetDBUserName, SetDBPassword, "", True, False, 30, 30, 3, 60, "", m_MongoDBSrv, m_EnableSSL, m_SSLCertificate, m_SSLKey, True))
            End Select

            If localNoSQLDatabaseConnection.State <> ClassEnumerations_45.ConnectionStateTypes_45.Open Then
                SetToOpenAgain = True
            End If
            ' Copies the provider's state after Connect. Pending is left for a later OpenComplete,
            ' and Closed makes ProcessValuesMaster retry.
            Select Case localNoSQLDatabaseConnection.State
                Case ClassEnumerations_45.ConnectionStateTypes_45.Closed
                    m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Closed
                Case ClassEnumerations_45.ConnectionStateTypes_45.Pending
                    m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Pending
                Case ClassEnumerations_45.ConnectionStateTypes_45.Open
                    ' Completes the open synchronously; OpenComplete does not use its
                    ' argument. The state is still Pending here, so OpenComplete promotes it.
                    OpenComplete(Nothing)
                    If m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Pending Then
                        m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Open
                    End If
                ' A failed connect starts the 60-second hold and cancels any deferred reopen,
                ' because this attempt already used the newest staged settings.
                Case Else  ' Includes  ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB:
                    m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                    m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                    m_LastTimeOpenedDBWithError = DateTime.UtcNow
                    NeedsReOpen = False
            End Select

            If m_LogTransactionsAlarmLog Then
                LogCustomString(m_DBName, "AlarmConn:OpenConnection: State: " & localNoSQLDatabaseConnection.State.ToString)
            End If

            If m_SystemError_OpenConnection Then
                LogSystemError(0, False, "AlarmLog", SetName, "Open Connection", 1, "OK", False, False, "")
                m_SystemError_OpenConnection = False
            End If
        Catch exMain As Exception
            If m_LogTransactionsAlarmLog Then
                LogCustomString(m_DBName, "AlarmConn:OpenConnection: Main Exception: " & exMain.Message, exMain)
            End If
            ' An exception also starts the 60-second hold. ErrorOpeningDB alone is enough for
            ' ProcessValuesMaster to call OpenConnection again once the hold expires.
            m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
            m_LastTimeOpenedDBWithError = DateTime.UtcNow

            If Not m_SystemError_OpenConnection Then
                LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Open Connection", 1, "Main Exception: " & exMain.Message, False, False, "", New StackFrame(0, True))
                m_SystemError_OpenConnection = True
            End If
        End Try
    End Sub
#End Region

#Region "Close Connection"
    ''' <summary>
    ''' At runtime stop, the queue is first written or dumped to disk by ProcessValues(True).
    ''' Otherwise ClearValues at the end discards whatever is still queued.
    ''' </summary>
    Friend Sub CloseConnection(localStoppingRuntime As Boolean)

        Try

            If localStoppingRuntime Then
                ' The True argument turns off the per-pass time budget and, if the connection is
                ' not Open, sends the queue to WriteBufferContents.
                ProcessValues(localStoppingRuntime)
            End If

            If Not localNoSQLDatabaseConnection Is Nothing Then
                localNoSQLDatabaseConnection.CloseConnection()
            End If
            m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Closed
            m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.Closed

            ' Raises Logging Stopped only after an open error alarm, so stop messages pair with
            ' earlier error messages.
            If m_LastAlarmState Then
                Dim localAlarmToProcess As ClassAlarmToProcess
                If TimeStampIsUTC Then
                    localAlarmToProcess = New ClassAlarmToProcess(m_DBName & "_AlarmLogDB", "System", "System", 0, m_DBName & " DB Alarm Logging Stopped", False, 0, DateTime.UtcNow, 0, False, False)
                Else
                    localAlarmToProcess = New ClassAlarmToProcess(m_DBName & "_AlarmLogDB", "System", "System", 0, m_DBName & " DB Alarm Logging Stopped", False, 0, DateTime.Now, 0, False, False)
                End If
                ' Every enqueue onto AlarmsToProcessQueue in this class takes its lock first.
                SyncLock FENREVELAlarms.AlarmsToProcessQueue
                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(localAlarmToProcess)
                End SyncLock
                m_LastAlarmState = False
            End If

            If m_LogTransactionsAlarmLog Then
                LogCustomString(m_DBName, "AlarmConn:CloseConnection")
            End If

            ClearValues()

            If m_SystemError_CloseConnection Then
                LogSystemError(0, False, "AlarmLog", SetName, "Close Connection", 1, "OK", False, False, "")
                m_SystemError_CloseConnection = False
            End If

        Catch ex As Exception
            If m_LogTransactionsAlarmLog Then
                LogCustomString(m_DBName, "AlarmConn:CloseConnection: Main Exception: " & ex.Message, ex)
            End If
            If Not m_SystemError_CloseConnection Then
                LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Close Connection", 1, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemError_CloseConnection = True
            End If
        End Try
    End Sub
#End Region

#Region "Open Complete"
    ''' <summary>
    ''' Finishes an open once Connect has reported Open. It drops the open when a reopen was
    ''' requested. Otherwise it promotes Pending to Open and records the credentials that the
    ''' unchanged check in OpenConnection compares against.
    ''' </summary>
    Private Sub OpenComplete(ByVal ar As IAsyncResult)
        Try
            ' Closed instead of Pending lets ProcessValuesMaster treat the connection as needing
            ' an open, and SetToOpenAgain makes it do so on the next pass with the staged
            ' settings.
            If NeedsReOpen Then
                NeedsReOpen = False
                SetToOpenAgain = True
                If m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Pending Then
                    m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Closed
                End If
                Exit Sub
            End If

            ' An exception from GetTable skips the promotion below and is logged by the outer
            ' Catch.
            localNoSQLDatabaseConnection.GetTable(m_TableNameComplete, 1)

            Try
                If m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Pending Then
                    m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Open
                    m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.Open
                    m_OpenConnectionString = m_ConnectionString
                    m_OpenUserName = m_UserName
                    m_OpenPassword = m_Password
                End If

                If m_SystemError_OpenComplete Then
                    LogSystemError(0, False, "AlarmLog", SetName, "Open Complete", 1, "OK", False, False, "")
                    m_SystemError_OpenComplete = False
                End If

            Catch ex As Exception
                ' The inner Catch starts the 60-second hold on further opens.
                m_LastTimeCreatingDB = DateTime.UtcNow.AddDays(-1)
                m_LastTimeOpenedDBWithError = DateTime.UtcNow
                If m_LogTransactionsAlarmLog Then
                    LogCustomString(m_DBName, "AlarmConn:OpenComplete: Error opening database.  Exception: " & ex.Message, ex)
                End If
                If Not m_SystemError_OpenComplete Then
                    LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Open Complete", 1, "Error opening database.  Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                    m_SystemError_OpenComplete = True
                End If
            End Try

            If m_SystemError_OpenCompleteMain Then
                LogSystemError(0, False, "AlarmLog", SetName, "Open Complete Main", 1, "OK", False, False, "")
                m_SystemError_OpenCompleteMain = False
            End If

        Catch exMain As Exception
            If m_LogTransactionsAlarmLog Then
                LogCustomString(m_DBName, "AlarmConn:OpenComplete: Exception", exMain)
            End If
            If Not m_SystemError_OpenCompleteMain Then
                LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Open Complete Main", 1, "Error opening database.  Main Exception: " & exMain.Message, False, False, "", New StackFrame(0, True))
                m_SystemError_OpenCompleteMain = True
            End If
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Promotes Pending to Open like OpenComplete, without the reopen check or the table lookup. On
    ''' an exception it sets ErrorOpeningDB, moves both hold stamps a day back, and raises the Error
    ''' Opening DB alarm. It also sets m_LastAlarmState, so the next successful write announces
    ''' Logging Started.
    ''' </summary>
    Private Sub OpenComplete_2(ByVal ar_2 As IAsyncResult)

        Try
            If m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Pending Then
                m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Open
                m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.Open
                m_OpenConnectionString = m_ConnectionString
                m_OpenUserName = m_UserName
                m_OpenPassword = m_Password
            End If

            If m_SystemError_OpenComplete Then
                LogSystemError(0, False, "AlarmLog", SetName, "Open Complete", 1, "OK", False, False, "")
                m_SystemError_OpenComplete = False
            End If

        Catch ex As Exception
            If m_LogTransactionsAlarmLog Then
                LogCustomString(m_DBName, "AlarmConn:OpenComplete_2: Exception", ex)
            End If
            If Not m_SystemError_OpenComplete Then
                LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Open Complete", 1, "Error opening database.  Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemError_OpenComplete = True
            End If

            m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
            m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
            m_LastTimeOpenedDBWithError = DateTime.UtcNow.AddDays(-1)
            m_LastTimeCreatingDB = DateTime.UtcNow.AddDays(-1)

            Dim localAlarmToProcess As ClassAlarmToProcess
            If TimeStampIsUTC Then
                localAlarmToProcess = New ClassAlarmToProcess(m_DBName & "_AlarmLogDB", "System", "System", 0, m_DBName & " DB Alarm Logging Error Opening DB", True, 0, DateTime.UtcNow, 0, False, False)
            Else
                localAlarmToProcess = New ClassAlarmToProcess(m_DBName & "_AlarmLogDB", "System", "System", 0, m_DBName & " DB Alarm Logging Error Opening DB", True, 0, DateTime.Now, 0, False, False)
            End If
            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(localAlarmToProcess)
            End SyncLock

            m_LastAlarmState = True
        End Try
    End Sub

#Region "Write Values"
    ''' <summary>
    ''' Queues a copy of one record. CopyTo creates a new array holding the same elements, so later
    ''' changes to the caller's array do not reach the queue, although objects inside it are shared.
    ''' An empty array is ignored, and any exception, including one from a Nothing array, is
    ''' swallowed.
    ''' </summary>
    Friend Sub WriteValues(ByVal Values() As Object)
        Try
            If Values.GetLength(0) < 1 Then
                Exit Sub
            End If

            Dim newObject(Values.GetLength(0) - 1) As Object
            Values.CopyTo(newObject, 0)

            SyncLock m_DataQueue
                m_DataQueue.Enqueue(newObject)
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Splits a batch into its records and queues each one. Every element must itself be an
    ''' Object() array. A failed cast stops the loop, leaving the earlier records queued, and is
    ''' logged.
    ''' </summary>
    Friend Sub SetWriteValues(ByVal ArrayOfRawObjects() As Object)
        Dim x As Integer
        Dim localRawObjects() As Object
        Dim arrLength As Integer

        Try
            If ArrayOfRawObjects Is Nothing Then
                Exit Sub
            End If

            arrLength = ArrayOfRawObjects.GetLength(0)

            If arrLength < 1 Then
                Exit Sub
            End If

            'Parse the array down into its individual records
            For x = 0 To arrLength - 1
                localRawObjects = CType(ArrayOfRawObjects(x), Object())
                WriteValues(localRawObjects)
            Next

            ' Without an open connection, ProcessValues runs at once, so the queue is capped or
            ' moved to disk right away instead of growing until the next pass.
            If m_ConnectionState <> ClassEnumerations_45.ConnectionStateTypes_45.Open Then
                ProcessValues(False)
            End If

            If m_SystemError_SetWriteValues Then
                LogSystemError(0, False, "AlarmLog", SetName, "Set Write Values", 1, "OK", False, False, "")
                m_SystemError_SetWriteValues = False
            End If
        Catch ex As Exception
            If m_LogTransactionsAlarmLog Then
                LogCustomString(m_DBName, "Set Write Values: Main Exception: " & ex.Message, ex)
            End If
            If Not m_SystemError_SetWriteValues Then
                LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Set Write Values", 1, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemError_SetWriteValues = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Main drain. It takes one source per call: the oldest buffer file if one exists, otherwise
    ''' the memory queue. For each record it turns every alarm into an UPDATE or an insert, flushes
    ''' batched inserts, then removes the record or file once written. It also caps or dumps the
    ''' queue while not Open, and runs the daily purge.
    ''' </summary>
    Private Sub ProcessValues(ByVal localStoppingRuntime As Boolean)

        Dim localColumn As TableColumn
        Dim findRowColumnIndex As Integer

        Dim rowLogColumnValue As Object
        Dim NewDBRow As TableColumn
        Dim localSQLString As String = ""
        Dim localLogColumnDBAlarmID As String = ""
        Dim localLogColumnDBAlarmDateTime As String = ""
        Dim localAlarmStateString As String = ""
        Dim localComment As String = ""
        Dim needsClearedDateTime As Boolean
        Dim NewDBTimeStamp As Nullable(Of DateTime)
        Dim localLogColumnDateTimeValue As New Nullable(Of DateTime)

        Dim waitTime As Boolean

        Dim localNumberOfRows As Integer

        Try
            ' The culture change stays on the calling thread after this method returns.
            If m_ForceToenCA Then
                Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-CA")
            End If

            Dim localRowValues As Object() = Nothing

            ' With no disk buffering and no connection there is nowhere to write, so the queue is
            ' only capped, dropping the oldest records first. With a maximum of 1000 and 1003
            ' queued, the three oldest are discarded.
            If Not StoreDataLogBufferToDisk AndAlso m_ConnectionState <> ClassEnumerations_45.ConnectionStateTypes_45.Open Then
                If Not SystemWarningDataBufferToDisk_45 Then
                    LogSystemErrorWithStack(0, True, "Alarm Buffering", "AlarmLog", "Warning", 1, "Use Configure-Options-Data Buffering to define Data Buffer To Disk.", False, False, "", New StackFrame(0, True))
                    SystemWarningDataBufferToDisk_45 = True
                End If

                'Throw away any old records if past the maximum
                SyncLock m_DataQueue
                    While m_DataQueue.Count > MaximumAlarmLoggingRecords
                        localRowValues = CType(m_DataQueue.Dequeue(), Object())
                    End While
                End SyncLock
                Exit Sub
            End If
            Dim localFileName As String = ""

            ' Uses the file list that is already known and rescans the folder only when the list
            ' is empty.
            If StoreDataLogBufferToDisk Then
                If BufferredFileNames.Count > 0 Then
                    localFileName = CStr(BufferredFileNames.Item(0))
                Else
                    GetAllBufferedFileNames(m_DBName)
                    If BufferredFileNames.Count > 0 Then
                        localFileName = CStr(BufferredFileNames.Item(0))
                    End If
                End If
                If localFileName <> "" Then
                    ProcesingBufferFiles = True
                Else
                    ProcesingBufferFiles = False
                End If
            Else
                ProcesingBufferFiles = False
            End If

            ' An empty queue with no buffer file means no work, except at runtime stop, which
            ' always continues so it can dump or flush.
            If Not localStoppingRuntime Then
                waitTime = False
                If m_DataQueue.Count < 1 Then
                    waitTime = True
                End If
                If waitTime AndAlso
                    StoreDataLogBufferToDisk AndAlso
                    localFileName <> "" Then
                    waitTime = False
                End If
                If waitTime Then
                    Exit Sub
                End If

            End If

            ' While not Open, or while buffer files remain, a failed state sends the queue to
            ' disk. New records therefore line up behind files already waiting instead of being
            ' written ahead of them.
            If m_ConnectionState <> ClassEnumerations_45.ConnectionStateTypes_45.Open Or localFileName <> "" Then
                If m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorCreatingDB Or
                    m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.NotIntialized Or
                    m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorCreatingFields Or
                    m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorCreatingStoredProcedure Or
                    m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorCreatingTable Or
                    m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB Or
                    m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorWritingValues Or
                    localFileName <> "" Then
                    'This is a compatibility path when there was an error writing values
                    'There all the buffers must be processed into the array because an intermediate file cannot be used
                    If StoreDataLogBufferToDisk Then
                        Dim newObjects() As Object = {}

                        SyncLock m_DataQueue
                            ' Dumps at most once a minute. The first half of the condition also
                            ' fires when the stamp is more than 60 seconds in the future after the
                            ' clock was set back.
                            If m_DataQueue.Count > 0 AndAlso (m_ProcessValuesLastWriteTime.AddSeconds(-60) > DateTime.UtcNow Or
                                m_ProcessValuesLastWriteTime.AddSeconds(60) < DateTime.UtcNow) Then

                                ProcesingBufferFiles = True
                                m_ProcessValuesLastWriteTime = DateTime.UtcNow

                                ' The queue is copied and cleared under one lock, so every record
                                ' ends up either in this file or still queued, never both.
                                ReDim newObjects(m_DataQueue.Count - 1)
                                m_DataQueue.CopyTo(newObjects, 0)

                                m_DataQueue.Clear()
                            End If
                        End SyncLock

                        If newObjects.GetLength(0) > 0 Then
                            Dim byteArray() As Byte
                            ' Names end in a UTC timestamp to the second in yyyyMMddHHmmss form,
                            ' so sorting the names orders the files by age.
                            Dim localFileNameToStore As String = "AlarmLog_" & m_DBName & "_AlarmLog" & DateTime.UtcNow.ToString("yyyyMMddHHmmss") & ".alb"

                            Try
                                Dim localDateNow As DateTime

                                If TimeStampIsUTC Then
                                    localDateNow = DateTime.UtcNow
                                Else
                                    localDateNow = DateTime.Now
                                End If
                                ' The first connection to start buffering logs the started state
                                ' and stamps InitialAlarmBufferTime_45. Every dump refreshes
                                ' LastAlarmBufferTime_45 and lists this group in
                                ' ListOfAConnsBuffering_45.
                                If Not AlarmBufferingIsActive_45 Then
                                    If m_LogTransactionsAlarmLog Then
                                        LogCustomString(m_DBName, "Alarm Buffering is started")
                                    End If

                                    LogSystemErrorWithStack(0, True, "Alarm Buffering", "AlarmLog", "State", 1, "Alarm Buffering is started", False, False, "", New StackFrame(0, True))
                                    InitialAlarmBufferTime_45 = localDateNow
                                    AlarmBufferingIsActive_45 = True
                                End If
                                If SystemWarningDataBufferToDisk_45 Then
                                    LogSystemError(0, False, "Alarm Buffering", "AlarmLog", "Warning", 1, "Data Buffering To Disk is now enabled", False, False, "")
                                    SystemWarningDataBufferToDisk_45 = False
                                End If
                                LastAlarmBufferTime_45 = localDateNow

                                SyncLock ListOfAConnsBuffering_45
                                    If Not ListOfAConnsBuffering_45.ContainsKey(m_DBName) Then
                                        ListOfAConnsBuffering_45.Add(m_DBName, True)
                                    End If
                                End SyncLock

                                byteArray = ClassByteConvert.ToByte(newObjects)
                                System.IO.File.WriteAllBytes(StoreDataLogBufferPathToUse & localFileNameToStore, byteArray)
                                ' Restores the state of the last failed step and asks for a
                                ' reopen. m_CheckBufferedState makes the next lookup find the new
                                ' file.
                                m_ConnectionState = m_LastCompleteState
                                SetToOpenAgain = True


                                If m_SystemErrorBuffer2 Then
                                    m_SystemErrorBuffer2 = False
                                    LogSystemError(0, False, "AlarmLog", SetName, "Buffer - 002", 2, "ClassAlarmDBConn: ProcessValues: StoreDataQueueToDisk for filename: " & localFileNameToStore & " OK:", False, False, "")
                                End If
                                m_CheckBufferedState = True
                            Catch exInside As Exception
                                If m_LogTransactionsAlarmLog Then
                                    LogCustomString(m_DBName, "AlarmConn:ProcessValues: StoreDataQueueToDisk for filename: " & localFileNameToStore & " Exception", exInside)
                                End If
                                LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Buffer - 002", 2, "ClassAlarmDBConn: ProcessValues: StoreDataQueueToDisk for filename: " & localFileNameToStore & " Exception", False, False, "", New StackFrame(0, True))
                                m_SystemErrorBuffer2 = True
                                m_NeedsClearTableSystemErrors = True
                                ' The records were not written, so they go back to the front of the queue.
                                SyncLock m_DataQueue
                                    ' Order is kept: the failed batch goes first, then anything
                                    ' queued during the write. If A and B were dumped and C
                                    ' arrived since, the queue becomes A, B, C.
                                    Dim localLaterRecords() As Object = m_DataQueue.ToArray()
                                    m_DataQueue.Clear()
                                    For Each localRecord As Object In newObjects.Concat(localLaterRecords)
                                        m_DataQueue.Enqueue(localRecord)
                                    Next
                                End SyncLock
                            End Try
                        End If
                    Else
                        ' This branch runs when the last state was not an error and no file
                        ' exists. It applies the same cap as at the top when disk buffering is
                        ' off.
                        If Not StoreDataLogBufferToDisk Then
                            If Not SystemWarningDataBufferToDisk_45 Then
                                LogSystemErrorWithStack(0, True, "Alarm Buffering", "AlarmLog", "Warning", 1, "Use Configure-Options-Data Buffering to define Data Buffer To Disk.", False, False, "", New StackFrame(0, True))
                                SystemWarningDataBufferToDisk_45 = True
                            End If

                            'Throw away any old records if past the maximum
                            SyncLock m_DataQueue
                                While m_DataQueue.Count > MaximumAlarmLoggingRecords
                                    localRowValues = CType(m_DataQueue.Dequeue(), Object())
                                End While
                            End SyncLock
                        End If
                    End If
                End If

                ' Still not Open, so nothing can be written. At runtime stop the remaining queue
                ' goes to a file without the one-minute wait.
                If m_ConnectionState <> ClassEnumerations_45.ConnectionStateTypes_45.Open Then
                    If localStoppingRuntime Then
                        WriteBufferContents()
                    End If
                    Exit Sub
                End If
            End If

            Dim noMoreBuffers As Boolean
            Dim localExceptionString As String
            Dim localExceptionStringForToUpper As String

            'First check to see if the number of buffer files to process has changed

            Dim y As Integer
            Dim localNewBytes() As Object
            Dim localNewObjects As Boolean
            Dim processingBufferedFile As Boolean

            y = 0
            localNewObjects = False
            processingBufferedFile = False
            Dim localRow As Object()
            Dim insertStatementExecuted As Boolean

            ' Looked up again because the dump above may have created this group's first file.
            If StoreDataLogBufferToDisk Then
                If BufferredFileNames.Count > 0 Then
                    localFileName = CStr(BufferredFileNames.Item(0))
                Else
                    GetAllBufferedFileNames(m_DBName)
                    If BufferredFileNames.Count > 0 Then
                        localFileName = CStr(BufferredFileNames.Item(0))
                    End If
                End If
            End If

            Dim processLocalQueue As Boolean
            Dim localContinueLoop As Boolean
            Dim localStartWatchTime As Stopwatch

            processLocalQueue = False

            ' A buffer file always takes priority. The memory queue is processed only when no file
            ' is waiting.
            If localFileName <> "" Then
                ProcesingBufferFiles = True

                Dim localDateNow As DateTime

                If TimeStampIsUTC Then
                    localDateNow = DateTime.UtcNow
                Else
                    localDateNow = DateTime.Now
                End If
                If Not AlarmBufferingIsActive_45 Then
                    If m_LogTransactionsAlarmLog Then
                        LogCustomString(m_DBName, "Alarm Buffering is started")
                    End If

                    LogSystemErrorWithStack(0, True, "Alarm Buffering", "AlarmLog", "State", 1, "Alarm Buffering is started", False, False, "", New StackFrame(0, True))
                    InitialAlarmBufferTime_45 = localDateNow
                    AlarmBufferingIsActive_45 = True
                End If
                If SystemWarningDataBufferToDisk_45 Then
                    LogSystemError(0, False, "Alarm Buffering", "AlarmLog", "Warning", 1, "Data Buffering To Disk is now enabled", False, False, "")
                    SystemWarningDataBufferToDisk_45 = False
                End If
                LastAlarmBufferTime_45 = localDateNow

                SyncLock ListOfAConnsBuffering_45
                    If Not ListOfAConnsBuffering_45.ContainsKey(m_DBName) Then
                        ListOfAConnsBuffering_45.Add(m_DBName, True)
                    End If
                End SyncLock

                Try
                    ' The whole file is read into memory. A file that cannot be read or is empty
                    ' is marked done and deleted after the loop.
                    localNewBytes = ClassByteConvert.FromByte(System.IO.File.ReadAllBytes(localFileName))
                Catch exBufferRead As Exception
                    localNewBytes = Nothing
                End Try
                If Not localNewBytes Is Nothing Then
                    If localNewBytes.GetLength(0) > 0 Then
                        processingBufferedFile = True
                    Else
                        noMoreBuffers = True
                    End If
                Else
                    noMoreBuffers = True
                End If
            Else
                processLocalQueue = True
            End If

            ' Neither source is true only for an unreadable or empty file. In that case the loop
            ' is skipped and the file is deleted.
            localContinueLoop = processLocalQueue Or processingBufferedFile
            Dim z As Integer

            localStartWatchTime = Stopwatch.StartNew

            Do While localContinueLoop
                localNewObjects = False

                ' Peek, not Dequeue: the record stays queued until all its alarms are written.
                If Not processingBufferedFile Then
                    Try
                        SyncLock m_DataQueue
                            If m_DataQueue.Count > 0 Then
                                localRow = CType(m_DataQueue.Peek(), Object())
                            Else
                                localContinueLoop = False  'Stop executing the loop
                                localNewObjects = True
                            End If

                        End SyncLock

                        If localRow Is Nothing Then
                            localNewObjects = True
                        End If
                    Catch ExInside As Exception
                        localNewObjects = True
                    End Try
                Else
                    ' File records are read by index y. The file is dropped only after a
                    ' read-through while the connection stayed Open. A failure part way leaves it
                    ' in place, and it is read again from its first record on a later pass.
                    If y < localNewBytes.GetLength(0) Then
                        localRow = CType(localNewBytes(y), Object())
                        y = y + 1
                    Else
                        localContinueLoop = False  'Stop executing the loop
                        localNewObjects = True
                    End If
                End If

                If Not localNewObjects Then
                    ' A record too short to hold the header is passed over without writing
                    ' anything.
                    If localRow.GetLength(0) < m_NumberOfWriteHeaderRows Then
                        localNewObjects = True
                    End If
                End If

                If Not localNewObjects Then
                    ' Only the alarm count at index 4 is used here. A count below 1 marks the
                    ' record as having no alarms.
                    Dim SetVersionNumber As Integer = CInt(localRow(0))
                    Dim SetClass As Integer = CInt(localRow(1))
                    Dim SetEvent As Integer = CInt(localRow(2))
                    localNumberOfRows = CInt(localRow(4))
                    If localNumberOfRows < 1 Then
                        localNewObjects = True
                    End If
                End If

                If localNewObjects Then
                    'Don't process any rows
                    localNumberOfRows = 0
                End If

                ' One pass per alarm. Fields for alarm z are read at the header length plus z
                ' times m_NumberOfAlarmFields plus an offset: 0 alarm ID, 1 state, 5 active flag,
                ' 6 acked, 9 cleared value, 10 alarm time, 11 cleared time, 12 acked time, 13
                ' acked user, 17 comment.
                For z = 0 To localNumberOfRows - 1
                    If Not localNewObjects Then
                        ' needToSkipUpdate True means this alarm is written as an UPDATE.
                        ' needToLogSystemError True means it is inserted as a new row, and most
                        ' failures while building or running the update also lead to the insert.
                        Dim needToLogSystemError As Boolean = False
                        Dim needToSkipUpdate As Boolean = False
                        Dim localNeedsUpdate As Boolean = False

                        Dim localLogColumnDBAck As Boolean = False
                        Dim localLogColumnDBClearValue As Double = 0.0
                        Dim localLogColumnDBAckDateTimeValue As String = ""
                        Dim localLogColumnDBAckUser As String = ""
                        Dim addComma As Boolean = False
                        needsClearedDateTime = False

                        ' In one-record-per-alarm mode only the six listed states can update. An
                        ' inactive alarm updates, and so does an active alarm that is acked. A
                        ' non-empty comment forces an update, and localNeedsUpdate marks a
                        ' comment-only update of an active, unacked alarm. Every other alarm, and
                        ' every alarm outside this mode, is inserted.
                        If m_LogOneRecordPerAlarm Then
                            If localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 1) Is Nothing Then
                                needToLogSystemError = True
                            Else
                                localAlarmStateString = CStr(localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 1))
                                If localAlarmStateString = "High High" Or localAlarmStateString = "High" Or localAlarmStateString = "Low" Or localAlarmStateString = "Low Low" Or localAlarmStateString = "Digital" Or localAlarmStateString = "ROC" Then
                                    'NeedsUpdate store value in local parameters
                                    If Not localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 5) Is Nothing Then
                                        If CBool(localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 5)) = False Then
                                            needToSkipUpdate = True
                                        Else
                                            If Not localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 6) Is Nothing Then
                                                If CBool(localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 6)) Then
                                                    'Alarm is acked do the update
                                                    needToSkipUpdate = True
                                                End If
                                            End If
                                        End If
                                    End If

                                    If Not localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 17) Is Nothing Then
                                        localComment = CStr(localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 17))
                                        If localComment <> "" Then
                                            If Not needToSkipUpdate Then
                                                localNeedsUpdate = True
                                            End If
                                            needToSkipUpdate = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' For InfluxDB, InfluxDBv2 and Firebase every alarm is inserted as a new
                        ' record.
                        If needToSkipUpdate Then
                            If m_Provider = DBProviderTypes_45.InfluxDB OrElse
                                m_Provider = DBProviderTypes_45.InfluxDBv2 OrElse
                                m_Provider = DBProviderTypes_45.Firebase Then
                                needToSkipUpdate = False
                            End If
                        End If
                        ' Batched inserts are written before an UPDATE, because the update may
                        ' need to match a row still waiting in the batch. If that flush fails, the
                        ' rest of the record is abandoned.
                        If needToSkipUpdate AndAlso m_PendingInserts.Count > 0 AndAlso Not FlushAlarmInserts() Then
                            Exit For
                        End If
                        If needToSkipUpdate Then
                            Try
                                localSQLString = "UPDATE " & m_TableNameComplete & " SET "

                                If localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 0) Is Nothing Then
                                    needToLogSystemError = True
                                Else
                                    localLogColumnDBAlarmID = CStr(localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 0))
                                    ' IDs over 255 characters keep their first 254, so a
                                    ' 300-character ID is stored as 254 characters, while one of
                                    ' exactly 255 is unchanged. Single quotes are then doubled for
                                    ' the SQL literal.
                                    If localLogColumnDBAlarmID.Length > 255 Then
                                        localLogColumnDBAlarmID = localLogColumnDBAlarmID.Substring(0, 254)
                                    End If
                                    localLogColumnDBAlarmID = localLogColumnDBAlarmID.Replace("'", "''")
                                End If
                                If localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 10) Is Nothing Then
                                    needToLogSystemError = True
                                Else
                                    ' needsClearedDateTime is still False at this point, so the
                                    ' alarm time is always read.
                                    If Not needsClearedDateTime Then
                                        Try
                                            NewDBTimeStamp = CType(localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 10), Nullable(Of DateTime))
                                        Catch ex As Exception
                                            If TimeStampIsUTC Then
                                                NewDBTimeStamp = DateTime.UtcNow
                                            Else
                                                NewDBTimeStamp = DateTime.Now
                                            End If
                                        End Try
                                        ' A value that cannot be converted, or a year before 1800,
                                        ' is replaced by the current time in the configured clock.
                                        If NewDBTimeStamp.Value.Year < 1800 Then
                                            If TimeStampIsUTC Then
                                                NewDBTimeStamp = DateTime.UtcNow
                                            Else
                                                NewDBTimeStamp = DateTime.Now
                                            End If
                                        End If
                                        ' One second is taken off because the WHERE clause uses a
                                        ' strict greater-than. An alarm at 12:00:05 then matches
                                        ' rows after 12:00:04, which includes its own row.
                                        localLogColumnDBAlarmDateTime = NewDBTimeStamp.Value.AddSeconds(-1).ToString(SQLDateFormat)
                                        localLogColumnDBAlarmDateTime = localNoSQLDatabaseConnection.ConvertDate(localLogColumnDBAlarmDateTime, Not (NewDBTimeStamp.Value.Kind = DateTimeKind.Utc))
                                    End If
                                End If
                                ' Skipped for a comment-only update, which sets nothing but the
                                ' comment.
                                If Not localNeedsUpdate And Not needToLogSystemError Then
                                    If localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 5) Is Nothing Then
                                        needToLogSystemError = True
                                    Else
                                        ' needsClearedDateTime now holds the active flag. False
                                        ' means the alarm has cleared, so Active, ClearedValue and
                                        ' ClearedDateTime are set. True leaves those three out.
                                        needsClearedDateTime = CBool(localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 5))
                                        If Not needsClearedDateTime Then
                                            ' PostgreSQL gets lower-case column names, matching
                                            ' the columns built by GetAlarmFieldNames(True).
                                            If m_Provider = DBProviderTypes_45.PostgreSQL Then
                                                localSQLString += "active = false"
                                            Else
                                                localSQLString += "Active = false"
                                            End If
                                            addComma = True
                                        End If
                                    End If
                                    If localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 6) Is Nothing Then
                                        localLogColumnDBAck = False
                                    Else
                                        localLogColumnDBAck = CBool(localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 6))
                                        If localLogColumnDBAck Then
                                            ' addComma puts a separator before every assignment
                                            ' after the first one in the SET list.
                                            If addComma Then
                                                localSQLString = localSQLString & ", "
                                            End If
                                            If m_Provider = DBProviderTypes_45.PostgreSQL Then
                                                localSQLString += "acked = true"
                                            Else
                                                localSQLString += "Acked = true"
                                            End If
                                            addComma = True
                                        End If
                                    End If
                                    If Not needToLogSystemError Then
                                        If Not localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 9) Is Nothing Then
                                            If Not needsClearedDateTime Then
                                                localLogColumnDBClearValue = CDbl(localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 9))
                                                If addComma Then
                                                    localSQLString = localSQLString & ", "
                                                End If
                                                If m_Provider = DBProviderTypes_45.PostgreSQL Then
                                                    localSQLString += "clearedValue = " & localLogColumnDBClearValue.ToString
                                                Else
                                                    localSQLString += "ClearedValue = " & localLogColumnDBClearValue.ToString
                                                End If
                                                addComma = True
                                            End If
                                        End If
                                        'Cleared DateTime
                                        If Not localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 11) Is Nothing Then
                                            If Not needsClearedDateTime Then
                                                Try
                                                    NewDBTimeStamp = CType(localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 11), Nullable(Of DateTime))
                                                Catch ex As Exception
                                                    If TimeStampIsUTC Then
                                                        NewDBTimeStamp = DateTime.UtcNow
                                                    Else
                                                        NewDBTimeStamp = DateTime.Now
                                                    End If
                                                End Try
                                                If NewDBTimeStamp.Value.Year < 1800 Then
                                                    If TimeStampIsUTC Then
                                                        NewDBTimeStamp = DateTime.UtcNow
                                                    Else
                                                        NewDBTimeStamp = DateTime.Now
                                                    End If
                                                End If
                                                ' The cleared and acked times keep milliseconds
                                                ' through .fff. The alarm time used in the WHERE
                                                ' clause is formatted with SQLDateFormat alone.
                                                localLogColumnDBAckDateTimeValue = NewDBTimeStamp.Value.ToString(SQLDateFormat & ".fff")
                                                If addComma Then
                                                    localSQLString = localSQLString & ", "
                                                End If
                                                If m_Provider = DBProviderTypes_45.PostgreSQL Then
                                                    localSQLString += "clearedDateTime = '" & localNoSQLDatabaseConnection.ConvertDate(localLogColumnDBAckDateTimeValue, Not (NewDBTimeStamp.Value.Kind = DateTimeKind.Utc)) & "'"
                                                Else
                                                    localSQLString += "ClearedDateTime = '" & localNoSQLDatabaseConnection.ConvertDate(localLogColumnDBAckDateTimeValue, Not (NewDBTimeStamp.Value.Kind = DateTimeKind.Utc)) & "'"
                                                End If
                                                addComma = True
                                            End If
                                        End If
                                        'Acked DateTime
                                        If Not localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 12) Is Nothing Then
                                            ' The acked time and acked user are written only when
                                            ' the alarm is acked in this record.
                                            If localLogColumnDBAck Then
                                                Try
                                                    NewDBTimeStamp = CType(localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 12), Nullable(Of DateTime))
                                                Catch ex As Exception
                                                    If TimeStampIsUTC Then
                                                        NewDBTimeStamp = DateTime.UtcNow
                                                    Else
                                                        NewDBTimeStamp = DateTime.Now
                                                    End If
                                                End Try
                                                If NewDBTimeStamp.Value.Year < 1800 Then
                                                    If TimeStampIsUTC Then
                                                        NewDBTimeStamp = DateTime.UtcNow
                                                    Else
                                                        NewDBTimeStamp = DateTime.Now
                                                    End If
                                                End If
                                                localLogColumnDBAckDateTimeValue = NewDBTimeStamp.Value.ToString(SQLDateFormat & ".fff")
                                                If addComma Then
                                                    localSQLString = localSQLString & ", "
                                                End If
                                                If m_Provider = DBProviderTypes_45.PostgreSQL Then
                                                    localSQLString += "ackeddatetime = '" & localNoSQLDatabaseConnection.ConvertDate(localLogColumnDBAckDateTimeValue, Not (NewDBTimeStamp.Value.Kind = DateTimeKind.Utc)) & "'"
                                                Else
                                                    localSQLString += "AckedDateTime = '" & localNoSQLDatabaseConnection.ConvertDate(localLogColumnDBAckDateTimeValue, Not (NewDBTimeStamp.Value.Kind = DateTimeKind.Utc)) & "'"
                                                End If
                                                addComma = True
                                            End If
                                        End If
                                        If Not localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 13) Is Nothing Then
                                            If localLogColumnDBAck Then
                                                localLogColumnDBAckUser = CStr(localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 13))
                                                If localLogColumnDBAckUser <> "" Then
                                                    If addComma Then
                                                        localSQLString = localSQLString & ", "
                                                    End If
                                                    If m_Provider = DBProviderTypes_45.PostgreSQL Then
                                                        localSQLString += "ackeduser = '" & localLogColumnDBAckUser.Replace("'", "''") & "'"
                                                    Else
                                                        localSQLString += "AckedUser = '" & localLogColumnDBAckUser.Replace("'", "''") & "'"
                                                    End If
                                                    addComma = True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                If Not needToLogSystemError Then
                                    If Not localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 17) Is Nothing Then
                                        localComment = CStr(localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + 17))
                                        If localComment <> "" Then
                                            If addComma Then
                                                localSQLString = localSQLString & ", "
                                            End If
                                            If m_Provider = DBProviderTypes_45.PostgreSQL Then
                                                localSQLString += "comment = '" & localComment.Replace("'", "''") & "'"
                                            Else
                                                localSQLString += "Comment = '" & localComment.Replace("'", "''") & "'"
                                            End If
                                            addComma = True
                                        End If
                                    End If
                                End If
                                ' Every row of this alarm ID from the alarm's own time onward is
                                ' matched.
                                If Not needToLogSystemError Then
                                    If m_Provider = DBProviderTypes_45.PostgreSQL Then
                                        localSQLString += " WHERE (alarmid = '" & localLogColumnDBAlarmID & "' AND alarmdatetime > '" & localLogColumnDBAlarmDateTime & "'"
                                    Else
                                        localSQLString += " WHERE (AlarmID = '" & localLogColumnDBAlarmID & "' AND alarmdatetime > '" & localLogColumnDBAlarmDateTime & "'"
                                    End If
                                    localSQLString += ")"
                                End If

                                If Not needToLogSystemError Then
                                    Select Case m_Provider
                                        ' For MongoDB the SQL text is extended so it targets only
                                        ' the document with this ID's latest AlarmDateTime, and
                                        ' the text is passed to UpdateDocsUsingSQLCmd rather than
                                        ' run as SQL.
                                        Case DBProviderTypes_45.MongoDB
                                            localSQLString = localSQLString & " AND AlarmDateTime = (SELECT MAX(AlarmDateTime) FROM " & m_TableNameComplete
                                            localSQLString = localSQLString & " WHERE (AlarmID = '" & localLogColumnDBAlarmID & "' "
                                            localSQLString = localSQLString & "))"
                                            DirectCast(localNoSQLDatabaseConnection, ClassMongoDatabaseConnection_45).UpdateDocsUsingSQLCmd(localSQLString)
                                        Case Else
                                            localNoSQLDatabaseConnection.ExecuteStmt(localSQLString)
                                    End Select
                                End If
                                If m_SystemError_UpdatingOneRecord Then
                                    LogSystemError(0, False, "AlarmLog", SetName, "Update Record", 1, "OK", False, False, "")
                                    m_SystemError_UpdatingOneRecord = False
                                End If
                            Catch ex As Exception
                                ' An error mentioning out-Of-range value is logged but does not
                                ' become an insert. Any other error writes the alarm as a new row
                                ' instead.
                                If Not ex.Message.Contains("out-Of-range value") Then
                                    needToLogSystemError = True
                                End If
                                If m_LogTransactionsAlarmLog Then
                                    LogCustomString(m_DBName, "Error updating one record: Exception: " & ex.Message & vbCrLf & localSQLString)
                                End If
                                If Not m_SystemError_UpdatingOneRecord Then
                                    LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Update Record", 1, "Error updating one record: Exception: " & ex.Message & vbCrLf & localSQLString, False, False, "", New StackFrame(0, True))
                                    m_SystemError_UpdatingOneRecord = True
                                End If
                            End Try
                        Else
                            ' Not an update, so the alarm is inserted.
                            needToLogSystemError = True
                        End If
                        If needToLogSystemError Then
                            Try
                                ' DBRow is rebuilt for each alarm. Only MongoDB, InfluxDB,
                                ' InfluxDBv2 and Firebase consume it; the other providers use the
                                ' SQL strings built alongside it.
                                localNoSQLDatabaseConnection.DBRow = New List(Of TableColumn)
                                NewDBRow = New TableColumn()

                                Dim localTableNameTemp As String

                                ' Cassandra uses keyspace.table built from the raw names. Other
                                ' providers use the cleaned complete name.
                                If m_Provider = DBProviderTypes_45.Cassandra Then
                                    localTableNameTemp = m_Database & "." & m_TableName
                                Else
                                    localTableNameTemp = m_TableNameComplete
                                End If
                                Dim insertString As String = "INSERT INTO " & localTableNameTemp & "("
                                Dim insertStringValues As String = ") VALUES ("
                                Dim createString As String = "CREATE TABLE IF NOT EXISTS " & localTableNameTemp & " ("

                                ' The Oracle statement has no IF NOT EXISTS clause.
                                ' FlushAlarmInserts runs CREATE only after TableExists reports the
                                ' table missing.
                                If m_Provider = DBProviderTypes_45.Oracle Then
                                    createString = createString.Replace("IF NOT EXISTS ", "")
                                End If

                                Select Case m_Provider
                                    Case DBProviderTypes_45.InfluxDBv2
                                        ' Every InfluxDBv2 point carries the cleaned group name as
                                        ' an extra LogGroup column ahead of the alarm fields.
                                        localNoSQLDatabaseConnection.DBRow.Add(New TableColumn("LogGroup", "LogGroup", ClassFENREVELProperties.DataTypeDBTypes.StringData, True, m_LogGroupForInfluxDBV2))

                                    Case DBProviderTypes_45.Firebase
                                        Dim localDBTimestamp As DateTime

                                        If TimeStampIsUTC Then
                                            localDBTimestamp = DateTime.UtcNow
                                        Else
                                            localDBTimestamp = DateTime.Now
                                        End If

                                        ' Firebase stores with millisecond precision; align with the stored form
                                        localDBTimestamp = localDBTimestamp.AddTicks(-(localDBTimestamp.Ticks Mod TimeSpan.TicksPerMillisecond))

                                        ' Timestamps must strictly increase. A second row in the
                                        ' same millisecond gets the last time plus 1 ms, so two
                                        ' rows at .250 become .250 and .251.
                                        If localDBTimestamp <= m_LastFirebaseRowTime Then
                                            localDBTimestamp = m_LastFirebaseRowTime.AddMilliseconds(1)
                                        End If

                                        m_LastFirebaseRowTime = localDBTimestamp

                                        localNoSQLDatabaseConnection.DBRow.Add(StaticTableColumn.AddColumn("DateAndTime", "DateAndTime",
                                                                                                            ClassFENREVELProperties.DataTypeDBTypes.DateTimeData,
                                                                                                            localDBTimestamp))

                                End Select

                                findRowColumnIndex = 1
                                ' Columns are matched to alarm fields by position: the first
                                ' column reads offset 0, the second offset 1, and so on. The order
                                ' of GetAlarmFieldNames must therefore match the sender's field
                                ' order.
                                For Each localColumn In GetAlarmFieldNames(m_Provider = DBProviderTypes_45.PostgreSQL)     'if postgres - columns will all be lower case
                                    ' Without the ZALDETOR layout, no columns from
                                    ' EquipmentType onward are logged.
                                    If Not m_ZALDETORAeroTech And localColumn.RawName.Equals("EquipmentType") Then
                                        Exit For
                                    End If

                                    ' On Oracle the Comment column is named Comment1, in both
                                    ' CREATE and INSERT.
                                    If m_Provider = DBProviderTypes_45.Oracle And localColumn.RawName.Equals("Comment") Then
                                        localColumn.Name = "Comment1"
                                        localColumn.RawName = "Comment1"
                                    End If
                                    rowLogColumnValue = localRow(m_NumberOfWriteHeaderRows + (z * m_NumberOfAlarmFields) + findRowColumnIndex - 1)
                                    localLogColumnDateTimeValue = Nothing
                                    Select Case localColumn.Type
                                        Case ClassFENREVELProperties.DataTypeDBTypes.StringData
                                            ' The same 255 to 254 character cut as for the alarm
                                            ' ID applies to every string column.
                                            If Not String.IsNullOrEmpty(CStr(rowLogColumnValue)) Then
                                                If CStr(rowLogColumnValue).Length > 255 Then
                                                    rowLogColumnValue = CStr(rowLogColumnValue).Substring(0, 254)
                                                End If
                                            End If
                                        Case ClassFENREVELProperties.DataTypeDBTypes.DateTimeData
                                            'Make sure value to put in database is DateTime class
                                            Try
                                                'This will not successfully convert a null
                                                If rowLogColumnValue Is Nothing Then
                                                    ' Exit Select leaves localLogColumnDateTimeValue as
                                                    ' Nothing. Each branch below skips null values
                                                    ' before reading it.
                                                    Exit Select
                                                End If
                                                localLogColumnDateTimeValue = CType(rowLogColumnValue, Nullable(Of DateTime))
                                            Catch ex As Exception
                                                If TimeStampIsUTC Then
                                                    localLogColumnDateTimeValue = DateTime.UtcNow
                                                Else
                                                    localLogColumnDateTimeValue = DateTime.Now
                                                End If
                                            End Try
                                            If localLogColumnDateTimeValue.Value.Year < 1800 Then
                                                If TimeStampIsUTC Then
                                                    localLogColumnDateTimeValue = DateTime.UtcNow
                                                Else
                                                    localLogColumnDateTimeValue = DateTime.Now
                                                End If
                                            End If
                                    End Select
                                    Select Case m_Provider
                                        ' Document providers add only non-null fields to DBRow and
                                        ' never reach the SQL strings. MongoDB keeps DateTime
                                        ' values as DateTime, while InfluxDB and Firebase receive
                                        ' them as strings from ConvertDate.
                                        Case DBProviderTypes_45.MongoDB
                                            'Need to serialize this to add to the BsonDocument - mongodb only
                                            If rowLogColumnValue Is Nothing Then
                                                GoTo SkipRest
                                            End If
                                            Select Case localColumn.Type
                                                Case ClassFENREVELProperties.DataTypeDBTypes.DateTimeData
                                                    NewDBRow = StaticTableColumn.AddColumn(localColumn.Name, localColumn.Name, localColumn.Type, localLogColumnDateTimeValue.Value)
                                                Case Else
                                                    NewDBRow = StaticTableColumn.AddColumn(localColumn.Name, localColumn.Name, localColumn.Type, rowLogColumnValue)
                                            End Select
                                            localNoSQLDatabaseConnection.DBRow.Add(NewDBRow)
                                            GoTo SkipRest
                                        Case DBProviderTypes_45.InfluxDBv2, DBProviderTypes_45.InfluxDB, DBProviderTypes_45.Firebase
                                            If rowLogColumnValue Is Nothing Then
                                                GoTo SkipRest
                                            End If
                                            Select Case localColumn.Type
                                                Case ClassFENREVELProperties.DataTypeDBTypes.DateTimeData
                                                    NewDBRow = StaticTableColumn.AddColumn(localColumn.Name, localColumn.Name, ClassFENREVELProperties.DataTypeDBTypes.StringData, localNoSQLDatabaseConnection.ConvertDate(localLogColumnDateTimeValue.Value))
                                                Case Else
                                                    NewDBRow = StaticTableColumn.AddColumn(localColumn.Name, localColumn.Name, localColumn.Type, rowLogColumnValue)
                                            End Select
                                            localNoSQLDatabaseConnection.DBRow.Add(NewDBRow)
                                            GoTo SkipRest

                                    End Select

                                    ' For SQL providers every column goes into CREATE TABLE, but a
                                    ' null value keeps the column out of INSERT. The table gets
                                    ' all columns while each row lists only the values it has.
                                    Select Case localColumn.Type
                                        Case ClassFENREVELProperties.DataTypeDBTypes.DateTimeData
                                            createString = createString & localColumn.Name & " " & localNoSQLDatabaseConnection.GetDBFieldType(localColumn.Type) & ", "
                                            If rowLogColumnValue Is Nothing Then
                                                'Don't add blank columns to the insert
                                                GoTo SkipRest
                                            End If
                                            insertString = insertString & localColumn.Name & ", "
                                            insertStringValues = insertStringValues & "'" & localNoSQLDatabaseConnection.ConvertDate(localLogColumnDateTimeValue.Value) & "', "
                                        Case ClassFENREVELProperties.DataTypeDBTypes.StringData
                                            createString = createString & localColumn.Name & " " & localNoSQLDatabaseConnection.GetDBFieldType(localColumn.Type) & ", "
                                            If rowLogColumnValue Is Nothing Then
                                                'Don't add blank columns to the insert
                                                GoTo SkipRest
                                            End If
                                            insertString = insertString & localColumn.Name & ", "
                                            insertStringValues = insertStringValues & "'" & CStr(rowLogColumnValue).Replace("'", "''") & "', "
                                        Case ClassFENREVELProperties.DataTypeDBTypes.BooleanData
                                            createString = createString & localColumn.Name & " " & localNoSQLDatabaseConnection.GetDBFieldType(localColumn.Type) & ", "
                                            If rowLogColumnValue Is Nothing Then
                                                'Don't add blank columns to the insert
                                                GoTo SkipRest
                                            End If
                                            insertString = insertString & localColumn.Name & ", "
                                            ' SQLite and Oracle receive 1 or 0. Other providers
                                            ' receive Boolean.ToString, which gives True or False.
                                            If m_Provider.Equals(DBProviderTypes_45.SQLite) Or m_Provider.Equals(DBProviderTypes_45.Oracle) Then
                                                If CBool(rowLogColumnValue) Then
                                                    insertStringValues = insertStringValues & "1, "
                                                Else
                                                    insertStringValues = insertStringValues & "0, "
                                                End If
                                            Else
                                                insertStringValues = insertStringValues & rowLogColumnValue.ToString & ", "
                                            End If
                                        Case Else
                                            createString = createString & localColumn.Name & " " & localNoSQLDatabaseConnection.GetDBFieldType(localColumn.Type) & ", "
                                            If rowLogColumnValue Is Nothing Then
                                                'Don't add blank columns to the insert
                                                GoTo SkipRest
                                            End If
                                            insertString = insertString & localColumn.Name & ", "
                                            insertStringValues = insertStringValues & rowLogColumnValue.ToString & ", "
                                    End Select

SkipRest:
                                    findRowColumnIndex = findRowColumnIndex + 1
                                Next
                                'end of loop to find each logcolumn

                                insertStatementExecuted = True

                                ' Document providers are written now, one alarm per call. SQL
                                ' providers only queue the insert, and AlarmRecordsWritten waits
                                ' for FlushAlarmInserts.
                                Select Case m_Provider
                                    Case DBProviderTypes_45.MongoDB, DBProviderTypes_45.InfluxDB, DBProviderTypes_45.InfluxDBv2
                                        localNoSQLDatabaseConnection.InsertRecord(localNoSQLDatabaseConnection.DBRow)
                                    Case DBProviderTypes_45.Firebase
                                        ' A False result from a Firebase insert is raised with the
                                        ' provider's last error text, so the Catch below can
                                        ' classify it.
                                        If Not localNoSQLDatabaseConnection.InsertRecord(localNoSQLDatabaseConnection.DBRow) Then
                                            Throw New Exception(localNoSQLDatabaseConnection.Last_InsertRecord_Error)
                                        End If

                                    Case Else
                                        ' Trims the trailing comma and space. For columns AlarmID
                                        ' and Active, the key becomes INSERT INTO t(AlarmID,
                                        ' Active) VALUES and the value becomes ('A1', True). Rows
                                        ' with the same column list share a key and can be
                                        ' batched.
                                        insertString = insertString.Substring(0, insertString.Length - 2)    'Remove the comma and the space and add the close paren
                                        insertStringValues = insertStringValues.Substring(0, insertStringValues.Length - 2) & ")"
                                        If m_Provider = DBProviderTypes_45.Cassandra Then
                                            ' The Cassandra table gets a primary key of
                                            ' AlarmDateTime, AlarmID, Active and Acked.
                                            ' RemoveOldCassandraRecords must give all four to
                                            ' delete a row.
                                            createString = createString.Substring(0, createString.Length - 2) & ", PRIMARY KEY (AlarmDateTime, AlarmID, Active, Acked))"
                                        Else
                                            createString = createString.Substring(0, createString.Length - 2) & ")"
                                        End If
                                        ' Every alarm builds the same CREATE text, because all
                                        ' columns are listed whether or not they have a value.
                                        m_PendingInsertCreate = createString
                                        m_PendingInserts.Add(New KeyValuePair(Of String, String)(insertString & ") VALUES ", insertStringValues.Substring((") VALUES ").Length)))
                                        insertStatementExecuted = False

                                End Select
                                If insertStatementExecuted Then
                                    AlarmRecordsWritten()
                                End If
                            Catch ex As Exception
                                If m_LogTransactionsAlarmLog Then
                                    LogCustomString(m_DBName, "Error writing records. Exception: " & ex.Message, ex)
                                End If
                                If Not m_SystemError_WritingValues Then
                                    LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Write Values", 1, "Error writing records. Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                    m_SystemError_WritingValues = True
                                End If

                                localExceptionString = ex.Message
                                localExceptionStringForToUpper = localExceptionString.ToUpper
                                ' INVALID CHARACTER and OVERFLOW drop only this alarm, and the
                                ' loop goes on. Any other error marks ErrorWritingValues and
                                ' abandons the record, which stays at the head of the queue or in
                                ' its file for a later pass.
                                Select Case localExceptionStringForToUpper
                                    Case "INVALID CHARACTER", "OVERFLOW"
                                        'Throw away record
                                    Case Else
                                        m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorWritingValues
                                        m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorWritingValues
                                        m_LastTimeOpenedDBWithError = DateTime.UtcNow
                                        Exit For
                                End Select

                            End Try
                        End If
                    End If
                Next

                ' Batched inserts are flushed once per record while Open. After a failure they are
                ' discarded, because the whole record is retried later from the queue or file.
                If m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Open Then
                    FlushAlarmInserts()
                Else
                    m_PendingInserts.Clear()
                End If

                ' Not Open after this record, so it is left where it is and the method stops. The
                ' cap applies only to the memory queue, and only when the queue was the source.
                If m_ConnectionState <> ClassEnumerations_45.ConnectionStateTypes_45.Open Then
                    If Not StoreDataLogBufferToDisk AndAlso Not SystemWarningDataBufferToDisk_45 Then
                        LogSystemErrorWithStack(0, True, "Alarm Buffering", "AlarmLog", "Warning", 1, "Use Configure-Options-Data Buffering to define Data Buffer To Disk.", False, False, "", New StackFrame(0, True))
                        SystemWarningDataBufferToDisk_45 = True
                    End If

                    'If not in buffer to disk mode then make sure the memory buffer does not grow beyond the maximum
                    If Not (StoreDataLogBufferToDisk Or m_DataQueue.Count <= MaximumAlarmLoggingRecords) Then
                        If processLocalQueue Then    'Do not destroy queue if the buffer file has not been successfully processed
                            'Throw away any old records if past the maximum
                            While m_DataQueue.Count > MaximumAlarmLoggingRecords
                                localRowValues = CType(m_DataQueue.Dequeue(), Object())
                            End While
                        End If
                    End If
                    Exit Sub
                End If

                ' A record with alarms was written. A queue record is removed, this group leaves
                ' ListOfAConnsBuffering_45, and Buffering completed is logged once that list is
                ' empty.
                If localNumberOfRows > 0 Then

                    If processLocalQueue Then
                        SyncLock ListOfAConnsBuffering_45
                            If ListOfAConnsBuffering_45.ContainsKey(m_DBName) Then
                                ListOfAConnsBuffering_45.Remove(m_DBName)
                            End If
                        End SyncLock
                        If AlarmBufferingIsActive_45 AndAlso ListOfAConnsBuffering_45.Count < 1 Then
                            AlarmBufferingIsActive_45 = False
                            LogSystemError(0, False, "Alarm Buffering", "AlarmLog", "State", 1, "Alarm Buffering is completed", True, False, "")
                        End If

                        'do the dequeue here to get rid of the record that was completed
                        SyncLock m_DataQueue
                            localRowValues = CType(m_DataQueue.Dequeue(), Object())
                        End SyncLock
                    End If
                    ' For a file, each written record sets noMoreBuffers, which deletes the file
                    ' after the loop.
                    If processingBufferedFile Then
                        noMoreBuffers = True
                    End If

                    If (processLocalQueue Or processingBufferedFile) AndAlso m_NeedsClearTableSystemErrors Then
                        ClearSystemErrorsForTable(False)
                    End If
                ElseIf processLocalQueue AndAlso localContinueLoop Then
                    ' A queued record with no alarm to write is removed so the queue drains.
                    SyncLock m_DataQueue
                        localRowValues = CType(m_DataQueue.Dequeue(), Object())
                    End SyncLock
                End If

                If processLocalQueue Then
                    If Not localStoppingRuntime Then
                        ' Yield time back to the array of Polling Drivers
                        If localStartWatchTime.ElapsedMilliseconds >= MaxQueueWriteMsPerPass Then
                            Exit Do
                        End If
                    End If
                End If

            Loop

            ' The file leaves the list and the disk together. The next pass takes the next name,
            ' or rescans the folder when the list is empty and m_CheckBufferedState allows it.
            If noMoreBuffers Then
                Try
                    'Throw away the last file
                    BufferredFileNames.RemoveAt(0)
                Catch ex As Exception

                End Try
                Try
                    System.IO.File.Delete(localFileName)
                Catch exDelete As Exception
                End Try
            End If

            If m_RemoveOldData Then
                Dim RemoveOldDataNow As Boolean = False

                ' InfluxDBv2 and Firebase are never purged here. InfluxDBv2 gets a retention
                ' period when it is opened instead.
                If m_Provider = DBProviderTypes_45.InfluxDBv2 OrElse m_Provider = DBProviderTypes_45.Firebase Then
                    GoTo SkipRemoveOldData
                End If

                If TimeStampIsUTC Then
                    If m_LastDayRemoved <> DateTime.UtcNow.Day Then RemoveOldDataNow = True
                Else
                    If m_LastDayRemoved <> DateTime.Now.Day Then RemoveOldDataNow = True
                End If

                ' Runs once per calendar day and only while Open. The day is stamped before the
                ' delete, so a failed delete is not retried until the next day.
                If RemoveOldDataNow AndAlso m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Open Then
                    If TimeStampIsUTC Then
                        m_LastDayRemoved = DateTime.UtcNow.Day
                    Else
                        m_LastDayRemoved = DateTime.Now.Day
                    End If
                    Try
                        Dim startDate As DateTime

                        If TimeStampIsUTC Then
                            ' The cutoff is midnight at the start of the day m_RemoveOldDataDays
                            ' back. With 30 days, rows dated before the start of the day 30 days
                            ' ago are removed.
                            startDate = DateTime.UtcNow.AddDays(-m_RemoveOldDataDays).Date
                        Else
                            startDate = DateTime.Now.AddDays(-m_RemoveOldDataDays).Date
                        End If

                        Dim startDateString As String = startDate.ToString(SQLShortDateFormat)

                        Select Case m_Provider
                            Case DBProviderTypes_45.MongoDB
                                'Delete documents older than the start date, stored either as a date or as an ISO string
                                Dim localUniversalStartDate As DateTime = DateTime.SpecifyKind(startDate, If(TimeStampIsUTC, DateTimeKind.Utc, DateTimeKind.Local)).ToUniversalTime()
                                Dim fdeleteConditionFilter As FilterDefinition(Of BsonDocument) =
                         Builders(Of BsonDocument).Filter.Or(Builders(Of BsonDocument).Filter.Lt(Of BsonValue)("AlarmDateTime", New BsonDateTime(localUniversalStartDate)), Builders(Of BsonDocument).Filter.Lt(Of BsonValue)("AlarmDateTime", New BsonString(localUniversalStartDate.ToString("yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))))

                                'connection to database and collection
                                Dim localTableName As String = m_TableNameComplete.Replace("[", "").Replace("]", "")
                                DirectCast(localNoSQLDatabaseConnection, ClassMongoDatabaseConnection_45).mongoClientConnection.GetCollection(Of BsonDocument)(localTableName).DeleteMany(filter:=fdeleteConditionFilter)

                            Case DBProviderTypes_45.InfluxDB
                                ' InfluxDB 1.x is purged through the provider's own
                                ' DeleteOlderThan call rather than a SQL DELETE.
                                DirectCast(localNoSQLDatabaseConnection, ClassInfluxDBDatabaseConnection_45).DeleteOlderThan(m_TableNameComplete, startDate)

                            Case DBProviderTypes_45.Cassandra
                                ' Cassandra deletes need the full primary key, so they go row by
                                ' row in RemoveOldCassandraRecords.
                                RemoveOldCassandraRecords(startDate)

                            Case Else
                                localSQLString = "DELETE FROM " & m_TableNameComplete

                                Select Case m_Provider
                                    Case DBProviderTypes_45.PostgreSQL
                                        localSQLString = localSQLString & " WHERE alarmdatetime < '" & startDateString & "'"

                                    Case DBProviderTypes_45.Oracle
                                        localSQLString = localSQLString & " WHERE AlarmDateTime < TO_DATE('" & startDateString & "', 'YYYY-MM-DD')"

                                    Case DBProviderTypes_45.Redshift
                                        ' Redshift formats the cutoff through RedshiftTime, with
                                        ' the kind cleared to Unspecified.
                                        localSQLString += " WHERE AlarmDateTime < '" & ClassRedshiftDatabaseConnection_45.RedshiftTime(DateTime.SpecifyKind(startDate, DateTimeKind.Unspecified)) & "'"

                                    Case Else
                                        localSQLString = localSQLString & " WHERE AlarmDateTime < '" & startDateString & "'"
                                End Select
                                ' A False return becomes an exception so the Catch logs a Removing
                                ' Records error.
                                If Not localNoSQLDatabaseConnection.ExecuteStmt(localSQLString) Then
                                    Throw New Exception("The statement failed: " & localSQLString)
                                End If
                        End Select

                        If m_SystemError_RemovingRecords Then
                            LogSystemError(0, False, "AlarmLog", SetName, "Removing Records", 1, "OK", False, False, "")
                            m_SystemError_RemovingRecords = False
                        End If

                    Catch ex As Exception
                        If m_LogTransactionsAlarmLog Then
                            LogCustomString(m_DBName, "Error removing records with Delete feature Exception: " & ex.Message, ex)
                        End If
                        If Not m_SystemError_RemovingRecords Then
                            LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Removing Records", 1, "Error removing records with Delete feature Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                            m_SystemError_RemovingRecords = True
                        End If
                    End Try
                End If
SkipRemoveOldData:
            End If

            If m_SystemError_ProcessValues Then
                LogSystemError(0, False, "AlarmLog", SetName, "Process Values", 1, "OK", False, False, "")
                m_SystemError_ProcessValues = False
            End If

        Catch ex As Exception
            If m_LogTransactionsAlarmLog Then
                LogCustomString(m_DBName, "AlarmConn:ProcessValues: Main Exception:", ex)
            End If
            If Not m_SystemError_ProcessValues Then
                LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Process Values", 1, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemError_ProcessValues = True
            End If
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Writes m_PendingInserts and always empties it. Returns True when there was nothing to
    ''' write, when the batch was written, or when it failed with "INVALID CHARACTER" or
    ''' "OVERFLOW", in which case the batch is dropped. Returns False after marking
    ''' ErrorWritingValues. In the multi-row and Cassandra paths a False return from ExecuteStmt
    ''' does not stop the loops or the clear; for other providers a False return is raised as
    ''' an exception and reaches the Catch.
    ''' </summary>
    Private Function FlushAlarmInserts() As Boolean
        If m_PendingInserts.Count = 0 Then
            Return True
        Else
            Try
                ' Creates the table from m_PendingInsertCreate when it is missing, before any row
                ' of the batch is sent.
                If Not localNoSQLDatabaseConnection.TableExists(m_TableNameComplete) Then
                    localNoSQLDatabaseConnection.ExecuteStmt(m_PendingInsertCreate)
                End If
                Select Case m_Provider
                    Case DBProviderTypes_45.PostgreSQL, DBProviderTypes_45.MariaDB, DBProviderTypes_45.SQLite, DBProviderTypes_45.Redshift
                        'Insert multiple records in a single INSERT statement to reduce the number of round trips
                        Dim j As Integer = 0
                        ' Groups runs of consecutive entries that share a column list. Three
                        ' entries with a 40-character key and 10-character values make one
                        ' statement of 40 + 10 + 11 + 11 = 72 characters. An entry with a
                        ' different key starts a new statement, and so does reaching 500 rows or
                        ' 60000 characters.
                        While j < m_PendingInserts.Count
                            Dim localCurrentInsert As String = m_PendingInserts(j).Key
                            Dim localValues As New System.Text.StringBuilder(localCurrentInsert)
                            localValues.Append(m_PendingInserts(j).Value)
                            Dim k As Integer = j + 1
                            While k < m_PendingInserts.Count AndAlso k - j < MaxRowsPerInsert
                                ' The extra 1 counts the comma placed before the appended row.
                                If m_PendingInserts(k).Key <> localCurrentInsert OrElse localValues.Length + m_PendingInserts(k).Value.Length + 1 > MaxCharsPerInsert Then Exit While
                                localValues.Append(","c).Append(m_PendingInserts(k).Value)
                                k += 1
                            End While
                            ' A single row runs as is. A failed multi-row statement is sent again
                            ' one row at a time, so one bad row does not lose the other rows of
                            ' its group.
                            If k - j = 1 Then
                                localNoSQLDatabaseConnection.ExecuteStmt(localValues.ToString)
                            Else
                                If Not localNoSQLDatabaseConnection.ExecuteStmt(localValues.ToString) Then
                                    localNoSQLDatabaseConnection.TableExists(m_TableNameComplete)
                                    For i As Integer = j To k - 1
                                        localNoSQLDatabaseConnection.ExecuteStmt(m_PendingInserts(i).Key & m_PendingInserts(i).Value)
                                    Next
                                End If
                            End If
                            j = k
                        End While
                    Case DBProviderTypes_45.Cassandra
                        ' Cassandra rows are sent as separate statements run concurrently, with at
                        ' most MaxCassandraInFlight passed as the limit. If that call reports
                        ' failure, every statement is sent again one by one.
                        Dim localStatements As New Generic.List(Of String)(m_PendingInserts.Count)
                        For Each pending As KeyValuePair(Of String, String) In m_PendingInserts
                            localStatements.Add(pending.Key & pending.Value)
                        Next
                        If Not DirectCast(localNoSQLDatabaseConnection, ClassCassandraDatabaseConnection_45).ExecuteStmtsConcurrently(localStatements, MaxCassandraInFlight) Then
                            localNoSQLDatabaseConnection.TableExists(m_TableNameComplete)
                            For Each localSingleSQLString As String In localStatements
                                localNoSQLDatabaseConnection.ExecuteStmt(localSingleSQLString)
                            Next
                        End If
                    Case Else
                        ' Other providers send one statement per row. The first False result is
                        ' raised, so the whole batch is dropped.
                        For Each pending As KeyValuePair(Of String, String) In m_PendingInserts
                            If Not localNoSQLDatabaseConnection.ExecuteStmt(pending.Key & pending.Value) Then
                                Throw New Exception("The statement failed: " & pending.Key & pending.Value)
                            End If
                        Next
                End Select
                ' The batch is cleared only after every group was sent. AlarmRecordsWritten then
                ' reports success for the whole batch.
                m_PendingInserts.Clear()
                AlarmRecordsWritten()
                Return True
            Catch ex As Exception
                'On failure drop the batch and report, not the original record.
                m_PendingInserts.Clear()
                If m_LogTransactionsAlarmLog Then
                    LogCustomString(m_DBName, "Error writing records. Exception: " & ex.Message, ex)
                End If
                If Not m_SystemError_WritingValues Then
                    LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Write Values", 1, "Error writing records. Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                    m_SystemError_WritingValues = True
                End If
                Select Case ex.Message.ToUpper
                    Case "INVALID CHARACTER", "OVERFLOW"
                        Return True
                    Case Else
                        m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorWritingValues
                        m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorWritingValues
                        m_LastTimeOpenedDBWithError = DateTime.UtcNow
                        Return False
                End Select
            End Try
        End If
    End Function

    ''' <summary>
    ''' Called after each successful write. It raises Logging Started once after an open error
    ''' alarm, and logs Success for a pending Write Values error.
    ''' </summary>
    Private Sub AlarmRecordsWritten()
        If m_LastAlarmState Then
            Dim localAlarmToProcess As ClassAlarmToProcess
            If TimeStampIsUTC Then
                localAlarmToProcess = New ClassAlarmToProcess(m_DBName & "_AlarmLogDB", "System", "System", 0, m_DBName & " DB Alarm Logging Started", False, 0, DateTime.UtcNow, 0, False, False)
            Else
                localAlarmToProcess = New ClassAlarmToProcess(m_DBName & "_AlarmLogDB", "System", "System", 0, m_DBName & " DB Alarm Logging Started", False, 0, DateTime.Now, 0, False, False)
            End If
            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(localAlarmToProcess)
            End SyncLock
            m_LastAlarmState = False
        End If

        If m_SystemError_WritingValues Then
            LogSystemError(0, False, "AlarmLog", SetName, "Write Values", 1, "Success", False, False, "")
            m_SystemError_WritingValues = False
        End If
    End Sub

    ''' <summary>
    ''' Runtime-stop version of the queue dump. It uses the same file name pattern and buffering
    ''' bookkeeping, but has no one-minute throttle.
    ''' </summary>
    Private Sub WriteBufferContents()

        Try
            If StoreDataLogBufferToDisk Then
                Dim newObjects() As Object = {}
                SyncLock m_DataQueue
                    If m_DataQueue.Count > 0 Then
                        m_ProcessValuesLastWriteTime = DateTime.UtcNow

                        ReDim newObjects(m_DataQueue.Count - 1)
                        m_DataQueue.CopyTo(newObjects, 0)

                        m_DataQueue.Clear()
                    End If
                End SyncLock

                If newObjects.GetLength(0) > 0 Then
                    Dim byteArray() As Byte
                    Dim localDateNow As DateTime

                    If TimeStampIsUTC Then
                        localDateNow = DateTime.UtcNow
                    Else
                        localDateNow = DateTime.Now
                    End If
                    If Not AlarmBufferingIsActive_45 Then
                        If m_LogTransactionsAlarmLog Then
                            LogCustomString(m_DBName, "Alarm Buffering is started")
                        End If

                        LogSystemErrorWithStack(0, True, "Alarm Buffering", "AlarmLog", "State", 1, "Alarm Buffering is started", False, False, "", New StackFrame(0, True))
                        InitialAlarmBufferTime_45 = localDateNow
                        AlarmBufferingIsActive_45 = True
                    End If
                    If SystemWarningDataBufferToDisk_45 Then
                        LogSystemError(0, False, "Alarm Buffering", "AlarmLog", "Warning", 1, "Data Buffering To Disk is now enabled", False, False, "")
                        SystemWarningDataBufferToDisk_45 = False
                    End If
                    LastAlarmBufferTime_45 = localDateNow

                    SyncLock ListOfAConnsBuffering_45
                        If Not ListOfAConnsBuffering_45.ContainsKey(m_DBName) Then
                            ListOfAConnsBuffering_45.Add(m_DBName, True)
                        End If
                    End SyncLock

                    ' Same name pattern as the dumps in ProcessValues, so GetAllBufferedFileNames
                    ' finds this file on the next start.
                    Dim localFileName As String = "AlarmLog_" & m_DBName & "_AlarmLog" & DateTime.UtcNow.ToString("yyyyMMddHHmmss") & ".alb"

                    Try
                        byteArray = ClassByteConvert.ToByte(newObjects)
                        System.IO.File.WriteAllBytes(StoreDataLogBufferPathToUse & localFileName, byteArray)
                        m_CheckBufferedState = True
                    Catch exInner As Exception
                        If m_LogTransactionsAlarmLog Then
                            LogCustomString(m_DBName, "WriteBufferContents: StoreDataQueueToDisk for filename: " & localFileName & "Exception: " & exInner.Message, exInner)
                        End If
                        LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Buffer - 002", 2, "ClassAlarmDBConn: WriteBufferContents: StoreDataQueueToDisk for filename: " & localFileName & "Exception", False, False, "", New StackFrame(0, True))
                        m_SystemErrorBuffer2 = True
                        m_NeedsClearTableSystemErrors = True
                    End Try
                End If
            End If
            If m_SystemErrorBuffer4 Then
                m_SystemErrorBuffer4 = False
                LogSystemError(0, False, "AlarmLog", SetName, "Buffer - 004", 4, "ClassAlarmDBConn: WriteBufferContents: Main OK", False, False, "")
            End If
        Catch ex As Exception
            If m_LogTransactionsAlarmLog Then
                LogCustomString(m_DBName, "WriteBufferContents: Main Exception: " & ex.Message, ex)
            End If
            LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Buffer - 004", 4, "ClassAlarmDBConn: WriteBufferContents: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorBuffer4 = True
            m_NeedsClearTableSystemErrors = True
        End Try
    End Sub

    ''' <summary>
    ''' Discards every queued record. CloseConnection calls it last.
    ''' </summary>
    Friend Sub ClearValues()

        Try
            SyncLock m_DataQueue
                m_DataQueue.Clear()
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Deletes expired rows one at a time. Each delete names the full primary key set when the
    ''' table was created, so the key columns of every row are read first and filtered here.
    ''' </summary>
    Private Sub RemoveOldCassandraRecords(ByVal startDate As DateTime)
        Dim localColumns As New List(Of TableColumn)
        localColumns.Add(New TableColumn("AlarmDateTime", "AlarmDateTime", ClassFENREVELProperties.DataTypeDBTypes.DateTimeData, False, Nothing))
        localColumns.Add(New TableColumn("AlarmID", "AlarmID", ClassFENREVELProperties.DataTypeDBTypes.StringData, False, Nothing))
        localColumns.Add(New TableColumn("Active", "Active", ClassFENREVELProperties.DataTypeDBTypes.BooleanData, False, Nothing))
        localColumns.Add(New TableColumn("Acked", "Acked", ClassFENREVELProperties.DataTypeDBTypes.BooleanData, False, Nothing))

        ' Reads the key columns of every row, not only old ones. The select uses the raw table
        ' name, while the deletes use the keyspace-qualified name.
        Dim selectStatement As String = "SELECT AlarmDateTime, AlarmID, Active, Acked FROM " & m_TableName
        Dim localRecords As List(Of Dictionary(Of String, Object)) = localNoSQLDatabaseConnection.ExecuteReader(selectStatement, localColumns)
        If localRecords Is Nothing Then
            Throw New Exception("The statement failed: " & selectStatement)
        End If

        Dim localTableNameCassandra As String = m_Database & "." & m_TableName

        For Each row As Dictionary(Of String, Object) In localRecords
            If Not row("AlarmDateTime") Is Nothing AndAlso Not row("AlarmID") Is Nothing AndAlso Not row("Active") Is Nothing AndAlso Not row("Acked") Is Nothing Then
                ' Stored times are treated as UTC. DateTime comparison looks only at ticks, so a
                ' local cutoff is compared by its clock value.
                Dim alarmTime As DateTime = DateTime.SpecifyKind(CDate(row("AlarmDateTime")), DateTimeKind.Utc)
                If alarmTime < startDate Then
                    Dim deleteStmt As String = "DELETE FROM " & localTableNameCassandra & " WHERE AlarmDateTime = '" & localNoSQLDatabaseConnection.ConvertDate(alarmTime) & "' AND AlarmID = '" & CStr(row("AlarmID")).Replace("'", "''") & "' AND Active = " & If(CBool(row("Active")), "true", "false") & " AND Acked = " & If(CBool(row("Acked")), "true", "false")
                    ' The first failed delete throws, which leaves the remaining rows for the next
                    ' daily run.
                    If Not localNoSQLDatabaseConnection.ExecuteStmt(deleteStmt) Then
                        Throw New Exception("The statement failed: " & deleteStmt)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Called on each pass, and makes at most one OpenConnection call, in priority order: a
    ''' requested reopen, new settings, then any state other than Pending, Open or, with disk
    ''' buffering on, ErrorWritingValues. ProcessValues runs when no open was tried, or when the
    ''' open ended in ErrorOpeningDB, so records are still trimmed or buffered. With disk
    ''' buffering on, ErrorWritingValues is not reopened here; moving the queue to a file sets
    ''' SetToOpenAgain.
    ''' </summary>
    Friend Sub ProcessValuesMaster()
        Try
            Dim procesedProcessValues As Boolean = False
            If SetToOpenAgain Then
                SetToOpenAgain = False
                procesedProcessValues = True
                OpenConnection()
            ElseIf NeedsOpenConnectionFromSetParameters Then
                NeedsOpenConnectionFromSetParameters = False
                procesedProcessValues = True
                OpenConnection()
            ElseIf Not (ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Pending Or ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Open Or (ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorWritingValues AndAlso StoreDataLogBufferToDisk)) Or
                NeedsOpenConnectionFromNewParameters Then
                procesedProcessValues = True
                OpenConnection()
            End If
            ' After an open attempt that reached Open or Pending, writing waits for the next pass.
            If Not procesedProcessValues OrElse m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB Then
                ProcessValues(False)
            End If

            If m_SystemError_ProcessValuesMaster Then
                LogSystemError(0, False, "AlarmLog", SetName, "Process Values Master", 1, "OK", False, False, "")
                m_SystemError_ProcessValuesMaster = False
            End If

        Catch ex As Exception
            ' The log entry and the custom log line are both written only when the error first
            ' appears.
            If Not m_SystemError_ProcessValuesMaster Then
                If m_LogTransactionsAlarmLog Then
                    LogCustomString(m_DBName, "Process Values Master: Main Exception: " & ex.Message, ex)
                End If
                LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Process Values Master", 1, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemError_ProcessValuesMaster = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds BufferredFileNames from the buffer folder using this group's file name pattern. It
    ''' runs only when m_CheckBufferedState is set, and leaves it cleared unless more than one file
    ''' was found. Zero or one file therefore costs a single scan, until a new dump sets the flag
    ''' again.
    ''' </summary>
    Private Sub GetAllBufferedFileNames(ByVal localGroupName As String)
        Dim localFilePathName As String
        Dim localFileName As String
        Dim localSearchName As String
        Dim dirinfoWS As System.IO.DirectoryInfo

        If Not m_CheckBufferedState Then
            Exit Sub
        End If
        m_CheckBufferedState = False

        localFilePathName = StoreDataLogBufferPathToUse
        ' The pattern matches the names written by both dump paths for this group.
        localSearchName = "AlarmLog_" & localGroupName & "_AlarmLog*.alb"
        BufferredFileNames.Clear()
        Try
            dirinfoWS = New System.IO.DirectoryInfo(localFilePathName)

            For Each localFInfo As System.IO.FileInfo In dirinfoWS.GetFiles(localSearchName)
                localFileName = localFInfo.FullName
                BufferredFileNames.Add(localFileName)
            Next
            If BufferredFileNames.Count > 1 Then
                m_CheckBufferedState = True
                ' All files sit in one folder and share a prefix, so sorting the full paths orders
                ' them by their trailing timestamp, oldest first.
                BufferredFileNames.Sort()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Logs OK entries for the buffer errors still showing and clears the flag that requested this
    ''' call. Removed only selects the message text; ProcessValues passes False, which gives the
    ''' table success message.
    ''' </summary>
    Private Sub ClearSystemErrorsForTable(ByVal Removed As Boolean)
        Dim errorMessage As String

        m_NeedsClearTableSystemErrors = False

        If Removed Then
            errorMessage = "ClassAlarmDBConn: Removed"
        Else
            errorMessage = "ClassAlarmDBConn: Table " & SetTableName & " Success"
        End If

        If m_SystemErrorBuffer2 Then
            m_SystemErrorBuffer2 = False
            LogSystemError(0, False, "AlarmLog", SetName, "Buffer - 002", 2, errorMessage, False, False, "")
        End If
        If m_SystemErrorBuffer4 Then
            m_SystemErrorBuffer4 = False
            LogSystemError(0, False, "AlarmLog", SetName, "Buffer - 004", 4, errorMessage, False, False, "")
        End If

    End Sub

End Class
