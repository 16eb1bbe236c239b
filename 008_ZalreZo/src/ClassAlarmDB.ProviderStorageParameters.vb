' Holds the connection settings of an alarm database object for several database servers. These
' are ports, Oracle TNS file options, the InfluxDB version, bucket, organisation, URL and token,
' and a group of URL, key, cluster and region strings. Every setter follows one sequence: compare
' the new value with the stored field, store it, call PropertyChanged with the property's name,
' and only on a real change set SendAllParameters and one connection-refresh flag. The flag is
' chosen from m_DBProvider and the shared FENREVELAlarmLog.UseOracle45Routines_AlarmDB switch,
' both read at the moment of the set. These setters never set SendAllParameters or either refresh
' flag to False, so a later unchanged set never lowers them.
Partial Public Class ClassAlarmDB
    Implements System.Runtime.Serialization.ISerializable


#Region "Private Attributes"

    '================================================================================
    '*** SECTION WHERE WE OBSERVE ANY PROPERTY CHANGE ! 
    '*** So take attention to add Screens Refresh & dB Reload with parameters
    '================================================================================


#Region "MongoDB"

#Region "Storage Parameters"

#Region "Shared by SQLxx Servers & MongoDB"


    ''' <summary>
    ''' The setter accepts any Integer. Zero, negative numbers and values above 65535 are stored and
    ''' treated as a real change like any valid port, because nothing here checks the range.
    ''' </summary>
    Public Property MongoDBPort() As Integer
        Get
            ' Returns the backing field as stored, with no conversion or defaulting, so before the
            ' first set it returns the field's initial value.
            Return m_MongoDBPort
        End Get
        Set(ByVal value As Integer)

            ' The old value has to be compared before the assignment below. Once stored, the two
            ' would always match and no change would ever be detected.
            Dim PropertyHasChanged = False
            ' Plain Integer comparison. For example, with 1000 stored, setting 1000 leaves
            ' PropertyHasChanged False and only PropertyChanged runs; setting 1001 makes it True
            ' and leads to the resend and refresh flags below.
            If m_MongoDBPort <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            ' The value is stored and PropertyChanged is raised on every set, even when the value
            ' is the same. Only SendAllParameters and the refresh flags depend on a real change.
            m_MongoDBPort = value
            ' PropertyChanged runs before SendAllParameters and the refresh flags are updated, so
            ' anything it does synchronously still sees their values from before this set. The
            ' name is a literal string, which renaming the property would not update.
            PropertyChanged("MongoDBPort")

            ' For an unchanged value the setter ends here, so writing an unchanged port back from
            ' a form leaves SendAllParameters and both refresh flags exactly as they were.
            If PropertyHasChanged Then
                ' These setters only ever set this to True, so repeated changes leave it True
                ' rather than toggling it.
                SendAllParameters = True '< 0 = Non Serialisé

                ' Providers in this list get the _45 refresh flag. Oracle is in this group only
                ' while FENREVELAlarmLog.UseOracle45Routines_AlarmDB is True; otherwise it falls to
                ' the branch below. VB And and Or evaluate both sides, so the static flag is read
                ' on every real change whatever the provider. The choice follows the provider
                ' selected now, not the one this port belongs to. For example, changing
                ' MongoDBPort while SQLServer is selected raises the _Local flag.
                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    ' Example: with PostgreSQL selected, changing MongoDBPort from 1000 to 1001
                    ' sets AlarmDBConnParameterHasChanged_45 to True and leaves
                    ' AlarmDBConnParameterHasChanged_Local untouched. The two flags are
                    ' independent, so a True left in the other one by an earlier set stays True.
                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    ' A provider that appears in neither list raises no refresh flag at all; only
                    ' SendAllParameters is set for it. A new provider value must be added to one
                    ' of the two lists in every setter, or its connection will not be refreshed.
                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set
    End Property
#End Region

