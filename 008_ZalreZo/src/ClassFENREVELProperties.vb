' Defines the default settings for an alarm logging group: what it records, which alarms and
' events pass its filters, which nodes it draws from, and how it writes to a database or CSV
' files. One method issues a long run of AddStr/AddBool/AddInt/AddEnum/AddStrArr calls, and
' BeginTab/EndTab pairs group them into Common, Filters, Nodes, Database and CSV Logging tabs.
' Each definition can carry a "Visible,expr" condition that refers to other properties by name,
' using &, |, ! and parentheses over Name.IsChecked or Enum.Value terms. The method then returns
' the shared m_TagProps field, not a list of its own. Two defaults come from the FENREVELSystem
' platform flags and one from the Amazon region list.
Partial Public Class ClassOASProperties

    ''' <summary>
    ''' The result is the m_TagProps field returned at the end. Nothing shown here clears that field
    ''' first, so its contents depend on what the builder calls before the return have left in it.
    ''' </summary>
    Public Function GetDefaultAlarmLoggingConfig() As List(Of BrateRa.ClassProperty)
        ' Name is added before the first BeginTab, so it sits outside every tab. This overload
        ' takes name, label, description and visibility; the trailing "" means no visibility
        ' condition.
        AddStr("Name", "Logging Group Name", "The name used to identify the alarm logging group." & vbCrLf & "The name will bue used for reference for .NET and REST API programmatic methods and will appear in System Errors if an error occurs.",
               "")

        ' BeginTab takes an internal name, a title, an icon file and a condition. Its matching
        ' EndTab takes the title ("Common"), not the internal name ("TabCommon"). Keep each pair
        ' matched when adding tabs.
        BeginTab("TabCommon", "Common", "appbar.Common.png", "")

        ' Visible only while UseTagValueToActivateLogging is unchecked. Checking that box hides
        ' this checkbox and shows the Tag field added below, so the two ways of activating logging
        ' never appear together.
        AddBool("LoggingActive", "Logging Active", "Must be enabled for the logging group to be active." & vbCrLf & "The logging group's active state can also be controled dynamically with a Boolean Tag with the Activate Logging with Tag property",
                True, "Visible,!UseTagValueToActivateLogging.IsChecked")
        ' A label ending in "-->" marks a toggle whose dependent field follows with an empty
        ' label. Here that field is TagForActivateLogging.
        AddBool("UseTagValueToActivateLogging", "Activate Logging with Tag -->", "Enable and disable the logging group with a Boolean Tag.",
                  False, "")
        ' The fourth argument is an input type (Tag) rather than a default string, which selects
        ' the AddStr overload that takes an input type.
        AddStr("TagForActivateLogging", "", "Tag that will enable and disable the logging group when the Activate Logging with Tag is enabled.",
                BrateRa.ClassProperty.ePropInputType.Tag, "Visible,UseTagValueToActivateLogging.IsChecked")

        ' RemoveOldData gates RemoveOldDataDays in the same toggle-plus-field pattern. Unchecked
        ' by default, so no records are deleted unless this is turned on.
        AddBool("RemoveOldData", "Delete Old Database Data -->", "Enable to automatically delete alarm records from the current specified database table.  When enabled specify the amount of days to keep.",
                 False, "")
        ' AddInt takes name, label, description, default, visibility and unit. The default here is
        ' 90 and the unit "Days". The field shows only while RemoveOldData is checked.
        AddInt("RemoveOldDataDays", "", "The number of days to keep database alarms when the property to Delete Old Data is enabled.",
                  90, "Visible,RemoveOldData.IsChecked", "Days")

        ' Measured in hours with a default of 0. With 0, history timestamps are returned
        ' unshifted.
        AddInt("WebHistoryTimeOffset", "Web History Time Offset", "This will offset the Date and Time returned from the database by the offset specified when a Web Alarm requests history.  Used in conjunction with the Tag Alarm Limits Time Stamp Offset to reverse the offset recorded.",
               0, "", "Hours")

        EndTab("Common")

        BeginTab("TabFilters", "Filters", "appbar.Filters.png", "")

        ' The four Include*Alarm flags cover the four active/acknowledged combinations: active,
        ' active-acked, inactive and inactive-acked. All default to True.
        AddBool("IncludeActiveAlarm", "Include Active Alarms", "Include alarms that are active and not acknowledged.", True, "")
        AddBool("IncludeActiveAckedAlarm", "Include Active Alarms Acked", "Include alarms that are active and acknowledged.", True, "")
        AddBool("IncludeNotActiveAlarm", "Include Inactive Alarms", "Include alarms that are not active and not acknowledged.", True, "")
        AddBool("IncludeNotActiveAckedAlarm", "Include Inactive Alarms Acked", "Include alarms that are not active and acknowledged.", True, "")

        ' Together with MaxPriority this gives an inclusive range, 0 to 1000000 by default. By the
        ' descriptions, a priority of 500 passes and a priority of 1000001 is excluded.
        AddInt("MinPriority", "Minimum Priority", "Include alarms that have a priority equal to or greater than this minimum priority.", 0, "", "")
        AddInt("MaxPriority", "Maximum Priority", "Include alarms that have a priority equal to or less than this maximum priority.", 1000000, "", "")

        AddBool("IncludeTagEvents", "Include Tag Events", "Include tag events.  Any Alarm Limit can be changed to post as an event instead of an alarm in the property Log As Event in the Tag Alarm Limit", True, "")
        ' The Add methods return an object that allows chaining, here Detail, which adds longer
        ' text to the definition.
        AddBool("IncludeOperatorEvents", "Include Operator Events", "Log value changes made by users and client applications (operator writes).", True, "").Detail("Records each write - the value written and, if the client is logged in with a security user, who performed it.")

        AddBool("IncludeSystemAlarm", "Include System Alarms", "Include system error alarms.", True, "")
        ' Communication and Tag Client failure alarms default to False, unlike the other Include
        ' flags.
        AddBool("IncludeOPCAlarm", "Include Communication Alarms", "Include communication alarms from Driver Interfaces and OPC Servers.", False, "")
        AddBool("IncludeTagClientAlarm", "Include Tag Client Failures", "Include communication alarms from Tags with data source of Calculation or Tag when the source Tag cannot be reached due to network error invalid configuration.", False, "")

        ' The limit-type flags (High High, High, Low, Low Low, Digital, ROC) each filter one alarm
        ' kind independently. All default to True.
        AddBool("IncludeHighHighAlarm", "Include High High Alarms", "Log the tag's High High alarm state (the most severe high limit).", True, "")
        AddBool("IncludeHighAlarm", "Include High Alarms", "Log the tag's High alarm state (value above the high limit).", True, "")
        AddBool("IncludeLowAlarm", "Include Low Alarms", "Log the tag's Low alarm state (value below the low limit).", True, "")
        AddBool("IncludeLowLowAlarm", "Include Low Low Alarms", "Log the tag's Low Low alarm state (the most severe low limit).", True, "")
        AddBool("IncludeDigitalAlarm", "Include Digital Alarms", "Log the tag's Digital alarm state (a Boolean or discrete condition).", True, "")
        AddBool("IncludeROCAlarm", "Include ROC Alarms", "Include Rate of Change Alarms.", True, "")

        ' String array with the AlarmGroup input type. By its description, an empty list means
        ' every group is included rather than none.
        AddStrArr("AlarmGroups", "Alarm Groups", "The Alarm Groups to include.  If no Alarm Groups are specified all are included.  Alarm Groups are specified in the Tag Alarm Limit and there are some defaults like System.",
                  BrateRa.ClassProperty.ePropInputType.AlarmGroup, "")

        EndTab("Filters")

        BeginTab("TabNodes", "Nodes", "appbar.Network.png", "")

        ' String array with the Node input type, listing the services to pull alarms and events
        ' from.
        AddStrArr("NetworkNodes", "Network Nodes", "The list of services to receive alarms and events from.  The default is just localhost for the local service only.  Any licensed service with Web Alarm or .NET Alarm enabled can be included.",
                  BrateRa.ClassProperty.ePropInputType.Node, "")

        EndTab("Nodes")

        BeginTab("TabDatabase", "Database", "appbar.DB.png", "")

        ' Master switch for the Database tab. The other database properties include
        ' LogToDB.IsChecked in their visibility expressions, so unchecking it hides them.
        AddBool("LogToDB", "Log to Database", "Enable Logging to a database table. Logging Active must also be set to True.",
                False, "")
        ' Defaults to AlarmDBProviderTypes.SQL_x_Server. Later conditions test providers as
        ' DBProvider.<member>, so renaming an enum member also means editing those condition
        ' strings.
        AddEnum("DBProvider", "Provider", "Database provider to use:" &
                                      vbCrLf & "SQLServerDesktop_MSDE: Use SQL Server Desktop or MSDE database engine." &
                                      vbCrLf & "SQLServer: Use SQL Server or SQL Server Express." &
                                      vbCrLf & "MSAccess: Use Microsoft Access Jet Database engine." &
                                      vbCrLf & "Oracle: Use Oracle OLE-DB Provider. Does not automatically create database. You must create the database schema first to use this provider." &
                                      vbCrLf & "mySQL: Use mySQL database engine." &
                                      vbCrLf & "ODBC: Use ODBC data source. Does not automatically create database, table, or field names. You must create database, table, and all fields with the proper names and data types first to use this provider." &
                                      vbCrLf & "MongoDB: Use MongoDB engine." &
                                      vbCrLf & "Cassandra: Use Cassandra engine." &
                                      vbCrLf & "PostgreSQL: Use PostgreSQL engine." &
                                      vbCrLf & "MariaDB: Use MariaDB engine." &
                                      vbCrLf & "SQLite: Use SQLite engine." &
                                      vbCrLf & "InfluxDB: Use InfluxDB engine. Each alarm record is written as a point." &
                                      vbCrLf & "Firebase: Use Google Firebase." &
                                      vbCrLf & "Redshift: Use Amazon Redshift cloud services.",
                                      AlarmDBProviderTypes.SQL_x_Server, "Visible,LogToDB.IsChecked")

        ' Shown only when InfluxDB is the provider; defaults to V1. V1 reuses the server, port,
        ' database, user and password fields. V2 switches to the Url, Bucket, Org and Token fields
        ' below.
        AddEnum("InfluxDBVersion", "Version", "InfluxDB version.",
               VersionTypes.V1, "Visible,LogToDB.IsChecked & DBProvider.InfluxDB")


        ' Only this overload's visibility is set, so there is no default. Example adds a sample
        ' value alongside the description.
        AddStr("InfluxDBUrl", "Url", "The InfluxDB Url to connect to." & vbCrLf & "For local connections find the Url within the file C:\Users\<user>\.influxdbv2\configs.", "Visible,LogToDB.IsChecked & DBProvider.InfluxDB & InfluxDBVersion.V2").Example("http://localhost:8086 (common default for local connections)")

        AddStr("InfluxDBBucket", "Bucket", "InfluxDB Bucket." & vbCrLf & "Do not use a bucket name that contains ' (single quote)", "Visible,LogToDB.IsChecked & DBProvider.InfluxDB & InfluxDBVersion.V2")

        AddStr("InfluxDBOrg", "Org", "InfluxDB Organization." & vbCrLf & "Organization" & vbCrLf & "For local connections find the Organization within the file C:\Users\<user>\.influxdbv2\configs.", "Visible,LogToDB.IsChecked & DBProvider.InfluxDB & InfluxDBVersion.V2")

        AddStr("InfluxDBToken", "Token", "InfluxDB Token." & vbCrLf & "Token for connection" & vbCrLf & "For local connections find the Token within the file C:\Users\<user>\.influxdbv2\configs.", "Visible,LogToDB.IsChecked & DBProvider.InfluxDB & InfluxDBVersion.V2")


        ' Shown only for Firebase. The name "Url" is distinct from InfluxDBUrl, so the two
        ' providers keep separate values.
        AddStr("Url", "Url", "The Google Firebase Realtime Database URL endpoint to log alarms to. Set this to your Firebase project's database URL when the Provider is set to Firebase.", "Visible,LogToDB.IsChecked & DBProvider.Firebase")
        Dim DefaultAmazonPropAlarm As New BrateRa.ClassProperty
        ' Built from FENREVELDataLog.localGetAmazonRegions() and "us-east-2". Only its PropValue
        ' is read, as the default for the AmazonRegion enum on the next line.
        DefaultAmazonPropAlarm = CreateDelayedEnumProp("AmazonRegion", FENREVELDataLog.localGetAmazonRegions(), "us-east-2")

        ' The region, Cluster and AccessKey fields show only for Redshift when database logging is
        ' on.
        AddEnum("AmazonRegion", "Amazon Region", "The Amazon region to use with Redshift.", DefaultAmazonPropAlarm.PropValue, "Visible,DBProvider.Redshift & LogToDB.IsChecked")
        AddStr("Cluster", "Cluster", "The cluster to use with Redshift.", "Visible,DBProvider.Redshift & LogToDB.IsChecked")
        AddStr("AccessKey", "Access Key", "The access key to use with Redshift.", "Visible,DBProvider.Redshift & LogToDB.IsChecked")
        ' SecretKey is one property shared by Redshift and Firebase, so switching between those
        ' two providers keeps the same stored value.
        AddStr("SecretKey", "Secret Key", "The secret key to use with Redshift or Firebase.", "Visible,(DBProvider.Redshift | DBProvider.Firebase) & LogToDB.IsChecked")

        ' Shown for InfluxDB V1 and the server-based engines, and hidden once
        ' UseTagValueForDBServerName is checked. Trace: provider InfluxDB with version V2 makes
        ' (InfluxDB & V1) false and matches no other term, so Server is hidden and InfluxDBUrl
        ' shows instead. MS Access, ODBC, SQLite, Firebase and Redshift never show it.
        AddStr("DBServerName", "Server", "The name of the datbase Server to use.  If you are are unsure what the server should be use your database admin tool and copy the Server from it.",
               "localhost", "Visible,((DBProvider.InfluxDB & InfluxDBVersion.V1) | DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle | DBProvider.mySQL | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB) & LogToDB.IsChecked & !UseTagValueForDBServerName.IsChecked")

        ' Uses the same provider list as DBServerName but without the negated toggle term, so the
        ' toggle stays visible while its tag field is in use.
        AddBool("UseTagValueForDBServerName", "Set Server Name with Tag -->", "When enabled the server name can be dynamically set with a Tag Parameter value.",
                  False, "Visible,((DBProvider.InfluxDB & InfluxDBVersion.V1) | DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle | DBProvider.mySQL | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB) & LogToDB.IsChecked")
        AddStr("TagForDBServerName", "", "Tag and variable used to set server name when dynamically set with a Tag Parameter value.",
                BrateRa.ClassProperty.ePropInputType.Tag, "Visible,((DBProvider.InfluxDB & InfluxDBVersion.V1) | DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle | DBProvider.mySQL | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB) & UseTagValueForDBServerName.IsChecked & LogToDB.IsChecked")


        ' MongoDB only; adds the +srv option to the server connection.
        AddBool("MongoDBSrv", "Add Srv", "Adds +srv option to MongoDB server.",
               False, "Visible,DBProvider.MongoDB & LogToDB.IsChecked")

        ' EnableSSL covers PostgreSQL, MariaDB and MongoDB. mySQL gets its own SSL Mode enum
        ' instead.
        AddBool("EnableSSL", "Enable SSL", "Enable SSL/TLS for PostgreSQL, MariaDB, or MongoDB.",
               False, "Visible,(DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.MongoDB) & LogToDB.IsChecked")

        ' Certificate and key paths need both a PostgreSQL or MariaDB provider and EnableSSL
        ' checked. MongoDB's SSL does not show them.
        AddStr("SSLCertificate", "SSL Certificate", "The path to the SSL Certificate (client certificate for mutual TLS) for PostgreSQL or MariaDB.", "Visible,(DBProvider.PostgreSQL | DBProvider.MariaDB) & LogToDB.IsChecked & EnableSSL.IsChecked")

        AddStr("SSLKey", "SSL Key", "The path to the SSL Key (client key for mutual TLS) for PostgreSQL or MariaDB.", "Visible,(DBProvider.PostgreSQL | DBProvider.MariaDB) & LogToDB.IsChecked & EnableSSL.IsChecked")

        ' Defaults to MySQLSSLModes.Preferred and is shown whenever mySQL is selected, with no
        ' separate enable flag.
        AddEnum("MySQLSSLMode", "SSL Mode", "SSL Mode to use for mySQL.",
               MySQLSSLModes.Preferred, "Visible,DBProvider.mySQL & LogToDB.IsChecked")

        ' Each provider has its own port property, holding its engine's usual port. mySQL and
        ' MariaDB both default to 3306 but are stored separately, so changing one does not change
        ' the other.
        AddInt("MongoDBPort", "Port", "The port number to use for MongoDB.",
                27017, "Visible,DBProvider.MongoDB & LogToDB.IsChecked", "")

        AddInt("CassandraPort", "Port", "The port number to use for Cassandra.",
               9042, "Visible,DBProvider.Cassandra & LogToDB.IsChecked", "")

        AddInt("PostgreSQLPort", "Port", "The port number to use for PostgreSQL.",
              5432, "Visible,DBProvider.PostgreSQL & LogToDB.IsChecked", "")

        AddInt("SQLServerPort", "Port", "The port number to use for SQL Server.",
              1433, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & LogToDB.IsChecked", "")

        AddInt("OraclePort", "Port", "The port number to use for Oracle.",
               1521, "Visible,DBProvider.Oracle & LogToDB.IsChecked", "")

        AddInt("mySQLPort", "Port", "The port number to use for mySQL.",
               3306, "Visible,DBProvider.mySQL & LogToDB.IsChecked", "")

        AddInt("MariaDBPort", "Port", "The port number to use for MariaDB.",
               3306, "Visible,DBProvider.MariaDB & LogToDB.IsChecked", "")

        ' Shown only for InfluxDB V1. V2 takes its host and port from InfluxDBUrl.
        AddInt("InfluxDBPort", "Port", "The port number to use for InfluxDB.",
               8086, "Visible,DBProvider.InfluxDB & InfluxDBVersion.V1 & LogToDB.IsChecked", "")

        AddInt("RedshiftPort", "Port", "The port number to use for Redshift.", 5439, "Visible,DBProvider.Redshift & LogToDB.IsChecked", "")
        ' When checked, DatabaseName holds the tnsnames.ora service name, and the folder chosen
        ' below locates that file.
        AddBool("OracleUseTNSNamesFile", "Use TNSNames File", "When enabled the Database property will be set to the service name within the tnsnames.ora file that is specified." &
                vbCrLf & "Set the Database property to the ConnectionString to use with the tnsnames.ora file.", False, "Visible,DBProvider.Oracle & LogToDB.IsChecked")
        ' FolderPath input type; visible only for Oracle with the TNSNames option checked.
        AddStr("OracleTNSNamesFolder", "TNSNames Folder", "The folder path where the tnsnames.ora file is located.",
                          BrateRa.ClassProperty.ePropInputType.FolderPath, "Visible,DBProvider.Oracle & LogToDB.IsChecked & OracleUseTNSNamesFile.IsChecked")


        ' The term (!InfluxDB | V1) hides this field only for InfluxDB V2. Trace: mySQL makes
        ' !InfluxDB true, so it shows. InfluxDB V1 shows through the V1 term. InfluxDB V2 makes
        ' both terms false, so it hides and the bucket is used instead. Firebase is excluded
        ' explicitly.
        AddStr("DatabaseName", "Database", "The name of the database to log to.",
               "Visible,(!DBProvider.InfluxDB | InfluxDBVersion.V1) & !DBProvider.Firebase & LogToDB.IsChecked & !UseTagValueForDatabaseName.IsChecked").Detail("For SQLite or Microsoft Access, give the full database file path instead of a name." &
                vbCrLf & "For Oracle with Use TNSNames File enabled, set this to the service name within the tnsnames.ora file.").Example("C:\DatabaseName.accdb")

        ' Same provider conditions as DatabaseName, minus the negated toggle term, so the toggle
        ' remains visible when the tag field is shown.
        AddBool("UseTagValueForDatabaseName", "Set Database Name with Tag -->", "When enabled the database name can be dynamically set with a Tag Parameter value.",
                  False, "Visible,(!DBProvider.InfluxDB | InfluxDBVersion.V1) & !DBProvider.Firebase & LogToDB.IsChecked")
        AddStr("TagForDatabaseName", "", "Tag and variable to set the database name when dynamically set with a Tag Parameter value.",
               BrateRa.ClassProperty.ePropInputType.Tag, "Visible,(!DBProvider.InfluxDB | InfluxDBVersion.V1) & !DBProvider.Firebase & UseTagValueForDatabaseName.IsChecked & LogToDB.IsChecked")

        ' Table name has no provider term, so every provider shows it whenever database logging is
        ' on and the tag override is off.
        AddStr("TableName", "Table", "The name of the Table to log to.",
               "Visible,LogToDB.IsChecked & !UseTagValueForTableName.IsChecked")
        AddBool("UseTagValueForTableName", "Set Table Name with Tag -->", "When enabled the table name can be dynamically set with a Tag Parameter value.",
                  False, "Visible,LogToDB.IsChecked")
        AddStr("TagForTableName", "", "Tag and variable to set the table name when dynamically set with a Tag Parameter value.",
               BrateRa.ClassProperty.ePropInputType.Tag, "Visible,UseTagValueForTableName.IsChecked & LogToDB.IsChecked")

        ' The default follows FENREVELSystem.WinOS rather than a fixed value.
        AddBool("UseWinNTAuthentication", "Use Windows Authentication", "Use Windows Logon Security Authentication when the provider is set to SQL Server Desktop or SQL Server.",
               FENREVELSystem.WinOS, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & LogToDB.IsChecked")

        ' For the two SQL Server providers this shows only when Windows Authentication is
        ' unchecked; for the other listed providers it depends only on the provider. Trace:
        ' provider SQLServer with UseWinNTAuthentication true makes the first group false and
        ' matches no other term, so user name and password are hidden.
        AddStr("DBUserName", "User Name", "User Name for database security.",
               "Visible,(((DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & !UseWinNTAuthentication.IsChecked) | DBProvider.MS_x_Access | DBProvider.Oracle | DBProvider.ODBC | DBProvider.mySQL | DBProvider.MongoDB | (DBProvider.InfluxDB & InfluxDBVersion.V1) | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.Redshift) & LogToDB.IsChecked")
        ' Password input type, with the same visibility expression as DBUserName so the pair
        ' always appear together.
        AddStr("DBPassword", "Password", "Password for database security.",
               BrateRa.ClassProperty.ePropInputType.Password, "Visible,(((DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & !UseWinNTAuthentication.IsChecked) | DBProvider.MS_x_Access | DBProvider.Oracle | DBProvider.ODBC | DBProvider.mySQL | DBProvider.MongoDB | (DBProvider.InfluxDB & InfluxDBVersion.V1) | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.Redshift) & LogToDB.IsChecked")
        ' Defaults to True. For SQL Server it shows whenever database logging is on. For
        ' PostgreSQL, MariaDB and MongoDB it shows only while EnableSSL is checked.
        AddBool("TrustServerCertificate", "Trust Server Certificate", "Accept the database server's certificate without validating it (encrypt but don't verify).", True,
                "Visible,((DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) | ((DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.mySQL | DBProvider.MongoDB) & EnableSSL.IsChecked)) & LogToDB.IsChecked").Detail("Turn off to validate the server certificate against a trusted CA. Applies to SQL Server (always encrypted) and, when Enable SSL is on, to PostgreSQL / MariaDB / mySQL / MongoDB.")

        ' 15-second default, shown only for the two SQL Server providers.
        AddInt("ConnectTimeout", "Connect Timeout", "The amount of time to wait for the connection to succeed.",
               15, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & LogToDB.IsChecked", "Seconds")

        ' Off by default. Its Detail explains that turning it on updates one record in place
        ' instead of adding a record for each change.
        AddBool("LogOneRecordPerAlarm", "Log One Record Per Alarm", "Keep one database record per alarm occurrence, updating it in place as the alarm changes.", False,
               "Visible,LogToDB.IsChecked").Detail("When the alarm returns to normal or is acknowledged the existing record is updated; a new occurrence creates a new record.")

        ' Defaults to True with the DateTimeFormat input type. The description lists the high- and
        ' low-resolution column types for each engine.
        AddBool("DateTimeFieldHighRes", "Date and Time High Precision", "When enabled SQL Server and Oracle Date And Time resolution will be increased to include full millisecond and microsecond resolution." &
                                                                     vbCrLf & "Not compatible with older database engines, check the following for the database engine you are using." &
                                                                     vbCrLf & "SQL Server: DateTime2(7) / DateTime" &
                                                                     vbCrLf & "Oracle: Timestamp(6) / Timestamp(3)",
               True, BrateRa.ClassProperty.ePropInputType.DateTimeFormat, "Visible,DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle & LogToDB.IsChecked")

        EndTab("Database")

        BeginTab("TabCSVLogging", "CSV Logging", "appbar.CSV.png", "")

        ' Master switch for the CSV Logging tab. The CSV fields below all include
        ' LogToCSV.IsChecked in their conditions.
        AddBool("LogToCSV", "Log to CSV File", "Enable Logging to a Comma Separated File. Logging Active must also be set to True.",
               False, "")

        ' The default CSV folder depends on the platform: C:\ normally, /home/ when
        ' FENREVELSystem.LinuxOS is set.
        Dim Path As String = "C:\"
        If FENREVELSystem.LinuxOS Then Path = "/home/"
        ' This overload takes the computed Path as its default and FolderPath as its input type.
        ' Both defaults, "C:\" and "/home/", end in a separator, matching the trailing backslash
        ' the description asks for.
        AddStr("PathForCSVFileName", "Path", "The directory path to log the CSV files to.  Make sure to include a backslash at the end of the Path.", Path,
               BrateRa.ClassProperty.ePropInputType.FolderPath, "Visible,LogToCSV.IsChecked & !UseTagValueToChangePathForCSVFileName.IsChecked")
        ' Toggle for a tag-driven path. Checking it hides the fixed Path field and shows
        ' TagForPathForCSVFileName.
        AddBool("UseTagValueToChangePathForCSVFileName", "Set Path with Tag -->", "When enabled the Path can be dynamically set with a Tag Parameter value.",
                   False, "Visible,LogToCSV.IsChecked")
        AddStr("TagForPathForCSVFileName", "", "",
                BrateRa.ClassProperty.ePropInputType.Tag, "Visible,UseTagValueToChangePathForCSVFileName.IsChecked & LogToCSV.IsChecked")


        ' Base name only. The Append* flags below add date, hour and minute suffixes to it.
        AddStr("CSVFileName", "File Name", "The base name of the CSV file to create and log to.",
               "Visible,LogToCSV.IsChecked & !UseTagValueToChangeCSVFileName.IsChecked").Detail("You can also append the date, hour, and minute to this base name. If the file exists data is appended; otherwise it is created.")

        ' Checking this hides CSVFileName and shows TagForCSVFileName in its place.
        AddBool("UseTagValueToChangeCSVFileName", "Set File Name with Tag -->", "When enabled the base file name of the CSV file can be dynamically set with a Tag Parameter value. If the file already exists data will be appended. If the file does not exist it will be created.",
                   False, "Visible,LogToCSV.IsChecked")
        AddStr("TagForCSVFileName", "", "",
               BrateRa.ClassProperty.ePropInputType.Tag, "Visible,UseTagValueToChangeCSVFileName.IsChecked & LogToCSV.IsChecked")

        ' Only the date suffix is on by default. With the defaults, a base name "Alarms" gains a
        ' YYYYMMDD suffix, giving a new file each day, while the hour and minute suffixes stay
        ' off.
        AddBool("AppendDateToCSVFileName", "Append Date to File Name", "Append the date to the base file name in the form of YYYYMMDD to the end of the file name. If the file already exists data will be appended. If the file does not exist it will be created.",
                   True, "Visible,LogToCSV.IsChecked")
        ' Adds an HH suffix after the date. Files become hourly only if this is enabled.
        AddBool("AppendHourToCSVFileName", "Append Hour to File Name", "Append the year to the base file name in the form of HH to the end of the file name. If the file already exists data will be appended. If the file does not exist it will be created.",
                   False, "Visible,LogToCSV.IsChecked")
        ' Adds an mm suffix, which gives per-minute file names when enabled together with the
        ' others.
        AddBool("AppendMinuteToCSVFileName", "Append Minute to File Name", "Append the year to the base file name in the form of mm to the end of the file name. If the file already exists data will be appended. If the file does not exist it will be created.",
                   False, "Visible,LogToCSV.IsChecked")

        ' The closing title "CSV Logging" must match the title passed to BeginTab above.
        EndTab("CSV Logging")

        ' Returns the shared field rather than a copy, so the caller sees the same list object the
        ' builder calls worked on.
        Return m_TagProps
    End Function
End Class
