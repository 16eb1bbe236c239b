' Builds the service's whole option catalogue as a list of ClassProperty entries, and returns the
' shared m_TagProps field that the BeginTab, EndTab and Add helpers fill. Control runs straight
' down this one function: BeginTab opens a group, each Add call adds one setting, and EndTab
' closes the group, so a setting lands in whichever tab was opened last before it. Calls chained
' onto an Add result, such as Range, Detail, RequiresRestart, AppliesImmediately, Related and Doc,
' act on the object that Add call returns. Some settings exist only when OASSystem.WinOS or
' OASSystem.LinuxOS is set. Several labels, help texts and defaults are read from OEMSettings and
' ModuleCommon when the list is built. System.IO is imported for Path.DirectorySeparatorChar,
' which is used in the default log, buffer and retain paths.
Imports System.IO
Imports BrateRa


Partial Public Class ClassOASProperties


    ''' <summary>
    ''' Builds the whole option catalogue. BeginTab/EndTab pairs group the settings, and they appear
    ''' in the order of the calls below. A visibility rule is "Visible," followed by an expression
    ''' over other settings' Key.IsChecked, combined with &amp; (and), | (or), ! (not) and
    ''' parentheses.
    ''' </summary>
    Public Function GetDefaultOptionsConfig() As List(Of ClassProperty)

        ' Opens the first tab. The first argument is a key with no spaces, the second is the title
        ' shown, and the third is an icon file name. The tab holds eleven pairs, each a Load
        ' Default toggle followed by its file path. Every toggle defaults to False, so a new
        ' configuration loads no default file at service start until a box is checked. The path
        ' fields use the File input type, so they hold a file path rather than a directory.
        BeginTab("DefaultFiles", "Default Files", "appbar.File.png", "")

        ' The "-->" at the end of a label points at the unlabeled field added next, which is shown
        ' only while this box is checked. The same pair pattern repeats for every Load Default
        ' entry in this tab.
        AddBool("LoadDefaultTagConfiguration", "Tag Configuration -->", "Set a default Tag configuration file to load when the service starts.", False, "")
        ' Visibility rules name other settings by key inside plain strings, such as
        ' LoadDefaultTagConfiguration.IsChecked. Renaming a key means editing every rule that
        ' names it, because nothing in this method checks that the text matches a real key.
        AddStr("TagConfigurationFilePath", "", "", ClassProperty.ePropInputType.File, "Visible,LoadDefaultTagConfiguration.IsChecked")
        ' Per the label, the DB stem in these keys means the Data Logging configuration, and the
        ' AlarmDB pair that follows is the Alarm Logging one. Keep each path call directly after
        ' its toggle, so the label's arrow still points at the right field when entries are added
        ' or moved.
        AddBool("LoadDefaultDBConfiguration", "Data Logging Configuration -->", "Set a default Data Logging configuration file to load when the service starts.", False, "")
        AddStr("DBConfigurationFilePath", "", "", ClassProperty.ePropInputType.File, "Visible,LoadDefaultDBConfiguration.IsChecked")
        AddBool("LoadDefaultAlarmDBConfiguration", "Alarm Logging Configuration -->", "Set a default Alarm Logging configuration file to load when the service starts.", False, "")
        AddStr("AlarmDBConfigurationFilePath", "", "", ClassProperty.ePropInputType.File, "Visible,LoadDefaultAlarmDBConfiguration.IsChecked")
        AddBool("LoadDefaultAlarmNotificationConfiguration", "Alarm Notification Configuration -->", "Set a default Alarm Notification configuration file to load when the service starts.", False, "")
        AddStr("AlarmNotificationConfigurationFilePath", "", "", ClassProperty.ePropInputType.File, "Visible,LoadDefaultAlarmNotificationConfiguration.IsChecked")
        AddBool("LoadDefaultReportConfiguration", "Report Configuration -->", "Set a default Report configuration file to load when the service starts.", False, "")
        AddStr("ReportConfigurationFilePath", "", "", ClassProperty.ePropInputType.File, "Visible,LoadDefaultReportConfiguration.IsChecked")
        AddBool("LoadDefaultRecipeConfiguration", "Recipe Configuration -->", "Set a default Recipe configuration file to load when the service starts.", False, "")
        AddStr("RecipeConfigurationFilePath", "", "", ClassProperty.ePropInputType.File, "Visible,LoadDefaultRecipeConfiguration.IsChecked")
        AddBool("LoadDefaultDataRouteConfiguration", "Data Route Configuration -->", "Set a default Data Route configuration file to load when the service starts.", False, "")
        AddStr("DataRouteConfigurationFilePath", "", "", ClassProperty.ePropInputType.File, "Visible,LoadDefaultDataRouteConfiguration.IsChecked")
        AddBool("LoadDefaultUDPBroadcastConfiguration", "UDP Broadcast Configuration -->", "Set a default UDP Broadcast configuration file to load when the service starts.", False, "")
        AddStr("UDPBroadcastConfigurationFilePath", "", "", ClassProperty.ePropInputType.File, "Visible,LoadDefaultUDPBroadcastConfiguration.IsChecked")
        AddBool("LoadDefaultUDPReceiveConfiguration", "UDP Receive Configuration -->", "Set a default UDP Receive configuration file to load when the service starts.", False, "")
        AddStr("UDPReceiveConfigurationFilePath", "", "", ClassProperty.ePropInputType.File, "Visible,LoadDefaultUDPReceiveConfiguration.IsChecked")
        ' The key keeps the RemoteSCADA stem, while the label and help say Live Data Cloud. Stored
        ' settings and the visibility rule on the next path use the key, so the label text can
        ' change without touching anything else, but the key cannot.
        AddBool("LoadDefaultRemoteSCADAServersConfiguration", "Live Data Cloud Configuration -->", "Set a default Live Data Cloud configuration file to load when the service starts.", False, "")
        ' The path key is RemoteSCADAHostServersConfigurationFilePath while its toggle is
        ' LoadDefaultRemoteSCADAServersConfiguration. The names do not share one stem, so neither
        ' can be derived from the other by string replacement.
        AddStr("RemoteSCADAHostServersConfigurationFilePath", "", "", ClassProperty.ePropInputType.File, "Visible,LoadDefaultRemoteSCADAServersConfiguration.IsChecked")
        ' The ampersand in this label is plain text inside a label argument. It is not part of a
        ' visibility rule, where the same character means AND. The key spells the pair out as AE.
        AddBool("LoadDefaultAEOPCServersConfiguration", "A&E OPC Servers Configuration -->", "Set a default Alarm and Event OPC Servers configuration file to load when the service starts.", False, "")
        AddStr("AEOPCServersConfigurationFilePath", "", "", ClassProperty.ePropInputType.File, "Visible,LoadDefaultAEOPCServersConfiguration.IsChecked")

        ' Closes the Default Files group. Every Add call from here to the next BeginTab would fall
        ' between tabs, so new settings belong after a BeginTab.
        EndTab("Default Files")

        ' System Logging holds four logging families: system errors, communication errors,
        ' per-area transaction logs and UDI transactions. Each family has a toggle and a
        ' directory, and the file logs also have a Delete toggle with a days count. The tab ends
        ' with four toggles that route individual errors into alarms or into the communication
        ' error log.
        BeginTab("SystemLogging", "System Logging", "appbar.File.png", "")

        ' This is the only file log in the tab whose toggle defaults to True, so a new
        ' configuration writes system errors to the LogErrorsPath default from the first start.
        ' Per the help, the path may instead be set to console, which sends the output to stdout
        ' rather than to a file.
        AddBool("LogErrors", "Log System Errors -->", "Log system errors to file." & ControlChars.NewLine & "Set path to local drive or set to console to output to stdout.", True, "")
        ' On Windows this yields \Log\<OEM_Short_Product_Name>Errors. Only the second separator
        ' follows Path.DirectorySeparatorChar; the leading backslash is fixed text.
        AddStr("LogErrorsPath", "", "",
               "\Log" & Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & "Errors",
               ClassProperty.ePropInputType.Directory,
               "Visible,LogErrors.IsChecked")
        ' Its own rule names only LogErrors. Trace with LogErrors checked: the delete box shows,
        ' and because it defaults to True the 7-day field shows too. Unchecking only this box
        ' hides just the days field. Unchecking LogErrors hides the path, this box and the days
        ' field together.
        AddBool("DeleteLogErrors", "Delete Old System Error Logs -->", "Delete system error files older than the number of days specifed.", True,
                "Visible,LogErrors.IsChecked")
        ' Shown only when both LogErrors and DeleteLogErrors are checked. DeleteLogErrors defaults
        ' True, so once error logging is on, 7-day cleanup is the default.
        AddInt("DeleteLogErrorsDays", "", "", 7, ClassProperty.ePropInputType.None, "Visible,LogErrors.IsChecked & DeleteLogErrors.IsChecked", "Days")

        ' Unlike system errors, communication error logging defaults to off. The key keeps the OPC
        ' stem while the label says Communication. The four keys of this family, LogOPCErrors,
        ' LogOPCErrorsPath, DeleteLogOPCErrors and DeleteLogOPCErrorsDays, follow the same shape
        ' as the system error family above.
        AddBool("LogOPCErrors", "Log Communication Errors -->", "Log communication errors to file." & ControlChars.NewLine & "Set path to local drive or set to console to output to stdout.", False, "")
        ' The default ends in CommErrors rather than Errors. With both defaults, communication
        ' errors and system errors therefore go to different folders under the same Log directory.
        AddStr("LogOPCErrorsPath", "", "",
               "\Log" & Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & "CommErrors",
               ClassProperty.ePropInputType.Directory,
               "Visible,LogOPCErrors.IsChecked")
        AddBool("DeleteLogOPCErrors", "Delete Old Comm. Error Logs -->", "Delete communication error files older than the number of days specifed.", True,
                "Visible,LogOPCErrors.IsChecked")
        ' This uses the same two-toggle rule as the system error days field. Checking
        ' DeleteLogOPCErrors has no visible effect while LogOPCErrors is off, because the delete
        ' box itself is hidden by its own rule and so cannot be reached.
        AddInt("DeleteLogOPCErrorsDays", "", "", 7, ClassProperty.ePropInputType.None, "Visible,LogOPCErrors.IsChecked & DeleteLogOPCErrors.IsChecked", "Days")

        ' From here down to LogTransactionsUDP, each transaction toggle defaults to False and has
        ' no visibility rule. All of them show at once, and none is on in a new configuration. The
        ' order in the tab is the order of these calls.
        AddBool("LogTransactionsABandSiemens", "Log AB and Siemens Comm.", "Log AB and Siemens communication transactions to file.", False, "")
        AddBool("LogTransactionsAlarmLog", "Log Alarm Logging Transactions", "Log alarm logging group transactions to file.", False, "")
        AddBool("LogTransactionsAlarmNotification", "Log Alarm Notification", "Log alarm notification transactions to file.", False, "")
        AddBool("LogTransactionsAlarming", "Log Alarming Communications", "Log alarming communication transactions to file.", False, "")
        AddBool("LogTransactionsAWS", "Log AWS IoT Communications", "Log AWS IoT communication transactions to file.", False, "")
        AddBool("LogTransactionsAzureIoT", "Log Azure IoT Communications", "Log Azure IoT communication transactions to file.", False, "")
        ' Per its help, this toggle logs calculation processing only for tags whose calculation
        ' contains MOVMAX. Each such tag's file is named from Calc_ followed by the tag name. A
        ' calculation tag that uses only MOVMIN or AVG writes nothing here.
        AddBool("LogTransactionsCalcs", "Log Calculation Transactions", "Log each tag's calculation data processing when containing a MOVMAX function to Calc_Tagname traction file.", False, "")
        AddBool("LogTransactionsCANBus", "Log CANBus Communications", "Log CANBus communication transactions to file.", False, "")
        AddBool("LogTransactionsConfig", "Log Configuration Changes", "Log changes to configuration to file.", False, "")
        AddBool("LogTransactionsDatabase", "Log Database Communications", "Log Database communication transactions to file.", False, "")
        ' This is one of two transaction toggles with a dependent field. Its label ends in an
        ' arrow because LogTransactionsDataLog_Group follows it and shows only while this box is
        ' checked.
        AddBool("LogTransactionsDataLog", "Log Data Logging Transactions -->", "Log data logging group transactions to file.", False, "")
        ' This AddStr call passes the rule string as its last argument and no default path. Per
        ' the help, a blank group name logs every data logging group, and a group name narrows the
        ' log to that one group.
        AddStr("LogTransactionsDataLog_Group", "Group To Log", "Specify a specific data logging group to log transactions to a file." & ControlChars.NewLine & "Leave blank to log all groups.",
               "Visible,LogTransactionsDataLog.IsChecked")
        AddBool("LogTransactionsDataRoute", "Log Data Route Comm.", "Log Data Route communication transactions to file.", False, "")
        AddBool("LogTransactionsDriverInterface", "Log Driver Interface Transactions", "Log driver interface transactions to file.", False, "")
        AddBool("LogTransactionsGPIO", "Log GPIO Communications", "Log GPIO communication transactions to file.", False, "")
        AddBool("LogTransactionsKafka", "Log Kafka Communications", "Log Kafka communication transactions to file.", False, "")
        ' This is the other transaction toggle with a dependent field. Checking it reveals
        ' LogTransactionsModbus_DriverInterface, which per its help narrows the log to one Modbus
        ' driver interface or, left blank, covers all of them.
        AddBool("LogTransactionsModbus", "Log Modbus Communications -->", "Log Modbus communication transactions to file.", False, "")
        AddStr("LogTransactionsModbus_DriverInterface", "Driver Interface To Log", "Specify a specific Modbus Driver Interface to log communications to a file." & ControlChars.NewLine & "Leave blank to log all Modbus drivers.",
               "Visible,LogTransactionsModbus.IsChecked")
        AddBool("LogTransactionsMQTT", "Log MQTT Communications", "Log MQTT and Sparkplug B communication transactions to file.", False, "")
        AddBool("LogTransactionsMTConnect", "Log MTConnect Comm.", "Log MTConnect communication transactions to file.", False, "")
        AddBool("LogTransactionsBACnet", "Log BACnet Comm.", "Log BACnet communication transactions to file.", False, "")
        AddBool("LogTransactionsNetworking", "Log Network Communications", "Log network communications to file.", False, "")
        AddBool("LogTransactionsoBIX", "Log oBIX Communications", "Log oBIX communication transactions to file.", False, "")
        AddBool("LogTransactionsoBIXServer", "Log oBIX Server Communications", "Log oBIX Server requests and responses to file. Credentials are never logged.", False, "")
        AddBool("LogTransactionsOPC", "Log OPC DA Communications", "Log classic OPC communication transactions to file.", False, "")
        AddBool("LogTransactionsOPCUA", "Log OPC UA Communications", "Log OPC UA communication transactions to file.", False, "")
        AddBool("LogTransactionsOPCUABrowse", "Log OPC UA Browse", "Log OPC UA browse transactions to file.", False, "")
        AddBool("LogTransactionsOPCUAE", "Log OPC UA Alarm and Events", "Log OPC UA Alarm and Events communication transactions to file.", False, "")
        AddBool("LogTransactionsOptionsConfig", "Log Option Configurations", "Log option configuration transactions to file.", False, "")
        AddBool("LogTransactionsReadDB", "Log Read Database Data", "Log Trend History and GetDatabaseData programmatic calls.", False, "")
        ' This toggle does not follow the LogTransactions naming, yet it is still a transaction
        ' toggle. It is named last in each of the three OR lists below, so a search for
        ' LogTransactions alone will miss it when the lists are edited.
        AddBool("LogRecipes", "Log Recipe Transactions", "Log recipe and report transactions to file.", False, "")
        AddBool("LogTransactionsReports", "Log Report Transactions", "Log automated report transactions to file.", False, "")
        AddBool("LogTransactionsRESTAPI", "Log REST API Transactions", "Log REST API transactions to file.", False, "")
        ' This gateway transaction toggle belongs with the gateway tab further down. It is also
        ' named in the three OR lists, so checking only this box is enough to reveal the shared
        ' transaction path and cleanup settings.
        AddBool("LogTransactionsNorbeTecGateway", "Log NorbeTec Gateway Communications", "Log NorbeTec Gateway alarms captured, messages sent and errors to file.", False, "")
        AddBool("LogTransactionsSnowflake", "Log Snowflake Communications", "Log Snowflake communication transactions to file.", False, "")
        AddBool("LogTransactionsSystemRuntime", "Log System Runtime", "Log system runtime to file.", False, "")
        AddBool("LogTransactionsSystemStartup", "Log System Startup", "Log system startup to file.", False, "")
        AddBool("LogTransactionsTagConfig", "Log Tag Configurations", "Log tag configuration transactions to file.", False, "")
        AddBool("LogTransactionsTrending", "Log Trending Communications", "Log trending communication transactions to file.", False, "")
        ' This is the last plain transaction toggle. The path, delete toggle and days field that
        ' follow serve every toggle above, so all transaction areas share one log directory and
        ' one retention count, not one per area.
        AddBool("LogTransactionsUDP", "Log UDP Network Comm.", "Log UDP network communication transactions to file.", False, "")
        ' Shown when any transaction toggle above is checked. The OR list names all 38 toggles of
        ' this tab, LogTransactions* and LogRecipes. A new transaction toggle must be added here
        ' and to the two identical lists below. Otherwise the path and cleanup settings stay
        ' hidden when the new toggle is the only one on.
        AddStr("LogTransactionsPath", "   Transaction Log Path", "Location where all transaction logs will be stored." & ControlChars.NewLine & "Set path to local drive or set to console to output to stdout.",
               "\Log" & Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & "Transactions", ClassProperty.ePropInputType.Directory,
               "Visible,LogTransactionsDriverInterface.IsChecked | LogTransactionsOPC.IsChecked | LogTransactionsOPCUA.IsChecked | LogTransactionsOPCUABrowse.IsChecked | LogTransactionsOPCUAE.IsChecked | LogTransactionsABandSiemens.IsChecked | LogTransactionsDatabase.IsChecked | LogTransactionsCalcs.IsChecked | LogTransactionsCANBus.IsChecked | LogTransactionsDataRoute.IsChecked | LogTransactionsMQTT.IsChecked | LogTransactionsKafka.IsChecked | LogTransactionsSnowflake.IsChecked | LogTransactionsNorbeTecGateway.IsChecked | LogTransactionsoBIX.IsChecked | LogTransactionsoBIXServer.IsChecked | LogTransactionsAWS.IsChecked | LogTransactionsAzureIoT.IsChecked | LogTransactionsDataLog.IsChecked | LogTransactionsAlarmLog.IsChecked | LogTransactionsReports.IsChecked | LogTransactionsAlarmNotification.IsChecked | LogTransactionsAlarming.IsChecked | LogTransactionsTrending.IsChecked | LogTransactionsTagConfig.IsChecked | LogTransactionsOptionsConfig.IsChecked | LogTransactionsSystemStartup.IsChecked | LogTransactionsSystemRuntime.IsChecked | LogTransactionsNetworking.IsChecked | LogTransactionsUDP.IsChecked | LogTransactionsMTConnect.IsChecked | LogTransactionsBACnet.IsChecked | LogTransactionsRESTAPI.IsChecked | LogTransactionsGPIO.IsChecked | LogTransactionsConfig.IsChecked | LogTransactionsReadDB.IsChecked | LogTransactionsModbus.IsChecked | LogRecipes.IsChecked")
        ' Same OR list as LogTransactionsPath; the three lists must stay identical.
        AddBool("DeleteLogTransactions", "Delete Old Transaction Logs -->", "Delete transaction files older than the number of days specifed.", True,
                "Visible,LogTransactionsDriverInterface.IsChecked | LogTransactionsOPC.IsChecked | LogTransactionsOPCUA.IsChecked | LogTransactionsOPCUABrowse.IsChecked | LogTransactionsOPCUAE.IsChecked | LogTransactionsABandSiemens.IsChecked | LogTransactionsDatabase.IsChecked | LogTransactionsCalcs.IsChecked | LogTransactionsCANBus.IsChecked | LogTransactionsDataRoute.IsChecked | LogTransactionsMQTT.IsChecked | LogTransactionsKafka.IsChecked | LogTransactionsSnowflake.IsChecked | LogTransactionsNorbeTecGateway.IsChecked | LogTransactionsoBIX.IsChecked | LogTransactionsoBIXServer.IsChecked | LogTransactionsAWS.IsChecked | LogTransactionsAzureIoT.IsChecked | LogTransactionsDataLog.IsChecked | LogTransactionsAlarmLog.IsChecked | LogTransactionsReports.IsChecked | LogTransactionsAlarmNotification.IsChecked | LogTransactionsAlarming.IsChecked | LogTransactionsTrending.IsChecked | LogTransactionsTagConfig.IsChecked | LogTransactionsOptionsConfig.IsChecked | LogTransactionsSystemStartup.IsChecked | LogTransactionsSystemRuntime.IsChecked | LogTransactionsNetworking.IsChecked | LogTransactionsUDP.IsChecked  | LogTransactionsMTConnect.IsChecked  | LogTransactionsBACnet.IsChecked | LogTransactionsRESTAPI.IsChecked | LogTransactionsGPIO.IsChecked | LogTransactionsConfig.IsChecked | LogTransactionsReadDB.IsChecked | LogTransactionsModbus.IsChecked | LogRecipes.IsChecked")
        ' Keep the parentheses. The rule reads DeleteLogTransactions AND (any transaction toggle),
        ' so the days field appears only when cleanup is on and at least one transaction log is
        ' on.
        AddInt("DeleteLogTransactionsDays", "", "", 7, ClassProperty.ePropInputType.None, "Visible,DeleteLogTransactions.IsChecked & (LogTransactionsDriverInterface.IsChecked | LogTransactionsOPC.IsChecked | LogTransactionsOPCUA.IsChecked | LogTransactionsOPCUABrowse.IsChecked | LogTransactionsOPCUAE.IsChecked | LogTransactionsABandSiemens.IsChecked | LogTransactionsDatabase.IsChecked | LogTransactionsCalcs.IsChecked | LogTransactionsCANBus.IsChecked | LogTransactionsDataRoute.IsChecked | LogTransactionsMQTT.IsChecked | LogTransactionsKafka.IsChecked | LogTransactionsSnowflake.IsChecked | LogTransactionsNorbeTecGateway.IsChecked | LogTransactionsoBIX.IsChecked | LogTransactionsoBIXServer.IsChecked | LogTransactionsAWS.IsChecked | LogTransactionsAzureIoT.IsChecked | LogTransactionsDataLog.IsChecked | LogTransactionsAlarmLog.IsChecked | LogTransactionsReports.IsChecked | LogTransactionsAlarmNotification.IsChecked | LogTransactionsAlarming.IsChecked | LogTransactionsTrending.IsChecked | LogTransactionsTagConfig.IsChecked | LogTransactionsOptionsConfig.IsChecked | LogTransactionsSystemStartup.IsChecked | LogTransactionsSystemRuntime.IsChecked | LogTransactionsNetworking.IsChecked | LogTransactionsUDP.IsChecked  | LogTransactionsMTConnect.IsChecked  | LogTransactionsBACnet.IsChecked | LogTransactionsRESTAPI.IsChecked  | LogTransactionsGPIO.IsChecked | LogTransactionsConfig.IsChecked | LogTransactionsReadDB.IsChecked | LogTransactionsModbus.IsChecked | LogRecipes.IsChecked)", "Days")

        ' The UDI family repeats the error-log shape with its own toggle, directory, delete toggle
        ' and days field. It is not in the transaction OR lists, so checking it reveals only its
        ' own settings and not LogTransactionsPath.
        AddBool("LogUDITransactions", "Log UDI Transactions -->", "Log Universal Driver Interface transactions to file." & ControlChars.NewLine & "Set path to local drive or set to console to output to stdout.", False, "")
        AddStr("LogUDITransactionsPath", "", "",
               "\Log" & Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & "UDITransactions",
               ClassProperty.ePropInputType.Directory,
               "Visible,LogUDITransactions.IsChecked")
        ' This defaults to True like the other Delete toggles, so enabling UDI logging also turns
        ' on 7-day cleanup unless this box is unchecked.
        AddBool("DeleteLogUDITransactions", "Delete Old UDI Trans. Logs -->", "Delete Universal Driver Interface transaction files older than the number of days specifed.", True,
                "Visible,LogUDITransactions.IsChecked")
        AddInt("DeleteLogUDITransactionsDays", "", "", 7, ClassProperty.ePropInputType.None, "Visible,LogUDITransactions.IsChecked & DeleteLogUDITransactions.IsChecked", "Days")

        ' These four routing toggles have no visibility rule, so they show even when no error log
        ' is on. The two ErrorLog ones default to True and the two Alarms ones to False. In a new
        ' configuration, individual communication and tag errors therefore go to the communication
        ' error log but not into alarms. Per their help, that log is the communication error log
        ' configured by the LogOPCErrors family above.
        AddBool("IncludeOPCErrorsInAlarms", "Include Comm. Errors In Alarms", "Include individual communication errors in alarms.", False, "")
        AddBool("IncludeOPCErrorsInErrorLog", "Include Comm. Errors In Error Log", "Include individual communication errors in communication error log.", True, "")
        AddBool("IncludeTagErrorsInAlarms", "Include Tag Errors In Alarms", "Include individual tag communication errors in alarms.", False, "")
        AddBool("IncludeTagErrorsInErrorLog", "Include Tag Errors In Error Log", "Include individual tag communication errors in communication error log.", True, "")

        ' Closes System Logging. The title passed here matches the BeginTab title, not the key.
        EndTab("System Logging")

        ' System Startup holds the runtime start switch and two delays. On Windows only, it also
        ' holds process affinity and service communication rates.
        BeginTab("SystemStartup", "System Startup", "appbar.Start.png", "")

        ' Runtime starts automatically by default. StartRuntimeDelay shows only while this box is
        ' checked, because a delay before an automatic start has nothing to act on when runtime is
        ' started by hand.
        AddBool("AutoRuntime", "Auto Runtime On Service Start", "Automatically start runtime when service starts.", True, "")
        ' The default of 0 starts runtime with no wait. For example, 30 holds the automatic start
        ' back 30 seconds after the service starts.
        AddInt("StartRuntimeDelay", "Time Delay to Start Runtime", "Wait for a specified amount of time before starting runtime.", 0, ClassProperty.ePropInputType.None, "Visible,AutoRuntime.IsChecked", "Seconds")
        ' This has no visibility rule, so it shows even with AutoRuntime off. Per the help, alarms
        ' before the delay ends are ignored. With 10 seconds, a limit exceeded 5 seconds after
        ' runtime starts is not processed, while one exceeded 12 seconds after is processed.
        AddInt("DelayToProcessAlarmsOnStartup", "Time Delay to Process Alarms", "Wait for a specified amount of time after runtime starts to process alarm limits.  All alarms prior to this time will be ignored.", 0, ClassProperty.ePropInputType.None, "", "Seconds")
        ' Everything in this block is added only when OASSystem.WinOS is true. On other systems
        ' these keys are never created by this method, so readers of them must allow for their
        ' absence.
        If OASSystem.WinOS Then
            ' Three toggle-and-mask pairs follow, numbered 1 to 3 for the engine, data and report
            ' services. Each mask is a text field defaulting to FFFF and shows only while its own
            ' toggle is checked. Their labels and help take service names from OEMSettings when
            ' the list is built.
            AddBool("ProcessAffinity1", "Set Affinity of " & OEMSettings.OEM_Engine_Service, "Set the process affinity of the main " & OEMSettings.OEM_Engine_Service, False, "")
            AddStr("ProcessAffinityMask1", OEMSettings.OEM_Engine_Service & "Affinity Mask", "The process affinity mask for the main " & OEMSettings.OEM_Engine_Service, "FFFF", "Visible,ProcessAffinity1.IsChecked")
            AddBool("ProcessAffinity2", "Set Affinity of Data Service", "Set the process affinity of the data " & OEMSettings.OEM_Classic_OPC_Service & " when running on Windows.", False, "")
            AddStr("ProcessAffinityMask2", "Data Service Affinity Mask", "The process affinity mask for the " & OEMSettings.OEM_Classic_OPC_Service & ".  Not applicable for Linux.", "FFFF", "Visible,ProcessAffinity2.IsChecked")
            AddBool("ProcessAffinity3", "Set Affinity of Report Service", "Set the process affinity of the " & OEMSettings.OEM_Reports_Service & ".  Not applicable for Linux.", False, "")
            AddStr("ProcessAffinityMask3", "Report Service Affinity Mask", "The process affinity mask for the " & OEMSettings.OEM_Reports_Service, "FFFF", "Visible,ProcessAffinity3.IsChecked")
            ' Both rates default to 30 milliseconds. No Range is chained onto either call, unlike
            ' the port settings. Because they sit inside the WinOS block, they are absent on other
            ' systems, as the affinity keys are.
            AddInt("OASDataServiceCommRate", "Classic OPC Service Comm. Rate", "The communication rate between the " & OEMSettings.OEM_Engine_Service & " and " & OEMSettings.OEM_Classic_OPC_Service, 30, ClassProperty.ePropInputType.None, "", "Milliseconds")
            AddInt("OASDatabaseServiceCommRate", "Report Service Comm. Rate", "The communication rate between the " & OEMSettings.OEM_Engine_Service & " and " & OEMSettings.OEM_Reports_Service, 30, ClassProperty.ePropInputType.None, "", "Milliseconds")
        End If

        EndTab("SystemStartup")

        ' The Common tab holds three settings with no visibility rules: the statistics rate and
        ' the two delimiters.
        BeginTab("Common", "Common", "appbar.File.png", "")

        ' AddDouble takes a fractional value here. For example, 0.5 would process MOVMIN, MOVMAX,
        ' MOVSUM and AVG twice a second, while the default 1.0 processes them once a second.
        AddDouble("StatisticCalculationsFrequency", "Statistic Calculations Frequency", "The frequency the statistic functions MOVMIN, MOVMAX, MOVSUM, and AVG in calculation tags will be processed.", 1.0, "", "Seconds")
        ' Both delimiters default to a comma but are separate keys, so CSV files and array strings
        ' can use different delimiters. For example, a semicolon here still leaves array parsing
        ' on commas through ArrayDelimiter.
        AddStr("CSVDelimiter", "CSV Export Delimiter ", "The delimiter character to use for exporting and importing CSV files.", ",", "")
        AddStr("ArrayDelimiter", "Array Delimiter ", "The delimeter character to use for parsing array values from string results.", ",", "")

        EndTab("Common")

        ' Networking holds the listener ports, the secure communication switches, the legacy SSL
        ' switch with its certificate settings, and the session, packet and request limits.
        BeginTab("Networking", "Networking", "appbar.Network.png", "")

        ' Default ports across this catalogue are all distinct: 58725 REST/Web, 58727 primary,
        ' 58728 OPC UA, 58730 MCP, 58731 secure MCP, 58732 and 58733 secure binary, 58735 Web
        ' Config HTTPS, 58737 backup, 58740 and 58741 oBIX, and 1883 and 8883 for the broker. A
        ' new default port should avoid all of them.
        AddInt("TCPPortNumber", "Primary Port Number", "The primary TCP port number that is used for service to service communications  and client to service communications for this service.", 58727, ClassProperty.ePropInputType.None, "", "").Range(0, 65535)
        ' Range(0, 65535) spans the full TCP port range and accepts 0. This is unlike the secure
        ' binary and secure MCP ports below, whose ranges start at 1.
        AddInt("BackupPortNumber", "Backup Port Number", "The backup TCP port number that is used for service to service communications  and client to service communications for this service.", 58737, ClassProperty.ePropInputType.None, "", "").Range(0, 65535)
        ' This defaults to True, so remote services and applications that use the classic
        ' interface keep connecting. The label marks this channel as unencrypted.
        AddBool("EnableClassicTCP", "Enable Classic TCP (Unsecure)", "Enable this property if the remote services or applications are using the classic " & OEMSettings.OEM_Short_Product_Name & " TCP interface.", True, "")
        AddInt("OPCUAServerPortNumber", "OAS OPC UA Server Port", "The port number that is used for the SolbeTix OPC UA Server.", 58728, ClassProperty.ePropInputType.None, "", "").Range(0, 65535)
        ' This is the shared REST and web port. Per their help, RESTWebUseSSL turns this port
        ' itself into HTTPS. RequireSecureREST instead refuses plaintext on it and sends clients
        ' to RESTWebConfigSecurePort. Both are separate keys added further down.
        AddInt("RESTWebPortNumber", "REST API and Web Port Number", "The port number that is used for REST API and Web interfaces.", 58725, ClassProperty.ePropInputType.None, "", "").Range(0, 65535)

        ' Secure Comms -> Web Config: dedicated HTTPS port that ALWAYS serves the Web
        ' Config app securely, independent of the shared REST port.
        AddInt("RESTWebConfigSecurePort", "Web Config Secure Port (HTTPS)", "Dedicated HTTPS port that always serves the Web Configuration app securely, independent of the shared REST port.", 58735, ClassProperty.ePropInputType.None, "", "port").Detail("Uses an auto-generated certificate, so the Web Config is secure by default without affecting the UI Engine or other REST clients on the shared port. Set to 0 to disable.").Range(0, 65535).RequiresRestart().Related("RESTWebUseSSL").Doc("secure-comms/rest")
        ' Secure Comms -> MCP (AI). Plaintext MCP port plus ONE dedicated TLS listener port
        ' (SecureMcpPort) serving the same JSON-RPC transport. RequireSecureMCP stops the
        ' plaintext port after migration.
        AddInt("MCPPortNumber", "MCP TCP Port Number", "The TCP port number that is used for the Model Context Protocol (MCP) server for AI/ML integration.", 58730, ClassProperty.ePropInputType.None, "", "").Range(0, 65535).RequiresRestart()

        ' This applies in place, unlike RESTWebUseSSL and MCPPortNumber, which are marked
        ' RequiresRestart.
        AddBool("SecureBinaryEnabled", "Secure Binary Ports (TLS)", "Serve the OAS binary protocol over TLS on dedicated secure ports, alongside the plaintext ports. Off by default.", False, "").Detail("Covers configuration, live data, server-to-server, Live Data Cloud, and the .NET Data/Config components and HMI controls. The plaintext ports keep working so existing clients are unaffected. The secure listeners restart in place - no service restart.").AppliesImmediately().Related("SecureBinaryPort", "RequireSecureBinary").Doc("secure-comms/binary")
        ' One rule string is reused by both secure binary ports, so editing it changes the
        ' visibility of both. RequireSecureBinary and SecureBinaryRequireMTLS do not use it.
        Dim vBinSecPort = "Visible,SecureBinaryEnabled.IsChecked"
        ' The Range starts at 1, so 0 is rejected here, while RESTWebConfigSecurePort accepts 0 to
        ' disable. This listener is governed by SecureBinaryEnabled instead.
        AddInt("SecureBinaryPort", "Secure Binary Port (TLS)", "TLS port for the secure binary channel.", 58732, ClassProperty.ePropInputType.None, vBinSecPort, "port").Detail("Carries configuration, live data, server-to-server, Live Data Cloud, and the .NET Data/Config components over TLS. The secure listeners restart in place - no service restart.").Range(1, 65535).AppliesImmediately().Related("SecureBinaryEnabled", "RequireSecureBinary").Doc("secure-comms/binary")
        ' Its Range also starts at 1. With the defaults the secure pair is 58732 and 58733, so the
        ' secure backup is one above the secure main port, while the plaintext pair is ten apart.
        AddInt("SecureBinaryBackupPort", "Secure Binary Backup Port (TLS)", "TLS port for the secure binary backup channel.", 58733, ClassProperty.ePropInputType.None, vBinSecPort, "port").Range(1, 65535).AppliesImmediately().Related("SecureBinaryEnabled").Doc("secure-comms/binary")
        ' This has no visibility rule, so it shows even with SecureBinaryEnabled off, and Related
        ' names only that switch. Per its Detail, turning it on rejects every client without a
        ' certificate and drops current secure connections, which must then reconnect.
        AddBool("SecureBinaryRequireMTLS", "Require Mutual TLS (OAS-to-OAS)", "Require every client on the secure binary ports to present a trusted certificate (mutual TLS). Strongest for OAS-to-OAS links.", False, "").Detail("Clients that do not present a certificate - including the current .NET components - are rejected, so enable only once every peer presents one. The secure listeners restart in place, dropping current secure connections to reconnect.").AppliesImmediately().Related("SecureBinaryEnabled").Doc("secure-comms/binary")
        ' The visibility rule is empty, so this shows even while SecureBinaryEnabled is off; its
        ' help says it only takes effect while the secure ports are on.
        AddBool("RequireSecureBinary", "Require Secure Binary (Disable Plaintext)", "Lock down the binary channel: stop the plaintext binary ports so every client MUST connect over the secure TLS ports. Only takes effect while Secure Binary Ports is on.", False, "").Detail("Affected clients: configuration, live data, server-to-server, Live Data Cloud, and the .NET Data/Config components and HMI controls. WARNING: any client not yet using the secure port is immediately disconnected and cannot reconnect until updated - check the plaintext connection count on the Secure Comms page first.").AppliesImmediately().Related("SecureBinaryEnabled").Doc("secure-comms/binary")

        ' This mirrors the secure binary block: an enable toggle, a rule string, a port from 1 to
        ' 65535, and a Require toggle without a visibility rule. Per its Detail, it reuses the
        ' node certificate of the secure binary ports rather than one of its own.
        AddBool("SecureMcpEnabled", "Secure MCP (TLS)", "Serve the MCP (Model Context Protocol, AI/ML integration) JSON-RPC transport over TLS on a dedicated secure port, alongside the plaintext MCP port. Off by default.", False, "").Detail("The plaintext MCP port keeps working so existing clients are unaffected. Reuses the same node certificate as the secure binary ports. The secure MCP listener restarts in place - no service restart.").AppliesImmediately().Related("SecureMcpPort", "RequireSecureMCP").Doc("secure-comms/mcp")
        ' Only SecureMcpPort uses this rule string. RequireSecureMCP stays visible whatever
        ' SecureMcpEnabled holds.
        Dim vMcpSecPort = "Visible,SecureMcpEnabled.IsChecked"
        ' The default of 58731 is one above MCPPortNumber's 58730, so the plaintext and TLS MCP
        ' listeners can run side by side on their defaults without sharing a port.
        AddInt("SecureMcpPort", "Secure MCP Port (TLS)", "TLS listener port for the secure MCP (AI) JSON-RPC transport.", 58731, ClassProperty.ePropInputType.None, vMcpSecPort, "port").Detail("AI assistants connect here over TLS. Point your MCP client at this port, then turn on Require Secure MCP to close the plaintext one. The secure listener restarts in place - no service restart.").Range(1, 65535).AppliesImmediately().Related("SecureMcpEnabled", "RequireSecureMCP").Doc("secure-comms/mcp")
        ' This is visible whatever SecureMcpEnabled holds, like RequireSecureBinary. Its help
        ' limits its effect to times when the secure MCP port is on.
        AddBool("RequireSecureMCP", "Require Secure MCP (Disable Plaintext)", "Lock down MCP: stop the plaintext MCP port so every MCP client MUST connect over the secure TLS port. Only takes effect while Secure MCP Port is on.", False, "").Detail("WARNING: any MCP client not yet using the secure port is immediately disconnected and cannot reconnect until updated.").AppliesImmediately().Related("SecureMcpEnabled").Doc("secure-comms/mcp")
        ' The current ModuleCommon.RESTWebConfigSecurePort is concatenated into this help text
        ' when the list is built. If the port changes later, this text keeps showing the old
        ' number until the list is built again.
        AddBool("RequireSecureREST", "Require Secure REST (Disable Plaintext)", "Lock down REST/HTTP: refuse plaintext (non-HTTPS) requests to the shared REST port so REST, the UI Engine, WebSockets and integrations are reachable only over HTTPS on the dedicated secure port (" & ModuleCommon.RESTWebConfigSecurePort.ToString & ").", False, "").Detail("WARNING: any client still on plaintext HTTP is immediately refused - enable this only from a secure (HTTPS) connection so you don't lock yourself out.").AppliesImmediately().Related("RESTWebConfigSecurePort").Doc("secure-comms/rest")

        ' LEGACY: whole-node main-REST-port HTTPS switch. Superseded by the new
        ' dedicated secure REST port (RESTWebConfigSecurePort) + RequireSecureREST under
        ' Secure Comms. Kept for backward compatibility.
        AddBool("RESTWebUseSSL", "REST API and Web Use SSL (Legacy)", "LEGACY - superseded by the per-interface Secure Comms model. This switch flips the main REST port itself to HTTPS (no plaintext), rather than running a dedicated secure port alongside plaintext.", False, "").Detail("Prefer the new Secure REST port + Require Secure REST lockdown (Secure Comms). Kept for backward compatibility.").RequiresRestart().Related("RESTWebConfigSecurePort", "RequireSecureREST").Doc("secure-comms/rest")
        ' Shared rule: the certificate settings below show only while the legacy RESTWebUseSSL
        ' switch is checked.
        Dim vUseSSL = "Visible,RESTWebUseSSL.IsChecked"
        ' Windows gets the RESTWebCertWin picker and Linux the RESTWebCertFile path under separate
        ' keys. Where neither flag is set, neither setting is added.
        If OASSystem.WinOS Then
            ' On Windows the certificate is picked through AddEnum. The Linux branch below takes a
            ' file path instead. Both use the vUseSSL rule, so either one appears only while the
            ' legacy switch is checked.
            AddEnum("RESTWebCertWin", "REST API and Web Certificate ID", "The Certificate ID for REST API and Web interfaces when the service is running on Windows OS.", "", vUseSSL)
        End If
        If OASSystem.LinuxOS Then
            ' The Linux entry uses the File input type, so it names a certificate file, while the
            ' Windows entry under a different key holds an ID. Settings saved on one system do not
            ' fill the other key.
            AddStr("RESTWebCertFile", "REST API and Web Certificate File", "The Certificate file path for REST API and Web interfaces when the service is running on Linux.", ClassProperty.ePropInputType.File, vUseSSL)
        End If
        ' Range(1, 60000) forbids 0, unlike WebsocketUpdateRate below, where 0 removes the
        ' restriction.
        AddInt("ClientPacketRate", "Client Packet Rate", "Communication rate between the service and remote services / client applications.", 100, ClassProperty.ePropInputType.None, "", "Milliseconds").Detail("Use a faster rate for faster communications. Use the default 100 ms for more than 100 client applications connecting to the service; use 1,000 ms for more than 1,000.").Range(1, 60000).RequiresRestart().Doc("networking/packet-rate")
        ' The default of 100 milliseconds limits UI Engine updates to about ten a second, and per
        ' the help 0 removes the limit. No Range is chained here, so 0 is not excluded.
        AddInt("WebsocketUpdateRate", "Websocket Update Rate", "The maximum communications speed from the UI Engine." & ControlChars.NewLine & "Set to a value of 0 to allow all tag values with no restriction.", 100, ClassProperty.ePropInputType.None, "", "Milliseconds")
        ' This is marked RequiresRestart, like the listener ports. The default of 65535 bytes is
        ' the largest request the help allows, and a change takes effect only after a restart.
        AddInt("WebHMI_WCF_HTTP_MaxRequestSize", "Web / REST WCF HTTP Size", "The Max request size for Web HMI and REST API.", 65535, ClassProperty.ePropInputType.None, "", "Bytes").RequiresRestart()
        ' These are Doubles whose units text says 0 is unlimited. The default of 30 closes a Web
        ' HMI session after half an hour without activity. The REST timeout on the next line is a
        ' separate key with the same default.
        AddDouble("WebHMISessionTimeout", "Web HMI Session Timeout", "The timeout for a Web HMI session that will close if there is no activity over the time period.", 30, "", "Minutes - 0 is unlimited")
        AddDouble("RESTAPISessionTimeout", "REST API Session Timeout", "The timeout for a REST session that will close if there is no activity over the time period.", 30, "", "Minutes - 0 is unlimited")
        ' 1800 seconds is 30 minutes; 0 removes the timeout, per the units text.
        AddDouble("WebRESTRemoteTagTimeout", "Web / REST Remote Tag Timeout", "The inactivity timeout for Web HMI and REST API tag monitoring from remote nodes.  If there are no tags requested to the remote node within this timeout the continuous communications will stop.", 1800, "", "Seconds - 0 is unlimited")
        ' This is a string array with the Group input type and no default, one node per entry. Per
        ' the help, each entry is added to what the Client Network browse shows.
        AddStrArr("BrowseNetworkNodes", "Network Nodes to Browse", "Enter IP Addresses, Network Nodes, or Registered Domain Names that will appear under the Client Network browse." & ControlChars.NewLine & "Useful when browsing remote services and Classic OPC Servers", ClassProperty.ePropInputType.Group, "")

        EndTab("Networking")

        ' The Live Data Cloud tab holds one restriction switch and its allowed list.
        BeginTab("LiveDataCloud", "Live Data Cloud", "appbar.Network.png", "")

        ' Per its help, checking this limits self hosting to the allowed list. That is why the
        ' list below is visible only while this box is checked.
        AddBool("DisableRemoteSCADAHosting", "Disable Live Data Cloud", "This property will restrict what remote " & OEMSettings.OEM_Engine_Service & "s can self host through this service.  When enabled only the specific Live Data Cloud nodes that are added to the Allowed List will be able to self host through this service.", False, "")
        ' Per both help texts, only nodes on this list may self host while the restriction is on.
        ' An empty list with the box checked therefore allows no Live Data Cloud node to self
        ' host.
        AddStrArr("AllowedRemoteSCADAHostingNames", "Allowed Live Data Cloud Names", "This property will restrict what remote " & OEMSettings.OEM_Engine_Service & " can self host through this service.  When enabled only the specific Live Data Cloud nodes that are added to the Allowed List will be able to self host through this service.", ClassProperty.ePropInputType.RemoteSCADAHostingNames, "Visible,DisableRemoteSCADAHosting.IsChecked")

        EndTab("LiveDataCloud")

        ' Remote Services holds the ports, watchdog, quality handling and credentials this service
        ' uses as a client of other services.
        BeginTab("RemoteServices", "Remote Services", "appbar.Network.png", "")

        ' The defaults equal TCPPortNumber and BackupPortNumber (58727 and 58737). Two nodes left
        ' at their defaults therefore use the same numbers, one as client and the other as host.
        AddInt("ClientTCPPortNumber", "Client Primary Port Number", "The primary TCP port number to communicate with remote services.  The remote services would have this TCP Port number specified under the Networking tab in their configuration as the hosting port number.", 58727, ClassProperty.ePropInputType.None, "", "").Range(0, 65535)
        AddInt("ClientBackupPortNumber", "Client Backup Port Number", "The backup TCP port number to communicate with remote services.  The remote services would have this TCP Port number specified under the Networking tab in their configuration as the hosting port number.", 58737, ClassProperty.ePropInputType.None, "", "").Range(0, 65535)
        ' At the default of 10 seconds, per the help, a remote service that sends nothing for 10
        ' seconds is reconnected. No Range is set on this call.
        AddInt("ClientWatchDogRate", "Client Watchdog Rate", "A reconnect will occur to remote services if no communication occurs within this timeout.", 10, ClassProperty.ePropInputType.None, "", "Seconds")
        ' The label includes ControlChars.NewLine so it spans two lines. Per the Detail, with the
        ' default of off, network tags go to bad quality on a network failure. When on, they keep
        ' their last good value with good quality.
        AddBool("HoldLastGoodValueOnNetworkTags", "Hold Last Good Value On" & ControlChars.NewLine & "Network Tags when Network Fails", "Holds the last good value received from remote services when the network fails, keeping tag quality good instead of bad.", False, "").Detail("The default for this property is disabled, so normally the tag quality will go to bad quality on network failure.  With this property enabled the quality is kept good and just holds the last good value for each tag received.")
        AddStr("ServiceUserName", "Security User Name", "Access to remote services may be restricted by security setup on the remote service.  This is the user name used to gain access to remote services.", "")
        ' The user name and password always show together. The password uses the Password input
        ' type, while the user name is a plain string entry.
        AddStr("EncryptedServicePassword", "Security Password", "Access to remote services may be restricted by security setup on the remote service.  This is the password used to gain access to remote services.", ClassProperty.ePropInputType.Password, "")

        EndTab("RemoteServices")

        ' MQTT Broker holds the enable switches, ports, queue limits, SSL key settings, client
        ' credentials and topic aliases. Only the SSL key fields have a visibility rule.
        BeginTab("MQTTBroker", "MQTT Broker", "appbar.Network.png", "")

        ' The broker and tag publishing both default to on. No rule hides the other broker
        ' settings when Enable is off, so they stay editable while the broker is disabled.
        AddBool("OASMQTTBrokerEnable", "Enable", "Enable the " & OEMSettings.OEM_Product_Name & " MQTT Broker.", True, "")
        AddBool("OASMQTTBrokerEnableTags", "Publish Tags", "Enable " & OEMSettings.OEM_Short_Product_Name & " Tag processing in the " & OEMSettings.OEM_Product_Name & " MQTT Broker.", True, "")
        AddStr("OASMQTTBrokerID", "Broker ID", "The ID that is used for the SolbeTix MQTT Broker.", "OASBroker", "")
        ' 1883 and 8883 are the well-known MQTT ports for plain TCP and for TLS.
        AddInt("OASMQTTBrokerPortNumber", "Port", "The port number that is used for the " & OEMSettings.OEM_Product_Name & " MQTT Broker without SSL.", 1883, ClassProperty.ePropInputType.None, "", "").Range(0, 65535)
        ' The SSL port has no visibility rule, so it shows and keeps its value even while
        ' OASMQTTBrokerEnableSSL is off.
        AddInt("OASMQTTBrokerSSLPortNumber", "SSL Port", "The port number that is used for the " & OEMSettings.OEM_Product_Name & " MQTT Broker with SSL.", 8883, ClassProperty.ePropInputType.None, "", "").Range(0, 65535)
        AddBool("OASMQTTBrokerEnableSSL", "Enable SSL", "Enable SSL for the " & OEMSettings.OEM_Product_Name & " MQTT Broker.", False, "")
        ' Per the help, the default of off keeps the retain flag, so a new subscriber receives
        ' current values at once. Turning it on trades that for throughput: a late subscriber
        ' waits for the next change of each Tag.
        AddBool("OASMQTTBrokerDisableRetain", "Disable Retain", "Publish Tag values from the " & OEMSettings.OEM_Product_Name & " MQTT Broker without the retain flag. This may improve throughput at large Tag counts, but a client that subscribes to a Tag already being published does not receive its value until it next changes.", False, "")
        ' The Range floor is 250, below the default of 1000, so the field cannot go under 250.
        AddInt("OASMQTTBrokerMaxPendingMessages", "Max Pending", "The most messages the " & OEMSettings.OEM_Product_Name & " MQTT Broker holds for one subscriber that has not been sent them yet. When a subscriber's queue is full its oldest waiting message is dropped. A subscriber is sent one message for every Tag it subscribes to that changes, and a client that subscribes is sent the last value of every matching Tag at once, so set this to at least the number of Tags one subscriber can be sent at the same moment. Each subscriber that is slow or has stopped reading can hold up to this many messages in memory. Changes apply immediately without restarting the broker.", 1000, ClassProperty.ePropInputType.None, "", "").[Range](250, Int32.MaxValue)
        ' Worked from its help: a peak of 3,000 messages published in one second lifts the limit
        ' to 6,000, capped at 50,000 per subscriber. A decay of about 2 percent a second takes
        ' 50,000 down by about 1,000 in the first second.
        AddBool("OASMQTTBrokerAutoSizePendingMessages", "Auto Size Pending", "Let the " & OEMSettings.OEM_Product_Name & " MQTT Broker raise the pending message limit above Max Pending by itself. When enabled, Max Pending becomes the minimum and the limit follows the traffic: twice the most messages the broker has published in one second, and twice the number of last values sent to a client that has just subscribed, up to 50,000 messages for each subscriber. Use it when the number of Tags that change at the same moment is not known in advance. Caveats: Max Pending no longer limits the memory a slow subscriber can use, which can reach 50,000 messages for each subscriber; the limit in effect depends on recent traffic and not only on this configuration; the limit is raised after a burst has been published, so the first burst larger than the current limit still loses its oldest messages; and the limit comes back down slowly, about 2 percent a second, after traffic drops. Disabled by default, which makes Max Pending a fixed limit. Changes apply immediately without restarting the broker.", False, "")
        ' The Range includes 0 because 0 means no limit. At the default of 1000, a group with
        ' 2,500 Tags to send goes out as at least 3 messages.
        AddInt("OASMQTTBrokerGroupMaxTagsPerMessage", "Group Max Tags Per Message", "The most Tags in one message the " & OEMSettings.OEM_Product_Name & " MQTT Broker publishes on a group topic whose Message Schema has a tag array ($schema/<schema>/<group>). A group with more Tags to send than this is sent as several messages on the same topic. 0 = no limit. Changes apply on the next publish without restarting the broker.", 1000, ClassProperty.ePropInputType.None, "", "").[Range](0, Int32.MaxValue)
        ' The key file and password show only while SSL is enabled; the client username and
        ' password below are always shown.
        AddStr("MQTTCertFile", "MQTT Private Key File", "The Private Key file path for the " & OEMSettings.OEM_Short_Product_Name & " MQTT Broker.", ClassProperty.ePropInputType.File, "Visible,OASMQTTBrokerEnableSSL.IsChecked")
        AddStr("MQTTPrivateKeyPassword", "MQTT Private Key Password", "The Private Key password for the " & OEMSettings.OEM_Short_Product_Name & " MQTT Broker.", ClassProperty.ePropInputType.Password, "Visible,OASMQTTBrokerEnableSSL.IsChecked")
        AddStr("MQTTClientUsername", "MQTT Client Username", "The username for the " & OEMSettings.OEM_Product_Name & " MQTT Broker.", "")
        AddStr("MQTTClientPassword", "MQTT Client Password", "The password for the " & OEMSettings.OEM_Short_Product_Name & " MQTT Broker.", ClassProperty.ePropInputType.Password, "")
        ' This is an object setting edited through the TopicAliases input type, not a single
        ' value. Per its help, an aliased Tag is published only on its alias topic. Adding an
        ' alias therefore takes the Tag-name topic away from subscribers already using it.
        AddObject("MQTTBrokerTopicAliases", "Topic Aliases", "Provides a way to map topic names to tag names. Only required if the MQTT client cannot adjust topic names to match tag names. A Tag with an alias is published only on the alias topic: its Tag name topic is no longer available to subscribers.", ClassProperty.ePropInputType.TopicAliases, "")

        EndTab("MQTTBroker")

        ' The oBIX Server tab holds the enable switch, ports, certificate, access switches,
        ' exposure switches and five size limits.
        BeginTab("oBIXServer", "oBIX Server", "appbar.Network.png", "")

        ' The server is off by default. Enable, both ports and both certificate settings are
        ' marked RequiresRestart. The access, exposure and limit settings below are not marked
        ' that way.
        AddBool("oBIXServerEnable", "Enable", "Enable the " & OEMSettings.OEM_Product_Name & " oBIX Server, which serves Tags, alarms and histories to oBIX clients.", False, "").RequiresRestart()
        ' 0 turns HTTP off, which is why this Range starts at 0; the SSL port below follows the
        ' same rule for HTTPS.
        AddInt("oBIXServerPortNumber", "Port", "The HTTP port of the " & OEMSettings.OEM_Product_Name & " oBIX Server. 0 turns HTTP off. It must differ from the SSL Port and from every other engine port.", 58740, ClassProperty.ePropInputType.None, "", "").[Range](0, 65535).RequiresRestart()
        ' With both ports at their defaults, the server listens on 58740 for HTTP and 58741 for
        ' HTTPS. Setting one to 0 leaves only the other, and setting both to 0 leaves neither
        ' listening.
        AddInt("oBIXServerSSLPortNumber", "SSL Port", "The HTTPS port of the " & OEMSettings.OEM_Product_Name & " oBIX Server. 0 turns HTTPS off. It must differ from the Port and from every other engine port.", 58741, ClassProperty.ePropInputType.None, "", "").[Range](0, 65535).RequiresRestart()
        AddStr("oBIXServerCertFile", "Certificate File", "The certificate file for HTTPS. Empty uses the node certificate.", ClassProperty.ePropInputType.File, "").RequiresRestart()
        AddStr("oBIXServerCertPassword", "Certificate Password", "The password of the certificate file.", ClassProperty.ePropInputType.Password, "").RequiresRestart()
        ' This is off by default, so every request must carry credentials. When on, per the help,
        ' requests without credentials are served under the Default security group.
        AddBool("oBIXServerAllowAnonymous", "Allow Anonymous", "Serve requests without credentials, using the Default security group.", False, "")
        ' Per the help, a write has two gates: this switch and the write permission of the user's
        ' security group. With this off, no oBIX write is allowed, whatever the group grants.
        AddBool("oBIXServerAllowWrites", "Allow Writes", "Let oBIX clients write Tag values. A write also needs the write permission of the user's security group.", False, "")
        ' Per the help, this limits the served tree to one Tag group and the groups below it.
        AddStr("oBIXServerRootGroup", "Root Group", "Serve only this Tag group and the groups below it. Empty serves every Tag.", "")
        ' All three exposure toggles default to True, so once the server is enabled, live alarms,
        ' alarm logs and histories are all served until one is turned off.
        AddBool("oBIXServerExposeAlarms", "Expose Alarms", "Serve the live alarms.", True, "")
        AddBool("oBIXServerExposeAlarmLogs", "Expose Alarm Logs", "Serve the Alarm Logging databases.", True, "")
        AddBool("oBIXServerExposeHistories", "Expose Histories", "Serve the histories of data logged Tags.", True, "")
        ' The Range starts at 1 for these five limits, so none of them accepts 0 as an unlimited
        ' value.
        AddInt("oBIXServerMaxWatches", "Max Watches", "The most watches open at once, across all clients.", 100, ClassProperty.ePropInputType.None, "", "").[Range](1, Int32.MaxValue)
        ' This limit counts items in one watch, while MaxWatches counts watches across all
        ' clients. At the defaults that allows up to 100 watches of 5000 items each, 500,000 items
        ' in all.
        AddInt("oBIXServerMaxWatchItems", "Max Watch Items", "The most items in one watch.", 5000, ClassProperty.ePropInputType.None, "", "").[Range](1, Int32.MaxValue)
        ' Per the help, a longer lease is cut down to this limit. At the default of 3600 seconds,
        ' a client asking for 7200 gets a one-hour lease.
        AddInt("oBIXServerMaxLease", "Max Lease", "The longest lease a client may set on a watch. A longer lease is cut to it.", 3600, ClassProperty.ePropInputType.None, "", "Seconds").[Range](1, Int32.MaxValue)
        AddInt("oBIXServerMaxBatchItems", "Max Batch Items", "The most requests in one batch.", 500, ClassProperty.ePropInputType.None, "", "").[Range](1, Int32.MaxValue)
        ' This clips in the same way as the lease, in milliseconds. At the default, a client
        ' asking for a 20000 ms buffer delay gets 10000.
        AddInt("oBIXServerMaxBufferDelay", "Max Buffer Delay", "The longest buffer delay a client may set on a pushed watch. A longer delay is cut to it.", 10000, ClassProperty.ePropInputType.None, "", "Milliseconds").[Range](1, Int32.MaxValue)

        EndTab("oBIXServer")

        ' The OPC tab holds the browse switches, the UA publishing limit, the watchdog, timestamp
        ' and quality handling, write-back behaviour and classic server failover.
        BeginTab("OPC", "OPC", "appbar.OPC.png", "")

        AddBool("OPCUABrowseVariables", "Browse OPC UA Variables", "Browse variables within other variables from OPC UA servers.", False, "")
        AddBool("OPCUABrowseValueOnly", "Value Only in OPC UA Browse", "Show only Value of tag when browsing " & OEMSettings.OEM_Product_Name & " OPC UA Server.", False, "")
        AddBool("OPCUABrowseDirect", "Direct OPC UA Browse (fast)", "Service " & OEMSettings.OEM_Product_Name & " OPC UA Server browse requests in-thread instead of queuing them onto the processing cycle. Enabled by default for fast browsing. Disable only if directed by support to revert to the legacy queued browse path.", True, "")
        ' This AddInt call has no input type argument. The units text says 0 means unlimited, and
        ' the default is 0. A change needs a restart.
        AddInt("OPCUAMaxPublishingInterval", "Max Publishing Interval", "The Max Publishing Interval for the " & OEMSettings.OEM_Product_Name & " OPC UA Server.", 0, "", "Seconds (0 = Unlimited)").RequiresRestart()
        ' This is a workaround toggle for browsing an older classic OPC server. Per its Detail,
        ' after enabling it the browse window needs Refresh before the workaround shows.
        AddBool("ClassicRSLinxFix", "Classic RSLinx Fix for Browsing", "Workaround for browsing errors in older versions of RS-Linx OPC Server.", False, "").Detail("RS-Linx OPC Server has different versions with various browsing errors.  Enabling this property will implement a workaround for the browsing errors in older versions of RS-Linx.  This fix is sometimes incompatible with some older versions of RS-Linx.  When enabled select Refresh in the OPC browse window.")
        ' 0 disables the watchdog; the default of 60 seconds is also the reconnect interval, per
        ' the Detail.
        AddInt("OPCServerWatchDogRate", "OPC Server WatchDog Rate", "The Keep Alive setting for OPC UA server connections and watchdog timeout for classic OPC Servers.  A value of 0 disables the watchdog.", 60, ClassProperty.ePropInputType.None, "", "Seconds").Detail("If the classic OPC Server does not send any new value within this time a GetStatus call is made to the OPC Server.  If this call fails the OPC Server is disconnected and all OPC Items are set to bad quality.  The reconnect to the OPC Server is automatic at the watchdog rate.")
        ' This is on by default, so values keep the server's timestamp. When off, values are
        ' stamped with the local clock as they arrive. The Drivers tab has a separate timestamp
        ' switch for controller values.
        AddBool("TimeStampFromOPC", "Use TimeStamp from OPC Servers", "When enabled the timestamp from OPC server values is used; when disabled the local CPU clock time is used.", True, "").Detail("All values from OPC UA and Classic Servers include a timestamp.  When this property is enabled the timestamp from the OPC server values will be used.  When disabled the timestamp for the values will be set to the local CPU clock time when they are received from the OPC server.")
        AddBool("ReadValuesAfterWrite", "Read Values After Write -->", "When enabled a sync read is called for OPC Items after they are written to.  This can get the value back from the OPC server quicker, but can also cause extra load on the server if there are a lot of writes.", False, "")
        ' At the default of 0 seconds, the sync read follows each write with no wait. For example,
        ' 2 waits two seconds after a write before reading the item back.
        AddInt("ReadValuesAfterWriteTimeDelay", "Delay", "When Read Values from OPC Server After Write is enabled this is an adjustable delay time to wait after the write occurs before calling a sync read on the OPC Item.", 0, ClassProperty.ePropInputType.None, "Visible,ReadValuesAfterWrite.IsChecked", "Seconds")
        AddBool("WaitForDeviceReadAndWriteCallbacks", "Wait for Device Read and Write", "Some OPC Servers do not handle multiple pending requests.  This is a workaround for these OPC Servers to only call one device read or write at a time.", False, "")
        AddBool("IgnoreOPCQualityFlags", "Ignore OPC Quality Flags", "When this property is enabled the quality attribute of a value returned from OPC Servers will be ignored.", False, "")
        ' This is a grid of primary and backup classic server names. Per the help, each name may
        ' carry a network node prefix, as in the second example, or omit it for a server on this
        ' computer.
        AddObject("OPCServerFailOver", "Classic OPC Server Failover", "List of Classic OPC DA OPC Servers as backup OPC Servers to primary OPC Servers." & ControlChars.NewLine & "Both primary and backup OPC Servers can optionally include IP Address or network node name" & ControlChars.NewLine & "Without network node: EEI.OPCSimulator" & ControlChars.NewLine & "With network node: \\127.0.0.1\EEI.OPCSimulator", ClassProperty.ePropInputType.Grid, "")

        EndTab("OPC")

        ' The Time tab holds the UTC switches and two custom format pairs. Each format field shows
        ' only while its toggle is checked.
        BeginTab("Time", "Time", "appbar.Time.png", "")

        AddBool("TimeStampIsUTC", "Use UTC TimeStamp", "All TimeStamps from all values will be converted to Universal Time Code.", False, "")
        AddBool("UTCDateTimeStringAsISO8601", "UTCDateTimeSting As ISO 8601", "When the Data Source of a Tag is set to Time with the type UTCDateTimeString the string value of the time will be returned in ISO 8601 format.", False, "")
        AddBool("CustomTimestampString", "Custom Timestamp String -->", "When enabled all TimestampString variables of tags are formatted with the custom format specifed with the Timestamp String Format.  When disabled the regional time Short Date format of the operating system will be used.", False, "")
        ' .NET custom format: HH is the 24-hour clock, and MM (month) is distinct from mm
        ' (minutes).
        AddStr("TimestampStringFormat", "", "", "yyyy-MM-dd HH:mm:ss", "Visible,CustomTimestampString.IsChecked")
        AddBool("CustomDateTimeString", "Custom Date Time String -->", "When enabled all values of tags with data source of Time DateTimeString and UTCDateTimeSting are formatted with the custom format specifed with the Date Time String Format.  When disabled the regional time Short Date format of the operating system will be used.", False, "")
        ' This has the same default pattern as TimestampStringFormat but is a separate key.
        ' TimestampString variables and the DateTimeString data sources can therefore be formatted
        ' differently. At the default, a time of 5:07:09 pm renders its time part as 17:07:09.
        AddStr("DateTimeStringFormat", "", "", "yyyy-MM-dd HH:mm:ss", "Visible,CustomDateTimeString.IsChecked")

        EndTab("Time")

        ' The tab key is DataBuffering while its title is Store and Forward. The tab holds the
        ' disk and RAM buffering settings.
        BeginTab("DataBuffering", "Store and Forward", "appbar.DB.png", "")

        ' This defaults to True, so buffering goes to disk unless turned off. Per its help, a new
        ' buffer file starts only when both conditions hold. For example, 250 values at 70 seconds
        ' after the last file starts one, but 250 values at 30 seconds or 150 values at 90 seconds
        ' do not.
        AddBool("StoreDataLogBufferToDisk", "Store Buffer to Disk", "Store data logging, alarm logging, AWS IoT Gateway, Azure IoT, MQTT, and Kafa data when there are network errors from the source or when the database engine is not reachable or the table to log to is in a locked state." & ControlChars.NewLine & "When disabled the values will be buffered to RAM, which can use up memory in the database service if not attended to." &
               ControlChars.NewLine & "When enabled the values are stored to the directory specified." & ControlChars.NewLine & "A new file will be created on data source buffering when there are more than 200 values and the time since the last file was written is more than 60 seconds.", True, "")
        ' The default is a folder name ending in Path.DirectorySeparatorChar, so the stored value
        ' already ends in the separator for the system it was built on.
        AddStr("StoreDataLogBufferPath", "Directory for Buffer", "The directory path to store the data logging, alarm logging, AWS IoT Gateway, and Azure IoT buffer files.", "\StoreAndForward" & Path.DirectorySeparatorChar, ClassProperty.ePropInputType.Directory, "Visible,StoreDataLogBufferToDisk.IsChecked")
        ' This shows only with disk buffering on. Per its help, when on, expired buffer files are
        ' deleted without ever reaching the database.
        AddBool("LimitDiskBuffering", "Limit Disk Buffering -->", "When enabled this property will limit how long the buffer files will be retained.  When enabled the older files will be deleted without being processed to the database engine.", False, "Visible,StoreDataLogBufferToDisk.IsChecked")
        ' Shown only when disk buffering and the limit are both on. The default of 24 hours keeps
        ' buffer files for one day.
        AddInt("LimitDiskBufferingTime", "", "The amount of time to keep the buffer files during the time the database engine or network is not reachable.", 24, ClassProperty.ePropInputType.None, "Visible,StoreDataLogBufferToDisk.IsChecked & LimitDiskBuffering.IsChecked", "Hours")
        AddBool("BufferDriverIoTPublish", "Buffer Data for Remote IoT Publish", "When enabled this property will buffer the local data when a remote " & OEMSettings.OEM_Engine_Service & " cannot communicate to this " & OEMSettings.OEM_Engine_Service & " for the IoT Publish feature.", False, "")
        AddBool("BufferLoggingDataOnRemoteServiceShutdown", "Buffer On Remote Engine Stop", "The data source system will buffer data when the remote data logging or driver interface IoT Publish engine is shutdown.", False, "")
        ' "!" negates the rule, so these RAM record caps show only while disk buffering is off.
        ' Per their help, that is the only case they govern.
        AddInt("MaximumDataLoggingRecords", "Maximum Data Log Records", "The number of data logging records to buffer to RAM when Store Data Logging Buffer to Disk is disabled.  Older records will be removed if the number of records exceeds this limit.  Used to limit the amount of RAM used.", 10000, ClassProperty.ePropInputType.None, "Visible,!StoreDataLogBufferToDisk.IsChecked", "")
        ' Per the help, at the default of 10000 the 10001st record pushes out the oldest, so
        ' buffering in RAM stays bounded. Both caps hide while disk buffering is on.
        AddInt("MaximumAlarmLoggingRecords", "Maximum Alarm Log Records", "The number of alarm logging records to buffer to RAM when Store Data Logging Buffer to Disk is disabled.  Older records will be removed if the number of records exceeds this limit.  Used to limit the amount of RAM used.", 10000, ClassProperty.ePropInputType.None, "Visible,!StoreDataLogBufferToDisk.IsChecked", "")

        EndTab("DataBuffering")

        ' Alarms holds alarm behaviour switches, retention, startup delay, text cleanup and
        ' redundant acknowledgement. Many labels embed ControlChars.NewLine followed by a space to
        ' split over two lines.
        BeginTab("Alarms", "Alarms", "appbar.Alarm.png", "")

        AddBool("ClearHiAndLoAlarms", "Clear Hi and Lo Alarms" & ControlChars.NewLine & " when HiHi and LoLo occur", "When a Tag HiHi alarm limit is exceeded the Hi alarm if enabled will be cleared.  Also when a LoLo alarm limit is exceeded the Lo alarm will be cleared if it is enabled.", False, "")
        AddBool("KeepAlarmsWhenDisabled", "Keep Alarms when Disabled and" & ControlChars.NewLine & " Normal and Not Acknowledged", "Will keep the alarm instance when the limit is disabled and will set the state as not active.", False, "")
        ' This defaults to True, so AlarmStatus is set as soon as the limit is exceeded, even with
        ' a time delay. SetAlarmDateAndTimeWithTimeDelay on the next line affects only the
        ' recorded alarm time, per its help and Detail.
        AddBool("UpdateAlarmStatusWithoutAlarmTimeDelay", "Update Alarm Status Immediately" & ControlChars.NewLine & " without Alarm Time Delay", "The AlarmStatus value of the alarm limit will be set to true immediately when the alarm occurs even if a Time Delay is set for the alarm limit.", True, "")
        AddBool("SetAlarmDateAndTimeWithTimeDelay", "Set Alarm Date and Time" & ControlChars.NewLine & " with Time Delay", "The alarm time is set with the additional time delay added to the time of when the alarm occured.", False, "").Detail("For example if the alarm occurred at 00:00:00 and the alarm time delay is 10 seconds the alarm time would be set to 00:00:10.")
        AddBool("RetainAllRealtimeAlarms", "Retain All Realtime Alarms to" & ControlChars.NewLine & " Show All Occurences in Window", "Each alarm instance will be kept as an individual alarm.  It is important to set the amount of time to remove old alarms so the amount of RAM used is not exceeded.", False, "")
        ' 0, the default, keeps every instance forever. Per its help, a nonzero value is advised
        ' when RetainAllRealtimeAlarms is on, since each instance is then kept separately.
        AddInt("RemoveOldAlarmsHours", "Remove Old Alarms from" & ControlChars.NewLine & " Realtime Alarms", "How long to keep individual alarm instances.  A value of 0 will keep all alarms forever.  A value greater than 0 should be used if Retain all realtime alarms is enabled.", 0, ClassProperty.ePropInputType.None, "", "Hours")
        ' The default of 0 applies no delay. Per the help, with 60 an alarm that occurs 30 seconds
        ' into startup is left out of alarm logging and notification.
        AddInt("DelayForAlarmLoggingAndNotification", "Delay Alarm Logging and" & ControlChars.NewLine & " Notification on Startup", "Alarms that occur within this startup time will not be included during a system startup.", 0, ClassProperty.ePropInputType.None, "", "Seconds")
        AddBool("RemoveCRLFFromAlarms", "Remove Carriage Return and" & ControlChars.NewLine & " Line Feed from Alarm Text", "When enabled the alarm text for each alarm instance will have all carriage returns and line feeds removed from the alarm text.", False, "")
        AddBool("EnableAllWritesAsOperatorEvents", "Enable Writes as Operator Events", "When enabled writes to values will be recorded as an operator event with the user that is currently logged in that performed the write along with the value that was set.", False, "")
        ' Per the help, the match is a substring of the alarm's comment. A clearing alarm whose
        ' comment contains the set text is removed from the alarm instances.
        AddStr("RemoveAlarmsWithCommentContaining", "Remove Cleared Alarms" & ControlChars.NewLine & " with Comment Containing", "When this property is set to a string alarms that clear will be removed from the alarm instances if it has a Comment containing this character string.", "")
        ' This is a string array with the Group input type. Per the help, each listed remote
        ' service acknowledges alarms whenever an alarm is acknowledged in this service.
        AddStrArr("RemoteServicesToAck", "Redundant Remote Services to Ack Alarms", "List of remote services to acknowledge alarms when alarms are acknowledged within this service.", ClassProperty.ePropInputType.Group, "")

        EndTab("Alarms")

        ' The gateway tab holds the connection settings, identity, event name format and an alarm
        ' filter. Most entries are marked AppliesImmediately.
        BeginTab("NorbeTecGateway", "NorbeTec Gateway", "appbar.Alarm.png", "")

        ' This is off by default. Related names the three connection settings. Per its Detail,
        ' turning it off terminates every event this service has open on the gateway, so disabling
        ' it while alarms are active ends those events.
        AddBool("NorbeTecGateway_Enable", "Enable NorbeTec Gateway", "Forward alarms to a NorbeTec FirstPAGE Alarm Manager Gateway for Web Services.  An alarm that goes active is initiated on the gateway, an acknowledge in " & OEMSettings.OEM_Short_Product_Name & " is passed on, and the event is terminated when the alarm returns to normal.", False, "").Detail("Requires an active Alarm license.  Turning this off terminates every event this service has open on the gateway.").AppliesImmediately().Related("NorbeTecGateway_Host", "NorbeTecGateway_Port", "NorbeTecGateway_ApiKey")
        ' A status display with empty label and help, and no default or visibility rule.
        AddStr("NorbeTecGateway_Status", "", "", ClassProperty.ePropInputType.ServicesStatus, "")
        ' There is no default host. The Example value is only a sample address, and per the Detail
        ' the gateway is called over HTTPS.
        AddStr("NorbeTecGateway_Host", "Host", "The name or IP address of the computer running the FirstPAGE Alarm Manager Gateway for Web Services.", "").Detail("The gateway is called over HTTPS.").Example("192.168.1.100").AppliesImmediately()
        AddInt("NorbeTecGateway_Port", "Port", "The port number the gateway listens on.", 8445, ClassProperty.ePropInputType.None, "", "").[Range](1, 65535).AppliesImmediately()
        AddStr("NorbeTecGateway_ApiKey", "API Key", "The API key configured in the gateway.  It is sent with every call in the X-API-Key header.", ClassProperty.ePropInputType.Password, "").AppliesImmediately()
        AddBool("NorbeTecGateway_AcceptUntrustedCertificate", "Accept Untrusted Certificate", "Connect even when the gateway's HTTPS certificate cannot be validated, for example a self-signed certificate.", False, "").Detail("Leave this off unless the gateway uses a certificate this computer does not trust.  When on, the identity of the gateway is not verified.").AppliesImmediately()
        ' This is an action entry, not a stored value. Per its help, it calls the gateway with the
        ' fields currently shown and does not save them, so a passing test does not mean the
        ' values are yet in effect.
        AddObject("NorbeTecGateway_Test", "Test Connection", "Calls the gateway with the Host, Port, API Key and certificate setting currently shown, without saving them.", ClassProperty.ePropInputType.TestNorbeTecGateway, "")
        ' Per their help, this value and the agent application below must match the agent
        ' configured on the gateway side. Their uppercase defaults are what is sent until they are
        ' changed.
        AddStr("NorbeTecGateway_ClientHost", "Client Host", "The host name this service identifies itself with when it initiates an event.  Must match the host of the Agent configured in FirstPAGE Alarm Manager.", "LOCALHOST", ClassProperty.ePropInputType.None, "").AppliesImmediately()
        AddStr("NorbeTecGateway_AgentAppl", "Agent Application", "The application name this service identifies itself with when it initiates an event.  Must match the application of the Agent configured in FirstPAGE Alarm Manager.", "OASALARMS", ClassProperty.ePropInputType.None, "").AppliesImmediately()
        ' The three Include toggles are the inputs that the EventFormatFor call below receives.
        ' Each one adds a part, the node, the group or the type, to the event name sent to the
        ' gateway.
        AddBool("NorbeTecGateway_EventIncludeNetworkNode", "Include Network Node", "Add the alarm's network node to the alarm event name sent to the gateway.", False, "").AppliesImmediately()
        AddBool("NorbeTecGateway_EventIncludeAlarmGroup", "Include Alarm Group", "Add the alarm's Alarm Group to the alarm event name sent to the gateway.", False, "").AppliesImmediately()
        AddBool("NorbeTecGateway_EventIncludeAlarmType", "Include Alarm Type", "Add the alarm's type to the alarm event name sent to the gateway.", False, "").AppliesImmediately()
        ' The default text is computed once here with all three arguments False. Those are also
        ' the defaults of the three Include toggles just above.
        AddStr("NorbeTecGateway_EventFormat", "Alarm Event Format", "The format of the alarm event name sent to the gateway.  Copy it to configure the matching alarms in FirstPAGE Alarm Manager.", NorbeTecGatewayOptions.EventFormatFor(False, False, False), ClassProperty.ePropInputType.EventFormatPreview, "")
        ' This is a header entry with the Header input type and no default or rule. It titles the
        ' filter settings that follow, through the end of the tab.
        AddStr("NorbeTecGateway_AlarmFilterHeading", "Alarm Filter", "", ClassProperty.ePropInputType.Header, "")
        ' This is one comma-separated string, not an AddStrArr list. For example, nodeA,nodeB
        ' names two nodes in a single value.
        AddStr("NorbeTecGateway_NetworkNodes", "Network Nodes", "Comma-separated list of network nodes.", "localhost", ClassProperty.ePropInputType.None, "").AppliesImmediately()
        ' Per its help, leaving the list empty includes every Alarm Group. For example,
        ' GroupA,GroupB forwards only alarms from those two groups.
        AddStr("NorbeTecGateway_AlarmGroups", "Alarm Groups", "Comma-separated list of Alarm Groups to forward.  If no Alarm Groups are specified all are included.", "", ClassProperty.ePropInputType.AlarmGroups, "").AppliesImmediately()
        ' The defaults for minimum and maximum priority are the two ends of the allowed Range. Out
        ' of the box, no priority from 0 to Int32.MaxValue is cut off by this filter.
        AddInt("NorbeTecGateway_MinPriority", "Minimum Priority", "Alarms with a priority below this value are not forwarded.", 0, ClassProperty.ePropInputType.None, "", "").[Range](0, Int32.MaxValue).AppliesImmediately()
        ' Trace with the minimum at 100 and this at 500: by the below and above wording of the
        ' help, priorities 99 and 501 are not forwarded, while 100 through 500 are.
        AddInt("NorbeTecGateway_MaxPriority", "Maximum Priority", "Alarms with a priority above this value are not forwarded.", Int32.MaxValue, ClassProperty.ePropInputType.None, "", "").[Range](0, Int32.MaxValue).AppliesImmediately()
        ' All eleven type toggles, through operator events, default to False. With the gateway
        ' enabled and no type checked, no alarm type is selected for forwarding.
        AddBool("NorbeTecGateway_IncludeSystem", "Include System Alarms", "Forward alarms of type System.", False, "").AppliesImmediately()
        AddBool("NorbeTecGateway_IncludeOPC", "Include OPC Alarms", "Forward alarms of type OPC.", False, "").AppliesImmediately()
        AddBool("NorbeTecGateway_IncludeTagClient", "Include Tag Client Alarms", "Forward alarms of type Tag Client.", False, "").AppliesImmediately()
        AddBool("NorbeTecGateway_IncludeHighHigh", "Include High High Alarms", "Forward alarms of type High High.", False, "").AppliesImmediately()
        AddBool("NorbeTecGateway_IncludeHigh", "Include High Alarms", "Forward alarms of type High.", False, "").AppliesImmediately()
        AddBool("NorbeTecGateway_IncludeLow", "Include Low Alarms", "Forward alarms of type Low.", False, "").AppliesImmediately()
        AddBool("NorbeTecGateway_IncludeLowLow", "Include Low Low Alarms", "Forward alarms of type Low Low.", False, "").AppliesImmediately()
        AddBool("NorbeTecGateway_IncludeDigital", "Include Digital Alarms", "Forward alarms of type Digital.", False, "").AppliesImmediately()
        AddBool("NorbeTecGateway_IncludeROC", "Include Rate of Change Alarms", "Forward alarms of type ROC.", False, "").AppliesImmediately()
        AddBool("NorbeTecGateway_IncludeTagEvent", "Include Tag Events", "Forward alarms of type Tag Event.", False, "").AppliesImmediately()
        AddBool("NorbeTecGateway_IncludeOperatorEvent", "Include Operator Events", "Forward alarms of type Operator Event.", False, "").AppliesImmediately()

        EndTab("NorbeTecGateway")

        ' The OEM tab holds a single free-text code field.
        BeginTab("OEM", "OEM", "appbar.Document.png", "")

        ' Per the help, the listed codes can be combined in one value. The help is built by
        ' joining one ControlChars.NewLine line per code, so a new code needs its own line here
        ' before it appears in the help text.
        AddStr("OEMCode", "OEM Code", "When this string is set the service will perform special operations.  You can use any of the following in combination with each other." &
               ControlChars.NewLine & "DBLOG - Logs data logging transactions for all logging groups to the directory specified for the error log under System Logging." &
               ControlChars.NewLine & "DBLOG-Logging Group Name - Logs data logging transactions for only a specific logging group to the directory specified for the error log under System Logging." &
               ControlChars.NewLine & "NETWORK - Logs all network communications to the directory specified for the error log under System Logging." &
               ControlChars.NewLine & "THREADS - Logs a transaction file for execution rates for all threads." &
               ControlChars.NewLine & "ALARMLOGCLEAREDDATETIMEUPDATESALARMDATETIME - Sets the alarm instance alarm date and time to the cleared date and time when the alarm clears." &
               ControlChars.NewLine & "HOLDTRIGGERVALUE - Holds the trigger value within the value updates to repost at the end of the data events." &
               ControlChars.NewLine & "MOVBADQUALITY - Sets the Tag quality to bad if a Calculation Tag with a moving statistic function and the data source is bad." &
               ControlChars.NewLine & "LOGTRENDCACHE - Logs the status of the internal trend cache to a file beginning with TrendCache at the time the OEM Code is set.  Set to blank and back to LOGTRENDCACHE again for each time you want to record to a file." &
               ControlChars.NewLine & "DISABLETAGCLIENTNETWORKALARM - Disables alarms from tag client network failures.", "")

        EndTab("OEM")

        ' Retain Values holds five toggle, path and frequency groups, each with a distinct file
        ' suffix, plus a shelved-alarm switch and a save-on-write switch.
        BeginTab("RetainValues", "Retain Values", "appbar.Value.png", "")

        AddBool("EnableRetainValuesFile", "Retain Values and Alarm Limits of" & ControlChars.NewLine & " Tags with Data Source of Value -->", "When the service stops and this property is enabled all tag values when the Tag has a Data Source of Value or Modbus-Slave and also all Alarm Limits when their data source is set to Value and also enabled will be stored to the file specified.  When the service starts it will read all of the values that have been stored and set them to the tag values and alarm limits.", False, "")
        ' Each retain file defaults to \RetainValues\ plus the short product name and its own
        ' suffix: RealTimeValues, TimesAndCounts, Totals, RealTimeTrends or RealTimeAlarms. Keep
        ' the suffixes distinct so two kinds never share a file.
        AddStr("RetainValuesFilePath", " -->", "The directory and filename to use to store the values and alarm limits.", "\RetainValues" & Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & ".RealTimeValues", ClassProperty.ePropInputType.Directory, "Visible,EnableRetainValuesFile.IsChecked")
        ' 0 saves only at shutdown; a value such as 6 also saves every 6 hours. The same rule
        ' holds for the other Frequency settings in this tab.
        AddInt("RetainValuesFrequency", "Frequency", "Frequency to save values to file.  A value of 0 will only save on system shutdown.", 0, ClassProperty.ePropInputType.None, "Visible,EnableRetainValuesFile.IsChecked", "Hours")
        ' Unlike the other retain toggles in this tab, this one is not followed by a path or
        ' frequency setting.
        AddBool("EnableRetainShelvesFile", "Retain Shelved Alarms -->", "When enabled, operator alarm shelves are remembered across a service restart: a shelved alarm keeps showing as Shelved (with who shelved it, the reason, and until when) and is still auto-cleared when its shelf expires. The shelve itself is always enforced by the tag's date-disable window regardless of this setting; this only preserves the shelve's identity and expiry cleanup. Disabled by default.", False, "")
        ' This starts the Times and Counts group of toggle, path and frequency. The path and
        ' frequency share this toggle's rule and hide together when it is off.
        AddBool("EnableTimeOnAndCountFile", "Retain Times and Counts -->", "When the service stops and this property is enabled all Time On and Counts values will be stored to the file specified.  When the service starts it will read all of the values that have been stored and set them to the Time On and Counts.", False, "")
        AddStr("TimeOnAndCountFilePath", " -->", "The directory and filename to use to store the Time On and Counts values.", "\RetainValues" & Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & ".TimesAndCounts", ClassProperty.ePropInputType.Directory, "Visible,EnableTimeOnAndCountFile.IsChecked")
        AddInt("RetainTimeOnAndCountFrequency", "Frequency", "Frequency to save time on and counts to file.  A value of 0 will only save on system shutdown.", 0, ClassProperty.ePropInputType.None, "Visible,EnableTimeOnAndCountFile.IsChecked", "Hours")
        AddBool("EnableRetainTotals", "Retain Totals -->", "When the service stops and this property is enabled all Total values will be stored to the file specified.  When the service starts it will read all of the values that have been stored and set them to the Totals.", False, "")
        AddStr("TotalsFilePath", " -->", "The directory and filename to use to store the Total values.", "\RetainValues" & Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & ".Totals", ClassProperty.ePropInputType.Directory, "Visible,EnableRetainTotals.IsChecked")
        AddInt("RetainTotalsFrequency", "Frequency", "Frequency to save totals to file.  A value of 0 will only save on system shutdown.", 0, ClassProperty.ePropInputType.None, "Visible,EnableRetainTotals.IsChecked", "Hours")
        ' This starts the realtime trend group of toggle, path and frequency. Per its help, stored
        ' values are loaded back into the realtime trend cache at start.
        AddBool("EnableRetainTrendsFile", "Retain Real-Time Trends -->", "When the service stops and this property is enabled all realtime trend values will be stored to the file specified.  When the service starts it will read all of the values that have been stored and set them to the realtime trend cache.", False, "")
        AddStr("RetainTrendsFilePath", " -->", "The directory and filename to use to store the realtime trend values.", "\RetainValues" & Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & ".RealTimeTrends", ClassProperty.ePropInputType.Directory, "Visible,EnableRetainTrendsFile.IsChecked")
        AddInt("RetainTrendsFrequency", "Frequency", "Frequency to save trend values to file.  A value of 0 will only save on system shutdown.", 0, ClassProperty.ePropInputType.None, "Visible,EnableRetainTrendsFile.IsChecked", "Hours")
        ' This starts the realtime alarm group of toggle, path and frequency. Per its help, stored
        ' instances are restored as realtime alarm instances at start.
        AddBool("EnableRetainAlarmsFile", "Retain Real-Time Alarms -->", "When the service stops and this property is enabled all realtime alarm instances will be stored to the file specified.  When the service starts it will read all of the alarm instances that have been stored and set them to the realtime alarm instances.", False, "")
        AddStr("RetainAlarmsFilePath", " -->", "The directory and filename to use to store the realtime alarm instances.", "\RetainValues" & Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & ".RealTimeAlarms", ClassProperty.ePropInputType.Directory, "Visible,EnableRetainAlarmsFile.IsChecked")
        AddInt("RetainAlarmsFrequency", "Frequency", "Frequency to save alarm limits to file.  A value of 0 will only save on system shutdown.", 0, ClassProperty.ePropInputType.None, "Visible,EnableRetainAlarmsFile.IsChecked", "Hours")
        ' This stands apart from the retain files. Per its help, it saves the whole tag
        ' configuration on each write to a Value or File tag, so frequent writes mean equally
        ' frequent saves.
        AddBool("SaveTagConfigurationOnWriteToValues", "Save Tag Configuration Write" & ControlChars.NewLine & " to Tag with Data Source of Value", "Will store the entire tag configuration each time a write occurs to a Tag with a Data Source of Value or File.", False, "")

        EndTab("RetainValues")

        ' The History tab holds a date format pair and a cap on web alarm history records.
        BeginTab("History", "History", "appbar.DB.png", "")

        AddBool("EnableHistoryDateFormat", "Enable History Date Format -->", "This property is required when the database engine language is set to something different than the operating system regional language setting.", False, "")
        ' This has the same default pattern as the Time tab formats but its own key. Per the
        ' toggle's help, it is for a database language that differs from the operating system's
        ' regional setting.
        AddStr("HistoryDateFormat", "", "", "yyyy-MM-dd HH:mm:ss", "Visible,EnableHistoryDateFormat.IsChecked")
        ' Per the help, at the default of 100, a web request for 250 alarm history records
        ' receives at most 100.
        AddInt("MaxWebAlarmRecords", "Maximum Web Alarm Records", "The maximum number of alarm history records to return to a web client request.", 100, "", "")

        EndTab("History")

        BeginTab("FileDataSource", "File Data Source", "appbar.File.png", "")

        ' Per its help, this names the Alarm Group given to error alarms from saving or loading
        ' file values. The default text matches the tab key.
        AddStr("FileDataSourceAlarmGroup", "Alarm Group for Errors", "The Alarm Group to assign to alarm instances for errors when an error occurs with saving or loading a value to the file.", "FileDataSource", "")

        EndTab("FileDataSource")

        ' The Data Log tab holds a server name override and a connection cap.
        BeginTab("DataLog", "Data Log", "appbar.DB.png", "")

        AddBool("OverrideDataLogServerNames", "Override All Data Log Servers", "When this property is enabled all database servers of all Data Logging groups is set to the Database Server Name specified here.", False, "")
        ' This shows only while the override is checked. Per its help, the name then replaces the
        ' database server in every data logging group, and the default is localhost.
        AddStr("DataLogServerName", "Database Server Name", "The server string to use in all data logging groups.", "localhost", "Visible,OverrideDataLogServerNames.IsChecked")
        ' The Detail's example of 10 connections for 30 groups gives 3 groups per connection. With
        ' the default of 100, the same 30 groups fall below the limit.
        AddInt("MaxDBConnections", "Maximum Connections / Database", "The maximum number of Database connections that data logging will use for data logging groups that share the same database server and authentication.", 100, "", "").Detail("As example with a value of 10 if there are 30 data logging groups all use the same database engine and authentication for connection there will be 10 connections made to the database engine with 3 logging groups defined to each connection.")

        EndTab("DataLog")

        ' The Trending tab holds the longest realtime window and the stepped trend settings.
        BeginTab("Trending", "Trending", "appbar.Trends.png", "")

        ' 86400 seconds is 24 hours, the longest window any realtime trend may span.
        AddInt("LongestAllowedTrendTimeFrame", "Longest Realtime Time Frame", "The maximum time frame for any realtime trend window.", 86400, ClassProperty.ePropInputType.None, "", "Seconds").Detail("Because realtime trending uses RAM it is important to set this number correctly based on the number of tags enabled for trending and the operating system RAM available.")
        ' This is off by default. Only while it is checked does TrendNumberOfSteps show and the
        ' realtime trend pause at each step boundary.
        AddBool("TrendStepped", "Enable Stepped Trend", "This will pause the realtime trend update at a specified number of steps over the time frame of the trend window." & ControlChars.NewLine & "The time for each step will be the time frame in the trend window divided by the number of steps.", False, "")
        ' Step time is the trend time frame divided by this count. With the default of 12, an
        ' 86400 s window gives 7200 s steps, and a 3600 s window gives 300 s steps.
        AddInt("TrendNumberOfSteps", "Number of Steps", "This is the number of steps in each realtime trend time frame that the realtime trending will freeze at until the next time matching each is reached." & ControlChars.NewLine & "The time for each step will be the time frame in the trend window divided by the number of steps.", 12, ClassProperty.ePropInputType.None, "Visible,TrendStepped.IsChecked", "")

        EndTab("Trending")

        ' The Data Route tab holds three settings for writing to bad-quality targets and passing
        ' quality with writes.
        BeginTab("DataRoute", "Data Route", "appbar.Tag.png", "")

        ' This defaults to True. Per the help, it must stay on when the targets are MQTT,
        ' Sparkplug B or the other cloud connectors it names, or their writes stop while quality
        ' is bad.
        AddBool("WriteWhenBad", "Allow Write to Bad Quality Targets", "When disabled writes will not occur to tags with bad data quality." & ControlChars.NewLine & "Required for MQTT, Sparkplug B, and AWS.", True, "")
        AddBool("IncludeQualityWithWrites", "Include Quality with Writes to OPC", "Include the OPC Quality in writes to Classic OPC Servers.", False, "")
        ' No visibility rule ties this to WriteWhenBad. Per its help, at the default a value is
        ' written every 10 seconds while the destination quality stays bad.
        AddInt("WriteFrequencyWhenBad", "Write Frequency When Bad Quality", "The frequency to write values when the destination data quality is bad.", 10, ClassProperty.ePropInputType.None, "", "Seconds")

        EndTab("DataRoute")

        ' The Drivers tab holds controller timestamps, the driver thread cap, the interface reset
        ' switches, the retry delay and the polling switch.
        BeginTab("Drivers", "Drivers", "appbar.Drivers.png", "")

        AddBool("TimeStampFromABandSiemens", "Use TimeStamp from Controllers", "When enabled the timestamp from AB and Siemens controller values is used; when disabled the local CPU clock time is used.", True, "").Detail("All values from AB and Siemens controllers include a timestamp.  When this property is enabled the timestamp from the controller values will be used.  When disabled the timestamp for the values will be set to the local CPU clock time when they are received from the controller.")
        ' Per the help, the cap applies only when more interfaces are defined than this number.
        ' With 250 interfaces and the default of 200, 200 threads are used. With 150 interfaces,
        ' the cap has no effect.
        AddInt("MaxDriverInterfaceThreads", "Maximum Driver Threads", "The maximum number of threads to allocate for driver interfaces when the number of driver interfaces defined is more than this number.  The number to use depends on the system resources available.", 200, "", "")
        ' By default an interface is reset on a channel failure but not on a device failure.
        ' RetryASCOMMTime then waits 60 seconds by default before reconnecting after either error.
        AddBool("ResetASCOMMOnChannelError", "Reset Interface on Channel Error", "Reset the driver interface on a channel failure when the Driver type is AB Logix, AB Classic, or Siemens.", True, "")
        AddBool("ResetASCOMMOnDeviceError", "Reset Interface on Device Error", "Reset the driver interface on a device failure when the Driver type is AB Logix, AB Classic, or Siemens.", False, "")
        AddInt("RetryASCOMMTime", "Retry Connection Time After Error", "The time delay after a channel or device error for AB Logix AB Classic and Siemens.", 60, ClassProperty.ePropInputType.None, "", "Seconds")
        ' This is on by default. Per the help, turning it off helps isolate invalid addresses at
        ' the cost of the faster optimized polling.
        AddBool("SiemensOptimizedPolling", "Siemens Optimized Polling", "Can be set to false to isolate invalid addresses in Siemens Tags.  Leave enabled for fastest performance in production.", True, "")

        EndTab("Drivers")

        ' ===================================================================
        ' Audit tab
        ' -------------------------------------------------------------------
        ' Controls audit recording (options / configuration / runtime audit).
        ' ===================================================================
        BeginTab("Audit", "Audit Trail", "appbar.journal.png", "")

        ' Defaults to True, so auditing is on in a fresh configuration. Per its help, switching it
        ' off is itself recorded.
        AddBool("AuditOptions_Enabled",
                "Audit trail enabled",
                "Master switch. When off, no audit rows are written regardless of per-event toggles below. The audit-options-changed meta-row still records the disable so the trail can't be silently turned off.",
                True, "")

        ' This also decides when the daily audit file rolls over. Switching it moves rollover, and
        ' the timestamps in entries, between UTC and local time.
        AddBool("AuditOptions_TimestampUseUtc",
                "Timestamps in UTC",
                "When checked, audit entries and daily-file rollovers use UTC. When unchecked, local time.",
                True, "")

        ' 36500 days is 100 years of 365 days; 0 keeps rotated files forever, per the Detail.
        AddInt("AuditOptions_RetentionDays",
               "Retain days",
               "Days to keep rotated daily audit files. Older files are deleted on rollover.",
               365,
               ClassProperty.ePropInputType.None,
               "",
               "Days").Detail("0 = keep forever.").Range(0, 36500)

        ' This and the save, load and CSV import toggles default to True, so configuration changes
        ' are audited from the first start while the master switch is on.
        AddBool("AuditOptions_AuditConfigCrud",
                "Audit configuration changes",
                "Record Add / Update / Delete of Tags, Drivers, Data Logging Groups, and every other ConfigType.",
                True, "")

        AddBool("AuditOptions_AuditSaveLoad",
                "Audit Save/Load configuration",
                "Record Save Configuration and Load Configuration operations.",
                True, "")

        AddBool("AuditOptions_AuditCsvImport",
                "Audit CSV imports",
                "Record every CSV Import operation.",
                True, "")

        ' CSV exports and tag value writes default to False. Per their help, both can produce
        ' heavy log volume.
        AddBool("AuditOptions_AuditCsvExport",
                "Audit CSV exports",
                "Record every CSV Export operation. Off by default - exports are read-only and can produce volume.",
                False, "")

        AddBool("AuditOptions_AuditTagValueWrites",
                "Audit tag value writes",
                "Record runtime tag value writes from Excel / HMI / OPC clients. WARNING: may produce excessive log volume in high-frequency systems.",
                False, "")

        ' Per its help, the options-changed and options-loaded rows are written even with this
        ' off. The trail therefore keeps a record of audit setting changes however the event
        ' toggles are set.
        AddBool("AuditOptions_AuditEngineLifecycle",
                "Audit engine lifecycle",
                "Record engine start / stop and audit-subsystem events. The audit-options-changed and audit-options-loaded rows always record regardless of this toggle.",
                True, "")

        ' Audit is the last tab. Any tab added later must come before the Return below for its
        ' settings to appear in the returned list.
        EndTab("Audit")

        ' List is a reference type, so the caller receives the same object held in m_TagProps, not
        ' a copy.
        Return m_TagProps

    End Function

End Class