#Region "Cassandra"

    ''' <summary>
    ''' Follows the same sequence as MongoDBPort for an Integer port: no range check, change
    ''' detection by value, then the resend flag and one refresh flag chosen from the provider
    ''' selected at the time of the set.
    ''' </summary>
    Public Property CassandraPort() As Integer
        Get
            Return m_CassandraPort
        End Get
        Set(ByVal value As Integer)

            ' This must be taken before m_CassandraPort is overwritten.
            Dim PropertyHasChanged = False
            ' For example, with 5 stored, setting 5 raises nothing, while setting 6 raises
            ' SendAllParameters and, for a listed provider, one refresh flag.
            If m_CassandraPort <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_CassandraPort = value
            ' Called on every set, unchanged ones included, so its call alone does not mean the
            ' value differs; only PropertyHasChanged carries that.
            PropertyChanged("CassandraPort")

            If PropertyHasChanged Then
                ' This is set ahead of the provider test, so on a real change it becomes True
                ' whatever the provider. Only the refresh flag below depends on the provider.
                SendAllParameters = True '< 0 = Non Serialisé

                ' With Cassandra selected, a changed CassandraPort takes this branch. With Oracle
                ' selected and UseOracle45Routines_AlarmDB True it takes it too, because the first
                ' parenthesised test is then True.
                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    ' Example: with Oracle selected and UseOracle45Routines_AlarmDB False, the
                    ' first test is False and the Oracle test here is True, so only
                    ' AlarmDBConnParameterHasChanged_Local becomes True.
                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set

    End Property
#End Region

#Region "PostgreSQL"

    ''' <summary>
    ''' PostgreSQLPort uses the same sequence; the port is stored exactly as given, with no range
    ''' check.
    ''' </summary>
    Public Property PostgreSQLPort() As Integer
        Get
            Return m_PostgreSQLPort
        End Get
        Set(ByVal value As Integer)

            ' This must be taken before m_PostgreSQLPort is overwritten.
            Dim PropertyHasChanged = False
            ' Example: with 0 stored, setting -1 counts as a change, so a negative port raises the
            ' resend and refresh flags just like a valid one.
            If m_PostgreSQLPort <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_PostgreSQLPort = value
            PropertyChanged("PostgreSQLPort")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    ' With PostgreSQL selected this branch runs, so a changed PostgreSQLPort
                    ' raises the _45 flag.
                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set
    End Property
#End Region

#Region "SQLServer"

    ''' <summary>
    ''' SQLServerPort uses the same compare, store, notify and flag sequence as the other ports.
    ''' </summary>
    Public Property SQLServerPort() As Integer
        Get
            Return m_SQLServerPort
        End Get
        Set(ByVal value As Integer)

            ' This must be taken before m_SQLServerPort is overwritten.
            Dim PropertyHasChanged = False
            If m_SQLServerPort <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_SQLServerPort = value
            PropertyChanged("SQLServerPort")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    ' Example: with SQLServer selected and SQLServerPort changed from 1000 to
                    ' 1001, every term of the first test is False. The second test matches
                    ' SQLServer, so AlarmDBConnParameterHasChanged_Local becomes True.
                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set
    End Property
#End Region

