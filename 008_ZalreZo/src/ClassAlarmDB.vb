' Holds the settings and runtime state of one alarm logging group that logs alarms to a database
' and/or a CSV file, and turns those settings into the forms other code uses.
' GetAlarmDBConnParameters packs the connection settings into a 38-slot object array. It also
' removes this instance's pending entries from the shared ModuleCommon turn-off tables. Property
' setters report edits through PropertyChanged, and the Name setter raises one of two recompile
' flags chosen by provider. Other helpers report a UI status, test the connection, list tag-driven
' options and shape history rows. The two saved-number members let groups stored in an older
' format map their provider number onto the current enum.
Imports System.Runtime.Serialization
Imports Newtonsoft.Json.Linq

<Serializable()> _
Partial Public Class ClassAlarmDB
    Implements ISerializable

#Region "Public Members"

    ''' <summary>
    ''' Version number read back from a saved group. Together with m_SavedProviderNumber it decides
    ''' whether the older provider numbering applies. It is excluded from serialization, so it only
    ''' lives for the current load.
    ''' </summary>
    <NonSerialized()> Private m_SavedVersionNumber As Int32
    ''' <summary>
    ''' True only for saved versions 0 through 16 whose saved provider number is 6. Read it before
    ''' calling UseProviderNumberBefore22, because that call sets m_SavedProviderNumber to -1 and
    ''' this property then returns False.
    ''' </summary>
    Friend ReadOnly Property SavedWithMongoDBNumberBefore22 As Boolean
        Get
            'This property is used to read alarm logging groups saved with FENREVEL 2.1 or before
            If m_SavedVersionNumber >= 0 AndAlso m_SavedVersionNumber <= 16 AndAlso m_SavedProviderNumber = 6 Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Raw provider number from a saved group, kept apart from m_DBProvider until
    ''' UseProviderNumberBefore22 maps it. It is excluded from serialization.
    ''' </summary>
    <NonSerialized()> Private m_SavedProviderNumber As Int32
    ''' <summary>
    ''' Returns False and changes nothing when the saved version is outside 0 through 16. Otherwise
    ''' it maps the saved number through ProviderNumbersBefore22.ToCurrent and consumes it by
    ''' setting it to -1. It returns True only when the mapping actually changed m_DBProvider, so
    ''' the caller knows the provider was rewritten.
    ''' </summary>
    Friend Function UseProviderNumberBefore22() As Boolean
        'This procedure is used to read alarm logging groups saved with FENREVEL 2.1 or before
        If m_SavedVersionNumber < 0 OrElse m_SavedVersionNumber > 16 Then Return False
        Dim TmpEnum As DBProviderTypes = ProviderNumbersBefore22.ToCurrent(m_SavedProviderNumber)
        ' Setting -1 marks the saved number as used, so SavedWithMongoDBNumberBefore22 can no
        ' longer match.
        m_SavedProviderNumber = -1
        If TmpEnum = m_DBProvider Then Return False
        m_DBProvider = TmpEnum
        Return True
    End Function

    'Alarm Logging to Database
    Private m_DBServerName As String
    Private m_DatabaseName As String
    Private m_TableName As String
    ''' <summary>
    ''' Each provider keeps its own port field. GetAlarmDBConnParameters and TestConnection pick the
    ''' one that matches m_DBProvider.
    ''' </summary>
    Private m_MongoDBPort As Int32
    Private m_CassandraPort As Int32
    Private m_PostgreSQLPort As Int32
    Private m_SQLServerPort As Int32
    Private m_OraclePort As Int32
    Private m_OracleUseTNSNamesFile As Boolean
    Private m_OracleTNSNamesFolder As String
    Private m_mySQLPort As Int32
    Private m_MariaDBPort As Int32
    Private m_InfluxDBPort As Int32
    Private m_UseWinNTAuthentication As Boolean
    Private m_TrustServerCertificate As Boolean
    Private m_ConnectTimeout As Int32
    Private m_DBUserName As String
    Private m_DBPassword As String
    Private m_UseTagValueForDBServerName As Boolean
    Private m_TagForDBServerName As String
    Private m_UseTagValueForDatabaseName As Boolean
    Private m_TagForDatabaseName As String
    Private m_UseTagValueForTableName As Boolean
    Private m_TagForTableName As String
    Private m_LogOneRecordPerAlarm As Boolean
    Private m_DateTimeFieldHighRes As Boolean
    Private m_MongoDBSrv As Boolean
    Private m_EnableSSL As Boolean
    Private m_SSLCertificate As String
    Private m_SSLKey As String
    Private m_MySQLSSLMode As ClassFENREVELProperties.MySQLSSLModes
    Private m_InfluxDBVersion As ClassFENREVELProperties.VersionTypes
    Private m_InfluxDBBucket As String
    Private m_InfluxDBOrg As String
    Private m_InfluxDBUrl As String
    Private m_InfluxDBToken As String
    Private m_Url As String
    Private m_SecretKey As String
    Private m_Cluster As String
    Private m_AccessKey As String
    Private m_AmazonRegion As String
    Private m_RedshiftPort As Int32



    Private m_LoggingActivePrevious As Boolean
    Private m_OPCSystemsRuntimeActive As Boolean
    Private m_CSVFile As ClassAlarmCSVFile
    Private ProcessValuesCount As Int32
    Private ProcessValuesTarget As Int32
    Private m_LastWatchDogDateTime As DateTime
    Private m_PrevNotLicensedAlarm As Boolean
    Private m_ProcessValuesMasterCount As Int32
    Private m_ProcessValuesReportCount As Int32
    ''' <summary>
    ''' Non-generic queue, so its items are typed as Object and callers must cast them when
    ''' dequeuing.
    ''' </summary>
    Private m_AlarmGUIDHashTable As Dictionary(Of String, Object)
    Friend SendAllParameters As Boolean
    ''' <summary>
    ''' Set to True once GetAlarmDBConnParameters has built a parameter array for this group.
    ''' </summary>
    Private m_DBConnParametersSent As Boolean
    Friend WriteValuesQueue As New Queue ' Stores alarm objects waiting to write to database.
    Private m_SystemErrorLinux01 As Boolean

    Private m_OPCSystemsClassAlarmDB_TagForActivateLog_Added As Boolean
    Private m_OPCSystemsClassAlarmDB_TagForPathForCSVF_Added As Boolean
    Private m_OPCSystemsClassAlarmDB_TagForCSVFileName_Added As Boolean
    Private m_OPCSystemsClassAlarmDB_TagForDBServerNam_Added As Boolean
    Private m_OPCSystemsClassAlarmDB_TagForDatabaseNam_Added As Boolean
    Private m_OPCSystemsClassAlarmDB_TagForTableNameXX_Added As Boolean

    ''' <summary>
    ''' Builds the connection parameter array that is read by position, so slot order must not
    ''' change. Index 0 always holds 5, 1 holds the group name, 2 holds the provider as Int32, and
    ''' 17 holds the port of the current provider. Calling it clears SendAllParameters and removes
    ''' this instance's GUID from the shared turn-off tables. On any exception it logs, when error
    ''' logging is on, and returns Nothing.
    ''' </summary>
    Friend Function GetAlarmDBConnParameters()
        Try
            Dim ArrayFromDB(37) As Object
            ' These two flags are set before any slot is filled, so they keep their new values
            ' even if a later line throws.
            SendAllParameters = False
            m_DBConnParametersSent = True
            ArrayFromDB(0) = 5
            ArrayFromDB(1) = m_Name
            ' The enum is assigned to an Int32 first so the slot holds a plain number rather than
            ' an enum value.
            Dim EntryID As Int32 = m_DBProvider
            ArrayFromDB(2) = EntryID
            ArrayFromDB(3) = m_DBServerName
            'DatabaseName & TableName
            If m_DBProvider = DBProviderTypes.Cassandra Then
                ' Cassandra names are sent in lower case. Both names must be non-null here, or
                ' ToLower throws and the method returns Nothing.
                ArrayFromDB(4) = m_DatabaseName.ToLower()
                ArrayFromDB(5) = m_TableName.ToLower()
            Else
                ' For Oracle servers whose name ends in the cloud host suffix checked here, the
                ' stored database name itself is overwritten. The change persists in
                ' m_DatabaseName, not just in this array.
                If (m_DBProvider = DBProviderTypes.Oracle AndAlso m_DBServerName.ToLower().EndsWith("amazonaws.com")) Then
                    m_DatabaseName = "DATABASE"
                End If
                ArrayFromDB(4) = m_DatabaseName
                ArrayFromDB(5) = m_TableName
            End If

            ArrayFromDB(6) = m_UseWinNTAuthentication
            ArrayFromDB(7) = m_DBUserName
            ArrayFromDB(8) = m_DBPassword
            ArrayFromDB(9) = m_RemoveOldData
            ArrayFromDB(10) = m_RemoveOldDataDays
            ArrayFromDB(11) = m_LogOneRecordPerAlarm
            ' The SQL Server providers get empty strings in slots 12 and 13. Every other provider
            ' gets the user name and password again in those slots.
            If m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                ArrayFromDB(12) = ""
                ArrayFromDB(13) = ""
            Else
                ArrayFromDB(12) = m_DBUserName
                ArrayFromDB(13) = m_DBPassword
            End If
            ArrayFromDB(14) = m_MongoDBPort
            ArrayFromDB(15) = m_CassandraPort
            ArrayFromDB(16) = m_PostgreSQLPort
            ' Providers with no Case below, such as SQLite or Firebase, leave the generic port at
            ' 0.
            Dim GenericPort As Int32 = 0
            Select Case m_DBProvider
                Case DBProviderTypes.Cassandra
                    GenericPort = m_CassandraPort
                Case DBProviderTypes.MongoDB
                    GenericPort = m_MongoDBPort
                Case DBProviderTypes.mySQL
                    GenericPort = m_mySQLPort
                Case DBProviderTypes.Oracle
                    GenericPort = m_OraclePort
                Case DBProviderTypes.PostgreSQL
                    GenericPort = m_PostgreSQLPort
                Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer
                    GenericPort = m_SQLServerPort
                Case DBProviderTypes.MariaDB
                    GenericPort = m_MariaDBPort
                Case DBProviderTypes.InfluxDB
                    GenericPort = m_InfluxDBPort
                Case DBProviderTypes.Redshift
                    GenericPort = m_RedshiftPort
            End Select
            ArrayFromDB(17) = GenericPort
            ArrayFromDB(18) = m_ConnectTimeout
            ArrayFromDB(19) = m_DateTimeFieldHighRes
            ArrayFromDB(20) = m_OracleUseTNSNamesFile
            ArrayFromDB(21) = m_OracleTNSNamesFolder
            ArrayFromDB(22) = m_MongoDBSrv
            ArrayFromDB(23) = m_EnableSSL
            ArrayFromDB(24) = m_SSLCertificate
            ArrayFromDB(25) = m_SSLKey
            ' EntryID is reused to hold the MySQL SSL mode as an Int32.
            EntryID = m_MySQLSSLMode
            ArrayFromDB(26) = EntryID
            ArrayFromDB(27) = m_TrustServerCertificate
            ' The InfluxDB version is sent as its enum name, not its number.
            ArrayFromDB(28) = m_InfluxDBVersion.ToString()
            ArrayFromDB(29) = m_InfluxDBBucket
            ArrayFromDB(30) = m_InfluxDBOrg
            ArrayFromDB(31) = m_InfluxDBUrl
            ArrayFromDB(32) = m_InfluxDBToken
            ArrayFromDB(33) = m_Url
            ArrayFromDB(34) = m_SecretKey
            ArrayFromDB(35) = m_Cluster
            ArrayFromDB(36) = m_AccessKey
            ArrayFromDB(37) = m_AmazonRegion
            ' SQL Server with Windows authentication on Linux logs a system error on every call
            ' while that setup stays. Once the setup changes, the Else branch logs one recovery
            ' message and clears the flag, so the recovery is only reported after an error was
            ' seen.
            If FENREVELSystem.LinuxOS = True And m_UseWinNTAuthentication = True And (m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                m_SystemErrorLinux01 = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "AlarmLog", m_Name, "Linux", 1, "Windows Authentication cannot be used on Linux", False, False, "", New StackFrame(0, True))
            Else
                If m_SystemErrorLinux01 = True Then
                    m_SystemErrorLinux01 = False
                    FENREVELLogs.LogSystemError(0, False, "AlarmLog", m_Name, "Linux", 1, "Log In correctly specified.", False, False, "")
                End If
            End If
            ' Remembers whether database logging was live when these parameters went out: database
            ' logging on, logging active and runtime active all have to be True.
            m_PreviousDBConnActive = (m_LogToDB And m_LoggingActive And m_OPCSystemsRuntimeActive)
            ' The shared flag is checked before locking, so no lock is taken when nothing is
            ' pending. Inside the lock this instance's GUID is removed, and the flag is cleared
            ' once the table is empty. The _Local block below follows the same steps.
            If ModuleCommon.ThereIsAAlarmDBConnToTurnOff_45 = True Then
                SyncLock ModuleCommon.AlarmDBConnsTurnOff_45
                    If ModuleCommon.AlarmDBConnsTurnOff_45.ContainsKey(DBConnInstanceGUID) = True Then
                        ModuleCommon.AlarmDBConnsTurnOff_45.Remove(DBConnInstanceGUID)
                    End If
                    If ModuleCommon.AlarmDBConnsTurnOff_45.Count < 1 Then ModuleCommon.ThereIsAAlarmDBConnToTurnOff_45 = False
                End SyncLock
            End If
            If ModuleCommon.ThereIsAAlarmDBConnToTurnOff_Local = True Then
                SyncLock ModuleCommon.AlarmDBConnsTurnOff_Local
                    If ModuleCommon.AlarmDBConnsTurnOff_Local.ContainsKey(DBConnInstanceGUID) = True Then
                        ModuleCommon.AlarmDBConnsTurnOff_Local.Remove(DBConnInstanceGUID)
                    End If
                    If ModuleCommon.AlarmDBConnsTurnOff_Local.Count < 1 Then ModuleCommon.ThereIsAAlarmDBConnToTurnOff_Local = False
                End SyncLock
            End If
            Return ArrayFromDB

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors = True Then FENREVELLogs.LogError("ClassAlarmDB: GetAlarmDBConnParameters: Main Exception: " & ex.Message)
        End Try
        Return Nothing
    End Function

