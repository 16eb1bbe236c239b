' Carries one data-log configuration from a JSON body to the caller as two parallel arrays, one of
' setting names and one of their values. Json.NET fills the public fields by the JSON names given
' in their JsonProperty attributes, and turns the DBFields and Narrow_Tags arrays into
' DataLogField and DataLogTagAlias lists. GetNamesAndValues then walks every field in a fixed
' order and adds a name and a value for each one that is not Nothing. It packs the two lists into
' array records at the end. It only reads the fields, so it can run after deserialization as often
' as needed and gives the same arrays while the instance is unchanged. The nested Namespace blocks
' put the class in CalraRen.Messages, the namespace the CalraRen code also uses for
' Messages.Response.
Imports Newtonsoft.Json

Namespace CalraRen


Namespace Messages
#Disable Warning IDE1006 ' Naming Styles

    ''' <summary>
    ''' Wire model for one data-log configuration. Apart from Name and the two lists, every member
    ''' is declared without a type, so it is Object. Under the default serializer settings it holds
    ''' what Json.NET produced: a Long for integers, a Double for decimals, a Boolean, a String, or
    ''' a JToken for nested objects and arrays. No property is required, so any subset may be sent.
    ''' The naming-style warning is off around the class because names such as Date_Format and
    ''' mySQLPort do not follow it.
    ''' </summary>
    Public Class DataLog

        ''' <summary>
        ''' This is the only JSON name in lower case. The key passed on is "Name".
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="name", Required:=Required.Default)>
        Public Name As String

        ''' <summary>
        ''' Json.NET first tries an exact match on "Logging_Type" and then a case-insensitive one,
        ''' so "logging_type" fills this field too. The key passed on drops the underscores and
        ''' becomes "LoggingType". Most members follow that rule, and the ones that do not carry
        ''' their own summary.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Logging_Type", Required:=Required.Default)>
        Public LoggingType

        ''' <summary>
        ''' Required.Default lets this key be absent or null without a deserialization error, as on
        ''' every member here. A body that leaves out Logging_Rate keeps the field Nothing.
        ''' GetNamesAndValues then sends no LoggingRate entry at all, not a default rate.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Logging_Rate", Required:=Required.Default)>
        Public LoggingRate

        ''' <summary>
        ''' No code ties this value to TagForLoggingRate below. Sending one without the other passes
        ''' each on by itself, so any rule that links them has to be kept by whatever reads the
        ''' flattened arrays.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Tag_Value_For_Logging_Rate", Required:=Required.Default)>
        Public UseTagValueForLoggingRate

        ''' <summary>
        ''' An empty string is not Nothing. "Tag_For_Logging_Rate":"" therefore still gives a
        ''' TagForLoggingRate entry whose value is "". Only a missing key or a JSON null keeps the
        ''' setting out.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Tag_For_Logging_Rate", Required:=Required.Default)>
        Public TagForLoggingRate

        ''' <summary>
        ''' Nothing here parses the value, but Json.NET's default date handling works while reading.
        ''' A string in ISO 8601 date-time form arrives as a DateTime, while a bare time text such
        ''' as "08:00" stays a String.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Snapshot_Time", Required:=Required.Default)>
        Public SnapshotTime

        ''' <summary>
        ''' A value sent as true arrives as a boxed Boolean. The string "true" stays a String and
        ''' the number 1 becomes a boxed Long. No code here coerces them, and all three forms are
        ''' passed on as they are.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Logging_Active", Required:=Required.Default)>
        Public LoggingActive

        ''' <summary>
        ''' This is paired by name with TagForActivateLogging. As with the logging-rate pair, each
        ''' half is passed on independently of the other.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Tag_Value_To_Activate_Logging", Required:=Required.Default)>
        Public UseTagValueToActivateLogging

        ''' <summary>
        ''' If an instance already holds a value here and is then populated again from a body with a
        ''' JSON null, the old value stays. NullValueHandling.Ignore skips the assignment rather
        ''' than clearing the field.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Tag_For_Activate_Logging", Required:=Required.Default)>
        Public TagForActivateLogging

        ''' <summary>
        ''' A JSON object sent here becomes a JObject and an array becomes a JArray. Either is
        ''' passed on as that token without being flattened, unlike the two List members, whose
        ''' elements are unpacked into records.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Tag_For_Event_Driven_Logging", Required:=Required.Default)>
        Public TagForEventDrivenLogging

        ''' <summary>
        ''' Like the other Object members, this takes whatever JSON type was sent. A number and a
        ''' string that look alike therefore reach the output as different .NET types.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Event_Driven_Digital_Log_Type", Required:=Required.Default)>
        Public EventDrivenDigitalLogType

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Perform_OPC_Device_Read", Required:=Required.Default)>
        Public PerformOPCDeviceRead

        ''' <summary>
        ''' Confirmation and Errors each come as a Use_Tag_Value_For_ value and a Tag_For_ name. All
        ''' four are separate members and are sent in declaration order, each value before its tag.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Tag_Value_For_Confirmation", Required:=Required.Default)>
        Public UseTagValueForConfirmation

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Tag_For_Confirmation", Required:=Required.Default)>
        Public TagForConfirmation

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Tag_Value_For_Errors", Required:=Required.Default)>
        Public UseTagValueForErrors

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Tag_For_Errors", Required:=Required.Default)>
        Public TagForErrors

        ''' <summary>
        ''' A long JSON name such as this maps by the underscore rule to
        ''' "ConfirmWithSuccessWhenWrittenToBuffer". Only the JSON name in the attribute has to
        ''' match the body.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Confirm_With_Success_When_Written_To_Buffer", Required:=Required.Default)>
        Public ConfirmWithSuccessWhenWrittenToBuffer

        ''' <summary>
        ''' UseDateAndTimeField, DateTimeFieldName and DateTimeFieldHighRes are sent in that order
        ''' when set, each as its own entry. A field name sent without the flag is still passed on.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Date_And_Time_Field", Required:=Required.Default)>
        Public UseDateAndTimeField

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="DateTime_Field_Name", Required:=Required.Default)>
        Public DateTimeFieldName

        ''' <summary>
        ''' Sent as "DateTime_Field_High_Precision" but passed on under the key
        ''' "DateTimeFieldHighRes".
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="DateTime_Field_High_Precision", Required:=Required.Default)>
        Public DateTimeFieldHighRes

        ''' <summary>
        ''' WithTimeZone and LogWithTimeZone are separate JSON names with separate keys. Setting one
        ''' does not fill the other, and a body may send both.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="With_Time_Zone", Required:=Required.Default)>
        Public WithTimeZone

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Log_With_Time_Zone", Required:=Required.Default)>
        Public LogWithTimeZone

        ''' <summary>
        ''' Date_Format and Time_Format keep the underscore in the member name, the JSON name and
        ''' the key passed on.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Date_Format", Required:=Required.Default)>
        Public Date_Format

        ''' <summary>
        ''' Like Date_Format, the value is passed on untouched. Nothing checks its content or tests
        ''' it against Date_Format.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Time_Format", Required:=Required.Default)>
        Public Time_Format

        ''' <summary>
        ''' IncludeTimeField and TimeFieldName form a value-and-name pair. As with the date-and-time
        ''' pair above, the name is sent even when the value is absent.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Include_Time_Field", Required:=Required.Default)>
        Public IncludeTimeField

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Time_Field_Name", Required:=Required.Default)>
        Public TimeFieldName

        ''' <summary>
        ''' The Use_..._Field JSON names are passed on under keys ending in FieldName, e.g.
        ''' "Use_MilliSecond_Field" becomes "UseMilliSecondFieldName". The same holds for the micro-
        ''' and nanosecond flags.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_MilliSecond_Field", Required:=Required.Default)>
        Public UseMilliSecondFieldName

        ''' <summary>
        ''' MilliSecond_Field_Name becomes the key "MilliSecondFieldName", and the flag above
        ''' becomes "UseMilliSecondFieldName". The two keys differ only by the Use prefix. The
        ''' micro- and nanosecond pairs below have the same shape.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="MilliSecond_Field_Name", Required:=Required.Default)>
        Public MilliSecondFieldName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_MicroSecond_Field", Required:=Required.Default)>
        Public UseMicroSecondFieldName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="MicroSecond_Field_Name", Required:=Required.Default)>
        Public MicroSecondFieldName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_NanoSecond_Field", Required:=Required.Default)>
        Public UseNanoSecondFieldName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="NanoSecond_Field_Name", Required:=Required.Default)>
        Public NanoSecondFieldName

        ''' <summary>
        ''' The JSON array is read into DataLogField objects. GetNamesAndValues does not pass the
        ''' list itself; it packs it into one flat Object array.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="DBFields", Required:=Required.Default)>
        Public DBFields As List(Of DataLogField)

        ''' <summary>
        ''' The Narrow_ JSON names are passed on under DataChange keys, e.g. "Narrow_Tag_Field_Name"
        ''' becomes "DataChangeTagFieldName".
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Narrow_Tag_Field_Name", Required:=Required.Default)>
        Public DataChangeTagFieldName

        ''' <summary>
        ''' Narrow_Value_Field_Name becomes "DataChangeValueFieldName" by the same
        ''' Narrow-to-DataChange renaming as the tag field name above.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Narrow_Value_Field_Name", Required:=Required.Default)>
        Public DataChangeValueFieldName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Narrow_Value_Data_Type", Required:=Required.Default)>
        Public DataChangeValueDataType

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Narrow_Value_Text_Length", Required:=Required.Default)>
        Public DataChangeValueTextLength

        ''' <summary>
        ''' The JSON array is read into DataLogTagAlias objects. It is passed on under the key
        ''' "DataChangeTagsWithAlias" as an interleaved String array.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Narrow_Tags", Required:=Required.Default)>
        Public Narrow_Tags As List(Of DataLogTagAlias)

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Log_Boolean_True_As_1", Required:=Required.Default)>
        Public LogBooleanTrueAs1

        ''' <summary>
        ''' A deadband sent as 0.5 arrives as a boxed Double and one sent as 1 as a boxed Long. Two
        ''' bodies that mean similar numbers can therefore pass on values of different types.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Data_Change_Deadband", Required:=Required.Default)>
        Public DataChangeDeadband

        ''' <summary>
        ''' This and the flags that follow through Write_Single_After_Multiple_Write_Fail are sent
        ''' in declaration order in the flattened output.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Increment_Time_When_Multiple_Tags_Per_Field", Required:=Required.Default)>
        Public IncrementTimeWhenMultipleTagsPerField

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Disable_New_Time_Stamp_Check", Required:=Required.Default)>
        Public DisableNewTimeStampCheck

        ''' <summary>
        ''' The three Do_Not_Buffer_ members are independent of each other, and each is sent only
        ''' when present.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Do_Not_Buffer_When_Nulls_Are_Not_Allowed_In_Database", Required:=Required.Default)>
        Public DoNotBufferWhenNullsAreNotAllowedInDatabase

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Do_Not_Buffer_On_Error", Required:=Required.Default)>
        Public DoNotBufferOnError

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Do_Not_Buffer_On_Primary_Index_Failure", Required:=Required.Default)>
        Public DoNotBufferOnPrimaryIndexFailure

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Write_Single_After_Multiple_Write_Fail", Required:=Required.Default)>
        Public WriteSingleAfterMultipleWriteFail

        ''' <summary>
        ''' Number_Of_Retries, Retry_Wait_Time and Reconnect_Time are declared in that order but
        ''' sent as NumberOfRetries, ReconnectTime, RetryWaitTime. Only their positions in the
        ''' flattened arrays change.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Number_Of_Retries", Required:=Required.Default)>
        Public NumberOfRetries

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Retry_Wait_Time", Required:=Required.Default)>
        Public RetryWaitTime

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Reconnect_Time", Required:=Required.Default)>
        Public ReconnectTime

        ''' <summary>
        ''' Sent as "Single_Insert_Timeout" but passed on under the key "Timeout".
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Single_Insert_Timeout", Required:=Required.Default)>
        Public Timeout

        ''' <summary>
        ''' In the output the write settings run MultipleWriteWithTableLock,
        ''' MultipleWriteWithFireEvents, BulkCopyBatchSize, BulkCopyTimeout, Timeout, then the three
        ''' retry settings, with MultipleWriteLimit after them. That differs from the order declared
        ''' here.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Bulk_Copy_Timeout", Required:=Required.Default)>
        Public BulkCopyTimeout

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Multiple_Write_With_TableLock", Required:=Required.Default)>
        Public MultipleWriteWithTableLock

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Multiple_Write_With_FireEvents", Required:=Required.Default)>
        Public MultipleWriteWithFireEvents

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Bulk_Copy_Batch_Size", Required:=Required.Default)>
        Public BulkCopyBatchSize

        ''' <summary>
        ''' Sent as "Number_Of_Records_For_Bulk_Write" but passed on under the key
        ''' "MultipleWriteLimit".
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Number_Of_Records_For_Bulk_Write", Required:=Required.Default)>
        Public MultipleWriteLimit

        ''' <summary>
        ''' No arithmetic is done on the offset here. -5 passes as a boxed Long and -5.5 as a boxed
        ''' Double.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Time_Stamp_Offset_Hours", Required:=Required.Default)>
        Public TimeStampOffsetHours

        ''' <summary>
        ''' ConvertTimestampsToUTC and ConvertTimestampsToLocalTime are independent members. Both
        ''' may be set at once, and both are then passed on, since nothing here checks one against
        ''' the other.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Convert_Timestamps_To_UTC", Required:=Required.Default)>
        Public ConvertTimestampsToUTC

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Convert_Timestamps_To_Local_Time", Required:=Required.Default)>
        Public ConvertTimestampsToLocalTime

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Create_Primary_Index_For_Event_Logging", Required:=Required.Default)>
        Public CreatePrimaryIndexForEventLogging

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Keep_Items_On_Scan_When_Disabled", Required:=Required.Default)>
        Public KeepItemsOnScanWhenDisabled

        ''' <summary>
        ''' DisableLoggingInitialValuesOnActive and DisableLoggingNullValues are sent one after the
        ''' other, each only when present in the body.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Disable_Logging_Initial_Values_On_Active", Required:=Required.Default)>
        Public DisableLoggingInitialValuesOnActive

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Disable_Logging_Null_Values", Required:=Required.Default)>
        Public DisableLoggingNullValues

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Create_Only_One_Record", Required:=Required.Default)>
        Public CreateOnlyOneRecord

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Time_Of_Day_To_Log_Data", Required:=Required.Default)>
        Public TimeOfDayToLogData

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Set_Date_And_Time_To_Previous_Day", Required:=Required.Default)>
        Public SetDateAndTimeToPreviousDay

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Remove_Old_Data", Required:=Required.Default)>
        Public RemoveOldData

        ''' <summary>
        ''' RemoveOldDataDays is sent whenever it is not Nothing, even when RemoveOldData is false
        ''' or absent. The same holds for RemoveOldCSVFilesDays and its flag.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Remove_Old_Data_Days", Required:=Required.Default)>
        Public RemoveOldDataDays

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Remove_Old_CSV_Files", Required:=Required.Default)>
        Public RemoveOldCSVFiles

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Remove_Old_CSV_Files_Days", Required:=Required.Default)>
        Public RemoveOldCSVFilesDays

        ''' <summary>
        ''' LogToDB and LogToCSV are separate members. Both may be true, and both are then passed
        ''' on.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Log_To_DB", Required:=Required.Default)>
        Public LogToDB

        ''' <summary>
        ''' GetNamesAndValues passes DBProvider as received and never reads it to pick settings.
        ''' InfluxDB, MongoDB, Amazon and port settings for any provider are all sent when set.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="DB_Provider", Required:=Required.Default)>
        Public DBProvider

        ''' <summary>
        ''' The five InfluxDB_ connection members are sent together in declaration order:
        ''' InfluxDBVersion, InfluxDBBucket, InfluxDBOrg, InfluxDBUrl, InfluxDBToken.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="InfluxDB_Version", Required:=Required.Default)>
        Public InfluxDBVersion

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="InfluxDB_Bucket", Required:=Required.Default)>
        Public InfluxDBBucket

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="InfluxDB_Org", Required:=Required.Default)>
        Public InfluxDBOrg

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="InfluxDB_Url", Required:=Required.Default)>
        Public InfluxDBUrl

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="InfluxDB_Token", Required:=Required.Default)>
        Public InfluxDBToken

        ''' <summary>
        ''' Url is separate from InfluxDB_Url. Each has its own key, and a body may fill both.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Url", Required:=Required.Default)>
        Public Url

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="DB_Server_Name", Required:=Required.Default)>
        Public DBServerName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Tag_Value_For_DB_Server_Name", Required:=Required.Default)>
        Public UseTagValueForDBServerName

        ''' <summary>
        ''' The JSON name contains a doubled "For_For", and that spelling is what Json.NET matches.
        ''' The key passed on is "TagForDBServerName".
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Tag_For_For_DB_Server_Name", Required:=Required.Default)>
        Public TagForDBServerName

        ''' <summary>
        ''' MongoDB_Srv is declared before Amazon_Region but sent after it. The flattened order is
        ''' AmazonRegion, MongoDBSrv, Cluster.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="MongoDB_Srv", Required:=Required.Default)>
        Public MongoDBSrv

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Amazon_Region", Required:=Required.Default)>
        Public AmazonRegion

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Cluster", Required:=Required.Default)>
        Public Cluster

        ''' <summary>
        ''' AccessKey and SecretKey are passed on like every other setting, as the value Json.NET
        ''' produced, with their content unchanged.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Access_Key", Required:=Required.Default)>
        Public AccessKey

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Secret_Key", Required:=Required.Default)>
        Public SecretKey

        ''' <summary>
        ''' EnableSSL, SSLCertificate and SSLKey are each sent on their own. A certificate or key
        ''' given while EnableSSL is false or absent is still passed on.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Enable_SSL", Required:=Required.Default)>
        Public EnableSSL

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="SSL_Certificate", Required:=Required.Default)>
        Public SSLCertificate

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="SSL_Key", Required:=Required.Default)>
        Public SSLKey

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="MySQL_SSL_Mode", Required:=Required.Default)>
        Public MySQLSSLMode

        ''' <summary>
        ''' Each provider has its own port member, nine in all from MongoDB_Port to Redshift_Port,
        ''' and GetNamesAndValues passes every one that is set. With MongoDB_Port 5000 and
        ''' SQL_Server_Port 6000 both in the body, both keys are sent.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="MongoDB_Port", Required:=Required.Default)>
        Public MongoDBPort

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Cassandra_Port", Required:=Required.Default)>
        Public CassandraPort

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="PostgreSQL_Port", Required:=Required.Default)>
        Public PostgreSQLPort

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="SQL_Server_Port", Required:=Required.Default)>
        Public SQLServerPort

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Oracle_Port", Required:=Required.Default)>
        Public OraclePort

        ''' <summary>
        ''' This JSON name starts with lower-case "mySQL", while MySQL_SSL_Mode starts with "MySQL".
        ''' Json.NET's case-insensitive fallback still accepts "MySQL_Port" here. The key passed on
        ''' keeps the lower-case start.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="mySQL_Port", Required:=Required.Default)>
        Public mySQLPort

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="MariaDB_Port", Required:=Required.Default)>
        Public MariaDBPort

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="InfluxDB_Port", Required:=Required.Default)>
        Public InfluxDBPort

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Redshift_Port", Required:=Required.Default)>
        Public RedshiftPort

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="InfluxDB_Indexed_Fields", Required:=Required.Default)>
        Public InfluxDBIndexedFields

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="InfluxDB_Retention_Time", Required:=Required.Default)>
        Public InfluxDBRetentionTime

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Oracle_Use_TNS_Names_File", Required:=Required.Default)>
        Public OracleUseTNSNamesFile

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Oracle_TNS_Names_Folder", Required:=Required.Default)>
        Public OracleTNSNamesFolder

        ''' <summary>
        ''' DatabaseName, TableName and QueryString each come with a Use_Tag_Value_For_ flag and a
        ''' Tag_For_ name. Each trio is sent in declaration order, value, flag, tag. The method
        ''' never puts a tag's value in place of the plain setting.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Database_Name", Required:=Required.Default)>
        Public DatabaseName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Tag_Value_For_Database_Name", Required:=Required.Default)>
        Public UseTagValueForDatabaseName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Tag_For_Database_Name", Required:=Required.Default)>
        Public TagForDatabaseName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Table_Name", Required:=Required.Default)>
        Public TableName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Tag_Value_For_Table_Name", Required:=Required.Default)>
        Public UseTagValueForTableName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Tag_For_Table_Name", Required:=Required.Default)>
        Public TagForTableName

        ''' <summary>
        ''' CreateAndVerifyTable, UpdateWithQueryString and InsertIfQueryRecordsDoNotExist are sent
        ''' before QueryString itself, in declaration order.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Create_And_Verify_Table", Required:=Required.Default)>
        Public CreateAndVerifyTable

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Update_With_Query_String", Required:=Required.Default)>
        Public UpdateWithQueryString

        ''' <summary>
        ''' Sent as "Insert_If_Query_Records_Does_Not_Exist" but passed on under the key
        ''' "InsertIfQueryRecordsDoNotExist".
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Insert_If_Query_Records_Does_Not_Exist", Required:=Required.Default)>
        Public InsertIfQueryRecordsDoNotExist

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Query_String", Required:=Required.Default)>
        Public QueryString

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Tag_Value_For_Query_String", Required:=Required.Default)>
        Public UseTagValueForQueryString

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Tag_For_Query_String", Required:=Required.Default)>
        Public TagForQueryString

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Stored_Procedure_Logging", Required:=Required.Default)>
        Public StoredProcedureLogging

        ''' <summary>
        ''' UseWinNTAuthentication is sent ahead of DBUserName and DBPassword. All three are passed
        ''' on together when set, and none of them suppresses the others.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_WinNT_Authentication", Required:=Required.Default)>
        Public UseWinNTAuthentication

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="DB_User_Name", Required:=Required.Default)>
        Public DBUserName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="DB_Password", Required:=Required.Default)>
        Public DBPassword

        ''' <summary>
        ''' TrustServerCertificate is declared after DB_Password but sent before DBUserName. In the
        ''' output it sits between UseWinNTAuthentication and DBUserName.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Trust_Server_Certificate", Required:=Required.Default)>
        Public TrustServerCertificate

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Connect_Timeout", Required:=Required.Default)>
        Public ConnectTimeout

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Get_App_Lock", Required:=Required.Default)>
        Public UseGetAppLock

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Log_To_CSV", Required:=Required.Default)>
        Public LogToCSV

        ''' <summary>
        ''' The CSV path and file name follow the value, flag, tag pattern. Here the flag's JSON
        ''' name reads Use_Tag_Value_To_Change_ where the database settings read Use_Tag_Value_For_.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Path_For_CSV_File_Name", Required:=Required.Default)>
        Public PathForCSVFileName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Tag_Value_To_Change_Path_For_CSV_File_Name", Required:=Required.Default)>
        Public UseTagValueToChangePathForCSVFileName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Tag_For_Path_For_CSV_File_Name", Required:=Required.Default)>
        Public TagForPathForCSVFileName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="CSV_File_Name", Required:=Required.Default)>
        Public CSVFileName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Use_Tag_Value_To_Change_CSV_File_Name", Required:=Required.Default)>
        Public UseTagValueToChangeCSVFileName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Tag_For_CSV_File_Name", Required:=Required.Default)>
        Public TagForCSVFileName

        ''' <summary>
        ''' The six Append_..._To_CSV_File_Name members are sent in declaration order: Year, Month,
        ''' Day, Date, Hour, Minute. Each is its own entry, so sending only Append_Day gives a
        ''' single AppendDayToCSVFileName key.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Append_Year_To_CSV_File_Name", Required:=Required.Default)>
        Public AppendYearToCSVFileName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Append_Month_To_CSV_File_Name", Required:=Required.Default)>
        Public AppendMonthToCSVFileName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Append_Day_To_CSV_File_Name", Required:=Required.Default)>
        Public AppendDayToCSVFileName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Append_Date_To_CSV_File_Name", Required:=Required.Default)>
        Public AppendDateToCSVFileName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Append_Hour_To_CSV_File_Name", Required:=Required.Default)>
        Public AppendHourToCSVFileName

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Append_Minute_To_CSV_File_Name", Required:=Required.Default)>
        Public AppendMinuteToCSVFileName

        ''' <summary>
        ''' CSVFileNameExtension, IncludeCSVHeader and CSVOverwriteFile are sent in declaration
        ''' order when present, with the overwrite flag under its renamed key.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="CSV_File_Name_Extension", Required:=Required.Default)>
        Public CSVFileNameExtension

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Include_CSV_Header", Required:=Required.Default)>
        Public IncludeCSVHeader

        ''' <summary>
        ''' Sent as "Overwrite_CSV_File" but passed on under the key "CSVOverwriteFile".
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Overwrite_CSV_File", Required:=Required.Default)>
        Public CSVOverwriteFile

        ''' <summary>
        ''' Declared without a type, so it is Object. A one-character text such as "," arrives as a
        ''' String, not a Char, and is passed on as that String.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="CSV_Separator_Character", Required:=Required.Default)>
        Public CSVSeparatorCharacter

        ''' <summary>
        ''' Only members that are not Nothing become entries, so a partial configuration passes on
        ''' just the settings that were filled in. A boxed False, a 0 or a text value is not Nothing
        ''' and is passed on. A JSON null leaves the member at Nothing on a fresh instance because
        ''' of NullValueHandling.Ignore, so null and absent look the same here. No member is
        ''' range-checked or converted; each value goes into the list as the member holds it.
        ''' </summary>
        Friend Function GetNamesAndValues() As Object()
            ' The two lists grow in step. Position is the only link between a name and its value.
            Dim names = New List(Of String)()
            ' values is a List(Of Object) so that it can hold boxed scalars, JTokens, the DBFields
            ' Object array and the Narrow_Tags String array side by side.
            Dim values = New List(Of Object)()
            ' Is binds tighter than Not, so this reads as Not (Me.Name Is Nothing), the same test
            ' as the parenthesized form in the blocks below.
            If Not Me.Name Is Nothing Then
                ' For a body of {"name":"Log1","Logging_Rate":5}, only this block and the
                ' LoggingRate block add entries. names ends as {"Name","LoggingRate"} and values
                ' as {"Log1", 5 as a boxed Long}.
                names.Add("Name")
                values.Add(Me.Name)
            End If
            ' The keys are string literals, not taken from the member or JSON names. Renaming a
            ' member therefore does not change what is sent, and several keys already differ from
            ' the JSON names.
            If Not (Me.LoggingType Is Nothing) Then
                ' Each block adds the member's own reference without copying it. A JToken held
                ' here is the same object in values, so changing it through the returned array
                ' also changes this instance's member.
                names.Add("LoggingType")
                values.Add(Me.LoggingType)
            End If
            If Not (Me.LoggingRate Is Nothing) Then
                ' Every scalar block repeats the same pattern: one Nothing test, then one name and
                ' one value, so the two lists never drift apart by more than the statement in
                ' between.
                names.Add("LoggingRate")
                values.Add(Me.LoggingRate)
            End If
            If Not (Me.UseTagValueForLoggingRate Is Nothing) Then
                names.Add("UseTagValueForLoggingRate")
                values.Add(Me.UseTagValueForLoggingRate)
            End If
            If Not (Me.TagForLoggingRate Is Nothing) Then
                names.Add("TagForLoggingRate")
                values.Add(Me.TagForLoggingRate)
            End If
            If Not (Me.SnapshotTime Is Nothing) Then
                names.Add("SnapshotTime")
                values.Add(Me.SnapshotTime)
            End If
            If Not (Me.LoggingActive Is Nothing) Then
                names.Add("LoggingActive")
                values.Add(Me.LoggingActive)
            End If
            If Not (Me.UseTagValueToActivateLogging Is Nothing) Then
                names.Add("UseTagValueToActivateLogging")
                values.Add(Me.UseTagValueToActivateLogging)
            End If
            If Not (Me.TagForActivateLogging Is Nothing) Then
                names.Add("TagForActivateLogging")
                values.Add(Me.TagForActivateLogging)
            End If
            If Not (Me.TagForEventDrivenLogging Is Nothing) Then
                names.Add("TagForEventDrivenLogging")
                values.Add(Me.TagForEventDrivenLogging)
            End If
            If Not (Me.EventDrivenDigitalLogType Is Nothing) Then
                names.Add("EventDrivenDigitalLogType")
                values.Add(Me.EventDrivenDigitalLogType)
            End If
            If Not (Me.PerformOPCDeviceRead Is Nothing) Then
                names.Add("PerformOPCDeviceRead")
                values.Add(Me.PerformOPCDeviceRead)
            End If
            If Not (Me.UseTagValueForConfirmation Is Nothing) Then
                names.Add("UseTagValueForConfirmation")
                values.Add(Me.UseTagValueForConfirmation)
            End If
            If Not (Me.TagForConfirmation Is Nothing) Then
                names.Add("TagForConfirmation")
                values.Add(Me.TagForConfirmation)
            End If
            If Not (Me.UseTagValueForErrors Is Nothing) Then
                names.Add("UseTagValueForErrors")
                values.Add(Me.UseTagValueForErrors)
            End If
            If Not (Me.TagForErrors Is Nothing) Then
                names.Add("TagForErrors")
                values.Add(Me.TagForErrors)
            End If
            If Not (Me.ConfirmWithSuccessWhenWrittenToBuffer Is Nothing) Then
                names.Add("ConfirmWithSuccessWhenWrittenToBuffer")
                values.Add(Me.ConfirmWithSuccessWhenWrittenToBuffer)
            End If
            If Not (Me.UseDateAndTimeField Is Nothing) Then
                names.Add("UseDateAndTimeField")
                values.Add(Me.UseDateAndTimeField)
            End If
            If Not (Me.DateTimeFieldName Is Nothing) Then
                names.Add("DateTimeFieldName")
                values.Add(Me.DateTimeFieldName)
            End If
            If Not (Me.DateTimeFieldHighRes Is Nothing) Then
                ' The member is read under its own name here. The JSON name only matters while
                ' Json.NET fills the field and plays no part in this lookup.
                names.Add("DateTimeFieldHighRes")
                values.Add(Me.DateTimeFieldHighRes)
            End If
            If Not (Me.WithTimeZone Is Nothing) Then
                names.Add("WithTimeZone")
                values.Add(Me.WithTimeZone)
            End If
            If Not (Me.LogWithTimeZone Is Nothing) Then
                names.Add("LogWithTimeZone")
                values.Add(Me.LogWithTimeZone)
            End If
            If Not (Me.Date_Format Is Nothing) Then
                names.Add("Date_Format")
                values.Add(Me.Date_Format)
            End If
            If Not (Me.Time_Format Is Nothing) Then
                names.Add("Time_Format")
                values.Add(Me.Time_Format)
            End If
            If Not (Me.IncludeTimeField Is Nothing) Then
                names.Add("IncludeTimeField")
                values.Add(Me.IncludeTimeField)
            End If
            If Not (Me.TimeFieldName Is Nothing) Then
                names.Add("TimeFieldName")
                values.Add(Me.TimeFieldName)
            End If
            If Not (Me.UseMilliSecondFieldName Is Nothing) Then
                names.Add("UseMilliSecondFieldName")
                values.Add(Me.UseMilliSecondFieldName)
            End If
            If Not (Me.MilliSecondFieldName Is Nothing) Then
                names.Add("MilliSecondFieldName")
                values.Add(Me.MilliSecondFieldName)
            End If
            If Not (Me.UseMicroSecondFieldName Is Nothing) Then
                names.Add("UseMicroSecondFieldName")
                values.Add(Me.UseMicroSecondFieldName)
            End If
            If Not (Me.MicroSecondFieldName Is Nothing) Then
                names.Add("MicroSecondFieldName")
                values.Add(Me.MicroSecondFieldName)
            End If
            If Not (Me.UseNanoSecondFieldName Is Nothing) Then
                names.Add("UseNanoSecondFieldName")
                values.Add(Me.UseNanoSecondFieldName)
            End If
            If Not (Me.NanoSecondFieldName Is Nothing) Then
                names.Add("NanoSecondFieldName")
                values.Add(Me.NanoSecondFieldName)
            End If
            If Not (Me.DataChangeTagFieldName Is Nothing) Then
                names.Add("DataChangeTagFieldName")
                values.Add(Me.DataChangeTagFieldName)
            End If
            If Not (Me.DataChangeValueFieldName Is Nothing) Then
                names.Add("DataChangeValueFieldName")
                values.Add(Me.DataChangeValueFieldName)
            End If
            If Not (Me.DataChangeValueDataType Is Nothing) Then
                names.Add("DataChangeValueDataType")
                values.Add(Me.DataChangeValueDataType)
            End If
            ' The blocks do not follow declaration order exactly. LogBooleanTrueAs1 comes before
            ' DataChangeValueTextLength here, the bulk-write settings come before the retry
            ' settings, and the two list members always come last. Only the index pairing between
            ' names and values depends on placement.
            If Not (Me.LogBooleanTrueAs1 Is Nothing) Then
                names.Add("LogBooleanTrueAs1")
                values.Add(Me.LogBooleanTrueAs1)
            End If
            If Not (Me.DataChangeValueTextLength Is Nothing) Then
                names.Add("DataChangeValueTextLength")
                values.Add(Me.DataChangeValueTextLength)
            End If
            If Not (Me.DataChangeDeadband Is Nothing) Then
                names.Add("DataChangeDeadband")
                values.Add(Me.DataChangeDeadband)
            End If
            If Not (Me.IncrementTimeWhenMultipleTagsPerField Is Nothing) Then
                names.Add("IncrementTimeWhenMultipleTagsPerField")
                values.Add(Me.IncrementTimeWhenMultipleTagsPerField)
            End If
            If Not (Me.DisableNewTimeStampCheck Is Nothing) Then
                names.Add("DisableNewTimeStampCheck")
                values.Add(Me.DisableNewTimeStampCheck)
            End If
            If Not (Me.DoNotBufferWhenNullsAreNotAllowedInDatabase Is Nothing) Then
                names.Add("DoNotBufferWhenNullsAreNotAllowedInDatabase")
                values.Add(Me.DoNotBufferWhenNullsAreNotAllowedInDatabase)
            End If
            If Not (Me.DoNotBufferOnError Is Nothing) Then
                names.Add("DoNotBufferOnError")
                values.Add(Me.DoNotBufferOnError)
            End If
            If Not (Me.DoNotBufferOnPrimaryIndexFailure Is Nothing) Then
                names.Add("DoNotBufferOnPrimaryIndexFailure")
                values.Add(Me.DoNotBufferOnPrimaryIndexFailure)
            End If
            If Not (Me.WriteSingleAfterMultipleWriteFail Is Nothing) Then
                names.Add("WriteSingleAfterMultipleWriteFail")
                values.Add(Me.WriteSingleAfterMultipleWriteFail)
            End If
            If Not (Me.MultipleWriteWithTableLock Is Nothing) Then
                names.Add("MultipleWriteWithTableLock")
                values.Add(Me.MultipleWriteWithTableLock)
            End If
            If Not (Me.MultipleWriteWithFireEvents Is Nothing) Then
                names.Add("MultipleWriteWithFireEvents")
                values.Add(Me.MultipleWriteWithFireEvents)
            End If
            If Not (Me.BulkCopyBatchSize Is Nothing) Then
                names.Add("BulkCopyBatchSize")
                values.Add(Me.BulkCopyBatchSize)
            End If
            If Not (Me.BulkCopyTimeout Is Nothing) Then
                names.Add("BulkCopyTimeout")
                values.Add(Me.BulkCopyTimeout)
            End If
            If Not (Me.Timeout Is Nothing) Then
                ' Timeout is sent directly after BulkCopyTimeout, so the two timeout keys sit side
                ' by side in the output.
                names.Add("Timeout")
                values.Add(Me.Timeout)
            End If
            If Not (Me.NumberOfRetries Is Nothing) Then
                names.Add("NumberOfRetries")
                values.Add(Me.NumberOfRetries)
            End If
            If Not (Me.ReconnectTime Is Nothing) Then
                names.Add("ReconnectTime")
                values.Add(Me.ReconnectTime)
            End If
            If Not (Me.RetryWaitTime Is Nothing) Then
                names.Add("RetryWaitTime")
                values.Add(Me.RetryWaitTime)
            End If
            If Not (Me.MultipleWriteLimit Is Nothing) Then
                names.Add("MultipleWriteLimit")
                values.Add(Me.MultipleWriteLimit)
            End If
            If Not (Me.TimeStampOffsetHours Is Nothing) Then
                names.Add("TimeStampOffsetHours")
                values.Add(Me.TimeStampOffsetHours)
            End If
            If Not (Me.ConvertTimestampsToUTC Is Nothing) Then
                names.Add("ConvertTimestampsToUTC")
                values.Add(Me.ConvertTimestampsToUTC)
            End If
            If Not (Me.ConvertTimestampsToLocalTime Is Nothing) Then
                names.Add("ConvertTimestampsToLocalTime")
                values.Add(Me.ConvertTimestampsToLocalTime)
            End If
            If Not (Me.CreatePrimaryIndexForEventLogging Is Nothing) Then
                names.Add("CreatePrimaryIndexForEventLogging")
                values.Add(Me.CreatePrimaryIndexForEventLogging)
            End If
            If Not (Me.KeepItemsOnScanWhenDisabled Is Nothing) Then
                names.Add("KeepItemsOnScanWhenDisabled")
                values.Add(Me.KeepItemsOnScanWhenDisabled)
            End If
            If Not (Me.DisableLoggingInitialValuesOnActive Is Nothing) Then
                names.Add("DisableLoggingInitialValuesOnActive")
                values.Add(Me.DisableLoggingInitialValuesOnActive)
            End If
            If Not (Me.DisableLoggingNullValues Is Nothing) Then
                names.Add("DisableLoggingNullValues")
                values.Add(Me.DisableLoggingNullValues)
            End If
            If Not (Me.CreateOnlyOneRecord Is Nothing) Then
                names.Add("CreateOnlyOneRecord")
                values.Add(Me.CreateOnlyOneRecord)
            End If
            If Not (Me.TimeOfDayToLogData Is Nothing) Then
                names.Add("TimeOfDayToLogData")
                values.Add(Me.TimeOfDayToLogData)
            End If
            If Not (Me.SetDateAndTimeToPreviousDay Is Nothing) Then
                names.Add("SetDateAndTimeToPreviousDay")
                values.Add(Me.SetDateAndTimeToPreviousDay)
            End If
            If Not (Me.RemoveOldData Is Nothing) Then
                names.Add("RemoveOldData")
                values.Add(Me.RemoveOldData)
            End If
            If Not (Me.RemoveOldDataDays Is Nothing) Then
                names.Add("RemoveOldDataDays")
                values.Add(Me.RemoveOldDataDays)
            End If
            If Not (Me.RemoveOldCSVFiles Is Nothing) Then
                names.Add("RemoveOldCSVFiles")
                values.Add(Me.RemoveOldCSVFiles)
            End If
            If Not (Me.RemoveOldCSVFilesDays Is Nothing) Then
                names.Add("RemoveOldCSVFilesDays")
                values.Add(Me.RemoveOldCSVFilesDays)
            End If
            If Not (Me.LogToDB Is Nothing) Then
                names.Add("LogToDB")
                values.Add(Me.LogToDB)
            End If
            If Not (Me.DBProvider Is Nothing) Then
                ' DBProvider's index in names depends on how many earlier members were set. With
                ' only Name and DB_Provider in the body it lands at index 1.
                names.Add("DBProvider")
                values.Add(Me.DBProvider)
            End If
            If Not (Me.InfluxDBVersion Is Nothing) Then
                names.Add("InfluxDBVersion")
                values.Add(Me.InfluxDBVersion)
            End If
            If Not (Me.InfluxDBBucket Is Nothing) Then
                names.Add("InfluxDBBucket")
                values.Add(Me.InfluxDBBucket)
            End If
            If Not (Me.InfluxDBOrg Is Nothing) Then
                names.Add("InfluxDBOrg")
                values.Add(Me.InfluxDBOrg)
            End If
            If Not (Me.InfluxDBUrl Is Nothing) Then
                names.Add("InfluxDBUrl")
                values.Add(Me.InfluxDBUrl)
            End If
            If Not (Me.InfluxDBToken Is Nothing) Then
                names.Add("InfluxDBToken")
                values.Add(Me.InfluxDBToken)
            End If
            If Not (Me.Url Is Nothing) Then
                names.Add("Url")
                values.Add(Me.Url)
            End If
            If Not (Me.DBServerName Is Nothing) Then
                names.Add("DBServerName")
                values.Add(Me.DBServerName)
            End If
            If Not (Me.UseTagValueForDBServerName Is Nothing) Then
                names.Add("UseTagValueForDBServerName")
                values.Add(Me.UseTagValueForDBServerName)
            End If
            If Not (Me.TagForDBServerName Is Nothing) Then
                names.Add("TagForDBServerName")
                values.Add(Me.TagForDBServerName)
            End If
            If Not (Me.AmazonRegion Is Nothing) Then
                names.Add("AmazonRegion")
                values.Add(Me.AmazonRegion)
            End If
            If Not (Me.MongoDBSrv Is Nothing) Then
                names.Add("MongoDBSrv")
                values.Add(Me.MongoDBSrv)
            End If
            If Not (Me.Cluster Is Nothing) Then
                names.Add("Cluster")
                values.Add(Me.Cluster)
            End If
            If Not (Me.AccessKey Is Nothing) Then
                names.Add("AccessKey")
                values.Add(Me.AccessKey)
            End If
            If Not (Me.SecretKey Is Nothing) Then
                names.Add("SecretKey")
                values.Add(Me.SecretKey)
            End If
            If Not (Me.EnableSSL Is Nothing) Then
                names.Add("EnableSSL")
                values.Add(Me.EnableSSL)
            End If
            If Not (Me.SSLCertificate Is Nothing) Then
                names.Add("SSLCertificate")
                values.Add(Me.SSLCertificate)
            End If
            If Not (Me.SSLKey Is Nothing) Then
                names.Add("SSLKey")
                values.Add(Me.SSLKey)
            End If
            If Not (Me.MySQLSSLMode Is Nothing) Then
                names.Add("MySQLSSLMode")
                values.Add(Me.MySQLSSLMode)
            End If
            If Not (Me.MongoDBPort Is Nothing) Then
                names.Add("MongoDBPort")
                values.Add(Me.MongoDBPort)
            End If
            If Not (Me.CassandraPort Is Nothing) Then
                names.Add("CassandraPort")
                values.Add(Me.CassandraPort)
            End If
            If Not (Me.PostgreSQLPort Is Nothing) Then
                names.Add("PostgreSQLPort")
                values.Add(Me.PostgreSQLPort)
            End If
            If Not (Me.SQLServerPort Is Nothing) Then
                names.Add("SQLServerPort")
                values.Add(Me.SQLServerPort)
            End If
            If Not (Me.OraclePort Is Nothing) Then
                names.Add("OraclePort")
                values.Add(Me.OraclePort)
            End If
            If Not (Me.mySQLPort Is Nothing) Then
                ' The key keeps the lower-case start, "mySQLPort", exactly as the member is named,
                ' while the other port keys start with a capital.
                names.Add("mySQLPort")
                values.Add(Me.mySQLPort)
            End If
            If Not (Me.MariaDBPort Is Nothing) Then
                names.Add("MariaDBPort")
                values.Add(Me.MariaDBPort)
            End If
            If Not (Me.InfluxDBPort Is Nothing) Then
                names.Add("InfluxDBPort")
                values.Add(Me.InfluxDBPort)
            End If
            If Not (Me.RedshiftPort Is Nothing) Then
                names.Add("RedshiftPort")
                values.Add(Me.RedshiftPort)
            End If
            If Not (Me.InfluxDBIndexedFields Is Nothing) Then
                names.Add("InfluxDBIndexedFields")
                values.Add(Me.InfluxDBIndexedFields)
            End If
            If Not (Me.InfluxDBRetentionTime Is Nothing) Then
                names.Add("InfluxDBRetentionTime")
                values.Add(Me.InfluxDBRetentionTime)
            End If
            If Not (Me.OracleUseTNSNamesFile Is Nothing) Then
                names.Add("OracleUseTNSNamesFile")
                values.Add(Me.OracleUseTNSNamesFile)
            End If
            If Not (Me.OracleTNSNamesFolder Is Nothing) Then
                names.Add("OracleTNSNamesFolder")
                values.Add(Me.OracleTNSNamesFolder)
            End If
            If Not (Me.DatabaseName Is Nothing) Then
                names.Add("DatabaseName")
                values.Add(Me.DatabaseName)
            End If
            If Not (Me.UseTagValueForDatabaseName Is Nothing) Then
                names.Add("UseTagValueForDatabaseName")
                values.Add(Me.UseTagValueForDatabaseName)
            End If
            If Not (Me.TagForDatabaseName Is Nothing) Then
                names.Add("TagForDatabaseName")
                values.Add(Me.TagForDatabaseName)
            End If
            If Not (Me.TableName Is Nothing) Then
                names.Add("TableName")
                values.Add(Me.TableName)
            End If
            If Not (Me.UseTagValueForTableName Is Nothing) Then
                names.Add("UseTagValueForTableName")
                values.Add(Me.UseTagValueForTableName)
            End If
            If Not (Me.TagForTableName Is Nothing) Then
                names.Add("TagForTableName")
                values.Add(Me.TagForTableName)
            End If
            If Not (Me.CreateAndVerifyTable Is Nothing) Then
                names.Add("CreateAndVerifyTable")
                values.Add(Me.CreateAndVerifyTable)
            End If
            If Not (Me.UpdateWithQueryString Is Nothing) Then
                names.Add("UpdateWithQueryString")
                values.Add(Me.UpdateWithQueryString)
            End If
            If Not (Me.InsertIfQueryRecordsDoNotExist Is Nothing) Then
                names.Add("InsertIfQueryRecordsDoNotExist")
                values.Add(Me.InsertIfQueryRecordsDoNotExist)
            End If
            If Not (Me.QueryString Is Nothing) Then
                names.Add("QueryString")
                values.Add(Me.QueryString)
            End If
            If Not (Me.UseTagValueForQueryString Is Nothing) Then
                names.Add("UseTagValueForQueryString")
                values.Add(Me.UseTagValueForQueryString)
            End If
            If Not (Me.TagForQueryString Is Nothing) Then
                names.Add("TagForQueryString")
                values.Add(Me.TagForQueryString)
            End If
            If Not (Me.StoredProcedureLogging Is Nothing) Then
                names.Add("StoredProcedureLogging")
                values.Add(Me.StoredProcedureLogging)
            End If
            If Not (Me.UseWinNTAuthentication Is Nothing) Then
                names.Add("UseWinNTAuthentication")
                values.Add(Me.UseWinNTAuthentication)
            End If
            If Not (Me.TrustServerCertificate Is Nothing) Then
                names.Add("TrustServerCertificate")
                values.Add(Me.TrustServerCertificate)
            End If
            If Not (Me.DBUserName Is Nothing) Then
                names.Add("DBUserName")
                values.Add(Me.DBUserName)
            End If
            If Not (Me.DBPassword Is Nothing) Then
                names.Add("DBPassword")
                values.Add(Me.DBPassword)
            End If
            If Not (Me.ConnectTimeout Is Nothing) Then
                names.Add("ConnectTimeout")
                values.Add(Me.ConnectTimeout)
            End If
            If Not (Me.UseGetAppLock Is Nothing) Then
                names.Add("UseGetAppLock")
                values.Add(Me.UseGetAppLock)
            End If
            If Not (Me.LogToCSV Is Nothing) Then
                names.Add("LogToCSV")
                values.Add(Me.LogToCSV)
            End If
            If Not (Me.PathForCSVFileName Is Nothing) Then
                names.Add("PathForCSVFileName")
                values.Add(Me.PathForCSVFileName)
            End If
            If Not (Me.UseTagValueToChangePathForCSVFileName Is Nothing) Then
                names.Add("UseTagValueToChangePathForCSVFileName")
                values.Add(Me.UseTagValueToChangePathForCSVFileName)
            End If
            If Not (Me.TagForPathForCSVFileName Is Nothing) Then
                names.Add("TagForPathForCSVFileName")
                values.Add(Me.TagForPathForCSVFileName)
            End If
            If Not (Me.CSVFileName Is Nothing) Then
                names.Add("CSVFileName")
                values.Add(Me.CSVFileName)
            End If
            If Not (Me.UseTagValueToChangeCSVFileName Is Nothing) Then
                names.Add("UseTagValueToChangeCSVFileName")
                values.Add(Me.UseTagValueToChangeCSVFileName)
            End If
            If Not (Me.TagForCSVFileName Is Nothing) Then
                names.Add("TagForCSVFileName")
                values.Add(Me.TagForCSVFileName)
            End If
            If Not (Me.AppendYearToCSVFileName Is Nothing) Then
                names.Add("AppendYearToCSVFileName")
                values.Add(Me.AppendYearToCSVFileName)
            End If
            If Not (Me.AppendMonthToCSVFileName Is Nothing) Then
                names.Add("AppendMonthToCSVFileName")
                values.Add(Me.AppendMonthToCSVFileName)
            End If
            If Not (Me.AppendDayToCSVFileName Is Nothing) Then
                names.Add("AppendDayToCSVFileName")
                values.Add(Me.AppendDayToCSVFileName)
            End If
            If Not (Me.AppendDateToCSVFileName Is Nothing) Then
                names.Add("AppendDateToCSVFileName")
                values.Add(Me.AppendDateToCSVFileName)
            End If
            If Not (Me.AppendHourToCSVFileName Is Nothing) Then
                names.Add("AppendHourToCSVFileName")
                values.Add(Me.AppendHourToCSVFileName)
            End If
            If Not (Me.AppendMinuteToCSVFileName Is Nothing) Then
                names.Add("AppendMinuteToCSVFileName")
                values.Add(Me.AppendMinuteToCSVFileName)
            End If
            If Not (Me.CSVFileNameExtension Is Nothing) Then
                names.Add("CSVFileNameExtension")
                values.Add(Me.CSVFileNameExtension)
            End If
            If Not (Me.IncludeCSVHeader Is Nothing) Then
                names.Add("IncludeCSVHeader")
                values.Add(Me.IncludeCSVHeader)
            End If
            If Not (Me.CSVOverwriteFile Is Nothing) Then
                names.Add("CSVOverwriteFile")
                values.Add(Me.CSVOverwriteFile)
            End If
            If Not (Me.CSVSeparatorCharacter Is Nothing) Then
                names.Add("CSVSeparatorCharacter")
                values.Add(Me.CSVSeparatorCharacter)
            End If
            ' DBFields is checked after every scalar setting, so its packed record is always next
            ' to last when present.
            If Not (Me.DBFields Is Nothing) Then
                ' The name is added before the record is built. If building throws on a Nothing
                ' entry, the exception leaves the method, so no mismatched pair of arrays is ever
                ' returned.
                names.Add("DBFields")
                With Me.DBFields
                    ' An empty DBFields list still produces the two-slot record {3, 0}. So an
                    ' empty list and an absent one differ: the first sends DBFields with no
                    ' fields, the second leaves the name out entirely. A Nothing entry in the list
                    ' throws when its members are read below.
                    Dim tagCount = .Count()
                    ' The flat array holds a two-slot header followed by five blocks of tagCount
                    ' slots each, so its length is tagCount * 5 + 2. VB array bounds are upper
                    ' indexes, hence the -1. With two fields the length is 12: the header at 0-1,
                    ' field names at 2-3, tag name arrays at 4-5, data types at 6-7, text lengths
                    ' at 8-9 and insert-only flags at 10-11.
                    Dim record = New Object(tagCount * 5 - 1 + 2) {}
                    ' 3 and tagCount go into the Object array as boxed Integers. The header's
                    ' count is therefore an Integer, while numeric scalar members read from JSON
                    ' usually hold Longs.
                    record(0) = 3 ' Flag for an array with dimensions
                    record(1) = tagCount ' Count of elements in first dimension
                    ' The layout is column-wise. Field idx's five properties sit tagCount slots
                    ' apart, at idx + 2, idx + tagCount + 2, and so on up to idx + tagCount * 4 +
                    ' 2. Reordering the blocks or adding a property means changing the array
                    ' length above and every offset here together, or the blocks overlap.
                    For idx = 0 To tagCount - 1
                        ' Fields are taken in list order, which keeps the order of the JSON
                        ' DBFields array. That order decides each field's column index idx.
                        With .Item(idx)
                            ' Whatever FieldName holds goes in unchecked. A field whose FieldName
                            ' is Nothing still takes its slots and is not skipped.
                            record(idx + 2) = .FieldName
                            Dim TagNames() As String = .TagNames
                            ' Each slot in this block holds a whole String array, so the record is
                            ' jagged and one field can list any number of tags.
                            record(idx + tagCount + 2) = TagNames
                            ' Casting to Object lets DataType, TextLength and InsertOnly sit in
                            ' the same Object array as the strings and tag arrays.
                            record(idx + tagCount * 2 + 2) = DirectCast(.DataType, Object)
                            ' With three fields the record has 17 slots. Field 1's TextLength
                            ' lands at 1 + 9 + 2 = 12, and field 2's InsertOnly at 2 + 12 + 2 =
                            ' 16, the last index.
                            record(idx + tagCount * 3 + 2) = DirectCast(.TextLength, Object)
                            record(idx + tagCount * 4 + 2) = DirectCast(.InsertOnly, Object)
                        End With
                    Next
                    ' The whole packed record becomes a single entry in values, matching the
                    ' single "DBFields" entry in names.
                    values.Add(record)
                End With
            End If
            ' Narrow_Tags is checked last, so when present its record is always the final entry in
            ' values.
            If Not (Me.Narrow_Tags Is Nothing) Then
                ' This key matches neither the member name nor the JSON name "Narrow_Tags". It is
                ' a literal, so renaming the member or its JSON name leaves it unchanged.
                names.Add("DataChangeTagsWithAlias")
                ' Json.NET reads a JSON [] into an empty List, not Nothing, so an empty array sent
                ' as Narrow_Tags still reaches this block.
                With Me.Narrow_Tags
                    ' A Nothing element in the list throws on its first member read below. The
                    ' name DataChangeTagsWithAlias is already in names by then, but the exception
                    ' leaves the method, so no mismatched result is returned.
                    Dim tagCount = .Count()
                    ' Unlike DBFields, this record has no flag or count header. Its length alone
                    ' gives the count, two slots per tag. An empty list gives New String(-1) {},
                    ' which is a zero-length array rather than Nothing, so the key is still sent.
                    Dim record() As String = New String(tagCount * 2 - 1) {}
                    ' With two tags the loop fills slots 0-1 for the first tag and 2-3 for the
                    ' second. idx * 2 + 1 peaks at tagCount * 2 - 1, which is the array's upper
                    ' bound.
                    For idx = 0 To tagCount - 1
                        ' Tags are read in list order, which keeps the order of the JSON
                        ' Narrow_Tags array in the interleaved pairs.
                        With .Item(idx)
                            ' Pairs are interleaved, tag then alias. With tags A and B the array
                            ' is {A, aliasA, B, aliasB}, so a consumer reads it two slots at a
                            ' time.
                            record(idx * 2) = .TagName
                            ' CStr makes the alias a String so it fits the String array. The tag
                            ' name is assigned without conversion.
                            record(idx * 2 + 1) = CStr(.AliasName)
                        End With
                    Next
                    ' This entry is a String() rather than an Object(). A consumer reading it must
                    ' expect String(), while the DBFields entry is an Object() that mixes strings,
                    ' String arrays and boxed values.
                    values.Add(record)
                End With
            End If
            ' The result always has exactly two elements. Element 0 is a String array of setting
            ' names. Element 1 is an Object array of the same length whose entries pair with the
            ' names by index. Every block adds to both lists or to neither, which keeps that
            ' pairing intact.
            Return New Object() {names.ToArray(), values.ToArray()}
        End Function

    End Class

#Enable Warning IDE1006 ' Naming Styles
End Namespace

End Namespace