#Region "Oracle"
    ''' <summary>
    ''' With Oracle selected, the flag a changed OraclePort raises depends on
    ''' UseOracle45Routines_AlarmDB at the moment of the set. If that switch changes afterwards, the
    ''' flag already raised is not moved to the other one.
    ''' </summary>
    Public Property OraclePort() As Integer

        Get
            Return m_OraclePort
        End Get
        Set(ByVal value As Integer)

            ' This must be taken before m_OraclePort is overwritten.
            Dim PropertyHasChanged = False
            If m_OraclePort <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_OraclePort = value
            PropertyChanged("OraclePort")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé 

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored independently of OracleTNSNamesFolder; setting either property neither reads nor
    ''' changes the other.
    ''' </summary>
    Public Property OracleUseTNSNamesFile() As Boolean

        Get
            Return m_OracleUseTNSNamesFile
        End Get
        Set(ByVal value As Boolean)

            ' True to False and False to True both count as a change; setting the same value again
            ' raises no flag.
            Dim PropertyHasChanged = False
            If m_OracleUseTNSNamesFile <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_OracleUseTNSNamesFile = value
            PropertyChanged("OracleUseTNSNamesFile")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' This is the only setter here that rewrites its input before storing it, so the getter can
    ''' return a shorter string than the one last assigned.
    ''' </summary>
    Public Property OracleTNSNamesFolder() As String
        Get
            ' Returns the value after normalisation. For instance, after "C:\ora\" is assigned,
            ' this returns "C:\ora".
            Return m_OracleTNSNamesFolder
        End Get
        Set(ByVal value As String)

            ' A Nothing value throws on EndsWith here, before anything is stored or flagged. Only
            ' one trailing separator is dropped, so a folder ending in two separators keeps one.
            ' This step runs first so that "...\tnsnames.ora\" still reaches the file-name check
            ' below.
            If value.EndsWith(IO.Path.DirectorySeparatorChar) Then
                ' Drops only the last character. A value made of a single separator becomes an
                ' empty string, and an empty string is left alone because EndsWith is False for
                ' it. Only DirectorySeparatorChar is tested, so a trailing alternative separator
                ' stays.
                value = value.Remove(value.Length - 1, 1)
            End If
            ' ToLower makes the file-name match ignore case. Because the separator is part of the
            ' match, a name like "mytnsnames.ora" with no separator before it is left alone.
            If value.ToLower.EndsWith(IO.Path.DirectorySeparatorChar & "tnsnames.ora") Then
                ' 13 is the separator plus the 12 characters of "tnsnames.ora". For example, with
                ' a backslash separator, "C:\oracle\admin\tnsnames.ora" (28 characters) becomes
                ' "C:\oracle\admin" (15 characters).
                value = value.Remove(value.Length - 13, 13)
            End If


            ' The comparison uses the normalised value. So "C:\oracle\admin\" and
            ' "C:\oracle\admin\tnsnames.ora" both count as no change against a stored
            ' "C:\oracle\admin", and neither raises a resend or a refresh.
            Dim PropertyHasChanged = False
            ' Worked example: "D:\ora\TNSNAMES.ORA" is 19 characters and its lower-cased copy ends
            ' with "\tnsnames.ora", so 13 characters are removed and "D:\ora" is compared. A value
            ' of exactly "\tnsnames.ora" becomes an empty string, and "tnsnames.ora" with no
            ' separator stays unchanged. VB's string <> treats Nothing and an empty string as
            ' equal.
            If m_OracleTNSNamesFolder <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            ' The normalised value is what gets stored, so reading the property back gives
            ' "D:\ora" even after "D:\ora\TNSNAMES.ORA" was assigned.
            m_OracleTNSNamesFolder = value
            PropertyChanged("OracleTNSNamesFolder")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    ' The branch follows the provider selected now, so a changed TNS folder raises
                    ' the _45 flag while MongoDB or another listed provider is selected.
                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set
    End Property

#End Region

#Region "MySQL"

    ''' <summary>
    ''' mySQLPort stores any Integer as given and raises flags only when the value differs from the
    ''' stored one.
    ''' </summary>
    Public Property mySQLPort() As Integer
        Get
            Return m_mySQLPort
        End Get
        Set(ByVal value As Integer)

            ' This must be taken before m_mySQLPort is overwritten.
            Dim PropertyHasChanged = False
            ' For example, with 1000 stored, assigning 1000 again raises nothing, while assigning
            ' 1002 raises the resend flag and one refresh flag.
            If m_mySQLPort <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_mySQLPort = value
            PropertyChanged("mySQLPort")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    ' With mySQL selected this branch runs, so a changed mySQLPort raises only the
                    ' _Local flag. If PostgreSQL is selected at that moment, the same change
                    ' raises the _45 flag instead.
                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set
    End Property
#End Region

#Region "MariaDB"

    ''' <summary>
    ''' MariaDBPort follows the same sequence with no range check on the port.
    ''' </summary>
    Public Property MariaDBPort() As Integer
        Get
            Return m_MariaDBPort
        End Get
        Set(ByVal value As Integer)

            ' This must be taken before m_MariaDBPort is overwritten.
            Dim PropertyHasChanged = False
            ' The comparison reads the field before the assignment below, so the order of these
            ' steps decides whether a change is seen at all.
            If m_MariaDBPort <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_MariaDBPort = value
            PropertyChanged("MariaDBPort")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    ' With MariaDB selected, a changed MariaDBPort lands here and sets the _45
                    ' flag.
                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set
    End Property
#End Region