#End Region 'Public Members

#Region "Public Properties"


    ''' <summary>
    ''' Write-only. Its value is only used to compute m_PreviousDBConnActive.
    ''' </summary>
    Public WriteOnly Property OPCSystemsRuntimeActive() As Boolean
        Set(ByVal Value As Boolean)
            m_OPCSystemsRuntimeActive = Value
        End Set
    End Property

    ' Access to the Alarm logging group's name.
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            ' Null or empty values are ignored entirely, so the name cannot be cleared through
            ' this setter.
            Dim NameHasChanged As Boolean
            If Value <> "" Then
                If Value <> m_Name Then NameHasChanged = True 'it is write to the DB
                m_Name = Value
                If NameHasChanged Then
                    PropertyChanged("DBName")
                    SendAllParameters = True
                    'Recompile Queries
                    'As with 4.5 for only 5 database providers clients recompile their queries. These are the providers that use temporary or permanent tables to log to database
                    If ((m_DBProvider = DBProviderTypes.Oracle And FENREVELAlarmLog.UseOracle45Routines_AlarmDB) OrElse
                        m_DBProvider = DBProviderTypes.MongoDB OrElse
                        m_DBProvider = DBProviderTypes.Cassandra OrElse
                        m_DBProvider = DBProviderTypes.PostgreSQL OrElse
                        m_DBProvider = DBProviderTypes.MariaDB OrElse
                        m_DBProvider = DBProviderTypes.SQLite OrElse
                        m_DBProvider = DBProviderTypes.InfluxDB OrElse
                        m_DBProvider = DBProviderTypes.Firebase OrElse
                        m_DBProvider = DBProviderTypes.Redshift) Then
                        AlarmDBConnParameterHasChanged_45 = True
                    ElseIf ((m_DBProvider = DBProviderTypes.Oracle And FENREVELAlarmLog.UseOracle45Routines_AlarmDB = False) OrElse
                            m_DBProvider = DBProviderTypes.mySQL OrElse
                            m_DBProvider = DBProviderTypes.SQLServer OrElse
                            m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                        AlarmDBConnParameterHasChanged_Local = True
                    End If
                End If
            End If
        End Set
    End Property

    Private m_Name As String
    ''' <summary>
    ''' Identifies this instance in the shared ModuleCommon turn-off tables that
    ''' GetAlarmDBConnParameters clears.
    ''' </summary>
    Friend DBConnInstanceGUID As String
    ' Access to the Alarm logging group's network nodes.
    Private m_NetworkNodes() As String
    ''' <summary>
    ''' The setter rebuilds m_NetworkNodesAsRemoteSCADAHost under its lock, keyed as node &amp;
    ''' ".RemoteSCADAHost." &amp; host. For example,
    ''' "RemoteSCADAHosting.NodeA.RemoteSCADAHost.HostB" loses its 19-character prefix and is split
    ''' at index 5, giving the key "NodeA.RemoteSCADAHost.HostB". A plain "NodeB" becomes
    ''' "NodeB.RemoteSCADAHost.". A null array throws in the For Each.
    ''' </summary>
    Public Property NetworkNodes() As String()
        Get
            Return m_NetworkNodes
        End Get
        Set(ByVal Value As String())
            m_NetworkNodes = Value
            SyncLock m_NetworkNodesAsRemoteSCADAHost
                Dim NetworkNodeAndRemoteSCADAHost As String
                m_NetworkNodesAsRemoteSCADAHost.Clear()
                For Each NetworkNode As String In m_NetworkNodes
                    Dim NetworkNodeAsRemoteSCADAHost As String
                    Dim NetworkNodeRemoteSCADAHost As String = ""
                    If NetworkNode.StartsWith("RemoteSCADAHosting.") Then
                        Dim TempNetworkNode As String = NetworkNode.Remove(0, 19)
                        Dim TmpIndex As Integer = TempNetworkNode.IndexOf(".RemoteSCADAHost.")
                        ' Skips prefixed entries that have no marker (IndexOf returns -1) or an
                        ' empty node part (index 0).
                        If TmpIndex < 1 Then Continue For
                        NetworkNodeAsRemoteSCADAHost = TempNetworkNode.Remove(TmpIndex)
                        ' 17 is the length of ".RemoteSCADAHost.", so the host part starts right
                        ' after the marker.
                        NetworkNodeRemoteSCADAHost = TempNetworkNode.Remove(0, TmpIndex + 17)
                    Else
                        NetworkNodeAsRemoteSCADAHost = NetworkNode
                        NetworkNodeRemoteSCADAHost = ""
                    End If
                    NetworkNodeAndRemoteSCADAHost = NetworkNodeAsRemoteSCADAHost & ".RemoteSCADAHost." & NetworkNodeRemoteSCADAHost
                    ' When two entries give the same key, the first original string is kept.
                    ' Because the dictionary was cleared above, every valid entry sets
                    ' NeedsCheckOnNewNetworkNodes, not only entries that are really new.
                    If m_NetworkNodesAsRemoteSCADAHost.ContainsKey(NetworkNodeAndRemoteSCADAHost) = False Then
                        m_NetworkNodesAsRemoteSCADAHost.Add(NetworkNodeAndRemoteSCADAHost, NetworkNode)
                        Me.NeedsCheckOnNewNetworkNodes = True
                    End If
                Next
            End SyncLock
            PropertyChanged("NetworkNodes")
        End Set
    End Property
    ''' <summary>
    ''' Expects the key in the combined node &amp; ".RemoteSCADAHost." &amp; host form built by the
    ''' NetworkNodes setter. Returning from inside SyncLock still releases the lock.
    ''' </summary>
    Friend Function HasNetworkNode(ByVal NetworkNodeAndRemoteSCADAHost As String) As Boolean
        SyncLock m_NetworkNodesAsRemoteSCADAHost
            If m_NetworkNodesAsRemoteSCADAHost.ContainsKey(NetworkNodeAndRemoteSCADAHost) = True Then Return True
        End SyncLock
        Return False
    End Function
    Private m_PreviousDBConnActive As Boolean
    Private m_NetworkNodesAsRemoteSCADAHost As New Dictionary(Of String, Object)
    Friend NeedsCheckOnNewNetworkNodes As Boolean

    ' Access to options for which types of alarms to add to the this logging group's recordset.
    Private m_IncludeActiveAlarm As Boolean
    Public Property IncludeActiveAlarm() As Boolean
        Get
            Return m_IncludeActiveAlarm
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeActiveAlarm = Value
            PropertyChanged("IncludeActiveAlarm")
        End Set
    End Property

    Private m_IncludeNotActiveAlarm As Boolean
    Public Property IncludeNotActiveAlarm() As Boolean
        Get
            Return m_IncludeNotActiveAlarm
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeNotActiveAlarm = Value
            PropertyChanged("IncludeNotActiveAlarm")
        End Set
    End Property

    Private m_IncludeActiveAckedAlarm As Boolean
    Public Property IncludeActiveAckedAlarm() As Boolean
        Get
            Return m_IncludeActiveAckedAlarm
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeActiveAckedAlarm = Value
            PropertyChanged("IncludeActiveAckedAlarm")
        End Set
    End Property

    Private m_IncludeNotActiveAckedAlarm As Boolean
    Public Property IncludeNotActiveAckedAlarm() As Boolean
        Get
            Return m_IncludeNotActiveAckedAlarm
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeNotActiveAckedAlarm = Value
            PropertyChanged("IncludeNotActiveAckedAlarm")
        End Set
    End Property

    Private m_IncludeSystemAlarm As Boolean
    Public Property IncludeSystemAlarm() As Boolean
        Get
            Return m_IncludeSystemAlarm
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeSystemAlarm = Value
            PropertyChanged("IncludeSystemAlarm")
        End Set
    End Property

    Private m_IncludeOPCAlarm As Boolean
    Public Property IncludeOPCAlarm() As Boolean
        Get
            Return m_IncludeOPCAlarm
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeOPCAlarm = Value
            PropertyChanged("IncludeOPCAlarm")
        End Set
    End Property

    Private m_IncludeTagClientAlarm As Boolean
    Public Property IncludeTagClientAlarm() As Boolean
        Get
            Return m_IncludeTagClientAlarm
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeTagClientAlarm = Value
            PropertyChanged("IncludeTagClientAlarm")
        End Set
    End Property

    Private m_IncludeHighHighAlarm As Boolean
    Public Property IncludeHighHighAlarm() As Boolean
        Get
            Return m_IncludeHighHighAlarm
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeHighHighAlarm = Value
            PropertyChanged("IncludeHighHighAlarm")
        End Set
    End Property

    Private m_IncludeHighAlarm As Boolean
    Public Property IncludeHighAlarm() As Boolean
        Get
            Return m_IncludeHighAlarm
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeHighAlarm = Value
            PropertyChanged("IncludeHighAlarm")
        End Set
    End Property

    Private m_IncludeLowAlarm As Boolean
    Public Property IncludeLowAlarm() As Boolean
        Get
            Return m_IncludeLowAlarm
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeLowAlarm = Value
            PropertyChanged("IncludeLowAlarm")
        End Set
    End Property

    Private m_IncludeLowLowAlarm As Boolean
    Public Property IncludeLowLowAlarm() As Boolean
        Get
            Return m_IncludeLowLowAlarm
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeLowLowAlarm = Value
            PropertyChanged("IncludeLowLowAlarm")
        End Set
    End Property

    Private m_IncludeDigitalAlarm As Boolean
    Public Property IncludeDigitalAlarm() As Boolean
        Get
            Return m_IncludeDigitalAlarm
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeDigitalAlarm = Value
            PropertyChanged("IncludeDigitalAlarm")
        End Set
    End Property

    Private m_IncludeROCAlarm As Boolean
    Public Property IncludeROCAlarm() As Boolean
        Get
            Return m_IncludeROCAlarm
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeROCAlarm = Value
            PropertyChanged("IncludeROCAlarm")
        End Set
    End Property

    Private m_IncludeTagEvents As Boolean
    Public Property IncludeTagEvents() As Boolean
        Get
            Return m_IncludeTagEvents
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeTagEvents = Value
            PropertyChanged("IncludeTagEvents")
        End Set
    End Property

    Private m_IncludeOperatorEvents As Boolean
    Public Property IncludeOperatorEvents() As Boolean
        Get
            Return m_IncludeOperatorEvents
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeOperatorEvents = Value
            PropertyChanged("IncludeOperatorEvents")
        End Set
    End Property

    Private m_MinPriority As Int32
    Public Property MinPriority() As Int32
        Get
            Return m_MinPriority
        End Get
        Set(ByVal Value As Int32)
            m_MinPriority = Value
            PropertyChanged("MinPriority")
        End Set
    End Property

    Private m_MaxPriority As Int32
    Public Property MaxPriority() As Int32
        Get
            Return m_MaxPriority
        End Get
        Set(ByVal Value As Int32)
            m_MaxPriority = Value
            PropertyChanged("MaxPriority")
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so readers can loop over it before the setter
    ''' has run.
    ''' </summary>
    Private m_AlarmGroups() As String = {}
    Private m_colAlarmGroups As New Dictionary(Of String, Object)
    ''' <summary>
    ''' The setter fills m_colAlarmGroups for lookup and stores a sorted copy in m_AlarmGroups. A
    ''' duplicate name makes Dictionary.Add throw partway through, after the lookup table was
    ''' already cleared and partly refilled. A null array throws in the For Each.
    ''' </summary>
    Public Property AlarmGroups() As String()
        Get
            Return m_AlarmGroups
        End Get
        Set(ByVal Value As String())
            ' they are no longer sorted in the ini file after the alarm group management
            Dim tmpgp As String
            Dim SortedList As New List(Of Object)
            m_colAlarmGroups.Clear()
            For Each tmpgp In Value
                m_colAlarmGroups.Add(tmpgp, tmpgp)
                SortedList.Add(tmpgp)
            Next
            If SortedList.Count > 0 Then
                SortedList.Sort()
                ReDim m_AlarmGroups(SortedList.Count - 1)
                SortedList.CopyTo(m_AlarmGroups, 0)
            Else
                ' ReDim to -1 leaves an empty array rather than Nothing.
                ReDim m_AlarmGroups(-1)
            End If
            PropertyChanged("AlarmGroups")
        End Set
    End Property


    Private m_LoggingActive As Boolean
    ''' <summary>
    ''' PropertyChanged is raised only when the value really changes.
    ''' </summary>
    Public Property LoggingActive() As Boolean
        Get
            Return m_LoggingActive
        End Get
        Set(ByVal Value As Boolean)
            Dim TmpActivityHasChanged As Boolean
            If Value <> m_LoggingActive Then TmpActivityHasChanged = True 'it is write to the DB
            m_LoggingActive = Value
            If TmpActivityHasChanged Then PropertyChanged("LoggingActive")
        End Set
    End Property

    ''' <summary>
    ''' Returns one {"in", kind, tag} entry for each tag option that is switched on and names a
    ''' tag. If an exception occurs, the entries gathered so far are returned.
    ''' </summary>
    Friend Function GetConfigTagReferences() As List(Of String())

        Dim list As List(Of String()) = New List(Of String())()
        Try
            ' add the entry if it contains a valid value and if it is configured
            Dim addEntry As Action(Of Boolean, String, String) = Sub(useTag As Boolean, tag As String, kind As String)
                                                                     If useTag = False OrElse String.IsNullOrEmpty(tag) Then Return
                                                                     list.Add({"in", kind, tag})
                                                                 End Sub
            addEntry(m_UseTagValueToActivateLogging, m_TagForActivateLogging, "activate")
            addEntry(m_UseTagValueToChangePathForCSVFileName, m_TagForPathForCSVFileName, "CSV path")
            addEntry(m_UseTagValueToChangeCSVFileName, m_TagForCSVFileName, "CSV filename")
            addEntry(m_UseTagValueForDBServerName, m_TagForDBServerName, "DB server name")
            addEntry(m_UseTagValueForDatabaseName, m_TagForDatabaseName, "database name")
            addEntry(m_UseTagValueForTableName, m_TagForTableName, "table name")

        Catch ex As Exception
        End Try
        Return list
    End Function

    Private m_UseTagValueToActivateLogging As Boolean
    Public Property UseTagValueToActivateLogging() As Boolean
        Get
            Return m_UseTagValueToActivateLogging
        End Get
        Set(ByVal Value As Boolean)
            m_UseTagValueToActivateLogging = Value
            PropertyChanged("UseTagValueToActivateLogging")
        End Set
    End Property

    Private m_TagForActivateLogging As String
    Public Property TagForActivateLogging() As String
        Get
            Return m_TagForActivateLogging
        End Get
        Set(ByVal Value As String)
            m_TagForActivateLogging = Value
            PropertyChanged("TagForActivateLogging")
        End Set
    End Property

    ''' <summary>
    ''' Checks run in order, and the first match wins: neither destination on, or logging off, gives
    ''' "inactive". A tag problem gives "misconfigured". A tag value that is Nothing or False gives
    ''' "inactive". An active system error for this group gives "error". Otherwise the result is
    ''' "logging", and an unexpected exception gives "na".
    ''' </summary>
    Friend Function GetUIStatus() As String
        Try
            If Not m_LogToDB AndAlso Not m_LogToCSV Then Return "inactive"
            If Not m_LoggingActive Then Return "inactive"
            If m_UseTagValueToActivateLogging Then
                If String.IsNullOrEmpty(m_TagForActivateLogging) Then Return "misconfigured"
                Try
                    ' The result is read by position: index 1 holds the values and index 2 the
                    ' per-tag error codes. Anything shorter than 3 elements is treated as
                    ' misconfigured.
                    Dim ReadResults As Object() = FENREVELTags.SyncReadTags("YOUR_CLIENT_ACCESS_KEY", "", New String() {m_TagForActivateLogging}, False, True)
                    If ReadResults Is Nothing OrElse ReadResults.Length < 3 Then Return "misconfigured"
                    Dim TagValues As Object() = CType(ReadResults(1), Object())
                    Dim TagErrors As Int32() = CType(ReadResults(2), Int32())
                    If TagValues Is Nothing OrElse TagErrors Is Nothing OrElse TagValues.Length < 1 OrElse TagErrors.Length < 1 Then Return "misconfigured"
                    If TagErrors(0) <> 0 Then Return "misconfigured"
                    ' A value that CBool cannot convert throws, and the inner Catch reports it as
                    ' "misconfigured".
                    If TagValues(0) Is Nothing OrElse Not CBool(TagValues(0)) Then Return "inactive"
                Catch ex As Exception
                    Return "misconfigured"
                End Try
            End If
            If FENREVELLogs.HasActiveSystemError("AlarmLog", m_Name) Then Return "error"
            Return "logging"
        Catch ex As Exception
            Return "na"
        End Try
    End Function

    ''' <summary>
    ''' Only SQL Server, Oracle, mySQL, MariaDB and PostgreSQL get a configured port. Other
    ''' providers are tested with port 0. When database logging is off, it returns {"inactive",
    ''' message} without calling the tester.
    ''' </summary>
    Friend Function TestConnection() As String()
        If Not m_LogToDB Then
            Return New String() {"inactive", "Log to Database is not enabled for this alarm logging group."}
        End If
        Dim ProviderPort As Int32 = 0
        Select Case m_DBProvider
            Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer
                ProviderPort = m_SQLServerPort
            Case DBProviderTypes.Oracle
                ProviderPort = m_OraclePort
            Case DBProviderTypes.mySQL
                ProviderPort = m_mySQLPort
            Case DBProviderTypes.MariaDB
                ProviderPort = m_MariaDBPort
            Case DBProviderTypes.PostgreSQL
                ProviderPort = m_PostgreSQLPort
        End Select
        Return DBConnectionTester.TestConnection(m_DBProvider, m_DBServerName, m_DatabaseName, ProviderPort, m_DBUserName, m_DBPassword, m_UseWinNTAuthentication, m_TrustServerCertificate, m_ConnectTimeout)
    End Function

    Private m_RemoveOldData As Boolean
    Private m_RemoveOldDataDays As Int32
    Private m_WebHistoryTimeOffset As Int32

#End Region 'Public Properties

#Region "Private Members"

    Private m_LogToCSV As Boolean 'not a property 'it is in ...RemoveOldData, LogOneRecordPerAlarm      set, get
    Private m_AppendDateToCSVFileName As Boolean 'not a property
    Private m_AppendHourToCSVFileName As Boolean 'not a property
    Private m_AppendMinuteToCSVFileName As Boolean 'not a property
    Private m_PathForCSVFileName As String 'not a property
    Private m_UseTagValueToChangePathForCSVFileName As Boolean
    Private m_TagForPathForCSVFileName As String
    Private m_CSVFileName As String 'not a property
    Private m_UseTagValueToChangeCSVFileName As Boolean
    Private m_TagForCSVFileName As String
    Private m_LogToDB As Boolean '   not a property
    Private m_DBProvider As DBProviderTypes 'not a property 'it is in the ...RemoveOldData, LogOneRecordPerAlarm

    ''' <summary>
    ''' The order of the core alarm columns. HistoryReaderFields below differs by moving AlarmLimit
    ''' after Units and adding Comment.
    ''' </summary>
    Private Shared ReadOnly AlarmCoreColumns As String() = {
        "AlarmID", "AlarmType", "AlarmGroup", "Priority", "AlarmText", "Active", "Acked",
        "TimeDelay", "AlarmValue", "ClearedValue", "AlarmLimit", "AlarmDateTime", "ClearedDateTime",
        "AckedDateTime", "AckedUser", "Units", "Document"}

    Private Shared ReadOnly HistoryReaderFields As String() = {
        "AlarmID", "AlarmType", "AlarmGroup", "Priority", "AlarmText", "Active", "Acked",
        "TimeDelay", "AlarmValue", "ClearedValue", "AlarmDateTime", "ClearedDateTime", "AckedDateTime",
        "AckedUser", "Units", "AlarmLimit", "Document", "Comment"}

    ''' <summary>
    ''' True for the nine providers whose history is read through the history reader. The SQL Server
    ''' providers and mySQL are not among them.
    ''' </summary>
    Private Function ReadsThroughHistoryReader() As Boolean
        Select Case m_DBProvider
            Case DBProviderTypes.Oracle, DBProviderTypes.MongoDB, DBProviderTypes.Cassandra, DBProviderTypes.PostgreSQL,
                 DBProviderTypes.MariaDB, DBProviderTypes.SQLite, DBProviderTypes.InfluxDB, DBProviderTypes.Firebase,
                 DBProviderTypes.Redshift
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Extends ReadsThroughHistoryReader with the two SQL Server providers and mySQL. Any other
    ''' provider returns False.
    ''' </summary>
    Private Function HasAlarmAnalyticsReads() As Boolean
        Select Case m_DBProvider
            Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer, DBProviderTypes.mySQL
                Return True
            Case Else
                Return ReadsThroughHistoryReader()
        End Select
    End Function

    Private Function ReadHistoryRowsThroughHistoryReader(ByVal fromTime As DateTime, ByVal toTime As DateTime, _
                                                   ByVal group As String, ByVal minPriority As Int32?, _
                                                   ByVal maxPriority As Int32?, ByVal limit As Int32) As List(Of Dictionary(Of String, Object))

        ' Out-of-range limits fall back to 500. For example, 0 or 6000 both become 500, while 5000
        ' is kept.
        If limit <= 0 OrElse limit > 5000 Then limit = 500
        ' Every matching row is read (Int32.MaxValue). The order is then reversed and the first
        ' limit rows are kept. With 1200 rows and limit 500, that is the last 500 rows of the
        ' reader's order, now reversed.
        Dim rows As List(Of Dictionary(Of String, Object)) = _
            ReadAlarmRecordsThroughHistoryReader(fromTime, toTime, group, minPriority, maxPriority, Int32.MaxValue)
        rows.Reverse()
        If rows.Count > limit Then rows = rows.GetRange(0, limit)
        Return HistoryRowsAsText(rows)
    End Function

    ''' <summary>
    ''' Changes the given rows in place and returns the same list. DateTime cells become "yyyy-MM-dd
    ''' HH:mm:ss" text with a 24-hour clock and no fractions of a second. Other cells are left as
    ''' they are.
    ''' </summary>
    Private Shared Function HistoryRowsAsText(ByVal rows As List(Of Dictionary(Of String, Object))) As List(Of Dictionary(Of String, Object))
        For Each row As Dictionary(Of String, Object) In rows
            ' The keys are copied with ToList, so the loop can assign into the row while it
            ' iterates.
            For Each column As String In row.Keys.ToList()
                Dim cell As Object = row(column)
                If TypeOf cell Is DateTime Then
                    row(column) = CDate(cell).ToString("yyyy-MM-dd HH:mm:ss")
                End If
            Next
        Next
        Return rows
    End Function

#End Region 'Private Members

End Class 'ClassAlarmDB
