' Connects tags to a database. Tags are grouped by polling rate, then by table, WHERE and ORDER
' BY, into records that a timer reads once per rate period. Writes are queued and sent as UPDATE
' statements on the same timer. UpdateDriverInterfaceInfo loads connection settings and flags
' changes. TagConfigChange builds the polling tree, while WriteValue and UpdateDeviceReadItems
' only queue work. TimerRoutine does all database work: it reconnects through Connect, drains
' writes, polls through ReadValues and serves one-shot reads. MongoDB, InfluxDB and Firebase go
' through ReadNoSQLRows, and faults are reported through paired system-error flags that Shutdown
' clears.
Imports System.Collections.Concurrent
Imports System.Threading
Imports MongoDB.Driver
Imports NormeTra.UaBase
Imports NormeTra.UaServer

Public Class ClassDatabaseDriver

    ''' <summary>
    ''' Set when the database is unreachable or reads are unlicensed, so the next timer pass posts
    ''' bad quality to every polled tag. m_EnableToPostBad gates that post so it happens once per
    ''' outage: the pass clears it, and only a read that returns a real value sets it again.
    ''' </summary>
    Private m_PostAllTagsAsBad As Boolean = False
    Private m_EnableToPostBad As Boolean = True

    Private m_ListOfErrorsOnRestart As New Generic.List(Of Object)
    ''' <summary>
    ''' Each m_SystemError flag records that its error has been logged as raised. A repeating
    ''' failure therefore logs once, and the matching success path logs the clearing entry only
    ''' while the flag is set. GetUIStatus reads the Config and DatabaseComm flags, and Shutdown
    ''' clears every one of them.
    ''' </summary>
    Private m_SystemErrorConfig01 As Boolean = False
    Private m_SystemErrorConfig02 As Boolean = False
    Private m_SystemErrorConfig03 As Boolean = False
    Private m_SystemErrorConfig04 As Boolean = False
    Private m_SystemErrorConfig05 As Boolean = False
    Private m_SystemErrorDatabaseComm01 As Boolean = False
    Private m_SystemErrorDatabaseComm02 As Boolean = False
    Private m_SystemErrorDataLogLicensed As Boolean = False
    Private m_SystemErrorRecipeLicensed As Boolean = False
    Private m_SystemErrorWritesDenied As Boolean = False
    Private m_SystemErrorWrite01 As Boolean = False

    Private m_Connected As Boolean = False
    ''' <summary>
    ''' The one connection object for the chosen provider, used for SQL providers as well.
    ''' ReadNoSQLRows and ReadMongoDBRows cast it to the MongoDB or InfluxDB v2 class, so those
    ''' casts rely on Connect having built it for that provider.
    ''' </summary>
    Private localNoSQLDatabaseConnection As ClassNoSQLDatabaseConnection_45
    ''' <summary>
    ''' Provider name that localNoSQLDatabaseConnection was last created for. Connect builds a new
    ''' connection only when the name it computes differs or no connection exists.
    ''' </summary>
    Private m_LastSetProvider As String = ""

    Private m_Name As String = ""
    Private m_Driver As DriverTypes = DriverTypes.Modbus


    'Database Interface
    Private m_DBProvider As ClassFENREVELProperties.DriverDBProviderTypes = ClassFENREVELProperties.DriverDBProviderTypes.SQL_x_Server
    Private m_DBServerName As String = "localhost"
    Private m_UseTagValueForDBServerName As Boolean = False
    Private m_TagForDBServerName As String

    Private m_DBEnableSSL As Boolean = False
    Private m_DBSSLCertificate As String = ""
    Private m_DBSSLKey As String = ""
    Private m_MySQLSSLMode As ClassFENREVELProperties.MySQLSSLModes = ClassFENREVELProperties.MySQLSSLModes.Preferred

    ''' <summary>
    ''' Per-provider ports. UpdateDriverInterfaceInfo copies only the active provider's port into
    ''' m_Port, which is the value Connect passes and the change check compares.
    ''' </summary>
    Private m_CassandraPort As Integer = 9042
    Private m_PostgreSQLPort As Integer = 5432
    Private m_SQLServerPort As Integer = 1433
    Private m_OraclePort As Integer = 1521
    Private m_mySQLPort As Integer = 3306
    Private m_MariaDBPort As Integer = 3306
    Private m_MongoDBPort As Integer = 27017

    Private m_InfluxDBPort As Integer = 8086
    Private m_InfluxDBVersion As ClassFENREVELProperties.VersionTypes = ClassFENREVELProperties.VersionTypes.V1
    Private m_InfluxDBUrl As String = ""
    Private m_InfluxDBBucket As String = ""
    Private m_InfluxDBOrg As String = ""
    Private m_InfluxDBToken As String = ""

    Private m_Url As String = ""
    Private m_SecretKey As String = ""

    Private m_AmazonRegion As String = "us-east-2"
    Private m_Cluster As String = ""

    Private m_AccessKey As String = ""
    Private m_RedshiftPort As Integer = 5439
    ''' <summary>
    ''' Port of the active provider, derived at the end of UpdateDriverInterfaceInfo. It is set to 0
    ''' for SQLite, Firebase, MS Access and ODBC.
    ''' </summary>
    Private m_Port As Integer = 0

    Private m_OracleUseTNSNamesFile As Boolean = False
    Private m_OracleTNSNamesFolder As String = ""

    Private m_DatabaseName As String = ""
    Private m_UseTagValueForDatabaseName As Boolean = False
    Private m_TagForDatabaseName As String

    Private m_UseWinNTAuthentication As Boolean = True
    Private m_DBUserName As String = ""
    Private m_DBPassword As String = ""
    Private m_TrustServerCertificate As Boolean = True

    ''' <summary>
    ''' All three are in seconds. They are the connect timeout, the minimum gap between reconnect
    ''' attempts while disconnected (checked in TimerRoutine), and the command timeout passed to the
    ''' connection.
    ''' </summary>
    Private m_DBConnectTimeout As Integer = 15
    Private m_DBReconnectTime As Integer = 60
    Private m_DBTimeout As Integer = 30

    ''' <summary>
    ''' Without m_AllowWrites every queued write is answered as denied. m_DisableWritingNullValues
    ''' refuses Nothing values before any statement is built.
    ''' </summary>
    Private m_AllowWrites As Boolean = False
    Private m_DisableWritingNullValues As Boolean = False
    Private m_WriteLatestValueOnly As Boolean = False
    Private m_ReadAfterWrite As Boolean = False

    ''' <summary>
    ''' Starts a century back so the reconnect interval has already elapsed at the first check.
    ''' </summary>
    Private m_LastReconnectTime As Date = Date.UtcNow.AddYears(-100)
    Private m_CheckToReturnToOnlineRate As Double = 60 'In Seconds

    ''' <summary>
    ''' Starts ticking at construction, with a 30 ms due time and period, so TimerRoutine runs
    ''' before any configuration arrives. Until then it only requests the bad post, because nothing
    ''' is connected. Shutdown pauses it.
    ''' </summary>
    Private localTimer As Timer = New Timer(AddressOf TimerRoutine, Nothing, 30, 30)
    ''' <summary>
    ''' Set while TimerRoutine runs. A callback that finds it set returns at once instead of
    ''' starting a second pass.
    ''' </summary>
    Private m_InTimerRoutine As Boolean = False

    ''' <summary>
    ''' HasChanged asks TimerRoutine to run Connect on its next pass, and TimerRoutine clears it.
    ''' HaveBeenSetOnce keeps the reconnect loop idle until the first configuration. HasBeenShutdown
    ''' tells TagConfigChange that Shutdown ran.
    ''' </summary>
    Private m_DriverInterfaceParameterHasChanged As Boolean
    Private m_DriverInterfaceParameterHaveBeenSetOnce As Boolean
    Private m_HasBeenShutdown As Boolean

    ''' <summary>
    ''' Polling tree. Each key is a polling rate in seconds converted by CStr, and each value is a
    ''' dictionary from record key to ClassDatabaseRecord. LastPolledTimes uses the same rate keys
    ''' and holds each rate's due-time base. Both are edited under the lock on PollingList.
    ''' </summary>
    Private PollingList As Generic.Dictionary(Of String, Object) = New Generic.Dictionary(Of String, Object)
    Private LastPolledTimes As Generic.Dictionary(Of String, Object) = New Generic.Dictionary(Of String, Object)

    Private m_DataQueue As ConcurrentQueue(Of Object) = New ConcurrentQueue(Of Object)()

    ''' <summary>
    ''' Pending write rows from WriteValue. TimerRoutine drains the whole queue once per pass, so
    ''' writes are batched by tick.
    ''' </summary>
    Private m_WriteValuesQueue As ConcurrentQueue(Of Object) = New ConcurrentQueue(Of Object)()

    Private m_DeviceReadTags As Generic.Dictionary(Of String, Object) = New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' Maps each FullTagPath seen since the last full refresh to its field key. The first sighting
    ''' of a path posts bad quality, so the tag starts Bad until its first read.
    ''' </summary>
    Private m_TagsAndAddressesThatHaveBeenAddedBefore As Generic.Dictionary(Of String, Object) = New Generic.Dictionary(Of String, Object)
    ''' <summary>
    ''' Maps each tag key to its last ClassDBTagRecordKeys (rate and record key). TagConfigChange
    ''' uses it to find and unhook a tag from its old place when either changes.
    ''' </summary>
    Private m_TagsPreviousllyAdded As Generic.Dictionary(Of String, Object) = New Generic.Dictionary(Of String, Object)

    ''' <summary>
    ''' One-shot read requests appended by UpdateDeviceReadItems and consumed by TimerRoutine.
    ''' m_DeviceReadItemsAvailable signals that there is something to take.
    ''' </summary>
    Private m_DeviceReadItems As Generic.List(Of Object) = New Generic.List(Of Object)
    Private m_DeviceReadItemsAvailable As Boolean = False

    Private m_ItemsForDeviceRead As Generic.Dictionary(Of String, Object) = New Generic.Dictionary(Of String, Object)

    Private m_LastMinuteForTransactionStatus As Integer = 0

    ''' <summary>
    ''' Only the name is set here. Connection settings come from UpdateDriverInterfaceInfo and tags
    ''' from TagConfigChange, and the timer field initializer has already started the timer.
    ''' </summary>
    Public Sub New(ByVal NewName As String)
        m_Name = NewName
    End Sub

    ''' <summary>
    ''' Items keep their order. This matters because TimerRoutine merges only consecutive items on
    ''' the same table, WHERE and ORDER BY into one SELECT.
    ''' </summary>
    Friend Sub UpdateDeviceReadItems(ByVal localArrayOfItems() As ClassDriverInterfaceTagAndDelegate)
        SyncLock m_DeviceReadItems
            m_DeviceReadItems.AddRange(localArrayOfItems)
        End SyncLock
        m_DeviceReadItemsAvailable = True 'Set this after all items have been added to the list
    End Sub

    ''' <summary>
    ''' Loads the positional settings array. Index 0 is not read, and indexes 1 to 33 are always
    ''' read. A conversion failure, such as a missing index or a non-numeric port, lands in the
    ''' Catch: fields assigned up to that point keep their new values, the change check is skipped
    ''' and Configuration - 001 is raised.
    ''' </summary>
    Friend Sub UpdateDriverInterfaceInfo(ByVal DriverInterfaceInfo() As Object)

        Try

            ' Snapshot of the current settings, taken before they are overwritten so the
            ' comparisons below can tell whether the connection must be rebuilt. Several values
            ' are held as text and converted back for the comparison.
            Dim localReadAfterWrite As Boolean = m_ReadAfterWrite
            Dim localWriteLatestValueOnly As Boolean = m_WriteLatestValueOnly

            Dim localDBProvider As String = CStr(CInt(m_DBProvider))
            Dim localDBServerName As String = m_DBServerName
            Dim localUseTagValueForDBServerName As String = CStr(m_UseTagValueForDBServerName)
            Dim localTagForDBServerName As String = m_TagForDBServerName

            Dim localDBEnableSSL As String = CStr(m_DBEnableSSL)
            Dim localDBSSLCertificate As String = m_DBSSLCertificate
            Dim localDBSSLKey As String = m_DBSSLKey
            Dim localMySQLSSLMode As String = CStr(CInt(m_MySQLSSLMode))

            Dim localPort As Integer = m_Port
            Dim localOracleUseTNSNamesFile As String = CStr(m_OracleUseTNSNamesFile)
            Dim localOracleTNSNamesFolder As String = m_OracleTNSNamesFolder

            Dim localDatabaseName As String = m_DatabaseName
            Dim localUseTagValueForDatabaseName As String = CStr(m_UseTagValueForDatabaseName)
            Dim localTagForDatabaseName As String = m_TagForDatabaseName

            Dim localUseWinNTAuthentication As String = CStr(m_UseWinNTAuthentication)
            Dim localDBUserName As String = m_DBUserName
            Dim localDBPassword As String = m_DBPassword
            Dim localTrustServerCertificate As String = CStr(m_TrustServerCertificate)

            Dim localDBConnectTimeout As String = CStr(m_DBConnectTimeout)
            Dim localDBReconnectTime As String = CStr(m_DBReconnectTime)
            Dim localDBTimeout As String = CStr(m_DBTimeout)

            Dim localDisableWritingNullValues As String = CStr(m_DisableWritingNullValues)
            Dim localAllowWrites As String = CStr(m_AllowWrites)

            Dim localInfluxDBVersion As ClassFENREVELProperties.VersionTypes = m_InfluxDBVersion
            Dim localInfluxDBUrl As String = m_InfluxDBUrl
            Dim localInfluxDBBucket As String = m_InfluxDBBucket
            Dim localInfluxDBOrg As String = m_InfluxDBOrg
            Dim localInfluxDBToken As String = m_InfluxDBToken

            Dim localUrl As String = m_Url
            Dim localSecretKey As String = m_SecretKey

            Dim localAmazonRegion As String = m_AmazonRegion
            Dim localCluster As String = m_Cluster
            Dim localAccessKey As String = m_AccessKey

            If FENREVELLogs.m_LogTransactionsDatabase Then FENREVELLogs.LogCustomString("Driver-" & m_Name, "Driver Interface: " & m_Name & " UpdateDriverInterfaceInfo")

            m_Name = CStr(DriverInterfaceInfo(1))
            m_Driver = CInt(DriverInterfaceInfo(2))
            m_CheckToReturnToOnlineRate = CDbl(DriverInterfaceInfo(3))
            m_WriteLatestValueOnly = CBool(DriverInterfaceInfo(4))
            m_ReadAfterWrite = CBool(DriverInterfaceInfo(5))
            ' Enum fields take the integer as given. A number matching no DriverDBProviderTypes
            ' member matches no Case in the Select blocks, so m_Port keeps its last value and the
            ' DBProviderTypes mapping in TimerRoutine stays at its default.
            m_DBProvider = CInt(DriverInterfaceInfo(6))
            m_DBServerName = CStr(DriverInterfaceInfo(7))
            m_UseTagValueForDBServerName = CBool(DriverInterfaceInfo(8))
            m_TagForDBServerName = CStr(DriverInterfaceInfo(9))

            m_DBEnableSSL = CBool(DriverInterfaceInfo(10))
            m_DBSSLCertificate = CStr(DriverInterfaceInfo(11))
            m_DBSSLKey = CStr(DriverInterfaceInfo(12))
            m_MySQLSSLMode = CInt(DriverInterfaceInfo(13))

            m_CassandraPort = CInt(DriverInterfaceInfo(14))
            m_PostgreSQLPort = CInt(DriverInterfaceInfo(15))
            m_SQLServerPort = CInt(DriverInterfaceInfo(16))
            m_OraclePort = CInt(DriverInterfaceInfo(17))
            m_mySQLPort = CInt(DriverInterfaceInfo(18))
            m_MariaDBPort = CInt(DriverInterfaceInfo(19))

            m_OracleUseTNSNamesFile = CBool(DriverInterfaceInfo(20))
            m_OracleTNSNamesFolder = CStr(DriverInterfaceInfo(21))

            m_DatabaseName = CStr(DriverInterfaceInfo(22))
            m_UseTagValueForDatabaseName = CBool(DriverInterfaceInfo(23))
            m_TagForDatabaseName = CStr(DriverInterfaceInfo(24))

            m_UseWinNTAuthentication = CBool(DriverInterfaceInfo(25))

            m_DBUserName = CStr(DriverInterfaceInfo(26))
            m_DBPassword = CStr(DriverInterfaceInfo(27))
            m_TrustServerCertificate = CBool(DriverInterfaceInfo(28))

            m_DBConnectTimeout = CInt(DriverInterfaceInfo(29))
            m_DBReconnectTime = CInt(DriverInterfaceInfo(30))

            m_DBTimeout = CInt(DriverInterfaceInfo(31))

            m_DisableWritingNullValues = CBool(DriverInterfaceInfo(32))
            m_AllowWrites = CBool(DriverInterfaceInfo(33))

            ' Indexes 34 to 42 are read only when the array has 43 or more elements, and indexes
            ' 43 to 46 only with 47 or more. A shorter array leaves the MongoDB, InfluxDB, URL,
            ' secret-key and Redshift settings at their previous values.
            If DriverInterfaceInfo.Length > 42 Then
                m_MongoDBPort = CInt(DriverInterfaceInfo(34))
                m_InfluxDBPort = CInt(DriverInterfaceInfo(35))

                m_InfluxDBVersion = CInt(DriverInterfaceInfo(36))
                m_InfluxDBUrl = CStr(DriverInterfaceInfo(37))
                m_InfluxDBBucket = CStr(DriverInterfaceInfo(38))
                m_InfluxDBOrg = CStr(DriverInterfaceInfo(39))
                m_InfluxDBToken = CStr(DriverInterfaceInfo(40))

                m_Url = CStr(DriverInterfaceInfo(41))
                m_SecretKey = CStr(DriverInterfaceInfo(42))
            End If

            If DriverInterfaceInfo.Length > 46 Then
                m_AmazonRegion = CStr(DriverInterfaceInfo(43))
                m_Cluster = CStr(DriverInterfaceInfo(44))
                m_AccessKey = CStr(DriverInterfaceInfo(45))
                m_RedshiftPort = CInt(DriverInterfaceInfo(46))
            End If


            ' Only the active provider's port becomes m_Port. For example, with SQL Server
            ' selected, a new mySQL port changes m_mySQLPort but not m_Port, so it triggers no
            ' reconnect. An unmatched provider leaves m_Port unchanged.
            Select Case m_DBProvider
                Case ClassFENREVELProperties.DriverDBProviderTypes.SQL_x_Server : m_Port = m_SQLServerPort
                Case ClassFENREVELProperties.DriverDBProviderTypes.mySQL : m_Port = m_mySQLPort
                Case ClassFENREVELProperties.DriverDBProviderTypes.MariaDB : m_Port = m_MariaDBPort
                Case ClassFENREVELProperties.DriverDBProviderTypes.PostgreSQL : m_Port = m_PostgreSQLPort
                Case ClassFENREVELProperties.DriverDBProviderTypes.Oracle : m_Port = m_OraclePort
                Case ClassFENREVELProperties.DriverDBProviderTypes.Cassandra : m_Port = m_CassandraPort
                Case ClassFENREVELProperties.DriverDBProviderTypes.SQLite : m_Port = 0
                Case ClassFENREVELProperties.DriverDBProviderTypes.MongoDB : m_Port = m_MongoDBPort
                Case ClassFENREVELProperties.DriverDBProviderTypes.InfluxDB : m_Port = m_InfluxDBPort
                Case ClassFENREVELProperties.DriverDBProviderTypes.Firebase : m_Port = 0
                Case ClassFENREVELProperties.DriverDBProviderTypes.SQL_x_Server_x_MDSE : m_Port = m_SQLServerPort
                Case ClassFENREVELProperties.DriverDBProviderTypes.Redshift : m_Port = m_RedshiftPort
                Case ClassFENREVELProperties.DriverDBProviderTypes.MS_x_Access : m_Port = 0
                Case ClassFENREVELProperties.DriverDBProviderTypes.ODBC : m_Port = 0
            End Select

            'A failed driver will try to connect more frequently once it's been updated.
            m_LastReconnectTime = Date.UtcNow.AddYears(-100)

            'Test to see if anything about the connection has changed
            If CDbl(localDBProvider) <> m_DBProvider Then m_DriverInterfaceParameterHasChanged = True
            If localDBServerName <> m_DBServerName Then m_DriverInterfaceParameterHasChanged = True
            If CBool(localUseTagValueForDBServerName) <> m_UseTagValueForDBServerName Then m_DriverInterfaceParameterHasChanged = True
            If localTagForDBServerName <> m_TagForDBServerName Then m_DriverInterfaceParameterHasChanged = True

            If CBool(localDBEnableSSL) <> m_DBEnableSSL Then m_DriverInterfaceParameterHasChanged = True
            If localDBSSLCertificate <> m_DBSSLCertificate Then m_DriverInterfaceParameterHasChanged = True
            If localDBSSLKey <> m_DBSSLKey Then m_DriverInterfaceParameterHasChanged = True
            If CDbl(localMySQLSSLMode) <> m_MySQLSSLMode Then m_DriverInterfaceParameterHasChanged = True

            ' m_Port was recomputed above. Switching from SQL Server on 1433 to mySQL on 3306
            ' therefore counts as a change both here and through the provider comparison.
            If CDbl(localPort) <> m_Port Then m_DriverInterfaceParameterHasChanged = True

            If CBool(localOracleUseTNSNamesFile) <> m_OracleUseTNSNamesFile Then m_DriverInterfaceParameterHasChanged = True
            If localOracleTNSNamesFolder <> m_OracleTNSNamesFolder Then m_DriverInterfaceParameterHasChanged = True
            If localDatabaseName <> m_DatabaseName Then m_DriverInterfaceParameterHasChanged = True
            If CBool(localUseTagValueForDatabaseName) <> m_UseTagValueForDatabaseName Then m_DriverInterfaceParameterHasChanged = True
            If localTagForDatabaseName <> m_TagForDatabaseName Then m_DriverInterfaceParameterHasChanged = True

            If CBool(localUseWinNTAuthentication) <> m_UseWinNTAuthentication Then m_DriverInterfaceParameterHasChanged = True
            If localDBUserName <> m_DBUserName Then m_DriverInterfaceParameterHasChanged = True
            If localDBPassword <> m_DBPassword Then m_DriverInterfaceParameterHasChanged = True
            If CBool(localTrustServerCertificate) <> m_TrustServerCertificate Then m_DriverInterfaceParameterHasChanged = True

            If CDbl(localDBConnectTimeout) <> m_DBConnectTimeout Then m_DriverInterfaceParameterHasChanged = True
            If CDbl(localDBReconnectTime) <> m_DBReconnectTime Then m_DriverInterfaceParameterHasChanged = True
            If CDbl(localDBTimeout) <> m_DBTimeout Then m_DriverInterfaceParameterHasChanged = True

            ' These checks only ever set the flag. An unchanged configuration leaves a pending
            ' change from earlier in place until TimerRoutine clears it.
            If localWriteLatestValueOnly <> m_WriteLatestValueOnly Then m_DriverInterfaceParameterHasChanged = True
            If localReadAfterWrite <> m_ReadAfterWrite Then m_DriverInterfaceParameterHasChanged = True

            If localInfluxDBVersion <> m_InfluxDBVersion Then m_DriverInterfaceParameterHasChanged = True
            If localInfluxDBUrl <> m_InfluxDBUrl Then m_DriverInterfaceParameterHasChanged = True
            If localInfluxDBBucket <> m_InfluxDBBucket Then m_DriverInterfaceParameterHasChanged = True
            If localInfluxDBOrg <> m_InfluxDBOrg Then m_DriverInterfaceParameterHasChanged = True
            If localInfluxDBToken <> m_InfluxDBToken Then m_DriverInterfaceParameterHasChanged = True

            If localUrl <> m_Url Then m_DriverInterfaceParameterHasChanged = True
            If localSecretKey <> m_SecretKey Then m_DriverInterfaceParameterHasChanged = True
            If localAmazonRegion <> m_AmazonRegion Then m_DriverInterfaceParameterHasChanged = True
            If localCluster <> m_Cluster Then m_DriverInterfaceParameterHasChanged = True
            If localAccessKey <> m_AccessKey Then m_DriverInterfaceParameterHasChanged = True

            ' From here on, TimerRoutine retries a failed connection every m_DBReconnectTime
            ' seconds.
            m_DriverInterfaceParameterHaveBeenSetOnce = True

            'Reset the error if the parameters were set.
            If m_SystemErrorConfig01 Then
                m_SystemErrorConfig01 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 001", 1, "UpdateDriverInterfaceInfo: OK", False, False, "")
            End If

        Catch ex As Exception
            If m_SystemErrorConfig01 = False Then
                m_SystemErrorConfig01 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 001", 1, "UpdateDriverInterfaceInfo: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End If
            If FENREVELLogs.m_LogTransactionsDatabase Then FENREVELLogs.LogCustomString("Driver-" & m_Name, "*** Driver Interface: " & m_Name & " UpdateDriverInterfaceInfo: Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Merges tag definitions into the polling tree. Keys and values are parallel arrays indexed
    ''' together, and only tags whose data source is Database are placed. With FullRefresh the tree
    ''' and both tag histories are emptied first, so every tag is placed anew and posts bad quality
    ''' again. An exception stops the loop, leaves tags processed so far in place and raises
    ''' Configuration - 002.
    ''' </summary>
    Friend Sub TagConfigChange(ByVal DevicesForTagsKeys() As String, ByVal DevicesForTagsValues() As ClassDriverInterfaceTagAndDelegate, ByVal dbProvider As ClassFENREVELProperties.DriverDBProviderTypes, ByVal FullRefresh As Boolean)

        Dim LogTransactions As Boolean = False
        Dim LogTransactionsString As Text.StringBuilder

        If FENREVELLogs.m_LogTransactionsDatabase Then
            LogTransactions = True
            LogTransactionsString = New Text.StringBuilder
            LogTransactionsString.AppendLine("TagConfigChange:")
        End If

        Try

            'If this was already shutdown and restarted, and no tags were put into it the first time, mark it to start reporting errors again
            If m_HasBeenShutdown Then
                m_HasBeenShutdown = False
                ' After a restart, a reconnect is forced only when the tree is empty and a
                ' configuration has already been loaded.
                If PollingList.Count = 0 AndAlso m_DriverInterfaceParameterHaveBeenSetOnce Then
                    m_DriverInterfaceParameterHasChanged = True
                End If
            End If

            ' All tree edits happen under this lock. TimerRoutine takes the same lock before
            ' posting bad or polling, so a pass never sees a tag half-moved.
            SyncLock PollingList

                If FullRefresh Then
                    PollingList.Clear()
                    LastPolledTimes.Clear()
                    m_TagsPreviousllyAdded.Clear()
                    m_TagsAndAddressesThatHaveBeenAddedBefore.Clear()
                End If

                For x As Integer = 0 To DevicesForTagsKeys.GetLength(0) - 1

                    Dim localKey As String = DevicesForTagsKeys(x)
                    Dim newValue As ClassDriverInterfaceTagAndDelegate = DevicesForTagsValues(x)

                    Dim PollingListForDevice As Generic.Dictionary(Of String, Object)

                    If newValue.DataSource = ClassParameter.ParameterSourceType.Database Then

                        ' DriverInterfaceData layout for polled tags: 1 rate in seconds, 2 table,
                        ' 3 field, 4 field type, 5 WHERE, 6 ORDER BY, 7 maximum array elements.
                        ' One-shot reads in TimerRoutine use a layout without the rate.
                        Dim localPollingRate As Double = newValue.DriverInterfaceData(1)
                        Dim localDBTableName As String = newValue.DriverInterfaceData(2)
                        Dim localDBFieldName As String = newValue.DriverInterfaceData(3)
                        Dim localDBFieldType As ClassFENREVELProperties.DBFieldTypes = newValue.DriverInterfaceData(4)
                        Dim localWhereClause As String = newValue.DriverInterfaceData(5)
                        Dim localOrderByClause As String = newValue.DriverInterfaceData(6)
                        Dim localMaxNumberOfArrayElements As Integer = newValue.DriverInterfaceData(7)

                        ' Tags reading the same row share a record. For table Line1, WHERE ID=3
                        ' and no ORDER BY, the record key is Line1_|_ID=3_|_, and the field key of
                        ' a Double field Speed is Line1_|_ID=3_|__|_Speed_|_Double.
                        Dim localRecordKey As String = localDBTableName & "_|_" & localWhereClause & "_|_" & localOrderByClause
                        Dim localFieldKey As String = localRecordKey & "_|_" & localDBFieldName & "_|_" & localDBFieldType.ToString

                        ' A known tag whose rate or record key changed is first unhooked from its
                        ' old record. Containers emptied by the removal are pruned upward (field
                        ' entry, then record, then rate), so no empty record keeps being polled.
                        If m_TagsPreviousllyAdded.ContainsKey(localKey) Then

                            Dim lastAddress As ClassDBTagRecordKeys = m_TagsPreviousllyAdded.Item(localKey)

                            ' A move is detected only through rate or record key. A tag staying on
                            ' the same record goes straight to AddDBTagUpdate below.
                            If localPollingRate <> lastAddress.PollingRate OrElse localRecordKey <> lastAddress.RecordKey Then

                                If PollingList.ContainsKey(CStr(lastAddress.PollingRate)) Then

                                    Dim DevicesByAddress As Generic.Dictionary(Of String, Object) = PollingList.Item(CStr(lastAddress.PollingRate))

                                    If DevicesByAddress.ContainsKey(lastAddress.RecordKey) Then
                                        If DevicesByAddress.ContainsKey(lastAddress.RecordKey) Then

                                            Dim lastRecord As ClassDatabaseRecord = DevicesByAddress.Item(lastAddress.RecordKey)

                                            If lastRecord.ListOfDBTagUpdates.ContainsKey(localDBFieldName) Then

                                                Dim lastUpdateObject As ClassDriverInterfaceDatabaseUpdate = lastRecord.ListOfDBTagUpdates(localDBFieldName)

                                                If lastUpdateObject.ListOfUpdateDelegate.ContainsKey(localKey) Then

                                                    lastUpdateObject.ListOfUpdateDelegate.Remove(localKey)
                                                    m_TagsPreviousllyAdded.Remove(localKey)

                                                    If lastUpdateObject.ListOfUpdateDelegate.Count = 0 Then
                                                        lastRecord.ListOfDBTagUpdates.Remove(localDBFieldName)

                                                        If lastRecord.ListOfDBTagUpdates.Count = 0 Then
                                                            DevicesByAddress.Remove(lastAddress.RecordKey)
                                                            If DevicesByAddress.Count = 0 Then
                                                                PollingList.Remove(CStr(lastAddress.PollingRate))
                                                            End If
                                                        End If

                                                        ' Runs after the field entry is dropped, whether or
                                                        ' not the record itself stayed in the tree.
                                                        lastRecord.ResetFields(m_DBProvider)

                                                    End If

                                                End If

                                            End If

                                        End If
                                    End If

                                End If

                            End If

                        End If

                        ' A new rate gets a last-polled time a century back. TimerRoutine treats
                        ' that as out of range and realigns it, so the rate polls on the next
                        ' pass.
                        If PollingList.ContainsKey(CStr(localPollingRate)) Then
                            PollingListForDevice = PollingList.Item(CStr(localPollingRate))
                        Else
                            PollingListForDevice = New Generic.Dictionary(Of String, Object)
                            PollingList.Add(CStr(localPollingRate), PollingListForDevice)

                            If LastPolledTimes.ContainsKey(CStr(localPollingRate)) Then
                                LastPolledTimes(localPollingRate.ToString) = CStr(Date.UtcNow.AddYears(-100))
                            Else
                                LastPolledTimes.Add(CStr(localPollingRate), Date.UtcNow.AddYears(-100))
                            End If

                        End If

                        Dim AddressesForDevice As Generic.Dictionary(Of String, Object)

                        Dim newItemToAdd As ClassDatabaseRecord

                        ' Tags with the same record key join one ClassDatabaseRecord, so they are
                        ' fetched with one query per rate period.
                        If PollingListForDevice.ContainsKey(localRecordKey) Then
                            newItemToAdd = PollingListForDevice.Item(localRecordKey)
                        Else
                            newItemToAdd = New ClassDatabaseRecord(localDBTableName, localWhereClause, localOrderByClause)
                            PollingListForDevice.Add(localRecordKey, newItemToAdd)
                        End If

                        ' Registers the tag's delegate under its field name in the record, using
                        ' m_DBProvider as the provider.
                        newItemToAdd.AddDBTagUpdate(localKey, newValue.DriverInterface, localDBTableName, localDBFieldName, localDBFieldType, localWhereClause, localOrderByClause, newValue.FullTagPath, newValue.DelegateForValueUpdate, m_DBProvider)

                        If LogTransactions Then
                            LogTransactionsString.Append(" FullTagPath: " & newValue.FullTagPath &
                                                 " TableName: " & localDBTableName &
                                                 " FieldName: " & localDBFieldName &
                                                 " WhereString: " & localWhereClause &
                                                 " OrderByString: " & localOrderByClause)
                        End If

                        ' Records where the tag now lives so a later change can unhook it.
                        If m_TagsPreviousllyAdded.ContainsKey(localKey) Then
                            m_TagsPreviousllyAdded.Item(localKey) = New ClassDBTagRecordKeys(localPollingRate, localRecordKey, localKey)
                        Else
                            m_TagsPreviousllyAdded.Add(localKey, New ClassDBTagRecordKeys(localPollingRate, localRecordKey, localKey))
                        End If

                        ' Only the first sighting of a FullTagPath since the last full refresh
                        ' posts Nothing with bad quality. Later moves of the same tag keep its
                        ' current value.
                        If Not m_TagsAndAddressesThatHaveBeenAddedBefore.ContainsKey(newValue.FullTagPath) Then
                            m_TagsAndAddressesThatHaveBeenAddedBefore.Add(newValue.FullTagPath, localFieldKey)
                            newValue.DelegateForValueUpdate(Nothing, DateTime.Now, False, False) 'Added in v4 002f

                            If LogTransactions Then LogTransactionsString.AppendLine(" Setting Tag to bad quality on initial change.") 'Added in v4 002f

                        Else
                            If LogTransactions Then LogTransactionsString.AppendLine("")
                        End If

                    End If
                Next

            End SyncLock

            ' Configuration - 002 is cleared only after a call that ran without an exception.
            If m_SystemErrorConfig02 Then
                m_SystemErrorConfig02 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 002", 2, "TagConfigChange: OK", False, False, "")
            End If

        Catch ex As Exception
            If m_SystemErrorConfig02 = False Then
                m_SystemErrorConfig02 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 002", 2, "TagConfigChange: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End If

            If LogTransactions Then LogTransactionsString.AppendLine(" *** TagConfigChange: Exception: " & ex.Message)

        End Try

        ' The transaction log is written even after an exception, with the exception line
        ' appended.
        If LogTransactions Then FENREVELLogs.LogCustomString("Driver-" & m_Name, LogTransactionsString.ToString)

    End Sub

    ''' <summary>
    ''' Writes are only queued here, and TimerRoutine executes them on its next pass. Row layout
    ''' read there: 2 table, 3 field, 4 field type, 5 WHERE, 6 ORDER BY, 7 value, 11 whether a UA
    ''' callback waits, 12 its ClassOPCUAWriteData, 13 quality delegate, 14 whether to set a
    ''' write-tag status, 15 tag index, 16 instruction text.
    ''' </summary>
    Friend Sub WriteValue(ByVal DriverSpecificInfo() As Object)
        SyncLock m_WriteValuesQueue
            m_WriteValuesQueue.Enqueue(DriverSpecificInfo)
        End SyncLock
    End Sub

    ''' <summary>
    ''' One pass runs in fixed order: post bad quality if flagged, connect or reconnect, drain and
    ''' execute writes, poll due rates, then serve one-shot reads. An uncaught exception ends the
    ''' pass, raises Communications - 001 once and leaves the remaining steps to the next tick. A
    ''' clean pass clears the error.
    ''' </summary>
    Private Sub TimerRoutine(ByVal State As Object)

        If Not m_InTimerRoutine Then
            m_InTimerRoutine = True
            Dim LogTransactions As Boolean = False

            Dim LogTransactionsString As Text.StringBuilder
            If FENREVELLogs.m_LogTransactionsDatabase Then
                LogTransactions = True
                LogTransactionsString = New Text.StringBuilder
            End If

            Try

                Dim CurrentTimeUTC = Date.UtcNow
                Dim CurrentTimeLocal As DateTime
                ' TimeStampIsUTC selects whether values are stamped and rates aligned on UTC or on
                ' local time.
                If TimeStampIsUTC Then
                    CurrentTimeLocal = CurrentTimeUTC
                Else
                    CurrentTimeLocal = Date.Now
                End If

                Dim myStringUTC As String = CurrentTimeLocal.ToString("HH:mm:ss.fff")

                If CurrentTimeLocal.Minute <> m_LastMinuteForTransactionStatus Then
                    m_LastMinuteForTransactionStatus = CurrentTimeLocal.Minute

                End If

                ' The flag is raised at the end of an earlier pass, on a lost connection or a
                ' missing read license, so bad quality is posted at the start of a later one. Rate
                ' times are then reset a century back so every rate polls again as soon as reads
                ' can succeed.
                If m_PostAllTagsAsBad Then

                    m_PostAllTagsAsBad = False

                    ' m_EnableToPostBad stays False until a read returns a real value. A lasting
                    ' outage therefore posts bad once instead of on every tick.
                    If m_EnableToPostBad Then
                        m_EnableToPostBad = False
                        SyncLock PollingList
                            For Each deviceKVP As Generic.Dictionary(Of String, Object) In PollingList.Values
                                For Each pollingRateKVP As ClassDatabaseRecord In deviceKVP.Values
                                    For Each addressKVP As ClassDriverInterfaceDatabaseUpdate In pollingRateKVP.ListOfDBTagUpdates.Values
                                        addressKVP.UpdateValue(Nothing, CurrentTimeLocal, False)
                                    Next
                                Next
                            Next

                            ' The keys are copied to a list first, because assigning through the
                            ' dictionary while enumerating its Keys invalidates the enumerator.
                            For Each rateKey As String In New Generic.List(Of String)(LastPolledTimes.Keys)
                                LastPolledTimes(rateKey) = Date.UtcNow.AddYears(-100)
                            Next

                        End SyncLock
                    End If

                End If

                If m_DriverInterfaceParameterHasChanged Then
                    'Stamp the reconnect time (if a reconnect is going to happen) so the OPC Server doesn't try to connect just after this happens due to a poll.
                    m_LastReconnectTime = CurrentTimeUTC
                    If LogTransactions Then LogTransactionsString.AppendLine("Parameters have changed")
                    m_DriverInterfaceParameterHasChanged = False
                    Connect()
                ElseIf Not m_Connected AndAlso m_DriverInterfaceParameterHaveBeenSetOnce AndAlso CurrentTimeUTC.Subtract(m_LastReconnectTime).TotalSeconds >= m_DBReconnectTime Then
                    m_LastReconnectTime = CurrentTimeUTC
                    If LogTransactions Then LogTransactionsString.AppendLine("Reconnecting")
                    Connect()
                End If

                ' The write queue is drained in one step. Its contents are dequeued in enqueue
                ' order and the same queue stays in place, so items enqueued after the drain wait
                ' for the next tick.
                Dim TransferValues(-1) As Object
                SyncLock m_WriteValuesQueue
                    If m_WriteValuesQueue.Count > 0 Then
                        Dim drainedValues As New Generic.List(Of Object)
                        Dim drainedItem As Object = Nothing
                        While m_WriteValuesQueue.TryDequeue(drainedItem)
                            drainedValues.Add(drainedItem)
                        End While
                        TransferValues = drainedValues.ToArray()
                    End If
                End SyncLock

                If TransferValues.GetLength(0) > 0 Then

                    ' Clears the Data Log license error once writes are licensed again or the
                    ' license is still being scanned. The same license test below decides whether
                    ' writes run at all.
                    If (m_SystemErrorDataLogLicensed And (FENREVELLicense.DataLog_License Or Not FENREVELLicense.LicenseScanned)) Then
                        m_SystemErrorDataLogLicensed = False
                        FENREVELLogs.LogSystemError(0, False, "Database", m_Name, "License - Data Log", 1, "Data Logging Licensed", False, False, "")
                    End If

                    If m_SystemErrorWritesDenied And m_AllowWrites Then
                        m_SystemErrorWritesDenied = False
                        FENREVELLogs.LogSystemError(0, False, "Database", m_Name, "Allow Writes", 1, "Writes are allowed", False, False, "")
                    End If

                    ' Writes run only with a Data Log license (or while it is being scanned) and
                    ' with writes allowed. Otherwise the else branch answers every drained row as
                    ' failed.
                    If (FENREVELLicense.DataLog_License Or Not FENREVELLicense.LicenseScanned) And m_AllowWrites Then

                        Dim localDBProvider As DBProviderTypes

                        Dim localCmdString As String = ""
                        ' The queued rows in localCmdString, which its outcome completes.
                        Dim rowsOfCmd As New List(Of Object())

                        ' Maps the configured provider to the DBProviderTypes value that
                        ' CleanDBFieldName uses. An unmatched provider leaves the enum at its
                        ' default value.
                        Select Case m_DBProvider
                            Case ClassFENREVELProperties.DriverDBProviderTypes.Cassandra : localDBProvider = DBProviderTypes.Cassandra
                            Case ClassFENREVELProperties.DriverDBProviderTypes.MariaDB : localDBProvider = DBProviderTypes.MariaDB
                            Case ClassFENREVELProperties.DriverDBProviderTypes.mySQL : localDBProvider = DBProviderTypes.mySQL
                            Case ClassFENREVELProperties.DriverDBProviderTypes.Oracle : localDBProvider = DBProviderTypes.Oracle
                            Case ClassFENREVELProperties.DriverDBProviderTypes.PostgreSQL : localDBProvider = DBProviderTypes.PostgreSQL
                            Case ClassFENREVELProperties.DriverDBProviderTypes.SQL_x_Server : localDBProvider = DBProviderTypes.SQLServer
                            Case ClassFENREVELProperties.DriverDBProviderTypes.SQLite : localDBProvider = DBProviderTypes.SQLite
                            Case ClassFENREVELProperties.DriverDBProviderTypes.MongoDB : localDBProvider = DBProviderTypes.MongoDB
                            Case ClassFENREVELProperties.DriverDBProviderTypes.InfluxDB : localDBProvider = DBProviderTypes.InfluxDB
                            Case ClassFENREVELProperties.DriverDBProviderTypes.Firebase : localDBProvider = DBProviderTypes.Firebase
                            Case ClassFENREVELProperties.DriverDBProviderTypes.SQL_x_Server_x_MDSE : localDBProvider = DBProviderTypes.SQLServerDesktop_MDSE
                            Case ClassFENREVELProperties.DriverDBProviderTypes.MS_x_Access : localDBProvider = DBProviderTypes.MSAccess
                            Case ClassFENREVELProperties.DriverDBProviderTypes.ODBC : localDBProvider = DBProviderTypes.ODBC
                            Case ClassFENREVELProperties.DriverDBProviderTypes.Redshift : localDBProvider = DBProviderTypes.Redshift
                        End Select

                        ' Consecutive rows on the same table, WHERE and ORDER BY are merged into
                        ' one UPDATE with a comma-separated SET list. rowsOfCmd collects those
                        ' rows so all of them get the statement's single outcome.
                        For x As Integer = 0 To TransferValues.Length - 1

                            Dim row() As Object = TransferValues(x)

                            Dim DBTableName As String = row(2)
                            Dim DBFieldName As String = row(3)
                            Dim DBFieldType As ClassFENREVELProperties.DBFieldTypes = row(4)
                            Dim WhereString As String = row(5)
                            Dim OrderByString As String = row(6)
                            Dim ValueToWrite As Object = row(7)

                            Dim CleanDBFieldName As String = FENREVELDataLog.CleanDBFieldName(DBFieldName, True, localDBProvider, False, False, CleanDBFieldTypes.Complete)

                            ' Null writes are refused before any statement text is built, so a
                            ' refused row never joins a batch.
                            If ValueToWrite Is Nothing And m_DisableWritingNullValues Then

                                If LogTransactions Then LogTransactionsString.AppendLine("Write to Database Failed: Value is Nothing and Disable Writing Null Values is enabled. Table: " & DBTableName & " Field: " & CleanDBFieldName)

                                'Mark the transaction as complete so something transaction driver doesn't wait for the write operation to occure. The transaction
                                If CBool(row(11)) Then
                                    Try
                                        ' okToUse gates the callback, and a failure invoking it is
                                        ' swallowed so the row still gets its status and quality
                                        ' update.
                                        Dim returnClass As ClassOPCUAWriteData = row(12)
                                        If returnClass.okToUse Then
                                            ' --- IMPORTANT You must call the callback method to continue processing the request
                                            DirectCast(DirectCast(returnClass.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(returnClass.operationHandle, DirectCast(returnClass.transaction, TransactionHandle).CallbackData, CType(&H81100000UI, StatusCode), False)
                                        End If
                                    Catch
                                    End Try
                                End If

                                ' Write-tag status 21 is the same code the else branch below uses
                                ' for writes denied by the Allow Writes setting.
                                Dim UpdateWriteTagsStatus As Boolean = CBool(row(14))

                                If UpdateWriteTagsStatus Then
                                    Dim TagIndex As Integer = CInt(row(15))
                                    Dim InstructionText As String = CStr(row(16))
                                    SetWriteTagsResult(UpdateWriteTagsStatus, InstructionText, TagIndex, 21)
                                End If

                                Try
                                    DirectCast(row(13), DelegateQualityUpdate).Invoke(False)
                                Catch
                                End Try

                                Continue For

                            End If

                            ' An UPDATE without WHERE would change every row of the table, so such
                            ' a row is not added to the statement and its write is completed as failed.
                            ' The error is raised once and cleared by the next row that has a WHERE.
                            If WhereString = "" Then

                                If LogTransactions Then LogTransactionsString.AppendLine("Write to Database Failed: WHERE String is empty. Table: " & DBTableName & " Field: " & CleanDBFieldName)
                                CompleteWrites({row}, False)

                                If m_SystemErrorWrite01 = False Then
                                    m_SystemErrorWrite01 = True
                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "Database", m_Name, "Write - WHERE", 1, "WHERE String is empty" & vbCrLf & "Value is not written.", False, False, "", New StackFrame(0, True))
                                End If

                            Else

                                If m_SystemErrorWrite01 Then
                                    m_SystemErrorWrite01 = False
                                    FENREVELLogs.LogSystemError(0, False, "Database", m_Name, "Write - WHERE", 1, "WHERE String is specified", False, False, "")
                                End If

                                Dim writeNow As Boolean = False

                                ' An empty command marks the start of a new statement, so the row
                                ' list is reset with it. After each execution the command is
                                ' emptied again.
                                If localCmdString = "" Then
                                    rowsOfCmd.Clear()
                                    localCmdString = "UPDATE " & FENREVELDataLog.CleanDBFieldName(DBTableName, True, localDBProvider, True, False, CleanDBFieldTypes.Complete) & " SET "
                                Else
                                    localCmdString = localCmdString & ", "
                                End If
                                rowsOfCmd.Add(row)

                                Select Case DBFieldType

                                    ' For Booleans, Cassandra, SQLite, MariaDB and mySQL take
                                    ' ValueToWrite.ToString, e.g. True. Other providers get CInt,
                                    ' which in Visual Basic turns True into -1 and False into 0.
                                    Case ClassFENREVELProperties.DBFieldTypes.Boolean

                                        If m_DBProvider.Equals(ClassFENREVELProperties.DriverDBProviderTypes.Cassandra) _
                                        Or m_DBProvider.Equals(ClassFENREVELProperties.DriverDBProviderTypes.SQLite) _
                                        Or m_DBProvider.Equals(ClassFENREVELProperties.DriverDBProviderTypes.MariaDB) _
                                        Or m_DBProvider.Equals(ClassFENREVELProperties.DriverDBProviderTypes.mySQL) Then
                                            localCmdString = localCmdString & CleanDBFieldName & " = " & ValueToWrite.ToString
                                        Else
                                            localCmdString = localCmdString & CleanDBFieldName & " = " & CInt(ValueToWrite).ToString
                                        End If

                                    ' DateTime is quoted as yyyy-MM-dd HH:mm:ss, so fractions of a
                                    ' second are dropped.
                                    Case ClassFENREVELProperties.DBFieldTypes.DateTime : localCmdString = localCmdString & CleanDBFieldName & " = '" & CDate(ValueToWrite).ToString("yyyy-MM-dd HH:mm:ss") & "'"
                                    ' The invariant culture keeps 1.5 written as 1.5 whatever the
                                    ' system locale, where a comma-decimal culture would break the
                                    ' statement.
                                    Case ClassFENREVELProperties.DBFieldTypes.Double : localCmdString = localCmdString & CleanDBFieldName & " = " & CDbl(ValueToWrite).ToString(System.Globalization.CultureInfo.InvariantCulture)
                                    ' CInt rounds halves to even, so 2.5 is written as 2 and 3.5
                                    ' as 4.
                                    Case ClassFENREVELProperties.DBFieldTypes.Integer : localCmdString = localCmdString & CleanDBFieldName & " = " & CInt(ValueToWrite).ToString
                                    ' Single quotes are doubled, so it's is written as 'it''s'.
                                    Case ClassFENREVELProperties.DBFieldTypes.String : localCmdString = localCmdString & CleanDBFieldName & " = '" & CStr(ValueToWrite).Replace("'", "''") & "'"

                                    ' CByte, CShort, CLng and CSng throw OverflowException on
                                    ' out-of-range values, for example 300 into a Byte. That
                                    ' exception ends the whole timer pass in the outer Catch. The
                                    ' remaining drained rows are neither written nor requeued,
                                    ' because the queue was already drained.
                                    Case ClassFENREVELProperties.DBFieldTypes.Byte : localCmdString = localCmdString & CleanDBFieldName & " = " & CByte(ValueToWrite).ToString
                                    Case ClassFENREVELProperties.DBFieldTypes.Short : localCmdString = localCmdString & CleanDBFieldName & " = " & CShort(ValueToWrite).ToString
                                    Case ClassFENREVELProperties.DBFieldTypes.Long : localCmdString = localCmdString & CleanDBFieldName & " = " & CLng(ValueToWrite).ToString
                                    Case ClassFENREVELProperties.DBFieldTypes.Single : localCmdString = localCmdString & CleanDBFieldName & " = " & CSng(ValueToWrite).ToString(System.Globalization.CultureInfo.InvariantCulture)


                                End Select

                                ' The statement runs when the next row targets another table,
                                ' WHERE or ORDER BY, or the same field again, or when this row is
                                ' the last. Two consecutive writes to field Speed on the same row
                                ' thus become two UPDATEs in queue order.
                                If x < TransferValues.Length - 1 Then

                                    Dim rowPlus1() As Object = TransferValues(x + 1)

                                    Dim NextDBTableName As String = rowPlus1(2)
                                    Dim NextDBFieldName As String = rowPlus1(3)
                                    Dim NextDBFieldType As ClassFENREVELProperties.DBFieldTypes = rowPlus1(4)
                                    Dim NextWhereString As String = rowPlus1(5)
                                    Dim NextOrderByString As String = rowPlus1(6)

                                    If DBTableName <> NextDBTableName OrElse WhereString <> NextWhereString OrElse OrderByString <> NextOrderByString OrElse DBFieldName = NextDBFieldName Then

                                        writeNow = True

                                    End If

                                Else
                                    writeNow = True
                                End If

                                If writeNow Then

                                    ' A WHERE that already starts with WHERE and a space is
                                    ' appended as is; otherwise the keyword is added in front.
                                    If WhereString <> "" Then
                                        If WhereString.ToUpper.StartsWith("WHERE ") Then
                                            localCmdString = localCmdString & " " & WhereString
                                        Else
                                            localCmdString = localCmdString & " WHERE " & WhereString
                                        End If
                                    End If

                                    ' The connection's current table is set to the cleaned table
                                    ' name before each statement runs.
                                    localNoSQLDatabaseConnection.DBTableComplete = FENREVELDataLog.CleanDBFieldName(DBTableName, True, localDBProvider, True, False, CleanDBFieldTypes.Complete)

                                    ' A False return from ExecuteStmt completes every row of this
                                    ' statement as failed, and a True return completes them all as
                                    ' written.
                                    If Not localNoSQLDatabaseConnection.ExecuteStmt(localCmdString) Then
                                        If LogTransactions Then LogTransactionsString.AppendLine("Write to Database Failed: " & localCmdString)
                                        CompleteWrites(rowsOfCmd, False)
                                    Else
                                        If LogTransactions Then LogTransactionsString.AppendLine("Write to Database Successful: " & localCmdString)
                                        CompleteWrites(rowsOfCmd, True)
                                    End If
                                    localCmdString = ""
                                End If

                            End If

                        Next

                    Else

                        ' Denied writes still complete every caller. A waiting UA callback gets
                        ' the fixed status code, and the write-tag status is 21 when writes are
                        ' disabled or 22 when only the license is missing. The quality delegate
                        ' gets False.
                        For Each writeInfo As Object() In TransferValues

                            If CBool(writeInfo(11)) Then
                                Try
                                    Dim returnClass As ClassOPCUAWriteData = writeInfo(12)
                                    If returnClass.okToUse Then
                                        ' --- IMPORTANT You must call the callback method to continue processing the request
                                        DirectCast(DirectCast(returnClass.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(returnClass.operationHandle, DirectCast(returnClass.transaction, TransactionHandle).CallbackData, CType(&H81100000UI, StatusCode), False)
                                    End If
                                Catch
                                End Try
                            End If

                            Dim UpdateWriteTagsStatus As Boolean = CBool(writeInfo(14))

                            If UpdateWriteTagsStatus Then
                                Dim TagIndex As Integer = CInt(writeInfo(15))
                                Dim InstructionText As String = CStr(writeInfo(16))

                                If m_AllowWrites = False Then
                                    SetWriteTagsResult(UpdateWriteTagsStatus, InstructionText, TagIndex, 21)
                                Else
                                    SetWriteTagsResult(UpdateWriteTagsStatus, InstructionText, TagIndex, 22)
                                End If

                            End If

                            Try
                                DirectCast(writeInfo(13), DelegateQualityUpdate).Invoke(False)
                            Catch
                            End Try

                        Next

                        ' Each denial reason is logged once. Its clearing entry is at the top of
                        ' this block and is logged the next time a write arrives while that reason
                        ' no longer holds.
                        If m_AllowWrites = False AndAlso m_SystemErrorWritesDenied = False Then
                            m_SystemErrorWritesDenied = True
                            If LogTransactions Then LogTransactionsString.AppendLine("*** Allow Writes is disabled in the driver interface.")
                            FENREVELLogs.LogSystemErrorWithStack(0, True, "Database", m_Name, "Allow Writes", 1, "Allow Writes is disabled in the driver interface, writes were denied", False, False, "", New StackFrame(0, True))
                        End If

                        If FENREVELLicense.DataLog_License = False And FENREVELLicense.LicenseScanned AndAlso m_SystemErrorDataLogLicensed = False Then
                            m_SystemErrorDataLogLicensed = True
                            If LogTransactions Then LogTransactionsString.AppendLine("*** Data Logging Not Licensed")
                            FENREVELLogs.LogSystemErrorWithStack(0, True, "Database", m_Name, "License - Data Log", 1, "Data Logging Not Licensed, Writing Database values requires Data Logging feature.", False, False, "", New StackFrame(0, True))
                        End If

                    End If

                End If

                ' Polling happens only while connected. Otherwise the bad-quality post is
                ' requested for the next pass.
                If m_Connected Then

                    SyncLock PollingList

                        SyncLock PollingList
                            For Each kvp As Generic.KeyValuePair(Of String, Object) In PollingList

                                ' Each rate keeps a due-time base. For rate 1 with base
                                ' 10:00:00.000, a pass at 10:00:01.020 polls and moves the base to
                                ' 10:00:01.000. At 10:00:03.500 instead, the base moves to
                                ' 10:00:01.000, is still over 1 s behind, and is realigned through
                                ' GetBaseDate, so there is one poll rather than three.
                                Dim pollingRate As Double = CDbl(kvp.Key)

                                If LastPolledTimes.ContainsKey(CStr(pollingRate)) Then

                                    Dim LastPolledTime As DateTime = LastPolledTimes(pollingRate.ToString)

                                    Dim AddPollingToLastPolletTime As Boolean = False

                                    ' A base more than ten years old (a new or reset rate) or in
                                    ' the future (the clock moved back) is realigned through
                                    ' GetBaseDate with the rate in milliseconds, and that pass
                                    ' polls.
                                    If LastPolledTime < CurrentTimeLocal.AddYears(-10) OrElse LastPolledTime > CurrentTimeLocal Then
                                        AddPollingToLastPolletTime = True
                                        LastPolledTime = GetBaseDate(CurrentTimeLocal, pollingRate * 1000)
                                    ElseIf CurrentTimeLocal.Subtract(LastPolledTime).TotalMilliseconds >= pollingRate * 1000 Then
                                        AddPollingToLastPolletTime = True
                                        LastPolledTime = LastPolledTime.AddSeconds(pollingRate)
                                        'Test for edge cases
                                        If CurrentTimeLocal.Subtract(LastPolledTime).TotalMilliseconds > pollingRate * 1000 Then LastPolledTime = GetBaseDate(CurrentTimeLocal, pollingRate * 1000)
                                    End If

                                    LastPolledTimes(pollingRate.ToString) = LastPolledTime

                                    If AddPollingToLastPolletTime Then

                                        Dim AddressesForDevice As Generic.Dictionary(Of String, Object) = kvp.Value

                                        'Do all polls if licensed or if scanning for a license
                                        If FENREVELLicense.Recipe_License Or Not FENREVELLicense.LicenseScanned Then

                                            If m_SystemErrorRecipeLicensed Then
                                                m_SystemErrorRecipeLicensed = False
                                                FENREVELLogs.LogSystemError(0, False, "Database", m_Name, "License - Recipe", 1, "Recipe Licensed", False, False, "")
                                            End If

                                            ' Each record of the rate is read with one query. The
                                            ' same CurrentTimeLocal stamps every value read in
                                            ' this pass.
                                            For Each recordToRead As ClassDatabaseRecord In AddressesForDevice.Values
                                                ReadValues(recordToRead, CurrentTimeLocal)
                                            Next

                                        Else
                                            ' Without the Recipe license, due reads are skipped,
                                            ' the error is logged once and tags are posted bad on
                                            ' a later pass.
                                            If m_SystemErrorRecipeLicensed = False Then
                                                m_SystemErrorRecipeLicensed = True
                                                FENREVELLogs.LogSystemErrorWithStack(0, True, "Database", m_Name, "License - Recipe", 1, "Recipe Not Licensed, Reading Database values requires Recipe feature.", False, False, "", New StackFrame(0, True))
                                                'Post bad to tags when this happens
                                                m_PostAllTagsAsBad = True
                                            End If
                                        End If

                                    End If

                                End If
                            Next
                        End SyncLock

                    End SyncLock

                Else

                    m_PostAllTagsAsBad = True

                End If

                ' The flag is cleared before the list is copied under its lock. Items added after
                ' the copy raise the flag again and are served on a later pass.
                If m_DeviceReadItemsAvailable Then

                    ' One-shot reads use a fresh timestamp taken after the writes and polls of
                    ' this pass.
                    Dim UseLocalTimeUTC As DateTime
                    If TimeStampIsUTC Then
                        UseLocalTimeUTC = DateTime.UtcNow
                    Else
                        UseLocalTimeUTC = DateTime.Now
                    End If

                    m_DeviceReadItemsAvailable = False

                    Dim DeviceListHandleSize As Integer = 0
                    Dim Items(-1) As ClassDriverInterfaceTagAndDelegate

                    SyncLock m_DeviceReadItems
                        DeviceListHandleSize = m_DeviceReadItems.Count
                        If DeviceListHandleSize > 0 Then
                            ReDim Items(DeviceListHandleSize - 1)
                            m_DeviceReadItems.CopyTo(Items, 0)
                            m_DeviceReadItems.Clear()
                        End If
                    End SyncLock

                    If DeviceListHandleSize > 0 Then

                        Dim LocalDataTypes As New Generic.List(Of Object)

                        Dim ValueHandle As ClassDriverInterfaceTagAndDelegate

                        Dim currentTable As String = ""
                        Dim CommandString As String = ""
                        Dim WhereString As String = ""


                        Dim readColumns As New Generic.List(Of TableColumn)

                        Dim tagNames As New Generic.List(Of Object)
                        Dim delegatesForUpdate As New Generic.List(Of Object)

                        Dim EndOfRows As Boolean = False

                        'Get the database provider
                        Dim localDBProvider As DBProviderTypes

                        Select Case m_DBProvider
                            Case ClassFENREVELProperties.DriverDBProviderTypes.Cassandra : localDBProvider = DBProviderTypes.Cassandra
                            Case ClassFENREVELProperties.DriverDBProviderTypes.MariaDB : localDBProvider = DBProviderTypes.MariaDB
                            Case ClassFENREVELProperties.DriverDBProviderTypes.mySQL : localDBProvider = DBProviderTypes.mySQL
                            Case ClassFENREVELProperties.DriverDBProviderTypes.Oracle : localDBProvider = DBProviderTypes.Oracle
                            Case ClassFENREVELProperties.DriverDBProviderTypes.PostgreSQL : localDBProvider = DBProviderTypes.PostgreSQL
                            Case ClassFENREVELProperties.DriverDBProviderTypes.SQL_x_Server : localDBProvider = DBProviderTypes.SQLServer
                            Case ClassFENREVELProperties.DriverDBProviderTypes.SQLite : localDBProvider = DBProviderTypes.SQLite
                            Case ClassFENREVELProperties.DriverDBProviderTypes.MongoDB : localDBProvider = DBProviderTypes.MongoDB
                            Case ClassFENREVELProperties.DriverDBProviderTypes.InfluxDB : localDBProvider = DBProviderTypes.InfluxDB
                            Case ClassFENREVELProperties.DriverDBProviderTypes.Firebase : localDBProvider = DBProviderTypes.Firebase
                            Case ClassFENREVELProperties.DriverDBProviderTypes.SQL_x_Server_x_MDSE : localDBProvider = DBProviderTypes.SQLServerDesktop_MDSE
                            Case ClassFENREVELProperties.DriverDBProviderTypes.MS_x_Access : localDBProvider = DBProviderTypes.MSAccess
                            Case ClassFENREVELProperties.DriverDBProviderTypes.ODBC : localDBProvider = DBProviderTypes.ODBC
                            Case ClassFENREVELProperties.DriverDBProviderTypes.Redshift : localDBProvider = DBProviderTypes.Redshift
                        End Select

                        ' Items are merged in list order: consecutive items on the same table,
                        ' WHERE and ORDER BY share one SELECT and are answered from its first row.
                        ' Here DriverInterfaceData is 1 table, 2 field, 3 field type, 4 WHERE, 5
                        ' ORDER BY.
                        For x As Integer = 0 To Items.Length - 1

                            ValueHandle = Items(x)

                            Dim FieldDBTable As String = ValueHandle.DriverInterfaceData(1)
                            Dim FieldDBFieldName As String = ValueHandle.DriverInterfaceData(2)
                            Dim FieldDBFieldType As ClassFENREVELProperties.DBFieldTypes = ValueHandle.DriverInterfaceData(3)
                            Dim FieldDBFieldWhere As String = ValueHandle.DriverInterfaceData(4)
                            Dim FieldDBFieldOrderBy As String = ValueHandle.DriverInterfaceData(5)

                            ' The statement head and the WHERE/ORDER BY tail are built from the
                            ' first item of each batch; later items only add columns.
                            If readColumns.Count = 0 Then

                                CommandString = "SELECT "

                                ' SQL Server, its MDSE variant and MS Access limit the result with
                                ' TOP 1. LIMIT 1 is appended later for other dialects, and Oracle
                                ' uses ROWNUM.
                                Select Case m_DBProvider
                                    Case ClassFENREVELProperties.DriverDBProviderTypes.SQL_x_Server, ClassFENREVELProperties.DriverDBProviderTypes.SQL_x_Server_x_MDSE, ClassFENREVELProperties.DriverDBProviderTypes.MS_x_Access
                                        CommandString = CommandString & "TOP 1 "
                                End Select

                                WhereString = ""

                                If FieldDBFieldWhere <> "" Then
                                    If FieldDBFieldWhere.ToUpper.StartsWith("WHERE ") Then
                                        WhereString = " " & FieldDBFieldWhere
                                    Else
                                        WhereString = " WHERE " & FieldDBFieldWhere
                                    End If
                                    ' For Oracle, a WHERE of ID=3 gives ' WHERE ID=3', which is
                                    ' trimmed to 'WHERE ID=3'. Substring(5) then gives ' ID=3',
                                    ' and the result is ' WHERE ( ID=3) AND ROWNUM = 1'. A clause
                                    ' with ROWNUM between spaces is left alone, and with no WHERE
                                    ' no ROWNUM condition is added.
                                    If m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.Oracle Then
                                        If Not FieldDBFieldWhere.ToUpper.Contains(" ROWNUM ") Then WhereString = " WHERE (" & WhereString.Trim.Substring(5) & ") AND ROWNUM = 1"
                                    End If
                                End If

                                If FieldDBFieldOrderBy <> "" Then
                                    If FieldDBFieldOrderBy.ToUpper.StartsWith("ORDER BY ") Then
                                        WhereString = WhereString & " " & FieldDBFieldOrderBy
                                    Else
                                        WhereString = WhereString & " ORDER BY " & FieldDBFieldOrderBy
                                    End If
                                End If

                            End If

                            ' currentTable holds the previous item's field name, so a column is
                            ' added only when the field differs from the one just before.
                            ' Consecutive items on the same field share a column, but each still
                            ' gets its own entry in tagNames and delegatesForUpdate.
                            If currentTable <> FieldDBFieldName Then

                                If readColumns.Count > 0 Then CommandString = CommandString & ", "
                                Dim CleanDBFieldName As String = FENREVELDataLog.CleanDBFieldName(FieldDBFieldName, True, localDBProvider, False, False, CleanDBFieldTypes.Complete)
                                ' Redshift registers the column under the raw field name and other
                                ' providers under the cleaned name, while the SELECT list always
                                ' uses the cleaned name.
                                If m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.Redshift Then
                                    readColumns.Add(StaticTableColumn.AddColumn(FieldDBFieldName, FieldDBFieldName, ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                                Else
                                    readColumns.Add(StaticTableColumn.AddColumn(CleanDBFieldName, FieldDBFieldName, ClassFENREVELProperties.DataTypeDBTypes.StringData, Nothing))
                                End If
                                CommandString = CommandString & CleanDBFieldName
                            End If


                            Dim handle As DelegateDriverInterfaceUpdateValues = ValueHandle.DelegateForValueUpdate
                            delegatesForUpdate.Add(handle)
                            tagNames.Add(FieldDBFieldName)

                            If x < Items.Length - 1 Then

                                'Check to see if the next tag is going to different field, if so write the record
                                'so the OPC Server doesn't have to read the record a second time.

                                Dim FieldDBTable2 As String = Items(x + 1).DriverInterfaceData(1)
                                Dim FieldDBFieldName2 As String = Items(x + 1).DriverInterfaceData(2)
                                Dim FieldDBFieldWhere2 As String = Items(x + 1).DriverInterfaceData(4)
                                Dim FieldDBFieldOrderBy2 As String = Items(x + 1).DriverInterfaceData(5)

                                ' A change of table, WHERE or ORDER BY in the next item ends the
                                ' batch; a change of field alone does not.
                                If FieldDBTable <> FieldDBTable2 OrElse FieldDBFieldWhere <> FieldDBFieldWhere2 OrElse FieldDBFieldOrderBy <> FieldDBFieldOrderBy2 Then
                                    EndOfRows = True
                                End If

                            Else
                                'This marks the last item.
                                EndOfRows = True

                            End If

                            If EndOfRows Then

                                Dim leaveLoopWithError As Boolean = False

                                Dim rows As List(Of Generic.Dictionary(Of String, Object)) = Nothing

                                Try

                                    ' NoSQL providers read through a temporary ClassDatabaseRecord
                                    ' holding each tag name as a read field. SQL providers use the
                                    ' statement built above.
                                    If IsNoSQLProvider() Then
                                        Dim readRecord As New ClassDatabaseRecord(FieldDBTable, FieldDBFieldWhere, FieldDBFieldOrderBy)
                                        For Each colName As Object In tagNames
                                            readRecord.AddReadField(CStr(colName), m_DBProvider)
                                        Next
                                        rows = ReadNoSQLRows(readRecord)
                                    Else
                                        localNoSQLDatabaseConnection.DBTableComplete = FENREVELDataLog.CleanDBFieldName(FieldDBTable, True, localDBProvider, True, False, CleanDBFieldTypes.Complete)
                                        CommandString = CommandString & " FROM " & localNoSQLDatabaseConnection.DBTableComplete
                                        CommandString = CommandString & WhereString
                                        Select Case m_DBProvider
                                            Case ClassFENREVELProperties.DriverDBProviderTypes.Cassandra, ClassFENREVELProperties.DriverDBProviderTypes.PostgreSQL, ClassFENREVELProperties.DriverDBProviderTypes.mySQL, ClassFENREVELProperties.DriverDBProviderTypes.MariaDB, ClassFENREVELProperties.DriverDBProviderTypes.SQLite, ClassFENREVELProperties.DriverDBProviderTypes.Redshift
                                                ' LIMIT 1 is added unless the WHERE/ORDER BY tail
                                                ' already contains LIMIT between spaces.
                                                If Not WhereString.ToUpper.Contains(" LIMIT ") Then
                                                    CommandString = CommandString & " LIMIT 1"
                                                End If
                                        End Select
                                        rows = localNoSQLDatabaseConnection.ExecuteReader(CommandString, readColumns)
                                    End If

                                    ' No result or an empty result posts bad quality to every tag
                                    ' of the batch; otherwise each tag takes its field from the
                                    ' first row.
                                    If rows Is Nothing Then
                                        leaveLoopWithError = True
                                    Else

                                        If rows.Count < 1 Then
                                            leaveLoopWithError = True
                                        Else

                                            ' A returned row re-arms the one-time bad post, even
                                            ' when some of its fields are null.
                                            m_EnableToPostBad = True

                                            For y = 0 To tagNames.Count - 1

                                                Dim tempTagName As String = tagNames(y)

                                                Dim tmpArgs As Object = Nothing
                                                rows(0).TryGetValue(tempTagName, tmpArgs)

                                                Dim tmpRetVal As Boolean
                                                ' Each delegate receives a seven-element array:
                                                ' driver name, table, field, value, field type,
                                                ' WHERE, ORDER BY. Quality is True only when the
                                                ' value is neither Nothing nor DBNull.
                                                Dim invokeArray(6) As Object

                                                invokeArray(0) = m_Name
                                                invokeArray(1) = FieldDBTable
                                                invokeArray(2) = tempTagName
                                                invokeArray(3) = tmpArgs

                                                If tmpArgs IsNot Nothing AndAlso tmpArgs IsNot System.DBNull.Value Then
                                                    tmpRetVal = True
                                                Else
                                                    tmpRetVal = False
                                                End If

                                                invokeArray(4) = FieldDBFieldType
                                                invokeArray(5) = FieldDBFieldWhere
                                                invokeArray(6) = FieldDBFieldOrderBy

                                                Dim handle2 As DelegateDriverInterfaceUpdateValues = delegatesForUpdate(y)

                                                handle2.Invoke(invokeArray, UseLocalTimeUTC, tmpRetVal, False)

                                            Next

                                        End If
                                    End If

                                    If leaveLoopWithError Then

                                        Try

                                            For y = 0 To tagNames.Count - 1

                                                Dim tempTagName As String = tagNames(y)

                                                Dim tmpArgs As Object = Nothing
                                                Dim tmpRetVal As Boolean
                                                Dim invokeArray(6) As Object

                                                invokeArray(0) = m_Name
                                                invokeArray(1) = FieldDBTable
                                                invokeArray(2) = tempTagName
                                                invokeArray(3) = tmpArgs

                                                tmpRetVal = False

                                                invokeArray(4) = FieldDBFieldType
                                                invokeArray(5) = FieldDBFieldWhere
                                                invokeArray(6) = FieldDBFieldOrderBy

                                                Dim handle2 As DelegateDriverInterfaceUpdateValues = delegatesForUpdate(y)

                                                handle2.Invoke(invokeArray, UseLocalTimeUTC, tmpRetVal, False)

                                            Next

                                        Catch ex As Exception

                                        End Try

                                    End If

                                Catch ex As Exception

                                    ' An exception from the read or from a delegate posts bad to
                                    ' every tag of the batch. Each call is guarded, so one failing
                                    ' delegate does not stop the others.
                                    For y As Integer = 0 To delegatesForUpdate.Count - 1
                                        Try
                                            Dim invokeArray() As Object = {m_Name, FieldDBTable, tagNames(y), Nothing, FieldDBFieldType, FieldDBFieldWhere, FieldDBFieldOrderBy}
                                            DirectCast(delegatesForUpdate(y), DelegateDriverInterfaceUpdateValues).Invoke(invokeArray, UseLocalTimeUTC, False, False)
                                        Catch
                                        End Try
                                    Next

                                End Try

                                ' Batch state is reset so the next item starts a new SELECT;
                                ' currentTable is then set to this item's field just below.
                                delegatesForUpdate.Clear()
                                tagNames.Clear()
                                readColumns.Clear()
                                currentTable = ""

                            End If

                            currentTable = FieldDBFieldName

                        Next

                    End If

                End If

                ' Reached only when the pass ran without an uncaught exception.
                If m_SystemErrorDatabaseComm01 Then
                    m_SystemErrorDatabaseComm01 = False
                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "TimerRoutine: OK", False, False, "")
                End If

            Catch ex As Exception
                If m_SystemErrorDatabaseComm01 = False Then
                    m_SystemErrorDatabaseComm01 = True
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 001", 1, "TimerRoutine: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                End If
                If FENREVELLogs.m_LogTransactionsDatabase Then FENREVELLogs.LogCustomString("Driver-" & m_Name, "*** Driver Interface: " & m_Name & " TimerRoutine: Exception: " & ex.Message)
            End Try

            If LogTransactions Then
                If LogTransactionsString.Length > 0 Then FENREVELLogs.LogCustomString("Driver-" & m_Name, LogTransactionsString.ToString)
            End If

            ' Released after logging so the next tick can start a full pass.
            m_InTimerRoutine = False
        End If

    End Sub

    ''' <summary>
    ''' Completes queued writes with the outcome of their statement: the OPC UA callback gets Good
    ''' or Bad, the write-tag status 0 or 20 and the quality delegate written, so no caller is left
    ''' waiting.
    ''' </summary>
    Private Sub CompleteWrites(ByVal rows As IEnumerable(Of Object()), ByVal written As Boolean)
        For Each row() As Object In rows
            ' Each completion step is guarded on its own, so a failing callback or delegate does
            ' not stop the remaining rows from being completed.
            If CBool(row(11)) Then
                Try
                    Dim returnClass As ClassOPCUAWriteData = row(12)
                    If returnClass.okToUse Then
                        ' --- IMPORTANT You must call the callback method to continue processing the request
                        DirectCast(DirectCast(returnClass.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(returnClass.operationHandle, DirectCast(returnClass.transaction, TransactionHandle).CallbackData, CType(If(written, StatusCodes.Good, StatusCodes.Bad), StatusCode), False)
                    End If
                Catch
                End Try
            End If
            If CBool(row(14)) Then SetWriteTagsResult(True, CStr(row(16)), CInt(row(15)), If(written, 0, 20))
            Try
                DirectCast(row(13), DelegateQualityUpdate).Invoke(written)
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Polls one record. A SQL record builds its SELECT from ReadCmdString, the cleaned table and
    ''' EndOfString, while NoSQL records go through ReadNoSQLRows. Only the first returned row is
    ''' used. No result, no row or any exception posts bad quality, stamped with CurrentTime, to
    ''' every field of the record.
    ''' </summary>
    Private Sub ReadValues(ByVal recordToRead As ClassDatabaseRecord, ByVal CurrentTime As DateTime)

        Dim DatabaseProblem As Boolean = False

        Try

            Dim rows As List(Of Generic.Dictionary(Of String, Object)) = Nothing

            Dim localDBProvider As DBProviderTypes

            Dim ColumnNames As New Generic.List(Of Object)

            Select Case m_DBProvider
                Case ClassFENREVELProperties.DriverDBProviderTypes.Cassandra : localDBProvider = DBProviderTypes.Cassandra
                Case ClassFENREVELProperties.DriverDBProviderTypes.MariaDB : localDBProvider = DBProviderTypes.MariaDB
                Case ClassFENREVELProperties.DriverDBProviderTypes.mySQL : localDBProvider = DBProviderTypes.mySQL
                Case ClassFENREVELProperties.DriverDBProviderTypes.Oracle : localDBProvider = DBProviderTypes.Oracle
                Case ClassFENREVELProperties.DriverDBProviderTypes.PostgreSQL : localDBProvider = DBProviderTypes.PostgreSQL
                Case ClassFENREVELProperties.DriverDBProviderTypes.SQL_x_Server : localDBProvider = DBProviderTypes.SQLServer
                Case ClassFENREVELProperties.DriverDBProviderTypes.SQLite : localDBProvider = DBProviderTypes.SQLite
                Case ClassFENREVELProperties.DriverDBProviderTypes.MongoDB : localDBProvider = DBProviderTypes.MongoDB
                Case ClassFENREVELProperties.DriverDBProviderTypes.InfluxDB : localDBProvider = DBProviderTypes.InfluxDB
                Case ClassFENREVELProperties.DriverDBProviderTypes.Firebase : localDBProvider = DBProviderTypes.Firebase
                Case ClassFENREVELProperties.DriverDBProviderTypes.SQL_x_Server_x_MDSE : localDBProvider = DBProviderTypes.SQLServerDesktop_MDSE
                Case ClassFENREVELProperties.DriverDBProviderTypes.MS_x_Access : localDBProvider = DBProviderTypes.MSAccess
                Case ClassFENREVELProperties.DriverDBProviderTypes.ODBC : localDBProvider = DBProviderTypes.ODBC
                Case ClassFENREVELProperties.DriverDBProviderTypes.Redshift : localDBProvider = DBProviderTypes.Redshift
            End Select

            Dim cmdString As String

            If IsNoSQLProvider() Then
                rows = ReadNoSQLRows(recordToRead)
            Else
                localNoSQLDatabaseConnection.DBTableComplete = FENREVELDataLog.CleanDBFieldName(recordToRead.TableName, True, localDBProvider, True, False, CleanDBFieldTypes.Complete)
                ' The table name is cleaned for the current provider on every read.
                cmdString = recordToRead.ReadCmdString(m_DBProvider) & " FROM " & localNoSQLDatabaseConnection.DBTableComplete
                cmdString = cmdString & recordToRead.EndOfString(m_DBProvider)
                rows = localNoSQLDatabaseConnection.ExecuteReader(cmdString, recordToRead.columns)
            End If

            If rows Is Nothing Then

                DatabaseProblem = True

            Else
                If rows.Count < 1 Then

                    DatabaseProblem = True

                Else
                    'Assign values to the tags

                    For Each FieldName As String In recordToRead.FieldsList

                        ' Each field is looked up by name in the first row. A missing key or
                        ' DBNull gives that field bad quality while the other fields still update.
                        Dim DriverInterfaceDBFields As ClassDriverInterfaceDatabaseUpdate = recordToRead.ListOfDBTagUpdates(FieldName)

                        Dim newValue As Object = Nothing
                        rows(0).TryGetValue(FieldName, newValue)

                        If newValue IsNot Nothing AndAlso newValue IsNot System.DBNull.Value Then
                            ' A real value re-arms the one-time bad post in TimerRoutine.
                            m_EnableToPostBad = True
                            DriverInterfaceDBFields.UpdateValue(newValue, CurrentTime, True)
                        Else
                            DriverInterfaceDBFields.UpdateValue(Nothing, CurrentTime, False)
                        End If

                    Next

                End If
            End If

        Catch ex As Exception
            ' Any exception, including one from a tag's UpdateValue, marks the whole record bad.
            ' Fields already updated in this call are then overwritten with bad quality.
            DatabaseProblem = True

        End Try

        ' The bad post is itself guarded, so a failing field update cannot escape into
        ' TimerRoutine.
        If DatabaseProblem Then
            Try
                For Each FieldName As ClassDriverInterfaceDatabaseUpdate In recordToRead.ListOfDBTagUpdates.Values
                    FieldName.UpdateValue(Nothing, CurrentTime, False)
                Next
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' These three providers are routed to ReadNoSQLRows instead of the SQL statement path; every
    ''' other provider is read as SQL.
    ''' </summary>
    Private Function IsNoSQLProvider() As Boolean
        Return m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.MongoDB _
            OrElse m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.InfluxDB _
            OrElse m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.Firebase
    End Function

    ''' <summary>
    ''' Returns the rows for one NoSQL record, and callers use only the first row. InfluxDB v2
    ''' yields an empty list when ReadLatestRow returns Nothing, and an unhandled provider returns
    ''' Nothing. Callers treat both as no data.
    ''' </summary>
    Private Function ReadNoSQLRows(ByVal recordToRead As ClassDatabaseRecord) As List(Of Generic.Dictionary(Of String, Object))
        Select Case m_DBProvider
            Case ClassFENREVELProperties.DriverDBProviderTypes.MongoDB
                Return ReadMongoDBRows(recordToRead)
            Case ClassFENREVELProperties.DriverDBProviderTypes.InfluxDB
                'v1 connections use InfluxQL, v2 connections read the latest row
                If m_InfluxDBVersion = ClassFENREVELProperties.VersionTypes.V2 Then
                    ' The cast relies on Connect having built the InfluxDBv2 connection, which
                    ' m_InfluxDBVersion V2 selects.
                    Dim latest As Dictionary(Of String, Object) = DirectCast(localNoSQLDatabaseConnection, ClassInfluxDB_V2DatabaseConnection_45).ReadLatestRow(recordToRead.TableName)
                    Dim singleRow As New List(Of Dictionary(Of String, Object))
                    If latest IsNot Nothing Then singleRow.Add(latest)
                    Return singleRow
                End If
                ' InfluxDB v1 runs the record's SELECT and tail against the measurement name
                ' produced by InfluxQLIdentifier.
                Dim measurement As String = ClassDatabaseRecord.InfluxQLIdentifier(recordToRead.TableName)
                localNoSQLDatabaseConnection.DBTableComplete = measurement
                Return localNoSQLDatabaseConnection.ExecuteReader(recordToRead.ReadCmdString(m_DBProvider) & " FROM " & measurement & recordToRead.EndOfString(m_DBProvider), recordToRead.columns)
            Case ClassFENREVELProperties.DriverDBProviderTypes.Firebase
                localNoSQLDatabaseConnection.DBTableComplete = recordToRead.TableName
                ' Firebase reads the whole path and keeps only the last row, so two or more rows
                ' are cut down to the final one. Nothing, zero rows or one row pass through
                ' unchanged.
                Dim firebaseRows As List(Of Generic.Dictionary(Of String, Object)) = localNoSQLDatabaseConnection.ExecuteReader("SELECT * FROM " & recordToRead.TableName, recordToRead.columns)
                If firebaseRows Is Nothing OrElse firebaseRows.Count < 2 Then Return firebaseRows
                Return New List(Of Dictionary(Of String, Object)) From {firebaseRows(firebaseRows.Count - 1)}
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Reads at most one document, with WHERE parsed into a filter and ORDER BY into a sort. Each
    ''' of the record's fields is then mapped into a row dictionary.
    ''' </summary>
    Private Function ReadMongoDBRows(ByVal recordToRead As ClassDatabaseRecord) As List(Of Generic.Dictionary(Of String, Object))

        ' The cast relies on Connect having built the MongoDB connection for this provider.
        Dim mongoConnection As ClassMongoDatabaseConnection_45 = DirectCast(localNoSQLDatabaseConnection, ClassMongoDatabaseConnection_45)
        ' Surrounding spaces and double quotes are removed, so a table name written as "Tags" in
        ' double quotes reads the collection Tags.
        Dim collectionName As String = recordToRead.TableName.Trim().Trim(""""c)
        Dim collection As MongoDB.Driver.IMongoCollection(Of MongoDB.Bson.BsonDocument) =
            mongoConnection.mongoClientConnection.GetCollection(Of MongoDB.Bson.BsonDocument)(collectionName)

        ' Without a WHERE, the empty filter matches every document, and the sort decides which one
        ' is returned.
        Dim filterDef As MongoDB.Driver.FilterDefinition(Of MongoDB.Bson.BsonDocument) = MongoDB.Driver.FilterDefinition(Of MongoDB.Bson.BsonDocument).Empty
        If recordToRead.WhereClause <> "" Then
            Dim mongoFilter As Object = mongoConnection.ParseForMongoDBQueryClause(recordToRead.WhereClause)
            ' An unparsable WHERE returns Nothing, which the caller turns into bad quality rather
            ' than reading an unfiltered document.
            If mongoFilter Is Nothing Then Return Nothing
            filterDef = DirectCast(mongoFilter, MongoDB.Driver.FilterDefinition(Of MongoDB.Bson.BsonDocument))
        End If

        Dim findFluent As MongoDB.Driver.IFindFluent(Of MongoDB.Bson.BsonDocument, MongoDB.Bson.BsonDocument) = collection.Find(filterDef)

        Dim sortDoc As MongoDB.Bson.BsonDocument = MongoDBSortDocument(recordToRead.OrderByClause)
        If sortDoc IsNot Nothing Then findFluent = findFluent.Sort(New MongoDB.Driver.BsonDocumentSortDefinition(Of MongoDB.Bson.BsonDocument)(sortDoc))

        Dim results As New List(Of Generic.Dictionary(Of String, Object))
        ' Limit(1) matches the single-row reads of the SQL providers. A field missing from the
        ' document or holding BSON null becomes Nothing, giving that tag bad quality. Other values
        ' are converted by BsonTypeMapper.
        For Each doc As MongoDB.Bson.BsonDocument In findFluent.Limit(1).ToList
            Dim row As New Generic.Dictionary(Of String, Object)
            For Each fieldName As String In recordToRead.FieldsList
                Dim val As MongoDB.Bson.BsonValue = Nothing
                If doc.TryGetValue(fieldName, val) AndAlso Not val.IsBsonNull Then
                    row(fieldName) = MongoDB.Bson.BsonTypeMapper.MapToDotNetValue(val)
                Else
                    row(fieldName) = Nothing
                End If
            Next
            results.Add(row)
        Next

        Return results

    End Function

    ''' <summary>
    ''' Turns a SQL-style ORDER BY into a MongoDB sort document, so ORDER BY [ts] DESC, id becomes {
    ''' ts: -1, id: 1 }. The leading keyword is removed, and each comma-separated piece takes its
    ''' first word as the field with brackets and double quotes trimmed. A final word of DESC gives
    ''' -1, and an empty clause returns Nothing so no sort is applied.
    ''' </summary>
    Private Shared Function MongoDBSortDocument(ByVal OrderByClause As String) As MongoDB.Bson.BsonDocument
        Dim clause As String = OrderByClause.Trim()
        If clause.ToUpper.StartsWith("ORDER BY") Then clause = clause.Substring(8)
        Dim sortDoc As New MongoDB.Bson.BsonDocument
        For Each piece As String In clause.Split(","c)
            Dim tokens() As String = piece.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If tokens.Length = 0 Then Continue For
            Dim direction As Integer = 1
            If tokens.Length > 1 AndAlso tokens(tokens.Length - 1).ToUpper = "DESC" Then direction = -1
            sortDoc(tokens(0).Trim(""""c, "["c, "]"c)) = direction
        Next
        If sortDoc.ElementCount = 0 Then Return Nothing
        Return sortDoc
    End Function

    ''' <summary>
    ''' Creates or reuses the provider connection and opens it with the current settings.
    ''' m_Connected is True only when the connection reports Open afterwards. Any failure leaves it
    ''' False, so TimerRoutine retries after m_DBReconnectTime seconds.
    ''' </summary>
    Private Sub Connect()

        Dim LogTransactions As Boolean = False
        Dim LogTransactionsString As Text.StringBuilder

        If FENREVELLogs.m_LogTransactionsDatabase Then
            LogTransactions = True
            LogTransactionsString = New Text.StringBuilder
            LogTransactionsString.AppendLine("Connect: " & DateTime.Now.ToString("HH:mm:ss.fff"))
        End If

        Try

            ' The stored setting itself is rewritten. Because UpdateDriverInterfaceInfo compares
            ' against this stored value, receiving (local) again later counts as a change.
            If m_DBServerName = "(local)" Then m_DBServerName = "localhost"

            'We must determine if a new provider has been selected
            Dim newDBProvider As String = m_DBProvider.ToString

            ' InfluxDB v2 gets its own provider name, so switching between v1 and v2 builds a new
            ' connection.
            If m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.InfluxDB AndAlso m_InfluxDBVersion = ClassFENREVELProperties.VersionTypes.V2 Then
                newDBProvider = ClassEnumerations_45.DBProviderTypes_45.InfluxDBv2.ToString
            End If

            Dim setProviderForDataLogConnection As Boolean = True

            ' The existing connection is reused when its provider name matches. Otherwise the old
            ' one goes to CloseReplacedProvider and a new one is built.
            If (localNoSQLDatabaseConnection IsNot Nothing) AndAlso (m_LastSetProvider = newDBProvider) Then
                setProviderForDataLogConnection = False
            End If

            'The last set provider is necessary. The operators "IsNot" and "Is" don't work to determine if the connection has been replaced by the selector.
            If setProviderForDataLogConnection Then

                ClassCommon_45.CloseReplacedProvider(localNoSQLDatabaseConnection, Nothing)
                localNoSQLDatabaseConnection = ClassCommon_45.SetProvider(newDBProvider)
                m_LastSetProvider = newDBProvider

            End If

            ' When no connection object exists for the provider, the exception thrown here is
            ' caught below and reported as Communications - 002.
            If localNoSQLDatabaseConnection Is Nothing Then
                m_Connected = False
                Throw New NotSupportedException("The " & newDBProvider & " provider has no database connection in this engine.")
            Else

                Dim localServerName As String = m_DBServerName
                Dim localDatabaseName As String = m_DatabaseName
                Dim localUserName As String = m_DBUserName
                Dim localPassword As String = m_DBPassword

                Dim localToken As String = ""
                Dim localSecretKey As String = ""
                Dim localClusterName As String = ""
                Dim localOrganization As String = ""
                Dim localAmazonRegion As String = ""

                ' InfluxDB v2 connects with URL, bucket, token and organization. Firebase swaps
                ' the server for the URL, drops user and password and adds the secret key.
                ' Redshift adds cluster, region, access key (passed as the token) and secret key
                ' to the usual settings.
                If newDBProvider = ClassEnumerations_45.DBProviderTypes_45.InfluxDBv2.ToString Then
                    localServerName = m_InfluxDBUrl
                    localDatabaseName = m_InfluxDBBucket
                    localUserName = ""
                    localPassword = ""
                    localToken = m_InfluxDBToken
                    localOrganization = m_InfluxDBOrg
                ElseIf m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.Firebase Then
                    localServerName = m_Url
                    localUserName = ""
                    localPassword = ""
                    localSecretKey = m_SecretKey
                ElseIf m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.Redshift Then
                    localClusterName = m_Cluster
                    localAmazonRegion = m_AmazonRegion
                    localToken = m_AccessKey
                    localSecretKey = m_SecretKey
                End If

                localNoSQLDatabaseConnection.Name = m_Name
                localNoSQLDatabaseConnection.GroupType = "Driver"

                ' Marked disconnected before the attempt so polling stops even if Connect throws.
                m_Connected = False
                localNoSQLDatabaseConnection.Connect(New ClassDBConnectionProperties(localServerName, m_Port, localDatabaseName, localUserName, localPassword, "",
                                                        localClusterName, localToken, localSecretKey, localAmazonRegion, False, False, 30, m_DBTimeout, 0, m_DBReconnectTime, localOrganization,
                                                        False, m_DBEnableSSL, m_DBSSLCertificate, m_DBSSLKey, False, m_UseWinNTAuthentication, m_TrustServerCertificate, m_DBConnectTimeout))

                ' m_Connected becomes True only here, based on the state right after Connect
                ' returns.
                If localNoSQLDatabaseConnection.State = ClassEnumerations_45.ConnectionStateTypes_45.Open Then

                    m_Connected = True
                    If LogTransactions Then LogTransactionsString.AppendLine("ClassDatabaseDriver: Name: " & m_Name & " OpenConnection:  Database Connection is Open")

                    If m_SystemErrorDatabaseComm02 Then
                        m_SystemErrorDatabaseComm02 = False
                        FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 002", 2, "Connect: OK", False, False, "")
                    End If

                Else

                    ' The connect returned but the connection did not open; the provider has
                    ' already logged the specific reason. Mirror it into System Errors so the
                    ' driver's error area is self-explanatory.
                    If Not m_SystemErrorDatabaseComm02 Then
                        m_SystemErrorDatabaseComm02 = True
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name,
                            "Communications - 002", 2, "Connect: the database connection did not open — see the provider's error above (check the server/instance, authentication, and that the database exists).", False, False, "", New StackFrame(0, True))
                    End If

                End If

            End If


        Catch ex As Exception

            If m_SystemErrorDatabaseComm02 = False Then
                m_SystemErrorDatabaseComm02 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 002", 2, "Connect: Exception: " & ex.Message & ClassCommon_45.FriendlyDbConnectHint(ex.Message), False, False, "", New StackFrame(0, True))
            End If

            If LogTransactions Then LogTransactionsString.AppendLine(" Connect: Exception: " & ex.Message)

        End Try

        If LogTransactions Then
            LogTransactionsString.AppendLine(" Connect Completed " & DateTime.Now.ToString("HH:mm:ss.fff"))
            FENREVELLogs.LogCustomString("Driver-" & m_Name, LogTransactionsString.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Errors take precedence over connection state, then connected, otherwise connecting. na is
    ''' returned only if reading the flags throws.
    ''' </summary>
    Friend Function GetUIStatus() As String

        Try
            If m_SystemErrorConfig01 _
            OrElse m_SystemErrorConfig02 _
            OrElse m_SystemErrorConfig03 _
            OrElse m_SystemErrorConfig04 _
            OrElse m_SystemErrorConfig05 _
            OrElse m_SystemErrorDatabaseComm01 _
            OrElse m_SystemErrorDatabaseComm02 Then Return "error"

            If m_Connected Then
                Return "connected"
            End If

            Return "connecting"
        Catch
            Return "na"
        End Try

    End Function

    ''' <summary>
    ''' Pauses the timer with Timeout.Infinite, closes the connection and logs a Shutdown clearing
    ''' entry for each raised error so none stays open. m_HasBeenShutdown lets the next
    ''' TagConfigChange request a reconnect.
    ''' </summary>
    Friend Sub Shutdown()

        Try

            If FENREVELLogs.m_LogTransactionsDatabase Then
                FENREVELLogs.LogCustomString("Driver-" & m_Name, "Driver Interface: " & m_Name & " Shutdown")
            End If

            If localTimer IsNot Nothing Then
                localTimer.Change(Timeout.Infinite, Timeout.Infinite)
            End If

            If localNoSQLDatabaseConnection IsNot Nothing Then
                localNoSQLDatabaseConnection.CloseConnection()
            End If
            m_Connected = False
        Catch
        End Try

        Try

            If m_SystemErrorWrite01 Then
                m_SystemErrorWrite01 = False
                FENREVELLogs.LogSystemError(0, False, "Database", m_Name, "Write - WHERE", 1, "Shutdown", False, False, "")
            End If

            If m_SystemErrorDataLogLicensed Then
                m_SystemErrorDataLogLicensed = False
                FENREVELLogs.LogSystemError(0, False, "Database", m_Name, "License - Data Log", 1, "Shutdown", False, False, "")
            End If

            If m_SystemErrorWritesDenied Then
                m_SystemErrorWritesDenied = False
                FENREVELLogs.LogSystemError(0, False, "Database", m_Name, "Allow Writes", 1, "Shutdown", False, False, "")
            End If

            If m_SystemErrorRecipeLicensed Then
                m_SystemErrorRecipeLicensed = False
                FENREVELLogs.LogSystemError(0, False, "Database", m_Name, "License - Recipe", 1, "Shutdown", False, False, "")
            End If

            If m_SystemErrorConfig01 Then
                m_SystemErrorConfig01 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 001", 1, "Shutdown", False, False, "")
            End If

            If m_SystemErrorConfig02 Then
                m_SystemErrorConfig02 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 002", 2, "Shutdown", False, False, "")
            End If

            If m_SystemErrorConfig03 Then
                m_SystemErrorConfig03 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 003", 3, "Shutdown", False, False, "")
            End If

            If m_SystemErrorConfig04 Then
                m_SystemErrorConfig04 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 004", 4, "Shutdown", False, False, "")
            End If

            If m_SystemErrorConfig05 Then
                m_SystemErrorConfig05 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 005", 5, "Shutdown", False, False, "")
            End If

            If m_SystemErrorDatabaseComm01 Then
                m_SystemErrorDatabaseComm01 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "Shutdown", False, False, "")
            End If

            If m_SystemErrorDatabaseComm02 Then
                m_SystemErrorDatabaseComm02 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 002", 2, "Shutdown", False, False, "")
            End If
        Catch
        End Try


        ' Set last, after the errors are cleared; TagConfigChange resets it when it next runs.
        m_HasBeenShutdown = True

    End Sub

End Class
