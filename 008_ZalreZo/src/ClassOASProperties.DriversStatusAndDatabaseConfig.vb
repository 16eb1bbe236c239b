' Registers the default driver-interface properties for three groups: communication status
' outputs, database connection settings and failover status outputs. Each sub returns nothing and
' works only by calling the class's AddBool, AddStr, AddInt and AddEnum helpers, so its whole
' effect is the properties it appends, in call order. Most settings come as a pair: a checkbox,
' then a tag-name or value field whose Visible condition names that checkbox's key, so the field
' appears only once the box is checked. The Visible strings combine keys with |, & and ! and group
' them with parentheses, and they test either Key.IsChecked or Key.EnumMember.
Imports BrateRa.ClassProperty

Partial Public Class ClassOASProperties

    ''' <summary>
    ''' Adds twelve checkbox and tag-name pairs. The first two pairs show for six driver types, the
    ''' buffering pair for four of those six, and the remaining nine pairs (the counts, the times
    ''' and their reset) show for Modbus alone. Every checkbox defaults to False, so a new interface
    ''' starts with none of these outputs enabled.
    ''' </summary>
    Private Sub GetDefaultDriversCommStatusConfig(Version As Integer)
        ' The condition lists the drivers that offer this output. A driver added here must also be
        ' added to the Comm_BadTag condition on the next line, or the checkbox would show with no
        ' field for its tag.
        AddBool("Comm_Bad", "Comm Bad -->", "Will set a tag to true the driver interface is enabled and is in communication failure.", False, "Visible,Driver.Azure_x_IoT | Driver.Kafka | Driver.Modbus | Driver.MQTT | Driver.Snowflake | Driver.oBIX")
        ' The field repeats the driver list after Comm_Bad.IsChecked. Without that list, switching
        ' the interface to a driver outside it would hide the checkbox but leave this field
        ' showing if the box had been checked.
        AddStr("Comm_BadTag", "", "The Boolean Tag to set with the Comm Bad status.", ePropInputType.String, Visibility:="Visible,Comm_Bad.IsChecked & (Driver.Azure_x_IoT | Driver.Kafka | Driver.Modbus | Driver.MQTT | Driver.Snowflake | Driver.oBIX)")

        ' Uses the same six drivers as Comm_Bad. The good and bad outputs are separate keys, so
        ' either, both or neither can be assigned a tag.
        AddBool("Comm_Good", "Comm Good -->", "Will set a tag to true the driver interface is enabled and the communications is good.", False, "Visible,Driver.Azure_x_IoT | Driver.Kafka | Driver.Modbus | Driver.MQTT | Driver.Snowflake | Driver.oBIX")
        AddStr("Comm_GoodTag", "", "The Boolean Tag to set with the Comm Good status.", ePropInputType.String, Visibility:="Visible,Comm_Good.IsChecked & (Driver.Azure_x_IoT | Driver.Kafka | Driver.Modbus | Driver.MQTT | Driver.Snowflake | Driver.oBIX)")

        ' The list has four drivers, leaving out Modbus and oBIX, so those two offer only the good
        ' and bad states and not buffering.
        AddBool("Comm_Buffering", "Comm Buffering -->", "Will set a tag to true the driver interface is enabled and is in communications is in Store and Forward.", False, "Visible,Driver.Azure_x_IoT | Driver.Kafka | Driver.MQTT | Driver.Snowflake")
        ' The field's driver list must stay identical to the checkbox's four drivers above.
        AddStr("Comm_BufferingTag", "", "The Boolean Tag to set with the Comm Buffering status.", ePropInputType.String, Visibility:="Visible,Comm_Buffering.IsChecked & (Driver.Azure_x_IoT | Driver.Kafka | Driver.MQTT | Driver.Snowflake)")

        ' From here to the end of the sub, every checkbox and field is limited to Driver.Modbus.
        ' Per the help text, this count rises by one on each good-to-bad change. For example, a
        ' link that drops three times reads 3 until the reset tag from Comm_CountReset is raised.
        AddBool("Comm_BadCount", "Comm Bad Count -->", "Will set a tag with the driver interface Comm Bad Count." & vbCrLf & "The number of times the communications of the driver interface has transitioned from good to bad. Can be reset to 0 when tag defined to Comm Count Reset transition from false to true.", False, "Visible,Driver.Modbus")
        ' Unlike the bad and good state tags, the help text for this one and the counters below
        ' does not say Boolean, since it receives a number.
        AddStr("Comm_BadCountTag", "", "The Tag to set with the Comm Bad Count.", ePropInputType.String, Visibility:="Visible,Comm_BadCount.IsChecked & Driver.Modbus")

        ' Counts failed reads, not transitions. Ten failed polls during a single outage therefore
        ' give 10 here, while Comm_BadCount gives 1.
        AddBool("Comm_BadReadCount", "Comm Bad Read Count -->", "Will set a tag with the driver interface Comm Bad Read Count." & vbCrLf & "The number of communication reads from the device has failed for the driver interface. Can be reset to 0 when tag defined to Comm Count Reset transition from false to true.", False, "Visible,Driver.Modbus")
        AddStr("Comm_BadReadCountTag", "", "The Tag to set with the Comm Bad Read Count", ePropInputType.String, Visibility:="Visible,Comm_BadReadCount.IsChecked & Driver.Modbus")

        ' The help text gives the unit as seconds, so a link that has been bad for two and a half
        ' minutes reads 150.
        AddBool("Comm_BadTime", "Comm Bad Time -->", "Will set a tag with the driver interface Comm Bad Time." & vbCrLf & "The time in seconds the communications to the device has been bad. Can be reset to 0 when tag defined to Comm Count Reset transition from false to true.", False, "Visible,Driver.Modbus")
        AddStr("Comm_BadTimeTag", "", "The Tag to set with the Comm Bad Time.", ePropInputType.String, Visibility:="Visible,Comm_BadTime.IsChecked & Driver.Modbus")

        ' Counts failed writes separately from failed reads, so a device that accepts reads but
        ' rejects writes raises only this counter.
        AddBool("Comm_BadWriteCount", "Comm Bad Write Count -->", "Will set a tag with the driver interface Comm Bad Write Count." & vbCrLf & "The number of write failures to the device. Can be reset to 0 when tag defined to Comm Count Reset transition from false to true.", False, "Visible,Driver.Modbus")
        AddStr("Comm_BadWriteCountTag", "", "The Tag to set with the Comm Bad Write Count.", ePropInputType.String, Visibility:="Visible,Comm_BadWriteCount.IsChecked & Driver.Modbus")

        ' The mirror of Comm_BadCount: it counts bad-to-good changes. After one outage and
        ' recovery, both counts read 1.
        AddBool("Comm_GoodCount", "Comm Good Count -->", "Will set a tag with the driver interface Comm Good Count." & vbCrLf & "The number of times the communications of the driver interface has transitioned from bad to good. Can be reset to 0 when tag defined to Comm Count Reset transition from false to true.", False, "Visible,Driver.Modbus")
        AddStr("Comm_GoodCountTag", "", "The Tag to set with the Comm Good Count.", ePropInputType.String, Visibility:="Visible,Comm_GoodCount.IsChecked & Driver.Modbus")

        ' The good read and write counts below pair with the bad ones above, so the success rate
        ' of reads can be derived from both counts.
        AddBool("Comm_GoodReadCount", "Comm Good Read Count -->", "Will set a tag with the driver interface Comm Good Read Count." & vbCrLf & "The number of communication reads from the device has succeeded for the driver interface. Can be reset to 0 when tag defined to Comm Count Reset transition from false to true.", False, "Visible,Driver.Modbus")
        AddStr("Comm_GoodReadCountTag", "", "The Tag to set with the Comm Good Read Count.", ePropInputType.String, Visibility:="Visible,Comm_GoodReadCount.IsChecked & Driver.Modbus")

        ' Also in seconds, and cleared by the same reset tag as the counters.
        AddBool("Comm_GoodTime", "Comm Good Time -->", "Will set a tag with the driver interface Comm Good Time." & vbCrLf & "The time in seconds the communications to the device has been Good. Can be reset to 0 when tag defined to Comm Count Reset transition from false to true.", False, "Visible,Driver.Modbus")
        AddStr("Comm_GoodTimeTag", "", "The Tag to set with the Comm Good Time.", ePropInputType.String, Visibility:="Visible,Comm_GoodTime.IsChecked & Driver.Modbus")

        ' Counts successful writes, the counterpart of Comm_BadWriteCount.
        AddBool("Comm_GoodWriteCount", "Comm Good Write Count -->", "Will set a tag with the driver interface Comm Good Write Count." & vbCrLf & "The number of successful writes to the device. Can be reset to 0 when tag defined to Comm Count Reset transition from false to true.", False, "Visible,Driver.Modbus")
        AddStr("Comm_GoodWriteCountTag", "", "The Tag to set with the Comm Good Write Count.", ePropInputType.String, Visibility:="Visible,Comm_GoodWriteCount.IsChecked & Driver.Modbus")

        ' This pair is the only input in the group. The other tags are written by the driver,
        ' while this tag is read for a false-to-true change. Holding it true resets once, and it
        ' has to return to false before it can reset again.
        AddBool("Comm_CountReset", "Comm Count Reset -->", "Define a Boolean tag that can reset the Comm Counts and Times." & vbCrLf & "A transition from false to true will reset the count.", False, "Visible,Driver.Modbus")
        ' One reset tag clears all eight counts and times above together. Per the help text there
        ' is no per-counter reset.
        AddStr("Comm_CountResetTag", "", "The Boolean Tag that will reset the communication counts and times when its value transistions from false to true.", ePropInputType.String, Visibility:="Visible,Comm_CountReset.IsChecked & Driver.Modbus")

    End Sub

    ''' <summary>
    ''' Adds the provider enum and the connection settings for every provider. All Add calls run
    ''' regardless of the provider, so every key is added, and DBProvider only decides which of them
    ''' are visible. Almost every condition ends in &amp; Driver.Database, so none of these
    ''' properties appears for other drivers.
    ''' </summary>
    Private Sub GetDefaultDriversDatabaseConfig(Version As Integer)

        ' Defaults to SQL_x_Server. The conditions below test enum member names such as
        ' SQL_x_Server_x_MDSE and MS_x_Access, not the labels in this help text, so a member
        ' rename has to be matched in every condition string.
        AddEnum(Of DriverDBProviderTypes)("DBProvider", "Provider", "Database provider to use:" & vbCrLf &
                                          "SQLServer: Use SQL Server or SQL Server Express." & vbCrLf &
                                          "Oracle: Use Oracle database engine." & vbCrLf &
                                          "mySQL: Use mySQL database engine." & vbCrLf &
                                          "Cassandra: Use Cassandra engine." & vbCrLf &
                                          "PostgreSQL: Use PostgreSQL engine." & vbCrLf &
                                          "MariaDB: Use MariaDB engine." & vbCrLf &
                                          "SQLite: Use SQLite engine." & vbCrLf &
                                          "MongoDB: Use MongoDB engine." & vbCrLf &
                                          "InfluxDB: Use InfluxDB version 1 or 2." & vbCrLf &
                                          "Firebase: Use Google Firebase Realtime Database." & vbCrLf &
                                          "SQLServerDesktop_MSDE: Use SQL Server Desktop or MSDE database engine." & vbCrLf &
                                          "MSAccess: Use a Microsoft Access database file." & vbCrLf &
                                          "ODBC: Use an ODBC data source (set Database to the DSN)." & vbCrLf &
                                          "Redshift: Use Amazon Redshift cloud services.",
                                          DriverDBProviderTypes.SQL_x_Server, Visibility:="Visible,Driver.Database")


        ' Defaults to V1. V1 reuses the generic server, port, database, user and password keys,
        ' while V2 uses the four InfluxDB keys that follow. For example, selecting V2 hides
        ' DBServerName and shows InfluxDBUrl.
        AddEnum(Of VersionTypes)("InfluxDBVersion", "Version", "InfluxDB version.", VersionTypes.V1, Visibility:="Visible,DBProvider.InfluxDB & Driver.Database")
        ' The Example call is chained onto the property that AddStr returns.
        AddStr("InfluxDBUrl", "Url", "The InfluxDB Url to connect to." & vbCrLf & "For local connections find the Url within the file C:\Users\<user>\.influxdbv2\configs.", Visibility:="Visible,DBProvider.InfluxDB & InfluxDBVersion.V2 & Driver.Database").Example("http://localhost:8086")
        AddStr("InfluxDBBucket", "Bucket", "InfluxDB Bucket to read from.", Visibility:="Visible,DBProvider.InfluxDB & InfluxDBVersion.V2 & Driver.Database")
        AddStr("InfluxDBOrg", "Org", "InfluxDB Organization." & vbCrLf & "For local connections find the Organization within the file C:\Users\<user>\.influxdbv2\configs.", Visibility:="Visible,DBProvider.InfluxDB & InfluxDBVersion.V2 & Driver.Database")
        ' Uses the Password input type, like the other secret fields in this sub.
        AddStr("InfluxDBToken", "Token", "InfluxDB Token with read access to the bucket." & vbCrLf & "For local connections find the Token within the file C:\Users\<user>\.influxdbv2\configs.", ePropInputType.Password, Visibility:="Visible,DBProvider.InfluxDB & InfluxDBVersion.V2 & Driver.Database")
        ' The key is the generic "Url", but the condition limits it to Firebase. InfluxDB version
        ' 2 uses its own InfluxDBUrl key, so the two addresses are stored apart.
        AddStr("Url", "Url", "The Google Firebase Realtime Database URL to read from.", Visibility:="Visible,DBProvider.Firebase & Driver.Database").Example("https://your-project-id.firebaseio.com")
        ' Builds a property from the region list that localGetAmazonRegions supplies, with a
        ' fallback region string. Its PropValue becomes the Value of the AmazonRegion enum added
        ' on the next line.
        Dim PropAmazonRegion As BrateRa.ClassProperty = CreateDelayedEnumProp("AmazonRegion", OASDataLog.localGetAmazonRegions, "us-east-2")
        ' Uses the non-generic AddEnum, so the choices come from the value passed, not from an
        ' enum type as with DBProvider.
        AddEnum("AmazonRegion", "Amazon Region", "The Amazon region to use with Redshift.", Value:=PropAmazonRegion.PropValue, Visibility:="Visible,DBProvider.Redshift & Driver.Database")
        AddStr("Cluster", "Cluster", "The cluster to use with Redshift.", Visibility:="Visible,DBProvider.Redshift & Driver.Database")
        AddStr("AccessKey", "Access Key", "The access key to use with Redshift.", Visibility:="Visible,DBProvider.Redshift & Driver.Database")
        ' One key serves two providers: the Redshift secret key and the Firebase secret or token.
        ' Switching between those two providers shows the same stored value.
        AddStr("SecretKey", "Secret Key", "The secret key to use with Redshift, or the Firebase database secret or auth token.", ePropInputType.Password, Visibility:="Visible,(DBProvider.Redshift | DBProvider.Firebase) & Driver.Database")
        ' Defaults to "localhost". The condition names UseTagValueForDBServerName, which is added
        ' on the next line, and hides this field when that box is checked, so only one source of
        ' the server name is editable. Access, ODBC, SQLite, Redshift, Firebase and InfluxDB
        ' version 2 are absent from the provider list.
        AddStr("DBServerName", "Server", "The name of the datbase Server to use.  If you are are unsure what the server should be use your database admin tool and copy the Server from it.", "localhost", Visibility:="Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle | DBProvider.mySQL | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.MongoDB | (DBProvider.InfluxDB & InfluxDBVersion.V1)) & Driver.Database & !UseTagValueForDBServerName.IsChecked")
        ' The provider list must be kept identical across DBServerName, this checkbox and
        ' TagForDBServerName. Changing which providers take a server name means editing all three
        ' conditions.
        AddBool("UseTagValueForDBServerName", "Set Server Name with Tag -->", "When enabled the server name can be dynamically set with a Tag Parameter value.", False, Visibility:="Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle | DBProvider.mySQL | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.MongoDB | (DBProvider.InfluxDB & InfluxDBVersion.V1)) & Driver.Database")
        AddStr("TagForDBServerName", "", "When enabled the server name can be dynamically set with a Tag Parameter value.", ePropInputType.String, Visibility:="Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle | DBProvider.mySQL | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.MongoDB | (DBProvider.InfluxDB & InfluxDBVersion.V1)) & UseTagValueForDBServerName.IsChecked & Driver.Database")
        ' Applies to three providers. It gates the certificate and key paths, and for these three
        ' providers it also gates TrustServerCertificate further down.
        AddBool("DBEnableSSL", "Enable SSL", "Enable SSL for PostgreSQL, MariaDB, or mySQL.", False, Visibility:="Visible,(DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.mySQL) & Driver.Database")
        AddStr("DBSSLCertificate", "SSL Certificate", "The path to the SSL Certificate (client certificate for mutual TLS) for PostgreSQL, MariaDB, or mySQL.", Visibility:="Visible,(DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.mySQL) & Driver.Database & DBEnableSSL.IsChecked")
        AddStr("DBSSLKey", "SSL Key", "The path to the SSL Key (client key for mutual TLS) for PostgreSQL, MariaDB, or mySQL.", Visibility:="Visible,(DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.mySQL) & Driver.Database & DBEnableSSL.IsChecked")
        ' Defaults to Preferred. Its condition tests only the provider, so it shows for mySQL
        ' whether or not Enable SSL is checked.
        AddEnum(Of MySQLSSLModes)("MySQLSSLMode", "SSL Mode", "SSL Mode to use for mySQL.", MySQLSSLModes.Preferred, Visibility:="Visible,DBProvider.mySQL & Driver.Database")
        ' Each provider has its own port key, and each default is the usual port of that engine.
        ' Switching from mySQL to MariaDB shows MariaDBPort in place of mySQLPort, even though
        ' both default to 3306.
        AddInt("CassandraPort", "Port", "The port number to use for Cassandra.", 9042, ePropInputType.Integer, Visibility:="Visible,DBProvider.Cassandra & Driver.Database")
        AddInt("PostgreSQLPort", "Port", "The port number to use for PostgreSQL.", 5432, ePropInputType.Integer, Visibility:="Visible,DBProvider.PostgreSQL & Driver.Database")
        ' One port key is shared by both SQL Server members.
        AddInt("SQLServerPort", "Port", "The port number to use for SQL Server.", 1433, ePropInputType.Integer, Visibility:="Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & Driver.Database")
        AddInt("OraclePort", "Port", "The port number to use for Oracle.", 1521, ePropInputType.Integer, Visibility:="Visible,DBProvider.Oracle & Driver.Database")
        AddInt("mySQLPort", "Port", "The port number to use for mySQL.", 3306, ePropInputType.Integer, Visibility:="Visible,DBProvider.mySQL & Driver.Database")
        AddInt("MariaDBPort", "Port", "The port number to use for MariaDB.", 3306, ePropInputType.Integer, Visibility:="Visible,DBProvider.MariaDB & Driver.Database")
        AddInt("MongoDBPort", "Port", "The port number to use for MongoDB.", 27017, ePropInputType.Integer, Visibility:="Visible,DBProvider.MongoDB & Driver.Database")
        ' Shown only for version 1. Version 2 carries the address, port included, in InfluxDBUrl.
        AddInt("InfluxDBPort", "Port", "The port number to use for InfluxDB version 1.", 8086, ePropInputType.Integer, Visibility:="Visible,DBProvider.InfluxDB & InfluxDBVersion.V1 & Driver.Database")
        AddInt("RedshiftPort", "Port", "The port number to use for Redshift.", 5439, ePropInputType.Integer, Visibility:="Visible,DBProvider.Redshift & Driver.Database")
        ' When checked, DatabaseName is read as a service name from tnsnames.ora rather than a
        ' plain database name. The folder field below appears only while this box is checked.
        AddBool("OracleUseTNSNamesFile", "Use TNSNames File", "When enabled the Database property will be set to the service name within the tnsnames.ora file that is specified." & vbCrLf & "Set the Database property to the ConnectionString to use with the tnsnames.ora file.", False, Visibility:="Visible,DBProvider.Oracle & Driver.Database")
        AddStr("OracleTNSNamesFolder", "TNSNames Folder", "The folder path where the tnsnames.ora file is located.", ePropInputType.Folder, Visibility:="Visible,DBProvider.Oracle & Driver.Database & OracleUseTNSNamesFile.IsChecked")
        ' This provider list is wider than the server-name list: it adds MS_x_Access, ODBC,
        ' Redshift and SQLite, because those providers need a file path, a DSN or a database
        ' without a server field. The help text appends the OEMSettings page value mid-sentence,
        ' and the Example is chained onto the result.
        AddStr("DatabaseName", "Database", "The name of the Database to read from and write to." & vbCrLf & "When using SQLite or Microsoft Access specify the full path of the database." & vbCrLf & "When reading from a mapped drive with Access refer to " & OEMSettings.OEM_Access_Remote_Mapped_Drive_Web_Page & vbCrLf & "When using ODBC set this to the data source name (DSN)." & vbCrLf & "When using Oracle set this to the service name within the tnsnames.ora file when Use TNSNames File is enabled.", Visibility:="Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.MS_x_Access | DBProvider.ODBC | DBProvider.Redshift | DBProvider.Oracle | DBProvider.mySQL | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.SQLite | DBProvider.MongoDB | (DBProvider.InfluxDB & InfluxDBVersion.V1)) & Driver.Database & !UseTagValueForDatabaseName.IsChecked").Example("C:\DatabaseName.mdb for older versions and C:\DatabaseName.accdb for Access 2007 and greater.")
        ' Same pattern as the server-name tag: checking this hides DatabaseName, and the three
        ' conditions share one provider list that must be edited together.
        AddBool("UseTagValueForDatabaseName", "Set Database Name with Tag -->", "When enabled the database name can be dynamically set with a Tag Parameter value.", False, Visibility:="Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.MS_x_Access | DBProvider.ODBC | DBProvider.Redshift | DBProvider.Oracle | DBProvider.mySQL | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.SQLite | DBProvider.MongoDB | (DBProvider.InfluxDB & InfluxDBVersion.V1)) & Driver.Database")
        AddStr("TagForDatabaseName", "", "When enabled the database name can be dynamically set with a Tag Parameter value.", ePropInputType.String, Visibility:="Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.MS_x_Access | DBProvider.ODBC | DBProvider.Redshift | DBProvider.Oracle | DBProvider.mySQL | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.SQLite | DBProvider.MongoDB | (DBProvider.InfluxDB & InfluxDBVersion.V1)) & UseTagValueForDatabaseName.IsChecked & Driver.Database")
        ' The default is the value of OASSystem.WinOS, so the box's initial state depends on that
        ' setting and not on a fixed literal.
        AddBool("UseWinNTAuthentication", "Use Windows Authentication", "Use Windows Logon Security Authentication when the provider is set to SQL Server Desktop or SQL Server.", OASSystem.WinOS, ePropInputType.Integer, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & Driver.Database")
        ' For the two SQL Server members, the user name shows only while Windows authentication is
        ' unchecked. For the other listed providers it always shows. For example, SQL Server with
        ' the box checked hides it, while Oracle shows it regardless.
        AddStr("DBUserName", "User Name", "User Name for database security.", Visibility:="Visible,(((DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & !UseWinNTAuthentication.IsChecked) | DBProvider.MS_x_Access | DBProvider.ODBC | DBProvider.Redshift | DBProvider.Oracle | DBProvider.mySQL | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.MongoDB | (DBProvider.InfluxDB & InfluxDBVersion.V1)) & Driver.Database")
        ' The condition is the same as DBUserName's, so the two fields appear and disappear
        ' together.
        AddStr("DBPassword", "Password", "Password for database security.", ePropInputType.Password, Visibility:="Visible,(((DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & !UseWinNTAuthentication.IsChecked) | DBProvider.MS_x_Access | DBProvider.ODBC | DBProvider.Redshift | DBProvider.Oracle | DBProvider.mySQL | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.MongoDB | (DBProvider.InfluxDB & InfluxDBVersion.V1)) & Driver.Database")
        ' Defaults to True. For the SQL Server members it always shows, and for PostgreSQL,
        ' MariaDB and mySQL it shows only once Enable SSL is checked. The Detail text is chained
        ' onto the returned property.
        AddBool("TrustServerCertificate", "Trust Server Certificate", "Accept the database server's certificate without validating it (encrypt but don't verify).", True, Visibility:="Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | ((DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.mySQL) & DBEnableSSL.IsChecked)) & Driver.Database").Detail("Turn off to validate the server certificate against a trusted CA. Applies to SQL Server (always encrypted) and, when Enable SSL is on, to PostgreSQL / MariaDB / mySQL.")
        ' Shown only for the SQL Server members, in seconds, with a default of 15.
        AddInt("DBConnectTimeout", "Connect Timeout", "The amount of time to wait for the connection to succeed.", 15, ePropInputType.Integer, Visibility:="Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & Driver.Database", Units:="Seconds")
        ' The only timing setting shown for every database provider. After a close, the next open
        ' is tried 60 seconds later by default.
        AddInt("DBReconnectTime", "Reconnect Time", "Time delay is seconds to wait after connection is closed to try to open connection.", 60, ePropInputType.Integer, Visibility:="Visible,Driver.Database", Units:="Seconds")
        ' Per the help text, 0 means wait without limit, so 0 does not mean no time at all. The
        ' default is 30 seconds.
        AddInt("DBTimeout", "Update Timeout", "Timeout for update calls.  Value of 0 will wait indefinitely.", 30, ePropInputType.Integer, Visibility:="Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & Driver.Database", Units:="Seconds")
        ' The warning text is passed both as the label and as the fourth argument, with a
        ' RichEditor input type. It is hidden for MongoDB, InfluxDB and Firebase, the same three
        ' providers excluded from AllowWrites.
        AddStr("DBWritesWarning", "When tags are written to with a Data Source of Database all records matching the WHERE string of the tag are updated." & vbCrLf & "This could result in multiple records being updated from a single write based on the value of the WHERE string of the tag.", "", "When tags are written to with a Data Source of Database all records matching the WHERE string of the tag are updated." & vbCrLf & "This could result in multiple records being updated from a single write based on the value of the WHERE string of the tag.", ePropInputType.RichEditor, Visibility:="Visible,Driver.Database & !DBProvider.MongoDB & !DBProvider.InfluxDB & !DBProvider.Firebase")
        ' Defaults to False, so a new database interface does not send written values until this
        ' is checked.
        AddBool("AllowWrites", "Allow Writing Values", "When enabled values can be written to the database." & vbCrLf &
                                                       "When disabled no values written will be send to the database." & vbCrLf &
                                                       "When writes are sent to Tags, all records matching the WHERE string are updated." & vbCrLf &
                                                       "This could result in multiple records being updated with a single write based on the value of the WHERE string.",
                                            False, Visibility:="Visible,Driver.Database & !DBProvider.MongoDB & !DBProvider.InfluxDB & !DBProvider.Firebase")
        ' Shown only while AllowWrites is checked, with the same three providers excluded.
        AddBool("DisableWritingNullValues", "Disable Writing Null Values", "When enabled null values will not be written to the database.", False, Visibility:="Visible,Driver.Database & AllowWrites.IsChecked & !DBProvider.MongoDB & !DBProvider.InfluxDB & !DBProvider.Firebase")

    End Sub

    ''' <summary>
    ''' Adds two checkbox and tag-name pairs. All four conditions begin with
    ''' EnableFailover.IsChecked and share one list of fourteen driver terms, in which Modbus
    ''' qualifies only with ModbusType.Master. A driver added to failover support has to be added to
    ''' all four lists.
    ''' </summary>
    Private Sub GetDefaultDriversFailoverStatusConfig(Version As Integer)

        ' This tag is an output: per the help text it reads true while the interface runs on its
        ' failover parameters and false while it runs on its primary ones.
        AddBool("MonitorFailover", "Monitor Failover State -->", "Will set a Boolean tag to true when the driver interface is running on its failover (backup) parameters, and false when it is on its primary parameters.",
                False, Visibility:="Visible,EnableFailover.IsChecked & ((Driver.Modbus & ModbusType.Master) | Driver.CANBus | Driver.AB_x_Logix | Driver.AB_x_Classic | Driver.AB_x_Smart | Driver.Siemens | Driver.MQTT | Driver.Sparkplug_x_B | Driver.Azure_x_IoT | Driver.MTConnect | Driver.SNMP | Driver.OPC_x_UA | Driver.Kafka | Driver.AWS_x_IoT_x_Gateway)")
        ' Adds MonitorFailover.IsChecked to the shared driver list, so clearing either checkbox
        ' hides the field.
        AddStr("FailoverStateTag", "", "The Boolean Tag to set with the failover state: true when the driver is running on its failover parameters, false when on primary.",
               ePropInputType.String, Visibility:="Visible,MonitorFailover.IsChecked & EnableFailover.IsChecked & ((Driver.Modbus & ModbusType.Master) | Driver.CANBus | Driver.AB_x_Logix | Driver.AB_x_Classic | Driver.AB_x_Smart | Driver.Siemens | Driver.MQTT | Driver.Sparkplug_x_B | Driver.Azure_x_IoT | Driver.MTConnect | Driver.SNMP | Driver.OPC_x_UA | Driver.Kafka | Driver.AWS_x_IoT_x_Gateway)")

        ' This tag is an input. Per the help text, while it is true the interface stays on its
        ' failover parameters and does not fall back to primary. While it is false, automatic
        ' switchover still happens.
        AddBool("ForceFailoverByTag", "Force Failover By Tag -->", "Will run the driver interface on its failover parameters while the Boolean tag is true. While the tag is false, failover works as normal and still switches over when the primary cannot be reached. " &
                "While it is true, the driver stays on its failover parameters, does not return to primary, and logs each failure to reach the failover endpoint.",
                False, Visibility:="Visible,EnableFailover.IsChecked & ((Driver.Modbus & ModbusType.Master) | Driver.CANBus | Driver.AB_x_Logix | Driver.AB_x_Classic | Driver.AB_x_Smart | Driver.Siemens | Driver.MQTT | Driver.Sparkplug_x_B | Driver.Azure_x_IoT | Driver.MTConnect | Driver.SNMP | Driver.OPC_x_UA | Driver.Kafka | Driver.AWS_x_IoT_x_Gateway)")
        ' Same shape as FailoverStateTag, gated by ForceFailoverByTag in place of MonitorFailover.
        AddStr("ForceFailoverTag", "", "The Boolean Tag that forces failover: true runs the driver on its failover parameters only, false uses the primary with normal failover.",
               ePropInputType.String, Visibility:="Visible,ForceFailoverByTag.IsChecked & EnableFailover.IsChecked & ((Driver.Modbus & ModbusType.Master) | Driver.CANBus | Driver.AB_x_Logix | Driver.AB_x_Classic | Driver.AB_x_Smart | Driver.Siemens | Driver.MQTT | Driver.Sparkplug_x_B | Driver.Azure_x_IoT | Driver.MTConnect | Driver.SNMP | Driver.OPC_x_UA | Driver.Kafka | Driver.AWS_x_IoT_x_Gateway)")

    End Sub

End Class
