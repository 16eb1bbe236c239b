' Holds a large set of optional settings as public fields, which Newtonsoft.Json maps to and from
' snake-case JSON keys, and flattens whichever of them are set into parallel name and value
' arrays. Most fields have no As clause, so they are typed Object and stay Nothing until a value
' arrives. The exceptions are three String arrays and one List(Of FailOverNode). Every attribute
' sets NullValueHandling.Ignore, so a Nothing field is left out when serializing and a JSON null
' leaves the field untouched when deserializing, which lets a message carry any subset of options.
' GetNamesAndValues reads the fields, skips the Nothing ones, and returns field identifiers, not
' JSON keys, beside their values.
Namespace CalraRen.Messages

    Public Class Options

        ''' <summary>
        ''' Start of twelve pairs, each a load flag followed by a file path. Each field has no As
        ''' clause, so it is an Object. After deserialization with Newtonsoft defaults it holds a
        ''' boxed Boolean, a boxed Int64, a Double, a String, or a JToken for arrays and objects,
        ''' and the consumer must convert it. Required.Default means a missing key is accepted and
        ''' the field simply stays Nothing, which GetNamesAndValues then omits.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Load_Default_Tag_Configuration", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LoadDefaultTagConfiguration
        ''' <summary>
        ''' The path is independent of the flag above it. Nothing in this class requires the path
        ''' when the flag is true or clears it when the flag is false, so either can arrive alone
        ''' and GetNamesAndValues reports each one separately.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Default_Tag_Configuration_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public TagConfigurationFilePath
        ''' <summary>
        ''' The JSON key says Data_Logging while the field says DB. Code that reads the output of
        ''' GetNamesAndValues sees "LoadDefaultDBConfiguration", and a JSON client must send
        ''' "Load_Default_Data_Logging_Configuration". Renaming one side does not rename the other.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Load_Default_Data_Logging_Configuration", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LoadDefaultDBConfiguration
        ''' <summary>
        ''' Paired with the flag above. The key's "Data_Logging" wording maps to the field name
        ''' "DBConfigurationFilePath", the same mismatch as the flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Default_Data_Logging_Configuration_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DBConfigurationFilePath
        ''' <summary>
        ''' The key says Alarm_Logging and the field says AlarmDB. The mapping runs only through
        ''' PropertyName, so the JSON spelling must match exactly for the value to land here.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Load_Default_Alarm_Logging_Configuration", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LoadDefaultAlarmDBConfiguration
        ''' <summary>
        ''' Path half of the alarm-logging pair. Like every path field here it is an untyped Object,
        ''' and no check confirms it is a string or that the file exists.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Default_Alarm_Logging_Configuration_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public AlarmDBConfigurationFilePath
        ''' <summary>
        ''' Alarm-notification flag. It follows the same flag-then-path layout as the pairs above,
        ''' and GetNamesAndValues emits the two in this order.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Load_Default_Alarm_Notification_Configuration", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LoadDefaultAlarmNotificationConfiguration
        ''' <summary>
        ''' Path for the alarm-notification pair. If the JSON supplies a number or object here
        ''' instead of text, it is stored as is because the field is Object.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Default_Alarm_Notification_Configuration_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public AlarmNotificationConfigurationFilePath
        ''' <summary>
        ''' Recipe pair flag. Field name and JSON key agree apart from the "Default_" wording and
        ''' underscores.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Load_Default_Recipe_Configuration", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LoadDefaultRecipeConfiguration
        ''' <summary>
        ''' Recipe path. Kept as received, with no trimming or normalization in this class.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Default_Recipe_Configuration_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RecipeConfigurationFilePath
        ''' <summary>
        ''' Data-route flag. Its name in the GetNamesAndValues output is the field identifier
        ''' "LoadDefaultDataRouteConfiguration".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Load_Default_Data_Route_Configuration", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LoadDefaultDataRouteConfiguration
        ''' <summary>
        ''' Data-route path, reported under "DataRouteConfigurationFilePath" when set.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Default_Data_Route_Configuration_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DataRouteConfigurationFilePath
        ''' <summary>
        ''' Report flag of the eighth flag/path pair.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Load_Default_Report_Configuration", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LoadDefaultReportConfiguration
        ''' <summary>
        ''' Report path, the partner of the flag above.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Default_Report_Configuration_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ReportConfigurationFilePath
        ''' <summary>
        ''' Security flag. Like every flag here it may arrive without its path, and
        ''' GetNamesAndValues then emits only the flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Load_Default_Security_Configuration", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LoadDefaultSecurityConfiguration
        ''' <summary>
        ''' Security path. It closes the run of pairs before the UDP pairs, which GetNamesAndValues
        ''' emits right after it.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Default_Security_Configuration_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public SecurityConfigurationFilePath

        ''' <summary>
        ''' UDP broadcast flag. This pair and the next are emitted directly after the security pair,
        ''' in declaration order.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Load_Default_UDP_Broadcast_Configuration", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LoadDefaultUDPBroadcastConfiguration
        ''' <summary>
        ''' UDP broadcast path, reported as "UDPBroadcastConfigurationFilePath".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Default_UDP_Broadcast_Configuration_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public UDPBroadcastConfigurationFilePath
        ''' <summary>
        ''' UDP receive flag. It follows the same pairing convention as every other
        ''' default-configuration flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Load_Default_UDP_Receive_Configuration", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LoadDefaultUDPReceiveConfiguration
        ''' <summary>
        ''' UDP receive path.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Default_UDP_Receive_Configuration_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public UDPReceiveConfigurationFilePath

        ''' <summary>
        ''' The key says Live_Data_Cloud while the field says RemoteSCADAServers. Callers of
        ''' GetNamesAndValues get "LoadDefaultRemoteSCADAServersConfiguration", so a search for the
        ''' JSON wording will not find this field by name.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Load_Default_Live_Data_Cloud_Configuration", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LoadDefaultRemoteSCADAServersConfiguration
        ''' <summary>
        ''' The key is Default_Live_Data_Cloud_Configuration_File, but the field and its reported
        ''' name are RemoteSCADAHostServersConfigurationFilePath. The word "Host" appears only in
        ''' this path field, not in its flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Default_Live_Data_Cloud_Configuration_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RemoteSCADAHostServersConfigurationFilePath

        ''' <summary>
        ''' Last flag/path pair, for AE OPC servers. Its key writes "Server" in the singular and the
        ''' field writes "Servers".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Load_Default_AE_OPC_Server_Configuration", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LoadDefaultAEOPCServersConfiguration
        ''' <summary>
        ''' AE OPC path. After this pair GetNamesAndValues moves on to the error-logging fields.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Default_AE_OPC_Server_Configuration_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public AEOPCServersConfigurationFilePath

        'Logging Options
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_System_Errors", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogErrors
        ''' <summary>
        ''' Path for system error logs. With the Log_System_Errors flag above and the delete flag
        ''' and day count below, it forms one of two four-field sets; the other is for communication
        ''' errors.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="System_Errors_Path", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogErrorsPath
        ''' <summary>
        ''' Delete flag for old system error files. It is independent of the day count below, and
        ''' nothing here requires both to be set together.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Delete_Old_System_Error_Files", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DeleteLogErrors
        ''' <summary>
        ''' Day count for deleting old system error files. The unit appears only in the key's
        ''' "_Days" suffix. No range check is done, so 0 or a negative number passes through
        ''' unchanged.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Delete_Old_System_Error_Files_Days", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DeleteLogErrorsDays
        ''' <summary>
        ''' The key says Communication_Errors but the field says OPCErrors. GetNamesAndValues
        ''' reports "LogOPCErrors", so the communication wording never appears in its output.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Communication_Errors", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogOPCErrors
        ''' <summary>
        ''' Communication error log path, reported as "LogOPCErrorsPath".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Communication_Errors_Path", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogOPCErrorsPath
        ''' <summary>
        ''' Delete flag for old communication error files. It mirrors DeleteLogErrors for the
        ''' communication set.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Delete_Old_Communication_Error_Files", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DeleteLogOPCErrors
        ''' <summary>
        ''' Day count for the communication error files. Like DeleteLogErrorsDays, its unit comes
        ''' only from the key suffix and it is not validated.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Delete_Old_Communication_Error_Files_Days", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DeleteLogOPCErrorsDays
        ''' <summary>
        ''' Start of the per-area transaction logging flags, one Object each. None depends on
        ''' another, so any combination may be set. The shared path and retention settings come
        ''' later under Transaction_Logs_Path.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_AB_and_Siemens_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsABandSiemens
        ''' <summary>
        ''' Alarm logging transactions flag. Its reported name is "LogTransactionsAlarmLog".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Alarm_Logging_Transactions", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsAlarmLog
        ''' <summary>
        ''' Alarm notification transactions flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Alarm_Notification_Transactions", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsAlarmNotification
        ''' <summary>
        ''' Alarming transactions flag, distinct from the alarm logging and alarm notification flags
        ''' above.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Alarming_Transactions", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsAlarming
        ''' <summary>
        ''' Cloud IoT communications flag. The reported name uses the field identifier, not the key.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_AWS_IoT_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsAWS
        ''' <summary>
        ''' Second cloud IoT communications flag, reported as "LogTransactionsAzureIoT".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Azure_IoT_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsAzureIoT
        ''' <summary>
        ''' Calculation transactions flag, reported under the shortened name "LogTransactionsCalcs".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Calculation_Transactions", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsCalcs
        ''' <summary>
        ''' CAN bus communications flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_CANBus_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsCANBus
        ''' <summary>
        ''' Configuration change logging flag. It is separate from LogTransactionsOptionsConfig and
        ''' LogTransactionsTagConfig further down.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Configuration_Changes", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsConfig
        ''' <summary>
        ''' Database communications flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Database_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsDatabase
        ''' <summary>
        ''' Data logging transactions flag. The group flag below narrows the same area under its own
        ''' key.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Data_Logging_Transactions", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsDataLog
        ''' <summary>
        ''' Data logging group flag. Its field name adds an underscore ("_Group") that
        ''' GetNamesAndValues reproduces exactly in its output.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Data_Logging_Group", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsDataLog_Group
        ''' <summary>
        ''' Data route transactions flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Data_Route_Transactions", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsDataRoute
        ''' <summary>
        ''' Driver interface transactions flag. The Modbus driver interface flag below is a separate
        ''' setting.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Driver_Interface_Transactions", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsDriverInterface
        ''' <summary>
        ''' GPIO communications flag. It is the last flag in this run that GetNamesAndValues emits
        ''' in declaration order.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_GPIO_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsGPIO
        ''' <summary>
        ''' Declared before the Modbus flags, but GetNamesAndValues emits it after
        ''' LogTransactionsMQTT. Consumers that depend on position must not assume declaration
        ''' order.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Kafka_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsKafka
        ''' <summary>
        ''' Modbus communications flag, emitted right after GPIO in the returned arrays.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Modbus_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsModbus
        ''' <summary>
        ''' The key says Comm_Driver_Interface and the field uses an underscore before
        ''' DriverInterface. The output name keeps that underscore.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Modbus_Comm_Driver_Interface", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsModbus_DriverInterface
        ''' <summary>
        ''' MQTT communications flag. In the returned arrays it comes before the flag declared just
        ''' above Modbus.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_MQTT_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsMQTT
        ''' <summary>
        ''' Declared here, but GetNamesAndValues emits this after the whole oBIX server block and
        ''' LogTransactionsoBIXServer, because its check sits further down the method.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_MTConnect_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsMTConnect
        ''' <summary>
        ''' BACnet communications flag. It is emitted right after MTConnect in the moved group.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_BACnet_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsBACnet
        ''' <summary>
        ''' Networking communications flag, the last of the three flags moved behind the oBIX server
        ''' block.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Networking_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsNetworking
        ''' <summary>
        ''' The key says Classic_OPC, but the field is plain LogTransactionsOPC. It is emitted right
        ''' after the networking flag, and from here declaration order resumes.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Classic_OPC_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsOPC
        ''' <summary>
        ''' OPC UA communications flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_OPC_UA_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsOPCUA
        ''' <summary>
        ''' OPC UA browse logging flag. It is separate from the OPCUABrowse* behaviour settings
        ''' further down.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_OPC_UA_Browse", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsOPCUABrowse
        ''' <summary>
        ''' The key says OPC_UA_AE, but the field is LogTransactionsOPCUAE, with the A and E run
        ''' together.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_OPC_UA_AE_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsOPCUAE
        ''' <summary>
        ''' Options configuration transaction flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Options_Configuration_Transactions", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsOptionsConfig
        ''' <summary>
        ''' Flag for logging reads of database data.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Read_Database_Data", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsReadDB
        ''' <summary>
        ''' Recipe transactions flag. Unlike its neighbours, the field drops the "Transactions"
        ''' word, so callers get "LogRecipes".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Recipe_Transactions", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogRecipes
        ''' <summary>
        ''' Reports transactions flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Reports_Transactions", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsReports
        ''' <summary>
        ''' REST API transactions flag. In the returned arrays the next entry is
        ''' LogTransactionsSystemRuntime, because the flags declared between them are emitted
        ''' earlier.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_REST_API_Transactions", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsRESTAPI
        ''' <summary>
        ''' Declared after the REST API flag, but GetNamesAndValues emits it earlier, right after
        ''' the Snowflake flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_NorbeTec_Gateway_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsNorbeTecGateway
        ''' <summary>
        ''' oBIX client communications flag. It is reported just before the sixteen oBIX server
        ''' settings that follow it in the returned arrays.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_oBIX_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsoBIX

        ''' <summary>
        ''' Start of sixteen oBIX server settings, declared among the logging flags.
        ''' GetNamesAndValues emits them as one block in declaration order, each check written on
        ''' one colon-joined line.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="oBIX_Server_Enable", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public oBIXServerEnable
        ''' <summary>
        ''' Plain port for the oBIX server. It is an untyped Object, and no range or conflict check
        ''' against the other ports in this class is done here.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="oBIX_Server_Port_Number", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public oBIXServerPortNumber
        ''' <summary>
        ''' SSL port for the oBIX server. Nothing here prevents it from equalling the plain port
        ''' above.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="oBIX_Server_SSL_Port_Number", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public oBIXServerSSLPortNumber
        ''' <summary>
        ''' Certificate file for the oBIX server, held as received with no existence check.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="oBIX_Server_Certificate_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public oBIXServerCertFile
        ''' <summary>
        ''' Certificate password for the oBIX server. GetNamesAndValues adds it to the value list
        ''' like any other setting when it is not Nothing.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="oBIX_Server_Certificate_Password", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public oBIXServerCertPassword
        ''' <summary>
        ''' Anonymous access flag for the oBIX server.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="oBIX_Server_Allow_Anonymous", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public oBIXServerAllowAnonymous
        ''' <summary>
        ''' Write permission flag for the oBIX server.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="oBIX_Server_Allow_Writes", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public oBIXServerAllowWrites
        ''' <summary>
        ''' Root group for the oBIX server, passed through without interpretation.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="oBIX_Server_Root_Group", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public oBIXServerRootGroup
        ''' <summary>
        ''' Flag for exposing alarms through the oBIX server.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="oBIX_Server_Expose_Alarms", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public oBIXServerExposeAlarms
        ''' <summary>
        ''' Flag for exposing alarm logs through the oBIX server.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="oBIX_Server_Expose_Alarm_Logs", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public oBIXServerExposeAlarmLogs
        ''' <summary>
        ''' Flag for exposing histories through the oBIX server.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="oBIX_Server_Expose_Histories", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public oBIXServerExposeHistories
        ''' <summary>
        ''' Maximum watch count for the oBIX server. No lower or upper bound is applied here.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="oBIX_Server_Max_Watches", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public oBIXServerMaxWatches
        ''' <summary>
        ''' Maximum items per watch for the oBIX server.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="oBIX_Server_Max_Watch_Items", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public oBIXServerMaxWatchItems
        ''' <summary>
        ''' Maximum lease for the oBIX server. The key gives no unit and none is applied here.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="oBIX_Server_Max_Lease", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public oBIXServerMaxLease
        ''' <summary>
        ''' Maximum batch items for the oBIX server.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="oBIX_Server_Max_Batch_Items", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public oBIXServerMaxBatchItems
        ''' <summary>
        ''' Maximum buffer delay, the last oBIX server setting. GetNamesAndValues follows it with
        ''' LogTransactionsoBIXServer.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="oBIX_Server_Max_Buffer_Delay", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public oBIXServerMaxBufferDelay

        ''' <summary>
        ''' oBIX server communications flag. It closes the oBIX block in the output, and the moved
        ''' MTConnect, BACnet and Networking flags come next.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_oBIX_Server_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsoBIXServer
        ''' <summary>
        ''' Declared after the oBIX flags, but it is the first of the three flags GetNamesAndValues
        ''' emits directly after the Kafka flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Snowflake_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsSnowflake
        ''' <summary>
        ''' System runtime transactions flag. In the output it follows the REST API flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_System_Runtime_Transactions", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsSystemRuntime
        ''' <summary>
        ''' System startup transactions flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_System_Startup_Transactions", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsSystemStartup
        ''' <summary>
        ''' Tag configuration transactions flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Tag_Configuration_Transactions", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsTagConfig
        ''' <summary>
        ''' Trending transactions flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_Trending_Transactions", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsTrending
        ''' <summary>
        ''' UDP communications flag, the last per-area transaction flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_UDP_Communications", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsUDP
        ''' <summary>
        ''' The transaction flags above have one path between them here, unlike the error logs,
        ''' which each have their own path.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Transaction_Logs_Path", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogTransactionsPath
        ''' <summary>
        ''' Delete flag for old transaction log files.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Delete_Transaction_Log_Files", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DeleteLogTransactions
        ''' <summary>
        ''' Retention days for transaction log files, unvalidated like the other day counts.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Delete_Transaction_Log_Files_Days", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DeleteLogTransactionsDays
        ''' <summary>
        ''' UDI transactions flag. It heads a four-field set with its own path, delete flag and day
        ''' count, separate from the shared transaction settings.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Log_UDI_Transactions", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogUDITransactions
        ''' <summary>
        ''' Path for the UDI transaction files.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="UDI_Transactions_Path", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LogUDITransactionsPath
        ''' <summary>
        ''' Delete flag for old UDI transaction files.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Delete_UDI_Transaction_Files", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DeleteLogUDITransactions
        ''' <summary>
        ''' Retention days for UDI transaction files.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Delete_UDI_Transaction_Files_Days", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DeleteLogUDITransactionsDays
        ''' <summary>
        ''' The key says Communication_Errors and the field says OPCErrors, as with LogOPCErrors.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Include_Communication_Errors_in_Alarms", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public IncludeOPCErrorsInAlarms
        ''' <summary>
        ''' Companion to the flag above for the error log. The reported name is
        ''' "IncludeOPCErrorsInErrorLog".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Include_Communication_Errors_in_Log", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public IncludeOPCErrorsInErrorLog
        ''' <summary>
        ''' Tag-level communication errors in alarms flag. It is separate from the OPC error flags
        ''' above.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Include_Tag_Communication_Errors_in_Alarms", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public IncludeTagErrorsInAlarms
        ''' <summary>
        ''' Tag-level communication errors in the error log flag. After it GetNamesAndValues moves
        ''' to AutoRuntime.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Include_Tag_Communication_Errors_in_Log", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public IncludeTagErrorsInErrorLog

        'General Options
        <Newtonsoft.Json.JsonProperty(PropertyName:="Auto_Runtime", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public AutoRuntime
        ''' <summary>
        ''' Runtime start delay. The seconds unit appears only in the key and is not converted or
        ''' bounded here.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Start_Runtime_Delay_Seconds", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public StartRuntimeDelay
        ''' <summary>
        ''' Seconds to delay alarm processing on startup. It is distinct from
        ''' DelayForAlarmLoggingAndNotification further down.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Delay_Processing_Alarms_On_Startup_Seconds", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DelayToProcessAlarmsOnStartup
        ''' <summary>
        ''' ProcessAffinity1/ProcessAffinityMask1 through 3 are enable/mask pairs. The number 1 maps
        ''' to the engine key, 2 to the classic OPC key and 3 to the reports key, so only the JSON
        ''' key names the process.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Enable_OAS_Engine_Process_Affinity_Mask", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ProcessAffinity1
        ''' <summary>
        ''' Engine affinity mask. When it comes from a JSON number it is a boxed Int64. No bit-range
        ''' check against the processor count is done here.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OAS_Engine_Process_Affinity_Mask", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ProcessAffinityMask1
        ''' <summary>
        ''' Enable flag of pair 2, the classic OPC affinity.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Enable_OAS_Classic_OPC_Process_Affinity_Mask", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ProcessAffinity2
        ''' <summary>
        ''' Mask of pair 2.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OAS_Classic_OPC_Process_Affinity_Mask", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ProcessAffinityMask2
        ''' <summary>
        ''' Enable flag of pair 3, the reports affinity.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Enable_OAS_Reports_Process_Affinity_Mask", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ProcessAffinity3
        ''' <summary>
        ''' Mask of pair 3.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OAS_Reports_Process_Affinity_Mask", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ProcessAffinityMask3
        ''' <summary>
        ''' The key names the classic OPC service in milliseconds, while the field says
        ''' OASDataServiceCommRate. The reported name is the field name.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OAS_Classic_OPC_Service_Communication_Rate_Milliseconds", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OASDataServiceCommRate
        ''' <summary>
        ''' The key names the reports service, while the field says OASDatabaseServiceCommRate.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OAS_Reports_Service_Communication_Rate_Milliseconds", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OASDatabaseServiceCommRate
        ''' <summary>
        ''' Statistic calculation frequency. The key gives no unit.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Statistic_Calculations_Frequency", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public StatisticCalculationsFrequency
        ''' <summary>
        ''' CSV delimiter, passed through untouched. Nothing here limits it to one character.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="CSV_Delimiter", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public CSVDelimiter
        ''' <summary>
        ''' Array delimiter. Nothing here requires it to differ from CSVDelimiter.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Array_Delimiter", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ArrayDelimiter

        'RESTv2 Remote Communications
        <Newtonsoft.Json.JsonProperty(PropertyName:="TCP_Port_Number", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public TCPPortNumber
        ''' <summary>
        ''' Backup port. It sits beside TCPPortNumber just above, with no check that the two differ.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Backup_Port_Number", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public BackupPortNumber
        ''' <summary>
        ''' WCF port number.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="WCF_Port_Number", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public WCFPortNumber
        ''' <summary>
        ''' OPC UA server port number.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OPC_UA_Server_Port_Number", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OPCUAServerPortNumber

        ''' <summary>
        ''' PCL port. Its reported name keeps the "PCL" spelling as it stands.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="PCL_Port_Number", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public PCLPortNumber

        ''' <summary>
        ''' REST web port.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="REST_Web_Port_Number", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RESTWebPortNumber
        ''' <summary>
        ''' Secure port for REST web configuration. Its key ends in "Port" rather than
        ''' "Port_Number".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="REST_Web_Config_Secure_Port", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RESTWebConfigSecurePort

        ''' <summary>
        ''' Start of five secure binary settings. GetNamesAndValues emits them in declaration order
        ''' right after RESTWebConfigSecurePort.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Secure_Binary_Enabled", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public SecureBinaryEnabled
        ''' <summary>
        ''' Secure binary port.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Secure_Binary_Port", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public SecureBinaryPort
        ''' <summary>
        ''' Secure binary backup port.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Secure_Binary_Backup_Port", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public SecureBinaryBackupPort
        ''' <summary>
        ''' Flag requiring mutual TLS on the secure binary channel. It is independent of
        ''' SecureBinaryEnabled in this class.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Secure_Binary_Require_MTLS", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public SecureBinaryRequireMTLS
        ''' <summary>
        ''' Flag requiring secure binary. Nothing here forces SecureBinaryEnabled to be set when
        ''' this is true.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Require_Secure_Binary", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RequireSecureBinary

        ''' <summary>
        ''' SSL flag for REST web. Its field name puts "UseSSL" last, while the key starts with
        ''' "Enable_SSL".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Enable_SSL_for_REST_Web", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RESTWebUseSSL
        ''' <summary>
        ''' Windows certificate for REST web. It is separate from the certificate file below, and
        ''' both may be set at once.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="REST_Web_Windows_Certificate", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RESTWebCertWin
        ''' <summary>
        ''' Certificate file for REST web.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="REST_Web_Certificate_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RESTWebCertFile
        ''' <summary>
        ''' Classic TCP enable flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Enable_Classic_TCP", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public EnableClassicTCP
        ''' <summary>
        ''' The key is Enable_Classic_WCF, but the field drops "Classic" and is reported as
        ''' "EnableWCF".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Enable_Classic_WCF", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public EnableWCF
        ''' <summary>
        ''' The key contains a dot ("Enable_Classic_.NET_Remoting"), which is legal in a JSON
        ''' property name. The field is plain EnableRemoting.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Enable_Classic_.NET_Remoting", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public EnableRemoting
        ''' <summary>
        ''' Client packet rate. The key gives milliseconds.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Client_Packet_Rate_Milliseconds", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ClientPacketRate
        ''' <summary>
        ''' Websocket update rate. The key gives no unit.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Websocket_Update_Rate", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public WebsocketUpdateRate
        ''' <summary>
        ''' The key omits "WCF", but the field is WebHMI_WCF_HTTP_MaxRequestSize, underscores
        ''' included, and that is the reported name.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Web_HMI_HTTP_Max_Request_Size", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public WebHMI_WCF_HTTP_MaxRequestSize
        ''' <summary>
        ''' Web HMI session timeout. The key gives minutes.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Web_HMI_Session_Timeout_Minutes", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public WebHMISessionTimeout

        ''' <summary>
        ''' REST API session timeout. The key gives minutes.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="REST_API_Session_Timeout_Minutes", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RESTAPISessionTimeout
        ''' <summary>
        ''' Timeout for remote web REST tags. The key gives no unit.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Web_REST_Remote_Tag_Timeout", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public WebRESTRemoteTagTimeout

        ''' <summary>
        ''' One of three String() fields. Newtonsoft fills it from a JSON array of strings.
        ''' GetNamesAndValues adds the whole array as one value rather than expanding it, and an
        ''' empty array is still added because only Nothing is skipped.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Browse_Network_Nodes", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public BrowseNetworkNodes As String()

        ''' <summary>
        ''' The key says Restrict_Live_Data_Cloud_Servers, while the field says
        ''' DisableRemoteSCADAHosting. The field name reads as the opposite sense of the key, so go
        ''' by the key when mapping JSON.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Restrict_Live_Data_Cloud_Servers", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DisableRemoteSCADAHosting
        ''' <summary>
        ''' Typed String(). Its key is Allowed_Live_Data_Cloud_Servers. Like BrowseNetworkNodes, it
        ''' is reported as a single array value, empty or not.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Allowed_Live_Data_Cloud_Servers", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public AllowedRemoteSCADAHostingNames As String()

        ''' <summary>
        ''' Client-side TCP port. It is separate from the server-side TCPPortNumber above.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Client_TCP_Port_Number", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ClientTCPPortNumber
        ''' <summary>
        ''' Client-side backup port.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Client_Backup_Port_Number", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ClientBackupPortNumber
        ''' <summary>
        ''' Client-side WCF port.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Client_WCF_Port_Number", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ClientWCFPortNumber
        ''' <summary>
        ''' Client-side remoting flag. Its key also contains ".NET".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Enable_Client_Classic_.NET_Remoting", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ClientEnableRemoting
        ''' <summary>
        ''' Client watchdog rate. The key gives seconds.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Client_Watchdog_Rate_Seconds", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ClientWatchDogRate

        'General

        <Newtonsoft.Json.JsonProperty(PropertyName:="Hold_Last_Good_Value_On_Network_Tags", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public HoldLastGoodValueOnNetworkTags

        ''' <summary>
        ''' Service user name. It is reported under "ServiceUserName".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Service_User_Name", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ServiceUserName
        ''' <summary>
        ''' The key is plain Service_Password, but the field is EncryptedServicePassword. Nothing in
        ''' this class encrypts or decrypts it; the value is stored and reported as received.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Service_Password", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public EncryptedServicePassword
        'MQTT OAS Broker Options
        <Newtonsoft.Json.JsonProperty(PropertyName:="OAS_MQTT_Broker_ID", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OASMQTTBrokerID
        ''' <summary>
        ''' Declared after OASMQTTBrokerID, but GetNamesAndValues emits this and
        ''' OASMQTTBrokerEnableTags before the broker ID.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OAS_MQTT_Broker_Enable", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OASMQTTBrokerEnable
        ''' <summary>
        ''' Tag enable flag for the broker. It is the second broker entry in the returned arrays.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OAS_MQTT_Broker_Enable_Tags", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OASMQTTBrokerEnableTags
        ''' <summary>
        ''' Broker plain port.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OAS_MQTT_Broker_Port_Number", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OASMQTTBrokerPortNumber
        ''' <summary>
        ''' Broker SSL port. Nothing here ties it to OASMQTTBrokerEnableSSL.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OAS_MQTT_Broker_SSL_Port_Number", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OASMQTTBrokerSSLPortNumber
        ''' <summary>
        ''' Broker SSL enable flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OAS_MQTT_Broker_Enable_SSL", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OASMQTTBrokerEnableSSL
        ''' <summary>
        ''' Broker retain flag. It sits beside OASMQTTBrokerDisableRetain below, and nothing stops
        ''' both from being true.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OAS_MQTT_Broker_Retain", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OASMQTTBrokerRetain
        ''' <summary>
        ''' Broker disable-retain flag. It is independent of OASMQTTBrokerRetain in this class.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OAS_MQTT_Broker_Disable_Retain", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OASMQTTBrokerDisableRetain
        ''' <summary>
        ''' Maximum pending broker messages. No bound is applied.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OAS_MQTT_Broker_Max_Pending_Messages", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OASMQTTBrokerMaxPendingMessages
        ''' <summary>
        ''' Auto-size flag for pending messages. It is independent of the explicit maximum above.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OAS_MQTT_Broker_Auto_Size_Pending_Messages", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OASMQTTBrokerAutoSizePendingMessages
        ''' <summary>
        ''' Maximum tags per message for broker groups.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OAS_MQTT_Broker_Group_Max_Tags_Per_Message", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OASMQTTBrokerGroupMaxTagsPerMessage
        ''' <summary>
        ''' The key says MQTT_Private_Key_File, while the field says MQTTCertFile. The reported name
        ''' uses the field's "Cert" wording.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="MQTT_Private_Key_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public MQTTCertFile
        ''' <summary>
        ''' Private key password for the file above. It is reported in the value list when set.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="MQTT_Private_Key_Password", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public MQTTPrivateKeyPassword
        ''' <summary>
        ''' MQTT client user name.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="MQTT_Client_Username", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public MQTTClientUsername
        ''' <summary>
        ''' MQTT client password. It is reported in the value list when set.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="MQTT_Client_Password", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public MQTTClientPassword
        ''' <summary>
        ''' Topic aliases field, typed Object. If the JSON holds an array or object it arrives as a
        ''' Newtonsoft JToken, not as a .NET array.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="MQTT_Broker_Topic_Aliases", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public MQTTBrokerTopicAliases

        ''' <summary>
        ''' The key is Browse_OPC_UA_Variables, while the field puts OPCUA first. It is reported as
        ''' "OPCUABrowseVariables".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Browse_OPC_UA_Variables", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OPCUABrowseVariables
        ''' <summary>
        ''' OPC UA browse value-only flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OPC_UA_Browse_Value_Only", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OPCUABrowseValueOnly
        ''' <summary>
        ''' The key is Direct_OPC_UA_Browse, while the field is OPCUABrowseDirect.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Direct_OPC_UA_Browse", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OPCUABrowseDirect

        ''' <summary>
        ''' OPC UA maximum publishing interval. No unit is given in the key.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OPC_UA_Max_Publishing_Interval", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OPCUAMaxPublishingInterval

        ''' <summary>
        ''' Classic OPC compatibility flag. It is reported under "ClassicRSLinxFix" when set.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Enable_Classic_OPC_RSLinx_Fix", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ClassicRSLinxFix
        ''' <summary>
        ''' OPC server watchdog rate. The key gives seconds, and the field name says "Server" where
        ''' the key does not.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OPC_Watchdog_Rate_Seconds", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OPCServerWatchDogRate

        ''' <summary>
        ''' Flag to take timestamps from OPC servers.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Timestamp_From_OPC_Servers", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public TimeStampFromOPC
        ''' <summary>
        ''' Read-after-write flag for classic OPC items. It is paired with the delay field below.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Read_Classic_OPC_Item_After_Write", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ReadValuesAfterWrite
        ''' <summary>
        ''' Delay for the read-after-write. The key gives seconds.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Read_Classic_OPC_Item_After_Write_Time_Delay_Seconds", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ReadValuesAfterWriteTimeDelay
        ''' <summary>
        ''' Flag to wait for device read and write callbacks.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Wait_for_Device_Read_and_Write_Callbacks_Classic_OPC", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public WaitForDeviceReadAndWriteCallbacks
        ''' <summary>
        ''' Flag to ignore classic OPC quality flags.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Ignore_Classic_OPC_Quality_Flags", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public IgnoreOPCQualityFlags

        ''' <summary>
        ''' The only generic list field. Its key is OPC_Server_Fail_Over. Each JSON element becomes
        ''' a FailOverNode. GetNamesAndValues does not report the list object itself; it rebuilds it
        ''' as separate primary and backup string arrays.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OPC_Server_Fail_Over", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OPCServerFailOver As List(Of FailOverNode)

        ''' <summary>
        ''' Flag for UTC timestamps.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Timestamps_UTC", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public TimeStampIsUTC
        ''' <summary>
        ''' Flag for ISO 8601 UTC date/time strings.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="UTC_Date_Time_String_as_ISO8601", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public UTCDateTimeStringAsISO8601
        ''' <summary>
        ''' Custom timestamp string flag. It is paired with TimestampStringFormat below.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Custom_Timestamp_String", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public CustomTimestampString
        ''' <summary>
        ''' Timestamp format string, passed through with no format validation here.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Timestamp_String_Format", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public TimestampStringFormat
        ''' <summary>
        ''' Custom date/time string flag. It is paired with DateTimeStringFormat below.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Custom_Date_Time_String", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public CustomDateTimeString
        ''' <summary>
        ''' Date/time format string.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Date_Time_String_Format", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DateTimeStringFormat
        ''' <summary>
        ''' The key names both data log and alarm log buffers, but the field name mentions only
        ''' DataLog.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Store_Data_Log_and_Alarm_Log_Buffer_To_Disk", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public StoreDataLogBufferToDisk
        ''' <summary>
        ''' Disk path for the buffers above.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Store_Data_Log_and_Alarm_Log_Buffer_Path", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public StoreDataLogBufferPath
        ''' <summary>
        ''' The key says Limit_Data_Log_Buffer, while the field says LimitDiskBuffering. It is
        ''' paired with the hours value below.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Limit_Data_Log_Buffer", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LimitDiskBuffering
        ''' <summary>
        ''' Buffer time limit. The key gives hours, and the field is named LimitDiskBufferingTime.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Limit_Data_Log_Buffer_Hours", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LimitDiskBufferingTime
        ''' <summary>
        ''' The key says Remote_IoT_Publish, while the field says BufferDriverIoTPublish.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Buffer_Data_for_Remote_IoT_Publish", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public BufferDriverIoTPublish
        ''' <summary>
        ''' Flag for buffering logging data when a remote service shuts down.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Buffer_Logging_Data_On_Remote_Service_Shutdown", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public BufferLoggingDataOnRemoteServiceShutdown
        ''' <summary>
        ''' RAM limit for data log buffer records. No bound is applied here.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Maximum_Data_Log_Buffer_Records_in_RAM", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public MaximumDataLoggingRecords
        ''' <summary>
        ''' RAM limit for alarm log buffer records.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Maximum_Alarm_Log_Buffer_Records_in_RAM", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public MaximumAlarmLoggingRecords
        ''' <summary>
        ''' The key spells out Hi/Lo versus HiHi/LoLo, while the field is shortened to
        ''' ClearHiAndLoAlarms.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Clear_Hi_and_Lo_Alarms_On_HiHi_and_LoLo_Active", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ClearHiAndLoAlarms
        ''' <summary>
        ''' Flag to keep alarms when disabled.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Keep_Alarms_When_Disabled", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public KeepAlarmsWhenDisabled
        ''' <summary>
        ''' Flag to update alarm status without the alarm time delay.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Update_Alarm_Status_Without_Alarm_Time_Delay", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public UpdateAlarmStatusWithoutAlarmTimeDelay
        ''' <summary>
        ''' Flag to set the alarm date with the time delay. Its field name adds "AndTime" that the
        ''' key lacks.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Set_Alarm_Date_With_Time_Delay", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public SetAlarmDateAndTimeWithTimeDelay
        ''' <summary>
        ''' Flag to retain all realtime alarms.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retain_All_Realtime_Alarms", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RetainAllRealtimeAlarms
        ''' <summary>
        ''' Hours before removing old alarms, unvalidated.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Remove_Old_Alarms_Hours", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RemoveOldAlarmsHours
        ''' <summary>
        ''' Seconds to delay alarm logging and notification at startup. It is distinct from
        ''' DelayToProcessAlarmsOnStartup, which has its own key.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Delay_Processing_Alarm_Logging_and_Alarm_Notification_on_Statup_Seconds", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DelayForAlarmLoggingAndNotification
        ''' <summary>
        ''' Flag to remove CR/LF from alarm text.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Remove_Carriage_Return_and_Line_Feed_from_Alarm_Text", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RemoveCRLFFromAlarms
        ''' <summary>
        ''' Flag to treat all writes as operator events.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Enable_All_Writes_as_Operator_Events", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public EnableAllWritesAsOperatorEvents
        ''' <summary>
        ''' Comment text used as a match for removing alarms. It is held as received.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Remove_Alarms_with_Comment_Containing", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RemoveAlarmsWithCommentContaining

        ''' <summary>
        ''' Third String() field. Its key is Remote_Services_To_Acknowledge. It is reported as one
        ''' array value.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Remote_Services_To_Acknowledge", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RemoteServicesToAck As String()

        ''' <summary>
        ''' OEM code, passed through untouched and reported under "OEMCode".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="OEM_Code", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OEMCode

        'Data Buffering Options
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retain_Values", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public EnableRetainValuesFile
        ''' <summary>
        ''' This is the only retain flag with no path or frequency field of its own in this class.
        ''' The values flag above is followed by RetainValuesFilePath and RetainValuesFrequency, not
        ''' by shelf-specific ones.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retain_Shelved_Alarms", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public EnableRetainShelvesFile
        ''' <summary>
        ''' File for retained values.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retain_Values_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RetainValuesFilePath
        ''' <summary>
        ''' Save frequency for retained values. The key gives no unit.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retain_Values_Frequency", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RetainValuesFrequency
        ''' <summary>
        ''' Time-on-and-counts retain flag. It heads an enable/path/frequency triple like the
        ''' retained values.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retain_Time_On_And_Counts", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public EnableTimeOnAndCountFile
        ''' <summary>
        ''' File for time-on and counts.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retain_Time_On_And_Counts_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public TimeOnAndCountFilePath
        ''' <summary>
        ''' Save frequency for time-on and counts.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retain_Time_On_And_Counts_Frequency", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RetainTimeOnAndCountFrequency

        ''' <summary>
        ''' Totals retain flag, with its own file and frequency below.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retain_Totals", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public EnableRetainTotals
        ''' <summary>
        ''' Totals file. The field name TotalsFilePath drops the "Retain" prefix.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retain_Totals_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public TotalsFilePath
        ''' <summary>
        ''' Save frequency for totals.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retain_Totals_Frequency", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RetainTotalsFrequency

        ''' <summary>
        ''' Realtime trending retain flag. The field says Trends.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retain_Realtime_Trending", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public EnableRetainTrendsFile
        ''' <summary>
        ''' Trends file.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retain_Realtime_Trending_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RetainTrendsFilePath
        ''' <summary>
        ''' Save frequency for trends.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retain_Realtime_Trending_Frequency", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RetainTrendsFrequency

        ''' <summary>
        ''' Realtime alarms retain flag.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retain_Realtime_Alarms", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public EnableRetainAlarmsFile
        ''' <summary>
        ''' Alarms file.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retain_Realtime_Alarms_File", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RetainAlarmsFilePath
        ''' <summary>
        ''' Save frequency for alarms.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retain_Realtime_Alarms_Frequency", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RetainAlarmsFrequency

        ''' <summary>
        ''' The key says On_Tag_Write, while the field says OnWriteToValues.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Save_Tag_Configuration_On_Tag_Write", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public SaveTagConfigurationOnWriteToValues

        'History Options
        <Newtonsoft.Json.JsonProperty(PropertyName:="Enable_History_Date_Format", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public EnableHistoryDateFormat
        ''' <summary>
        ''' History date format string. It is paired with the enable flag above.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="History_Date_Format", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public HistoryDateFormat
        ''' <summary>
        ''' Maximum alarm records served to the web on history.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Maximum_Web_Alarm_Records_On_History", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public MaxWebAlarmRecords
        ''' <summary>
        ''' Alarm group for file data sources.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="File_Data_Source_Alarm_Group", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public FileDataSourceAlarmGroup

        'Data Logging Options
        <Newtonsoft.Json.JsonProperty(PropertyName:="Override_Data_Log_Server_Names", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public OverrideDataLogServerNames
        ''' <summary>
        ''' Data log server name. It is paired with the override flag above, and nothing here
        ''' enforces the pairing.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Data_Log_Server_Name", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public DataLogServerName
        ''' <summary>
        ''' The key says Maximum_Data_Log_Database_Connections, while the field is MaxDBConnections.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Maximum_Data_Log_Database_Connections", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public MaxDBConnections

        'Trending Options
        <Newtonsoft.Json.JsonProperty(PropertyName:="Longest_Allowed_Realtime_Trend_Time_Frame", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public LongestAllowedTrendTimeFrame
        ''' <summary>
        ''' Stepped trend flag. The field name puts "Trend" first.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Enable_Stepped_Trend", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public TrendStepped
        ''' <summary>
        ''' Number of trend steps. It is independent of TrendStepped here.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Number_of_Trend_Steps", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public TrendNumberOfSteps

        'Write Options
        <Newtonsoft.Json.JsonProperty(PropertyName:="Allow_Write_When_Tag_Quality_is_Bad", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public WriteWhenBad
        ''' <summary>
        ''' The key limits this to classic OPC writes; the field says IncludeQualityWithWrites.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Include_Quality_with_Classic_OPC_Writes", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public IncludeQualityWithWrites
        ''' <summary>
        ''' Write frequency when quality is bad. The key gives no unit.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Write_Frequency_When_Bad_Quality", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public WriteFrequencyWhenBad

        'AB and Siemens Options
        <Newtonsoft.Json.JsonProperty(PropertyName:="Timestamp_From_AB_and_Siemens", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public TimeStampFromABandSiemens
        ''' <summary>
        ''' Maximum driver interface threads. No bound is applied.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Maximum_Driver_Interface_Threads", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public MaxDriverInterfaceThreads
        ''' <summary>
        ''' The key names AB and Siemens, while the field says ASCOMM, here and in the two fields
        ''' after. The reported names keep "ASCOMM".
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Reset_AB_and_Siemens_On_Channel_Error", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ResetASCOMMOnChannelError
        ''' <summary>
        ''' Device-error reset flag, the counterpart of the channel-error flag above.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Reset_AB_and_Siemens_On_Device_Error", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public ResetASCOMMOnDeviceError
        ''' <summary>
        ''' Retry time. The key gives seconds, while the field is RetryASCOMMTime. GetNamesAndValues
        ''' emits it second to last.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Retry_AB_and_Siemens_Connection_Time_Seconds", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public RetryASCOMMTime
        ''' <summary>
        ''' Siemens optimized polling flag. It is the last field both declared and emitted.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty(PropertyName:="Siemens_Optimized_Polling", Required:=Newtonsoft.Json.Required.Default, NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
        Public SiemensOptimizedPolling

        ''' <summary>
        ''' Returns a two-element array. Element 0 is a String() of field identifiers and element 1
        ''' is an Object() of their values, aligned by index. Each field is tested only against
        ''' Nothing, so a boxed False or 0 is still included, while a missing or JSON-null key is
        ''' not. For example, with only AutoRuntime = True and TCPPortNumber = 3101 set, the result
        ''' is {{"AutoRuntime","TCPPortNumber"}, {True, 3101}}. With nothing set, both arrays are
        ''' empty.
        ''' </summary>
        Friend Function GetNamesAndValues() As Object()
            ' Names and values are kept in two lists that grow together. Each If block below adds
            ' exactly one entry to each, so index i of PNames always describes index i of PValues.
            ' A new field needs both adds in the same block.
            Dim PNames As New List(Of String)
            ' Values are stored as Object, so the list accepts boxed primitives, strings, JTokens
            ' and the string arrays built for OPCServerFailOver alike.
            Dim PValues As New List(Of Object)

            ' Every check has this form. The literal passed to PNames.Add is the field identifier
            ' typed by hand, not the JSON PropertyName, so renaming a field does not change the
            ' string here unless it is edited too.
            If Not LoadDefaultTagConfiguration Is Nothing Then
                PNames.Add("LoadDefaultTagConfiguration")
                PValues.Add(LoadDefaultTagConfiguration)
            End If
            ' Paths go in as their raw Object, with no conversion to String, so a JSON number in a
            ' path key is reported as a number.
            If Not TagConfigurationFilePath Is Nothing Then
                PNames.Add("TagConfigurationFilePath")
                PValues.Add(TagConfigurationFilePath)
            End If
            If Not LoadDefaultDBConfiguration Is Nothing Then
                PNames.Add("LoadDefaultDBConfiguration")
                PValues.Add(LoadDefaultDBConfiguration)
            End If
            If Not DBConfigurationFilePath Is Nothing Then
                PNames.Add("DBConfigurationFilePath")
                PValues.Add(DBConfigurationFilePath)
            End If
            If Not LoadDefaultAlarmDBConfiguration Is Nothing Then
                PNames.Add("LoadDefaultAlarmDBConfiguration")
                PValues.Add(LoadDefaultAlarmDBConfiguration)
            End If
            If Not AlarmDBConfigurationFilePath Is Nothing Then
                PNames.Add("AlarmDBConfigurationFilePath")
                PValues.Add(AlarmDBConfigurationFilePath)
            End If
            If Not LoadDefaultAlarmNotificationConfiguration Is Nothing Then
                PNames.Add("LoadDefaultAlarmNotificationConfiguration")
                PValues.Add(LoadDefaultAlarmNotificationConfiguration)
            End If
            If Not AlarmNotificationConfigurationFilePath Is Nothing Then
                PNames.Add("AlarmNotificationConfigurationFilePath")
                PValues.Add(AlarmNotificationConfigurationFilePath)
            End If
            If Not LoadDefaultRecipeConfiguration Is Nothing Then
                PNames.Add("LoadDefaultRecipeConfiguration")
                PValues.Add(LoadDefaultRecipeConfiguration)
            End If
            If Not RecipeConfigurationFilePath Is Nothing Then
                PNames.Add("RecipeConfigurationFilePath")
                PValues.Add(RecipeConfigurationFilePath)
            End If
            If Not LoadDefaultDataRouteConfiguration Is Nothing Then
                PNames.Add("LoadDefaultDataRouteConfiguration")
                PValues.Add(LoadDefaultDataRouteConfiguration)
            End If
            If Not DataRouteConfigurationFilePath Is Nothing Then
                PNames.Add("DataRouteConfigurationFilePath")
                PValues.Add(DataRouteConfigurationFilePath)
            End If
            If Not LoadDefaultReportConfiguration Is Nothing Then
                PNames.Add("LoadDefaultReportConfiguration")
                PValues.Add(LoadDefaultReportConfiguration)
            End If
            If Not ReportConfigurationFilePath Is Nothing Then
                PNames.Add("ReportConfigurationFilePath")
                PValues.Add(ReportConfigurationFilePath)
            End If
            If Not LoadDefaultSecurityConfiguration Is Nothing Then
                PNames.Add("LoadDefaultSecurityConfiguration")
                PValues.Add(LoadDefaultSecurityConfiguration)
            End If
            If Not SecurityConfigurationFilePath Is Nothing Then
                PNames.Add("SecurityConfigurationFilePath")
                PValues.Add(SecurityConfigurationFilePath)
            End If

            ' The UDP pairs follow the security pair directly, in the same order as they are
            ' declared.
            If Not LoadDefaultUDPBroadcastConfiguration Is Nothing Then
                PNames.Add("LoadDefaultUDPBroadcastConfiguration")
                PValues.Add(LoadDefaultUDPBroadcastConfiguration)
            End If
            If Not UDPBroadcastConfigurationFilePath Is Nothing Then
                PNames.Add("UDPBroadcastConfigurationFilePath")
                PValues.Add(UDPBroadcastConfigurationFilePath)
            End If
            If Not LoadDefaultUDPReceiveConfiguration Is Nothing Then
                PNames.Add("LoadDefaultUDPReceiveConfiguration")
                PValues.Add(LoadDefaultUDPReceiveConfiguration)
            End If
            If Not UDPReceiveConfigurationFilePath Is Nothing Then
                PNames.Add("UDPReceiveConfigurationFilePath")
                PValues.Add(UDPReceiveConfigurationFilePath)
            End If

            ' The reported name here is the RemoteSCADA field identifier, even though the JSON key
            ' wording is Live_Data_Cloud.
            If Not LoadDefaultRemoteSCADAServersConfiguration Is Nothing Then
                PNames.Add("LoadDefaultRemoteSCADAServersConfiguration")
                PValues.Add(LoadDefaultRemoteSCADAServersConfiguration)
            End If
            If Not RemoteSCADAHostServersConfigurationFilePath Is Nothing Then
                PNames.Add("RemoteSCADAHostServersConfigurationFilePath")
                PValues.Add(RemoteSCADAHostServersConfigurationFilePath)
            End If


            ' The AE OPC pair is the last of the default-configuration pairs; the error-logging
            ' fields follow.
            If Not LoadDefaultAEOPCServersConfiguration Is Nothing Then
                PNames.Add("LoadDefaultAEOPCServersConfiguration")
                PValues.Add(LoadDefaultAEOPCServersConfiguration)
            End If
            If Not AEOPCServersConfigurationFilePath Is Nothing Then
                PNames.Add("AEOPCServersConfigurationFilePath")
                PValues.Add(AEOPCServersConfigurationFilePath)
            End If

            ' The error-logging fields follow in declaration order: system set, then communication
            ' set, then the per-area transaction flags.
            If Not LogErrors Is Nothing Then
                PNames.Add("LogErrors")
                PValues.Add(LogErrors)
            End If
            If Not LogErrorsPath Is Nothing Then
                PNames.Add("LogErrorsPath")
                PValues.Add(LogErrorsPath)
            End If
            If Not DeleteLogErrors Is Nothing Then
                PNames.Add("DeleteLogErrors")
                PValues.Add(DeleteLogErrors)
            End If
            If Not DeleteLogErrorsDays Is Nothing Then
                PNames.Add("DeleteLogErrorsDays")
                PValues.Add(DeleteLogErrorsDays)
            End If
            If Not LogOPCErrors Is Nothing Then
                PNames.Add("LogOPCErrors")
                PValues.Add(LogOPCErrors)
            End If
            If Not LogOPCErrorsPath Is Nothing Then
                PNames.Add("LogOPCErrorsPath")
                PValues.Add(LogOPCErrorsPath)
            End If
            If Not DeleteLogOPCErrors Is Nothing Then
                PNames.Add("DeleteLogOPCErrors")
                PValues.Add(DeleteLogOPCErrors)
            End If
            If Not DeleteLogOPCErrorsDays Is Nothing Then
                PNames.Add("DeleteLogOPCErrorsDays")
                PValues.Add(DeleteLogOPCErrorsDays)
            End If
            ' From here the per-area transaction flags are emitted in declaration order through
            ' the GPIO flag.
            If Not LogTransactionsABandSiemens Is Nothing Then
                PNames.Add("LogTransactionsABandSiemens")
                PValues.Add(LogTransactionsABandSiemens)
            End If
            If Not LogTransactionsAlarmLog Is Nothing Then
                PNames.Add("LogTransactionsAlarmLog")
                PValues.Add(LogTransactionsAlarmLog)
            End If
            If Not LogTransactionsAlarmNotification Is Nothing Then
                PNames.Add("LogTransactionsAlarmNotification")
                PValues.Add(LogTransactionsAlarmNotification)
            End If
            If Not LogTransactionsAlarming Is Nothing Then
                PNames.Add("LogTransactionsAlarming")
                PValues.Add(LogTransactionsAlarming)
            End If
            If Not LogTransactionsAWS Is Nothing Then
                PNames.Add("LogTransactionsAWS")
                PValues.Add(LogTransactionsAWS)
            End If
            If Not LogTransactionsAzureIoT Is Nothing Then
                PNames.Add("LogTransactionsAzureIoT")
                PValues.Add(LogTransactionsAzureIoT)
            End If
            If Not LogTransactionsCalcs Is Nothing Then
                PNames.Add("LogTransactionsCalcs")
                PValues.Add(LogTransactionsCalcs)
            End If
            If Not LogTransactionsCANBus Is Nothing Then
                PNames.Add("LogTransactionsCANBus")
                PValues.Add(LogTransactionsCANBus)
            End If
            If Not LogTransactionsConfig Is Nothing Then
                PNames.Add("LogTransactionsConfig")
                PValues.Add(LogTransactionsConfig)
            End If
            If Not LogTransactionsDatabase Is Nothing Then
                PNames.Add("LogTransactionsDatabase")
                PValues.Add(LogTransactionsDatabase)
            End If
            If Not LogTransactionsDataLog Is Nothing Then
                PNames.Add("LogTransactionsDataLog")
                PValues.Add(LogTransactionsDataLog)
            End If
            If Not LogTransactionsDataLog_Group Is Nothing Then
                PNames.Add("LogTransactionsDataLog_Group")
                PValues.Add(LogTransactionsDataLog_Group)
            End If
            If Not LogTransactionsDataRoute Is Nothing Then
                PNames.Add("LogTransactionsDataRoute")
                PValues.Add(LogTransactionsDataRoute)
            End If
            If Not LogTransactionsDriverInterface Is Nothing Then
                PNames.Add("LogTransactionsDriverInterface")
                PValues.Add(LogTransactionsDriverInterface)
            End If
            If Not LogTransactionsGPIO Is Nothing Then
                PNames.Add("LogTransactionsGPIO")
                PValues.Add(LogTransactionsGPIO)
            End If
            ' Modbus is emitted after GPIO, skipping over the Kafka flag that is declared between
            ' them.
            If Not LogTransactionsModbus Is Nothing Then
                PNames.Add("LogTransactionsModbus")
                PValues.Add(LogTransactionsModbus)
            End If
            If Not LogTransactionsModbus_DriverInterface Is Nothing Then
                PNames.Add("LogTransactionsModbus_DriverInterface")
                PValues.Add(LogTransactionsModbus_DriverInterface)
            End If
            If Not LogTransactionsMQTT Is Nothing Then
                PNames.Add("LogTransactionsMQTT")
                PValues.Add(LogTransactionsMQTT)
            End If
            ' The Kafka flag is checked only after MQTT. Moving it back above Modbus would shift
            ' the index of every later entry in both arrays.
            If Not LogTransactionsKafka Is Nothing Then
                PNames.Add("LogTransactionsKafka")
                PValues.Add(LogTransactionsKafka)
            End If
            ' Snowflake, NorbeTec Gateway and oBIX come ahead of MTConnect, BACnet and Networking in
            ' the returned arrays. The declarations put them later.
            If Not LogTransactionsSnowflake Is Nothing Then
                ' First of the three flags that appear early.
                PNames.Add("LogTransactionsSnowflake")
                PValues.Add(LogTransactionsSnowflake)
            End If
            If Not LogTransactionsNorbeTecGateway Is Nothing Then
                PNames.Add("LogTransactionsNorbeTecGateway")
                PValues.Add(LogTransactionsNorbeTecGateway)
            End If
            ' From here to the networking flag, each If puts both adds on one line with a colon.
            ' The behaviour is the same as the two-line form.
            If Not LogTransactionsoBIX Is Nothing Then
                PNames.Add("LogTransactionsoBIX") : PValues.Add(LogTransactionsoBIX)
            End If

            ' The sixteen oBIX server settings come next in the output, in declaration order,
            ' between the oBIX client flag and the oBIX server log flag.
            If Not oBIXServerEnable Is Nothing Then
                PNames.Add("oBIXServerEnable") : PValues.Add(oBIXServerEnable)
            End If
            If Not oBIXServerPortNumber Is Nothing Then
                PNames.Add("oBIXServerPortNumber") : PValues.Add(oBIXServerPortNumber)
            End If
            If Not oBIXServerSSLPortNumber Is Nothing Then
                PNames.Add("oBIXServerSSLPortNumber") : PValues.Add(oBIXServerSSLPortNumber)
            End If
            If Not oBIXServerCertFile Is Nothing Then
                PNames.Add("oBIXServerCertFile") : PValues.Add(oBIXServerCertFile)
            End If
            ' The certificate password goes into the value list unchanged whenever it is not
            ' Nothing.
            If Not oBIXServerCertPassword Is Nothing Then
                PNames.Add("oBIXServerCertPassword") : PValues.Add(oBIXServerCertPassword)
            End If
            If Not oBIXServerAllowAnonymous Is Nothing Then
                PNames.Add("oBIXServerAllowAnonymous") : PValues.Add(oBIXServerAllowAnonymous)
            End If
            If Not oBIXServerAllowWrites Is Nothing Then
                PNames.Add("oBIXServerAllowWrites") : PValues.Add(oBIXServerAllowWrites)
            End If
            If Not oBIXServerRootGroup Is Nothing Then
                PNames.Add("oBIXServerRootGroup") : PValues.Add(oBIXServerRootGroup)
            End If
            If Not oBIXServerExposeAlarms Is Nothing Then
                PNames.Add("oBIXServerExposeAlarms") : PValues.Add(oBIXServerExposeAlarms)
            End If
            If Not oBIXServerExposeAlarmLogs Is Nothing Then
                PNames.Add("oBIXServerExposeAlarmLogs") : PValues.Add(oBIXServerExposeAlarmLogs)
            End If
            If Not oBIXServerExposeHistories Is Nothing Then
                PNames.Add("oBIXServerExposeHistories") : PValues.Add(oBIXServerExposeHistories)
            End If
            If Not oBIXServerMaxWatches Is Nothing Then
                PNames.Add("oBIXServerMaxWatches") : PValues.Add(oBIXServerMaxWatches)
            End If
            If Not oBIXServerMaxWatchItems Is Nothing Then
                PNames.Add("oBIXServerMaxWatchItems") : PValues.Add(oBIXServerMaxWatchItems)
            End If
            If Not oBIXServerMaxLease Is Nothing Then
                PNames.Add("oBIXServerMaxLease") : PValues.Add(oBIXServerMaxLease)
            End If
            If Not oBIXServerMaxBatchItems Is Nothing Then
                PNames.Add("oBIXServerMaxBatchItems") : PValues.Add(oBIXServerMaxBatchItems)
            End If
            If Not oBIXServerMaxBufferDelay Is Nothing Then
                PNames.Add("oBIXServerMaxBufferDelay") : PValues.Add(oBIXServerMaxBufferDelay)
            End If

            ' The oBIX server communications flag closes the oBIX group in the output.
            If Not LogTransactionsoBIXServer Is Nothing Then
                PNames.Add("LogTransactionsoBIXServer") : PValues.Add(LogTransactionsoBIXServer)
            End If


            ' MTConnect, BACnet and Networking are emitted here, after the oBIX block, so they sit
            ' later in the arrays than their declarations suggest.
            If Not LogTransactionsMTConnect Is Nothing Then
                PNames.Add("LogTransactionsMTConnect") : PValues.Add(LogTransactionsMTConnect)
            End If
            If Not LogTransactionsBACnet Is Nothing Then
                PNames.Add("LogTransactionsBACnet") : PValues.Add(LogTransactionsBACnet)
            End If
            If Not LogTransactionsNetworking Is Nothing Then
                PNames.Add("LogTransactionsNetworking") : PValues.Add(LogTransactionsNetworking)
            End If

            ' Declaration order resumes here with the classic OPC flag and runs through the REST
            ' API flag.
            If Not LogTransactionsOPC Is Nothing Then
                PNames.Add("LogTransactionsOPC")
                PValues.Add(LogTransactionsOPC)
            End If
            If Not LogTransactionsOPCUA Is Nothing Then
                PNames.Add("LogTransactionsOPCUA")
                PValues.Add(LogTransactionsOPCUA)
            End If
            If Not LogTransactionsOPCUABrowse Is Nothing Then
                PNames.Add("LogTransactionsOPCUABrowse")
                PValues.Add(LogTransactionsOPCUABrowse)
            End If
            If Not LogTransactionsOPCUAE Is Nothing Then
                PNames.Add("LogTransactionsOPCUAE")
                PValues.Add(LogTransactionsOPCUAE)
            End If
            If Not LogTransactionsOptionsConfig Is Nothing Then
                PNames.Add("LogTransactionsOptionsConfig")
                PValues.Add(LogTransactionsOptionsConfig)
            End If
            If Not LogTransactionsReadDB Is Nothing Then
                PNames.Add("LogTransactionsReadDB")
                PValues.Add(LogTransactionsReadDB)
            End If
            ' The reported name is "LogRecipes", matching the field, whose name lacks the
            ' "Transactions" word.
            If Not LogRecipes Is Nothing Then
                PNames.Add("LogRecipes")
                PValues.Add(LogRecipes)
            End If
            If Not LogTransactionsReports Is Nothing Then
                PNames.Add("LogTransactionsReports")
                PValues.Add(LogTransactionsReports)
            End If
            If Not LogTransactionsRESTAPI Is Nothing Then
                PNames.Add("LogTransactionsRESTAPI")
                PValues.Add(LogTransactionsRESTAPI)
            End If
            ' The system runtime flag follows the REST API flag directly here, because the flags
            ' declared between them have already been emitted.
            If Not LogTransactionsSystemRuntime Is Nothing Then
                PNames.Add("LogTransactionsSystemRuntime")
                PValues.Add(LogTransactionsSystemRuntime)
            End If
            If Not LogTransactionsSystemStartup Is Nothing Then
                PNames.Add("LogTransactionsSystemStartup")
                PValues.Add(LogTransactionsSystemStartup)
            End If
            If Not LogTransactionsTagConfig Is Nothing Then
                PNames.Add("LogTransactionsTagConfig")
                PValues.Add(LogTransactionsTagConfig)
            End If
            If Not LogTransactionsTrending Is Nothing Then
                PNames.Add("LogTransactionsTrending")
                PValues.Add(LogTransactionsTrending)
            End If
            If Not LogTransactionsUDP Is Nothing Then
                PNames.Add("LogTransactionsUDP")
                PValues.Add(LogTransactionsUDP)
            End If
            ' The shared transaction log path and its delete settings follow the last per-area
            ' flag, UDP.
            If Not LogTransactionsPath Is Nothing Then
                PNames.Add("LogTransactionsPath")
                PValues.Add(LogTransactionsPath)
            End If
            If Not DeleteLogTransactions Is Nothing Then
                PNames.Add("DeleteLogTransactions")
                PValues.Add(DeleteLogTransactions)
            End If
            If Not DeleteLogTransactionsDays Is Nothing Then
                PNames.Add("DeleteLogTransactionsDays")
                PValues.Add(DeleteLogTransactionsDays)
            End If
            ' The UDI set has its own path and retention fields and is emitted as a block of four.
            If Not LogUDITransactions Is Nothing Then
                PNames.Add("LogUDITransactions")
                PValues.Add(LogUDITransactions)
            End If
            If Not LogUDITransactionsPath Is Nothing Then
                PNames.Add("LogUDITransactionsPath")
                PValues.Add(LogUDITransactionsPath)
            End If
            If Not DeleteLogUDITransactions Is Nothing Then
                PNames.Add("DeleteLogUDITransactions")
                PValues.Add(DeleteLogUDITransactions)
            End If
            If Not DeleteLogUDITransactionsDays Is Nothing Then
                PNames.Add("DeleteLogUDITransactionsDays")
                PValues.Add(DeleteLogUDITransactionsDays)
            End If
            ' The four include-errors flags close the logging section before the general options.
            If Not IncludeOPCErrorsInAlarms Is Nothing Then
                PNames.Add("IncludeOPCErrorsInAlarms")
                PValues.Add(IncludeOPCErrorsInAlarms)
            End If
            If Not IncludeOPCErrorsInErrorLog Is Nothing Then
                PNames.Add("IncludeOPCErrorsInErrorLog")
                PValues.Add(IncludeOPCErrorsInErrorLog)
            End If
            If Not IncludeTagErrorsInAlarms Is Nothing Then
                PNames.Add("IncludeTagErrorsInAlarms")
                PValues.Add(IncludeTagErrorsInAlarms)
            End If
            If Not IncludeTagErrorsInErrorLog Is Nothing Then
                PNames.Add("IncludeTagErrorsInErrorLog")
                PValues.Add(IncludeTagErrorsInErrorLog)
            End If
            ' General options start here, in declaration order.
            If Not AutoRuntime Is Nothing Then
                PNames.Add("AutoRuntime")
                PValues.Add(AutoRuntime)
            End If
            If Not StartRuntimeDelay Is Nothing Then
                PNames.Add("StartRuntimeDelay")
                PValues.Add(StartRuntimeDelay)
            End If
            If Not DelayToProcessAlarmsOnStartup Is Nothing Then
                PNames.Add("DelayToProcessAlarmsOnStartup")
                PValues.Add(DelayToProcessAlarmsOnStartup)
            End If
            ' The affinity pairs are emitted interleaved as enable 1, mask 1, enable 2, mask 2,
            ' enable 3, mask 3, matching the declarations.
            If Not ProcessAffinity1 Is Nothing Then
                PNames.Add("ProcessAffinity1")
                PValues.Add(ProcessAffinity1)
            End If
            If Not ProcessAffinityMask1 Is Nothing Then
                PNames.Add("ProcessAffinityMask1")
                PValues.Add(ProcessAffinityMask1)
            End If
            If Not ProcessAffinity2 Is Nothing Then
                PNames.Add("ProcessAffinity2")
                PValues.Add(ProcessAffinity2)
            End If
            If Not ProcessAffinityMask2 Is Nothing Then
                PNames.Add("ProcessAffinityMask2")
                PValues.Add(ProcessAffinityMask2)
            End If
            If Not ProcessAffinity3 Is Nothing Then
                PNames.Add("ProcessAffinity3")
                PValues.Add(ProcessAffinity3)
            End If
            If Not ProcessAffinityMask3 Is Nothing Then
                PNames.Add("ProcessAffinityMask3")
                PValues.Add(ProcessAffinityMask3)
            End If
            ' The communication rate names are the field identifiers, so the reports service rate
            ' appears as "OASDatabaseServiceCommRate".
            If Not OASDataServiceCommRate Is Nothing Then
                PNames.Add("OASDataServiceCommRate")
                PValues.Add(OASDataServiceCommRate)
            End If
            If Not OASDatabaseServiceCommRate Is Nothing Then
                PNames.Add("OASDatabaseServiceCommRate")
                PValues.Add(OASDatabaseServiceCommRate)
            End If
            If Not StatisticCalculationsFrequency Is Nothing Then
                PNames.Add("StatisticCalculationsFrequency")
                PValues.Add(StatisticCalculationsFrequency)
            End If
            If Not CSVDelimiter Is Nothing Then
                PNames.Add("CSVDelimiter")
                PValues.Add(CSVDelimiter)
            End If
            If Not ArrayDelimiter Is Nothing Then
                PNames.Add("ArrayDelimiter")
                PValues.Add(ArrayDelimiter)
            End If
            ' The port and communication fields follow in declaration order.
            If Not TCPPortNumber Is Nothing Then
                PNames.Add("TCPPortNumber")
                PValues.Add(TCPPortNumber)
            End If
            If Not BackupPortNumber Is Nothing Then
                PNames.Add("BackupPortNumber")
                PValues.Add(BackupPortNumber)
            End If
            If Not WCFPortNumber Is Nothing Then
                PNames.Add("WCFPortNumber")
                PValues.Add(WCFPortNumber)
            End If
            If Not OPCUAServerPortNumber Is Nothing Then
                PNames.Add("OPCUAServerPortNumber")
                PValues.Add(OPCUAServerPortNumber)
            End If
            If Not PCLPortNumber Is Nothing Then
                PNames.Add("PCLPortNumber")
                PValues.Add(PCLPortNumber)
            End If
            If Not RESTWebPortNumber Is Nothing Then
                PNames.Add("RESTWebPortNumber")
                PValues.Add(RESTWebPortNumber)
            End If
            If Not RESTWebConfigSecurePort Is Nothing Then
                PNames.Add("RESTWebConfigSecurePort")
                PValues.Add(RESTWebConfigSecurePort)
            End If

            ' The five secure binary settings use the colon-joined style but the same rule: a
            ' field is added only when it is not Nothing.
            If Not SecureBinaryEnabled Is Nothing Then
                PNames.Add("SecureBinaryEnabled") : PValues.Add(SecureBinaryEnabled)
            End If
            If Not SecureBinaryPort Is Nothing Then
                PNames.Add("SecureBinaryPort") : PValues.Add(SecureBinaryPort)
            End If
            If Not SecureBinaryBackupPort Is Nothing Then
                PNames.Add("SecureBinaryBackupPort") : PValues.Add(SecureBinaryBackupPort)
            End If
            If Not SecureBinaryRequireMTLS Is Nothing Then
                PNames.Add("SecureBinaryRequireMTLS") : PValues.Add(SecureBinaryRequireMTLS)
            End If
            If Not RequireSecureBinary Is Nothing Then
                PNames.Add("RequireSecureBinary") : PValues.Add(RequireSecureBinary)
            End If


            ' REST web SSL and certificate settings follow the secure binary block.
            If Not RESTWebUseSSL Is Nothing Then
                PNames.Add("RESTWebUseSSL")
                PValues.Add(RESTWebUseSSL)
            End If
            If Not RESTWebCertWin Is Nothing Then
                PNames.Add("RESTWebCertWin")
                PValues.Add(RESTWebCertWin)
            End If
            If Not RESTWebCertFile Is Nothing Then
                PNames.Add("RESTWebCertFile")
                PValues.Add(RESTWebCertFile)
            End If
            If Not EnableClassicTCP Is Nothing Then
                PNames.Add("EnableClassicTCP")
                PValues.Add(EnableClassicTCP)
            End If
            If Not EnableWCF Is Nothing Then
                PNames.Add("EnableWCF")
                PValues.Add(EnableWCF)
            End If
            If Not EnableRemoting Is Nothing Then
                PNames.Add("EnableRemoting")
                PValues.Add(EnableRemoting)
            End If
            If Not ClientPacketRate Is Nothing Then
                PNames.Add("ClientPacketRate")
                PValues.Add(ClientPacketRate)
            End If
            If Not WebsocketUpdateRate Is Nothing Then
                PNames.Add("WebsocketUpdateRate")
                PValues.Add(WebsocketUpdateRate)
            End If
            If Not WebHMI_WCF_HTTP_MaxRequestSize Is Nothing Then
                PNames.Add("WebHMI_WCF_HTTP_MaxRequestSize")
                PValues.Add(WebHMI_WCF_HTTP_MaxRequestSize)
            End If
            If Not WebHMISessionTimeout Is Nothing Then
                PNames.Add("WebHMISessionTimeout")
                PValues.Add(WebHMISessionTimeout)
            End If
            If Not RESTAPISessionTimeout Is Nothing Then
                PNames.Add("RESTAPISessionTimeout")
                PValues.Add(RESTAPISessionTimeout)
            End If
            If Not WebRESTRemoteTagTimeout Is Nothing Then
                PNames.Add("WebRESTRemoteTagTimeout")
                PValues.Add(WebRESTRemoteTagTimeout)
            End If
            ' The String() array is added as a single element of PValues. Its strings are not
            ' spread out, so its name takes one slot and the whole array takes one slot.
            If Not BrowseNetworkNodes Is Nothing Then
                PNames.Add("BrowseNetworkNodes")
                PValues.Add(BrowseNetworkNodes)
            End If
            ' The flag is reported under the field's Disable wording, not the key's Restrict
            ' wording.
            If Not DisableRemoteSCADAHosting Is Nothing Then
                PNames.Add("DisableRemoteSCADAHosting")
                PValues.Add(DisableRemoteSCADAHosting)
            End If
            ' Like BrowseNetworkNodes, this array is added as one value. An empty array still
            ' counts because only Nothing is skipped.
            If Not AllowedRemoteSCADAHostingNames Is Nothing Then
                PNames.Add("AllowedRemoteSCADAHostingNames")
                PValues.Add(AllowedRemoteSCADAHostingNames)
            End If
            ' The client-side connection settings follow in declaration order.
            If Not ClientTCPPortNumber Is Nothing Then
                PNames.Add("ClientTCPPortNumber")
                PValues.Add(ClientTCPPortNumber)
            End If
            If Not ClientBackupPortNumber Is Nothing Then
                PNames.Add("ClientBackupPortNumber")
                PValues.Add(ClientBackupPortNumber)
            End If
            If Not ClientWCFPortNumber Is Nothing Then
                PNames.Add("ClientWCFPortNumber")
                PValues.Add(ClientWCFPortNumber)
            End If
            If Not ClientEnableRemoting Is Nothing Then
                PNames.Add("ClientEnableRemoting")
                PValues.Add(ClientEnableRemoting)
            End If
            If Not ClientWatchDogRate Is Nothing Then
                PNames.Add("ClientWatchDogRate")
                PValues.Add(ClientWatchDogRate)
            End If

            ' This single general flag sits between the client settings and the service
            ' credentials.
            If Not HoldLastGoodValueOnNetworkTags Is Nothing Then
                PNames.Add("HoldLastGoodValueOnNetworkTags")
                PValues.Add(HoldLastGoodValueOnNetworkTags)
            End If

            If Not ServiceUserName Is Nothing Then
                PNames.Add("ServiceUserName")
                PValues.Add(ServiceUserName)
            End If
            ' Reported under the field name, so callers see "EncryptedServicePassword" even though
            ' the JSON key is Service_Password.
            If Not EncryptedServicePassword Is Nothing Then
                PNames.Add("EncryptedServicePassword")
                PValues.Add(EncryptedServicePassword)
            End If

            ' The broker enable flags are emitted before the broker ID, which is declared first,
            ' so a caller indexing by position must follow this order.
            If Not OASMQTTBrokerEnable Is Nothing Then
                PNames.Add("OASMQTTBrokerEnable")
                PValues.Add(OASMQTTBrokerEnable)
            End If
            If Not OASMQTTBrokerEnableTags Is Nothing Then
                PNames.Add("OASMQTTBrokerEnableTags")
                PValues.Add(OASMQTTBrokerEnableTags)
            End If
            ' The broker ID comes third among the broker entries.
            If Not OASMQTTBrokerID Is Nothing Then
                PNames.Add("OASMQTTBrokerID")
                PValues.Add(OASMQTTBrokerID)
            End If
            If Not OASMQTTBrokerPortNumber Is Nothing Then
                PNames.Add("OASMQTTBrokerPortNumber")
                PValues.Add(OASMQTTBrokerPortNumber)
            End If
            If Not OASMQTTBrokerSSLPortNumber Is Nothing Then
                PNames.Add("OASMQTTBrokerSSLPortNumber")
                PValues.Add(OASMQTTBrokerSSLPortNumber)
            End If
            If Not OASMQTTBrokerEnableSSL Is Nothing Then
                PNames.Add("OASMQTTBrokerEnableSSL")
                PValues.Add(OASMQTTBrokerEnableSSL)
            End If
            If Not OASMQTTBrokerRetain Is Nothing Then
                PNames.Add("OASMQTTBrokerRetain")
                PValues.Add(OASMQTTBrokerRetain)
            End If

            ' The disable-retain flag is emitted after the retain flag. The two are checked
            ' separately, so both can appear.
            If Not OASMQTTBrokerDisableRetain Is Nothing Then
                PNames.Add("OASMQTTBrokerDisableRetain")
                PValues.Add(OASMQTTBrokerDisableRetain)
            End If

            If Not OASMQTTBrokerMaxPendingMessages Is Nothing Then
                PNames.Add("OASMQTTBrokerMaxPendingMessages")
                PValues.Add(OASMQTTBrokerMaxPendingMessages)
            End If
            If Not OASMQTTBrokerAutoSizePendingMessages Is Nothing Then
                PNames.Add("OASMQTTBrokerAutoSizePendingMessages")
                PValues.Add(OASMQTTBrokerAutoSizePendingMessages)
            End If
            If Not OASMQTTBrokerGroupMaxTagsPerMessage Is Nothing Then
                PNames.Add("OASMQTTBrokerGroupMaxTagsPerMessage")
                PValues.Add(OASMQTTBrokerGroupMaxTagsPerMessage)
            End If
            ' The MQTT certificate and credential fields follow the broker block in declaration
            ' order.
            If Not MQTTCertFile Is Nothing Then
                PNames.Add("MQTTCertFile")
                PValues.Add(MQTTCertFile)
            End If
            If Not MQTTPrivateKeyPassword Is Nothing Then
                PNames.Add("MQTTPrivateKeyPassword")
                PValues.Add(MQTTPrivateKeyPassword)
            End If
            If Not MQTTClientUsername Is Nothing Then
                PNames.Add("MQTTClientUsername")
                PValues.Add(MQTTClientUsername)
            End If
            If Not MQTTClientPassword Is Nothing Then
                PNames.Add("MQTTClientPassword")
                PValues.Add(MQTTClientPassword)
            End If
            If Not MQTTBrokerTopicAliases Is Nothing Then
                PNames.Add("MQTTBrokerTopicAliases")
                PValues.Add(MQTTBrokerTopicAliases)
            End If
            ' The OPC UA browse settings and the classic OPC settings follow in declaration order.
            If Not OPCUABrowseVariables Is Nothing Then
                PNames.Add("OPCUABrowseVariables")
                PValues.Add(OPCUABrowseVariables)
            End If
            If Not OPCUABrowseValueOnly Is Nothing Then
                PNames.Add("OPCUABrowseValueOnly")
                PValues.Add(OPCUABrowseValueOnly)
            End If
            If Not OPCUABrowseDirect Is Nothing Then
                PNames.Add("OPCUABrowseDirect")
                PValues.Add(OPCUABrowseDirect)
            End If

            If Not OPCUAMaxPublishingInterval Is Nothing Then
                PNames.Add("OPCUAMaxPublishingInterval")
                PValues.Add(OPCUAMaxPublishingInterval)
            End If
            If Not ClassicRSLinxFix Is Nothing Then
                PNames.Add("ClassicRSLinxFix")
                PValues.Add(ClassicRSLinxFix)
            End If
            If Not OPCServerWatchDogRate Is Nothing Then
                PNames.Add("OPCServerWatchDogRate")
                PValues.Add(OPCServerWatchDogRate)
            End If
            If Not TimeStampFromOPC Is Nothing Then
                PNames.Add("TimeStampFromOPC")
                PValues.Add(TimeStampFromOPC)
            End If
            If Not ReadValuesAfterWrite Is Nothing Then
                PNames.Add("ReadValuesAfterWrite")
                PValues.Add(ReadValuesAfterWrite)
            End If
            If Not ReadValuesAfterWriteTimeDelay Is Nothing Then
                PNames.Add("ReadValuesAfterWriteTimeDelay")
                PValues.Add(ReadValuesAfterWriteTimeDelay)
            End If
            If Not WaitForDeviceReadAndWriteCallbacks Is Nothing Then
                PNames.Add("WaitForDeviceReadAndWriteCallbacks")
                PValues.Add(WaitForDeviceReadAndWriteCallbacks)
            End If
            If Not IgnoreOPCQualityFlags Is Nothing Then
                PNames.Add("IgnoreOPCQualityFlags")
                PValues.Add(IgnoreOPCQualityFlags)
            End If
            ' The failover list is the only field that is reshaped rather than added directly. Its
            ' name is added once, and its value becomes a pair of parallel string arrays.
            If Not OPCServerFailOver Is Nothing Then
                PNames.Add("OPCServerFailOver")
                ' The element count sizes both arrays. An empty list gives 0, so the arrays below
                ' are declared with upper bound -1, which in VB yields zero-length arrays rather
                ' than an error.
                Dim PriList As Integer = OPCServerFailOver.Count
                ' VB array bounds are inclusive upper indices, so pri(PriList - 1) holds exactly
                ' PriList entries. With 3 nodes it declares indices 0 to 2.
                Dim pri(PriList - 1) As String
                ' The backup array is sized the same as the primary array, so the two stay aligned
                ' by index.
                Dim bak(PriList - 1) As String
                ' For an empty list this loop is 0 To -1 and does not run, leaving both arrays
                ' empty. A list element that is Nothing throws here when Primary is read.
                For cnt = 0 To PriList - 1
                    ' Each node's Primary is placed at the same index as its Backup. With nodes
                    ' (A, B) and (C, D), pri becomes {"A","C"}.
                    pri(cnt) = OPCServerFailOver(cnt).Primary
                    ' Continuing that example, bak becomes {"B","D"}.
                    bak(cnt) = OPCServerFailOver(cnt).Backup
                Next
                ' The value is a two-element array of arrays, primaries first and backups second.
                ' In the example it is {{"A","C"},{"B","D"}}, and for an empty list it is {{},{}}.
                PValues.Add({pri, bak})
            End If
            ' The timestamp and date/time string settings follow in declaration order.
            If Not TimeStampIsUTC Is Nothing Then
                PNames.Add("TimeStampIsUTC")
                PValues.Add(TimeStampIsUTC)
            End If
            If Not UTCDateTimeStringAsISO8601 Is Nothing Then
                PNames.Add("UTCDateTimeStringAsISO8601")
                PValues.Add(UTCDateTimeStringAsISO8601)
            End If
            If Not CustomTimestampString Is Nothing Then
                PNames.Add("CustomTimestampString")
                PValues.Add(CustomTimestampString)
            End If
            If Not TimestampStringFormat Is Nothing Then
                PNames.Add("TimestampStringFormat")
                PValues.Add(TimestampStringFormat)
            End If
            If Not CustomDateTimeString Is Nothing Then
                PNames.Add("CustomDateTimeString")
                PValues.Add(CustomDateTimeString)
            End If
            If Not DateTimeStringFormat Is Nothing Then
                PNames.Add("DateTimeStringFormat")
                PValues.Add(DateTimeStringFormat)
            End If

            ' The buffering settings follow in declaration order.
            If Not StoreDataLogBufferToDisk Is Nothing Then
                PNames.Add("StoreDataLogBufferToDisk")
                PValues.Add(StoreDataLogBufferToDisk)
            End If
            If Not StoreDataLogBufferPath Is Nothing Then
                PNames.Add("StoreDataLogBufferPath")
                PValues.Add(StoreDataLogBufferPath)
            End If
            If Not LimitDiskBuffering Is Nothing Then
                PNames.Add("LimitDiskBuffering")
                PValues.Add(LimitDiskBuffering)
            End If
            If Not LimitDiskBufferingTime Is Nothing Then
                PNames.Add("LimitDiskBufferingTime")
                PValues.Add(LimitDiskBufferingTime)
            End If
            If Not BufferDriverIoTPublish Is Nothing Then
                PNames.Add("BufferDriverIoTPublish")
                PValues.Add(BufferDriverIoTPublish)
            End If
            If Not BufferLoggingDataOnRemoteServiceShutdown Is Nothing Then
                PNames.Add("BufferLoggingDataOnRemoteServiceShutdown")
                PValues.Add(BufferLoggingDataOnRemoteServiceShutdown)
            End If

            If Not MaximumDataLoggingRecords Is Nothing Then
                PNames.Add("MaximumDataLoggingRecords")
                PValues.Add(MaximumDataLoggingRecords)
            End If
            If Not MaximumAlarmLoggingRecords Is Nothing Then
                PNames.Add("MaximumAlarmLoggingRecords")
                PValues.Add(MaximumAlarmLoggingRecords)
            End If

            ' The alarm behaviour settings follow in declaration order.
            If Not ClearHiAndLoAlarms Is Nothing Then
                PNames.Add("ClearHiAndLoAlarms")
                PValues.Add(ClearHiAndLoAlarms)
            End If
            If Not KeepAlarmsWhenDisabled Is Nothing Then
                PNames.Add("KeepAlarmsWhenDisabled")
                PValues.Add(KeepAlarmsWhenDisabled)
            End If
            If Not UpdateAlarmStatusWithoutAlarmTimeDelay Is Nothing Then
                PNames.Add("UpdateAlarmStatusWithoutAlarmTimeDelay")
                PValues.Add(UpdateAlarmStatusWithoutAlarmTimeDelay)
            End If
            If Not SetAlarmDateAndTimeWithTimeDelay Is Nothing Then
                PNames.Add("SetAlarmDateAndTimeWithTimeDelay")
                PValues.Add(SetAlarmDateAndTimeWithTimeDelay)
            End If
            If Not RetainAllRealtimeAlarms Is Nothing Then
                PNames.Add("RetainAllRealtimeAlarms")
                PValues.Add(RetainAllRealtimeAlarms)
            End If
            If Not RemoveOldAlarmsHours Is Nothing Then
                PNames.Add("RemoveOldAlarmsHours")
                PValues.Add(RemoveOldAlarmsHours)
            End If
            If Not DelayForAlarmLoggingAndNotification Is Nothing Then
                PNames.Add("DelayForAlarmLoggingAndNotification")
                PValues.Add(DelayForAlarmLoggingAndNotification)
            End If
            If Not RemoveCRLFFromAlarms Is Nothing Then
                PNames.Add("RemoveCRLFFromAlarms")
                PValues.Add(RemoveCRLFFromAlarms)
            End If
            If Not EnableAllWritesAsOperatorEvents Is Nothing Then
                PNames.Add("EnableAllWritesAsOperatorEvents")
                PValues.Add(EnableAllWritesAsOperatorEvents)
            End If
            If Not RemoveAlarmsWithCommentContaining Is Nothing Then
                PNames.Add("RemoveAlarmsWithCommentContaining")
                PValues.Add(RemoveAlarmsWithCommentContaining)
            End If

            ' The third String() field is added as one value, like the other two arrays.
            If Not RemoteServicesToAck Is Nothing Then
                PNames.Add("RemoteServicesToAck")
                PValues.Add(RemoteServicesToAck)
            End If

            ' The OEM code comes just before the retain settings.
            If Not OEMCode Is Nothing Then
                PNames.Add("OEMCode")
                PValues.Add(OEMCode)
            End If
            ' The retain settings are emitted in declaration order: values flag, shelved-alarms
            ' flag, values path and frequency, then the time-on, totals, trends and alarms
            ' triples.
            If Not EnableRetainValuesFile Is Nothing Then
                PNames.Add("EnableRetainValuesFile")
                PValues.Add(EnableRetainValuesFile)
            End If
            If Not EnableRetainShelvesFile Is Nothing Then
                PNames.Add("EnableRetainShelvesFile")
                PValues.Add(EnableRetainShelvesFile)
            End If
            If Not RetainValuesFilePath Is Nothing Then
                PNames.Add("RetainValuesFilePath")
                PValues.Add(RetainValuesFilePath)
            End If
            If Not RetainValuesFrequency Is Nothing Then
                PNames.Add("RetainValuesFrequency")
                PValues.Add(RetainValuesFrequency)
            End If
            If Not EnableTimeOnAndCountFile Is Nothing Then
                PNames.Add("EnableTimeOnAndCountFile")
                PValues.Add(EnableTimeOnAndCountFile)
            End If
            If Not TimeOnAndCountFilePath Is Nothing Then
                PNames.Add("TimeOnAndCountFilePath")
                PValues.Add(TimeOnAndCountFilePath)
            End If
            If Not RetainTimeOnAndCountFrequency Is Nothing Then
                PNames.Add("RetainTimeOnAndCountFrequency")
                PValues.Add(RetainTimeOnAndCountFrequency)
            End If
            If Not EnableRetainTotals Is Nothing Then
                PNames.Add("EnableRetainTotals")
                PValues.Add(EnableRetainTotals)
            End If
            If Not TotalsFilePath Is Nothing Then
                PNames.Add("TotalsFilePath")
                PValues.Add(TotalsFilePath)
            End If
            If Not RetainTotalsFrequency Is Nothing Then
                PNames.Add("RetainTotalsFrequency")
                PValues.Add(RetainTotalsFrequency)
            End If

            If Not EnableRetainTrendsFile Is Nothing Then
                PNames.Add("EnableRetainTrendsFile")
                PValues.Add(EnableRetainTrendsFile)
            End If
            If Not RetainTrendsFilePath Is Nothing Then
                PNames.Add("RetainTrendsFilePath")
                PValues.Add(RetainTrendsFilePath)
            End If
            If Not RetainTrendsFrequency Is Nothing Then
                PNames.Add("RetainTrendsFrequency")
                PValues.Add(RetainTrendsFrequency)
            End If

            If Not EnableRetainAlarmsFile Is Nothing Then
                PNames.Add("EnableRetainAlarmsFile")
                PValues.Add(EnableRetainAlarmsFile)
            End If
            If Not RetainAlarmsFilePath Is Nothing Then
                PNames.Add("RetainAlarmsFilePath")
                PValues.Add(RetainAlarmsFilePath)
            End If
            If Not RetainAlarmsFrequency Is Nothing Then
                PNames.Add("RetainAlarmsFrequency")
                PValues.Add(RetainAlarmsFrequency)
            End If

            ' The save-on-write flag is the last retain-section setting.
            If Not SaveTagConfigurationOnWriteToValues Is Nothing Then
                PNames.Add("SaveTagConfigurationOnWriteToValues")
                PValues.Add(SaveTagConfigurationOnWriteToValues)
            End If

            ' The history, data logging, trending and write options follow in declaration order.
            If Not EnableHistoryDateFormat Is Nothing Then
                PNames.Add("EnableHistoryDateFormat")
                PValues.Add(EnableHistoryDateFormat)
            End If
            If Not HistoryDateFormat Is Nothing Then
                PNames.Add("HistoryDateFormat")
                PValues.Add(HistoryDateFormat)
            End If
            If Not MaxWebAlarmRecords Is Nothing Then
                PNames.Add("MaxWebAlarmRecords")
                PValues.Add(MaxWebAlarmRecords)
            End If
            If Not FileDataSourceAlarmGroup Is Nothing Then
                PNames.Add("FileDataSourceAlarmGroup")
                PValues.Add(FileDataSourceAlarmGroup)
            End If
            If Not OverrideDataLogServerNames Is Nothing Then
                PNames.Add("OverrideDataLogServerNames")
                PValues.Add(OverrideDataLogServerNames)
            End If
            If Not DataLogServerName Is Nothing Then
                PNames.Add("DataLogServerName")
                PValues.Add(DataLogServerName)
            End If
            If Not MaxDBConnections Is Nothing Then
                PNames.Add("MaxDBConnections")
                PValues.Add(MaxDBConnections)
            End If

            If Not LongestAllowedTrendTimeFrame Is Nothing Then
                PNames.Add("LongestAllowedTrendTimeFrame")
                PValues.Add(LongestAllowedTrendTimeFrame)
            End If
            If Not TrendStepped Is Nothing Then
                PNames.Add("TrendStepped")
                PValues.Add(TrendStepped)
            End If
            If Not TrendNumberOfSteps Is Nothing Then
                PNames.Add("TrendNumberOfSteps")
                PValues.Add(TrendNumberOfSteps)
            End If

            If Not WriteWhenBad Is Nothing Then
                PNames.Add("WriteWhenBad")
                PValues.Add(WriteWhenBad)
            End If
            If Not IncludeQualityWithWrites Is Nothing Then
                PNames.Add("IncludeQualityWithWrites")
                PValues.Add(IncludeQualityWithWrites)
            End If
            If Not WriteFrequencyWhenBad Is Nothing Then
                PNames.Add("WriteFrequencyWhenBad")
                PValues.Add(WriteFrequencyWhenBad)
            End If

            ' The driver and AB/Siemens options end the checks, in declaration order.
            If Not TimeStampFromABandSiemens Is Nothing Then
                PNames.Add("TimeStampFromABandSiemens")
                PValues.Add(TimeStampFromABandSiemens)
            End If
            If Not MaxDriverInterfaceThreads Is Nothing Then
                PNames.Add("MaxDriverInterfaceThreads")
                PValues.Add(MaxDriverInterfaceThreads)
            End If
            If Not ResetASCOMMOnChannelError Is Nothing Then
                PNames.Add("ResetASCOMMOnChannelError")
                PValues.Add(ResetASCOMMOnChannelError)
            End If
            If Not ResetASCOMMOnDeviceError Is Nothing Then
                PNames.Add("ResetASCOMMOnDeviceError")
                PValues.Add(ResetASCOMMOnDeviceError)
            End If
            If Not RetryASCOMMTime Is Nothing Then
                PNames.Add("RetryASCOMMTime")
                PValues.Add(RetryASCOMMTime)
            End If
            If Not SiemensOptimizedPolling Is Nothing Then
                PNames.Add("SiemensOptimizedPolling")
                PValues.Add(SiemensOptimizedPolling)
            End If

            ' ToArray on the List(Of String) gives a String() and on the List(Of Object) an
            ' Object(). The array literal wraps them as elements 0 and 1, and both always have the
            ' same length.
            Return {PNames.ToArray(), PValues.ToArray}

        End Function

    End Class

End Namespace
