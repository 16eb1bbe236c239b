' Builds the default report property set and two fixed lists of security names.
' GetDefaultReportsConfig registers each report setting through the Add helpers, giving a key, a
' display label, help text, usually a default, and often a "Visible," condition that names other
' properties by key. It returns the m_TagProps field rather than a local list, and nothing here
' clears that field first, so the result is whatever m_TagProps holds after these calls run. The
' two Friend functions GetSecDisableNames and GetSecEnableNames share no state with it: each
' builds a new list on every call and returns it as an array.
Imports BrateRa
Public Partial Class ClassOASProperties

    ''' <summary>
    ''' Each condition after the "Visible," prefix combines terms with &amp; (and), | (or), ! (not)
    ''' and parentheses. A term is either Key.EnumMember, which tests the current value of an enum
    ''' property, or Key.IsChecked, which tests a boolean property. Enum member names write a space
    ''' as _x_, so ExecutionType.Event_x_Tag stands for the value the help text calls "Event Tag".
    ''' </summary>
    Public Function GetDefaultReportsConfig() As List(Of ClassProperty)

        AddStr("Name", "Report Name", "The name used to identify the report." & vbCrLf &
                    "The name will bue used for reference for .NET and REST API programmatic methods and will appear in System Errors if an error occurs.")

        ' The File input type lets the editor offer a file chooser instead of plain text entry.
        AddStr("XMLFile", "Report File", "The file name for the report configuration.", ClassProperty.ePropInputType.File)

        AddEnum("ReportType", "Report Type", "Set the desired report type.  The type will automatically be set from the file file name that is selected." & vbCrLf &
                "   Classic: The report file is a Classic report" & vbCrLf &
                "   Section: The report file is a Section report" & vbCrLf &
                "   RDLorPage: The report file is a Page report or RDL report", ReportTypes.RDLorPage)

        ' The default is Nothing, and the property shows only for Classic reports, where a
        ' template file can hold more than one report.
        AddEnum("XMLReport", "Report", "The report within the Classic XML file.", Nothing, "Visible,ReportType.Classic")

        AddEnum("OutputTypeClassic", "Output Type", "The type of report to generate from the Classic report templates.", ReportOutputClassicTypes.PDF_x_with_x_System_x_Fonts, "Visible,ReportType.Classic")

        AddEnum("OutputTypeSection", "Output Type", "The type of report to generate from a Section Report template.", ReportOutputSectionTypes.PDF, "Visible,ReportType.Section")

        AddEnum("OutputTypePage", "Output Type", "The type of report to generate from a Page or RDL Report template.", ReportOutputPageTypes.PDF, "Visible,ReportType.RDLorPage")

        ' Both terms must hold. For example, a Section report never shows this even if
        ' OutputTypePage was left at Microsoft_x_Excel, because ReportType.RDLorPage fails.
        AddEnum("ExcelType", "Excel Type", "The type of Excel file to generate from a Page or RDL Report template.", ExcelFileTypes.XLSX, "Visible,ReportType.RDLorPage & OutputTypePage.Microsoft_x_Excel")

        AddEnum("ImageType", "Image Type", "The type of image file to generate from a Page or RDL Report template.", ImageTypes.PNG, "Visible,ReportType.RDLorPage & OutputTypePage.Images")

        AddStr("OutputPath", "Output Path", "The file page to generate the report." & vbCrLf &
                                           "If the path is to a remote network drive set the securtiy access for the directory to allow the SYSTEM account of the PC where the " & OEM_Engine_Service & " is running.", ClassProperty.ePropInputType.Directory, "Visible,(ReportType.Classic & !OutputTypeClassic.Printer) | (ReportType.Section & !OutputTypeSection.Printer) | (ReportType.RDLorPage & !OutputTypePage.Printer)")

        ' This condition mirrors the one on OutputPath without the ! marks, so the printer name
        ' and the output path are never visible together.
        AddStr("PrinterNameToUse", "Printer Name", "The printer to use when the Output Type is set to Printer." & vbCrLf &
               "The printer name is set in the operating system printers.", "Visible,(ReportType.Classic & OutputTypeClassic.Printer) | (ReportType.Section & OutputTypeSection.Printer) | (ReportType.RDLorPage & OutputTypePage.Printer)")

        AddBool("UseTagValueForOutputPath", "Set Output Path from Tag", "Set the Output Path with a Tag Value.", False, "Visible,(ReportType.Classic & !OutputTypeClassic.Printer) | (ReportType.Section & !OutputTypeSection.Printer) | (ReportType.RDLorPage & !OutputTypePage.Printer)")

        ' The label is empty and the key is shown through the "Set Output Path from Tag" checkbox
        ' above it. The condition appends the IsChecked term to the same printer-exclusion
        ' expression used by OutputPath.
        AddStr("TagForOutputPath", "", "Tag whose string value provides the report output path.", ClassProperty.ePropInputType.Tag, "Visible,(ReportType.Classic & !OutputTypeClassic.Printer) | (ReportType.Section & !OutputTypeSection.Printer) | (ReportType.RDLorPage & !OutputTypePage.Printer) & UseTagValueForOutputPath.IsChecked").Detail("Used when Set Output Path from Tag is enabled. The tag value should be a valid file path.")

        ' Only the date part defaults to True. The hour and minute switches below default to False
        ' and are independent booleans, so any combination can be turned on.
        AddBool("AppendDateToFileName", "Append Date to Output Path ", "Appends yyyymmdd to file name of report generated.", True, "Visible,(ReportType.Classic & !OutputTypeClassic.Printer) | (ReportType.Section & !OutputTypeSection.Printer) | (ReportType.RDLorPage & !OutputTypePage.Printer)")

        AddBool("AppendHourToFileName", "Append Hour to Output Path ", "Appends hh to file name of report generated.", False, "Visible,(ReportType.Classic & !OutputTypeClassic.Printer) | (ReportType.Section & !OutputTypeSection.Printer) | (ReportType.RDLorPage & !OutputTypePage.Printer)")

        AddBool("AppendMinuteToFileName", "Append Minute to Output Path ", "Appends mm to file name of report generated.", False, "Visible,(ReportType.Classic & !OutputTypeClassic.Printer) | (ReportType.Section & !OutputTypeSection.Printer) | (ReportType.RDLorPage & !OutputTypePage.Printer)")

        AddBool("PrinterUseCustomSize", "Use Custom Size", "Set the printer paper size to a custom size.", False, "Visible,(ReportType.Classic & OutputTypeClassic.Printer) | (ReportType.Section & OutputTypeSection.Printer) | (ReportType.RDLorPage & OutputTypePage.Printer)")

        AddDouble("PrinterCustomWidth", "Width -->", "Set the printer paper width in inches.", 8.5, "Visible,(ReportType.Classic & OutputTypeClassic.Printer) | (ReportType.Section & OutputTypeSection.Printer) | (ReportType.RDLorPage & OutputTypePage.Printer) & PrinterUseCustomSize.IsChecked", "Inches")

        AddDouble("PrinterCustomHeight", "Height", "Set the printer paper height in inches.", 11.0, "Visible,(ReportType.Classic & OutputTypeClassic.Printer) | (ReportType.Section & OutputTypeSection.Printer) | (ReportType.RDLorPage & OutputTypePage.Printer) & PrinterUseCustomSize.IsChecked", "Inches")

        ' The default is None, and each scheduling property below requires one specific
        ' ExecutionType value, so none of them is visible until a type is chosen.
        AddEnum("ExecutionType", "Execution Type", "When the report will be generated", ReportExecutionTypes.None)

        ' The default of 3600 seconds gives one run per hour, and the value applies only to
        ' Continuous.
        AddInt("ExecutionRate", "Execution Rate", "The frequency the report will be generated in seconds when the Execution Type is set to Continuous.", 3600, ClassProperty.ePropInputType.Generic, "Visible,ExecutionType.Continuous", "Seconds")

        ' The default is day 1. The help text gives 31 a month-end meaning, which sets it apart
        ' from other values.
        AddInt("DayOfMonth", "Day of Month", "The day each month the report will be generated when the Execution Type is set to Monthly.  Use 31 to generate the report on the last day of each month.", 1, ClassProperty.ePropInputType.Generic, "Visible,ExecutionType.Monthly")

        AddEnum("DayOfWeek", "Day of Week", "The day each week the report will be generated when the Execution Type is set to Weekly.", DayOfWeekTypes.Monday, "Visible,ExecutionType.Weekly")

        ' This is the only schedule setting shared by several execution types: it is visible when
        ' any of Daily, Weekly or Monthly is selected.
        AddTime("TimeOfDay", "Time of Day", "The time of day the report will be generated when the Execution Type is set to Daily, Weekly, or Monthly.", "Visible,ExecutionType.Daily | ExecutionType.Weekly | ExecutionType.Monthly")

        AddStr("TagForExecution", "Tag", "The Tag value that will trigger the report generatiion when the Execution Type is set to Event Tag.", ClassProperty.ePropInputType.Tag, "Visible,ExecutionType.Event_x_Tag")

        ' The key is OffsetTime, but the label and help text treat the value as a minute within
        ' each hour. The default of 0 means on the hour.
        AddInt("OffsetTime", "Execute Minute", "The minute at each hour the report will be generated when the Execution Type is set to Hourly.", 0, ClassProperty.ePropInputType.Generic, "Visible,ExecutionType.Hourly")

        ' Detail and Related are chained on the value AddEnum returns. Related refers to other
        ' entries by display label ("Filter Field", "Query String"), not by key.
        AddEnum("FilterType", "Filter", "Date and time filter applied to the report's data source.", ReportFilterTypes.None).Detail("Appends a WHERE clause on the date and time field to the data source. Set to None when using the Query String property on its own, so no extra date/time criteria are added.").Related("Filter Field", "Query String")
        AddStr("FilterField", "Filter Field -->", "The field name for the Date and Time field to use with the Filter.", "DateAndTime", "Visible,!FilterType.None")

        ' The default is a single quote. The help text gives # as the alternative delimiter.
        AddStr("FilterChar", "Filter Character", "The date and time field Set as ' for SQL Server or # for Access.", "'", "Visible,!FilterType.None")

        ' The value is in seconds. The default of 3600 reaches back one hour from the current
        ' time.
        AddInt("CustomTime", "Last Time", "The amount of time to obtain back from the current time in seconds.", 3600, ClassProperty.ePropInputType.Generic, "Visible,FilterType.Custom", "Seconds")

        AddStr("QueryString", "Query String", "Text appended to the report's data source, typically a WHERE statement.", "Visible,!UseTagValueForQueryString.IsChecked").Detail("Set the Filter Type to None to use this property on its own. For an RDL report with multiple DataSets, separate each query string with ::: (three colons).").Related("Filter", "Override Entire DataSource")
        ' This has no visibility condition, so it stays on screen even when the query text comes
        ' from a tag.
        AddBool("OverrideWithQueryString", "Override Entire DataSource", "Replace the report's entire data source with the Query String.", False).Detail("When enabled, the Query String must be a complete SELECT statement rather than a WHERE clause.").Example("SELECT DateAndTime, myField01, myField02 FROM myTable WHERE DateAndTime > DATEADD(hh,-24,CURRENT_TIMESTAMP)").Related("Query String")

        ' This overload takes no default and no condition, so the checkbox is always shown. A
        ' trailing "-->" in a label marks a checkbox whose unlabeled tag field follows it.
        AddBool("UseTagValueForQueryString", "Set Query String with Tag -->", "Set the Query String property dynamically from a Tag value.")

        AddStr("TagForQueryString", "", "", ClassProperty.ePropInputType.Tag, "Visible,UseTagValueForQueryString.IsChecked")

        AddBool("UseTagValueForConfirmation", "Enable Confirmation Tag -->", "When enabled it will set a Boolean Tag value to false when the report first executes, and then true when completed successfully.")

        AddStr("TagForConfirmation", "", "", ClassProperty.ePropInputType.Tag, "Visible,UseTagValueForConfirmation.IsChecked")

        AddBool("UseTagValueForErrors", "Enable Error Tag -->", "When enabled it will set an Integer Tag value to 0 when the report first executes, and then to a none zero value if there is an error in generating the report." & vbCrLf &
                                                                "0 = No Error" & vbCrLf &
                                                                "1 = Error generating report" & vbCrLf &
                                                                "2 = Not licensed" & vbCrLf &
                                                                "3 = E-mail could not be sent")

        AddStr("TagForErrors", "", "", ClassProperty.ePropInputType.Tag, "Visible,UseTagValueForErrors.IsChecked")

        AddBool("EmailEnable", "E-Mail with Report Attached -->", "Enable sending emails each time report is generated and attach the report to the email. Do not use Printer output type when sending emails.")

        ' This is registered as an object with the Button input type, so it shows as an action in
        ' the editor rather than as a stored value.
        AddObject("TestReportEmail", "Test Email", "Test sending an email to the To Address with the Outgoing Mail Server.", ClassProperty.ePropInputType.Button, "Visible,EmailEnable.IsChecked")

        AddBool("EmailWithoutGeneratingReport", "Send E-Mail without Report", "When enabled an E-Mail is sent without generating a report.", False, "Visible,EmailEnable.IsChecked")

        AddStr("EmailFrom", "From Address", "The sending email address to use.", "Visible,EmailEnable.IsChecked")

        AddStr("EmailTo", "To Addresses", "The email addresses to send to.  When sending to multiple addresses separate  each one with a semicolon or a comma.  When Set To Address with Tag is used this property is not applicable.", "Visible,EmailEnable.IsChecked & !UseTagValueForEMailToAddress.IsChecked")

        AddBool("UseTagValueForEMailToAddress", "Set To Address with Tag -->", "When enabled the To Address is set by a Tag Value.  The Tag should be a string and the value should be one or more valid email addresses.  When sending to multiple addresses separate  each one with a semicolon or a comma.", False, "Visible,EmailEnable.IsChecked")

        ' Both terms are required, so checking the tag box alone does not show this field while
        ' e-mail is off.
        AddStr("TagForEMailToAddress", "", "Tag whose string value sets the To addresses dynamically.", ClassProperty.ePropInputType.Tag, "Visible,UseTagValueForEMailToAddress.IsChecked  & EmailEnable.IsChecked").Detail("Used when Set To Address with Tag is enabled. The tag should be a string holding one or more valid email addresses, separated by a semicolon or comma for multiple recipients.")
        AddStr("EMailCCAddress", "CC Addresses", "The email addresses to carbon copy.  When sending to multiple addresses separate  each one with a semicolon or a comma.", "Visible,EmailEnable.IsChecked")

        AddStr("EmailSmtpServer", "Outgoing Mail Server", "The outgoing mail server to use.
When using a gmail account to send emails an app password should be used.
See https://support.google.com/mail/answer/185833?hl=en
Port 587
Enable TLS12
User Name will be your gmail email address including @gmail.com.
Password will be the app password you create.", "Visible,EmailEnable.IsChecked")

        ' The default port is 25, while the help text for the mail-server case it describes gives
        ' 587. That value must be entered by hand.
        AddInt("EMailOutgoingPortNumber", "Outgoing Port Number", "The port number to use for sending the emails.
When using a gmail account to send emails an app password should be used.
See https://support.google.com/mail/answer/185833?hl=en
Port 587
Enable TLS12
User Name will be your gmail email address including @gmail.com.
Password will be the app password you create.", 25, ClassProperty.ePropInputType.Generic, "Visible,EmailEnable.IsChecked")

        AddBool("AlternateMailConnection", "Use Alternate Connection", "Enable to use LimiLabs email client.  When disabled uses standard mail SMTPClient.", False, "Visible,EmailEnable.IsChecked")

        ' Unlike the other AddBool calls, this one passes an input type before the condition,
        ' which selects a different overload.
        AddBool("EMailSSL", "Enable SSL", "Enable or disable SSL for sending the emails.
When using a gmail account to send emails an app password should be used.
See https://support.google.com/mail/answer/185833?hl=en
Port 587
Enable TLS12
User Name will be your gmail email address including @gmail.com.
Password will be the app password you create.", False, ClassProperty.ePropInputType.Generic, "Visible,EmailEnable.IsChecked")

        AddBool("EmailSSL3", "Enable SSL3", "Enable or disable Security Protocol SSL3 for sending the emails.", False, "Visible,EmailEnable.IsChecked")

        AddBool("EmailTLS", "Enable TLS", "Enable or disable Security Protocol TLS for sending the emails.", False, "Visible,EmailEnable.IsChecked")

        AddBool("EmailTLS11", "Enable TLS11", "Enable or disable Security Protocol TLS11 for sending the emails.", False, "Visible,EmailEnable.IsChecked")

        AddBool("EmailTLS12", "Enable TLS12", "Enable or disable Security Protocol TLS12 for sending the emails.", False, "Visible,EmailEnable.IsChecked")

        AddBool("EMailUseCredentials", "Enable User Credentials", "Enable to specify the sending account user name and password.", False, "Visible,EmailEnable.IsChecked")

        AddStr("EMailUsername", "User Name", "The user name for the sending account.", "Visible,EMailUseCredentials.IsChecked & EmailEnable.IsChecked")

        AddStr("EMailPassword", "Password", "The password for the sending account.", ClassProperty.ePropInputType.Password, "Visible,EMailUseCredentials.IsChecked & EmailEnable.IsChecked")

        AddStr("EmailSubject", "Subject", "The subject to use when sending an email.", OEM_Short_Product_Name & " Report", "Visible,EmailEnable.IsChecked")
        AddBool("EmailSubjectAppendFileName", "Append File Name to Subject", "When enabled the file name of the report is appended to the subject.", True, "Visible,EmailEnable.IsChecked")
        AddBool("EmailSubjectAppendDateTime", "Append Date and Time to Subject", "When enabled the Date and Time is appended to the subject.", True, "Visible,EmailEnable.IsChecked")
        AddStr("EmailSubjectAppendDateTimeFormat", "Date Format", "The format of the Date and Time when appended to the subject.", "MM/dd/yyyy HH:mm:ss", "Visible,EmailEnable.IsChecked")
        AddStr("EmailBody", "Email Body", "The text to include in the email message.", OEM_Short_Product_Name & " Report", "Visible,EmailEnable.IsChecked")
        AddBool("EmailBodyAppendFileName", "Append File Name to Body", "When enabled the file name of the report is included in the message body.", True, "Visible,EmailEnable.IsChecked")
        AddBool("EmailBodyAppendDateTime", "Append Date and Time to Body", "When enabled the Date and Time is included in the message body.", True, "Visible,EmailEnable.IsChecked")
        AddStr("EmailBodyAppendDateTimeFormat", "Date Format", "The format of the Date and Time when included in the message body.", "MM/dd/yyyy HH:mm:ss", "Visible,EmailEnable.IsChecked")


        ' The caller receives the field itself, not a copy made here, so changes to the returned
        ' list act on m_TagProps.
        Return m_TagProps
    End Function

    ''' <summary>
    ''' Returns nine fixed names, each ending in "DisableAll" and covering one area (tag browsing,
    ''' drivers, reads, writes, trends, alarms). A new array is built on every call, so a caller
    ''' that edits it does not change later results.
    ''' </summary>
    Friend Function GetSecDisableNames() As String()

        Dim tmp As New List(Of String)
        tmp.Add("BrowseTagsDisableAll")
        tmp.Add("DriversDisableAll")
        tmp.Add("ReadTagsDisableAll")
        tmp.Add("WriteTagsDisableAll")
        tmp.Add("TrendRealTimeDisableAll")
        tmp.Add("TrendHistoryDisableAll")
        tmp.Add("AlarmAckGroupsDisableAll")
        tmp.Add("AlarmRealTimeGroupsDisableAll")
        tmp.Add("AlarmHistoryGroupsDisableAll")
        Return tmp.ToArray

    End Function

    ''' <summary>
    ''' Returns a fixed list of operation names, also rebuilt on every call. The names are grouped
    ''' by area, each group mostly following a get-names / add / delete / set / get / save / load
    ''' pattern.
    ''' </summary>
    Friend Function GetSecEnableNames() As String()
        Dim tmp As New List(Of String)

        ' The first block covers runtime control, status, browsing, licensing and custom objects
        ' before the per-area groups begin.
        tmp.Add("StartRuntime")
        tmp.Add("StopRuntime")
        tmp.Add("GetSystemStatus")
        tmp.Add("BrowseOPCServers")
        tmp.Add("GetNetworkNodeNames")
        tmp.Add("KillLicense")
        tmp.Add("UpdateOASVersion")
        tmp.Add("GetCustomObjectNames")
        tmp.Add("SetCustomObject")
        tmp.Add("GetCustomObject")
        tmp.Add("DeleteCustomObject")
        tmp.Add("ClearCustomObjects")
        tmp.Add("BrowseFiles")
        tmp.Add("AddTagGroup")
        tmp.Add("DeleteTagGroup")
        tmp.Add("RenameTagGroup")
        tmp.Add("AddTag")
        tmp.Add("DeleteTag")
        tmp.Add("DeleteAllTags")
        tmp.Add("GetTagGroupNames")
        tmp.Add("GetTagNames")
        tmp.Add("SetTagParameter")
        tmp.Add("GetTagParameter")
        tmp.Add("SaveTagConfiguration")
        tmp.Add("LoadTagConfiguration")
        tmp.Add("GetDataLoggingGroupNames")
        tmp.Add("AddDataLoggingGroup")
        tmp.Add("DeleteDataLoggingGroup")
        tmp.Add("SetDataLoggingParameter")
        tmp.Add("GetDataLoggingParameter")
        tmp.Add("SaveDataLoggingConfiguration")
        tmp.Add("LoadDataLoggingConfiguration")
        tmp.Add("GetAlarmGroupNames")
        tmp.Add("AddAlarmsProgrammatically")
        tmp.Add("DeleteAlarms")
        tmp.Add("AddAlarmComments")
        tmp.Add("EditAlarmComments")
        tmp.Add("GetAlarmLoggingGroupNames")
        tmp.Add("AddAlarmLoggingGroup")
        tmp.Add("DeleteAlarmLoggingGroup")
        tmp.Add("SetAlarmLoggingParameter")
        tmp.Add("GetAlarmLoggingParameter")
        tmp.Add("SaveAlarmLoggingConfiguration")
        tmp.Add("LoadAlarmLoggingConfiguration")
        tmp.Add("GetAlarmNotificationGroupNames")
        tmp.Add("AddAlarmNotificationGroup")
        tmp.Add("DeleteAlarmNotificationGroup")
        tmp.Add("SetAlarmNotificationParameter")
        tmp.Add("GetAlarmNotificationParameter")
        tmp.Add("SaveAlarmNotificationConfiguration")
        tmp.Add("LoadAlarmNotificationConfiguration")
        tmp.Add("GetReportNames")
        tmp.Add("AddReport")
        tmp.Add("DeleteReport")
        tmp.Add("SetReportParameter")
        tmp.Add("GetReportParameter")
        tmp.Add("SaveReportConfiguration")
        tmp.Add("LoadReportConfiguration")
        tmp.Add("GetRecipeNames")
        tmp.Add("AddRecipe")
        tmp.Add("DeleteRecipe")
        tmp.Add("SetRecipeParameter")
        tmp.Add("GetRecipeParameter")
        tmp.Add("SaveRecipeConfiguration")
        tmp.Add("LoadRecipeConfiguration")
        tmp.Add("GetDataRouteGroupNames")
        tmp.Add("AddDataRouteGroup")
        tmp.Add("DeleteDataRouteGroup")
        tmp.Add("SetDataRouteParameter")
        tmp.Add("GetDataRouteParameter")
        tmp.Add("SaveDataRouteConfiguration")
        tmp.Add("LoadDataRouteConfiguration")
        tmp.Add("GetUDPBroadcastIPAddresses")
        tmp.Add("AddUDPBroadcastIPAddress")
        tmp.Add("DeleteUDPBroadcastIPAddress")
        tmp.Add("SetUDPBroadcastParameters")
        tmp.Add("GetUDPBroadcastParameters")
        tmp.Add("SaveUDPBroadcast")
        tmp.Add("LoadUDPBroadcast")
        tmp.Add("AddRemoteSCADAHostServers")
        tmp.Add("DeleteRemoteSCADAHostServers")
        tmp.Add("SetRemoteSCADAHostServers")
        tmp.Add("GetRemoteSCADAHostServers")
        tmp.Add("SaveRemoteSCADAHostServers")
        tmp.Add("LoadRemoteSCADAHostServers")
        ' The security group covers both security groups and users, each with its own names, add,
        ' remove, set and get entries, then shared save and load entries.
        tmp.Add("GetSecurityGroupNames")
        tmp.Add("AddSecurityGroup")
        tmp.Add("RemoveSecurityGroup")
        tmp.Add("SetSecurityParameter")
        tmp.Add("GetSecurityParameter")
        tmp.Add("GetSecurityUserNames")
        tmp.Add("AddUser")
        tmp.Add("RemoveUser")
        tmp.Add("SetUserParameter")
        tmp.Add("GetUserParameter")
        tmp.Add("SaveSecurity")
        tmp.Add("LoadSecurity")
        tmp.Add("SetOptions")
        tmp.Add("GetOptions")
        tmp.Add("SaveOptions")
        tmp.Add("LoadOptions")

        ' The driver operations come after the options block, set apart by a blank line. Unlike
        ' the other areas, they have no save or load names.
        tmp.Add("AddDriver")
        tmp.Add("DeleteDriver")
        tmp.Add("GetDriverNames")
        tmp.Add("SetDriverParameter")
        tmp.Add("GetDriverParameter")

        Return tmp.ToArray

    End Function


End Class
