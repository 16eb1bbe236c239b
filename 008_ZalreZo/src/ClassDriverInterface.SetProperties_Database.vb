' Applies one named database setting to the driver by matching the property name against a fixed
' set of strings and storing the value in the matching private field. Most values are assigned as
' given, while provider, MySQL SSL mode and InfluxDB version arrive as text and are mapped to enum
' members. A name or enum text that matches no case is ignored, so the earlier value stays in
' place. Each call handles one property, so a full configuration takes one call per property.
Imports System.Runtime.Serialization

Partial Public Class ClassDriverInterface
    Implements ISerializable, IDriverInterface

#Region " Old DBServer Properties "

#Region " Server "

#End Region

#Region " Ports "
#End Region

#Region " Version "
#End Region

#Region " URL's "
#End Region

#Region " Ports "

#End Region
#Region " Database "
#End Region

#Region " Security "
#End Region

#Region " Timeouts "
#End Region

#Region " Writeable "
#End Region

#End Region

#Region " Database "

    ''' <summary>
    ''' Dispatches on PropertyName with exact, case-sensitive string matches, so "dbprovider" would
    ''' not match "DBProvider" and the call would change nothing.
    ''' </summary>
    Private Sub SetProperties_Database(PropertyName As String, Value As Object, Version As Integer)
        Select Case PropertyName
            Case "DBProvider"
                ' Several spellings map to one provider: the spaced display form, the underscore
                ' form and, for some, a compact form. For example, "MS Access", "MS_x_Access" and
                ' "MSAccess" all give MS_x_Access, and text matching no case keeps the previous
                ' provider.
                Select Case CStr(Value)
                    Case "SQL Server", "SQL_x_Server"
                        m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.SQL_x_Server
                    Case "Oracle"
                        m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.Oracle
                    Case "mySQL"
                        m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.mySQL
                    Case "Cassandra"
                        m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.Cassandra
                    Case "PostgreSQL"
                        m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.PostgreSQL
                    Case "MariaDB"
                        m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.MariaDB
                    Case "SQLite"
                        m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.SQLite
                    Case "MongoDB"
                        m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.MongoDB
                    Case "InfluxDB"
                        m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.InfluxDB
                    Case "Firebase"
                        m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.Firebase
                    Case "SQL Server MDSE", "SQL_x_Server_x_MDSE", "SQLServerDesktop_MDSE"
                        m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.SQL_x_Server_x_MDSE
                    Case "MS Access", "MS_x_Access", "MSAccess"
                        m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.MS_x_Access
                    Case "ODBC"
                        m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.ODBC
                    Case "Redshift"
                        m_DBProvider = ClassFENREVELProperties.DriverDBProviderTypes.Redshift
                End Select
            Case "DBServerName"
                ' The Object value is assigned straight to the field, so any conversion to the
                ' field's declared type happens implicitly here, and a value that cannot be
                ' converted raises an InvalidCastException.
                m_DBServerName = Value
            Case "UseTagValueForDBServerName"
                m_UseTagValueForDBServerName = Value
            Case "TagForDBServerName"
                m_TagForDBServerName = Value
            Case "DBEnableSSL"
                m_DBEnableSSL = Value
            Case "DBSSLCertificate"
                m_DBSSLCertificate = Value
            Case "DBSSLKey"
                m_DBSSLKey = Value
            Case "MySQLSSLMode"
                ' Only the exact texts "None", "Preferred" and "Required" are accepted; any other
                ' text leaves m_MySQLSSLMode unchanged.
                Select Case CStr(Value)
                    Case "None"
                        m_MySQLSSLMode = ClassFENREVELProperties.MySQLSSLModes.None
                    Case "Preferred"
                        m_MySQLSSLMode = ClassFENREVELProperties.MySQLSSLModes.Preferred
                    Case "Required"
                        m_MySQLSSLMode = ClassFENREVELProperties.MySQLSSLModes.Required
                End Select
            Case "CassandraPort"
                m_CassandraPort = Value
            Case "PostgreSQLPort"
                m_PostgreSQLPort = Value
            Case "SQLServerPort"
                m_SQLServerPort = Value
            Case "OraclePort"
                m_OraclePort = Value
            Case "mySQLPort"
                m_mySQLPort = Value
            Case "MariaDBPort"
                m_MariaDBPort = Value
            Case "MongoDBPort"
                m_MongoDBPort = Value
            Case "InfluxDBPort"
                m_InfluxDBPort = Value
            Case "InfluxDBVersion"
                ' ToUpper makes the match case-insensitive, and index digits are also accepted.
                ' For example, "v2" becomes "V2" and selects V2, "0" selects V1, and "3" matches
                ' nothing and keeps the current version.
                Select Case CStr(Value).ToUpper
                    Case "V1", "0"
                        m_InfluxDBVersion = ClassFENREVELProperties.VersionTypes.V1
                    Case "V2", "1"
                        m_InfluxDBVersion = ClassFENREVELProperties.VersionTypes.V2
                End Select
            Case "InfluxDBUrl"
                m_InfluxDBUrl = Value
            Case "InfluxDBBucket"
                m_InfluxDBBucket = Value
            Case "InfluxDBOrg"
                m_InfluxDBOrg = Value
            Case "InfluxDBToken"
                m_InfluxDBToken = Value
            Case "Url"
                m_Url = Value
            Case "SecretKey"
                m_SecretKey = Value
            Case "AmazonRegion"
                ' An empty string is skipped so that a blank region cannot overwrite one already
                ' set, and because CStr(Nothing) returns an empty string, Nothing is skipped as
                ' well.
                Select Case CStr(Value)
                    Case ""
                    Case Else
                        m_AmazonRegion = Value
                End Select
            Case "Cluster"
                m_Cluster = Value
            Case "AccessKey"
                m_AccessKey = Value
            Case "RedshiftPort"
                m_RedshiftPort = Value
            ' The TNS names flag and the folder are set by separate calls, so their order does not
            ' matter to this method.
            Case "OracleUseTNSNamesFile"
                m_OracleUseTNSNamesFile = Value
            Case "OracleTNSNamesFolder"
                m_OracleTNSNamesFolder = Value
            Case "DatabaseName"
                m_DatabaseName = Value
            ' The tag flag and the tag name for the database name are stored independently, just
            ' like the pair used for the server name.
            Case "UseTagValueForDatabaseName"
                m_UseTagValueForDatabaseName = Value
            Case "TagForDatabaseName"
                m_TagForDatabaseName = Value
            Case "UseWinNTAuthentication"
                m_UseWinNTAuthentication = Value
            Case "DBUserName"
                m_DBUserName = Value
            Case "DBPassword"
                m_DBPassword = Value
            Case "TrustServerCertificate"
                m_TrustServerCertificate = Value
            ' Timeout values are stored with no range check, so zero or negative numbers are kept
            ' exactly as given.
            Case "DBConnectTimeout"
                m_DBConnectTimeout = Value
            Case "DBReconnectTime"
                m_DBReconnectTime = Value
            Case "DBTimeout"
                m_DBTimeout = Value
            Case "DisableWritingNullValues"
                m_DisableWritingNullValues = Value
            ' Like every other case, an unknown property name falls through the outer Select
            ' without error, so misspelled names are silently dropped.
            Case "AllowWrites"
                m_AllowWrites = Value
        End Select
    End Sub

#End Region

End Class