#Region "InfluxDB"

    ''' <summary>
    ''' InfluxDBPort follows the same sequence as the other Integer ports.
    ''' </summary>
    Public Property InfluxDBPort() As Integer
        Get
            Return m_InfluxDBPort
        End Get
        Set(ByVal value As Integer)

            Dim PropertyHasChanged = False
            ' Example: with 0 stored, setting 0 raises nothing, while setting 1 raises
            ' SendAllParameters and one refresh flag.
            If m_InfluxDBPort <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_InfluxDBPort = value
            PropertyChanged("InfluxDBPort")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The value is enum-typed and &lt;&gt; compares underlying values. Any value of the type is
    ''' stored without validation, including a number cast to the type that no named member has.
    ''' </summary>
    Public Property InfluxDBVersion() As ClassFENREVELProperties.VersionTypes
        Get
            Return m_InfluxDBVersion
        End Get
        Set(ByVal value As ClassFENREVELProperties.VersionTypes)

            ' This must be taken before m_InfluxDBVersion is overwritten.
            Dim PropertyHasChanged = False
            ' Switching between two different members counts as a change; assigning the member
            ' already stored does not.
            If m_InfluxDBVersion <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_InfluxDBVersion = value
            PropertyChanged("InfluxDBVersion")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The bucket string is stored as given, with no trimming, case change or normalisation.
    ''' </summary>
    Public Property InfluxDBBucket() As String
        Get
            Return m_InfluxDBBucket
        End Get
        Set(ByVal value As String)

            Dim PropertyHasChanged = False
            ' VB's string <> treats Nothing and an empty string as equal, so going from an empty
            ' bucket to Nothing raises no flag. A trailing space, by contrast, makes two values
            ' differ and counts as a change.
            If m_InfluxDBBucket <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_InfluxDBBucket = value
            PropertyChanged("InfluxDBBucket")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' InfluxDBOrg is stored as given and follows the same string rules as InfluxDBBucket.
    ''' </summary>
    Public Property InfluxDBOrg() As String
        Get
            Return m_InfluxDBOrg
        End Get
        Set(ByVal value As String)

            Dim PropertyHasChanged = False
            ' Example: with "" stored, setting Nothing is no change; with "a" stored, setting "a "
            ' is a change and raises the flags.
            If m_InfluxDBOrg <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_InfluxDBOrg = value
            PropertyChanged("InfluxDBOrg")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The URL is stored without normalisation, unlike OracleTNSNamesFolder. The same address with
    ''' and without a trailing slash are different values, and switching between them raises the
    ''' flags.
    ''' </summary>
    Public Property InfluxDBUrl() As String
        Get
            Return m_InfluxDBUrl
        End Get
        Set(ByVal value As String)

            Dim PropertyHasChanged = False
            If m_InfluxDBUrl <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_InfluxDBUrl = value
            PropertyChanged("InfluxDBUrl")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The token is held as a plain String and returned unchanged by the getter; changing it
    ''' follows the same flag rules as the other settings.
    ''' </summary>
    Public Property InfluxDBToken() As String
        Get
            Return m_InfluxDBToken
        End Get
        Set(ByVal value As String)

            ' Compared with the same string rules as the other InfluxDB strings, so Nothing and an
            ' empty token count as equal.
            Dim PropertyHasChanged = False
            ' This must be taken before m_InfluxDBToken is overwritten.
            If m_InfluxDBToken <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_InfluxDBToken = value
            PropertyChanged("InfluxDBToken")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    ' With InfluxDB selected, a changed token lands here and sets the _45 flag.
                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set
    End Property
#End Region

#Region "Firebase"
    ''' <summary>
    ''' Url is stored as given, with no trailing-separator handling, and follows the shared
    ''' change-then-flag sequence.
    ''' </summary>
    Public Property Url() As String
        Get
            Return m_Url
        End Get
        Set(ByVal value As String)

            Dim PropertyHasChanged = False
            ' Example: with "" stored, assigning Nothing is no change; assigning any non-empty
            ' string is one.
            If m_Url <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_Url = value
            PropertyChanged("Url")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    ' With Firebase selected, a changed Url takes this branch and raises the _45
                    ' flag.
                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set

    End Property


    ''' <summary>
    ''' SecretKey is stored as given and returned unchanged; a change raises the same resend and
    ''' refresh flags as any connection setting.
    ''' </summary>
    Public Property SecretKey() As String
        Get
            Return m_SecretKey
        End Get
        Set(ByVal value As String)

            Dim PropertyHasChanged = False
            ' Nothing and an empty string compare equal here, so clearing an already empty key
            ' raises no flag.
            If m_SecretKey <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_SecretKey = value
            PropertyChanged("SecretKey")


            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If

            End If
        End Set
    End Property
