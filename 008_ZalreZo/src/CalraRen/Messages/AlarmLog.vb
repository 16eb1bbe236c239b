' Holds one alarm-logging configuration as public fields that Newtonsoft.Json fills from, or
' writes to, JSON objects. The JSON keys are the PropertyName strings in the attributes.
' GetNamesAndValues flattens whichever fields are set into two parallel arrays, one of field names
' and one of values, so other code in the assembly can walk the settings without reflecting over
' the class. The fields are the only state the two parts share: deserialization leaves absent or
' null keys as Nothing, and the flattening step uses Nothing to decide what to leave out. No code
' here checks or converts a value, so each one is passed on as stored.
Imports Newtonsoft.Json

Namespace CalraRen.Messages

    ''' <summary>
    ''' The class has no constructor or validation, so a new instance has all 80 fields at Nothing,
    ''' and GetNamesAndValues on it returns two empty arrays. The JSON keys differ from the field
    ''' names, using underscores and a lowercase "name" for Name. GetNamesAndValues reports the
    ''' field names, so mapping back to JSON needs the attribute strings here, not the output names.
    ''' </summary>
    Public Class AlarmLog

        ''' <summary>
        ''' Name and the two arrays below are the only typed fields. NullValueHandling.Ignore makes
        ''' the serializer skip the key when the field is Nothing, and makes the deserializer skip a
        ''' JSON null so the field keeps its value. Required.Default means a missing key raises no
        ''' error.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="name", Required:=Required.Default)> Public Name As String
        ''' <summary>
        ''' A field declared without an As clause is Object, so it takes whatever the JSON held:
        ''' true becomes a boxed Boolean, an integer such as 30 a boxed Int64, text a String, and an
        ''' array or object a JToken. Nothing here narrows the type, so code that consumes these
        ''' values must check or convert them itself.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Logging_Active", Required:=Required.Default)> Public LoggingActive
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Tag_Value_To_Activate_Logging", Required:=Required.Default)> Public UseTagValueToActivateLogging
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Tag_For_Activate_Logging", Required:=Required.Default)> Public TagForActivateLogging
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Remove_Old_Data", Required:=Required.Default)> Public RemoveOldData
        ''' <summary>
        ''' Because the field is untyped, a JSON value of 7 arrives as a boxed Int64 7 and a value
        ''' of "7" arrives as the String "7". Both pass through GetNamesAndValues unchanged, and
        ''' nothing treats them alike.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Remove_Old_Data_Days", Required:=Required.Default)> Public RemoveOldDataDays
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Web_History_Time_Offset", Required:=Required.Default)> Public WebHistoryTimeOffset
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Include_Active_Alarm", Required:=Required.Default)> Public IncludeActiveAlarm
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Include_Not_Active_Alarm", Required:=Required.Default)> Public IncludeNotActiveAlarm
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Include_Active_Acked_Alarm", Required:=Required.Default)> Public IncludeActiveAckedAlarm
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Include_Not_Active_Acked_Alarm", Required:=Required.Default)> Public IncludeNotActiveAckedAlarm
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Include_System_Alarm", Required:=Required.Default)> Public IncludeSystemAlarm
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Include_OPC_Alarm", Required:=Required.Default)> Public IncludeOPCAlarm
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Include_Tag_Client_Alarm", Required:=Required.Default)> Public IncludeTagClientAlarm
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Include_High_High_Alarm", Required:=Required.Default)> Public IncludeHighHighAlarm
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Include_High_Alarm", Required:=Required.Default)> Public IncludeHighAlarm
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Include_Low_Alarm", Required:=Required.Default)> Public IncludeLowAlarm
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Include_Low_Low_Alarm", Required:=Required.Default)> Public IncludeLowLowAlarm
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Include_Digital_Alarm", Required:=Required.Default)> Public IncludeDigitalAlarm
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Include_ROC_Alarm", Required:=Required.Default)> Public IncludeROCAlarm
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Include_Tag_Events", Required:=Required.Default)> Public IncludeTagEvents
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Include_Operator_Events", Required:=Required.Default)> Public IncludeOperatorEvents
        ''' <summary>
        ''' MinPriority and MaxPriority are stored separately and never compared, so a minimum above
        ''' the maximum is kept and reported as is.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Min_Priority", Required:=Required.Default)> Public MinPriority
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Max_Priority", Required:=Required.Default)> Public MaxPriority
        ''' <summary>
        ''' These String arrays need a JSON array of strings under their keys. An empty JSON array
        ''' gives a zero-length array, which is not Nothing, so it still appears in
        ''' GetNamesAndValues.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Alarm_Groups", Required:=Required.Default)> Public AlarmGroups() As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Network_Nodes", Required:=Required.Default)> Public NetworkNodes() As String
        ''' <summary>
        ''' LogToDB and LogToCSV are separate fields, so both, one or neither may be set. Each is
        ''' reported whenever it is not Nothing, and nothing checks the two against each other.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Log_To_DB", Required:=Required.Default)> Public LogToDB
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="DB_Provider", Required:=Required.Default)> Public DBProvider
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="DB_Server_Name", Required:=Required.Default)> Public DBServerName
        ''' <summary>
        ''' Each Use_Tag_Value flag is paired with its Tag_For field by name only. The two are
        ''' stored and reported separately, with no check that a tag is present when the flag is
        ''' set.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Tag_Value_For_DB_Server_Name", Required:=Required.Default)> Public UseTagValueForDBServerName
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Tag_For_DB_Server_Name", Required:=Required.Default)> Public TagForDBServerName
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="MongoDB_Srv", Required:=Required.Default)> Public MongoDBSrv
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Enable_SSL", Required:=Required.Default)> Public EnableSSL
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="SSL_Certificate", Required:=Required.Default)> Public SSLCertificate
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="SSL_Key", Required:=Required.Default)> Public SSLKey
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="MySQL_SSL_Mode", Required:=Required.Default)> Public MySQLSSLMode
        ''' <summary>
        ''' Each database kind has its own port field. A port is reported whenever it is set,
        ''' whatever DBProvider holds, because nothing here ties a port to the provider.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="MongoDB_Port", Required:=Required.Default)> Public MongoDBPort
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Cassandra_Port", Required:=Required.Default)> Public CassandraPort
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="PostgreSQL_Port", Required:=Required.Default)> Public PostgreSQLPort
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="SQL_Server_Port", Required:=Required.Default)> Public SQLServerPort
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Oracle_Port", Required:=Required.Default)> Public OraclePort
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="mySQL_Port", Required:=Required.Default)> Public mySQLPort
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="MariaDB_Port", Required:=Required.Default)> Public MariaDBPort
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="InfluxDB_Port", Required:=Required.Default)> Public InfluxDBPort
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="InfluxDB_Version", Required:=Required.Default)> Public InfluxDBVersion
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="InfluxDB_Bucket", Required:=Required.Default)> Public InfluxDBBucket
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="InfluxDB_Org", Required:=Required.Default)> Public InfluxDBOrg
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="InfluxDB_Url", Required:=Required.Default)> Public InfluxDBUrl
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="InfluxDB_Token", Required:=Required.Default)> Public InfluxDBToken
        ''' <summary>
        ''' Url, SecretKey, Cluster, AccessKey and AmazonRegion are untyped. Together with
        ''' RedshiftPort they form the last group that GetNamesAndValues reports.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Url", Required:=Required.Default)> Public Url
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Secret_Key", Required:=Required.Default)> Public SecretKey
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Cluster", Required:=Required.Default)> Public Cluster
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Access_Key", Required:=Required.Default)> Public AccessKey
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Amazon_Region", Required:=Required.Default)> Public AmazonRegion
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Redshift_Port", Required:=Required.Default)> Public RedshiftPort
        ''' <summary>
        ''' The two Oracle TNS settings are reported next to each other near the end, after
        ''' DateTimeFieldHighRes, and away from OraclePort.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Oracle_Use_TNS_Names_File", Required:=Required.Default)> Public OracleUseTNSNamesFile
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Oracle_TNS_Names_Folder", Required:=Required.Default)> Public OracleTNSNamesFolder
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Database_Name", Required:=Required.Default)> Public DatabaseName
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Tag_Value_For_Database_Name", Required:=Required.Default)> Public UseTagValueForDatabaseName
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Tag_For_Database_Name", Required:=Required.Default)> Public TagForDatabaseName
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Table_Name", Required:=Required.Default)> Public TableName
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Tag_Value_For_Table_Name", Required:=Required.Default)> Public UseTagValueForTableName
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Tag_For_Table_Name", Required:=Required.Default)> Public TagForTableName
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_WinNT_Authentication", Required:=Required.Default)> Public UseWinNTAuthentication
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="DB_User_Name", Required:=Required.Default)> Public DBUserName
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="DB_Password", Required:=Required.Default)> Public DBPassword
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Trust_Server_Certificate", Required:=Required.Default)> Public TrustServerCertificate
        ''' <summary>
        ''' ConnectTimeout is passed on exactly as deserialized, with no unit, default or range
        ''' applied. A missing key simply leaves it out of the flattened result.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Connect_Timeout", Required:=Required.Default)> Public ConnectTimeout
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Log_One_Record_Per_Alarm", Required:=Required.Default)> Public LogOneRecordPerAlarm
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Date_Time_Field_High_Res", Required:=Required.Default)> Public DateTimeFieldHighRes
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Log_To_CSV", Required:=Required.Default)> Public LogToCSV
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Path_For_CSV_File_Name", Required:=Required.Default)> Public PathForCSVFileName
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Tag_Value_To_Change_Path_For_CSV_File_Name", Required:=Required.Default)> Public UseTagValueToChangePathForCSVFileName
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Tag_For_Path_For_CSV_File_Name", Required:=Required.Default)> Public TagForPathForCSVFileName
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="CSV_File_Name", Required:=Required.Default)> Public CSVFileName
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Tag_Value_To_Change_CSV_File_Name", Required:=Required.Default)> Public UseTagValueToChangeCSVFileName
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Tag_For_CSV_File_Name", Required:=Required.Default)> Public TagForCSVFileName
        ''' <summary>
        ''' The three Append flags are independent. GetNamesAndValues reports them right after
        ''' LogToCSV and before the CSV path and file-name settings, which is not their declaration
        ''' order.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Append_Date_To_CSV_File_Name", Required:=Required.Default)> Public AppendDateToCSVFileName
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Append_Hour_To_CSV_File_Name", Required:=Required.Default)> Public AppendHourToCSVFileName
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Append_Minute_To_CSV_File_Name", Required:=Required.Default)> Public AppendMinuteToCSVFileName

        ''' <summary>
        ''' The method tests each of the 80 fields against Nothing in a fixed, hand-written order.
        ''' For each one that is set, it appends the field's name and its value at the same
        ''' position. It returns a two-element Object array: element 0 is a String array of names
        ''' and element 1 an Object array of values, so a caller must cast both. For example, with
        ''' only Name = "North" and LogToDB = True set, the result is {{"Name", "LogToDB"},
        ''' {"North", True}}. A new field is reported only if a block with both Adds is written here
        ''' for it.
        ''' </summary>
        Friend Function GetNamesAndValues() As Object()
            ' Names and Values grow in lockstep, because every branch below adds to both. So index
            ' i of one always pairs with index i of the other, and adding to only one list would
            ' shift every later pair.
            Dim Names As New List(Of String)
            Dim Values As New List(Of Object)

            'General
            If Name IsNot Nothing Then
                ' The key strings are the field names, not the JSON property names, so this
                ' reports "Name" although the JSON key is "name".
                Names.Add("Name")
                Values.Add(Name)
            End If
            ' Only Nothing is left out. A boxed False, a zero, an empty String or a zero-length
            ' array is still reported, so an explicit false in the JSON shows up here while an
            ' absent or null key does not.
            If NetworkNodes IsNot Nothing Then
                Names.Add("NetworkNodes")
                ' The whole NetworkNodes array goes into Values as one element, not one element
                ' per node, so the caller finds a String array at that index.
                Values.Add(NetworkNodes)
            End If
            ' The Include flags follow in a fixed sequence. This order alone decides which index a
            ' name gets, so any caller that reads by position instead of searching Names depends
            ' on it.
            If IncludeActiveAlarm IsNot Nothing Then
                Names.Add("IncludeActiveAlarm")
                Values.Add(IncludeActiveAlarm)
            End If
            If IncludeNotActiveAlarm IsNot Nothing Then
                Names.Add("IncludeNotActiveAlarm")
                Values.Add(IncludeNotActiveAlarm)
            End If
            If IncludeActiveAckedAlarm IsNot Nothing Then
                Names.Add("IncludeActiveAckedAlarm")
                Values.Add(IncludeActiveAckedAlarm)
            End If
            If IncludeNotActiveAckedAlarm IsNot Nothing Then
                Names.Add("IncludeNotActiveAckedAlarm")
                Values.Add(IncludeNotActiveAckedAlarm)
            End If
            ' Each block repeats one pattern: test the field, then add a literal name and the
            ' value. The compiler cannot catch a typo in a literal, so a misspelled name would be
            ' reported as written.
            If IncludeSystemAlarm IsNot Nothing Then
                Names.Add("IncludeSystemAlarm")
                Values.Add(IncludeSystemAlarm)
            End If
            If IncludeOPCAlarm IsNot Nothing Then
                Names.Add("IncludeOPCAlarm")
                Values.Add(IncludeOPCAlarm)
            End If
            If IncludeTagClientAlarm IsNot Nothing Then
                Names.Add("IncludeTagClientAlarm")
                Values.Add(IncludeTagClientAlarm)
            End If
            If IncludeHighHighAlarm IsNot Nothing Then
                Names.Add("IncludeHighHighAlarm")
                Values.Add(IncludeHighHighAlarm)
            End If
            If IncludeHighAlarm IsNot Nothing Then
                Names.Add("IncludeHighAlarm")
                Values.Add(IncludeHighAlarm)
            End If
            If IncludeLowAlarm IsNot Nothing Then
                Names.Add("IncludeLowAlarm")
                Values.Add(IncludeLowAlarm)
            End If
            If IncludeLowLowAlarm IsNot Nothing Then
                Names.Add("IncludeLowLowAlarm")
                Values.Add(IncludeLowLowAlarm)
            End If
            If IncludeDigitalAlarm IsNot Nothing Then
                Names.Add("IncludeDigitalAlarm")
                Values.Add(IncludeDigitalAlarm)
            End If
            If IncludeROCAlarm IsNot Nothing Then
                Names.Add("IncludeROCAlarm")
                Values.Add(IncludeROCAlarm)
            End If
            ' Priorities sit between the alarm-type flags and AlarmGroups, with MinPriority first.
            ' Either can appear without the other.
            If MinPriority IsNot Nothing Then
                Names.Add("MinPriority")
                Values.Add(MinPriority)
            End If
            If MaxPriority IsNot Nothing Then
                Names.Add("MaxPriority")
                Values.Add(MaxPriority)
            End If
            ' The array itself is added, not a copy, so a later change to its elements through the
            ' field is also seen through the returned Values.
            If AlarmGroups IsNot Nothing Then
                Names.Add("AlarmGroups")
                Values.Add(AlarmGroups)
            End If
            ' The activation settings and the old-data removal pair come next. Each is tested on
            ' its own, so UseTagValueToActivateLogging can appear without TagForActivateLogging.
            If LoggingActive IsNot Nothing Then
                Names.Add("LoggingActive")
                Values.Add(LoggingActive)
            End If
            If UseTagValueToActivateLogging IsNot Nothing Then
                Names.Add("UseTagValueToActivateLogging")
                Values.Add(UseTagValueToActivateLogging)
            End If
            If TagForActivateLogging IsNot Nothing Then
                Names.Add("TagForActivateLogging")
                Values.Add(TagForActivateLogging)
            End If
            If RemoveOldData IsNot Nothing Then
                Names.Add("RemoveOldData")
                Values.Add(RemoveOldData)
            End If
            If RemoveOldDataDays IsNot Nothing Then
                Names.Add("RemoveOldDataDays")
                Values.Add(RemoveOldDataDays)
            End If
            ' The CSV block runs from here through TagForCSVFileName. Each path or file-name
            ' setting sits next to its tag switch and tag.
            If LogToCSV IsNot Nothing Then
                Names.Add("LogToCSV")
                Values.Add(LogToCSV)
            End If
            If AppendDateToCSVFileName IsNot Nothing Then
                Names.Add("AppendDateToCSVFileName")
                Values.Add(AppendDateToCSVFileName)
            End If
            If AppendHourToCSVFileName IsNot Nothing Then
                Names.Add("AppendHourToCSVFileName")
                Values.Add(AppendHourToCSVFileName)
            End If
            If AppendMinuteToCSVFileName IsNot Nothing Then
                Names.Add("AppendMinuteToCSVFileName")
                Values.Add(AppendMinuteToCSVFileName)
            End If
            If PathForCSVFileName IsNot Nothing Then
                Names.Add("PathForCSVFileName")
                Values.Add(PathForCSVFileName)
            End If
            If UseTagValueToChangePathForCSVFileName IsNot Nothing Then
                Names.Add("UseTagValueToChangePathForCSVFileName")
                Values.Add(UseTagValueToChangePathForCSVFileName)
            End If
            If TagForPathForCSVFileName IsNot Nothing Then
                Names.Add("TagForPathForCSVFileName")
                Values.Add(TagForPathForCSVFileName)
            End If
            If CSVFileName IsNot Nothing Then
                Names.Add("CSVFileName")
                Values.Add(CSVFileName)
            End If
            If UseTagValueToChangeCSVFileName IsNot Nothing Then
                Names.Add("UseTagValueToChangeCSVFileName")
                Values.Add(UseTagValueToChangeCSVFileName)
            End If
            If TagForCSVFileName IsNot Nothing Then
                Names.Add("TagForCSVFileName")
                Values.Add(TagForCSVFileName)
            End If
            ' In the database block, provider, server, database, table, authentication and
            ' credential fields come first. Their tag-switch alternatives follow together after
            ' DBPassword.
            If LogToDB IsNot Nothing Then
                Names.Add("LogToDB")
                Values.Add(LogToDB)
            End If
            If DBProvider IsNot Nothing Then
                Names.Add("DBProvider")
                Values.Add(DBProvider)
            End If
            If DBServerName IsNot Nothing Then
                Names.Add("DBServerName")
                Values.Add(DBServerName)
            End If
            If DatabaseName IsNot Nothing Then
                Names.Add("DatabaseName")
                Values.Add(DatabaseName)
            End If
            If TableName IsNot Nothing Then
                Names.Add("TableName")
                Values.Add(TableName)
            End If
            If UseWinNTAuthentication IsNot Nothing Then
                Names.Add("UseWinNTAuthentication")
                Values.Add(UseWinNTAuthentication)
            End If
            If TrustServerCertificate IsNot Nothing Then
                Names.Add("TrustServerCertificate")
                Values.Add(TrustServerCertificate)
            End If
            If DBUserName IsNot Nothing Then
                Names.Add("DBUserName")
                Values.Add(DBUserName)
            End If
            If DBPassword IsNot Nothing Then
                Names.Add("DBPassword")
                Values.Add(DBPassword)
            End If
            If UseTagValueForDBServerName IsNot Nothing Then
                Names.Add("UseTagValueForDBServerName")
                Values.Add(UseTagValueForDBServerName)
            End If
            If TagForDBServerName IsNot Nothing Then
                Names.Add("TagForDBServerName")
                Values.Add(TagForDBServerName)
            End If
            If UseTagValueForDatabaseName IsNot Nothing Then
                Names.Add("UseTagValueForDatabaseName")
                Values.Add(UseTagValueForDatabaseName)
            End If
            If TagForDatabaseName IsNot Nothing Then
                Names.Add("TagForDatabaseName")
                Values.Add(TagForDatabaseName)
            End If
            If UseTagValueForTableName IsNot Nothing Then
                Names.Add("UseTagValueForTableName")
                Values.Add(UseTagValueForTableName)
            End If
            If TagForTableName IsNot Nothing Then
                Names.Add("TagForTableName")
                Values.Add(TagForTableName)
            End If
            ' IncludeTagEvents and IncludeOperatorEvents are declared with the other Include flags
            ' but reported here, after the database tag settings.
            If IncludeTagEvents IsNot Nothing Then
                Names.Add("IncludeTagEvents")
                Values.Add(IncludeTagEvents)
            End If
            If IncludeOperatorEvents IsNot Nothing Then
                Names.Add("IncludeOperatorEvents")
                Values.Add(IncludeOperatorEvents)
            End If
            If LogOneRecordPerAlarm IsNot Nothing Then
                Names.Add("LogOneRecordPerAlarm")
                Values.Add(LogOneRecordPerAlarm)
            End If
            ' Connection details for each database kind follow: MongoDBSrv, the SSL settings, then
            ' one port per database kind in a fixed sequence.
            If MongoDBSrv IsNot Nothing Then
                Names.Add("MongoDBSrv")
                Values.Add(MongoDBSrv)
            End If
            If EnableSSL IsNot Nothing Then
                Names.Add("EnableSSL")
                Values.Add(EnableSSL)
            End If
            If SSLCertificate IsNot Nothing Then
                Names.Add("SSLCertificate")
                Values.Add(SSLCertificate)
            End If
            If SSLKey IsNot Nothing Then
                Names.Add("SSLKey")
                Values.Add(SSLKey)
            End If
            If MySQLSSLMode IsNot Nothing Then
                Names.Add("MySQLSSLMode")
                Values.Add(MySQLSSLMode)
            End If
            If MongoDBPort IsNot Nothing Then
                Names.Add("MongoDBPort")
                Values.Add(MongoDBPort)
            End If
            If CassandraPort IsNot Nothing Then
                Names.Add("CassandraPort")
                Values.Add(CassandraPort)
            End If
            If PostgreSQLPort IsNot Nothing Then
                Names.Add("PostgreSQLPort")
                Values.Add(PostgreSQLPort)
            End If
            If SQLServerPort IsNot Nothing Then
                Names.Add("SQLServerPort")
                Values.Add(SQLServerPort)
            End If
            If OraclePort IsNot Nothing Then
                Names.Add("OraclePort")
                Values.Add(OraclePort)
            End If
            If mySQLPort IsNot Nothing Then
                Names.Add("mySQLPort")
                Values.Add(mySQLPort)
            End If
            If MariaDBPort IsNot Nothing Then
                Names.Add("MariaDBPort")
                Values.Add(MariaDBPort)
            End If
            If InfluxDBPort IsNot Nothing Then
                Names.Add("InfluxDBPort")
                Values.Add(InfluxDBPort)
            End If
            ' ConnectTimeout, WebHistoryTimeOffset and DateTimeFieldHighRes sit between the ports
            ' and the Oracle and InfluxDB options. WebHistoryTimeOffset is declared near the top
            ' but reported here.
            If ConnectTimeout IsNot Nothing Then
                Names.Add("ConnectTimeout")
                Values.Add(ConnectTimeout)
            End If
            If WebHistoryTimeOffset IsNot Nothing Then
                Names.Add("WebHistoryTimeOffset")
                Values.Add(WebHistoryTimeOffset)
            End If
            If DateTimeFieldHighRes IsNot Nothing Then
                Names.Add("DateTimeFieldHighRes")
                Values.Add(DateTimeFieldHighRes)
            End If
            If OracleUseTNSNamesFile IsNot Nothing Then
                Names.Add("OracleUseTNSNamesFile")
                Values.Add(OracleUseTNSNamesFile)
            End If
            If OracleTNSNamesFolder IsNot Nothing Then
                Names.Add("OracleTNSNamesFolder")
                Values.Add(OracleTNSNamesFolder)
            End If
            ' The InfluxDB settings other than the port are reported together, in version, bucket,
            ' org, URL, token order.
            If InfluxDBVersion IsNot Nothing Then
                Names.Add("InfluxDBVersion")
                Values.Add(InfluxDBVersion)
            End If
            If InfluxDBBucket IsNot Nothing Then
                Names.Add("InfluxDBBucket")
                Values.Add(InfluxDBBucket)
            End If
            If InfluxDBOrg IsNot Nothing Then
                Names.Add("InfluxDBOrg")
                Values.Add(InfluxDBOrg)
            End If
            If InfluxDBUrl IsNot Nothing Then
                Names.Add("InfluxDBUrl")
                Values.Add(InfluxDBUrl)
            End If
            If InfluxDBToken IsNot Nothing Then
                Names.Add("InfluxDBToken")
                Values.Add(InfluxDBToken)
            End If
            ' Url is separate from InfluxDBUrl and each is reported under its own name, so both
            ' can appear in one result.
            If Url IsNot Nothing Then
                Names.Add("Url")
                Values.Add(Url)
            End If
            If SecretKey IsNot Nothing Then
                Names.Add("SecretKey")
                Values.Add(SecretKey)
            End If
            If Cluster IsNot Nothing Then
                Names.Add("Cluster")
                Values.Add(Cluster)
            End If
            If AccessKey IsNot Nothing Then
                Names.Add("AccessKey")
                Values.Add(AccessKey)
            End If
            If AmazonRegion IsNot Nothing Then
                Names.Add("AmazonRegion")
                Values.Add(AmazonRegion)
            End If
            If RedshiftPort IsNot Nothing Then
                Names.Add("RedshiftPort")
                Values.Add(RedshiftPort)
            End If

            ' ToArray copies each list into a new array, but the values in it are the same
            ' references the fields hold. With no field set, both arrays have length 0 and the
            ' outer array still has two elements.
            Return {Names.ToArray, Values.ToArray}

        End Function

    End Class


End Namespace
