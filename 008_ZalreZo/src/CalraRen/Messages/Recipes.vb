Imports System.Text.Json.Serialization
Imports Newtonsoft.Json

Namespace CalraRen.Messages

    ''' <summary>
    ''' A plain data holder with public fields and no constructor, so every member of a new instance
    ''' is Nothing until the deserializer or a caller fills it. Nothing here means "not given", and
    ''' it is the test GetNamesAndValues uses to leave a setting out.
    ''' </summary>
    Public Class Recipes

        ''' <summary>
        ''' Each attribute maps the field to a JSON key. Required.Default lets the key be absent.
        ''' NullValueHandling.Ignore leaves the field untouched when the input holds an explicit
        ''' null, and omits the field from output when it is Nothing. The same three settings repeat
        ''' on every field below, so only the key text differs from one field to the next.
        ''' </summary>
        <JsonProperty(PropertyName:="name", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public Name As String

        ''' <summary>
        ''' Typed Object, like most settings here, so the runtime type of the stored value depends
        ''' on the JSON token: a string, a number and a boolean each arrive as a different boxed
        ''' type. Code that reads this field has to convert the value itself.
        ''' </summary>
        <JsonProperty(PropertyName:="Recipe_Active", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public RecipeActive As Object

        <JsonProperty(PropertyName:="Use_Tag_Value_To_Activate_Recipe", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueToActivateRecipe As Object

        <JsonProperty(PropertyName:="Tag_For_Activate_Recipe", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForActivateRecipe As Object

        <JsonProperty(PropertyName:="Recipe_Type", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public RecipeType As Object

        <JsonProperty(PropertyName:="Tag_For_Execute", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForExecute As Object

        <JsonProperty(PropertyName:="Execution_Type", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public ExecutionType As Object

        <JsonProperty(PropertyName:="Execution_Rate", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public ExecutionRate As Object

        <JsonProperty(PropertyName:="Time_Of_Day_To_Execute", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public TimeOfDayToExecute As Object

        <JsonProperty(PropertyName:="Use_Tag_Value_For_Confirmation", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForConfirmation As Object

        <JsonProperty(PropertyName:="Tag_For_Confirmation", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForConfirmation As Object

        <JsonProperty(PropertyName:="Use_Tag_Value_For_Errors", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForErrors As Object

        <JsonProperty(PropertyName:="Tag_For_Errors", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForErrors As Object

        <JsonProperty(PropertyName:="Timeout", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public Timeout As Object

        ''' <summary>
        ''' The JSON key is "Deadband", while the field and the name emitted by GetNamesAndValues
        ''' are "FloatDeadband". A search by either spelling finds only one side of the mapping.
        ''' </summary>
        <JsonProperty(PropertyName:="Deadband", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public FloatDeadband As Object

        <JsonProperty(PropertyName:="Write_Always_With_No_Check", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public WriteAlwaysWithNoCheck As Object

        <JsonProperty(PropertyName:="Skip_Null_DB_Values", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public SkipNullDBValues As Object

        <JsonProperty(PropertyName:="Keep_DB_Connection_Open", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public KeepDBConnectionOpen As Object

        <JsonProperty(PropertyName:="Use_Stored_Procedure", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public UseStoredProcedure As Object

        ''' <summary>
        ''' Read from and written to JSON as an array of RecipeField objects. GetNamesAndValues
        ''' turns it into a packed Object array under the name "SPInputParameters" and emits it
        ''' after DBFields.
        ''' </summary>
        <JsonProperty(PropertyName:="SP_Input_Parameters", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public SPInputParameters As List(Of RecipeField)

        ''' <summary>
        ''' Declared after SPInputParameters, yet GetNamesAndValues emits it before that list.
        ''' Output order therefore follows the method, not the declarations.
        ''' </summary>
        <JsonProperty(PropertyName:="DBFields", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public DBFields As List(Of RecipeField)

        <JsonProperty(PropertyName:="Tag_Name_Field", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public TagNameField As Object

        <JsonProperty(PropertyName:="Tag_Value_Field", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public TagValueField As Object

        <JsonProperty(PropertyName:="DB_Provider", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public DBProvider As Object

        <JsonProperty(PropertyName:="DB_Server_Name", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public DBServerName As Object

        <JsonProperty(PropertyName:="Use_Tag_Value_For_DB_Server_Name", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForDBServerName As Object

        ''' <summary>
        ''' The key text "Tag_For_For_DB_Server_Name" is not derived from the field name. Renaming
        ''' either one does not change the other, and input must use this key text for the value to
        ''' land in this field.
        ''' </summary>
        <JsonProperty(PropertyName:="Tag_For_For_DB_Server_Name", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForDBServerName As Object

        <JsonProperty(PropertyName:="Url", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public Url As Object

        <JsonProperty(PropertyName:="Amazon_Region", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public AmazonRegion As Object

        <JsonProperty(PropertyName:="MongoDB_Srv", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public MongoDBSrv As Object

        <JsonProperty(PropertyName:="Cluster", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public Cluster As Object

        ''' <summary>
        ''' AccessKey and SecretKey, like DBPassword and InfluxDBToken further down, are held as
        ''' ordinary field values. GetNamesAndValues passes them into its values array whenever they
        ''' are set.
        ''' </summary>
        <JsonProperty(PropertyName:="Access_Key", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public AccessKey As Object

        <JsonProperty(PropertyName:="Secret_Key", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public SecretKey As Object

        <JsonProperty(PropertyName:="Enable_SSL", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public EnableSSL As Object

        <JsonProperty(PropertyName:="SSL_Certificate", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public SSLCertificate As Object

        <JsonProperty(PropertyName:="SSL_Key", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public SSLKey As Object

        <JsonProperty(PropertyName:="MySQL_SSL_Mode", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public MySQLSSLMode As Object

        <JsonProperty(PropertyName:="MongoDB_Port", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public MongoDBPort As Object

        <JsonProperty(PropertyName:="Cassandra_Port", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public CassandraPort As Object

        <JsonProperty(PropertyName:="PostgreSQL_Port", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public PostgreSQLPort As Object

        <JsonProperty(PropertyName:="SQL_Server_Port", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public SQLServerPort As Object

        <JsonProperty(PropertyName:="Oracle_Port", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public OraclePort As Object

        ''' <summary>
        ''' Both the field and the key start with a lowercase "mySQL", unlike MySQLSSLMode above.
        ''' The name emitted by GetNamesAndValues keeps this same lowercase spelling.
        ''' </summary>
        <JsonProperty(PropertyName:="mySQL_Port", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public mySQLPort As Object

        <JsonProperty(PropertyName:="MariaDB_Port", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public MariaDBPort As Object

        <JsonProperty(PropertyName:="InfluxDB_Port", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public InfluxDBPort As Object

        <JsonProperty(PropertyName:="Redshift_Port", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public RedshiftPort As Object

        <JsonProperty(PropertyName:="Oracle_Use_TNS_Names_File", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public OracleUseTNSNamesFile As Object

        <JsonProperty(PropertyName:="Oracle_TNS_Names_Folder", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public OracleTNSNamesFolder As Object

        <JsonProperty(PropertyName:="Database_Name", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public DatabaseName As Object

        <JsonProperty(PropertyName:="Use_Tag_Value_For_Database_Name", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForDatabaseName As Object

        <JsonProperty(PropertyName:="Tag_For_Database_Name", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForDatabaseName As Object

        <JsonProperty(PropertyName:="Table_Name", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public TableName As Object

        <JsonProperty(PropertyName:="Use_Tag_Value_For_Table_Name", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForTableName As Object

        <JsonProperty(PropertyName:="Tag_For_Table_Name", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForTableName As Object

        <JsonProperty(PropertyName:="Use_WinNT_Authentication", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public UseWinNTAuthentication As Object

        <JsonProperty(PropertyName:="DB_User_Name", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public DBUserName As Object

        <JsonProperty(PropertyName:="DB_Password", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public DBPassword As Object

        <JsonProperty(PropertyName:="Trust_Server_Certificate", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public TrustServerCertificate As Object

        <JsonProperty(PropertyName:="Connect_Timeout", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public ConnectTimeout As Object

        <JsonProperty(PropertyName:="Command_Timeout", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public CommandTimeout As Object

        <JsonProperty(PropertyName:="InfluxDB_Version", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public InfluxDBVersion As Object

        <JsonProperty(PropertyName:="InfluxDB_Url", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public InfluxDBUrl As Object

        <JsonProperty(PropertyName:="InfluxDB_Bucket", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public InfluxDBBucket As Object

        <JsonProperty(PropertyName:="InfluxDB_Org", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public InfluxDBOrg As Object

        <JsonProperty(PropertyName:="InfluxDB_Token", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public InfluxDBToken As Object

        <JsonProperty(PropertyName:="Query_String", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public QueryString As Object

        <JsonProperty(PropertyName:="Use_Tag_Value_For_Query_String", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public UseTagValueForQueryString As Object

        <JsonProperty(PropertyName:="Tag_For_Query_String", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public TagForQueryString As Object

        <JsonProperty(PropertyName:="Allow_Delete_Without_Order_By", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public AllowDeleteWithoutOrderBy As Object

        <JsonProperty(PropertyName:="OEM_Code", Required:=Required.Default, NullValueHandling:=NullValueHandling.Ignore)>
        Public OEMCode As Object

        ''' <summary>
        ''' Builds two parallel arrays that describe this recipe: index k of the names array is the
        ''' member name for the value at index k of the values array. Scalar members are visited in
        ''' a fixed sequence and added only when not Nothing, so the array length depends on how
        ''' many settings were given. An instance with nothing set returns two empty arrays. The
        ''' names are the VB member names, not the JSON keys.
        ''' </summary>
        Friend Function GetNamesAndValues() As Object()

            ' An anonymous type groups the two lists for local use. Each emitted member gets
            ' exactly one Add to each list, which keeps their indexes aligned.
            Dim namesAndValues = New With {
            .names = New List(Of String),
            .values = New List(Of Object)
        }

            ' Each block checks one member for Nothing and, if it is set, appends its name and its
            ' value together. A new member needs both calls inside one block, or every later value
            ' shifts against its name. Example: with only Name and Timeout set, names is {"Name",
            ' "Timeout"} and values holds those two values at indexes 0 and 1.
            If Name IsNot Nothing Then
                namesAndValues.names.Add("Name")
                namesAndValues.values.Add(Name)
            End If

            If RecipeActive IsNot Nothing Then
                namesAndValues.names.Add("RecipeActive")
                namesAndValues.values.Add(RecipeActive)
            End If

            If UseTagValueToActivateRecipe IsNot Nothing Then
                namesAndValues.names.Add("UseTagValueToActivateRecipe")
                namesAndValues.values.Add(UseTagValueToActivateRecipe)
            End If

            If TagForActivateRecipe IsNot Nothing Then
                namesAndValues.names.Add("TagForActivateRecipe")
                namesAndValues.values.Add(TagForActivateRecipe)
            End If

            If RecipeType IsNot Nothing Then
                namesAndValues.names.Add("RecipeType")
                namesAndValues.values.Add(RecipeType)
            End If

            If TagForExecute IsNot Nothing Then
                namesAndValues.names.Add("TagForExecute")
                namesAndValues.values.Add(TagForExecute)
            End If

            If ExecutionType IsNot Nothing Then
                namesAndValues.names.Add("ExecutionType")
                namesAndValues.values.Add(ExecutionType)
            End If

            If ExecutionRate IsNot Nothing Then
                namesAndValues.names.Add("ExecutionRate")
                namesAndValues.values.Add(ExecutionRate)
            End If

            If TimeOfDayToExecute IsNot Nothing Then
                namesAndValues.names.Add("TimeOfDayToExecute")
                namesAndValues.values.Add(TimeOfDayToExecute)
            End If

            If UseTagValueForConfirmation IsNot Nothing Then
                namesAndValues.names.Add("UseTagValueForConfirmation")
                namesAndValues.values.Add(UseTagValueForConfirmation)
            End If

            If TagForConfirmation IsNot Nothing Then
                namesAndValues.names.Add("TagForConfirmation")
                namesAndValues.values.Add(TagForConfirmation)
            End If

            If UseTagValueForErrors IsNot Nothing Then
                namesAndValues.names.Add("UseTagValueForErrors")
                namesAndValues.values.Add(UseTagValueForErrors)
            End If

            If TagForErrors IsNot Nothing Then
                namesAndValues.names.Add("TagForErrors")
                namesAndValues.values.Add(TagForErrors)
            End If

            If Timeout IsNot Nothing Then
                namesAndValues.names.Add("Timeout")
                namesAndValues.values.Add(Timeout)
            End If

            If FloatDeadband IsNot Nothing Then
                namesAndValues.names.Add("FloatDeadband")
                namesAndValues.values.Add(FloatDeadband)
            End If

            If WriteAlwaysWithNoCheck IsNot Nothing Then
                namesAndValues.names.Add("WriteAlwaysWithNoCheck")
                namesAndValues.values.Add(WriteAlwaysWithNoCheck)
            End If

            If SkipNullDBValues IsNot Nothing Then
                namesAndValues.names.Add("SkipNullDBValues")
                namesAndValues.values.Add(SkipNullDBValues)
            End If

            If KeepDBConnectionOpen IsNot Nothing Then
                namesAndValues.names.Add("KeepDBConnectionOpen")
                namesAndValues.values.Add(KeepDBConnectionOpen)
            End If

            If UseStoredProcedure IsNot Nothing Then
                namesAndValues.names.Add("UseStoredProcedure")
                namesAndValues.values.Add(UseStoredProcedure)
            End If

            ' TagNameField and TagValueField follow straight after UseStoredProcedure here. The
            ' two list members declared between them are handled at the end of the method instead.
            If TagNameField IsNot Nothing Then
                namesAndValues.names.Add("TagNameField")
                namesAndValues.values.Add(TagNameField)
            End If

            If TagValueField IsNot Nothing Then
                namesAndValues.names.Add("TagValueField")
                namesAndValues.values.Add(TagValueField)
            End If

            If DBProvider IsNot Nothing Then
                namesAndValues.names.Add("DBProvider")
                namesAndValues.values.Add(DBProvider)
            End If

            If DBServerName IsNot Nothing Then
                namesAndValues.names.Add("DBServerName")
                namesAndValues.values.Add(DBServerName)
            End If

            If UseTagValueForDBServerName IsNot Nothing Then
                namesAndValues.names.Add("UseTagValueForDBServerName")
                namesAndValues.values.Add(UseTagValueForDBServerName)
            End If

            If TagForDBServerName IsNot Nothing Then
                namesAndValues.names.Add("TagForDBServerName")
                namesAndValues.values.Add(TagForDBServerName)
            End If

            If Url IsNot Nothing Then
                namesAndValues.names.Add("Url")
                namesAndValues.values.Add(Url)
            End If

            If AmazonRegion IsNot Nothing Then
                namesAndValues.names.Add("AmazonRegion")
                namesAndValues.values.Add(AmazonRegion)
            End If

            If MongoDBSrv IsNot Nothing Then
                namesAndValues.names.Add("MongoDBSrv")
                namesAndValues.values.Add(MongoDBSrv)
            End If

            If Cluster IsNot Nothing Then
                namesAndValues.names.Add("Cluster")
                namesAndValues.values.Add(Cluster)
            End If

            If AccessKey IsNot Nothing Then
                namesAndValues.names.Add("AccessKey")
                namesAndValues.values.Add(AccessKey)
            End If

            If SecretKey IsNot Nothing Then
                namesAndValues.names.Add("SecretKey")
                namesAndValues.values.Add(SecretKey)
            End If

            If EnableSSL IsNot Nothing Then
                namesAndValues.names.Add("EnableSSL")
                namesAndValues.values.Add(EnableSSL)
            End If

            If SSLCertificate IsNot Nothing Then
                namesAndValues.names.Add("SSLCertificate")
                namesAndValues.values.Add(SSLCertificate)
            End If

            If SSLKey IsNot Nothing Then
                namesAndValues.names.Add("SSLKey")
                namesAndValues.values.Add(SSLKey)
            End If

            If MySQLSSLMode IsNot Nothing Then
                namesAndValues.names.Add("MySQLSSLMode")
                namesAndValues.values.Add(MySQLSSLMode)
            End If

            If MongoDBPort IsNot Nothing Then
                namesAndValues.names.Add("MongoDBPort")
                namesAndValues.values.Add(MongoDBPort)
            End If

            If CassandraPort IsNot Nothing Then
                namesAndValues.names.Add("CassandraPort")
                namesAndValues.values.Add(CassandraPort)
            End If

            If PostgreSQLPort IsNot Nothing Then
                namesAndValues.names.Add("PostgreSQLPort")
                namesAndValues.values.Add(PostgreSQLPort)
            End If

            If SQLServerPort IsNot Nothing Then
                namesAndValues.names.Add("SQLServerPort")
                namesAndValues.values.Add(SQLServerPort)
            End If

            If OraclePort IsNot Nothing Then
                namesAndValues.names.Add("OraclePort")
                namesAndValues.values.Add(OraclePort)
            End If

            If mySQLPort IsNot Nothing Then
                namesAndValues.names.Add("mySQLPort")
                namesAndValues.values.Add(mySQLPort)
            End If

            If MariaDBPort IsNot Nothing Then
                namesAndValues.names.Add("MariaDBPort")
                namesAndValues.values.Add(MariaDBPort)
            End If

            If InfluxDBPort IsNot Nothing Then
                namesAndValues.names.Add("InfluxDBPort")
                namesAndValues.values.Add(InfluxDBPort)
            End If

            If RedshiftPort IsNot Nothing Then
                namesAndValues.names.Add("RedshiftPort")
                namesAndValues.values.Add(RedshiftPort)
            End If

            If OracleUseTNSNamesFile IsNot Nothing Then
                namesAndValues.names.Add("OracleUseTNSNamesFile")
                namesAndValues.values.Add(OracleUseTNSNamesFile)
            End If

            If OracleTNSNamesFolder IsNot Nothing Then
                namesAndValues.names.Add("OracleTNSNamesFolder")
                namesAndValues.values.Add(OracleTNSNamesFolder)
            End If

            If DatabaseName IsNot Nothing Then
                namesAndValues.names.Add("DatabaseName")
                namesAndValues.values.Add(DatabaseName)
            End If

            If UseTagValueForDatabaseName IsNot Nothing Then
                namesAndValues.names.Add("UseTagValueForDatabaseName")
                namesAndValues.values.Add(UseTagValueForDatabaseName)
            End If

            If TagForDatabaseName IsNot Nothing Then
                namesAndValues.names.Add("TagForDatabaseName")
                namesAndValues.values.Add(TagForDatabaseName)
            End If

            If TableName IsNot Nothing Then
                namesAndValues.names.Add("TableName")
                namesAndValues.values.Add(TableName)
            End If

            If UseTagValueForTableName IsNot Nothing Then
                namesAndValues.names.Add("UseTagValueForTableName")
                namesAndValues.values.Add(UseTagValueForTableName)
            End If

            If TagForTableName IsNot Nothing Then
                namesAndValues.names.Add("TagForTableName")
                namesAndValues.values.Add(TagForTableName)
            End If

            If UseWinNTAuthentication IsNot Nothing Then
                namesAndValues.names.Add("UseWinNTAuthentication")
                namesAndValues.values.Add(UseWinNTAuthentication)
            End If

            ' TrustServerCertificate is emitted before DBUserName and DBPassword, although it is
            ' declared after them. A consumer that reads by position rather than by name sees this
            ' order.
            If TrustServerCertificate IsNot Nothing Then
                namesAndValues.names.Add("TrustServerCertificate")
                namesAndValues.values.Add(TrustServerCertificate)
            End If

            If DBUserName IsNot Nothing Then
                namesAndValues.names.Add("DBUserName")
                namesAndValues.values.Add(DBUserName)
            End If

            If DBPassword IsNot Nothing Then
                namesAndValues.names.Add("DBPassword")
                namesAndValues.values.Add(DBPassword)
            End If

            If ConnectTimeout IsNot Nothing Then
                namesAndValues.names.Add("ConnectTimeout")
                namesAndValues.values.Add(ConnectTimeout)
            End If

            If CommandTimeout IsNot Nothing Then
                namesAndValues.names.Add("CommandTimeout")
                namesAndValues.values.Add(CommandTimeout)
            End If

            If InfluxDBVersion IsNot Nothing Then
                namesAndValues.names.Add("InfluxDBVersion")
                namesAndValues.values.Add(InfluxDBVersion)
            End If

            If InfluxDBUrl IsNot Nothing Then
                namesAndValues.names.Add("InfluxDBUrl")
                namesAndValues.values.Add(InfluxDBUrl)
            End If

            If InfluxDBBucket IsNot Nothing Then
                namesAndValues.names.Add("InfluxDBBucket")
                namesAndValues.values.Add(InfluxDBBucket)
            End If

            If InfluxDBOrg IsNot Nothing Then
                namesAndValues.names.Add("InfluxDBOrg")
                namesAndValues.values.Add(InfluxDBOrg)
            End If

            If InfluxDBToken IsNot Nothing Then
                namesAndValues.names.Add("InfluxDBToken")
                namesAndValues.values.Add(InfluxDBToken)
            End If

            If QueryString IsNot Nothing Then
                namesAndValues.names.Add("QueryString")
                namesAndValues.values.Add(QueryString)
            End If

            If UseTagValueForQueryString IsNot Nothing Then
                namesAndValues.names.Add("UseTagValueForQueryString")
                namesAndValues.values.Add(UseTagValueForQueryString)
            End If

            If TagForQueryString IsNot Nothing Then
                namesAndValues.names.Add("TagForQueryString")
                namesAndValues.values.Add(TagForQueryString)
            End If

            If AllowDeleteWithoutOrderBy IsNot Nothing Then
                namesAndValues.names.Add("AllowDeleteWithoutOrderBy")
                namesAndValues.values.Add(AllowDeleteWithoutOrderBy)
            End If

            If OEMCode IsNot Nothing Then
                namesAndValues.names.Add("OEMCode")
                namesAndValues.values.Add(OEMCode)
            End If

            ' A list member is not emitted as the list itself. Its value is a flat Object array
            ' that stores the entry count in a header and then gives each RecipeField property its
            ' own block, so a reader can slice out the four blocks by offset.
            If DBFields IsNot Nothing Then
                namesAndValues.names.Add("DBFields")
                Dim tempList = DBFields
                Dim tempCount = tempList.Count
                ' An upper bound of tempCount * 4 - 1 + 2 gives a length of 4 * tempCount + 2: two
                ' header slots plus four slots per entry. An empty list gives an upper bound of 1,
                ' so the array is only the two-slot header and the loop below does not run.
                Dim tempData(tempCount * 4 - 1 + 2) As Object
                ' Slot 0 always holds the constant 3. Slot 1 holds the entry count, which a reader
                ' needs to find where each block starts.
                tempData(0) = 3
                tempData(1) = tempCount

                ' Entries are laid out block by block, not row by row. With n entries, entry i's
                ' four properties sit at offsets 2 + i, 2 + n + i, 2 + 2n + i and 2 + 3n + i.
                ' Example with n = 2: FieldName at 2 and 3, TagNames at 4 and 5, DataType at 6 and
                ' 7, TextLength at 8 and 9, for a length of 10.
                For i As Integer = 0 To tempCount - 1
                    ' Each entry is dereferenced to read its properties, so the list must not
                    ' contain Nothing. A Nothing entry raises NullReferenceException and aborts
                    ' the whole call.
                    Dim item = tempList(i)
                    tempData(i + 2) = item.FieldName
                    tempData(i + tempCount + 2) = item.TagNames
                    tempData(i + tempCount * 2 + 2) = item.DataType
                    tempData(i + tempCount * 3 + 2) = item.TextLength
                Next

                ' The whole packed array becomes one element of values. It matches the single
                ' "DBFields" entry added to names before packing began, so the two lists stay
                ' aligned.
                namesAndValues.values.Add(tempData)

            End If

            ' Packed exactly like DBFields above, with the same header constant, count slot and
            ' four blocks. Any change to the layout has to be made in both blocks so that readers
            ' can decode both lists the same way.
            If SPInputParameters IsNot Nothing Then
                namesAndValues.names.Add("SPInputParameters")
                Dim tempList = SPInputParameters
                Dim tempCount = tempList.Count
                ' The sizing rule is the same as for DBFields. For 3 parameters the array has 3 *
                ' 4 + 2 = 14 slots, indexes 0 through 13.
                Dim tempData(tempCount * 4 - 1 + 2) As Object
                tempData(0) = 3
                tempData(1) = tempCount

                For i As Integer = 0 To tempCount - 1
                    Dim item = tempList(i)
                    tempData(i + 2) = item.FieldName
                    tempData(i + tempCount + 2) = item.TagNames
                    tempData(i + tempCount * 2 + 2) = item.DataType
                    tempData(i + tempCount * 3 + 2) = item.TextLength
                Next

                namesAndValues.values.Add(tempData)

            End If

            ' Returns an Object array of exactly two elements: a String() of names at index 0 and
            ' an Object() of values at index 1, both of the same length. Callers cast each element
            ' back to its array type before use.
            Return ({namesAndValues.names.ToArray, namesAndValues.values.ToArray})

        End Function

    End Class


End Namespace