#End Region

#Region "DynamoDB"
    ''' <summary>
    ''' Cluster is stored as given and follows the shared change-then-flag sequence.
    ''' </summary>
    Public Property Cluster() As String
        Get
            Return m_Cluster
        End Get
        Set(ByVal value As String)

            Dim PropertyHasChanged = False
            ' Example: with "a" stored, assigning "b" raises SendAllParameters and one refresh
            ' flag chosen from the selected provider.
            If m_Cluster <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_Cluster = value
            PropertyChanged("Cluster")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' AccessKey is stored as given; like the other strings, only a value differing under VB string
    ''' comparison counts as a change.
    ''' </summary>
    Public Property AccessKey() As String
        Get
            Return m_AccessKey
        End Get
        Set(ByVal value As String)


            Dim PropertyHasChanged = False
            ' The comparison reads the old key before the assignment below; reversing these steps
            ' would make every set look unchanged.
            If m_AccessKey <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_AccessKey = value
            PropertyChanged("AccessKey")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' AmazonRegion is stored as given, with no case folding, so two spellings of a region that
    ''' differ in case are different values.
    ''' </summary>
    Public Property AmazonRegion() As String
        Get
            Return m_AmazonRegion
        End Get
        Set(ByVal value As String)

            Dim PropertyHasChanged = False
            ' Example: with "" stored, assigning Nothing is no change, while assigning any
            ' non-empty region is one.
            If m_AmazonRegion <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_AmazonRegion = value
            PropertyChanged("AmazonRegion")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé

                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set
    End Property
#End Region

#Region "Redshift"

    ''' <summary>
    ''' RedshiftPort follows the same sequence as the other Integer ports, with no range check.
    ''' </summary>
    Public Property RedshiftPort() As Integer
        Get
            Return m_RedshiftPort
        End Get
        Set(ByVal value As Integer)
            ' This must be taken before m_RedshiftPort is overwritten.
            Dim PropertyHasChanged = False
            ' Example: with 1000 stored, assigning 1001 raises the flags, while assigning 1000
            ' again does not.
            If m_RedshiftPort <> value Then ' property has real changed
                PropertyHasChanged = True
            End If

            m_RedshiftPort = value
            PropertyChanged("RedshiftPort")

            If PropertyHasChanged Then
                SendAllParameters = True '< 0 = Non Serialisé
                If (m_DBProvider = DBProviderTypes.Oracle And (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                        Or m_DBProvider = DBProviderTypes.MongoDB _
                        Or m_DBProvider = DBProviderTypes.Cassandra _
                        Or m_DBProvider = DBProviderTypes.PostgreSQL _
                        Or m_DBProvider = DBProviderTypes.MariaDB _
                        Or m_DBProvider = DBProviderTypes.SQLite _
                        Or m_DBProvider = DBProviderTypes.InfluxDB _
                        Or m_DBProvider = DBProviderTypes.Firebase _
                        Or m_DBProvider = DBProviderTypes.Redshift _
                        Then

                    ' Redshift is in the first list, so with Redshift selected a changed
                    ' RedshiftPort raises the _45 flag.
                    AlarmDBConnParameterHasChanged_45 = True 'to refresh connection
                ElseIf (m_DBProvider = DBProviderTypes.Oracle And Not (FENREVELAlarmLog.UseOracle45Routines_AlarmDB)) _
                    Or m_DBProvider = DBProviderTypes.mySQL _
                    Or m_DBProvider = DBProviderTypes.SQLServer _
                    Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE _
                    Then

                    ' Example: with SQLServerDesktop_MDSE selected, a changed RedshiftPort raises
                    ' the _Local flag, because the flag follows the selected provider and not the
                    ' property being set.
                    AlarmDBConnParameterHasChanged_Local = True 'to refresh connection
                End If
            End If
        End Set

    End Property

#End Region
#End Region

#End Region
#End Region

    '*** To allow serializing definitely all parameters

End Class
