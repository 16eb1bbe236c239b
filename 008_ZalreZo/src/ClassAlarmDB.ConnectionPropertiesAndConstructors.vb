' Holds the connection settings and the two constructors of an alarm-logging database
' configuration. Each connection setter compares the new value with the stored one, and only on a
' real change sets SendAllParameters plus one of two change flags:
' AlarmDBConnParameterHasChanged_45 or AlarmDBConnParameterHasChanged_Local. Which flag is set
' depends on m_DBProvider and, for Oracle, on OASAlarmLog.UseOracle45Routines_AlarmDB. Both
' constructors build m_NetworkNodesAsRemoteSCADAHost from m_NetworkNodes with the same parsing
' rules and switch the default CSV path to suit the OS. The deserializing constructor reads fields
' gated by a stored version number, then runs the tag-processing routines and raises every change
' flag.
#Region " Imports "

Imports Confluent.Kafka
Imports BrilaRel

#End Region ' Imports

#Region " Class: ClassAlarmDB "


Partial Public Class ClassAlarmDB
    Implements System.Runtime.Serialization.ISerializable

#Region " Properties "


    ''' <summary>
    ''' Changing this value marks the connection parameters dirty for whichever routine family
    ''' serves the current provider. Assigning the same value still raises PropertyChanged, but it
    ''' leaves every flag untouched.
    ''' </summary>
    Public Property UseWinNTAuthentication As Boolean
        Set(ByVal value As Boolean)
            ' BChanged is worked out before the field is overwritten, because the comparison needs
            ' the old value.
            Dim BChanged As Boolean = False
            If m_UseWinNTAuthentication <> value Then BChanged = True
            m_UseWinNTAuthentication = value
            PropertyChanged("UseWinNTAuthentication")
            ' The flags are raised only on a real change, so repeatedly assigning an identical
            ' value does not force a reconnect or a resend.
            If BChanged Then
                SendAllParameters = True
                ' These providers, plus Oracle when UseOracle45Routines_AlarmDB is on, go to the
                ' _45 path. The ElseIf list covers the other Oracle case and mySQL and the SQL
                ' Server variants. A provider in neither list gets only SendAllParameters. The two
                ' branches are exclusive, so at most one family flag is set per change.
                If (m_DBProvider = DBProviderTypes.Oracle And OASAlarmLog.UseOracle45Routines_AlarmDB) Or (m_DBProvider = DBProviderTypes.MongoDB) Or (m_DBProvider = DBProviderTypes.Cassandra) Or (m_DBProvider = DBProviderTypes.PostgreSQL) Or (m_DBProvider = DBProviderTypes.MariaDB) Or (m_DBProvider = DBProviderTypes.SQLite) Or (m_DBProvider = DBProviderTypes.InfluxDB) Or (m_DBProvider = DBProviderTypes.Firebase) Or (m_DBProvider = DBProviderTypes.Redshift) Then
                    AlarmDBConnParameterHasChanged_45 = True
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not OASAlarmLog.UseOracle45Routines_AlarmDB) Or (m_DBProvider = DBProviderTypes.mySQL) Or (m_DBProvider = DBProviderTypes.SQLServer) Or (m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                    ' Oracle belongs here only when UseOracle45Routines_AlarmDB is off. Flipping
                    ' that switch moves Oracle between the two flag families.
                    AlarmDBConnParameterHasChanged_Local = True
                End If

            End If
        End Set
        Get
            Return m_UseWinNTAuthentication
        End Get
    End Property

    ''' <summary>
    ''' Follows the same change-detection and flag-routing rules as UseWinNTAuthentication.
    ''' </summary>
    Public Property TrustServerCertificate As Boolean
        Set(ByVal value As Boolean)
            Dim BChanged As Boolean = False
            If m_TrustServerCertificate <> value Then BChanged = True
            m_TrustServerCertificate = value
            PropertyChanged("TrustServerCertificate")
            If BChanged Then
                SendAllParameters = True
                ' Same provider split as the other connection setters. Any change to that split
                ' has to be repeated in each of these setters to keep them consistent.
                If (m_DBProvider = DBProviderTypes.Oracle And OASAlarmLog.UseOracle45Routines_AlarmDB) Or (m_DBProvider = DBProviderTypes.MongoDB) Or (m_DBProvider = DBProviderTypes.Cassandra) Or (m_DBProvider = DBProviderTypes.PostgreSQL) Or (m_DBProvider = DBProviderTypes.MariaDB) Or (m_DBProvider = DBProviderTypes.SQLite) Or (m_DBProvider = DBProviderTypes.InfluxDB) Or (m_DBProvider = DBProviderTypes.Firebase) Or (m_DBProvider = DBProviderTypes.Redshift) Then
                    AlarmDBConnParameterHasChanged_45 = True
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not OASAlarmLog.UseOracle45Routines_AlarmDB) Or (m_DBProvider = DBProviderTypes.mySQL) Or (m_DBProvider = DBProviderTypes.SQLServer) Or (m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                    AlarmDBConnParameterHasChanged_Local = True
                End If

            End If
        End Set
        Get
            Return m_TrustServerCertificate
        End Get
    End Property

    ''' <summary>
    ''' This setter raises no PropertyChanged. Only a mySQL provider gets the _Local flag, so with
    ''' any other provider a change sets just SendAllParameters.
    ''' </summary>
    Public Property MySQLSSLMode As ClassOASProperties.MySQLSSLModes
        Set(ByVal value As ClassOASProperties.MySQLSSLModes)
            Dim BChanged As Boolean = False
            If m_MySQLSSLMode <> value Then BChanged = True
            m_MySQLSSLMode = value
            ' Example: with m_DBProvider = mySQL, a change from one SSL mode to another sets
            ' SendAllParameters and AlarmDBConnParameterHasChanged_Local. With PostgreSQL, only
            ' SendAllParameters is set.
            If BChanged Then
                SendAllParameters = True
                If m_DBProvider = DBProviderTypes.mySQL Then
                    AlarmDBConnParameterHasChanged_Local = True
                End If

            End If
        End Set
        Get
            Return m_MySQLSSLMode
        End Get
    End Property

    ''' <summary>
    ''' Like MySQLSSLMode, this setter raises no PropertyChanged. It does route a real change to the
    ''' _45 or _Local flag in the same way as the other connection setters.
    ''' </summary>
    Public Property ConnectTimeout As Integer
        Set(ByVal value As Integer)
            Dim BChanged As Boolean = False
            If m_ConnectTimeout <> value Then BChanged = True
            m_ConnectTimeout = value
            ' Because this is an Integer comparison, assigning 30 when 30 is already stored
            ' changes nothing.
            If BChanged Then
                SendAllParameters = True
                If (m_DBProvider = DBProviderTypes.Oracle And OASAlarmLog.UseOracle45Routines_AlarmDB) Or (m_DBProvider = DBProviderTypes.MongoDB) Or (m_DBProvider = DBProviderTypes.Cassandra) Or (m_DBProvider = DBProviderTypes.PostgreSQL) Or (m_DBProvider = DBProviderTypes.MariaDB) Or (m_DBProvider = DBProviderTypes.SQLite) Or (m_DBProvider = DBProviderTypes.InfluxDB) Or (m_DBProvider = DBProviderTypes.Firebase) Or (m_DBProvider = DBProviderTypes.Redshift) Then
                    AlarmDBConnParameterHasChanged_45 = True
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not OASAlarmLog.UseOracle45Routines_AlarmDB) Or (m_DBProvider = DBProviderTypes.mySQL) Or (m_DBProvider = DBProviderTypes.SQLServer) Or (m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                    AlarmDBConnParameterHasChanged_Local = True
                End If

            End If
        End Set
        Get
            Return m_ConnectTimeout
        End Get
    End Property


    ''' <summary>
    ''' The user name is part of the connection, so a change flags the parameters for resending.
    ''' </summary>
    Public Property DBUserName As String
        Set(ByVal value As String)
            Dim BChanged As Boolean = False
            ' VB string <> treats Nothing and "" as equal, so replacing Nothing with "" is not
            ' counted as a change and raises no flags.
            If m_DBUserName <> value Then BChanged = True
            m_DBUserName = value
            PropertyChanged("DBUserName")
            If BChanged Then
                SendAllParameters = True
                If (m_DBProvider = DBProviderTypes.Oracle And OASAlarmLog.UseOracle45Routines_AlarmDB) Or (m_DBProvider = DBProviderTypes.MongoDB) Or (m_DBProvider = DBProviderTypes.Cassandra) Or (m_DBProvider = DBProviderTypes.PostgreSQL) Or (m_DBProvider = DBProviderTypes.MariaDB) Or (m_DBProvider = DBProviderTypes.SQLite) Or (m_DBProvider = DBProviderTypes.InfluxDB) Or (m_DBProvider = DBProviderTypes.Firebase) Or (m_DBProvider = DBProviderTypes.Redshift) Then
                    AlarmDBConnParameterHasChanged_45 = True
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not OASAlarmLog.UseOracle45Routines_AlarmDB) Or (m_DBProvider = DBProviderTypes.mySQL) Or (m_DBProvider = DBProviderTypes.SQLServer) Or (m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                    AlarmDBConnParameterHasChanged_Local = True
                End If

            End If
        End Set
        Get
            Return m_DBUserName
        End Get
    End Property


    ''' <summary>
    ''' Stored in plain form in memory. The deserializing constructor decrypts the serialized value
    ''' before placing it here when the saved version is 5 or later.
    ''' </summary>
    Public Property DBPassword As String
        Set(ByVal value As String)
            Dim BChanged As Boolean = False
            ' The same Nothing/"" equality applies here, so clearing an unset password does not
            ' raise the flags.
            If m_DBPassword <> value Then BChanged = True
            m_DBPassword = value
            PropertyChanged("DBPassword")
            If BChanged Then
                SendAllParameters = True
                If (m_DBProvider = DBProviderTypes.Oracle And OASAlarmLog.UseOracle45Routines_AlarmDB) Or (m_DBProvider = DBProviderTypes.MongoDB) Or (m_DBProvider = DBProviderTypes.Cassandra) Or (m_DBProvider = DBProviderTypes.PostgreSQL) Or (m_DBProvider = DBProviderTypes.MariaDB) Or (m_DBProvider = DBProviderTypes.SQLite) Or (m_DBProvider = DBProviderTypes.InfluxDB) Or (m_DBProvider = DBProviderTypes.Firebase) Or (m_DBProvider = DBProviderTypes.Redshift) Then
                    AlarmDBConnParameterHasChanged_45 = True
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not OASAlarmLog.UseOracle45Routines_AlarmDB) Or (m_DBProvider = DBProviderTypes.mySQL) Or (m_DBProvider = DBProviderTypes.SQLServer) Or (m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                    AlarmDBConnParameterHasChanged_Local = True
                End If

            End If
        End Set
        Get
            Return m_DBPassword
        End Get
    End Property


    ''' <summary>
    ''' This setter and the five tag-name setters after it only store the value and raise
    ''' PropertyChanged. They set no change flags, so a new tag binding does not on its own mark the
    ''' connection dirty.
    ''' </summary>
    Public Property UseTagValueForDBServerName As Boolean
        Set(ByVal value As Boolean)
            m_UseTagValueForDBServerName = value
            PropertyChanged("UseTagValueForDBServerName")
        End Set
        Get
            Return m_UseTagValueForDBServerName
        End Get
    End Property


    Public Property TagForDBServerName As String
        Set(ByVal value As String)
            m_TagForDBServerName = value
            PropertyChanged("TagForDBServerName")
        End Set
        Get
            Return m_TagForDBServerName
        End Get
    End Property


    Public Property UseTagValueForDatabaseName As Boolean
        Set(ByVal value As Boolean)
            m_UseTagValueForDatabaseName = value
            PropertyChanged("UseTagValueForDatabaseName")
        End Set
        Get
            Return m_UseTagValueForDatabaseName
        End Get
    End Property


    Public Property TagForDatabaseName As String
        Set(ByVal value As String)
            m_TagForDatabaseName = value
            PropertyChanged("TagForDatabaseName")
        End Set
        Get
            Return m_TagForDatabaseName
        End Get
    End Property


    Public Property UseTagValueForTableName As Boolean
        Set(ByVal value As Boolean)
            m_UseTagValueForTableName = value
            PropertyChanged("UseTagValueForTableName")
        End Set
        Get
            Return m_UseTagValueForTableName
        End Get
    End Property


    Public Property TagForTableName As String
        Set(ByVal value As String)
            m_TagForTableName = value
            PropertyChanged("TagForTableName")
        End Set
        Get
            Return m_TagForTableName
        End Get
    End Property


#End Region ' Properties

#Region " Class Constructor "

    'ConstructorDoc: This call creates a new ClassAlarmDB instance.
    'ConstructorDoc: Name is the Alarm DB name.

    Public Sub New(Name As String)
        ' The node list starts with a single "localhost" entry. The loop below turns it into the
        ' key "localhost.RemoteSCADAHost." with an empty host part.
        m_Name = Name
        ReDim m_NetworkNodes(0)
        m_NetworkNodes(0) = "localhost"
        ' The CSV path is swapped only when it still holds the other OS's default root. Any other
        ' path is left as it is.
        If OASSystem.LinuxOS Then
            If m_PathForCSVFileName = "C:\" Then
                m_PathForCSVFileName = "/home/"
            End If
        ElseIf OASSystem.WinOS Then
            If m_PathForCSVFileName = "/home/" Then
                m_PathForCSVFileName = "C:\"
            End If
        End If
        ' The map is locked while it is rebuilt, so a reader holding the same lock never sees it
        ' half cleared.
        SyncLock m_NetworkNodesAsRemoteSCADAHost
            m_NetworkNodesAsRemoteSCADAHost.Clear()
            For Each TempNetworkNode As String In m_NetworkNodes
                Dim TempNodeName, TempRemoteSCADAHost As String
                TempRemoteSCADAHost = ""
                ' Example: "RemoteSCADAHosting.NodeA.RemoteSCADAHost.HostB" loses its 19-character
                ' prefix to become "NodeA.RemoteSCADAHost.HostB". IndexOf returns 5, so the node
                ' is "NodeA" and the host is what follows the 17-character marker, "HostB".
                If TempNetworkNode.StartsWith("RemoteSCADAHosting.") Then
                    Dim TempString1 As String = TempNetworkNode.Remove(0, 19)
                    Dim Counter1 As Integer = TempString1.IndexOf(".RemoteSCADAHost.")
                    ' Counter1 is -1 when the marker is missing and 0 when the node name is empty.
                    ' Either way the entry is skipped and is not added to the map.
                    If Counter1 < 1 Then Continue For
                    TempNodeName = TempString1.Remove(Counter1)
                    TempRemoteSCADAHost = TempString1.Remove(0, Counter1 + 17)
                Else
                    ' A plain node name has an empty host part, so its key ends with
                    ' ".RemoteSCADAHost.". The node and the empty host still produce a key that is
                    ' unique per node.
                    TempNodeName = TempNetworkNode
                    TempRemoteSCADAHost = ""
                End If
                'At this point TempNodeName = "LocalNodeName", and the TempRemoteSCADAHost = "RemoteSCADAHostNodeName".
                'There is a RemoteSCADAHost if and only if TempRemoteSCADAHost IsNot "".
                If Not m_NetworkNodesAsRemoteSCADAHost.ContainsKey(TempNodeName & ".RemoteSCADAHost." & TempRemoteSCADAHost) Then
                    ' The key is normalised and the value is the original entry. A duplicate
                    ' normalised key keeps the first entry and does not throw.
                    m_NetworkNodesAsRemoteSCADAHost.Add(TempNodeName & ".RemoteSCADAHost." & TempRemoteSCADAHost, TempNetworkNode)
                End If
            Next
        End SyncLock
        ' Init runs after the name and the node map are set here. In the deserializing constructor
        ' it runs first, so the stored values there override whatever Init assigns.
        Init()
    End Sub

#End Region ' Class Constructor

#Region " Serialization "

    'ConstructorSDoc: This call recreates a ClassAlarmDB instance.
    'ConstructorSDoc: Info contains the serialized data.
    'ConstructorSDoc: Context contains the serialization context.

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New()

        Try
            ' Init runs before any read, so a field missing from an older saved version keeps the
            ' value Init gives it.
            Init()
            ' The stored version number gates every later read. If it is below 1, no fields are
            ' loaded, but the tag processing and flag raising below still run.
            Dim TempInt As Integer = info.GetInt32("AlarmDBVersionNumber")
            If TempInt >= 1 Then
                Dim i, TempCount As Integer
                Dim tempstr As String
                Dim tempcol As Collections.Generic.List(Of Object)
                m_Name = info.GetString("DBName")
                TempCount = info.GetInt32("NetworkNodeCount")
                ' A count of 0 makes ReDim produce an empty array, and the map rebuild that
                ' follows then yields no entries.
                ReDim m_NetworkNodes(TempCount - 1)
                For i = 0 To TempCount - 1
                    m_NetworkNodes(i) = info.GetString("NetworkNode" + i.ToString("0"))
                Next

                ' The map is rebuilt from the loaded nodes with exactly the same parsing rules as
                ' the public constructor.
                SyncLock m_NetworkNodesAsRemoteSCADAHost
                    m_NetworkNodesAsRemoteSCADAHost.Clear()
                    For Each tempstr In m_NetworkNodes
                        Dim TempNodeName, TempRemoteSCADAHost As String
                        TempRemoteSCADAHost = ""
                        If tempstr.StartsWith("RemoteSCADAHosting.") Then
                            Dim TempString1 As String = tempstr.Remove(0, 19)
                            Dim Counter1 As Integer = TempString1.IndexOf(".RemoteSCADAHost.")
                            If Counter1 < 1 Then Continue For
                            TempNodeName = TempString1.Remove(Counter1)
                            TempRemoteSCADAHost = TempString1.Remove(0, Counter1 + 17)
                        Else
                            TempNodeName = tempstr
                            TempRemoteSCADAHost = ""
                        End If
                        'At this point TempNodeName = "LocalNodeName", and the TempRemoteSCADAHost = "RemoteSCADAHostNodeName".
                        'There is a RemoteSCADAHost if and only if TempRemoteSCADAHost IsNot "".
                        If Not m_NetworkNodesAsRemoteSCADAHost.ContainsKey(TempNodeName & ".RemoteSCADAHost." & TempRemoteSCADAHost) Then
                            m_NetworkNodesAsRemoteSCADAHost.Add(TempNodeName & ".RemoteSCADAHost." & TempRemoteSCADAHost, tempstr)
                        End If
                    Next
                End SyncLock

                ' These inclusion filters are present in every saved version from 1 onward. ROC
                ' alarms were added only at version 3.
                m_IncludeActiveAlarm = info.GetBoolean("IncludeActiveAlarm")
                m_IncludeNotActiveAlarm = info.GetBoolean("IncludeNotActiveAlarm")
                m_IncludeActiveAckedAlarm = info.GetBoolean("IncludeActiveAckedAlarm")
                m_IncludeNotActiveAckedAlarm = info.GetBoolean("IncludeNotActiveAckedAlarm")
                m_IncludeSystemAlarm = info.GetBoolean("IncludeSystemAlarm")
                m_IncludeOPCAlarm = info.GetBoolean("IncludeOPCAlarm")
                m_IncludeTagClientAlarm = info.GetBoolean("IncludeTagClientAlarm")
                m_IncludeHighHighAlarm = info.GetBoolean("IncludeHighHighAlarm")
                m_IncludeHighAlarm = info.GetBoolean("IncludeHighAlarm")
                m_IncludeLowAlarm = info.GetBoolean("IncludeLowAlarm")
                m_IncludeLowLowAlarm = info.GetBoolean("IncludeLowLowAlarm")
                m_IncludeDigitalAlarm = info.GetBoolean("IncludeDigitalAlarm")
                ' For older data IncludeROCAlarm keeps the value it got from Init.
                If TempInt >= 3 Then
                    m_IncludeROCAlarm = info.GetBoolean("IncludeROCAlarm")
                End If
                m_MinPriority = info.GetInt32("MinPriority")
                m_MaxPriority = info.GetInt32("MaxPriority")

                ' Each group is added to m_colAlarmGroups keyed by its own name. A sorted copy is
                ' also kept in m_AlarmGroups as an array.
                TempCount = info.GetInt32("AlarmGroupCount")
                tempcol = New Collections.Generic.List(Of Object)
                m_colAlarmGroups.Clear()
                For i = 0 To TempCount - 1
                    tempstr = info.GetString("AlarmGroup" + i.ToString("0"))
                    m_colAlarmGroups.Add(tempstr, tempstr)
                    tempcol.Add(tempstr)
                Next
                ' Example: stored groups "B", "A" produce m_AlarmGroups = {"A", "B"}. With no
                ' groups, ReDim(-1) gives an empty array instead of Nothing.
                If tempcol.Count > 0 Then
                    tempcol.Sort()
                    ReDim m_AlarmGroups(tempcol.Count - 1)
                    tempcol.CopyTo(m_AlarmGroups, 0)
                Else
                    ReDim m_AlarmGroups(-1)
                End If

                m_LoggingActive = info.GetBoolean("LoggingActive")
                m_UseTagValueToActivateLogging = info.GetBoolean("UseTagValueToActivateLogging")
                m_TagForActivateLogging = info.GetString("TagForActivateLogging")
                m_RemoveOldData = info.GetBoolean("RemoveOldData")
                m_RemoveOldDataDays = info.GetInt32("RemoveOldDataDays")
                m_LogToCSV = info.GetBoolean("LogToCSV")
                m_AppendDateToCSVFileName = info.GetBoolean("AppendDateToCSVFileName")
                m_AppendHourToCSVFileName = info.GetBoolean("AppendHourToCSVFileName")
                m_AppendMinuteToCSVFileName = info.GetBoolean("AppendMinuteToCSVFileName")
                m_PathForCSVFileName = info.GetString("PathForCSVFileName")
                m_UseTagValueToChangePathForCSVFileName = info.GetBoolean("UseTagValueToChangePathForCSVFileName")
                m_TagForPathForCSVFileName = info.GetString("TagForPathForCSVFileName")
                m_CSVFileName = info.GetString("CSVFileName")
                m_UseTagValueToChangeCSVFileName = info.GetBoolean("UseTagValueToChangeCSVFileName")
                m_TagForCSVFileName = info.GetString("TagForCSVFileName")
                m_LogToDB = info.GetBoolean("LogToDB")

                ' The provider is stored as an Integer and cast back to the enum. The raw number
                ' is also kept in m_SavedProviderNumber.
                Dim TempProvider As Integer = info.GetInt32("DBProvider")
                m_DBProvider = CType(TempProvider, DBProviderTypes)

                ' The loaded version and provider number are remembered alongside the live
                ' settings.
                m_SavedVersionNumber = TempInt
                m_SavedProviderNumber = TempProvider
                m_DBServerName = info.GetString("DBServerName")
                m_DatabaseName = info.GetString("DatabaseName")
                m_TableName = info.GetString("TableName")
                m_UseWinNTAuthentication = info.GetBoolean("UseWinNTAuthentication")
                m_DBUserName = info.GetString("DBUserName")
                ' From version 5 on, the password is stored encrypted and is decrypted with
                ' ClassSecEncrypt. Older data holds it unencrypted.
                If TempInt >= 5 Then
                    Dim tempenc As New ClassSecEncrypt("YOUR_ENCRYPTION_KEY")
                    Dim TempString1 = info.GetString("DBPassword")
                    m_DBPassword = tempenc.DecryptData(TempString1)
                Else
                    m_DBPassword = info.GetString("DBPassword")
                End If
                m_UseTagValueForDBServerName = info.GetBoolean("UseTagValueForDBServerName")
                m_TagForDBServerName = info.GetString("TagForDBServerName")
                m_UseTagValueForDatabaseName = info.GetBoolean("UseTagValueForDatabaseName")
                m_TagForDatabaseName = info.GetString("TagForDatabaseName")
                m_UseTagValueForTableName = info.GetBoolean("UseTagValueForTableName")
                m_TagForTableName = info.GetString("TagForTableName")
            End If
            ' Each later version block adds fields on top of the previous ones, so data saved at
            ' version 10 reads every block up to and including 10.
            If TempInt >= 2 Then
                m_IncludeTagEvents = info.GetBoolean("IncludeTagEvents")
                m_IncludeOperatorEvents = info.GetBoolean("IncludeOperatorEvents")
            End If
            If TempInt >= 4 Then
                m_LogOneRecordPerAlarm = info.GetBoolean("LogOneRecordPerAlarm")
            End If
            ' Port fields missing from older data keep the defaults set by Init.
            If TempInt >= 6 Then
                m_MongoDBPort = info.GetInt32("MongoDBPort")
                m_CassandraPort = info.GetInt32("CassandraPort")
                m_PostgreSQLPort = info.GetInt32("PostgreSQLPort")
            End If
            If TempInt >= 7 Then
                m_SQLServerPort = info.GetInt32("SQLServerPort")
                m_OraclePort = info.GetInt32("OraclePort")
                m_mySQLPort = info.GetInt32("mySQLPort")
                m_MariaDBPort = info.GetInt32("MariaDBPort")

            End If
            If TempInt >= 8 Then
                m_InfluxDBPort = info.GetInt32("InfluxDBPort")
            End If
            If TempInt >= 9 Then
                m_ConnectTimeout = info.GetInt32("ConnectTimeout")
            End If
            If TempInt >= 10 Then
                m_WebHistoryTimeOffset = info.GetInt32("WebHistoryTimeOffset")
            End If
            If TempInt >= 11 Then
                m_DateTimeFieldHighRes = info.GetBoolean("DateTimeFieldHighRes")
            End If
            If TempInt >= 12 Then
                m_OracleUseTNSNamesFile = info.GetBoolean("OracleUseTNSNamesFile")
                m_OracleTNSNamesFolder = info.GetString("OracleTNSNamesFolder")

            End If
            If TempInt >= 13 Then
                m_MongoDBSrv = info.GetBoolean("MongoDBSrv")
            End If
            If TempInt >= 14 Then
                m_EnableSSL = info.GetBoolean("EnableSSL")
                m_SSLCertificate = info.GetString("SSLCertificate")
                m_SSLKey = info.GetString("SSLKey")
            End If
            ' The SSL mode, like the provider, is stored as an Integer and cast back to its enum.
            If TempInt >= 15 Then
                Dim TempField As Integer = info.GetInt32("MySQLSSLMode")
                m_MySQLSSLMode = CType(TempField, ClassOASProperties.MySQLSSLModes)
            End If
            If TempInt >= 16 Then
                m_TrustServerCertificate = info.GetBoolean("TrustServerCertificate")
            End If
            ' Version 17 adds the InfluxDB version, bucket, org, URL and token, and also the
            ' generic Url and SecretKey.
            If TempInt >= 17 Then
                Dim TempField As Integer = info.GetInt32("InfluxDBVersion")
                m_InfluxDBVersion = CType(TempField, ClassOASProperties.VersionTypes)
                m_InfluxDBBucket = info.GetString("InfluxDBBucket")
                m_InfluxDBOrg = info.GetString("InfluxDBOrg")
                m_InfluxDBUrl = info.GetString("InfluxDBUrl")
                m_InfluxDBToken = info.GetString("InfluxDBToken")

                m_Url = info.GetString("Url")
                m_SecretKey = info.GetString("SecretKey")

            End If
            If TempInt >= 18 Then
                m_Cluster = info.GetString("Cluster")
                m_AccessKey = info.GetString("AccessKey")
                m_AmazonRegion = info.GetString("AmazonRegion")
                m_RedshiftPort = info.GetInt32("RedshiftPort")
            End If
            ' The same OS-specific swap of the default CSV root as in the public constructor,
            ' applied after the stored path has been loaded.
            If OASSystem.LinuxOS Then
                If m_PathForCSVFileName = "C:\" Then
                    m_PathForCSVFileName = "/home/"
                End If
            ElseIf OASSystem.WinOS Then
                If m_PathForCSVFileName = "/home/" Then
                    m_PathForCSVFileName = "C:\"
                End If
            End If

            ' These calls run only after all fields are loaded, so they see the restored tag names
            ' and Use* switches.
            ProcessTagValueToActivateLogging()
            ProcessTagValueToChangePathForCSVFileName()
            ProcessTagTagValueToChangeCSVFileName()
            ProcessTagValueForDBServerName()
            ProcessTagValueForDatabaseName()
            ProcessTagValueForTableName()

            ' Raises LoggingActive so that listeners pick up the restored state.
            PropertyChanged("LoggingActive")
            SendAllParameters = True
            ' Both change flags are forced on regardless of provider, so either routine family
            ' rebuilds its connection from the restored settings.
            AlarmDBConnParameterHasChanged_45 = True
            AlarmDBConnParameterHasChanged_Local = True
        Catch ex As Exception
            ' A failing read, for example a key missing from the data, stops loading at that
            ' point. Fields read before it keep their values, the remaining ones keep Init
            ' defaults, and the error is only logged when logging is enabled.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmDB: New: Main Exception: " + ex.Message)
        End Try
    End Sub

#End Region ' Serialization
End Class
#End Region ' ClassAlarmDB
