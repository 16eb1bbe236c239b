' Builds the complete set of server options as three parallel lists (internal names, display
' captions and current values) after it first checks the caller's credentials. SecureGetOptions
' reads each option in a fixed order from shared fields in many modules. Each option adds one
' entry to every list. When a CSV export is requested, it also adds one header cell and one value
' cell to two running strings. At the end the method returns one of three things: the CSV pair, a
' property array built through ClassOASProperties, or the raw lists in a shape chosen by flags.
' Every result is an Object array whose first element is "Success" or "Error".
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports BrateRa
Imports ToolboxVB.CompressionSevenZipMethods
Imports System.Security.Cryptography.X509Certificates

Friend Partial Class OASOptions

#Region "Methods"


    ''' <summary>
    ''' FromCSVExport decides the result first and returns {"Success", header, values}. Otherwise
    ''' Version 2 or higher returns {"Success", converted properties}, shaped by
    ''' ConvertPropertiesVersion and UseProtobuf. Below version 2, ReturnBothNames gives names,
    ''' captions and values; ReturnCSVHeaderColumns gives captions and values; with neither flag the
    ''' result is names and values. FromSecureConfigValues only changes how the three affinity masks
    ''' are reported. Failures come back as {"Error", message} and are not thrown to the caller.
    ''' </summary>
    Friend Shared Function SecureGetOptions(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Version As Integer, ByVal FromSecureConfigValues As Boolean, ByVal FromCSVExport As Boolean, ByVal ConvertPropertiesVersion As Integer, ByVal ReturnCSVHeaderColumns As Boolean, ByVal ReturnBothNames As Boolean, ByVal UseProtobuf As Boolean) As Object
        ' Passed to ValidUserID, which can fill it with the cause of a rejection. It is then shown
        ' after a blank line in the error text.
        Dim Reason As String = ""
        ' Authorization runs before any option is read, so a rejected caller gets no values at
        ' all. The check is made against the "GetOptions" action for this user name and encrypted
        ' password.
        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetOptions", Reason, False) = False Then
            Return New Object() {"Error", "Invalid Security Access for Getting Options" & vbCrLf & vbCrLf & Reason}
        End If

        ' Declared outside the Try so the Catch block can read the last name added. The three
        ' lists stay index-aligned: entry i of each one describes the same option, and the count
        ' check near the end depends on that.
        Dim ControlNames As New List(Of String)
        Dim CaptionNames As New List(Of String)
        Dim ControlValues As New List(Of Object)
        ' Everything up to the returns sits inside this block. An exception from reading any
        ' shared field therefore becomes an Error result instead of reaching the caller.
        Try

            ' The CSV output is two strings that grow in step. Each option adds its caption plus
            ' CSVDelimiter to the header and its cell plus CSVDelimiter to the values, so column n
            ' of the header always labels column n of the values.
            Dim csv_header As String = ""
            Dim csv_values As String = ""
            ' Every option block has the same shape: name, caption, value, then the optional CSV
            ' cells. When adding an option, write to all three lists and to both CSV strings in
            ' one block. Otherwise the count check fails, or the CSV columns shift against their
            ' headers.
            ControlNames.Add("LoadDefaultTagConfiguration")
            CaptionNames.Add("Load Default Tag Configuration")
            ControlValues.Add(OASTags.m_LoadDefaultTagConfiguration)
            If FromCSVExport Then
                csv_header &= "Load Default Tag Configuration" & CSVDelimiter
                ' Flags are written to the CSV as the single characters 1 or 0, not as the
                ' Boolean's own text. For example, a True flag produces the cell 1, while the list
                ' keeps the Boolean value itself.
                If OASTags.m_LoadDefaultTagConfiguration Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("TagConfigurationFilePath")
            CaptionNames.Add("Default Tag Configuration File")
            ControlValues.Add(OASTags.m_TagConfigurationFilePath)
            If FromCSVExport Then
                csv_header &= "Default Tag Configuration File" & CSVDelimiter
                ' Paths and other free text pass through FullConvertForExcel before they go into
                ' the row. The list value stays the unconverted string.
                csv_values &= FullConvertForExcel(OASTags.m_TagConfigurationFilePath)
                csv_values &= CSVDelimiter
            End If

            ' Each subsystem contributes a load-at-start flag followed by its default file path.
            ' This pair reads the data logging module's fields, and the alarm log pair that
            ' follows reads OASAlarmLog.
            ControlNames.Add("LoadDefaultDBConfiguration")
            CaptionNames.Add("Load Default Data Logging Configuration")
            ControlValues.Add(OASDataLog.m_LoadDefaultDBConfiguration)
            If FromCSVExport Then
                csv_header &= "Load Default Data Logging Configuration" & CSVDelimiter
                If OASDataLog.m_LoadDefaultDBConfiguration Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("DBConfigurationFilePath")
            CaptionNames.Add("Default Data Logging Configuration File")
            ControlValues.Add(OASDataLog.m_DBConfigurationFilePath)
            If FromCSVExport Then
                csv_header &= "Default Data Logging Configuration File" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASDataLog.m_DBConfigurationFilePath)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LoadDefaultAlarmDBConfiguration")
            CaptionNames.Add("Load Default Alarm Logging Configuration")
            ControlValues.Add(OASAlarmLog.m_LoadDefaultAlarmDBConfiguration)
            If FromCSVExport Then
                csv_header &= "Load Default Alarm Logging Configuration" & CSVDelimiter
                If OASAlarmLog.m_LoadDefaultAlarmDBConfiguration Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("AlarmDBConfigurationFilePath")
            CaptionNames.Add("Default Alarm Logging Configuration File")
            ControlValues.Add(OASAlarmLog.m_AlarmDBConfigurationFilePath)
            If FromCSVExport Then
                csv_header &= "Default Alarm Logging Configuration File" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASAlarmLog.m_AlarmDBConfigurationFilePath)
                csv_values &= CSVDelimiter
            End If

            ' Alarm notification, recipe, data route, report and both UDP directions repeat the
            ' same flag-then-path pair. Each pair reads its own module's fields, and the CSV
            ' columns come out in this same order.
            ControlNames.Add("LoadDefaultAlarmNotificationConfiguration")
            CaptionNames.Add("Load Default Alarm Notification Configuration")
            ControlValues.Add(OASAlarmNotification.m_LoadDefaultAlarmNotificationConfiguration)
            If FromCSVExport Then
                csv_header &= "Load Default Alarm Notification Configuration" & CSVDelimiter
                If OASAlarmNotification.m_LoadDefaultAlarmNotificationConfiguration Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("AlarmNotificationConfigurationFilePath")
            CaptionNames.Add("Default Alarm Notification Configuration File")
            ControlValues.Add(OASAlarmNotification.m_AlarmNotificationConfigurationFilePath)
            If FromCSVExport Then
                csv_header &= "Default Alarm Notification Configuration File" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASAlarmNotification.m_AlarmNotificationConfigurationFilePath)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LoadDefaultRecipeConfiguration")
            CaptionNames.Add("Load Default Recipe Configuration")
            ControlValues.Add(OASRecipes.m_LoadDefaultRecipeConfiguration)
            If FromCSVExport Then
                csv_header &= "Load Default Recipe Configuration" & CSVDelimiter
                If OASRecipes.m_LoadDefaultRecipeConfiguration Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RecipeConfigurationFilePath")
            CaptionNames.Add("Default Recipe Configuration File")
            ControlValues.Add(OASRecipes.m_RecipeConfigurationFilePath)
            If FromCSVExport Then
                csv_header &= "Default Recipe Configuration File" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASRecipes.m_RecipeConfigurationFilePath)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LoadDefaultDataRouteConfiguration")
            CaptionNames.Add("Load Default Data Route Configuration")
            ControlValues.Add(OASDataRoute.m_LoadDefaultDataRouteConfiguration)
            If FromCSVExport Then
                csv_header &= "Load Default Data Route Configuration" & CSVDelimiter
                If OASDataRoute.m_LoadDefaultDataRouteConfiguration Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("DataRouteConfigurationFilePath")
            CaptionNames.Add("Default Data Route Configuration File")
            ControlValues.Add(OASDataRoute.m_DataRouteConfigurationFilePath)
            If FromCSVExport Then
                csv_header &= "Default Data Route Configuration File" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASDataRoute.m_DataRouteConfigurationFilePath)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LoadDefaultReportConfiguration")
            CaptionNames.Add("Load Default Report Configuration")
            ControlValues.Add(OASReports.m_LoadDefaultReportConfiguration)
            If FromCSVExport Then
                csv_header &= "Load Default Report Configuration" & CSVDelimiter
                If OASReports.m_LoadDefaultReportConfiguration Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("ReportConfigurationFilePath")
            CaptionNames.Add("Default Report Configuration File")
            ControlValues.Add(OASReports.m_ReportConfigurationFilePath)
            If FromCSVExport Then
                csv_header &= "Default Report Configuration File" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASReports.m_ReportConfigurationFilePath)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LoadDefaultUDPBroadcastConfiguration")
            CaptionNames.Add("Load Default UDP Broadcast Configuration")
            ControlValues.Add(OASUDPBroadcast.m_LoadDefaultUDPBroadcastConfiguration)
            If FromCSVExport Then
                csv_header &= "Load Default UDP Broadcast Configuration" & CSVDelimiter
                If OASUDPBroadcast.m_LoadDefaultUDPBroadcastConfiguration Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("UDPBroadcastConfigurationFilePath")
            CaptionNames.Add("Default UDP Broadcast Configuration File")
            ControlValues.Add(OASUDPBroadcast.m_UDPBroadcastConfigurationFilePath)
            If FromCSVExport Then
                csv_header &= "Default UDP Broadcast Configuration File" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASUDPBroadcast.m_UDPBroadcastConfigurationFilePath)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LoadDefaultUDPReceiveConfiguration")
            CaptionNames.Add("Load Default UDP Receive Configuration")
            ControlValues.Add(OASUDPReceive.m_LoadDefaultUDPReceiveConfiguration)
            If FromCSVExport Then
                csv_header &= "Load Default UDP Receive Configuration" & CSVDelimiter
                If OASUDPReceive.m_LoadDefaultUDPReceiveConfiguration Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("UDPReceiveConfigurationFilePath")
            CaptionNames.Add("Default UDP Receive Configuration File")
            ControlValues.Add(OASUDPReceive.m_UDPReceiveConfigurationFilePath)
            If FromCSVExport Then
                csv_header &= "Default UDP Receive Configuration File" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASUDPReceive.m_UDPReceiveConfigurationFilePath)
                csv_values &= CSVDelimiter
            End If

            ' The exposed name uses RemoteSCADAServers, but the field read is
            ' m_LoadDefaultRemoteSCADAHostServersConfiguration, and the caption uses different
            ' wording again. The ControlNames string is what leaves this method, so it is the
            ' value to keep stable if the field is renamed.
            ControlNames.Add("LoadDefaultRemoteSCADAServersConfiguration")
            CaptionNames.Add("Load Default Live Data Cloud Configuration")
            ControlValues.Add(OASLDC.m_LoadDefaultRemoteSCADAHostServersConfiguration)
            If FromCSVExport Then
                csv_header &= "Load Default Live Data Cloud Configuration" & CSVDelimiter
                If OASLDC.m_LoadDefaultRemoteSCADAHostServersConfiguration Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RemoteSCADAHostServersConfigurationFilePath")
            CaptionNames.Add("Default Live Data Cloud Configuration File")
            ControlValues.Add(OASLDC.m_RemoteSCADAHostServersConfigurationFilePath)
            If FromCSVExport Then
                csv_header &= "Default Live Data Cloud Configuration File" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASLDC.m_RemoteSCADAHostServersConfigurationFilePath)
                csv_values &= CSVDelimiter
            End If

            ' The last subsystem pair reads OASAEOPC. After it, the options switch from
            ' configuration files to logging settings.
            ControlNames.Add("LoadDefaultAEOPCServersConfiguration")
            CaptionNames.Add("Load Default AE OPC Server Configuration")
            ControlValues.Add(OASAEOPC.m_LoadDefaultAEOPCServersConfiguration)
            If FromCSVExport Then
                csv_header &= "Load Default AE OPC Server Configuration" & CSVDelimiter
                If OASAEOPC.m_LoadDefaultAEOPCServersConfiguration Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("AEOPCServersConfigurationFilePath")
            CaptionNames.Add("Default AE OPC Server Configuration File")
            ControlValues.Add(OASAEOPC.m_AEOPCServersConfigurationFilePath)
            If FromCSVExport Then
                csv_header &= "Default AE OPC Server Configuration File" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASAEOPC.m_AEOPCServersConfigurationFilePath)
                csv_values &= CSVDelimiter
            End If

            ' The error logging options are a flag, a folder, an automatic cleanup flag and the
            ' cleanup age in days, all read from OASLogs. The same OASLogs.m_LogErrors flag also
            ' decides, further down, whether this method writes its own failures to the log.
            ControlNames.Add("LogErrors")
            CaptionNames.Add("Log System Errors")
            ControlValues.Add(OASLogs.m_LogErrors)
            If FromCSVExport Then
                csv_header &= "Log System Errors" & CSVDelimiter
                If OASLogs.m_LogErrors Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogErrorsPath")
            CaptionNames.Add("System Errors Path")
            ControlValues.Add(OASLogs.m_LogErrorsPath)
            If FromCSVExport Then
                csv_header &= "System Errors Path" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASLogs.m_LogErrorsPath)
                csv_values &= CSVDelimiter
            End If

            ' DeleteLogErrors and DeleteLogErrorsDays are read without the m_ prefix used by the
            ' neighbouring OASLogs fields. The exposed names match those member names.
            ControlNames.Add("DeleteLogErrors")
            CaptionNames.Add("Delete Old System Error Files")
            ControlValues.Add(OASLogs.DeleteLogErrors)
            If FromCSVExport Then
                csv_header &= "Delete Old System Error Files" & CSVDelimiter
                If OASLogs.DeleteLogErrors Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("DeleteLogErrorsDays")
            CaptionNames.Add("Delete Old System Error Files Days")
            ' Numbers are turned into text with ToString before FullConvertForExcel. For example,
            ' a day count of 30 becomes the cell text 30, while the list keeps the numeric value.
            ControlValues.Add(OASLogs.DeleteLogErrorsDays)
            If FromCSVExport Then
                csv_header &= "Delete Old System Error Files Days" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASLogs.DeleteLogErrorsDays.ToString)
                csv_values &= CSVDelimiter
            End If

            ' Communication error logging mirrors the four system error options but reads the
            ' OPC-named fields. As a result, the captions say Communication while the names say
            ' OPC.
            ControlNames.Add("LogOPCErrors")
            CaptionNames.Add("Log Communication Errors")
            ControlValues.Add(OASLogs.m_LogOPCErrors)
            If FromCSVExport Then
                csv_header &= "Log Communication Errors" & CSVDelimiter
                If OASLogs.m_LogOPCErrors Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogOPCErrorsPath")
            CaptionNames.Add("Communication Errors Path")
            ControlValues.Add(OASLogs.m_LogOPCErrorsPath)
            If FromCSVExport Then
                csv_header &= "Communication Errors Path" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASLogs.m_LogOPCErrorsPath)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("DeleteLogOPCErrors")
            CaptionNames.Add("Delete Old Communication Error Files")
            ControlValues.Add(OASLogs.DeleteLogOPCErrors)
            If FromCSVExport Then
                csv_header &= "Delete Old Communication Error Files" & CSVDelimiter
                If OASLogs.DeleteLogOPCErrors Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("DeleteLogOPCErrorsDays")
            CaptionNames.Add("Delete Old Communication Error Files Days")
            ControlValues.Add(OASLogs.DeleteLogOPCErrorsDays)
            If FromCSVExport Then
                csv_header &= "Delete Old Communication Error Files Days" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASLogs.DeleteLogOPCErrorsDays.ToString)
                csv_values &= CSVDelimiter
            End If

            ' The per-protocol transaction logging flags follow. Each is an on/off switch read
            ' from OASLogs and exported as 1 or 0, and their order here fixes their column order
            ' in the CSV.
            ControlNames.Add("LogTransactionsABandSiemens")
            CaptionNames.Add("Log AB and Siemens Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsABandSiemens)
            If FromCSVExport Then
                csv_header &= "Log AB and Siemens Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsABandSiemens Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsAlarmLog")
            CaptionNames.Add("Log Alarm Logging Transactions")
            ControlValues.Add(OASLogs.m_LogTransactionsAlarmLog)
            If FromCSVExport Then
                csv_header &= "Log Alarm Logging Transactions" & CSVDelimiter
                If OASLogs.m_LogTransactionsAlarmLog Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsAlarmNotification")
            CaptionNames.Add("Log Alarm Notification Transactions")
            ControlValues.Add(OASLogs.m_LogTransactionsAlarmNotification)
            If FromCSVExport Then
                csv_header &= "Log Alarm Notification Transactions" & CSVDelimiter
                If OASLogs.m_LogTransactionsAlarmNotification Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsAlarming")
            CaptionNames.Add("Log Alarming Transactions")
            ControlValues.Add(OASLogs.m_LogTransactionsAlarming)
            If FromCSVExport Then
                csv_header &= "Log Alarming Transactions" & CSVDelimiter
                If OASLogs.m_LogTransactionsAlarming Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsAWS")
            CaptionNames.Add("Log AWS IoT Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsAWS)
            If FromCSVExport Then
                csv_header &= "Log AWS IoT Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsAWS Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsAzureIoT")
            CaptionNames.Add("Log Azure IoT Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsAzureIoT)
            If FromCSVExport Then
                csv_header &= "Log Azure IoT Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsAzureIoT Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsCalcs")
            CaptionNames.Add("Log Calculation Transactions")
            ControlValues.Add(OASLogs.m_LogTransactionsCalcs)
            If FromCSVExport Then
                csv_header &= "Log Calculation Transactions" & CSVDelimiter
                If OASLogs.m_LogTransactionsCalcs Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsCANBus")
            CaptionNames.Add("Log CANBus Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsCANBus)
            If FromCSVExport Then
                csv_header &= "Log CANBus Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsCANBus Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsConfig")
            CaptionNames.Add("Log Configuration Changes")
            ControlValues.Add(OASLogs.m_LogTransactionsConfig)
            If FromCSVExport Then
                csv_header &= "Log Configuration Changes" & CSVDelimiter
                If OASLogs.m_LogTransactionsConfig Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsDatabase")
            CaptionNames.Add("Log Database Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsDatabase)
            If FromCSVExport Then
                csv_header &= "Log Database Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsDatabase Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsDataLog")
            CaptionNames.Add("Log Data Logging Transactions")
            ControlValues.Add(OASLogs.m_LogTransactionsDataLog)
            If FromCSVExport Then
                csv_header &= "Log Data Logging Transactions" & CSVDelimiter
                If OASLogs.m_LogTransactionsDataLog Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' Unlike its neighbours, this entry carries a group value rather than a flag. Its
            ' field is appended to the row directly, with no 1/0 translation and no
            ' FullConvertForExcel step.
            ControlNames.Add("LogTransactionsDataLog_Group")
            CaptionNames.Add("Log Data Logging Transactions Group")
            ControlValues.Add(OASLogs.m_LogTransactionsDataLog_Group)
            If FromCSVExport Then
                csv_header &= "Log Data Logging Transactions Group" & CSVDelimiter
                csv_values &= OASLogs.m_LogTransactionsDataLog_Group
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsDataRoute")
            CaptionNames.Add("Log Data Route Transactions")
            ControlValues.Add(OASLogs.m_LogTransactionsDataRoute)
            If FromCSVExport Then
                csv_header &= "Log Data Route Transactions" & CSVDelimiter
                If OASLogs.m_LogTransactionsDataRoute Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsDriverInterface")
            CaptionNames.Add("Log Driver Interface Transactions")
            ControlValues.Add(OASLogs.m_LogTransactionsDriverInterface)
            If FromCSVExport Then
                csv_header &= "Log Driver Interface Transactions" & CSVDelimiter
                If OASLogs.m_LogTransactionsDriverInterface Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsGPIO")
            CaptionNames.Add("Log GPIO Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsGPIO)
            If FromCSVExport Then
                csv_header &= "Log GPIO Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsGPIO Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsKafka")
            CaptionNames.Add("Log Kafka Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsKafka)
            If FromCSVExport Then
                csv_header &= "Log Kafka Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsKafka Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsSnowflake")
            CaptionNames.Add("Log Snowflake Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsSnowflake)
            If FromCSVExport Then
                csv_header &= "Log Snowflake Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsSnowflake Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsNorbeTecGateway")
            CaptionNames.Add("Log NorbeTec Gateway Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsNorbeTecGateway)
            If FromCSVExport Then
                csv_header &= "Log NorbeTec Gateway Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsNorbeTecGateway Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsoBIX")
            CaptionNames.Add("Log oBIX Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsoBIX)
            If FromCSVExport Then
                csv_header &= "Log oBIX Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsoBIX Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' The list value comes from OASLogs. The CSV cell, however, is produced by
            ' oBIXServerOptionCSV with this option name, the same helper the oBIX server loop
            ' further down uses for its cells.
            ControlNames.Add("LogTransactionsoBIXServer")
            CaptionNames.Add("Log oBIX Server Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsoBIXServer)
            If FromCSVExport Then
                csv_header &= "Log oBIX Server Communications" & CSVDelimiter
                csv_values &= oBIXServerOptionCSV("LogTransactionsoBIXServer")
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsModbus")
            CaptionNames.Add("Log Modbus Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsModbus)
            If FromCSVExport Then
                csv_header &= "Log Modbus Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsModbus Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' Like the data logging group entry, this driver interface field is not a flag and is
            ' appended to the row as it stands.
            ControlNames.Add("LogTransactionsModbus_DriverInterface")
            CaptionNames.Add("Log Modbus Comm Driver Interface")
            ControlValues.Add(OASLogs.m_LogTransactionsModbus_DriverInterface)
            If FromCSVExport Then
                csv_header &= "Log Modbus Comm Driver Interface" & CSVDelimiter
                csv_values &= OASLogs.m_LogTransactionsModbus_DriverInterface
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsMQTT")
            CaptionNames.Add("Log MQTT Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsMQTT)
            If FromCSVExport Then
                csv_header &= "Log MQTT Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsMQTT Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsMTConnect")
            CaptionNames.Add("Log MTConnect Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsMTConnect)
            If FromCSVExport Then
                csv_header &= "Log MTConnect Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsMTConnect Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsBACnet")
            CaptionNames.Add("Log BACnet Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsBACnet)
            If FromCSVExport Then
                csv_header &= "Log BACnet Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsBACnet Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsNetworking")
            CaptionNames.Add("Log Networking Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsNetworking)
            If FromCSVExport Then
                csv_header &= "Log Networking Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsNetworking Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsOPC")
            CaptionNames.Add("Log Classic OPC Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsOPC)
            If FromCSVExport Then
                csv_header &= "Log Classic OPC Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsOPC Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsOPCUA")
            CaptionNames.Add("Log OPC UA Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsOPCUA)
            If FromCSVExport Then
                csv_header &= "Log OPC UA Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsOPCUA Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsOPCUABrowse")
            CaptionNames.Add("Log OPC UA Browse")
            ControlValues.Add(OASLogs.m_LogTransactionsOPCUABrowse)
            If FromCSVExport Then
                csv_header &= "Log OPC UA Browse" & CSVDelimiter
                If OASLogs.m_LogTransactionsOPCUABrowse Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsOPCUAE")
            CaptionNames.Add("Log OPC UA AE Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsOPCUAE)
            If FromCSVExport Then
                csv_header &= "Log OPC UA AE Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsOPCUAE Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsOptionsConfig")
            CaptionNames.Add("Log Options Configuration Transactions")
            ControlValues.Add(OASLogs.m_LogTransactionsOptionsConfig)
            If FromCSVExport Then
                csv_header &= "Log Options Configuration Transactions" & CSVDelimiter
                If OASLogs.m_LogTransactionsOptionsConfig Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsReadDB")
            CaptionNames.Add("Log Read Database Data")
            ControlValues.Add(OASLogs.m_LogTransactionsReadDB)
            If FromCSVExport Then
                csv_header &= "Log Read Database Data" & CSVDelimiter
                If OASLogs.m_LogTransactionsReadDB Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' Recipe logging is the only transaction flag read from this class's own m_LogRecipes
            ' rather than from OASLogs. Its exposed name also drops the LogTransactions prefix.
            ControlNames.Add("LogRecipes")
            CaptionNames.Add("Log Recipe Transactions")
            ControlValues.Add(m_LogRecipes)
            If FromCSVExport Then
                csv_header &= "Log Recipe Transactions" & CSVDelimiter
                If m_LogRecipes Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsReports")
            CaptionNames.Add("Log Reports Transactions")
            ControlValues.Add(OASLogs.m_LogTransactionsReports)
            If FromCSVExport Then
                csv_header &= "Log Reports Transactions" & CSVDelimiter
                If OASLogs.m_LogTransactionsReports Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsRESTAPI")
            CaptionNames.Add("Log REST API Transactions")
            ControlValues.Add(OASLogs.m_LogTransactionsRESTAPI)
            If FromCSVExport Then
                csv_header &= "Log REST API Transactions" & CSVDelimiter
                If OASLogs.m_LogTransactionsRESTAPI Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsSystemRuntime")
            CaptionNames.Add("Log System Runtime Transactions")
            ControlValues.Add(OASLogs.m_LogTransactionsSystemRuntime)
            If FromCSVExport Then
                csv_header &= "Log System Runtime Transactions" & CSVDelimiter
                If OASLogs.m_LogTransactionsSystemRuntime Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsSystemStartup")
            CaptionNames.Add("Log System Startup Transactions")
            ControlValues.Add(OASLogs.m_LogTransactionsSystemStartup)
            If FromCSVExport Then
                csv_header &= "Log System Startup Transactions" & CSVDelimiter
                If OASLogs.m_LogTransactionsSystemStartup Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsTagConfig")
            CaptionNames.Add("Log Tag Configuration Transactions")
            ControlValues.Add(OASLogs.m_LogTransactionsTagConfig)
            If FromCSVExport Then
                csv_header &= "Log Tag Configuration Transactions" & CSVDelimiter
                If OASLogs.m_LogTransactionsTagConfig Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsTrending")
            CaptionNames.Add("Log Trending Transactions")
            ControlValues.Add(OASLogs.m_LogTransactionsTrending)
            If FromCSVExport Then
                csv_header &= "Log Trending Transactions" & CSVDelimiter
                If OASLogs.m_LogTransactionsTrending Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogTransactionsUDP")
            CaptionNames.Add("Log UDP Communications")
            ControlValues.Add(OASLogs.m_LogTransactionsUDP)
            If FromCSVExport Then
                csv_header &= "Log UDP Communications" & CSVDelimiter
                If OASLogs.m_LogTransactionsUDP Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If


            ' From here on, the transaction log path, its cleanup settings and all UDI logging
            ' options are unqualified members of OASOptions itself, not of OASLogs.
            ControlNames.Add("LogTransactionsPath")
            CaptionNames.Add("Transaction Logs Path")
            ControlValues.Add(m_LogTransactionsPath)
            If FromCSVExport Then
                csv_header &= "Transaction Logs Path" & CSVDelimiter
                csv_values &= FullConvertForExcel(m_LogTransactionsPath)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("DeleteLogTransactions")
            CaptionNames.Add("Delete Transaction Log Files")
            ControlValues.Add(DeleteLogTransactions)
            If FromCSVExport Then
                csv_header &= "Delete Transaction Log Files" & CSVDelimiter
                If DeleteLogTransactions Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("DeleteLogTransactionsDays")
            CaptionNames.Add("Delete Transaction Log Files Days")
            ControlValues.Add(DeleteLogTransactionsDays)
            If FromCSVExport Then
                csv_header &= "Delete Transaction Log Files Days" & CSVDelimiter
                csv_values &= FullConvertForExcel(DeleteLogTransactionsDays.ToString)
                csv_values &= CSVDelimiter
            End If

            ' The UDI logging options have the same four-part shape as the error logs: flag, path,
            ' cleanup flag and cleanup age in days.
            ControlNames.Add("LogUDITransactions")
            CaptionNames.Add("Log UDI Transactions")
            ControlValues.Add(m_LogUDITransactions)
            If FromCSVExport Then
                csv_header &= "Log UDI Transactions" & CSVDelimiter
                If m_LogUDITransactions Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LogUDITransactionsPath")
            CaptionNames.Add("UDI Transactions Path")
            ControlValues.Add(m_LogUDITransactionsPath)
            If FromCSVExport Then
                csv_header &= "UDI Transactions Path" & CSVDelimiter
                csv_values &= FullConvertForExcel(m_LogUDITransactionsPath)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("DeleteLogUDITransactions")
            CaptionNames.Add("Delete UDI Transaction Files")
            ControlValues.Add(DeleteLogUDITransactions)
            If FromCSVExport Then
                csv_header &= "Delete UDI Transaction Files" & CSVDelimiter
                If DeleteLogUDITransactions Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("DeleteLogUDITransactionsDays")
            CaptionNames.Add("Delete UDI Transaction Files Days")
            ControlValues.Add(DeleteLogUDITransactionsDays)
            If FromCSVExport Then
                csv_header &= "Delete UDI Transaction Files Days" & CSVDelimiter
                csv_values &= FullConvertForExcel(DeleteLogUDITransactionsDays.ToString)
                csv_values &= CSVDelimiter
            End If

            ' Four switches decide whether communication errors and tag errors are also raised as
            ' alarms or written to the error log. Each one becomes its own 1/0 column.
            ControlNames.Add("IncludeOPCErrorsInAlarms")
            CaptionNames.Add("Include Communication Errors in Alarms")
            ControlValues.Add(IncludeOPCErrorsInAlarms)
            If FromCSVExport Then
                csv_header &= "Include Communication Errors in Alarms" & CSVDelimiter
                If IncludeOPCErrorsInAlarms Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("IncludeOPCErrorsInErrorLog")
            CaptionNames.Add("Include Communication Errors in Log")
            ControlValues.Add(IncludeOPCErrorsInErrorLog)
            If FromCSVExport Then
                csv_header &= "Include Communication Errors in Log" & CSVDelimiter
                If IncludeOPCErrorsInErrorLog Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("IncludeTagErrorsInAlarms")
            CaptionNames.Add("Include Tag Communication Errors in Alarms")
            ControlValues.Add(IncludeTagErrorsInAlarms)
            If FromCSVExport Then
                csv_header &= "Include Tag Communication Errors in Alarms" & CSVDelimiter
                If IncludeTagErrorsInAlarms Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("IncludeTagErrorsInErrorLog")
            CaptionNames.Add("Include Tag Communication Errors in Log")
            ControlValues.Add(IncludeTagErrorsInErrorLog)
            If FromCSVExport Then
                csv_header &= "Include Tag Communication Errors in Log" & CSVDelimiter
                If IncludeTagErrorsInErrorLog Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' These are the runtime start-up options: automatic start from OASRuntime, then the
            ' start delay and the delay before alarms are processed. Both delays are in seconds,
            ' as their captions state.
            ControlNames.Add("AutoRuntime")
            CaptionNames.Add("Auto Runtime")
            ControlValues.Add(OASRuntime.m_AutoRuntime)
            If FromCSVExport Then
                csv_header &= "Auto Runtime" & CSVDelimiter
                If OASRuntime.m_AutoRuntime Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' The start delay is read from OASRuntime. The alarm delay that follows is a member of
            ' this class.
            ControlNames.Add("StartRuntimeDelay")
            CaptionNames.Add("Start Runtime Delay Seconds")
            ControlValues.Add(OASRuntime.m_StartRuntimeDelay)
            If FromCSVExport Then
                csv_header &= "Start Runtime Delay Seconds" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASRuntime.m_StartRuntimeDelay.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("DelayToProcessAlarmsOnStartup")
            CaptionNames.Add("Delay Processing Alarms On Startup Seconds")
            ControlValues.Add(DelayToProcessAlarmsOnStartup)
            If FromCSVExport Then
                csv_header &= "Delay Processing Alarms On Startup Seconds" & CSVDelimiter
                csv_values &= FullConvertForExcel(DelayToProcessAlarmsOnStartup.ToString)
                csv_values &= CSVDelimiter
            End If

            ' The affinity and service communication rate options exist only on Windows. On other
            ' platforms these eight entries are missing from all three lists and from the CSV, and
            ' every later option sits eight positions earlier, so positions in the returned arrays
            ' depend on the platform.
            If OASSystem.WinOS Then
                ' The numbered names map to different fields. Number 1 reads SetProcessAffinity
                ' for the engine, 2 reads SetProcessAffinityData for classic OPC, and 3 reads
                ' SetProcessAffinityDatabase for reports, as the captions show.
                ControlNames.Add("ProcessAffinity1")
                CaptionNames.Add("Enable OAS Engine Process Affinity Mask")
                ControlValues.Add(SetProcessAffinity)
                If FromCSVExport Then
                    csv_header &= "Enable OAS Engine Process Affinity Mask" & CSVDelimiter
                    If SetProcessAffinity Then
                        csv_values &= "1"
                    Else
                        csv_values &= "0"
                    End If
                    csv_values &= CSVDelimiter
                End If

                ControlNames.Add("ProcessAffinityMask1")
                CaptionNames.Add("OAS Engine Process Affinity Mask")
                ' FromSecureConfigValues turns the list value into a hexadecimal string at least
                ' four digits wide: 15 becomes 000F, 255 becomes 00FF, and 74565 becomes 12345,
                ' because X4 sets a minimum width, not a maximum. Without the flag, the number
                ' itself is stored.
                If FromSecureConfigValues Then
                    ControlValues.Add(ProcessAffinityMask.ToString("X4"))
                Else
                    ControlValues.Add(ProcessAffinityMask)
                End If
                If FromCSVExport Then
                    csv_header &= "OAS Engine Process Affinity Mask" & CSVDelimiter
                    ' The CSV cell ignores FromSecureConfigValues and always uses decimal text. A
                    ' mask of 15 is therefore exported as 15 even when the list holds 000F.
                    csv_values &= FullConvertForExcel(ProcessAffinityMask.ToString)
                    csv_values &= CSVDelimiter
                End If

                ControlNames.Add("ProcessAffinity2")
                CaptionNames.Add("Enable OAS Classic OPC Process Affinity Mask")
                ControlValues.Add(SetProcessAffinityData)
                If FromCSVExport Then
                    csv_header &= "Enable OAS Classic OPC Process Affinity Mask" & CSVDelimiter
                    If SetProcessAffinityData Then
                        csv_values &= "1"
                    Else
                        csv_values &= "0"
                    End If
                    csv_values &= CSVDelimiter
                End If

                ControlNames.Add("ProcessAffinityMask2")
                CaptionNames.Add("OAS Classic OPC Process Affinity Mask")
                ' This is the same hex-or-number choice as the engine mask, applied to the classic
                ' OPC mask. The reports mask below follows the same rule, and both CSV cells again
                ' stay decimal.
                If FromSecureConfigValues Then
                    ControlValues.Add(ProcessAffinityMaskData.ToString("X4"))
                Else
                    ControlValues.Add(ProcessAffinityMaskData)
                End If
                If FromCSVExport Then
                    csv_header &= "OAS Classic OPC Process Affinity Mask" & CSVDelimiter
                    csv_values &= FullConvertForExcel(ProcessAffinityMaskData.ToString)
                    csv_values &= CSVDelimiter
                End If

                ControlNames.Add("ProcessAffinity3")
                CaptionNames.Add("Enable OAS Reports Process Affinity Mask")
                ControlValues.Add(SetProcessAffinityDatabase)
                If FromCSVExport Then
                    csv_header &= "Enable OAS Reports Process Affinity Mask" & CSVDelimiter
                    If SetProcessAffinityDatabase Then
                        csv_values &= "1"
                    Else
                        csv_values &= "0"
                    End If
                    csv_values &= CSVDelimiter
                End If

                ControlNames.Add("ProcessAffinityMask3")
                CaptionNames.Add("OAS Reports Process Affinity Mask")
                If FromSecureConfigValues Then
                    ControlValues.Add(ProcessAffinityMaskDatabase.ToString("X4"))
                Else
                    ControlValues.Add(ProcessAffinityMaskDatabase)
                End If
                If FromCSVExport Then
                    csv_header &= "OAS Reports Process Affinity Mask" & CSVDelimiter
                    csv_values &= FullConvertForExcel(ProcessAffinityMaskDatabase.ToString)
                    csv_values &= CSVDelimiter
                End If

                ' Both service communication rates are in milliseconds, according to their
                ' captions, and are reported only inside this Windows-only block.
                ControlNames.Add("OASDataServiceCommRate")
                CaptionNames.Add("OAS Classic OPC Service Communication Rate Milliseconds")
                ControlValues.Add(OASDataServiceCommRate)
                If FromCSVExport Then
                    csv_header &= "OAS Classic OPC Service Communication Rate Milliseconds" & CSVDelimiter
                    csv_values &= FullConvertForExcel(OASDataServiceCommRate.ToString)
                    csv_values &= CSVDelimiter
                End If

                ControlNames.Add("OASDatabaseServiceCommRate")
                CaptionNames.Add("OAS Reports Service Communication Rate Milliseconds")
                ControlValues.Add(OASDatabaseServiceCommRate)
                If FromCSVExport Then
                    csv_header &= "OAS Reports Service Communication Rate Milliseconds" & CSVDelimiter
                    csv_values &= FullConvertForExcel(OASDatabaseServiceCommRate.ToString)
                    csv_values &= CSVDelimiter
                End If

            End If

            ' From here on, options are added on every platform again, starting with the statistic
            ' calculation frequency.
            ControlNames.Add("StatisticCalculationsFrequency")
            CaptionNames.Add("Statistic Calculations Frequency")
            ControlValues.Add(StatisticCalculationsFrequency)
            If FromCSVExport Then
                csv_header &= "Statistic Calculations Frequency" & CSVDelimiter
                csv_values &= FullConvertForExcel(StatisticCalculationsFrequency.ToString)
                csv_values &= CSVDelimiter
            End If

            ' The CSV delimiter reports itself. Its header and value cells are each followed by
            ' the delimiter they describe, and the value passes through FullConvertForExcel like
            ' any other text.
            ControlNames.Add("CSVDelimiter")
            CaptionNames.Add("CSV Delimiter")
            ControlValues.Add(CSVDelimiter)
            If FromCSVExport Then
                csv_header &= "CSV Delimiter" & CSVDelimiter
                csv_values &= FullConvertForExcel(CSVDelimiter)
                csv_values &= CSVDelimiter
            End If

            ' The array delimiter is a setting of its own. It is separate from the :: and ;;
            ' separators this method hard-codes for its own multi-value CSV cells below.
            ControlNames.Add("ArrayDelimiter")
            CaptionNames.Add("Array Delimiter")
            ControlValues.Add(ArrayDelimiter)
            If FromCSVExport Then
                csv_header &= "Array Delimiter" & CSVDelimiter
                csv_values &= FullConvertForExcel(ArrayDelimiter)
                csv_values &= CSVDelimiter
            End If

            ' Network ports follow, each exported as decimal text. The primary and backup binary
            ' ports come from OASNetwork, while the OPC UA and REST web ports are members of this
            ' class.
            ControlNames.Add("TCPPortNumber")
            CaptionNames.Add("TCP Port Number")
            ControlValues.Add(OASNetwork.TCPPortNumber)
            If FromCSVExport Then
                csv_header &= "TCP Port Number" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASNetwork.TCPPortNumber.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("BackupPortNumber")
            CaptionNames.Add("Backup Port Number")
            ControlValues.Add(OASNetwork.BackupPortNumber)
            If FromCSVExport Then
                csv_header &= "Backup Port Number" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASNetwork.BackupPortNumber.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("OPCUAServerPortNumber")
            CaptionNames.Add("OPC UA Server Port Number")
            ControlValues.Add(OPCUAServerPortNumber)
            If FromCSVExport Then
                csv_header &= "OPC UA Server Port Number" & CSVDelimiter
                csv_values &= FullConvertForExcel(OPCUAServerPortNumber.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RESTWebPortNumber")
            CaptionNames.Add("REST Web Port Number")
            ControlValues.Add(RESTWebPortNumber)
            If FromCSVExport Then
                csv_header &= "REST Web Port Number" & CSVDelimiter
                csv_values &= FullConvertForExcel(RESTWebPortNumber.ToString)
                csv_values &= CSVDelimiter
            End If

            ' The REST web secure port is a member of this class, not of OASNetwork, even though
            ' it sits among the network options.
            ControlNames.Add("RESTWebConfigSecurePort")
            CaptionNames.Add("REST Web Config Secure Port")
            ControlValues.Add(RESTWebConfigSecurePort)
            If FromCSVExport Then
                csv_header &= "REST Web Config Secure Port" & CSVDelimiter
                csv_values &= FullConvertForExcel(RESTWebConfigSecurePort.ToString)
                csv_values &= CSVDelimiter
            End If

            ' These secure transport settings read OASNetwork fields and convert them with
            ' ToString rather than the 1/0 branch used for flags elsewhere. Their CSV cells
            ' therefore hold whatever text ToString gives for each field.
            ControlNames.Add("SecureBinaryEnabled")
            CaptionNames.Add("Secure Binary Ports (TLS)")
            ControlValues.Add(OASNetwork.SecureBinaryEnabled)
            If FromCSVExport Then
                csv_header &= "Secure Binary Ports (TLS)" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASNetwork.SecureBinaryEnabled.ToString)
                csv_values &= CSVDelimiter
            End If

            ' The exposed names SecureBinaryPort and SecureBinaryBackupPort read
            ' OASNetwork.SecureTCPPortNumber and OASNetwork.SecureBackupPortNumber. The field
            ' names and the exposed strings differ, so a rename of one does not imply a rename of
            ' the other.
            ControlNames.Add("SecureBinaryPort")
            CaptionNames.Add("Secure Binary Port (TLS)")
            ControlValues.Add(OASNetwork.SecureTCPPortNumber)
            If FromCSVExport Then
                csv_header &= "Secure Binary Port (TLS)" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASNetwork.SecureTCPPortNumber.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("SecureBinaryBackupPort")
            CaptionNames.Add("Secure Binary Backup Port (TLS)")
            ControlValues.Add(OASNetwork.SecureBackupPortNumber)
            If FromCSVExport Then
                csv_header &= "Secure Binary Backup Port (TLS)" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASNetwork.SecureBackupPortNumber.ToString)
                csv_values &= CSVDelimiter
            End If

            ' This option is exposed as SecureBinaryRequireMTLS but read from
            ' OASNetwork.SecureBinaryMTLS.
            ControlNames.Add("SecureBinaryRequireMTLS")
            CaptionNames.Add("Require Mutual TLS (OAS-to-OAS)")
            ControlValues.Add(OASNetwork.SecureBinaryMTLS)
            If FromCSVExport Then
                csv_header &= "Require Mutual TLS (OAS-to-OAS)" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASNetwork.SecureBinaryMTLS.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RequireSecureBinary")
            CaptionNames.Add("Require Secure Binary (Disable Plaintext)")
            ControlValues.Add(OASNetwork.RequireSecureBinary)
            If FromCSVExport Then
                csv_header &= "Require Secure Binary (Disable Plaintext)" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASNetwork.RequireSecureBinary.ToString)
                csv_values &= CSVDelimiter
            End If

            ' For MCP, the enable and require flags come from OASNetwork and use the ToString
            ' conversion. The port between them is a member of this class.
            ControlNames.Add("SecureMcpEnabled")
            CaptionNames.Add("Secure MCP (TLS)")
            ControlValues.Add(OASNetwork.SecureMcpEnabled)
            If FromCSVExport Then
                csv_header &= "Secure MCP (TLS)" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASNetwork.SecureMcpEnabled.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("SecureMcpPort")
            CaptionNames.Add("Secure MCP Port (TLS)")
            ControlValues.Add(SecureMcpPort)
            If FromCSVExport Then
                csv_header &= "Secure MCP Port (TLS)" & CSVDelimiter
                csv_values &= FullConvertForExcel(SecureMcpPort.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RequireSecureMCP")
            CaptionNames.Add("Require Secure MCP (Disable Plaintext)")
            ControlValues.Add(OASNetwork.RequireSecureMCP)
            If FromCSVExport Then
                csv_header &= "Require Secure MCP (Disable Plaintext)" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASNetwork.RequireSecureMCP.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RequireSecureREST")
            CaptionNames.Add("Require Secure REST (Disable Plaintext)")
            ControlValues.Add(OASNetwork.RequireSecureREST)
            If FromCSVExport Then
                csv_header &= "Require Secure REST (Disable Plaintext)" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASNetwork.RequireSecureREST.ToString)
                csv_values &= CSVDelimiter
            End If

            ' Unlike the secure transport settings above, RESTWebUseSSL goes through the 1/0
            ' branch in the CSV.
            ControlNames.Add("RESTWebUseSSL")
            CaptionNames.Add("Enable SSL for REST Web")
            ControlValues.Add(RESTWebUseSSL)
            If FromCSVExport Then
                csv_header &= "Enable SSL for REST Web" & CSVDelimiter
                If RESTWebUseSSL Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' This collects certificate descriptions for the REST web certificate picker built in
            ' the Version 2 conversion. The list stays empty off Windows and is never added to the
            ' three option lists itself.
            Dim CertificateNames As New List(Of String)
            If OASSystem.WinOS Then
                ' Two LocalMachine stores are read. The constructor given only a location opens
                ' the Personal (My) store, and the second store is opened by the name WebHosting.
                Dim listCertificateStores As New List(Of X509Store)
                listCertificateStores.Add(New X509Store(StoreLocation.LocalMachine))
                listCertificateStores.Add(New X509Store("WebHosting", StoreLocation.LocalMachine))

                ' An exception from Open, or from enumerating a store, is not caught inside this
                ' loop. It reaches the outer Catch, whose message then names RESTWebUseSSL, the
                ' last option added before this point.
                For Each certStore As X509Store In listCertificateStores
                    If certStore IsNot Nothing Then
                        ' The store is opened read-only, so listing its certificates does not
                        ' change it.
                        certStore.Open(OpenFlags.ReadOnly)

                        For Each certificate As X509Certificate2 In certStore.Certificates
                            ' Each certificate is wrapped separately, so one that fails while its
                            ' properties are read is skipped and the rest still appear.
                            Try
                                ' Each entry is stored as subject||issuer||thumbprint with every
                                ' CN= removed. For example, subject CN=host01 and issuer CN=RootCA
                                ' with thumbprint ABCD give host01||RootCA||ABCD. A certificate
                                ' present in both stores is added twice.
                                Dim cert_value As String = String.Format("{0}||{1}||{2}",
                                                                         certificate.Subject.Replace("CN=", ""),
                                                                         certificate.Issuer.Replace("CN=", ""),
                                                                         certificate.Thumbprint)
                                CertificateNames.Add(cert_value)
                            Catch
                            End Try
                        Next

                        certStore.Close()
                    End If
                Next


                ' The list value is the stored certificate identifier. In the Version 2 path it is
                ' compared with the thumbprint part of each collected entry to choose the selected
                ' item, so a match needs the same text as X509Certificate2.Thumbprint gives.
                ControlNames.Add("RESTWebCertWin")
                CaptionNames.Add("REST Web Windows Certificate")
                ControlValues.Add(RESTWebCertWin)
                If FromCSVExport Then
                    csv_header &= "REST Web Windows Certificate" & CSVDelimiter
                    csv_values &= FullConvertForExcel(RESTWebCertWin)
                    csv_values &= CSVDelimiter
                End If

            End If
            ' This is a separate test, not an Else. On Linux a certificate file path is reported
            ' instead of a Windows store selection, and if neither platform flag is set, neither
            ' entry appears.
            If OASSystem.LinuxOS Then
                ControlNames.Add("RESTWebCertFile")
                CaptionNames.Add("REST Web Certificate File")
                ControlValues.Add(RESTWebCertFile)
                If FromCSVExport Then
                    csv_header &= "REST Web Certificate File" & CSVDelimiter
                    csv_values &= FullConvertForExcel(RESTWebCertFile)
                    csv_values &= CSVDelimiter
                End If
            End If

            ' The MCP plain port and the classic TCP enable flag belong to this class.
            ' EnableClassicTCP is exported as 1 or 0.
            ControlNames.Add("MCPPortNumber")
            CaptionNames.Add("MCP Port Number")
            ControlValues.Add(MCPPortNumber)
            If FromCSVExport Then
                csv_header &= "MCP Port Number" & CSVDelimiter
                csv_values &= FullConvertForExcel(MCPPortNumber.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("EnableClassicTCP")
            CaptionNames.Add("Enable Classic TCP")
            ControlValues.Add(EnableClassicTCP)
            If FromCSVExport Then
                csv_header &= "Enable Classic TCP" & CSVDelimiter
                If EnableClassicTCP Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' The captions give these units: client packet rate in milliseconds, web HMI and REST
            ' API session timeouts in minutes. The websocket rate, maximum request size and remote
            ' tag timeout have no unit in their captions.
            ControlNames.Add("ClientPacketRate")
            CaptionNames.Add("Client Packet Rate Milliseconds")
            ControlValues.Add(ClientPacketRate)
            If FromCSVExport Then
                csv_header &= "Client Packet Rate Milliseconds" & CSVDelimiter
                csv_values &= FullConvertForExcel(ClientPacketRate.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("WebsocketUpdateRate")
            CaptionNames.Add("Websocket Update Rate")
            ControlValues.Add(WebsocketUpdateRate)
            If FromCSVExport Then
                csv_header &= "Websocket Update Rate" & CSVDelimiter
                csv_values &= FullConvertForExcel(WebsocketUpdateRate.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("WebHMI_WCF_HTTP_MaxRequestSize")
            CaptionNames.Add("Web HMI HTTP Max Request Size")
            ControlValues.Add(WebHMI_WCF_HTTP_MaxRequestSize)
            If FromCSVExport Then
                csv_header &= "Web HMI HTTP Max Request Size" & CSVDelimiter
                csv_values &= FullConvertForExcel(WebHMI_WCF_HTTP_MaxRequestSize.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("WebHMISessionTimeout")
            CaptionNames.Add("Web HMI Session Timeout Minutes")
            ControlValues.Add(WebHMISessionTimeout)
            If FromCSVExport Then
                csv_header &= "Web HMI Session Timeout Minutes" & CSVDelimiter
                csv_values &= FullConvertForExcel(WebHMISessionTimeout.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RESTAPISessionTimeout")
            CaptionNames.Add("REST API Session Timeout Minutes")
            ControlValues.Add(RESTAPISessionTimeout)
            If FromCSVExport Then
                csv_header &= "REST API Session Timeout Minutes" & CSVDelimiter
                csv_values &= FullConvertForExcel(RESTAPISessionTimeout.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("WebRESTRemoteTagTimeout")
            CaptionNames.Add("Web REST Remote Tag Timeout")
            ControlValues.Add(WebRESTRemoteTagTimeout)
            If FromCSVExport Then
                csv_header &= "Web REST Remote Tag Timeout" & CSVDelimiter
                csv_values &= FullConvertForExcel(WebRESTRemoteTagTimeout.ToString)
                csv_values &= CSVDelimiter
            End If

            ' The node names are copied from OASNetwork.BrowseNetworkNodes into a local list and
            ' sorted with the default string comparer. The returned value is therefore an ordered
            ' copy, not the source collection.
            ControlNames.Add("BrowseNetworkNodes")
            CaptionNames.Add("Browse Network Nodes")
            Dim nodenames As New List(Of String)
            For Each nodename As String In OASNetwork.BrowseNetworkNodes
                nodenames.Add(nodename)
            Next
            ' Sorting is only requested when there is something to sort. An empty source gives an
            ' empty array and an empty CSV cell.
            If nodenames.Count > 0 Then
                nodenames.Sort()
            End If
            ' The value here is a String array, not a single string as for most entries, and the
            ' Version 2 step passes it on unchanged as PropValue.
            ControlValues.Add(nodenames.ToArray)
            If FromCSVExport Then
                csv_header &= "Browse Network Nodes" & CSVDelimiter
                ' The CSV cell joins the sorted names with ::, so NodeB and NodeA give
                ' NodeA::NodeB. The separator is added only once the text is non-empty, which
                ' keeps it from appearing at the start.
                Dim namedelimited As String = ""
                For Each nodename As String In nodenames
                    If namedelimited <> "" Then
                        namedelimited &= "::"
                    End If
                    namedelimited &= nodename
                Next
                csv_values &= FullConvertForExcel(namedelimited)
                csv_values &= CSVDelimiter
            End If

            ' The exposed name says DisableRemoteSCADAHosting while the caption speaks of
            ' restricting servers. The flag itself comes from OASLDC.
            ControlNames.Add("DisableRemoteSCADAHosting")
            CaptionNames.Add("Restrict Live Data Cloud Servers")
            ControlValues.Add(OASLDC.DisableRemoteSCADAHosting)
            If FromCSVExport Then
                csv_header &= "Restrict Live Data Cloud Servers" & CSVDelimiter
                If OASLDC.DisableRemoteSCADAHosting Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("AllowedRemoteSCADAHostingNames")
            CaptionNames.Add("Allowed Live Data Cloud Servers")
            ' The same list is reused here. Clearing it does not change the entry already added
            ' for the browse nodes, because that value is the separate array made by ToArray.
            nodenames.Clear()
            ' The dictionary is locked only while its keys are copied out, so sorting and CSV
            ' joining run outside the lock on the copy. Other code that takes the same lock cannot
            ' change the dictionary during the enumeration.
            SyncLock OASLDC.AllowedRemoteSCADAHostingNames
                For Each nodename As KeyValuePair(Of String, Object) In OASLDC.AllowedRemoteSCADAHostingNames
                    nodenames.Add(nodename.Key)
                Next
            End SyncLock
            If nodenames.Count > 0 Then
                nodenames.Sort()
            End If
            ' Only the dictionary's keys are reported. The values stored against those keys are
            ' not part of the output.
            ControlValues.Add(nodenames.ToArray)
            If FromCSVExport Then
                csv_header &= "Allowed Live Data Cloud Servers" & CSVDelimiter
                Dim namedelimited As String = ""
                For Each nodename As String In nodenames
                    If namedelimited <> "" Then
                        namedelimited &= "::"
                    End If
                    namedelimited &= nodename
                Next
                csv_values &= FullConvertForExcel(namedelimited)
                csv_values &= CSVDelimiter
            End If

            ' The client-side ports and the watchdog rate (in seconds) are members of this class,
            ' separate from the OASNetwork ports earlier.
            ControlNames.Add("ClientTCPPortNumber")
            CaptionNames.Add("Client TCP Port Number")
            ControlValues.Add(ClientTCPPortNumber)
            If FromCSVExport Then
                csv_header &= "Client TCP Port Number" & CSVDelimiter
                csv_values &= FullConvertForExcel(ClientTCPPortNumber.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("ClientBackupPortNumber")
            CaptionNames.Add("Client Backup Port Number")
            ControlValues.Add(ClientBackupPortNumber)
            If FromCSVExport Then
                csv_header &= "Client Backup Port Number" & CSVDelimiter
                csv_values &= FullConvertForExcel(ClientBackupPortNumber.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("ClientWatchDogRate")
            CaptionNames.Add("Client Watchdog Rate Seconds")
            ControlValues.Add(ClientWatchDogRate)
            If FromCSVExport Then
                csv_header &= "Client Watchdog Rate Seconds" & CSVDelimiter
                csv_values &= FullConvertForExcel(ClientWatchDogRate.ToString)
                csv_values &= CSVDelimiter
            End If

            ' This flag is exported as 1 or 0 like the other plain switches.
            ControlNames.Add("HoldLastGoodValueOnNetworkTags")
            CaptionNames.Add("Hold Last Good Value On Network Tags")
            ControlValues.Add(HoldLastGoodValueOnNetworkTags)
            If FromCSVExport Then
                csv_header &= "Hold Last Good Value On Network Tags" & CSVDelimiter
                If HoldLastGoodValueOnNetworkTags Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' The service account name is free text and passes through FullConvertForExcel.
            ControlNames.Add("ServiceUserName")
            CaptionNames.Add("Service User Name")
            ControlValues.Add(ServiceUserName)
            If FromCSVExport Then
                csv_header &= "Service User Name" & CSVDelimiter
                csv_values &= FullConvertForExcel(ServiceUserName)
                csv_values &= CSVDelimiter
            End If

            ' The service password is stored encrypted and decrypted here with ClassSecEncrypt.
            ' The list value and the CSV cell both carry the decrypted text, not the stored form.
            ControlNames.Add("EncryptedServicePassword")
            CaptionNames.Add("Service Password")
            Dim decryptedservicepassword As String = ""
            ' An empty stored value skips decryption entirely and yields an empty string, so
            ' DecryptData is never called with empty input.
            If EncryptedServicePassword <> "" Then
                Dim csecurity As New ClassSecEncrypt("SERVICE_PASSWORD_KEY_PLACEHOLDER")
                decryptedservicepassword = csecurity.DecryptData(EncryptedServicePassword)
            End If
            ControlValues.Add(decryptedservicepassword)
            If FromCSVExport Then
                csv_header &= "Service Password" & CSVDelimiter
                csv_values &= FullConvertForExcel(decryptedservicepassword)
                csv_values &= CSVDelimiter
            End If

            ' The MQTT broker options follow. Flags use the 1/0 branch, while the ID, ports and
            ' message limits are written as text.
            ControlNames.Add("OASMQTTBrokerEnable")
            CaptionNames.Add("OAS MQTT Broker Enable")
            ControlValues.Add(OASMQTTBrokerEnable)
            If FromCSVExport Then
                csv_header &= "OAS MQTT Broker Enable" & CSVDelimiter
                If OASMQTTBrokerEnable Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("OASMQTTBrokerEnableTags")
            CaptionNames.Add("OAS MQTT Broker Enable Tags")
            ControlValues.Add(OASMQTTBrokerEnableTags)
            If FromCSVExport Then
                csv_header &= "OAS MQTT Broker Enable Tags" & CSVDelimiter
                If OASMQTTBrokerEnableTags Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' The broker ID is free text. The plain and SSL port numbers that follow are exported
            ' as decimal text.
            ControlNames.Add("OASMQTTBrokerID")
            CaptionNames.Add("OAS MQTT Broker ID")
            ControlValues.Add(OASMQTTBrokerID)
            If FromCSVExport Then
                csv_header &= "OAS MQTT Broker ID" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASMQTTBrokerID)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("OASMQTTBrokerPortNumber")
            CaptionNames.Add("OAS MQTT Broker Port Number")
            ControlValues.Add(OASMQTTBrokerPortNumber)
            If FromCSVExport Then
                csv_header &= "OAS MQTT Broker Port Number" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASMQTTBrokerPortNumber.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("OASMQTTBrokerSSLPortNumber")
            CaptionNames.Add("OAS MQTT Broker SSL Port Number")
            ControlValues.Add(OASMQTTBrokerSSLPortNumber)
            If FromCSVExport Then
                csv_header &= "OAS MQTT Broker SSL Port Number" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASMQTTBrokerSSLPortNumber.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("OASMQTTBrokerEnableSSL")
            CaptionNames.Add("OAS MQTT Broker Enable SSL")
            ControlValues.Add(OASMQTTBrokerEnableSSL)
            If FromCSVExport Then
                csv_header &= "OAS MQTT Broker Enable SSL" & CSVDelimiter
                If OASMQTTBrokerEnableSSL Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' OASMQTTBrokerRetain appears in the CSV and in the raw lists, but the Version 2
            ' conversion skips it by name.
            ControlNames.Add("OASMQTTBrokerRetain")
            CaptionNames.Add("OAS MQTT Broker Retain")
            ControlValues.Add(OASMQTTBrokerRetain)
            If FromCSVExport Then
                csv_header &= "OAS MQTT Broker Retain" & CSVDelimiter
                If OASMQTTBrokerRetain Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' The disable-retain flag is kept as a separate entry from the retain flag, and it
            ' does reach the Version 2 output.
            ControlNames.Add("OASMQTTBrokerDisableRetain")
            CaptionNames.Add("OAS MQTT Broker Disable Retain")
            ControlValues.Add(OASMQTTBrokerDisableRetain)
            If FromCSVExport Then
                csv_header &= "OAS MQTT Broker Disable Retain" & CSVDelimiter
                If OASMQTTBrokerDisableRetain Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' The pending-message limit is a number, and the automatic sizing flag that follows is
            ' a 1/0 switch.
            ControlNames.Add("OASMQTTBrokerMaxPendingMessages")
            CaptionNames.Add("OAS MQTT Broker Max Pending Messages")
            ControlValues.Add(OASMQTTBrokerMaxPendingMessages)
            If FromCSVExport Then
                csv_header &= "OAS MQTT Broker Max Pending Messages" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASMQTTBrokerMaxPendingMessages.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("OASMQTTBrokerAutoSizePendingMessages")
            CaptionNames.Add("OAS MQTT Broker Auto Size Pending Messages")
            ControlValues.Add(OASMQTTBrokerAutoSizePendingMessages)
            If FromCSVExport Then
                csv_header &= "OAS MQTT Broker Auto Size Pending Messages" & CSVDelimiter
                If OASMQTTBrokerAutoSizePendingMessages Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("OASMQTTBrokerGroupMaxTagsPerMessage")
            CaptionNames.Add("OAS MQTT Broker Group Max Tags Per Message")
            ControlValues.Add(OASMQTTBrokerGroupMaxTagsPerMessage)
            If FromCSVExport Then
                csv_header &= "OAS MQTT Broker Group Max Tags Per Message" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASMQTTBrokerGroupMaxTagsPerMessage.ToString)
                csv_values &= CSVDelimiter
            End If

            ' The name MQTTCertFile is captioned as the private key file, not as a certificate
            ' file.
            ControlNames.Add("MQTTCertFile")
            CaptionNames.Add("MQTT Private Key File")
            ControlValues.Add(MQTTCertFile)
            If FromCSVExport Then
                csv_header &= "MQTT Private Key File" & CSVDelimiter
                csv_values &= FullConvertForExcel(MQTTCertFile)
                csv_values &= CSVDelimiter
            End If

            ' This key password, and the client password below, are returned and exported exactly
            ' as their fields hold them. Unlike the service password, there is no decryption step
            ' here.
            ControlNames.Add("MQTTPrivateKeyPassword")
            CaptionNames.Add("MQTT Private Key Password")
            ControlValues.Add(MQTTPrivateKeyPassword)
            If FromCSVExport Then
                csv_header &= "MQTT Private Key Password" & CSVDelimiter
                csv_values &= FullConvertForExcel(MQTTPrivateKeyPassword)
                csv_values &= CSVDelimiter
            End If

            ' This adds every oBIX server option except the last, using the name and label arrays
            ' at the same index; with five names, indices 0 to 3 are added. With one name or none,
            ' the upper bound is below zero and nothing is added. Values come from
            ' GetoBIXServerOption and CSV cells from oBIXServerOptionCSV, both keyed by option
            ' name.
            For c = 0 To oBIXServerOptionNames.Length - 2  'list all but last option
                Dim option_name As String = oBIXServerOptionNames(c)
                ControlNames.Add(option_name)
                CaptionNames.Add(oBIXServerOptionLabels(c))
                ControlValues.Add(GetoBIXServerOption(option_name))
                If FromCSVExport Then
                    ' The header uses the label at the same index. oBIXServerOptionLabels must
                    ' therefore hold at least one fewer entry than the names array.
                    csv_header &= oBIXServerOptionLabels(c)
                    csv_header &= CSVDelimiter

                    csv_values &= oBIXServerOptionCSV(option_name)
                    csv_values &= CSVDelimiter
                End If
            Next

            ' The client credentials are returned as plain fields, each passed through
            ' FullConvertForExcel for the CSV.
            ControlNames.Add("MQTTClientUsername")
            CaptionNames.Add("MQTT Client Username")
            ControlValues.Add(MQTTClientUsername)
            If FromCSVExport Then
                csv_header &= "MQTT Client Username" & CSVDelimiter
                csv_values &= FullConvertForExcel(MQTTClientUsername)
                csv_values &= CSVDelimiter
            End If
            ControlNames.Add("MQTTClientPassword")
            CaptionNames.Add("MQTT Client Password")
            ControlValues.Add(MQTTClientPassword)
            If FromCSVExport Then
                csv_header &= "MQTT Client Password" & CSVDelimiter
                csv_values &= FullConvertForExcel(MQTTClientPassword)
                csv_values &= CSVDelimiter
            End If


            ' Topic aliases are added only to the three lists. This option has no CSV column, so
            ' it appears in the list outputs but not in an export.
            ControlNames.Add("MQTTBrokerTopicAliases")
            CaptionNames.Add("MQTT Broker Topic Aliases")
            ' Declared outside the lock so that it stays in scope for the whole block. It is sized
            ' inside the lock.
            Dim aliases_array() As String
            ' The array is built under a lock on MQTTBrokerTopicAliases, so the length read and
            ' the copy see one state of MQTTBroker_Topics_And_Tags for writers that take the same
            ' lock. The value is added to ControlValues inside the lock, once the array is
            ' complete.
            SyncLock MQTTBrokerTopicAliases
                ' There are two slots per entry, filled with the tag then the alias: entries (T1,
                ' A1) and (T2, A2) give the four-element array T1, A1, T2, A2. With no entries the
                ' bound is -1, ReDim produces an empty array, and the If below skips the copy.
                ReDim aliases_array((MQTTBroker_Topics_And_Tags.GetLength(0) * 2) - 1)
                If aliases_array.GetLength(0) > 0 Then
                    Dim aaindex As Integer = 0
                    ' aaindex moves forward two places per entry, so after the loop it equals the
                    ' array length. Each tag sits at an even index and its alias at the following
                    ' odd index.
                    For x = 0 To MQTTBroker_Topics_And_Tags.GetLength(0) - 1
                        aliases_array(aaindex) = MQTTBroker_Topics_And_Tags(x).TagName
                        aaindex += 1
                        aliases_array(aaindex) = MQTTBroker_Topics_And_Tags(x).AliasName
                        aaindex += 1
                    Next
                End If
                ' The flat array is the value for this option. A reader must take the elements in
                ' pairs to rebuild tag-to-alias mappings.
                ControlValues.Add(aliases_array)
            End SyncLock

            ' The OPC UA browse options are three 1/0 flags, followed by the maximum publishing
            ' interval as a number.
            ControlNames.Add("OPCUABrowseVariables")
            CaptionNames.Add("Browse OPC UA Variables")
            ControlValues.Add(OPCUABrowseVariables)
            If FromCSVExport Then
                csv_header &= "Browse OPC UA Variables" & CSVDelimiter
                If OPCUABrowseVariables Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("OPCUABrowseValueOnly")
            CaptionNames.Add("OPC UA Browse Value Only")
            ControlValues.Add(OPCUABrowseValueOnly)
            If FromCSVExport Then
                csv_header &= "OPC UA Browse Value Only" & CSVDelimiter
                If OPCUABrowseValueOnly Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("OPCUABrowseDirect")
            CaptionNames.Add("Direct OPC UA Browse (fast)")
            ControlValues.Add(OPCUABrowseDirect)
            If FromCSVExport Then
                csv_header &= "Direct OPC UA Browse (fast)" & CSVDelimiter
                If OPCUABrowseDirect Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("OPCUAMaxPublishingInterval")
            CaptionNames.Add("OPC UA Max Publishing Interval")
            ControlValues.Add(OPCUAMaxPublishingInterval)
            If FromCSVExport Then
                csv_header &= "OPC UA Max Publishing Interval" & CSVDelimiter
                csv_values &= FullConvertForExcel(OPCUAMaxPublishingInterval.ToString)
                csv_values &= CSVDelimiter
            End If

            ' This is a classic OPC workaround switch, exported as 1 or 0. The watchdog rate that
            ' follows is in seconds, according to its caption.
            ControlNames.Add("ClassicRSLinxFix")
            CaptionNames.Add("Enable Classic OPC RSLinx Fix")
            ControlValues.Add(ClassicRSLinxFix)
            If FromCSVExport Then
                csv_header &= "Enable Classic OPC RSLinx Fix" & CSVDelimiter
                If ClassicRSLinxFix Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("OPCServerWatchDogRate")
            CaptionNames.Add("OPC Watchdog Rate Seconds")
            ControlValues.Add(OPCServerWatchDogRate)
            If FromCSVExport Then
                csv_header &= "OPC Watchdog Rate Seconds" & CSVDelimiter
                csv_values &= FullConvertForExcel(OPCServerWatchDogRate.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("TimeStampFromOPC")
            CaptionNames.Add("Timestamp From OPC Servers")
            ControlValues.Add(TimeStampFromOPC)
            If FromCSVExport Then
                csv_header &= "Timestamp From OPC Servers" & CSVDelimiter
                If TimeStampFromOPC Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' The read-after-write flag is paired with its delay in seconds. The delay is reported
            ' whether or not the flag is set.
            ControlNames.Add("ReadValuesAfterWrite")
            CaptionNames.Add("Read Classic OPC Item After Write")
            ControlValues.Add(ReadValuesAfterWrite)
            If FromCSVExport Then
                csv_header &= "Read Classic OPC Item After Write" & CSVDelimiter
                If ReadValuesAfterWrite Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("ReadValuesAfterWriteTimeDelay")
            CaptionNames.Add("Read Classic OPC Item After Write Time Delay Seconds")
            ControlValues.Add(ReadValuesAfterWriteTimeDelay)
            If FromCSVExport Then
                csv_header &= "Read Classic OPC Item After Write Time Delay Seconds" & CSVDelimiter
                csv_values &= FullConvertForExcel(ReadValuesAfterWriteTimeDelay.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("WaitForDeviceReadAndWriteCallbacks")
            CaptionNames.Add("Wait for Device Read and Write Callbacks Classic OPC")
            ControlValues.Add(WaitForDeviceReadAndWriteCallbacks)
            If FromCSVExport Then
                csv_header &= "Wait for Device Read and Write Callbacks Classic OPC" & CSVDelimiter
                If WaitForDeviceReadAndWriteCallbacks Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' Both classic OPC switches here are plain 1/0 flags.
            ControlNames.Add("IgnoreOPCQualityFlags")
            CaptionNames.Add("Ignore Classic OPC Quality Flags")
            ControlValues.Add(IgnoreOPCQualityFlags)
            If FromCSVExport Then
                csv_header &= "Ignore Classic OPC Quality Flags" & CSVDelimiter
                If IgnoreOPCQualityFlags Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' The value is a two-element Object array holding two String arrays of equal length.
            ' Element 0 holds the primary server names and element 1 the matching secondary names,
            ' paired by index.
            ControlNames.Add("OPCServerFailOver")
            CaptionNames.Add("OPC Server Fail Over")
            ' These two lists are filled together inside the lock below, so their counts always
            ' match. The CSV loop depends on that when it indexes both lists with the same c.
            Dim FailOverPrimaryServer As New List(Of String)
            Dim FailOverSecondaryServer As New List(Of String)
            SyncLock OPCServerFailOver
                ' The keys are copied and sorted first, then each key's value is looked up. Both
                ' arrays therefore come out in key order rather than in dictionary order.
                Dim serverNames As New List(Of Object)
                For Each server As KeyValuePair(Of String, Object) In OPCServerFailOver
                    serverNames.Add(server.Key)
                Next
                ' A single key needs no sorting, so Sort runs only when there are two or more.
                If serverNames.Count > 1 Then
                    serverNames.Sort()
                End If
                For Each server As String In serverNames
                    If OPCServerFailOver.ContainsKey(server) Then
                        FailOverPrimaryServer.Add(server)
                        ' CStr turns the stored Object into the secondary name, and a Nothing
                        ' value becomes an empty string. A value that cannot be converted throws,
                        ' and the outer Catch then names OPCServerFailOver.
                        FailOverSecondaryServer.Add(CStr(OPCServerFailOver(server)))
                    End If
                Next
            End SyncLock
            ' Declared with upper bound 1, so it has exactly two slots: primaries in 0 and
            ' secondaries in 1.
            Dim arrayObject(1) As Object
            arrayObject(0) = FailOverPrimaryServer.ToArray
            arrayObject(1) = FailOverSecondaryServer.ToArray
            ControlValues.Add(arrayObject)
            If FromCSVExport Then
                csv_header &= "OPC Server Fail Over" & CSVDelimiter
                Dim failover As String = ""
                ' Each pair is written as primary;;secondary, and the pairs are joined with ::.
                ' For example, OPCA backed by OPCB and OPCC backed by OPCD give
                ' OPCA;;OPCB::OPCC;;OPCD.
                For c = 0 To FailOverPrimaryServer.Count - 1
                    If failover <> "" Then
                        failover &= "::"
                    End If
                    failover &= FailOverPrimaryServer(c) & ";;" & FailOverSecondaryServer(c)
                Next
                csv_values &= FullConvertForExcel(failover)
                csv_values &= CSVDelimiter
            End If

            ' Timestamp options follow: a UTC flag, an ISO 8601 flag, then two flag-and-format
            ' pairs.
            ControlNames.Add("TimeStampIsUTC")
            CaptionNames.Add("Timestamps UTC")
            ControlValues.Add(TimeStampIsUTC)
            If FromCSVExport Then
                csv_header &= "Timestamps UTC" & CSVDelimiter
                If TimeStampIsUTC Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("UTCDateTimeStringAsISO8601")
            CaptionNames.Add("UTC Date Time String as ISO8601")
            ControlValues.Add(UTCDateTimeStringAsISO8601)
            If FromCSVExport Then
                csv_header &= "UTC Date Time String as ISO8601" & CSVDelimiter
                If UTCDateTimeStringAsISO8601 Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' CustomTimestampString is treated as an on/off switch. The format text it enables is
            ' the TimestampStringFormat entry that follows, and the date-time pair below works the
            ' same way.
            ControlNames.Add("CustomTimestampString")
            CaptionNames.Add("Custom Timestamp String")
            ControlValues.Add(CustomTimestampString)
            If FromCSVExport Then
                csv_header &= "Custom Timestamp String" & CSVDelimiter
                If CustomTimestampString Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("TimestampStringFormat")
            CaptionNames.Add("Timestamp String Format")
            ControlValues.Add(TimestampStringFormat)
            If FromCSVExport Then
                csv_header &= "Timestamp String Format" & CSVDelimiter
                csv_values &= FullConvertForExcel(TimestampStringFormat)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("CustomDateTimeString")
            CaptionNames.Add("Custom Date Time String")
            ControlValues.Add(CustomDateTimeString)
            If FromCSVExport Then
                csv_header &= "Custom Date Time String" & CSVDelimiter
                If CustomDateTimeString Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("DateTimeStringFormat")
            CaptionNames.Add("Date Time String Format")
            ControlValues.Add(DateTimeStringFormat)
            If FromCSVExport Then
                csv_header &= "Date Time String Format" & CSVDelimiter
                csv_values &= FullConvertForExcel(DateTimeStringFormat)
                csv_values &= CSVDelimiter
            End If

            ' Disk buffering covers both data log and alarm log records. The flag and path come
            ' from OASStoreAndForward, while the limit flag and its hours are members of this
            ' class.
            ControlNames.Add("StoreDataLogBufferToDisk")
            CaptionNames.Add("Store Data Log and Alarm Log Buffer To Disk")
            ControlValues.Add(OASStoreAndForward.StoreDataLogBufferToDisk)
            If FromCSVExport Then
                csv_header &= "Store Data Log and Alarm Log Buffer To Disk" & CSVDelimiter
                If OASStoreAndForward.StoreDataLogBufferToDisk Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("StoreDataLogBufferPath")
            CaptionNames.Add("Store Data Log and Alarm Log Buffer Path")
            ControlValues.Add(OASStoreAndForward.StoreDataLogBufferPath)
            If FromCSVExport Then
                csv_header &= "Store Data Log and Alarm Log Buffer Path" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASStoreAndForward.StoreDataLogBufferPath)
                csv_values &= CSVDelimiter
            End If

            ' The limit flag and the hour count are reported separately, and the hours are
            ' exported even when the limit is off.
            ControlNames.Add("LimitDiskBuffering")
            CaptionNames.Add("Limit Data Log Buffer")
            ControlValues.Add(LimitDiskBuffering)
            If FromCSVExport Then
                csv_header &= "Limit Data Log Buffer" & CSVDelimiter
                If LimitDiskBuffering Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LimitDiskBufferingTime")
            CaptionNames.Add("Limit Data Log Buffer Hours")
            ControlValues.Add(LimitDiskBufferingTime)
            If FromCSVExport Then
                csv_header &= "Limit Data Log Buffer Hours" & CSVDelimiter
                csv_values &= FullConvertForExcel(LimitDiskBufferingTime.ToString)
                csv_values &= CSVDelimiter
            End If

            ' Both buffering switches here are 1/0 flags, one for remote publish data and one for
            ' logging data when a remote service shuts down.
            ControlNames.Add("BufferDriverIoTPublish")
            CaptionNames.Add("Buffer Data for Remote IoT Publish")
            ControlValues.Add(BufferDriverIoTPublish)
            If FromCSVExport Then
                csv_header &= "Buffer Data for Remote IoT Publish" & CSVDelimiter
                If BufferDriverIoTPublish Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("BufferLoggingDataOnRemoteServiceShutdown")
            CaptionNames.Add("Buffer Logging Data On Remote Service Shutdown")
            ControlValues.Add(BufferLoggingDataOnRemoteServiceShutdown)
            If FromCSVExport Then
                csv_header &= "Buffer Logging Data On Remote Service Shutdown" & CSVDelimiter
                If BufferLoggingDataOnRemoteServiceShutdown Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' These caps count records held in RAM, according to the captions: one for data
            ' logging and one for alarm logging.
            ControlNames.Add("MaximumDataLoggingRecords")
            CaptionNames.Add("Maximum Data Log Buffer Records in RAM")
            ControlValues.Add(MaximumDataLoggingRecords)
            If FromCSVExport Then
                csv_header &= "Maximum Data Log Buffer Records in RAM" & CSVDelimiter
                csv_values &= FullConvertForExcel(MaximumDataLoggingRecords.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("MaximumAlarmLoggingRecords")
            CaptionNames.Add("Maximum Alarm Log Buffer Records in RAM")
            ControlValues.Add(MaximumAlarmLoggingRecords)
            If FromCSVExport Then
                csv_header &= "Maximum Alarm Log Buffer Records in RAM" & CSVDelimiter
                csv_values &= FullConvertForExcel(MaximumAlarmLoggingRecords.ToString)
                csv_values &= CSVDelimiter
            End If

            ' The alarm behaviour switches follow, each exported as 1 or 0. RemoveOldAlarmsHours
            ' below is the first numeric alarm setting.
            ControlNames.Add("ClearHiAndLoAlarms")
            CaptionNames.Add("Clear Hi and Lo Alarms On HiHi and LoLo Active")
            ControlValues.Add(ClearHiAndLoAlarms)
            If FromCSVExport Then
                csv_header &= "Clear Hi and Lo Alarms On HiHi and LoLo Active" & CSVDelimiter
                If ClearHiAndLoAlarms Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("KeepAlarmsWhenDisabled")
            CaptionNames.Add("Keep Alarms When Disabled")
            ControlValues.Add(KeepAlarmsWhenDisabled)
            If FromCSVExport Then
                csv_header &= "Keep Alarms When Disabled" & CSVDelimiter
                If KeepAlarmsWhenDisabled Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("UpdateAlarmStatusWithoutAlarmTimeDelay")
            CaptionNames.Add("Update Alarm Status Without Alarm Time Delay")
            ControlValues.Add(UpdateAlarmStatusWithoutAlarmTimeDelay)
            If FromCSVExport Then
                csv_header &= "Update Alarm Status Without Alarm Time Delay" & CSVDelimiter
                If UpdateAlarmStatusWithoutAlarmTimeDelay Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("SetAlarmDateAndTimeWithTimeDelay")
            CaptionNames.Add("Set Alarm Date With Time Delay")
            ControlValues.Add(SetAlarmDateAndTimeWithTimeDelay)
            If FromCSVExport Then
                csv_header &= "Set Alarm Date With Time Delay" & CSVDelimiter
                If SetAlarmDateAndTimeWithTimeDelay Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RetainAllRealtimeAlarms")
            CaptionNames.Add("Retain All Realtime Alarms")
            ControlValues.Add(RetainAllRealtimeAlarms)
            If FromCSVExport Then
                csv_header &= "Retain All Realtime Alarms" & CSVDelimiter
                If RetainAllRealtimeAlarms Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If


            ' This age is in hours, while the start-up delay that follows is in seconds.
            ControlNames.Add("RemoveOldAlarmsHours")
            CaptionNames.Add("Remove Old Alarms Hours")
            ControlValues.Add(RemoveOldAlarmsHours)
            If FromCSVExport Then
                csv_header &= "Remove Old Alarms Hours" & CSVDelimiter
                csv_values &= FullConvertForExcel(RemoveOldAlarmsHours.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("DelayForAlarmLoggingAndNotification")
            CaptionNames.Add("Delay Processing Alarm Logging and Alarm Notification on Statup Seconds")
            ControlValues.Add(DelayForAlarmLoggingAndNotification)
            If FromCSVExport Then
                csv_header &= "Delay Processing Alarm Logging and Alarm Notification on Statup Seconds" & CSVDelimiter
                csv_values &= FullConvertForExcel(DelayForAlarmLoggingAndNotification.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RemoveCRLFFromAlarms")
            CaptionNames.Add("Remove Carriage Return and Line Feed from Alarm Text")
            ControlValues.Add(RemoveCRLFFromAlarms)
            If FromCSVExport Then
                csv_header &= "Remove Carriage Return and Line Feed from Alarm Text" & CSVDelimiter
                If RemoveCRLFFromAlarms Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' The operator-event flag is a 1/0 switch. The comment filter below is free text
            ' passed through FullConvertForExcel.
            ControlNames.Add("EnableAllWritesAsOperatorEvents")
            CaptionNames.Add("Enable All Writes as Operator Events")
            ControlValues.Add(EnableAllWritesAsOperatorEvents)
            If FromCSVExport Then
                csv_header &= "Enable All Writes as Operator Events" & CSVDelimiter
                If EnableAllWritesAsOperatorEvents Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RemoveAlarmsWithCommentContaining")
            CaptionNames.Add("Remove Alarms with Comment Containing")
            ControlValues.Add(RemoveAlarmsWithCommentContaining)
            If FromCSVExport Then
                csv_header &= "Remove Alarms with Comment Containing" & CSVDelimiter
                csv_values &= FullConvertForExcel(RemoveAlarmsWithCommentContaining)
                csv_values &= CSVDelimiter
            End If

            ' The name list is reused a third time, now for the nodes read from
            ' NetworkNodesToAckRedudantServices. It gets the same sort and :: joining as the
            ' browse nodes, under the exposed name RemoteServicesToAck.
            ControlNames.Add("RemoteServicesToAck")
            CaptionNames.Add("Remote Services To Acknowledge")
            nodenames.Clear()
            For Each nodename As String In NetworkNodesToAckRedudantServices
                nodenames.Add(nodename)
            Next
            If nodenames.Count > 0 Then
                nodenames.Sort()
            End If
            ControlValues.Add(nodenames.ToArray)

            If FromCSVExport Then
                csv_header &= "Remote Services To Acknowledge" & CSVDelimiter
                Dim namedelimited As String = ""
                For Each nodename As String In nodenames
                    If namedelimited <> "" Then
                        namedelimited &= "::"
                    End If
                    namedelimited &= nodename
                Next
                csv_values &= FullConvertForExcel(namedelimited)
                csv_values &= CSVDelimiter
            End If

            ' The OEM code is free text and is exported through FullConvertForExcel.
            ControlNames.Add("OEMCode")
            CaptionNames.Add("OEM Code")
            ControlValues.Add(OEMCode)
            If FromCSVExport Then
                csv_header &= "OEM Code" & CSVDelimiter
                csv_values &= FullConvertForExcel(OEMCode)
                csv_values &= CSVDelimiter
            End If

            ' Retained-state options come in groups of flag, file and frequency for values,
            ' time-on counts, totals, trends and alarms, each read from its own module. Shelved
            ' alarms have a flag only.
            ControlNames.Add("EnableRetainValuesFile")
            CaptionNames.Add("Retain Values")
            ControlValues.Add(OASRetainValues.EnableRetainValuesFile)
            If FromCSVExport Then
                csv_header &= "Retain Values" & CSVDelimiter
                If OASRetainValues.EnableRetainValuesFile Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' Shelved alarm retention is read from OASRetainShelves and sits between the
            ' retain-values flag and the retain-values file path.
            ControlNames.Add("EnableRetainShelvesFile")
            CaptionNames.Add("Retain Shelved Alarms")
            ControlValues.Add(OASRetainShelves.EnableRetainShelvesFile)
            If FromCSVExport Then
                csv_header &= "Retain Shelved Alarms" & CSVDelimiter
                If OASRetainShelves.EnableRetainShelvesFile Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RetainValuesFilePath")
            CaptionNames.Add("Retain Values File")
            ControlValues.Add(OASRetainValues.RetainValuesFilePath)
            If FromCSVExport Then
                csv_header &= "Retain Values File" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASRetainValues.RetainValuesFilePath)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RetainValuesFrequency")
            CaptionNames.Add("Retain Values Frequency")
            ControlValues.Add(OASRetainValues.RetainValuesFrequency)
            If FromCSVExport Then
                csv_header &= "Retain Values Frequency" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASRetainValues.RetainValuesFrequency.ToString)
                csv_values &= CSVDelimiter
            End If

            ' Time-on and count retention reads OASTimeOnAndCounts in the same flag, path,
            ' frequency order.
            ControlNames.Add("EnableTimeOnAndCountFile")
            CaptionNames.Add("Retain Time On And Counts")
            ControlValues.Add(OASTimeOnAndCounts.EnableTimeOnAndCountFile)
            If FromCSVExport Then
                csv_header &= "Retain Time On And Counts" & CSVDelimiter
                If OASTimeOnAndCounts.EnableTimeOnAndCountFile Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("TimeOnAndCountFilePath")
            CaptionNames.Add("Retain Time On And Counts File")
            ControlValues.Add(OASTimeOnAndCounts.TimeOnAndCountFilePath)
            If FromCSVExport Then
                csv_header &= "Retain Time On And Counts File" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASTimeOnAndCounts.TimeOnAndCountFilePath)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RetainTimeOnAndCountFrequency")
            CaptionNames.Add("Retain Time On And Counts Frequency")
            ControlValues.Add(OASTimeOnAndCounts.RetainTimeOnAndCountFrequency)
            If FromCSVExport Then
                csv_header &= "Retain Time On And Counts Frequency" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASTimeOnAndCounts.RetainTimeOnAndCountFrequency.ToString)
                csv_values &= CSVDelimiter
            End If

            ' Totals retention reads OASTotals. The trend and alarm groups below read OASTrends
            ' and OASAlarms.
            ControlNames.Add("EnableRetainTotals")
            CaptionNames.Add("Retain Totals")
            ControlValues.Add(OASTotals.EnableRetainTotals)
            If FromCSVExport Then
                csv_header &= "Retain Totals" & CSVDelimiter
                If OASTotals.EnableRetainTotals Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("TotalsFilePath")
            CaptionNames.Add("Retain Totals File")
            ControlValues.Add(OASTotals.TotalsFilePath)
            If FromCSVExport Then
                csv_header &= "Retain Totals File" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASTotals.TotalsFilePath)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RetainTotalsFrequency")
            CaptionNames.Add("Retain Totals Frequency")
            ControlValues.Add(OASTotals.RetainTotalsFrequency)
            If FromCSVExport Then
                csv_header &= "Retain Totals Frequency" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASTotals.RetainTotalsFrequency.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("EnableRetainTrendsFile")
            CaptionNames.Add("Retain Realtime Trending")
            ControlValues.Add(OASTrends.EnableRetainTrendsFile)
            If FromCSVExport Then
                csv_header &= "Retain Realtime Trending" & CSVDelimiter
                If OASTrends.EnableRetainTrendsFile Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RetainTrendsFilePath")
            CaptionNames.Add("Retain Realtime Trending File")
            ControlValues.Add(OASTrends.RetainTrendsFilePath)
            If FromCSVExport Then
                csv_header &= "Retain Realtime Trending File" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASTrends.RetainTrendsFilePath)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RetainTrendsFrequency")
            CaptionNames.Add("Retain Realtime Trending Frequency")
            ControlValues.Add(OASTrends.RetainTrendsFrequency)
            If FromCSVExport Then
                csv_header &= "Retain Realtime Trending Frequency" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASTrends.RetainTrendsFrequency.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("EnableRetainAlarmsFile")
            CaptionNames.Add("Retain Realtime Alarms")
            ControlValues.Add(OASAlarms.EnableRetainAlarmsFile)
            If FromCSVExport Then
                csv_header &= "Retain Realtime Alarms" & CSVDelimiter
                If OASAlarms.EnableRetainAlarmsFile Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RetainAlarmsFilePath")
            CaptionNames.Add("Retain Realtime Alarms File")
            ControlValues.Add(OASAlarms.RetainAlarmsFilePath)
            If FromCSVExport Then
                csv_header &= "Retain Realtime Alarms File" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASAlarms.RetainAlarmsFilePath)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RetainAlarmsFrequency")
            CaptionNames.Add("Retain Realtime Alarms Frequency")
            ControlValues.Add(OASAlarms.RetainAlarmsFrequency)
            If FromCSVExport Then
                csv_header &= "Retain Realtime Alarms Frequency" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASAlarms.RetainAlarmsFrequency.ToString)
                csv_values &= CSVDelimiter
            End If

            ' This saves the tag configuration when values are written. It is a 1/0 switch held by
            ' this class.
            ControlNames.Add("SaveTagConfigurationOnWriteToValues")
            CaptionNames.Add("Save Tag Configuration On Tag Write")
            ControlValues.Add(SaveTagConfigurationOnWriteToValues)
            If FromCSVExport Then
                csv_header &= "Save Tag Configuration On Tag Write" & CSVDelimiter
                If SaveTagConfigurationOnWriteToValues Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ' The history date format flag is exported as 1 or 0, and its format string follows as
            ' free text.
            ControlNames.Add("EnableHistoryDateFormat")
            CaptionNames.Add("Enable History Date Format")
            ControlValues.Add(EnableHistoryDateFormat)
            If FromCSVExport Then
                csv_header &= "Enable History Date Format" & CSVDelimiter
                If EnableHistoryDateFormat Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("HistoryDateFormat")
            CaptionNames.Add("History Date Format")
            ControlValues.Add(HistoryDateFormat)
            If FromCSVExport Then
                csv_header &= "History Date Format" & CSVDelimiter
                csv_values &= FullConvertForExcel(HistoryDateFormat)
                csv_values &= CSVDelimiter
            End If

            ' The cap on web alarm history records is a number held by this class.
            ControlNames.Add("MaxWebAlarmRecords")
            CaptionNames.Add("Maximum Web Alarm Records On History")
            ControlValues.Add(MaxWebAlarmRecords)
            If FromCSVExport Then
                csv_header &= "Maximum Web Alarm Records On History" & CSVDelimiter
                csv_values &= FullConvertForExcel(MaxWebAlarmRecords.ToString)
                csv_values &= CSVDelimiter
            End If

            ' The alarm group name comes from OASFileDataSource and is free text.
            ControlNames.Add("FileDataSourceAlarmGroup")
            CaptionNames.Add("File Data Source Alarm Group")
            ControlValues.Add(OASFileDataSource.FileDataSourceAlarmGroup)
            If FromCSVExport Then
                csv_header &= "File Data Source Alarm Group" & CSVDelimiter
                csv_values &= FullConvertForExcel(OASFileDataSource.FileDataSourceAlarmGroup)
                csv_values &= CSVDelimiter
            End If

            ' The override flag is paired with the server name it supplies. The name is reported
            ' whether the override is on or off.
            ControlNames.Add("OverrideDataLogServerNames")
            CaptionNames.Add("Override Data Log Server Names")
            ControlValues.Add(OverrideDataLogServerNames)
            If FromCSVExport Then
                csv_header &= "Override Data Log Server Names" & CSVDelimiter
                If OverrideDataLogServerNames Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("DataLogServerName")
            CaptionNames.Add("Data Log Server Name")
            ControlValues.Add(DataLogServerName)
            If FromCSVExport Then
                csv_header &= "Data Log Server Name" & CSVDelimiter
                csv_values &= FullConvertForExcel(DataLogServerName)
                csv_values &= CSVDelimiter
            End If

            ' The connection count, the longest trend time frame and the trend step count are all
            ' numbers exported as decimal text.
            ControlNames.Add("MaxDBConnections")
            CaptionNames.Add("Maximum Data Log Database Connections")
            ControlValues.Add(MaxDBConnections)
            If FromCSVExport Then
                csv_header &= "Maximum Data Log Database Connections" & CSVDelimiter
                csv_values &= FullConvertForExcel(MaxDBConnections.ToString)
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("LongestAllowedTrendTimeFrame")
            CaptionNames.Add("Longest Allowed Realtime Trend Time Frame")
            ControlValues.Add(LongestAllowedTrendTimeFrame)
            If FromCSVExport Then
                csv_header &= "Longest Allowed Realtime Trend Time Frame" & CSVDelimiter
                csv_values &= FullConvertForExcel(LongestAllowedTrendTimeFrame.ToString)
                csv_values &= CSVDelimiter
            End If

            ' The stepped-trend flag is followed by its number of steps.
            ControlNames.Add("TrendStepped")
            CaptionNames.Add("Enable Stepped Trend")
            ControlValues.Add(TrendStepped)
            If FromCSVExport Then
                csv_header &= "Enable Stepped Trend" & CSVDelimiter
                If TrendStepped Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("TrendNumberOfSteps")
            CaptionNames.Add("Number of Trend Steps")
            ControlValues.Add(TrendNumberOfSteps)
            If FromCSVExport Then
                csv_header &= "Number of Trend Steps" & CSVDelimiter
                csv_values &= FullConvertForExcel(TrendNumberOfSteps.ToString)
                csv_values &= CSVDelimiter
            End If

            ' The write-quality options are two 1/0 flags followed by the write frequency used
            ' when quality is bad.
            ControlNames.Add("WriteWhenBad")
            CaptionNames.Add("Allow Write When Tag Quality is Bad")
            ControlValues.Add(WriteWhenBad)
            If FromCSVExport Then
                csv_header &= "Allow Write When Tag Quality is Bad" & CSVDelimiter
                If WriteWhenBad Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("IncludeQualityWithWrites")
            CaptionNames.Add("Include Quality with Classic OPC Writes")
            ControlValues.Add(IncludeQualityWithWrites)
            If FromCSVExport Then
                csv_header &= "Include Quality with Classic OPC Writes" & CSVDelimiter
                If IncludeQualityWithWrites Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("WriteFrequencyWhenBad")
            CaptionNames.Add("Write Frequency When Bad Quality")
            ControlValues.Add(WriteFrequencyWhenBad)
            If FromCSVExport Then
                csv_header &= "Write Frequency When Bad Quality" & CSVDelimiter
                csv_values &= FullConvertForExcel(WriteFrequencyWhenBad.ToString)
                csv_values &= CSVDelimiter
            End If

            ' The driver timestamp flag is 1/0. The thread limit that follows is a number.
            ControlNames.Add("TimeStampFromABandSiemens")
            CaptionNames.Add("Timestamp From AB and Siemens")
            ControlValues.Add(TimeStampFromABandSiemens)
            If FromCSVExport Then
                csv_header &= "Timestamp From AB and Siemens" & CSVDelimiter
                If TimeStampFromABandSiemens Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("MaxDriverInterfaceThreads")
            CaptionNames.Add("Maximum Driver Interface Threads")
            ControlValues.Add(MaxDriverInterfaceThreads)
            If FromCSVExport Then
                csv_header &= "Maximum Driver Interface Threads" & CSVDelimiter
                csv_values &= FullConvertForExcel(MaxDriverInterfaceThreads.ToString)
                csv_values &= CSVDelimiter
            End If

            ' The exposed names use ASCOMM while the captions name the devices. Both reset
            ' switches are 1/0 flags, and the retry time is in seconds.
            ControlNames.Add("ResetASCOMMOnChannelError")
            CaptionNames.Add("Reset AB and Siemens On Channel Error")
            ControlValues.Add(ResetASCOMMOnChannelError)
            If FromCSVExport Then
                csv_header &= "Reset AB and Siemens On Channel Error" & CSVDelimiter
                If ResetASCOMMOnChannelError Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("ResetASCOMMOnDeviceError")
            CaptionNames.Add("Reset AB and Siemens On Device Error")
            ControlValues.Add(ResetASCOMMOnDeviceError)
            If FromCSVExport Then
                csv_header &= "Reset AB and Siemens On Device Error" & CSVDelimiter
                If ResetASCOMMOnDeviceError Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If

            ControlNames.Add("RetryASCOMMTime")
            CaptionNames.Add("Retry AB and Siemens Connection Time Seconds")
            ControlValues.Add(RetryASCOMMTime)
            If FromCSVExport Then
                csv_header &= "Retry AB and Siemens Connection Time Seconds" & CSVDelimiter
                csv_values &= FullConvertForExcel(RetryASCOMMTime.ToString)
                csv_values &= CSVDelimiter
            End If

            ' The optimized polling switch is the last hand-listed option. After it, the entries
            ' are generated from option objects.
            ControlNames.Add("SiemensOptimizedPolling")
            CaptionNames.Add("Siemens Optimized Polling")
            ControlValues.Add(SiemensOptimizedPolling)
            If FromCSVExport Then
                csv_header &= "Siemens Optimized Polling" & CSVDelimiter
                If SiemensOptimizedPolling Then
                    csv_values &= "1"
                Else
                    csv_values &= "0"
                End If
                csv_values &= CSVDelimiter
            End If


            ' Audit options are generated from AuditOptions.PropertyNames, so adding a property
            ' there adds an entry here named AuditOptions_ plus the property name, used as both
            ' name and caption. A property missing from the snapshot, or holding Nothing, is
            ' reported as an empty string, which also keeps ToString below from failing.
            For Each property_name As String In AuditOptions.PropertyNames
                Dim ctrlname As String = "AuditOptions_" & property_name
                Dim myvalue As Object = Nothing
                ' A fresh Snapshot is requested for each property, so the audit values come from
                ' separate snapshots taken one after another.
                AuditOptions.Snapshot().TryGetValue(property_name, myvalue)
                If myvalue Is Nothing Then
                    myvalue = ""
                End If

                ControlNames.Add(ctrlname)
                CaptionNames.Add(ctrlname)
                ControlValues.Add(myvalue)
                If FromCSVExport Then
                    csv_header &= ctrlname
                    csv_header &= CSVDelimiter
                    ' Boolean values get the 1/0 cell, and anything else goes through ToString and
                    ' FullConvertForExcel. For example, an Integer 5 becomes the cell 5.
                    If TypeOf myvalue Is Boolean Then
                        If CBool(myvalue) Then
                            csv_values &= "1"
                        Else
                            csv_values &= "0"
                        End If
                    Else
                        csv_values &= FullConvertForExcel(myvalue.ToString)
                    End If
                    csv_values &= CSVDelimiter
                End If
            Next

            ' One snapshot is taken before the loop, so every gateway value in this pass comes
            ' from the same copy.
            Dim sequent_options As Dictionary(Of String, Object) = NorbeTecGatewayOptions.Snapshot()

            For Each property_name As String In NorbeTecGatewayOptions.PropertyNames
                ' Gateway entries are prefixed NorbeTecGateway_ and use the prefixed name as their
                ' caption too, the same scheme as the audit entries.
                Dim ctrlname As String = "NorbeTecGateway_" & property_name
                Dim myvalue As Object = Nothing
                sequent_options.TryGetValue(property_name, myvalue)
                If myvalue Is Nothing Then
                    myvalue = ""
                End If

                ControlNames.Add(ctrlname)
                CaptionNames.Add(ctrlname)
                ControlValues.Add(myvalue)
                If FromCSVExport Then
                    csv_header &= ctrlname
                    csv_header &= CSVDelimiter
                    If TypeOf myvalue Is Boolean Then
                        If CBool(myvalue) Then
                            csv_values &= "1"
                        Else
                            csv_values &= "0"
                        End If
                    Else
                        csv_values &= FullConvertForExcel(myvalue.ToString)
                    End If
                    csv_values &= CSVDelimiter
                End If
            Next

            ' Status and event format are added only when no CSV is being built, so they never get
            ' a CSV column. They do appear in the raw lists and in the Version 2 output.
            If Not FromCSVExport Then
                ControlNames.Add("NorbeTecGateway_Status")
                CaptionNames.Add("NorbeTecGateway_Status")
                ControlValues.Add(ClassNorbeTecGatewayForwarder.DisplayStatus())

                ControlNames.Add("NorbeTecGateway_EventFormat")
                CaptionNames.Add("NorbeTecGateway_EventFormat")
                ControlValues.Add(NorbeTecGatewayOptions.EventFormat())
            End If

            ' The closing Last Column cell is appended with no delimiter, so neither string ends
            ' with one. With a comma delimiter and two options, the header reads A,B,Last Column.
            If FromCSVExport Then
                csv_header &= "Last Column"
                csv_values &= "Last Column"
            End If
            ' A CSV request returns here, before the count check and before Version,
            ' ReturnBothNames or ReturnCSVHeaderColumns are consulted.
            If FromCSVExport Then
                Return New Object() {"Success", csv_header, csv_values}
            End If


            ' This guards the index alignment the rest of the method relies on. Or evaluates both
            ' comparisons, and either mismatch ends the call with an Error result, plus a log line
            ' when error logging is on.
            If ControlNames.Count <> ControlValues.Count Or CaptionNames.Count <> ControlValues.Count Then
                If OASLogs.m_LogErrors Then
                    OASLogs.LogError("ModuleCommon: SecureGetOptions: Control Names List length does not match Values List")
                End If
                Return New Object() {"Error", "Control Names List length does not match Values List"}
            End If
            ' Version 2 and above wrap each option in a ClassProperty and hand the list to
            ' ClassOASProperties, together with ConvertPropertiesVersion and UseProtobuf, to
            ' produce the returned value.
            If Version >= 2 Then
                Dim myProps As New ClassOASProperties
                Dim properties As New List(Of ClassProperty)
                ' Walks the lists by index, which depends on the alignment checked just above.
                For c = 0 To ControlNames.Count - 1
                    ' The retain flag is left out by name, so the Version 2 result holds one fewer
                    ' property than there are list entries.
                    If ControlNames(c) = "OASMQTTBrokerRetain" Then
                        'skip this one
                    Else
                        Dim myProp As New ClassProperty
                        myProp.PropName = ControlNames(c)
                        ' Certificate options become a delayed enum. The choices are "subject >>
                        ' issuer" strings built from the collected certificates, and the selected
                        ' choice is the one whose thumbprint equals the stored value.
                        If myProp.PropName = "RESTWebCertWin" Or myProp.PropName = "MQTTCertWin" Then
                            Dim WinCertComboValue As String = ""
                            ' Declared with Count - 1 as the upper bound, so with no certificates
                            ' this is an empty array: the enum gets no choices and an empty
                            ' selection.
                            Dim WinCertComboList(CertificateNames.Count - 1) As String
                            If CertificateNames.Count > 0 Then
                                Dim combovaluelist As New List(Of Object)
                                ' Each entry adds one choice, so a certificate found in both
                                ' stores is offered twice. When more than one entry matches the
                                ' stored thumbprint, the last match sets the selection.
                                For Each listitem As String In CertificateNames
                                    Try
                                        ' Splitting host01||RootCA||ABCD gives host01, RootCA and
                                        ' ABCD, and the choice text becomes "host01 >> RootCA".
                                        ' With RemoveEmptyEntries, an empty subject or issuer
                                        ' leaves fewer than three parts, so index 2 is missing and
                                        ' the Catch drops that certificate.
                                        Dim ciparts() As String = listitem.Split(New String() {"||"}, StringSplitOptions.RemoveEmptyEntries)
                                        ' The stored value is compared with the trimmed thumbprint
                                        ' using VB's default string equality, so any difference in
                                        ' case or spacing inside the text prevents a match.
                                        If CStr(ControlValues(c)) = ciparts(2).Trim Then
                                            WinCertComboValue = String.Format("{0} >> {1}", ciparts(0).Trim, ciparts(1).Trim)
                                        End If
                                        combovaluelist.Add(String.Format("{0} >> {1}", ciparts(0).Trim, ciparts(1).Trim))
                                    Catch
                                    End Try
                                Next
                                ' The list is copied into the array only when at least one entry
                                ' parsed. Otherwise the array keeps the size set from
                                ' CertificateNames, with its slots left empty.
                                If combovaluelist.Count > 0 Then
                                    ReDim WinCertComboList(combovaluelist.Count - 1)
                                    combovaluelist.CopyTo(WinCertComboList, 0)
                                End If
                            End If
                            ' A failure here stops the whole call with an Error result. The
                            ' per-certificate Catch above, by contrast, only drops one entry.
                            Try
                                myProp = myProps.CreateDelayedEnumProp(myProp.PropName, WinCertComboList, WinCertComboValue)
                            Catch ex As Exception
                                If OASLogs.m_LogErrors Then
                                    OASLogs.LogError("ModuleCommon: SecureGetOptions: Conversion for CertWin Enum: " & ex.Message)
                                End If
                                Return New Object() {"Error", "Conversion For CertWin Enum: " & ex.Message}
                            End Try
                        Else
                            ' All other options pass their list value on unchanged, including the
                            ' String arrays, the flat alias array and the nested failover array.
                            myProp.PropValue = ControlValues(c)
                        End If
                        properties.Add(myProp)
                    End If
                Next
                ' The converted result replaces the three lists; names, captions and values are
                ' not returned separately in this shape.
                Return New Object() {"Success", myProps.ConvertPropertiesToArray(properties, ConvertPropertiesVersion, UseProtobuf)}
            Else

                ' These are the shapes for Version below 2. ReturnBothNames takes priority over
                ' ReturnCSVHeaderColumns, and the latter returns captions in place of internal
                ' names; the arrays are index-aligned in every shape.
                If ReturnBothNames Then
                    Return New Object() {"Success", ControlNames.ToArray, CaptionNames.ToArray, ControlValues.ToArray}
                Else
                    If ReturnCSVHeaderColumns Then
                        Return New Object() {"Success", CaptionNames.ToArray, ControlValues.ToArray}
                    Else
                        Return New Object() {"Success", ControlNames.ToArray, ControlValues.ToArray}
                    End If
                End If

            End If

        Catch ex As Exception
            ' The last name added identifies the option being read when the exception occurred,
            ' because each block adds its name before reading its value. For example, a failure
            ' while decrypting the service password reports EncryptedServicePassword.
            Dim errmessage As String = "Error Getting Options" & vbCrLf & ex.Message
            ' ControlNames can only be empty here if the exception came before the first Add. In
            ' that case the message carries no option name.
            If ControlNames.Count > 0 Then
                Dim control As String = ControlNames(ControlNames.Count - 1)
                errmessage &= vbCrLf & "Option name: " & control
            End If
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ModuleCommon: SecureGetOptions: Main Exception: " & errmessage)
            End If
            Return New Object() {"Error", errmessage}
        End Try


    End Function

#End Region

End Class
