' Imports a two-row delimited text of option settings, where row 0 holds human-readable labels and
' row 1 the matching values, and turns both into index-aligned lists of internal option names and
' typed values. Those lists are handed, with the caller's credentials, to SecureSetOptions. On
' each call SecureCSVImportOptions builds a label-to-name dictionary, detects the delimiter from
' the header, and records the column of every known label. It then splits the values row with a
' quote-aware character scanner and converts each matched value according to the family its option
' name belongs to. Every failure returns a two-element array of "Error" and a message, and in that
' case nothing is sent on. The shared m_LogErrors setting decides whether exceptions are also
' logged, and the shared SendOPCServerFailOver flag is set when the failover column is imported.
Imports System.ComponentModel
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports System.Xml.Serialization
Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Runtime.CompilerServices
Imports ProtoBuf
Imports ZalreZo.FENREVELDriverComm
Imports System.Text.RegularExpressions.Regex
Imports BrilaRel.TrendsP
Imports BrilaRel.ReadRealtimeAlarmViewsP
Imports System.Threading.Timer
Imports UAClientAPI
Imports UAClientAPI.RpcHelpers
Imports UAClientAPI.Subscription
Imports NormeTra.UaClient
Imports NormeTra.UaBase
Imports NormeTra.UaClient.DataValidationHelpers
Imports LogixDriver_V2
Imports BrateRa
Imports Microsoft.VisualBasic.CompilerServices
Imports MTConnect.NET_HTTP
Imports System.Threading.Thread
Imports ToolboxVB
Imports System.Security
Imports FENREVELDiagnostics

