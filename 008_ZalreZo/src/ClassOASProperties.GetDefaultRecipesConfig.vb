' Builds the editable settings list for a recipe group, with one entry per setting: an identifier,
' a caption, help text, a default, an optional input kind and a visibility expression.
' GetDefaultRecipesConfig makes its Add* calls in a fixed order. A Name entry comes first, and the
' rest are grouped by BeginTab/EndTab into Common, Tags and Database sections. It then returns the
' m_TagProps field. Visibility strings read "Visible," followed by an expression over other entry
' names, combined with |, &, ! and parentheses, using Enum.Member and .IsChecked terms. Renaming
' an entry therefore means updating every expression that names it.
Imports BrateRa

Partial Public Class ClassOASProperties

    ''' <summary>
    ''' Returns the m_TagProps field as it stands after the last call below; this method never
    ''' assigns or clears that field itself.
    ''' </summary>
    Public Function GetDefaultRecipesConfig() As List(Of ClassProperty)
        ' Name is added before any BeginTab, so it sits outside the three tab groups. In the
        ' four-argument AddStr form the last argument is the visibility expression, as the OEMCode
        ' and Redshift entries show; here it is empty, as on other always-shown entries.
        AddStr("Name", "Recipe Name", "The name used to identify the recipe group.
The name will bue used for reference for .NET and REST API programmatic methods and will appear in System Errors if an error occurs.", "")
        ' Each BeginTab takes an identifier, caption, icon file and an empty final argument. Every
        ' entry from here down to EndTab("Common") lies between this pair.
        BeginTab("TabCommon", "Common", "appbar.Common.png", "")
        ' RecipeActive and TagForActivateRecipe have opposite conditions on
        ' UseTagValueToActivateRecipe. With the checkbox clear, the fixed Boolean (default True)
        ' shows; with it checked, only the tag field shows. Exactly one activation source is
        ' visible at a time.
        AddBool("RecipeActive", "Recipe Active", "Must be enabled for the recipe group to be active.
The recipe group's active state can also be controled dynamically with a Boolean Tag with the Activate Recipe with Tag property.", True, ClassProperty.ePropInputType.Standard, "Visible,!UseTagValueToActivateRecipe.IsChecked")
        AddBool("UseTagValueToActivateRecipe", "Activate Recipe with Tag -->", "Enable and disable the recipe group with a Boolean Tag.", False, "")
        AddStr("TagForActivateRecipe", "", "Tag that will enable and disable the recipe group when the Activate Recipe with Tag is enabled.", ClassProperty.ePropInputType.Tag, "Visible,UseTagValueToActivateRecipe.IsChecked")
        ' The generic AddEnum takes the enum type as its type argument, with Wide_x_Table as the
        ' default. The help text concatenates OEMSettings.OEM_Company_Name at the moment this
        ' method runs. OEMCode below does the same and shows only while RecipeType is OEM.
        AddEnum(Of RecipeTypes)("RecipeType", "Recipe Type", "Wide Table: Database fields are mapped to Tags to update in the Tags tab of the recipe group.
Narrow Table: The Tag names and values are all defined directly in the database table.  The field names for the Tag names and values are set in the Tags tab.
Queued Wide Table: Database fields are mapped to Tags to update in the Tags tab of the recipe group.  When the recipe execution completes successfully the records are deleted.
Queued Narrow Table: The Tag names and values are all defined directly in the database table.  The field names for the Tag names and values are set in the Tags tab.  When the recipe execution completes successfully the records are deleted.
OEM: Custom recipe routines are executed that are defined by the OEM Code.  Not applicable unless your company is working with " & OEMSettings.OEM_Company_Name & " directly for the custom recipe type.",
             RecipeTypes.Wide_x_Table, "")
        AddStr("OEMCode", "OEM Code", "The OEM Code to use when the Recipe Type is set to OEM.  Not applicable unless your company is working with " & OEMSettings.OEM_Company_Name & " directly for the custom recipe type.", "Visible,RecipeType.OEM")
        ' UseStoredProcedure is offered only for the four listed providers. The stored-procedure
        ' parameter headings and the query-string entries test UseStoredProcedure.IsChecked alone,
        ' not the provider, so their visibility follows the checkbox whatever provider is
        ' selected.
        AddBool("UseStoredProcedure", "Use Stored Procedure", "Get value from stored procedure instead of a table or view.
Stored procedure must already exist.
Table name property will change to Stored Procedure name.
Database field names will be the stored procedure parameter names.", False, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle | DBProvider.mySQL")
        ' Each execution type reveals one input: Event_x_Driven shows TagForExecute,
        ' Specific_x_Time_x_of_x_Day shows TimeOfDayToExecute, and Continuous shows ExecutionRate.
        AddEnum(Of RecipeExecutionTypes)("ExecutionType", "Execution Type", "Event Driven: A Boolean Tag that transactions from False to True will trigger the recipe.
Continouus: The recipe will execute continuously at the rate specified in seconds.
Specific Time Of Day: The execution will occur once per day at the time specified.",
             RecipeExecutionTypes.Event_x_Driven, "")
        AddStr("TagForExecute", "Tag", "Tag that will trigger Event Driven recipe.  A Boolean Tag can be defined to trigger with transition from False to True.", ClassProperty.ePropInputType.Tag, "Visible,ExecutionType.Event_x_Driven")
        AddTime("TimeOfDayToExecute", "Time of Day", "The time the recipe will be triggered to execute when the Execution Type is set to Specific Time of Day.", "Visible,ExecutionType.Specific_x_Time_x_of_x_Day")
        ' The last two AddDouble arguments are the visibility expression and a unit caption, so
        ' the default of 60 is in seconds.
        AddDouble("ExecutionRate", "Execution Rate", "The execution frequency in seconds for Continuous Execution Type.", 60, "Visible,ExecutionType.Continuous", "Seconds")
        ' Confirmation and errors each pair a checkbox with a tag field that has an empty caption
        ' and empty help. That tag field appears only while its checkbox is checked, so the
        ' checkbox carries all the explanatory text.
        AddBool("UseTagValueForConfirmation", "Enable Confirmation Tag -->", "The Confirmation Tag can be set to a Boolean Tag to give feedback that the recipe has succeeded. The Tag value will be set to False when the recipe is set to execute, then when the values have been successfully read from the database and transferred to the Tags the value of the Tag will be set to True.
The confirmation is successful after all Tag values report back with the same values that are in the database.  Floating point values are considered to be equal if within range of the Float Deadband value.
With the property Write All Values Without Feedback the confirmation is set immediately afer the write to the Tags, but does not wait for the values to come back within range of the deadband.", False, "")
        AddStr("TagForConfirmation", "", "", ClassProperty.ePropInputType.Tag, "Visible,UseTagValueForConfirmation.IsChecked")
        ' Codes 0 through 8 exist here only as help text. Nothing in this method maps them to
        ' values, so editing this list does not change the codes themselves.
        AddBool("UseTagValueForErrors", "Enable Error Tag -->", "The Error Tag can be set to an Integer Tag to give feedback that the recipe has failed due to 1 of 8 different reasons. The Tag value will be set to 0 when the recipe first executes, then when the transfer has been successfully completed the value of the Confirmation Tag will be set to True.
If there is an error in the recording the Error Tag value will be set to non zero for one of the following causes:
    0 = No Error
    1 = No Records
    2 = Database Error
    3 = Timeout
    4 = Unable to delete Queued Record
    5 = Recipe is not licensed
    6 = One or more of Tags has Bad Quality
    7 = One or more of the Database Read Fields was Bad Quality
    8 = One or more of the Tags was not setup to write.", False, "")
        AddStr("TagForErrors", "", "", ClassProperty.ePropInputType.Tag, "Visible,UseTagValueForErrors.IsChecked")
        ' Timeout and FloatDeadband have empty conditions. They stay visible even with
        ' WriteAlwaysWithNoCheck enabled, although that mode's help says it does not wait for
        ' values to return within the deadband.
        AddDouble("Timeout", "Timeout", "The time in seconds the recipe execution will wait the values written to the Tags come back within the deadband.", 60, "", "Seconds")
        ' By the help text's rule with this 0.01 default, a Double written as 5.00 and read back
        ' as 5.006 differs by 0.006 and counts as confirmed, while 5.02 does not. The empty final
        ' argument means no unit caption.
        AddDouble("FloatDeadband", "Deadband", "The amount in engineering units that each single or double floating point value must be within range for the value transfer to be confirmed  This is not applicable for data types other than Single or Double Float.", 0.01, "", "")
        ' Detail is called on the value AddBool returns. The short description stays in AddBool
        ' and the longer explanation goes to Detail; Example is chained the same way elsewhere.
        AddBool("WriteAlwaysWithNoCheck", "Write All Values without Feedback", "When enabled, values read from the database are transferred without confirming each Tag's data source was written successfully.", False, "").
Detail("When enabled all of the values read from the database will be transferred and there will be no verification if the values have been successfully written to the data source of each Tag.  When enabled the Confirmation will occur as soon as the values have been read from the database successfully.")
        ' Shown only for the two wide-table types. Narrow types take tag names and values from
        ' rows rather than mapping fields, so there are no per-field nulls to skip.
        AddBool("SkipNullDBValues", "Skip Null DB Values", "When enabled the recipe will process any values read from the database and ignore fields with null values.  When disabled the recipe fill fail if any database fields contain null values.", False, "Visible,RecipeType.Wide_x_Table | RecipeType.Queued_x_Wide_x_Table")
        ' The condition lists Event_x_Driven and Specific_x_Time_x_of_x_Day and omits Continuous,
        ' matching the help text's statement that the option does not apply there.
        AddBool("KeepDBConnectionOpen", "Keep Database Connection Open", "When there is an event driven recipe the database connection will remain open between executions.  This is not applicalbe for Continuous execution type.", False, "Visible,ExecutionType.Event_x_Driven | ExecutionType.Specific_x_Time_x_of_x_Day")
        EndTab("Common")
        BeginTab("TabTags", "Tags", "appbar.Tag.png", "")
        ' Applies to narrow and queued narrow types only, with default column names TagName and
        ' TagValue. Example attaches a bracketed sample because names with spaces or punctuation
        ' must be wrapped in [ and ].
        AddStr("TagNameField", "Tag Name Field", "The field name in the table or view to use for the Tag to write to when the recipe type is a narrow table format.
Note: To specify non-standard characters and spaces put [ in front of the field name and ] at the end of the file name.", "TagName", "Visible,RecipeType.Narrow_x_Table | RecipeType.Queued_x_Narrow_x_Table").Example("[my.field-name value]")
        AddStr("TagValueField", "Value Field", "The field name in the table or view to use for the Value to write to when the recipe type is a narrow table format.
Note: To specify non-standard characters and spaces put [ in front of the field name and ] at the end of the file name.", "TagValue", "Visible,RecipeType.Narrow_x_Table | RecipeType.Queued_x_Narrow_x_Table").Example("[my.field-name value]")
        ' InstDetails is a local help string used only as the description of DBFields below. Its
        ' closing example is two literals joined by &, forming one string. By the help text's
        ' rule, #DB-Row:0000# on row 12 would give 0012.
        Dim InstDetails = "Dynamic Tag Name Aliasing is possible with one or more of the 3 alias types.  This is typically used with queries that will return multiple rows, but can used also with just a single row returned.
The alias definition is encapsulated with # and is replaced entirely with the value for the database, zero based row number, or field name.
   DB-Value: Changes the Tag Name based on the field value returned for the column name and data type specified.
       #DB-Value:FieldName:DBType:TextFormat#
       DBType = Integer, Double, Boolean, Date/Time, Single, Long, Short, SByte, String, NChar, Varchar, or NVarchar
       TextFormat is optional and is used to convert the native value from the database to a text string
       Example = #DB-Value:FieldName:Integer:0000#
   DB-Row: Changes the Tag Name based on the zero row number returned from the query.
       #DB-Row:TextFormat#
       Example = #DB-Row:0000#
   DB-Field: Changes the Tag Name based on the field name defined.
       #DB-Field#
   TAG-Value: Changes the Tag Name based on the tag value of a local tag.  Please note this feature does not currently support remote network tags.
       #TAG-Value:TagName.Variable:TextFormat#
       TextFormat is optional and is used to format the conversion the native tag value to a text string
       Example = #TAG-Value:TagName.Value:0000#
Example using dynamic tag aliasing: " & "#DB-FIELD#Row#DB-ROW:0000#id#DB-VALUE:id:Integer:0000#.Value
The tag name will be changed to Value1Row0000#id1234.Value for row 0 if the field name is Value1, and the value of Integer id column is 1234
The tag name will be changed to Value1Row0001#id5678.Value for row 1 if the field name is Value1, and the value of Integer id column is 5678

Stored Procedure: When obtaining values from Stored Procedure set the Field Name to the Stored Procedure Return Name."

        ' The two Title entries serve as headings. The input heading shares the condition of
        ' SPInputParameters, so it and its list appear together only for Wide_x_Table with a
        ' stored procedure; queued wide tables never show them.
        AddStr("SPInputparametersLabel", "Stored Procedure Input Parameters", "", "Stored Procedure Input Parameters", ClassProperty.ePropInputType.Title, "Visible,RecipeType.Wide_x_Table & UseStoredProcedure.IsChecked")
        AddObject("SPInputParameters", "", "Stored Procedure Input Parameters.", ClassProperty.ePropInputType.ColumnAliases, "Visible,RecipeType.Wide_x_Table & UseStoredProcedure.IsChecked")
        AddStr("DBFieldsLabel", "Stored Procedure Output Parameters", "", "Stored Procedure Output Parameters", ClassProperty.ePropInputType.Title, "Visible,RecipeType.Wide_x_Table & UseStoredProcedure.IsChecked")
        ' DBFields has a broader condition than its heading. It shows for Wide_x_Table,
        ' Queued_x_Wide_x_Table and OEM whether or not a stored procedure is used. It gains the
        ' Output Parameters heading only for a wide table with UseStoredProcedure checked.
        AddObject("DBFields", "", InstDetails, ClassProperty.ePropInputType.ColumnAliases, "Visible,RecipeType.Wide_x_Table | RecipeType.Queued_x_Wide_x_Table | RecipeType.OEM")
        EndTab("Tags")
        BeginTab("TabDatabase", "Database", "appbar.DB.png", "")
        ' The default provider is SQL_x_Server. The conditions below also use members this help
        ' text does not list, such as InfluxDB, so check both places when adding a provider.
        AddEnum(Of RecipeDBProviderTypes)("DBProvider", "Provider", "Database provider to use:
SQLServerDesktop_MSDE: Use SQL Server Desktop or MSDE database engine.
SQLServer: Use SQL Server or SQL Server Express.
MSAccess: Use Microsoft Access Jet Database engine.
Oracle: Use Oracle OLE-DB Provider. Does not automatically create database.
mySQL: Use mySQL database engine.
MongoDB: Use MongoDB engine.
Cassandra: Use Cassandra engine.
PostgreSQL: Use PostgreSQL engine.
MariaDB: Use MariaDB engine.
SQLite: Use SQLite engine.
Redshift: Use Amazon Redshift cloud services.
Firebase: Use Google Firebase.", RecipeDBProviderTypes.SQL_x_Server, "")
        ' Firebase uses this Url together with SecretKey and the DBUserName/DBPassword pair. No
        ' server, port or database-name entry includes Firebase in its condition.
        AddStr("Url", "Url", "The Firebase project URL this recipe connects to; enter your project's Realtime Database URL. Set this only when the database provider is Firebase.", "Visible,DBProvider.Firebase").Example("https://your-project-id.firebaseio.com")
        ' This entry shows for the listed providers, and for InfluxDB only at V1, and hides while
        ' the tag toggle is checked. For example, with InfluxDB at V2 this field is hidden, while
        ' the toggle below still shows because it tests DBProvider.InfluxDB without a version.
        AddStr("DBServerName", "Server", "The name of the datbase Server to use.  If you are are unsure what the server should be use your database admin tool and copy the Server from it.", "localhost", "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle | DBProvider.mySQL | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | (DBProvider.InfluxDB & InfluxDBVersion.V1)) & !UseTagValueForDBServerName.IsChecked")
        AddBool("UseTagValueForDBServerName", "Set Server Name with Tag -->", "When enabled the server name can be dynamically set with a Tag Parameter value.", False, "Visible,DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle | DBProvider.mySQL | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.InfluxDB")
        AddStr("TagForDBServerName", "", "When enabled the server name can be dynamically set with a Tag Parameter value.", ClassProperty.ePropInputType.Tag, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle | DBProvider.mySQL | DBProvider.MSMQ | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.InfluxDB) & UseTagValueForDBServerName.IsChecked")
        AddBool("MongoDBSrv", "Add Srv", "Adds +srv option to MondgoDB server.", False, "Visible,DBProvider.MongoDB")
        ' The instance created with New is replaced at once by the result of
        ' CreateDelayedEnumProp. That result is built from the list
        ' OASDataLog.localGetAmazonRegions returns and the default us-east-2. Only its PropValue
        ' is passed on to the non-generic AddEnum.
        Dim AmazonProp As New ClassProperty
        AmazonProp = CreateDelayedEnumProp("AmazonRegion", OASDataLog.localGetAmazonRegions(), "us-east-2")
        AddEnum("AmazonRegion", "Amazon Region", "The Amazon region to use with Redshift.", AmazonProp.PropValue, "Visible,DBProvider.Redshift")
        ' Cluster, AccessKey and SecretKey use the four-argument AddStr form, so the last argument
        ' is only the visibility condition. SecretKey is shared with Firebase.
        AddStr("Cluster", "Cluster", "The cluster to use with Redshift.", "Visible,DBProvider.Redshift")
        AddStr("AccessKey", "Access Key", "The access key to use with Redshift.", "Visible,DBProvider.Redshift")
        AddStr("SecretKey", "Secret Key", "The secret key to use with Redshift or Firebase.", "Visible,DBProvider.Redshift | DBProvider.Firebase")
        ' EnableSSL covers PostgreSQL, MariaDB and MongoDB, but the certificate and key paths show
        ' only for PostgreSQL and MariaDB with it checked. MongoDB therefore gets the switch
        ' without client-certificate entries.
        AddBool("EnableSSL", "Enable SSL", "Enable SSL/TLS for PostgreSQL, MariaDB, or MongoDB.", False, "Visible,(DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.MongoDB)")
        AddStr("SSLCertificate", "SSL Certificate", "The path to the SSL Certificate (client certificate for mutual TLS) for PostgreSQL or MariaDB.", "Visible,(DBProvider.PostgreSQL | DBProvider.MariaDB) & EnableSSL.IsChecked")
        AddStr("SSLKey", "SSL Key", "The path to the SSL Key (client key for mutual TLS) for PostgreSQL or MariaDB.", "Visible,(DBProvider.PostgreSQL | DBProvider.MariaDB) & EnableSSL.IsChecked")
        ' mySQL uses its own SSL mode enum, default Preferred, because EnableSSL is not shown for
        ' mySQL.
        AddEnum(Of MySQLSSLModes)("MySQLSSLMode", "SSL Mode", "SSL Mode to use for mySQL.", MySQLSSLModes.Preferred, "Visible,DBProvider.mySQL")
        ' Each provider has its own port entry with its own default, so changing provider shows a
        ' different entry rather than reusing one port. mySQL and MariaDB both default to 3306 but
        ' remain separate, and SQLServerPort covers both SQL Server variants.
        AddInt("MongoDBPort", "Port", "The port number to use for MongoDB.", 27017, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.MongoDB", "")
        AddInt("CassandraPort", "Port", "The port number to use for Cassandra.", 9042, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.Cassandra", "")
        AddInt("PostgreSQLPort", "Port", "The port number to use for PostgreSQL.", 5432, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.PostgreSQL", "")
        AddInt("SQLServerPort", "Port", "The port number to use for SQL Server.", 1433, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server", "")
        AddInt("OraclePort", "Port", "The port number to use for Oracle.", 1521, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.Oracle", "")
        AddInt("mySQLPort", "Port", "The port number to use for mySQL.", 3306, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.mySQL", "")
        AddInt("MariaDBPort", "Port", "The port number to use for MariaDB.", 3306, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.MariaDB", "")
        ' InfluxDBVersion splits the InfluxDB fields. V1 uses server, port, database name and user
        ' name/password, while V2 uses Url, Bucket, Org and Token.
        AddEnum(Of VersionTypes)("InfluxDBVersion", "Version", "InfluxDB version.", VersionTypes.V1, "Visible,DBProvider.InfluxDB")
        AddStr("InfluxDBUrl", "Url", "The InfluxDB Url to connect to.
For local connections find the Url within the file C:\Users\<user>\.influxdbv2\configs.", "Visible,DBProvider.InfluxDB & InfluxDBVersion.V2").Example("http://localhost:8086 (common default for local connections)")
        AddStr("InfluxDBBucket", "Bucket", "InfluxDB Bucket to read from.
Do not use a bucket name that contains ' (single quote)", "Visible,DBProvider.InfluxDB & InfluxDBVersion.V2")
        AddStr("InfluxDBOrg", "Org", "InfluxDB Organization.
For local connections find the Organization within the file C:\Users\<user>\.influxdbv2\configs.", "Visible,DBProvider.InfluxDB & InfluxDBVersion.V2")
        AddStr("InfluxDBToken", "Token", "InfluxDB Token with read access to the bucket.
For local connections find the Token within the file C:\Users\<user>\.influxdbv2\configs.", "Visible,DBProvider.InfluxDB & InfluxDBVersion.V2")
        AddInt("InfluxDBPort", "Port", "The port number to use for InfluxDB.", 8086, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.InfluxDB & InfluxDBVersion.V1", "")
        AddInt("RedshiftPort", "Port", "The port number to use for Redshift.", 5439, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.Redshift", "")
        AddBool("OracleUseTNSNamesFile", "Use TNSNames File", "When enabled the Database property will be set to the service name within the tnsnames.ora file that is specified.
Set the Database property to the ConnectionString to use with the tnsnames.ora file.", False, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.Oracle")
        AddStr("OracleTNSNamesFolder", "TNSNames Folder", "The folder path where the tnsnames.ora file is located.", ClassProperty.ePropInputType.Folder, "Visible,DBProvider.Oracle & OracleUseTNSNamesFile.IsChecked")
        ' The help text concatenates OEMSettings.OEM_Access_Remote_Mapped_Drive_Web_Page when the
        ' list is built. The tag toggle below lists the same providers but drops the negated term,
        ' so the toggle stays visible while this field hides once it is checked.
        AddStr("DatabaseName", "Database", "The name of the Database to log to.
When using SQLite or Microsoft Access specify the full path of the database.
When logging to a mapped drive with Access refer to " & OEMSettings.OEM_Access_Remote_Mapped_Drive_Web_Page & "
When using Oracle set this to the service name within the tnsnames.ora file when Use TNSNames File is enabled.", "Visible,((DBProvider.InfluxDB & InfluxDBVersion.V1) | DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.MS_x_Access | DBProvider.Oracle | DBProvider.mySQL | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.SQLite | DBProvider.Redshift) & !UseTagValueForDatabaseName.IsChecked").Example("C:\DatabaseName.mdb for older versions and C:\DatabaseName.accdb for Access 2007 and greater.")
        AddBool("UseTagValueForDatabaseName", "Set Database Name with Tag -->", "When enabled the database name can be dynamically set with a Tag Parameter value.", False, "Visible,(DBProvider.InfluxDB & InfluxDBVersion.V1) | DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.MS_x_Access | DBProvider.Oracle | DBProvider.mySQL | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.SQLite | DBProvider.Redshift")
        AddStr("TagForDatabaseName", "", "When enabled the database name can be dynamically set with a Tag Parameter value.", ClassProperty.ePropInputType.Tag, "Visible,((DBProvider.InfluxDB & InfluxDBVersion.V1) | DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.MS_x_Access | DBProvider.Oracle | DBProvider.mySQL | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.SQLite | DBProvider.Redshift) & UseTagValueForDatabaseName.IsChecked")
        ' TableName and its toggle have no provider term, so they show for every provider. Only
        ' UseTagValueForTableName decides whether TableName or TagForTableName is visible.
        AddStr("TableName", "Table or View", "The name of the Table, View, or Stored Procedure to read the data from.", "Visible,!UseTagValueForTableName.IsChecked")
        AddBool("UseTagValueForTableName", "Set Table Name with Tag -->", "When enabled the table name, view, or stored procedure can be dynamically set with a Tag Parameter value.", False, "")
        AddStr("TagForTableName", "", "When enabled the table name can be dynamically set with a Tag Parameter value.", ClassProperty.ePropInputType.Tag, "Visible,UseTagValueForTableName.IsChecked")
        ' The default is OASSystem.WinOS rather than a literal. DBUserName and DBPassword hide for
        ' the two SQL Server providers only while this is checked, and stay shown for the other
        ' listed providers.
        AddBool("UseWinNTAuthentication", "Use Windows Authentication", "Use Windows Logon Security Authentication when the provider is set to SQL Server Desktop or SQL Server.", OASSystem.WinOS, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server")
        AddStr("DBUserName", "User Name", "User Name for database security.", "Visible,((DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & !UseWinNTAuthentication.IsChecked) | DBProvider.MS_x_Access | DBProvider.Oracle | DBProvider.ODBC | DBProvider.mySQL | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | (DBProvider.InfluxDB & InfluxDBVersion.V1) | DBProvider.Redshift | DBProvider.Firebase")
        ' Uses the PasswordString input kind and otherwise repeats DBUserName's condition exactly.
        AddStr("DBPassword", "Password", "Password for database security.", ClassProperty.ePropInputType.PasswordString, "Visible,((DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & !UseWinNTAuthentication.IsChecked) | DBProvider.MS_x_Access | DBProvider.Oracle | DBProvider.ODBC | DBProvider.mySQL | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | (DBProvider.InfluxDB & InfluxDBVersion.V1) | DBProvider.Redshift | DBProvider.Firebase")

        ' Defaults to True. For both SQL Server providers the condition has no SSL term, so the
        ' entry always shows there; PostgreSQL, MariaDB, mySQL and MongoDB also need EnableSSL
        ' checked.
        AddBool("TrustServerCertificate", "Trust Server Certificate", "Accept the database server's certificate without validating it (encrypt but don't verify).", True, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) | ((DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.mySQL | DBProvider.MongoDB) & EnableSSL.IsChecked)").
            Detail("Turn off to validate the server certificate against a trusted CA. Applies to SQL Server (always encrypted) and, when Enable SSL is on, to PostgreSQL / MariaDB / mySQL / MongoDB.")
        ' ConnectTimeout (15 seconds) is limited to the SQL Server providers, while CommandTimeout
        ' (30 seconds) has an empty condition and shows for every provider. The final AddInt
        ' argument is the unit caption.
        AddInt("ConnectTimeout", "Connect Timeout", "The amount of time to wait for the connection to succeed.", 15, ClassProperty.ePropInputType.Standard, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server)", "Seconds")
        AddInt("CommandTimeout", "Command Timeout", "The command timeout set for the database transaction.", 30, ClassProperty.ePropInputType.Standard, "", "Seconds")
        ' All three query-string entries require UseStoredProcedure unchecked, so with a stored
        ' procedure none of them shows. Otherwise QueryString and TagForQueryString swap on
        ' UseTagValueForQueryString.
        AddStr("QueryString", "Query String", "The query string to use to find matching records to retrieve.  This is optional and you can leave it blank.", "Visible,!UseTagValueForQueryString.IsChecked & !UseStoredProcedure.IsChecked")
        AddBool("UseTagValueForQueryString", "Set Query String with Tag -->", "When enabled the Query String will be dynamically set based on the value form a String Tag.", False, "Visible,!UseStoredProcedure.IsChecked")
        AddStr("TagForQueryString", "", "Tag value that will update the Query String.", ClassProperty.ePropInputType.Tag, "Visible,UseTagValueForQueryString.IsChecked & !UseStoredProcedure.IsChecked")
        ' Shown only for the two queued types, the ones whose help text says records are deleted
        ' after a successful run.
        AddBool("AllowDeleteWithoutOrderBy", "Allow Delete Without ORDER BY", "For a Queued recipe type that deletes a record, allows the record to be deleted without ORDER BY in the Query String.", False, "Visible,RecipeType.Queued_x_Wide_x_Table | RecipeType.Queued_x_Narrow_x_Table").
            Detail("Applicable when obtaining records from a View or Query within the database engine that already sorts the records.")
        EndTab("Database")
        ' m_TagProps is a class field not declared here; whatever it holds after
        ' EndTab("Database") is what callers receive.
        Return m_TagProps
    End Function

End Class