Partial Class OASOptions
    '********************************************************************************************
    ' Description:  
    ' This function is used to Securely import the options with CSV content.
    '
    ' Parameters:
    '   SecUserName: string - Name of the Logged In User trying to make this call
    '   SecPasswordEncrypted: string - Password of the Logged In User
    '   CSVStrings: string array - The header row and the values row of the options CSV
    ' 
    ' Returns:
    '   String array - The result of setting the options, or "Error" and the error message
    '********************************************************************************************
    Friend Shared Function SecureCSVImportOptions(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal CSVStrings As String()) As String()
        ' Every early exit reuses this two-element array, with slot 0 holding the literal "Error"
        ' and slot 1 the reason. A caller tells a failure apart from the result of
        ' SecureSetOptions by checking the first element.
        Dim ErrorResult(1) As String
        ' The outer Try turns any unexpected exception into the same Error pair instead of letting
        ' it reach the caller. Examples are a repeated label passed to Dictionary.Add or a
        ' non-numeric text given to a Convert call.
        Try
            'determine the number of elements in the csv file
            If CSVStrings Is Nothing Then
                ' A Nothing array is rejected before any indexing, because CSVStrings(0) and
                ' CSVStrings(1) are both read unconditionally further down.
                ErrorResult(0) = "Error"
                ErrorResult(1) = "CSV Strings array is blank"
                Return ErrorResult
            End If
            ' Exactly two rows are required: index 0 is read as the header labels and index 1 as
            ' the single row of values. A header-only array or a three-row array both stop here.
            If CSVStrings.GetLength(0) <> 2 Then
                ErrorResult(0) = "Error"
                ErrorResult(1) = "There should only be 2 rows, a header row and values row."
                Return ErrorResult
            End If
            ' The values row is copied into this builder so the scanner below can read it
            ' character by character through the indexer and look one position ahead of the
            ' current character.
            Dim CSVStringSB As New System.Text.StringBuilder
            Dim CSVBreak As New List(Of Object)
            ' Keys are the column labels expected in the header row, and values are the internal
            ' option names sent to SecureSetOptions. Dictionary.Add throws on a repeated key,
            ' which the outer Catch turns into an Error result, so every label registered here
            ' must be unique.
            Dim OptionNames As New Generic.Dictionary(Of String, Object)
            'Add all option names for lookup
            'Add any new options below here (must be pairs)
            OptionNames.Add("Load Default Tag Configuration", "LoadDefaultTagConfiguration")
            OptionNames.Add("Default Tag Configuration File", "TagConfigurationFilePath")
            OptionNames.Add("Load Default Data Logging Configuration", "LoadDefaultDBConfiguration")
            OptionNames.Add("Default Data Logging Configuration File", "DBConfigurationFilePath")
            OptionNames.Add("Load Default Alarm Logging Configuration", "LoadDefaultAlarmDBConfiguration")
            OptionNames.Add("Default Alarm Logging Configuration File", "AlarmDBConfigurationFilePath")
            OptionNames.Add("Load Default Alarm Notification Configuration", "LoadDefaultAlarmNotificationConfiguration")
            OptionNames.Add("Default Alarm Notification Configuration File", "AlarmNotificationConfigurationFilePath")
            OptionNames.Add("Load Default Recipe Configuration", "LoadDefaultRecipeConfiguration")
            OptionNames.Add("Default Recipe Configuration File", "RecipeConfigurationFilePath")
            OptionNames.Add("Load Default Data Route Configuration", "LoadDefaultDataRouteConfiguration")
            OptionNames.Add("Default Data Route Configuration File", "DataRouteConfigurationFilePath")
            OptionNames.Add("Load Default Report Configuration", "LoadDefaultReportConfiguration")
            OptionNames.Add("Default Report Configuration File", "ReportConfigurationFilePath")
            OptionNames.Add("Load Default UDP Broadcast Configuration", "LoadDefaultUDPBroadcastConfiguration")
            OptionNames.Add("Default UDP Broadcast Configuration File", "UDPBroadcastConfigurationFilePath")
            OptionNames.Add("Load Default UDP Receive Configuration", "LoadDefaultUDPReceiveConfiguration")
            OptionNames.Add("Default UDP Receive Configuration File", "UDPReceiveConfigurationFilePath")
            ' The Live Data Cloud labels map to names built on RemoteSCADA, so the header text and
            ' the internal name differ. The header must use the label text, never the internal
            ' name.
            OptionNames.Add("Load Default Live Data Cloud Configuration", "LoadDefaultRemoteSCADAServersConfiguration")
            OptionNames.Add("Default Live Data Cloud Configuration File", "RemoteSCADAHostServersConfigurationFilePath")
            OptionNames.Add("Load Default AE OPC Server Configuration", "LoadDefaultAEOPCServersConfiguration")
            OptionNames.Add("Default AE OPC Server Configuration File", "AEOPCServersConfigurationFilePath")
            OptionNames.Add("Log System Errors", "LogErrors")
            OptionNames.Add("System Errors Path", "LogErrorsPath")
            OptionNames.Add("Delete Old System Error Files", "DeleteLogErrors")
            OptionNames.Add("Delete Old System Error Files Days", "DeleteLogErrorsDays")
            OptionNames.Add("Log Communication Errors", "LogOPCErrors")
            OptionNames.Add("Communication Errors Path", "LogOPCErrorsPath")
            OptionNames.Add("Delete Old Communication Error Files", "DeleteLogOPCErrors")
            OptionNames.Add("Delete Old Communication Error Files Days", "DeleteLogOPCErrorsDays")
            OptionNames.Add("Log Driver Interface Transactions", "LogTransactionsDriverInterface")
            OptionNames.Add("Log Classic OPC Communications", "LogTransactionsOPC")
            OptionNames.Add("Log OPC UA Communications", "LogTransactionsOPCUA")
            OptionNames.Add("Log OPC UA Browse", "LogTransactionsOPCUABrowse")
            OptionNames.Add("Log OPC UA AE Communications", "LogTransactionsOPCUAE")
            OptionNames.Add("Log AB and Siemens Communications", "LogTransactionsABandSiemens")
            OptionNames.Add("Log Calculation Transactions", "LogTransactionsCalcs")
            OptionNames.Add("Log CANBus Communications", "LogTransactionsCANBus")
            OptionNames.Add("Log Database Communications", "LogTransactionsDatabase")
            OptionNames.Add("Log Data Route Transactions", "LogTransactionsDataRoute")
            OptionNames.Add("Log Kafka Communications", "LogTransactionsKafka")
            OptionNames.Add("Log Snowflake Communications", "LogTransactionsSnowflake")
            OptionNames.Add("Log NorbeTec Gateway Communications", "LogTransactionsNorbeTecGateway")
            OptionNames.Add("Log oBIX Communications", "LogTransactionsoBIX")
            ' Labels and names come from two arrays paired by position, and the loop bound follows
            ' oBIXServerOptionNames. A label array shorter than the name array would make this
            ' indexing throw, and the outer Catch would end the import.
            For i = 0 To oBIXServerOptionNames.Length - 1
                OptionNames.Add(oBIXServerOptionLabels(i), oBIXServerOptionNames(i))
            Next
            OptionNames.Add("Log MQTT Communications", "LogTransactionsMQTT")
            OptionNames.Add("Log AWS IoT Communications", "LogTransactionsAWS")
            OptionNames.Add("Log Azure IoT Communications", "LogTransactionsAzureIoT")
            OptionNames.Add("Log MTConnect Communications", "LogTransactionsMTConnect")
            OptionNames.Add("Log BACnet Communications", "LogTransactionsBACnet")
            OptionNames.Add("Log GPIO Communications", "LogTransactionsGPIO")
            OptionNames.Add("Log REST API Transactions", "LogTransactionsRESTAPI")
            OptionNames.Add("Log Configuration Changes", "LogTransactionsConfig")
            OptionNames.Add("Log Data Logging Transactions", "LogTransactionsDataLog")
            OptionNames.Add("Log Data Logging Transactions Group", "LogTransactionsDataLog_Group")
            OptionNames.Add("Log Alarm Logging Transactions", "LogTransactionsAlarmLog")
            OptionNames.Add("Log Read Database Data", "LogTransactionsReadDB")
            OptionNames.Add("Log Recipe Transactions", "LogRecipes")
            OptionNames.Add("Log Reports Transactions", "LogTransactionsReports")
            OptionNames.Add("Log Alarm Notification Transactions", "LogTransactionsAlarmNotification")
            OptionNames.Add("Log Alarming Transactions", "LogTransactionsAlarming")
            OptionNames.Add("Log Trending Transactions", "LogTransactionsTrending")
            OptionNames.Add("Log Tag Configuration Transactions", "LogTransactionsTagConfig")
            OptionNames.Add("Log Options Configuration Transactions", "LogTransactionsOptionsConfig")
            OptionNames.Add("Log System Startup Transactions", "LogTransactionsSystemStartup")
            OptionNames.Add("Log System Runtime Transactions", "LogTransactionsSystemRuntime")
            OptionNames.Add("Log Networking Communications", "LogTransactionsNetworking")
            OptionNames.Add("Log UDP Communications", "LogTransactionsUDP")
            OptionNames.Add("Transaction Logs Path", "LogTransactionsPath")
            OptionNames.Add("Delete Transaction Log Files", "DeleteLogTransactions")
            OptionNames.Add("Delete Transaction Log Files Days", "DeleteLogTransactionsDays")
            OptionNames.Add("Log UDI Transactions", "LogUDITransactions")
            OptionNames.Add("UDI Transactions Path", "LogUDITransactionsPath")
            OptionNames.Add("Delete UDI Transaction Files", "DeleteLogUDITransactions")
            OptionNames.Add("Delete UDI Transaction Files Days", "DeleteLogUDITransactionsDays")
            OptionNames.Add("Include Communication Errors in Alarms", "IncludeOPCErrorsInAlarms")
            OptionNames.Add("Include Communication Errors in Log", "IncludeOPCErrorsInErrorLog")
            OptionNames.Add("Include Tag Communication Errors in Alarms", "IncludeTagErrorsInAlarms")
            OptionNames.Add("Include Tag Communication Errors in Log", "IncludeTagErrorsInErrorLog")
            OptionNames.Add("Auto Runtime", "AutoRuntime")
            OptionNames.Add("Start Runtime Delay Seconds", "StartRuntimeDelay")
            OptionNames.Add("Delay Processing Alarms On Startup Seconds", "DelayToProcessAlarmsOnStartup")
            ' The affinity-mask and service-rate labels are registered only when
            ' FENREVELSystem.WinOS is True. Otherwise those header columns match nothing, so their
            ' values are still parsed and counted toward the column total but never converted or
            ' sent.
            If FENREVELSystem.WinOS = True Then
                OptionNames.Add("Enable FENREVEL Engine Process Affinity Mask", "ProcessAffinity1")
                OptionNames.Add("FENREVEL Engine Process Affinity Mask", "ProcessAffinityMask1")
                OptionNames.Add("Enable FENREVEL Classic OPC Process Affinity Mask", "ProcessAffinity2")
                OptionNames.Add("FENREVEL Classic OPC Process Affinity Mask", "ProcessAffinityMask2")
                OptionNames.Add("Enable FENREVEL Reports Process Affinity Mask", "ProcessAffinity3")
                OptionNames.Add("FENREVEL Reports Process Affinity Mask", "ProcessAffinityMask3")
                OptionNames.Add("FENREVEL Classic OPC Service Communication Rate Milliseconds", "FENREVELDataServiceCommRate")
                OptionNames.Add("FENREVEL Reports Service Communication Rate Milliseconds", "FENREVELDatabaseServiceCommRate")
            End If
            OptionNames.Add("TCP Port Number", "TCPPortNumber")
            OptionNames.Add("Backup Port Number", "BackupPortNumber")
            OptionNames.Add("WCF Port Number", "WCFPortNumber")
            OptionNames.Add("OPC UA Server Port Number", "OPCUAServerPortNumber")
            OptionNames.Add("FENREVEL MQTT Broker Enable", "OASMQTTBrokerEnable")
            OptionNames.Add("FENREVEL MQTT Broker Enable Tags", "OASMQTTBrokerEnableTags")
            OptionNames.Add("FENREVEL MQTT Broker Port Number", "OASMQTTBrokerPortNumber")
            OptionNames.Add("FENREVEL MQTT Broker SSL Port Number", "OASMQTTBrokerSSLPortNumber")
            OptionNames.Add("FENREVEL MQTT Broker Enable SSL", "OASMQTTBrokerEnableSSL")
            OptionNames.Add("FENREVEL MQTT Broker Retain", "OASMQTTBrokerRetain")
            OptionNames.Add("FENREVEL MQTT Broker Disable Retain", "OASMQTTBrokerDisableRetain")
            OptionNames.Add("FENREVEL MQTT Broker Max Pending Messages", "OASMQTTBrokerMaxPendingMessages")
            OptionNames.Add("FENREVEL MQTT Broker Auto Size Pending Messages", "OASMQTTBrokerAutoSizePendingMessages")
            OptionNames.Add("FENREVEL MQTT Broker Group Max Tags Per Message", "OASMQTTBrokerGroupMaxTagsPerMessage")
            OptionNames.Add("Enable Classic TCP", "EnableClassicTCP")
            OptionNames.Add("Enable Classic WCF", "EnableWCF")
            OptionNames.Add("Enable Classic .NET Remoting", "EnableRemoting")
            OptionNames.Add("Client Packet Rate Milliseconds", "ClientPacketRate")
            OptionNames.Add("Websocket Update Rate", "WebsocketUpdateRate")
            OptionNames.Add("Web HMI HTTP Max Request Size", "WebHMI_WCF_HTTP_MaxRequestSize")
            OptionNames.Add("Web HMI Session Timeout Minutes", "WebHMISessionTimeout")
            OptionNames.Add("REST API Session Timeout Minutes", "RESTAPISessionTimeout")
            OptionNames.Add("Web REST Remote Tag Timeout", "WebRESTRemoteTagTimeout")
            OptionNames.Add("Browse Network Nodes", "BrowseNetworkNodes")
            ' Restrict Live Data Cloud Servers maps to the Boolean DisableRemoteSCADAHosting. The
            ' next label maps to a list that is read from one cell with "::" between the names.
            OptionNames.Add("Restrict Live Data Cloud Servers", "DisableRemoteSCADAHosting")
            OptionNames.Add("Allowed Live Data Cloud Servers", "AllowedRemoteSCADAHostingNames")
            OptionNames.Add("Client TCP Port Number", "ClientTCPPortNumber")
            OptionNames.Add("Client Backup Port Number", "ClientBackupPortNumber")
            OptionNames.Add("Client WCF Port Number", "ClientWCFPortNumber")
            OptionNames.Add("Enable Client Classic .NET Remoting", "ClientEnableRemoting")
            OptionNames.Add("Client Watchdog Rate Seconds", "ClientWatchDogRate")
            OptionNames.Add("Hold Last Good Value On Network Tags", "HoldLastGoodValueOnNetworkTags")
            OptionNames.Add("Service User Name", "ServiceUserName")
            ' The service password cell is passed on exactly as text by the string case below,
            ' with no conversion in this method.
            OptionNames.Add("Service Password", "EncryptedServicePassword")
            OptionNames.Add("Browse OPC UA Variables", "OPCUABrowseVariables")
            OptionNames.Add("OPC UA Browse Value Only", "OPCUABrowseValueOnly")
            OptionNames.Add("Direct OPC UA Browse (fast)", "OPCUABrowseDirect")
            OptionNames.Add("OPC UA Max Publishing Interval", "OPCUAMaxPublishingInterval")
            OptionNames.Add("Statistic Calculations Frequency", "StatisticCalculationsFrequency")
            OptionNames.Add("CSV Delimiter", "CSVDelimiter")
            OptionNames.Add("Array Delimiter", "ArrayDelimiter")
            OptionNames.Add("Enable Classic OPC RSLinx Fix", "ClassicRSLinxFix")
            OptionNames.Add("OPC Watchdog Rate Seconds", "OPCServerWatchDogRate")
            OptionNames.Add("Timestamp From OPC Servers", "TimeStampFromOPC")
            OptionNames.Add("Timestamp From AB and Siemens", "TimeStampFromABandSiemens")
            OptionNames.Add("Read Classic OPC Item After Write", "ReadValuesAfterWrite")
            OptionNames.Add("Read Classic OPC Item After Write Time Delay Seconds", "ReadValuesAfterWriteTimeDelay")
            OptionNames.Add("Wait for Device Read and Write Callbacks Classic OPC", "WaitForDeviceReadAndWriteCallbacks")
            OptionNames.Add("Ignore Classic OPC Quality Flags", "IgnoreOPCQualityFlags")
            ' OPC Server Fail Over is the only option whose cell holds a nested list. Its own case
            ' below decodes it into two name arrays.
            OptionNames.Add("OPC Server Fail Over", "OPCServerFailOver")
            OptionNames.Add("Timestamps UTC", "TimeStampIsUTC")
            OptionNames.Add("UTC Date Time String as ISO8601", "UTCDateTimeStringAsISO8601")
            OptionNames.Add("Custom Timestamp String", "CustomTimestampString")
            OptionNames.Add("Timestamp String Format", "TimestampStringFormat")
            OptionNames.Add("Custom Date Time String", "CustomDateTimeString")
            OptionNames.Add("Date Time String Format", "DateTimeStringFormat")
            OptionNames.Add("Store Data Log and Alarm Log Buffer To Disk", "StoreDataLogBufferToDisk")
            OptionNames.Add("Store Data Log and Alarm Log Buffer Path", "StoreDataLogBufferPath")
            OptionNames.Add("Limit Data Log Buffer", "LimitDiskBuffering")
            OptionNames.Add("Limit Data Log Buffer Hours", "LimitDiskBufferingTime")
            OptionNames.Add("Buffer Data for Remote IoT Publish", "BufferDriverIoTPublish")
            OptionNames.Add("Buffer Logging Data On Remote Service Shutdown", "BufferLoggingDataOnRemoteServiceShutdown")
            OptionNames.Add("Maximum Data Log Buffer Records in RAM", "MaximumDataLoggingRecords")
            OptionNames.Add("Maximum Alarm Log Buffer Records in RAM", "MaximumAlarmLoggingRecords")
            OptionNames.Add("Clear Hi and Lo Alarms On HiHi and LoLo Active", "ClearHiAndLoAlarms")
            OptionNames.Add("Keep Alarms When Disabled", "KeepAlarmsWhenDisabled")
            OptionNames.Add("Update Alarm Status Without Alarm Time Delay", "UpdateAlarmStatusWithoutAlarmTimeDelay")
            OptionNames.Add("Set Alarm Date With Time Delay", "SetAlarmDateAndTimeWithTimeDelay")
            OptionNames.Add("Retain All Realtime Alarms", "RetainAllRealtimeAlarms")
            OptionNames.Add("Remove Old Alarms Hours", "RemoveOldAlarmsHours")
            OptionNames.Add("Delay Processing Alarm Logging and Alarm Notification on Statup Seconds", "DelayForAlarmLoggingAndNotification")
            OptionNames.Add("Remove Carriage Return and Line Feed from Alarm Text", "RemoveCRLFFromAlarms")
            OptionNames.Add("Enable All Writes as Operator Events", "EnableAllWritesAsOperatorEvents")
            OptionNames.Add("Remove Alarms with Comment Containing", "RemoveAlarmsWithCommentContaining")
            OptionNames.Add("Remote Services To Acknowledge", "RemoteServicesToAck")
            OptionNames.Add("OEM Code", "OEMCode")
            OptionNames.Add("Retain Values", "EnableRetainValuesFile")
            OptionNames.Add("Retain Shelved Alarms", "EnableRetainShelvesFile")
            OptionNames.Add("Retain Values File", "RetainValuesFilePath")
            OptionNames.Add("Retain Values Frequency", "RetainValuesFrequency")
            OptionNames.Add("Retain Time On And Counts", "EnableTimeOnAndCountFile")
            OptionNames.Add("Retain Time On And Counts File", "TimeOnAndCountFilePath")
            OptionNames.Add("Retain Time On And Counts Frequency", "RetainTimeOnAndCountFrequency")
            OptionNames.Add("Retain Totals", "EnableRetainTotals")
            OptionNames.Add("Retain Totals File", "TotalsFilePath")
            OptionNames.Add("Retain Totals Frequency", "RetainTotalsFrequency")
            OptionNames.Add("Retain Realtime Trending", "EnableRetainTrendsFile")
            OptionNames.Add("Retain Realtime Trending File", "RetainTrendsFilePath")
            OptionNames.Add("Retain Realtime Trending Frequency", "RetainTrendsFrequency")
            OptionNames.Add("Retain Realtime Alarms", "EnableRetainAlarmsFile")
            OptionNames.Add("Retain Realtime Alarms File", "RetainAlarmsFilePath")
            OptionNames.Add("Retain Realtime Alarms Frequency", "RetainAlarmsFrequency")
            OptionNames.Add("Save Tag Configuration On Tag Write", "SaveTagConfigurationOnWriteToValues")
            OptionNames.Add("Enable History Date Format", "EnableHistoryDateFormat")
            OptionNames.Add("History Date Format", "HistoryDateFormat")
            OptionNames.Add("File Data Source Alarm Group", "FileDataSourceAlarmGroup")
            OptionNames.Add("Override Data Log Server Names", "OverrideDataLogServerNames")
            OptionNames.Add("Data Log Server Name", "DataLogServerName")
            OptionNames.Add("Maximum Data Log Database Connections", "MaxDBConnections")
            OptionNames.Add("Longest Allowed Realtime Trend Time Frame", "LongestAllowedTrendTimeFrame")
            OptionNames.Add("Enable Stepped Trend", "TrendStepped")
            OptionNames.Add("Number of Trend Steps", "TrendNumberOfSteps")
            OptionNames.Add("Allow Write When Tag Quality is Bad", "WriteWhenBad")
            OptionNames.Add("Include Quality with Classic OPC Writes", "IncludeQualityWithWrites")
            OptionNames.Add("Write Frequency When Bad Quality", "WriteFrequencyWhenBad")
            OptionNames.Add("Maximum Driver Interface Threads", "MaxDriverInterfaceThreads")
            OptionNames.Add("Reset AB and Siemens On Channel Error", "ResetASCOMMOnChannelError")
            OptionNames.Add("Reset AB and Siemens On Device Error", "ResetASCOMMOnDeviceError")
            OptionNames.Add("Retry AB and Siemens Connection Time Seconds", "RetryASCOMMTime")
            OptionNames.Add("Maximum Web Alarm Records On History", "MaxWebAlarmRecords")
            OptionNames.Add("Siemens Optimized Polling", "SiemensOptimizedPolling")
            OptionNames.Add("REST Web Port Number", "RESTWebPortNumber")
            OptionNames.Add("REST Web Config Secure Port", "RESTWebConfigSecurePort")
            OptionNames.Add("Secure Binary Ports (TLS)", "SecureBinaryEnabled")
            OptionNames.Add("Secure Binary Port (TLS)", "SecureBinaryPort")
            OptionNames.Add("Secure Binary Backup Port (TLS)", "SecureBinaryBackupPort")
            OptionNames.Add("Require Mutual TLS (FENREVEL-to-FENREVEL)", "SecureBinaryRequireMTLS")
            OptionNames.Add("Require Secure Binary (Disable Plaintext)", "RequireSecureBinary")
            OptionNames.Add("Secure MCP (TLS)", "SecureMcpEnabled")
            OptionNames.Add("Secure MCP Port (TLS)", "SecureMcpPort")
            OptionNames.Add("Require Secure MCP (Disable Plaintext)", "RequireSecureMCP")
            OptionNames.Add("Require Secure REST (Disable Plaintext)", "RequireSecureREST")
            OptionNames.Add("Enable SSL for REST Web", "RESTWebUseSSL")
            OptionNames.Add("REST Web Windows Certificate", "RESTWebCertWin")
            OptionNames.Add("PCL Port Number", "PCLPortNumber")
            OptionNames.Add("REST Web Certificate File", "RESTWebCertFile")
            OptionNames.Add("MQTT Windows Certificate", "MQTTCertWin")
            OptionNames.Add("MQTT Private Key File", "MQTTCertFile")
            OptionNames.Add("FENREVEL MQTT Broker ID", "OASMQTTBrokerID")
            OptionNames.Add("MQTT Client Username", "MQTTClientUsername")
            OptionNames.Add("MQTT Client Password", "MQTTClientPassword")
            OptionNames.Add("MQTT Private Key Password", "MQTTPrivateKeyPassword")
            OptionNames.Add("Log Modbus Communications", "LogTransactionsModbus")
            OptionNames.Add("Log Modbus Comm Driver Interface", "LogTransactionsModbus_DriverInterface")

            ' NEW Audit Log options
            For Each propertyName As String In AuditOptions.PropertyNames
                ' Audit options use the same text as both label and internal name. The header must
                ' therefore carry the literal prefixed name; for example, a property named Level
                ' would be matched only by a column headed AuditOptions_Level.
                Dim friendlyName = "AuditOptions_" & propertyName
                ' The ContainsKey guard skips a name that is already registered, so a repeated
                ' property name cannot make Add throw and abort the whole import.
                If Not OptionNames.ContainsKey(friendlyName) Then
                    OptionNames.Add(friendlyName, friendlyName)
                End If
            Next

            ' NEW: NorbeTec Gateway options
            For Each propertyName As String In NorbeTecGatewayOptions.PropertyNames
                ' This follows the same scheme as the audit options, with the "NorbeTecGateway_"
                ' prefix as both title and key.
                Dim friendlyName = "NorbeTecGateway_" & propertyName
                ' Same guard as the audit loop: a name already in the dictionary is left as it is
                ' rather than added again.
                If Not OptionNames.ContainsKey(friendlyName) Then
                    OptionNames.Add(friendlyName, friendlyName)
                End If
            Next

            'Store the index number of the header if the header is in the cSV
            Dim HeaderIndex As New Generic.Dictionary(Of String, Object)
            Dim ArraySize As New List(Of Object)
            Dim ColumnCount As Integer = 0
            Dim HeaderInfo As New Generic.Dictionary(Of String, Object)
            'Build Header information for reference
            Dim HeaderString As String = CSVStrings(0)
            ' Comma is the fallback delimiter. It is used when the header lacks the Load Default
            ' Tag Configuration label or when that label is the last text in the row.
            Dim delimiter As String = ","
            ' The delimiter is taken from the character that follows this known label, which is 30
            ' characters long. For a header beginning "Load Default Tag Configuration;Default Tag
            ' Configuration File", the index is 0 and the character at position 30 is ";". Only
            ' the first occurrence of the label is used.
            Dim index As Integer = HeaderString.IndexOf("Load Default Tag Configuration")
            ' The length test ensures a character exists after the label. With the label at index
            ' 0, a header of exactly 30 characters keeps the comma.
            If index >= 0 AndAlso HeaderString.Length > index + 30 Then
                delimiter = HeaderString.Substring(index + 30, 1)
            End If

            ' The header is split on the detected delimiter without quote handling, so a header
            ' label cannot contain the delimiter. The values row, by contrast, is split by the
            ' quote-aware scanner below.
            Dim HeaderFields() As String = HeaderString.ToString.Split(delimiter)
            ' ColumnCount counts every header field, whether it matched a label, is unknown or is
            ' blank. The values row must later yield exactly this many fields.
            ColumnCount = HeaderFields.GetLength(0)
            ' Starting at -1 makes the first field index 0 after the increment at the top of the
            ' loop.
            Dim ColumnIndex As Integer = -1
            ' The index advances for every field, including blank and unknown ones, so each stored
            ' index points at the same position in the parsed values row.
            For Each Item In HeaderFields
                ColumnIndex += 1
                ' Labels are trimmed, so "A, B" still matches B. Matching is case-sensitive
                ' because the dictionary uses the default string comparer.
                Item = Item.Trim()
                If Item <> "" Then
                    ' Only known labels are recorded, and the first occurrence wins. If a label
                    ' appears twice, the later column's value is ignored, although that column
                    ' still counts toward ColumnCount.
                    If OptionNames.ContainsKey(Item) AndAlso Not HeaderIndex.ContainsKey(Item) Then
                        HeaderIndex.Add(Item, ColumnIndex)
                    End If
                End If
            Next
            ' ValueArray receives one trimmed string per field, in column order. Its count is
            ' compared against ColumnCount before any conversion.
            Dim ValueArray As New List(Of Object)

            ' The builder is cleared before appending. Appending a Nothing row adds nothing, which
            ' leaves a length of 0 and skips parsing entirely.
            CSVStringSB.Length = 0
            CSVStringSB.Append(CSVStrings(1))
            ' The length is captured once. It serves as the fixed upper bound of the For loop and
            ' as the reference for every end-of-row test in the scan.
            Dim CSVStringLength As Integer = CSVStringSB.Length
            ' This String accumulates the characters of the field currently being read. It is
            ' emptied after each push into ValueArray.
            Dim StringBuilder As String = ""
            'Parse the CSV
            If CSVStringLength > 0 Then
                Dim OutOfString As Boolean = False
                ' Any exception raised while scanning is reported with its message and returns at
                ' once, so a row that breaks the scanner never reaches the type conversions.
                Try
                    ' The quoted-field branch assigns j inside the loop body. VB keeps that value,
                    ' so the next pass starts one past wherever j was left, while the upper bound
                    ' stays at the original length.
                    For j = 0 To CSVStringLength - 1
                        ''Normal parse
                        If CSVStringSB(j) = delimiter Or (j = 0 And CSVStringSB(j) = Chr(34)) Then
                            ' At position 0 a delimiter closes an empty first field, and an
                            ' opening quote pushes nothing.
                            If (j > 0 Or CSVStringSB(j) = delimiter) And Not OutOfString Then
                                ' Each delimiter closes the field collected since the previous
                                ' one. For "a,b", the comma at index 1 pushes "a", and the
                                ' trailing "b" is pushed after the loop.
                                ValueArray.Add(StringBuilder.Trim)
                            End If
                            OutOfString = False
                            StringBuilder = ""
                            ' The quoted-field scan is entered only when at least two characters
                            ' follow j, leaving room for an opening quote plus content. A
                            ' delimiter in the last two positions goes to the trailing-delimiter
                            ' check or to the normal path.
                            If j + 2 < CSVStringLength Then
                                ' A quoted field starts either right after a delimiter or at the
                                ' very first character of the row.
                                If (CSVStringSB(j) = delimiter And CSVStringSB(j + 1) = Chr(34)) Or (j = 0 And CSVStringSB(j) = Chr(34)) Then
                                    ' j is moved onto the first character inside the quotes. From
                                    ' a leading quote at index 0 that is one step; from a
                                    ' delimiter followed by a quote it is two steps.
                                    If CSVStringSB(j) = Chr(34) Then
                                        j += 1
                                    Else
                                        j += 2
                                    End If
                                    'Find the last quote
                                    Dim k As Integer = 1
                                    ' k counts the quotes seen and starts at 1 for the opening
                                    ' quote, so an even k marks a quote that can close the field.
                                    ' SecondCharQuote records that the previous character began a
                                    ' doubled quote.
                                    Dim SecondCharQuote As Boolean = False
                                    Dim i As Integer
                                    ' The scan copies characters into the field until it meets a
                                    ' closing quote. j is only moved when the scan exits or runs
                                    ' off the end.
                                    For i = j To CSVStringLength - 1
                                        ' Every quote increments k, whether it starts a doubled
                                        ' pair, ends one, or closes the field.
                                        If CSVStringSB(i) = Chr(34) Then
                                            k += 1
                                            ' A quote in the last position ends both the field and
                                            ' the row. The field is pushed here because no
                                            ' delimiter follows to push it.
                                            If i = CSVStringLength - 1 Then
                                                ValueArray.Add(StringBuilder.Trim)
                                                StringBuilder = ""
                                                ' Leaving j on the last index ends the outer loop
                                                ' after this pass. The after-loop push then finds an
                                                ' empty field and adds nothing more.
                                                j = i
                                                Exit For
                                            End If
                                            ' A quote followed by the delimiter closes the field
                                            ' only when k is even, and that quote is not copied. j
                                            ' stays on the quote, so the next pass lands on the
                                            ' delimiter, which pushes the field. For the field
                                            ' "x""y", k reaches 2 and then 3 on the doubled pair
                                            ' and 4 on the closing quote, giving x"y.
                                            If CSVStringSB(i + 1) = delimiter And k Mod 2 = 0 Then
                                                j = i
                                                Exit For
                                            End If
                                        End If
                                        ' The second quote of a doubled pair is skipped here, and
                                        ' the flag is reset so that only one character is dropped.
                                        If SecondCharQuote Then
                                            SecondCharQuote = False
                                        Else
                                            ' The first quote of a doubled pair is copied, so ""
                                            ' inside a quoted field becomes a single quote in the
                                            ' value.
                                            StringBuilder &= CSVStringSB(i)
                                            Try
                                                ' And evaluates both sides. At the last index,
                                                ' reading i + 1 therefore throws whenever that
                                                ' character is not a quote. The Catch sets the flag,
                                                ' and because the loop ends right after, the flag
                                                ' has no visible effect.
                                                If CSVStringSB(i) = Chr(34) And CSVStringSB(i + 1) = Chr(34) Then
                                                    SecondCharQuote = True
                                                End If
                                            Catch ex As Exception
                                                SecondCharQuote = True
                                            End Try
                                        End If
                                    Next
                                    ' If no closing quote was found, the For leaves i at the row
                                    ' length. j is then moved to the last index so the outer loop
                                    ' ends, and the unterminated text is pushed after the loop; a
                                    ' row ending in ,"abc yields abc as its last value.
                                    If i >= CSVStringLength - 1 Then
                                        j = CSVStringLength - 1
                                    End If
                                End If
                            ElseIf j = CSVStringLength - 1 Then
                                ' A delimiter in the last position means the row ends with an
                                ' empty field, which is added only when exactly one value is still
                                ' missing. Against a three-column header, "a,b," yields a, b and
                                ' an empty third value. Against four columns it stays at two
                                ' values and fails the count check.
                                If StringBuilder.Length = 0 Then
                                    If ValueArray.Count = ColumnCount - 1 Then
                                        If CSVStringSB(j) = delimiter Then
                                            ValueArray.Add(StringBuilder.Trim)
                                            StringBuilder = ""
                                        End If
                                    End If
                                End If
                            End If
                        ElseIf j > 0 And j < CSVStringLength - 1 Then
                            ' Inside the row, a quote touching a delimiter on either side is
                            ' treated as a boundary mark and dropped, while any other quote is
                            ' kept. In a,b"c,d the value b"c keeps its quote.
                            If Not ((CSVStringSB(j - 1) = delimiter Or CSVStringSB(j + 1) = delimiter) And CSVStringSB(j) = Chr(34)) Then
                                StringBuilder &= CSVStringSB(j)
                            End If
                        Else
                            ' This branch covers index 0 when it is neither a delimiter nor a
                            ' quote, and the last index when it is not a delimiter. A quote in the
                            ' last position is dropped as a closing mark.
                            If CSVStringSB(j) <> Chr(34) Then
                                StringBuilder &= CSVStringSB(j)
                            End If
                        End If
                    Next
                    ' The final field has no trailing delimiter to push it, so it is added here.
                    ' An empty final field comes only from the trailing-delimiter rule above.
                    If StringBuilder.Length > 0 Then
                        ValueArray.Add(StringBuilder.Trim)
                        StringBuilder = ""
                    End If
                Catch ex As Exception
                    ' The scan error is logged only when m_LogErrors is set. The import stops
                    ' before any option is converted or sent.
                    If m_LogErrors Then LogError("**** Error CSV Import of Options Exception: " & ex.Message)
                    ErrorResult(0) = "Error"
                    ErrorResult(1) = ex.Message
                    Return ErrorResult
                End Try
            End If
            'Relationships of index to it's string
            Dim OptionList As New List(Of String)
            ' OptionList and PropValList are filled in the same iteration, so entry n of one
            ' always pairs with entry n of the other. Every path below either adds exactly one
            ' value or leaves the method.
            Dim PropValList As New List(Of Object)


            'Check to see if there is enough data and the header row had enough header value pairs to set an Option
            If ValueArray.Count > 0 Then
                ' The row must yield one value per header column, unmatched columns included. Two
                ' values under a three-column header are rejected here before any conversion. When
                ' the row parsed to no values, this whole block is skipped.
                If ValueArray.Count <> ColumnCount Then
                    ErrorResult(0) = "Error"
                    ErrorResult(1) = "The number of Header Columns did not match the number of Options Values"
                    Return ErrorResult
                End If

                'For every Header Option Name
                For Each keypair As Generic.KeyValuePair(Of String, Object) In HeaderIndex
                    ' The stored column index picks this option's value from the parsed row. It
                    ' was boxed in an Object dictionary and is converted back to Integer here.
                    Dim ValueIndex As Integer = keypair.Value
                    ' The header label is translated to the internal option name. That name
                    ' decides the conversion below and is the name passed to SecureSetOptions.
                    Dim OptionName As String = OptionNames(keypair.Key)
                    ' The name is added before its value is converted. If a conversion throws, the
                    ' method leaves through the outer Catch and both partial lists are discarded
                    ' with nothing sent.
                    OptionList.Add(OptionName)
                    ' The value is already trimmed by the scanner. An empty cell arrives as an
                    ' empty string, which makes the Int32, Int64 and Double cases below throw.
                    Dim OptionValue As String = ValueArray(ValueIndex)

                    'Edge-case: AuditOptions_* properties are bool/int/string — convert inline
                    If OptionName.StartsWith("AuditOptions_") Then
                        ' Stripping the prefix gives the property name used to look up the current
                        ' audit setting. The runtime type of that setting chooses the conversion.
                        Dim auditPropName As String = OptionName.Substring("AuditOptions_".Length)
                        Dim existingVal As Object = Nothing
                        ' TryGetValue leaves existingVal as Nothing when the snapshot has no such
                        ' key, which sends the value to the plain string branch.
                        AuditOptions.Snapshot().TryGetValue(auditPropName, existingVal)
                        If TypeOf existingVal Is Boolean Then
                            ' Boolean audit values accept "1" or "true" in any letter case. Any
                            ' other text, such as "yes" or "0", becomes False.
                            PropValList.Add(OptionValue = "1" OrElse OptionValue.ToLower() = "true")
                        ElseIf TypeOf existingVal Is Integer Then
                            Dim parsed As Integer
                            ' Text that does not parse as Integer does not fail the import.
                            ' Instead, the raw string is passed on as that option's value.
                            If Integer.TryParse(OptionValue, parsed) Then PropValList.Add(parsed) Else PropValList.Add(OptionValue)
                        Else
                            ' Audit values of any other type, or with no current value, are passed
                            ' on as text.
                            PropValList.Add(OptionValue)
                        End If
                        ' Continue For keeps prefixed audit names away from the Select Case, where
                        ' no case lists them and Case Else would reject the whole import.
                        Continue For
                    End If

                    'Edge-case: NorbeTecGateway_* properties are all strings — pass directly
                    If OptionName.StartsWith("NorbeTecGateway_") Then
                        ' NorbeTec Gateway values are passed as the raw trimmed text.
                        PropValList.Add(OptionValue)
                        ' Without this Continue For, the prefixed name would reach Case Else below
                        ' and abort the import.
                        Continue For
                    End If

                    ' Any option for which oBIXServerOptionName returns non-empty text is passed
                    ' on unconverted and never reaches the Select Case.
                    If oBIXServerOptionName(OptionName) <> "" Then
                        PropValList.Add(OptionValue)
                        Continue For
                    End If
                    ' Each case converts one family of options. A name that no case lists falls to
                    ' Case Else and aborts the import, so any label added to OptionNames must also
                    ' be listed in one of these cases.
                    Select Case OptionName
                        Case "LoadDefaultTagConfiguration",
                            "LoadDefaultDBConfiguration",
                            "LoadDefaultRecipeConfiguration",
                            "LoadDefaultDataRouteConfiguration",
                            "LoadDefaultAlarmDBConfiguration",
                            "LoadDefaultAlarmNotificationConfiguration",
                            "LoadDefaultReportConfiguration",
                            "LoadDefaultUDPBroadcastConfiguration",
                            "LoadDefaultUDPReceiveConfiguration",
                            "LoadDefaultRemoteSCADAServersConfiguration",
                            "LoadDefaultAEOPCServersConfiguration",
                            "LogErrors",
                            "DeleteLogErrors",
                            "LogOPCErrors",
                            "DeleteLogOPCErrors",
                            "LogTransactionsDriverInterface",
                            "LogTransactionsOPC",
                            "LogTransactionsOPCUA",
                            "LogTransactionsOPCUABrowse",
                            "LogTransactionsOPCUAE",
                            "LogTransactionsABandSiemens",
                            "LogTransactionsDatabase",
                            "LogTransactionsCANBus",
                            "LogTransactionsCalcs",
                            "LogTransactionsDataRoute",
                            "LogTransactionsMQTT",
                            "LogTransactionsKafka",
                            "LogTransactionsSnowflake",
                            "LogTransactionsNorbeTecGateway",
                            "LogTransactionsoBIX",
                            "LogTransactionsAWS",
                            "LogTransactionsAzureIoT",
                            "LogTransactionsMTConnect",
                            "LogTransactionsBACnet",
                            "LogTransactionsGPIO",
                            "LogTransactionsRESTAPI",
                            "LogTransactionsConfig",
                            "LogTransactionsDataLog",
                            "LogTransactionsAlarmLog",
                            "LogTransactionsReports",
                            "LogTransactionsAlarmNotification",
                            "LogTransactionsAlarming",
                            "LogTransactionsTrending",
                            "LogTransactionsTagConfig",
                            "LogTransactionsOptionsConfig",
                            "LogTransactionsSystemStartup",
                            "LogTransactionsSystemRuntime",
                            "LogTransactionsNetworking",
                            "LogTransactionsUDP",
                            "LogTransactionsReadDB",
                            "DeleteLogTransactions",
                            "LogUDITransactions",
                            "DeleteLogUDITransactions",
                            "LogRecipes",
                            "DeleteLogRecipes",
                            "IncludeOPCErrorsInAlarms",
                            "IncludeOPCErrorsInErrorLog",
                            "IncludeTagErrorsInAlarms",
                            "IncludeTagErrorsInErrorLog",
                            "AutoRuntime",
                            "ProcessAffinity1",
                            "ProcessAffinity2",
                            "ProcessAffinity3",
                            "EnableClassicTCP",
                            "EnableWCF",
                            "EnableRemoting",
                            "DisableRemoteSCADAHosting",
                            "ClientEnableRemoting",
                            "HoldLastGoodValueOnNetworkTags",
                            "ClassicRSLinxFix",
                            "TimeStampFromOPC",
                            "TimeStampFromABandSiemens",
                            "ReadValuesAfterWrite",
                            "WaitForDeviceReadAndWriteCallbacks",
                            "IgnoreOPCQualityFlags",
                            "TimeStampIsUTC",
                            "UTCDateTimeStringAsISO8601",
                            "StoreDataLogBufferToDisk",
                            "LimitDiskBuffering",
                            "BufferDriverIoTPublish",
                            "BufferLoggingDataOnRemoteServiceShutdown",
                            "ClearHiAndLoAlarms",
                            "KeepAlarmsWhenDisabled",
                            "UpdateAlarmStatusWithoutAlarmTimeDelay",
                            "SetAlarmDateAndTimeWithTimeDelay",
                            "RetainAllRealtimeAlarms",
                            "RemoveCRLFFromAlarms",
                            "EnableAllWritesAsOperatorEvents",
                            "EnableRetainValuesFile",
                            "EnableTimeOnAndCountFile",
                            "EnableRetainTrendsFile",
                            "EnableRetainTotals",
                            "EnableRetainAlarmsFile",
                            "SaveTagConfigurationOnWriteToValues",
                            "EnableHistoryDateFormat",
                            "OverrideDataLogServerNames",
                            "WriteWhenBad",
                            "IncludeQualityWithWrites",
                            "ResetASCOMMOnChannelError",
                            "ResetASCOMMOnDeviceError",
                            "SiemensOptimizedPolling",
                            "RESTWebUseSSL",
                            "OPCUABrowseVariables",
                            "OPCUABrowseValueOnly",
                            "AllowOASOPCUAServer",
                            "LogTransactionsModbus",
                            "CustomTimestampString",
                            "CustomDateTimeString",
                            "TrendStepped",
                            "OASMQTTBrokerEnableSSL",
                            "OASMQTTBrokerRetain",
                            "OASMQTTBrokerDisableRetain",
                            "OASMQTTBrokerAutoSizePendingMessages",
                            "OASMQTTBrokerEnable",
                            "OASMQTTBrokerEnableTags",
                            "SecureBinaryEnabled",
                            "SecureBinaryRequireMTLS",
                            "RequireSecureBinary",
                            "SecureMcpEnabled",
                            "RequireSecureMCP",
                            "RequireSecureREST",
                            "OPCUABrowseDirect",
                            "EnableRetainShelvesFile"
                            ' Booleans accept "1" or "true" in any letter case. Every other text,
                            ' including "0", "false", "yes" and an empty cell, yields False rather
                            ' than an error.
                            If OptionValue = "1" Or OptionValue.ToLower() = "true" Then PropValList.Add(True) Else PropValList.Add(False)
                        Case "TagConfigurationFilePath",
                            "DBConfigurationFilePath",
                            "RecipeConfigurationFilePath",
                            "DataRouteConfigurationFilePath",
                            "AlarmDBConfigurationFilePath",
                            "AlarmNotificationConfigurationFilePath",
                            "ReportConfigurationFilePath",
                            "UDPBroadcastConfigurationFilePath",
                            "UDPReceiveConfigurationFilePath",
                            "RemoteSCADAHostServersConfigurationFilePath",
                            "AEOPCServersConfigurationFilePath",
                            "LogErrorsPath",
                            "LogOPCErrorsPath",
                            "LogTransactionsPath",
                            "LogUDITransactionsPath",
                            "LogRecipesPath",
                            "ServiceUserName",
                            "EncryptedServicePassword",
                            "StoreDataLogBufferPath",
                            "RemoveAlarmsWithCommentContaining",
                            "OEMCode",
                            "RetainValuesFilePath",
                            "TimeOnAndCountFilePath",
                            "TotalsFilePath",
                            "RetainTrendsFilePath",
                            "RetainAlarmsFilePath",
                            "HistoryDateFormat",
                            "FileDataSourceAlarmGroup",
                            "DataLogServerName",
                            "RESTWebCertWin",
                            "RESTWebCertFile",
                            "MQTTCertWin",
                            "MQTTCertFile",
                            "OASMQTTBrokerID",
                            "MQTTClientUsername",
                            "MQTTClientPassword",
                            "MQTTPrivateKeyPassword",
                            "OPCUASecurityAccess",
                            "CSVDelimiter",
                            "ArrayDelimiter",
                            "LogTransactionsModbus_DriverInterface",
                            "LogTransactionsDataLog_Group",
                            "TimestampStringFormat",
                            "DateTimeStringFormat"
                            ' Paths, names, formats and passwords are passed on exactly as parsed,
                            ' already trimmed and with doubled quotes collapsed.
                            PropValList.Add(OptionValue)
                        Case "DeleteLogErrorsDays",
                            "DeleteLogOPCErrorsDays",
                            "DeleteLogTransactionsDays",
                            "DeleteLogUDITransactionsDays",
                            "DeleteLogRecipesDays",
                            "StartRuntimeDelay",
                            "DelayToProcessAlarmsOnStartup",
                            "FENREVELDataServiceCommRate",
                            "FENREVELDatabaseServiceCommRate",
                            "TCPPortNumber",
                            "BackupPortNumber",
                            "WCFPortNumber",
                            "ClientPacketRate",
                            "WebsocketUpdateRate",
                            "WebHMI_WCF_HTTP_MaxRequestSize",
                            "ClientTCPPortNumber",
                            "ClientBackupPortNumber",
                            "ClientWCFPortNumber",
                            "ClientWatchDogRate",
                            "OPCServerWatchDogRate",
                            "ReadValuesAfterWriteTimeDelay",
                            "MaximumDataLoggingRecords",
                            "MaximumAlarmLoggingRecords",
                            "RemoveOldAlarmsHours",
                            "DelayForAlarmLoggingAndNotification",
                            "MaxDBConnections",
                            "WriteFrequencyWhenBad",
                            "MaxDriverInterfaceThreads",
                            "RetryASCOMMTime",
                            "MaxWebAlarmRecords",
                            "RESTWebPortNumber",
                            "RESTWebConfigSecurePort",
                            "SecureBinaryPort",
                            "SecureBinaryBackupPort",
                            "PCLPortNumber",
                            "OPCUAServerPortNumber",
                            "OASMQTTBrokerPortNumber",
                            "OASMQTTBrokerSSLPortNumber",
                            "OASMQTTBrokerMaxPendingMessages",
                            "OASMQTTBrokerGroupMaxTagsPerMessage",
                            "TrendNumberOfSteps",
                            "RetainValuesFrequency",
                            "RetainTimeOnAndCountFrequency",
                            "RetainTotalsFrequency",
                            "RetainTrendsFrequency",
                            "RetainAlarmsFrequency",
                            "SecureMcpPort"
                            ' Convert.ToInt32 follows the current culture and throws on empty,
                            ' fractional or out-of-range text. For example, "8080" gives 8080, but
                            ' "8080.5" or "" throws, and the outer Catch returns that exception's
                            ' message as the error.
                            PropValList.Add(Convert.ToInt32(OptionValue))
                        Case "ProcessAffinityMask1",
                            "ProcessAffinityMask2",
                            "ProcessAffinityMask3"
                            ' Affinity masks are read as 64-bit integers, so a value above
                            ' Int32.MaxValue, such as 4294967295, converts without overflow.
                            PropValList.Add(Convert.ToInt64(OptionValue))
                        Case "WebHMISessionTimeout",
                            "LongestAllowedTrendTimeFrame",
                            "RESTAPISessionTimeout",
                            "LimitDiskBufferingTime",
                            "WebRESTRemoteTagTimeout",
                            "OPCUAMaxPublishingInterval",
                            "StatisticCalculationsFrequency",
                            "RESTAPINewTagsTimeout"
                            ' These values are parsed as Double with the current culture's number
                            ' format, so the decimal separator in the cell must match that
                            ' culture. Empty text throws, just as in the integer cases.
                            PropValList.Add(Convert.ToDouble(OptionValue))
                        Case "AllowedRemoteSCADAHostingNames",
                            "RemoteServicesToAck",
                            "BrowseNetworkNodes"
                            ' List options hold several items in one cell, separated by "::", with
                            ' empty items removed. "NodeA::::NodeB" gives {"NodeA","NodeB"}, and
                            ' an empty cell gives an empty array.
                            Dim SArray() As String = OptionValue.Split(New String() {"::"}, StringSplitOptions.RemoveEmptyEntries)
                            PropValList.Add(SArray)
                        Case "OPCServerFailOver"
                            ' Failover entries are separated by "::", and each entry holds a
                            ' server name and a DA server name separated by ";;".
                            Dim SArray() As String = OptionValue.Split(New String() {"::"}, StringSplitOptions.RemoveEmptyEntries)
                            Dim ServerNames As New List(Of String)
                            Dim DAServerNames = New List(Of String)
                            If SArray IsNot Nothing Then
                                For Each SplitValue As String In SArray
                                    Dim ServerPairs() As String = SplitValue.Split(New String() {";;"}, StringSplitOptions.RemoveEmptyEntries)
                                    ' Only entries that split into exactly two parts are kept,
                                    ' which keeps the two lists aligned. "S1;;D1::S2;;D2::S3"
                                    ' yields {S1,S2} and {D1,D2} and drops S3.
                                    If ServerPairs IsNot Nothing AndAlso ServerPairs.Length = 2 Then
                                        ServerNames.Add(ServerPairs(0))
                                        DAServerNames.Add(ServerPairs(1))
                                    End If
                                Next
                            End If
                            ' The two lists are packed into a two-element Object array, with names
                            ' at index 0 and DA server names at index 1, so they form a single
                            ' value for OPCServerFailOver.
                            Dim OPCServerList(1) As Object
                            OPCServerList(0) = ServerNames.ToArray()
                            OPCServerList(1) = DAServerNames.ToArray()
                            PropValList.Add(OPCServerList)
                            ' Sets the shared SendOPCServerFailOver flag when a failover column is
                            ' imported. The flag is assigned here, during conversion, before
                            ' SecureSetOptions runs.
                            SendOPCServerFailOver = True
                        Case Else
                            ErrorResult(0) = "Error"
                            ' The message names both the header label and the option it mapped to.
                            ' Nothing is sent, so one unmapped option rejects the whole row.
                            ErrorResult(1) = "Header Field " & keypair.Key & " was invalid to associate Option " & OptionName
                            Return ErrorResult
                    End Select
                Next
            End If

            ' OptionList is empty when no header label matched or when the values row parsed to no
            ' fields. Both cases end in the error below.
            If OptionList.Count > 0 Then
                ' The caller's credentials are passed through without being checked here. Names
                ' and values go to SecureSetOptions as two index-aligned arrays: the names as a
                ' String array and the values as an Object array.
                Return SecureSetOptions(SecUserName, SecPasswordEncrypted, Array.ConvertAll(Of Object, String)(OptionList.ToArray(), Function(x) x.ToString()), PropValList.ToArray(), 1, False)
            End If
            'Report an error back
            ErrorResult(0) = "Error"
            ' This is reached only when nothing could be applied. The message points the user to
            ' the export, which shows the exact header labels to use.
            ErrorResult(1) = "CSV file did not contain any matching option names." & vbNewLine &
                             "Use CSV Export to review correct header fields."
            Return ErrorResult
        Catch ex As Exception
            ' The outer handler covers failures outside the scan, such as numeric conversion
            ' errors or a Nothing header row, and logs them only when m_LogErrors is set.
            If m_LogErrors Then LogError("ModuleCommon: SecureCSVImportOptions: Main Exception: " & ex.Message)
            ErrorResult(0) = "Error"
            ErrorResult(1) = ex.Message
            Return ErrorResult
        End Try
    End Function

End Class
