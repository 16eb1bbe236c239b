' Builds the default set of properties that describe one security group's permissions, issuing
' them through the class's Add helpers and returning the class's m_TagProps list. The calls are
' grouped into tab blocks by BeginTab and EndTab pairs, in a fixed order from Common through MCP,
' with the group Name and the EnableAll switch placed before the first tab. Most entries carry a
' condition string that ties their enabled or visible state to EnableAll's checked state. List
' pairs also depend on a per-tab DisableAll flag, which decides whether the include list or the
' disable list is shown. Version is read in only two places: it decides which controls follow
' EnableAll and which input types the driver prefix lists use.
Imports System.ComponentModel
Imports BrateRa

Partial Public Class ClassOASProperties
    ''' <summary>
    ''' Returns m_TagProps after the Add calls. Nothing in this method creates or clears that list,
    ''' so anything it already holds is part of the result, and a second call on the same instance
    ''' runs every Add call again. Versions below 2 get the plain EnableAll checkbox and StringList
    ''' driver lists. Versions 2 and 3 also get the two toggle objects. Version 4 and above
    ''' additionally switch the driver lists to the Maint input types.
    ''' </summary>
    Public Function GetDefaultSecurityConfig(Version As Integer) As List(Of ClassProperty)
        ' Name is the only free-text entry and defaults to an empty string. It sits before every
        ' tab and passes no condition string, so no expression here ties it to EnableAll. Its
        ' description spans two lines joined with vbCrLf.
        AddStr("Name", "Group Name", "The name used to identify the security group." & vbCrLf & _
               "The name will bue used for reference for .NET and REST API programmatic methods and will appear in System Errors if an error occurs.", "")
        ' The branch depends on Version alone. Values of 2 and above get the arrow label plus two
        ' toggle objects, and anything lower gets the plain label. For example, Version 3 takes
        ' this branch but not the later Version >= 4 branch, so it gets the toggles together with
        ' StringList driver lists.
        If Version >= 2 Then
            ' EnableAll defaults to True. Most later condition strings negate its checked state
            ' with !EnableAll.IsChecked, so with this default those expressions start out False.
            AddBool("EnableAll", "Enable All Features -->", "Enables all features for access of the security group.  When enabled none of the invidividual security options are applicable.  The UI Engine Access Level is not one of them and still applies.", True)
            ' Both objects have empty descriptions and use the ToggleEnableAll and
            ' ToggleDisableAll input types. They carry the same Enabled expression as the
            ' permission checkboxes, so their enabled state changes together with those checkboxes
            ' whenever EnableAll is toggled.
            AddObject("SecEnableAll", " -->", "", ClassProperty.ePropInputType.ToggleEnableAll, "Enabled,!EnableAll.IsChecked")
            AddObject("SecDisableAll", "", "", ClassProperty.ePropInputType.ToggleDisableAll, "Enabled,!EnableAll.IsChecked")
        Else
            ' This uses the same key, description and default as the Version 2 branch. Only the
            ' label differs: it drops the trailing arrow because no toggle objects follow it here.
            AddBool("EnableAll", "Enable All Features", "Enables all features for access of the security group.  When enabled none of the invidividual security options are applicable.  The UI Engine Access Level is not one of them and still applies.", True)
        End If

        ' The Add calls run in the order written, and each block of them sits between a BeginTab
        ' call (taking a key, a title and an icon file name) and an EndTab call. A call's position
        ' in the file therefore decides which tab bracket it falls inside.
        BeginTab("TabCommon", "Common", "appbar.Common.png")
        ' The checkboxes in this tab default to True and share the condition string
        ' Enabled,!EnableAll.IsChecked: a word before the comma and an expression after it.
        ' Traced: EnableAll checked gives !True = False, and EnableAll unchecked gives !False =
        ' True.
        AddBool("StartRuntime", "Start Runtime", "Enable or disable the ability for a user to start runtime of the service.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("StopRuntime", "Stop Runtime", "Enable or disable the ability for a user to stop runtime of the service.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetSystemStatus", "Get System Status", "Enable or disable the ability for a user to get the system status from the service.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("BrowseOPCServers", "Browse OPC Servers", "Enable or disable the ability for a user to browse OPC Servers from the service.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetNetworkNodeNames", "Get Network Node Names", "Enable or disable the ability for a user to get network node names.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("KillLicense", "Kill License", "Enable or disable the ability for a user to kill the license of the service.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("UpdateOASVersion", "Update OAS Version", "Automatically update OAS to the latest version.", True, "Enabled,!EnableAll.IsChecked")

        ' The custom object permissions use the same True default and EnableAll-negated Enabled
        ' expression as the runtime commands above, with no further term in the condition.
        AddBool("GetCustomObjectNames", "Get Custom Object Names", "Enable or disable the ability for a user to obtain custom object names.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SetCustomObject", "Set Custom Object", "Enable or disable the ability for a user to set a custom object value.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetCustomObject", "Get Custom Object", "Enable or disable the ability for a user to get a custom object value.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("DeleteCustomObject", "Delete Custom Object", "Enable or disable the ability for a user to delete a custom object.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("ClearCustomObjects", "Delete All Custom Objects", "Enable or disable the ability for a user to delete all custom objects.", True, "Enabled,!EnableAll.IsChecked")

        ' BrowseFiles is the last entry of the Common tab and follows the same default and
        ' condition as the rest of the tab.
        AddBool("BrowseFiles", "Browse Files", "Enable or disable remote directory and file browsing for saving and loading configuration files.", True, "Enabled,!EnableAll.IsChecked")

        EndTab("Common")

        BeginTab("TabTags", "Tags", "appbar.Tag.png")
        ' The tag group and tag permissions default to True and use only the EnableAll-negated
        ' Enabled expression. The browse flag and lists at the end of the tab follow a different
        ' pattern.
        AddBool("AddTagGroup", "Add Tag Group", "Enable or disable the ability for a user to add a tag group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("DeleteTagGroup", "Delete Tag Group", "Enable or disable the ability for a user to delete a tag group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("RenameTagGroup", "Rename Tag Group", "Enable or disable the ability for a user to rename a tag group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("AddTag", "Add Tag", "Enable or disable the ability for a user to add a tag.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("DeleteTag", "Delete Tag", "Enable or disable the ability for a user to delete a tag.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("DeleteAllTags", "Delete All Tags", "Enable or disable the ability for a user to delete all tags.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetTagGroupNames", "Get Tag Group Names", "Enable or disable the ability for a user to obtain tag group names.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetTagNames", "Get Tag Names", "Enable or disable the ability for a user to obtain tag names.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SetTagParameter", "Set Tag Parameter", "Enable or disable the ability for a user to set tag parameters.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetTagParameter", "Get Tag Parameter", "Enable or disable the ability for a user to get tag parameters.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SaveTagConfiguration", "Save Tag Configuration", "Enable or disable the ability for a user to save the tag configuration.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("LoadTagConfiguration", "Load Tag Configuration", "Enable or disable the ability for a user to load the tag configuration.", True, "Enabled,!EnableAll.IsChecked")
        ' BrowseTagsDisableAll is this tab's mode flag and, unlike the permission checkboxes,
        ' defaults to False. The two lists below switch on its checked state. The flag itself is
        ' still enabled by the usual EnableAll expression.
        AddBool("BrowseTagsDisableAll", "Disable All Tags From Browsing", "Disables browsing tags except those that are enabled directly.", False, "Enabled,!EnableAll.IsChecked")
        ' The include and disable lists use Visible rather than Enabled, and their expressions
        ' complement each other. The include list needs BrowseTagsDisableAll checked, the disable
        ' list needs it unchecked, and both need EnableAll unchecked. Traced with EnableAll
        ' unchecked and the flag at its default False: the disable list gives True & True = True
        ' and the include list gives True & False = False, so one list of the pair is shown. With
        ' EnableAll checked, both expressions are False.
        AddStrArr("BrowseTagsThatStartWithIncludeList", "Enable Browsing Tags That Start With", "Enabled browsing for tags that start with a specific string when Disable All Tags From Browsing is enabled.", ClassProperty.ePropInputType.StringList, "Visible,!EnableAll.IsChecked & BrowseTagsDisableAll.IsChecked")
        ' The disable list uses StringListDisable while its include partner uses StringList. The
        ' same pairing of input types recurs in the read, write and realtime trend lists.
        AddStrArr("BrowseTagsThatStartWithDisableList", "Disable Browsing Tags That Start With", "Disable browsing for tags that start with a specific string when Disable All Tags From Browsing is disabled.", ClassProperty.ePropInputType.StringListDisable, "Visible,!EnableAll.IsChecked & !BrowseTagsDisableAll.IsChecked")

        EndTab("Tags")

        BeginTab("TabDrivers", "Drivers", "appbar.Tag.png")
        ' The driver permissions default to True and use the EnableAll-negated Enabled expression,
        ' just like the permissions on the Tags tab.
        AddBool("AddDriver", "Add Driver", "Enable or disable the ability for a user to add a driver.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("DeleteDriver", "Delete Driver", "Enable or disable the ability for a user to delete a driver.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetDriverNames", "Get Driver Names", "Enable or disable the ability for a user to obtain driver names.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SetDriverParameter", "Set Driver Parameter", "Enable or disable the ability for a user to set driver parameters.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetDriverParameter", "Get Driver Parameter", "Enable or disable the ability for a user to get tag parameters.", True, "Enabled,!EnableAll.IsChecked")
        ' DriversDisableAll defaults to False and decides which of the two driver prefix lists
        ' below is visible, in the same complementary way as BrowseTagsDisableAll.
        AddBool("DriversDisableAll", "Disable Drivers Update", "Disables adding or updating drivers except those that are enabled directly.", False, "Enabled,!EnableAll.IsChecked")
        ' Both branches add the same two keys, labels, descriptions and Visible expressions. Only
        ' the input types differ: StringListMaint and StringListMaintDisable from Version 4 up,
        ' and the StringList and StringListDisable pair below that. A Version 4 group and a
        ' Version 3 group therefore expose the driver settings under the same keys.
        If Version >= 4 Then
            AddStrArr("DriversThatStartWithIncludeList", "Enable Updating Drivers That Start With", "Enabled adding and updating for drivers that start with a specific string when Disable Drivers Update is enabled.", ClassProperty.ePropInputType.StringListMaint, "Visible,!EnableAll.IsChecked & DriversDisableAll.IsChecked")
            AddStrArr("DriversThatStartWithDisableList", "Disable Updating Drivers That Start With", "Disable adding and updating for drivers that start with a specific string when Disable Drivers Update is disabled.", ClassProperty.ePropInputType.StringListMaintDisable, "Visible,!EnableAll.IsChecked & !DriversDisableAll.IsChecked")
        Else
            ' This branch runs for any Version below 4, including Versions 2 and 3, which also
            ' took the toggle branch near the top.
            AddStrArr("DriversThatStartWithIncludeList", "Enable Updating Drivers That Start With", "Enabled adding and updating for drivers that start with a specific string when Disable Drivers Update is enabled.", ClassProperty.ePropInputType.StringList, "Visible,!EnableAll.IsChecked & DriversDisableAll.IsChecked")
            AddStrArr("DriversThatStartWithDisableList", "Disable Updating Drivers That Start With", "Disable adding and updating for drivers that start with a specific string when Disable Drivers Update is disabled.", ClassProperty.ePropInputType.StringListDisable, "Visible,!EnableAll.IsChecked & !DriversDisableAll.IsChecked")
        End If
        EndTab("Drivers")


        ' This tab holds two list pairs keyed to one flag: a prefix pair named ThatStartWith and,
        ' per the descriptions, a pair of listed tag names. Each pair is split into include and
        ' disable by the flag's checked state.
        BeginTab("TabReadTags", "Read Tags", "appbar.Tag.png")
        ' ReadTagsDisableAll defaults to False, so with EnableAll unchecked the two disable lists
        ' are the ones initially shown on this tab.
        AddBool("ReadTagsDisableAll", "Disable All Tags From Reading", "Disables reading tags except those that are enabled.", False, "Enabled,!EnableAll.IsChecked")
        AddStrArr("ReadTagsThatStartWithIncludeList", "Enable Reading Tags That Start With", "Enables reading for tags that start with a specific string when Disable All Tags From Reading is enabled.", ClassProperty.ePropInputType.StringList, "Visible,!EnableAll.IsChecked & ReadTagsDisableAll.IsChecked")
        AddStrArr("ReadTagsThatStartWithDisableList", "Disable Reading Tags That Start With", "Disables reading for tags that start with a specific string when Disable All Tags From Reading is disabled.", ClassProperty.ePropInputType.StringListDisable, "Visible,!EnableAll.IsChecked & !ReadTagsDisableAll.IsChecked")
        ' The placeholder is a multi-line text entry with no label, description or default. Its
        ' Visible expression checks only EnableAll, so it is visible whenever either list pair is,
        ' and it sits between the prefix pair and the name pair.
        AddStr("ReadTagsPlaceHolder", "", "", ClassProperty.ePropInputType.Text_Multi_Line, "Visible,!EnableAll.IsChecked") ' This is a work around to display empty space.
        ' The name pair uses the same flag and complementary expressions as the prefix pair. With
        ' ReadTagsDisableAll checked, both include lists are visible; with it unchecked, both
        ' disable lists are.
        AddStrArr("ReadTagsIncludeList", "Tags to Enable Reading", "Enables reading the specific tags lised when Disable All Tags From Reading is enabled.", ClassProperty.ePropInputType.StringList, "Visible,!EnableAll.IsChecked & ReadTagsDisableAll.IsChecked")
        AddStrArr("ReadTagsDisableList", "Tags to Disable Reading", "Disables reading specific tags in this list when Disable All Tags From Reading is disabled.", ClassProperty.ePropInputType.StringListDisable, "Visible,!EnableAll.IsChecked & !ReadTagsDisableAll.IsChecked")
        EndTab("Read Tags")

        ' This tab mirrors the Read Tags tab line for line, with Write in place of Read, including
        ' the placeholder. Each tab's conditions reference only its own flag, so changing one flag
        ' leaves the other tab's visibility unchanged.
        BeginTab("TabWriteTags", "Write Tags", "appbar.Tag.png")
        AddBool("WriteTagsDisableAll", "Disable All Tags From Writing", "Disables writing tags except those that are enabled.", False, "Enabled,!EnableAll.IsChecked")
        AddStrArr("WriteTagsThatStartWithIncludeList", "Enable Writing Tags That Start With", "Enables writing for tags that start with a specific string when Disable All Tags From Writing is enabled.", ClassProperty.ePropInputType.StringList, "Visible,!EnableAll.IsChecked & WriteTagsDisableAll.IsChecked")
        AddStrArr("WriteTagsThatStartWithDisableList", "Disable Writing Tags That Start With", "Disables writing for tags that start with a specific string when Disable All Tags From Writing is disabled.", ClassProperty.ePropInputType.StringListDisable, "Visible,!EnableAll.IsChecked & !WriteTagsDisableAll.IsChecked")
        AddStr("WriteTagsPlaceHolder", "", "", ClassProperty.ePropInputType.Text_Multi_Line, "Visible,!EnableAll.IsChecked") ' This is a work around to display empty space.
        AddStrArr("WriteTagsIncludeList", "Tags to Enable Writing", "Enables writing the specific tags lised when Disable All Tags From Writing is enabled.", ClassProperty.ePropInputType.StringList, "Visible,!EnableAll.IsChecked & WriteTagsDisableAll.IsChecked")
        AddStrArr("WriteTagsDisableList", "Tags to Disable Writing", "Disables writing specific tags in this list when Disable All Tags From Writing is disabled.", ClassProperty.ePropInputType.StringListDisable, "Visible,!EnableAll.IsChecked & !WriteTagsDisableAll.IsChecked")
        EndTab("Write Tags")

        BeginTab("TabTrends", "Trends", "appbar.Trends.png")
        ' The Trends tab holds two permission checkboxes only, with no flag and no list pair.
        AddBool("GetTrendPointTagNames", "Get Trend Point Tag Names", "Enable or disable the ability for a user to get a list of tags with trending enabled.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetHistoryTagNames", "Get History Tag Names", "Enable or disable the ability for a user to get a list of history pens.", True, "Enabled,!EnableAll.IsChecked")
        EndTab("Trends")

        BeginTab("TabTrendRealtime", "Trend Realtime", "appbar.Trends.png")
        ' TrendRealTimeDisableAll defaults to False and controls a single include/disable pair.
        ' This tab has no prefix lists and no placeholder.
        AddBool("TrendRealTimeDisableAll", "Disable All Tags From RealTime Trends", "Disables accessing realtime trend data for all tags except those that are enabled.", False, "Enabled,!EnableAll.IsChecked")
        AddStrArr("TrendRealTimeIncludeList", "Tags to Enable Realtime Trending", "Enables access for realtime trending for the list of tags when Disable All Tags From RealTime Trends is enabled.", ClassProperty.ePropInputType.StringList, "Visible,!EnableAll.IsChecked & TrendRealTimeDisableAll.IsChecked")
        AddStrArr("TrendRealTimeDisableList", "Tags to Disable Realtime Trending", "Disables access for realtime trending for the list of tags when Disable All Tags From RealTime Trends is disabled.", ClassProperty.ePropInputType.StringListDisable, "Visible,!EnableAll.IsChecked & !TrendRealTimeDisableAll.IsChecked")
        EndTab("Trend Realtime")

        BeginTab("TabTrendHistory", "Trend History", "appbar.Trends.png")
        ' TrendHistoryDisableAll defaults to False. Its labels and descriptions refer to fields
        ' rather than tags, but its lists follow the same complementary Visible pattern as the
        ' other tabs.
        AddBool("TrendHistoryDisableAll", "Disable All Fields From History Trends", "Disables accessing history trend data for all fields except those that are enabled.", False, "Enabled,!EnableAll.IsChecked")
        ' Both history lists use the TagNameList input type, instead of the StringList and
        ' StringListDisable split used by the other tag lists. Their Visible expressions still
        ' depend on TrendHistoryDisableAll being checked or unchecked.
        AddStrArr("TrendHistoryIncludeList", "Tags to Enable History Trending", "Enables access for history trending for the list of fields when Disable All Fields From History Trends is enabled.", ClassProperty.ePropInputType.TagNameList, "Visible,!EnableAll.IsChecked & TrendHistoryDisableAll.IsChecked")
        AddStrArr("TrendHistoryDisableList", "Fields to Disable History", "Disables access for history for the list of database fields when Disable All Fields From History Trends is disabled.", ClassProperty.ePropInputType.TagNameList, "Visible,!EnableAll.IsChecked & !TrendHistoryDisableAll.IsChecked")
        EndTab("Trend History")

        BeginTab("TabDataLog", "Data Log", "appbar.DB.png")
        ' The data logging permissions default to True and use the EnableAll-negated Enabled
        ' expression.
        AddBool("GetDataLoggingGroupNames", "Get Data Logging Group Names", "Enable or disable the ability for a user to get the data logging group names.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("AddDataLoggingGroup", "Add Data Logging Group", "Enable or disable the ability for a user to add a data logging group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("DeleteDataLoggingGroup", "Delete Data Logging Group", "Enable or disable the ability for a user to delete a data logging group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SetDataLoggingParameter", "Set Data Logging Parameter", "Enable or disable the ability for a user to set parameter values of a data logging group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetDataLoggingParameter", "Get Data Logging Parameter", "Enable or disable the ability for a user to get parameter values of a data logging group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SaveDataLoggingConfiguration", "Save Data Logging Configuration", "Enable or disable the ability for a user to save the data logging configuration.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("LoadDataLoggingConfiguration", "Load Data Logging Configuration", "Enable or disable the ability for a user to load a data logging configuration.", True, "Enabled,!EnableAll.IsChecked")
        ' This entry defaults to False and, unlike every other entry on this tab, passes no
        ' condition string. No expression here ties it to EnableAll, which matches its description
        ' that Enable All Features does not grant it.
        AddBool("ExportDataLoggingPassword", "Export Password", "Include the database password in plain text when exporting the data logging configuration.  When disabled the DB Password column is left blank.  Enable All Features does not grant this option.", False)
        EndTab("Data Log")

        BeginTab("TabAlarms", "Alarms", "appbar.Alarm.png")
        ' The alarm permissions default to True and use only the EnableAll-negated Enabled
        ' expression.
        AddBool("GetAlarmGroupNames", "Get Alarm Group Names", "Enable or disable the ability for a user to get the Alarm Group names that are defined in all of the Tag alarm limits.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("AddAlarmsProgrammatically", "Add Alarms Programatically", "Enable or disable the ability for a user to add an alarm from the programmatic interface.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("DeleteAlarms", "Delete Alarms", "Enable or disable the ability for a user to delete alarms.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("AddAlarmComments", "Add Alarm Comments", "Enable or disable the ability for a user to add a comment to an alarm.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("EditAlarmComments", "Edit Alarm Comments", "Enable or disable the ability for a user to edit a comment of an alarm.", True, "Enabled,!EnableAll.IsChecked")
        EndTab("Alarms")

        BeginTab("TabAlarmAck", "Alarm Ack", "appbar.Alarm.png")
        ' The minimum and maximum are separate integer entries with Text input, defaulting to 0
        ' and 1000000. Both are enabled only while EnableAll is unchecked, and this method adds
        ' nothing that links the two values.
        AddInt("AlarmAckMinPriority", "Minimum Priority To Ack", "The minimum priority to allow a user to acknowledge.", 0, ClassProperty.ePropInputType.Text, "Enabled,!EnableAll.IsChecked")
        AddInt("AlarmAckMaxPriority", "Maximum Priority To Ack", "The maximum priority to allow a user to acknowledge.", 1000000, ClassProperty.ePropInputType.Text, "Enabled,!EnableAll.IsChecked")
        ' This AddBool call passes the Text input type before the condition string, a different
        ' argument list from the plain checkboxes. The other alarm DisableAll flags and MCPAccess
        ' use the same form. The label is split over two lines with vbCrLf.
        AddBool("AlarmAckGroupsDisableAll", "Disable All Alarm Groups" & vbCrLf & "from Acknowledgment", "Disables acknowledge all alarm groups except those that are enabled.", False, ClassProperty.ePropInputType.Text, "Enabled,!EnableAll.IsChecked")

        ' Both alarm group lists use the AlarmGroup input type. Their Visible expressions
        ' complement each other on AlarmAckGroupsDisableAll, so with the flag at its default False
        ' only the disable list is visible.
        AddStrArr("AlarmAckGroupsIncludeList", "Alarm Groups to Enable Alarm Acknowledge", "Enables acknowledge for list of alarm groups when Disable All Alarm Groups From Acknowledgment is enabled.", ClassProperty.ePropInputType.AlarmGroup, "Visible,!EnableAll.IsChecked & AlarmAckGroupsDisableAll.IsChecked")
        AddStrArr("AlarmAckGroupsDisableList", "Alarm Groups to Disable Alarm Acknowledge", "Disables acknowledge for list of alarm groups when Disable All Alarm Groups From Acknowledgment is disabled.", ClassProperty.ePropInputType.AlarmGroup, "Visible,!EnableAll.IsChecked & !AlarmAckGroupsDisableAll.IsChecked")
        EndTab("Alarm Ack")

        BeginTab("TabAlarmsRealtime", "Alarm Realtime", "appbar.Alarm.png")
        ' This tab has the same layout as Alarm Ack: a priority range defaulting to 0 through
        ' 1000000, a DisableAll flag defaulting to False, and an AlarmGroup include/disable pair
        ' switched by that flag.
        AddInt("AlarmRealTimeMinPriority", "Minimum Priority Realtime", "The minimum priority of realtime alarms to be viewed by the user.", 0, ClassProperty.ePropInputType.Text, "Enabled,!EnableAll.IsChecked")
        AddInt("AlarmRealTimeMaxPriority", "Maximum Priority Realtime", "The maximum priority of realtime alarms to be viewed by the user.", 1000000, ClassProperty.ePropInputType.Text, "Enabled,!EnableAll.IsChecked")
        AddBool("AlarmRealTimeGroupsDisableAll", "Disable All Alarm Groups" & vbCrLf & "from Realtime Access", "Disables all alarm groups to be viewed by the user.", False, ClassProperty.ePropInputType.Text, "Enabled,!EnableAll.IsChecked")

        AddStrArr("AlarmRealTimeGroupsIncludeList", "Alarm Groups to Enable for Realtime Access", "The list of Alarm Groups to allow the user to view when Disable All Alarm Groups from Realtime Access is enabled.", ClassProperty.ePropInputType.AlarmGroup, "Visible,!EnableAll.IsChecked & AlarmRealTimeGroupsDisableAll.IsChecked")
        AddStrArr("AlarmRealTimeGroupsDisableList", "Alarm Groups to Disable for Realtime Access", "The list of Alarm Groups to disable the user from viewing when Disable All Alarm Groups from Realtime Access is disabled.", ClassProperty.ePropInputType.AlarmGroup, "Visible,!EnableAll.IsChecked & !AlarmRealTimeGroupsDisableAll.IsChecked")

        EndTab("Alarms Realtime")

        BeginTab("TabAlarmsHistory", "Alarm History", "appbar.Alarm.png")
        ' The history alarm settings repeat the Realtime layout with their own keys, so the three
        ' alarm tabs keep independent priority ranges and group lists.
        AddInt("AlarmHistoryMinPriority", "Minimum Priority History", "The minimum priority of history alarms to be viewed by the user.", 0, ClassProperty.ePropInputType.Text, "Enabled,!EnableAll.IsChecked")
        AddInt("AlarmHistoryMaxPriority", "Maximum Priority History", "The maximum priority of history alarms to be viewed by the user.", 1000000, ClassProperty.ePropInputType.Text, "Enabled,!EnableAll.IsChecked")
        AddBool("AlarmHistoryGroupsDisableAll", "Disable All Alarm Groups" & vbCrLf & "from History Access", "Disables all alarm groups to be viewed by the user when calling history.", False, ClassProperty.ePropInputType.Text, "Enabled,!EnableAll.IsChecked")

        AddStrArr("AlarmHistoryGroupsIncludeList", "Alarm Groups to Enable for History Access", "The list of Alarm Groups to allow the user to view when Disable All Alarm Groups from History Access is enabled.", ClassProperty.ePropInputType.AlarmGroup, "Visible,!EnableAll.IsChecked & AlarmHistoryGroupsDisableAll.IsChecked")
        AddStrArr("AlarmHistoryGroupsDisableList", "Alarm Groups to Disable for History Access", "The list of Alarm Groups to disable the user from viewing when Disable All Alarm Groups from History Access is disabled.", ClassProperty.ePropInputType.AlarmGroup, "Visible,!EnableAll.IsChecked & !AlarmHistoryGroupsDisableAll.IsChecked")
        EndTab("Alarms History")

        BeginTab("TabAlarmLog", "Alarm Log", "appbar.DB.png")
        ' The alarm logging permissions mirror the Data Log tab, including a final export-password
        ' checkbox that has no condition.
        AddBool("GetAlarmLoggingGroupNames", "Get Alarm Logging Group Names", "Enable or disable the ability for a user to get the alarm logging group names.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("AddAlarmLoggingGroup", "Add Alarm Logging Group", "Enable or disable the ability for a user to add a alarm logging group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("DeleteAlarmLoggingGroup", "Delete Alarm Logging Group", "Enable or disable the ability for a user to delete an alarm logging group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SetAlarmLoggingParameter", "Set Alarm Logging Parameter", "Enable or disable the ability for a user to set parameter values of an alarm logging group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetAlarmLoggingParameter", "Get Alarm Logging Parameter", "Enable or disable the ability for a user to get parameter values of an alarm logging group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SaveAlarmLoggingConfiguration", "Save Alarm Logging Configuration", "Enable or disable the ability for a user to save the alarm logging configuration.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("LoadAlarmLoggingConfiguration", "Load Alarm Logging Configuration", "Enable or disable the ability for a user to load an alarm logging configuration.", True, "Enabled,!EnableAll.IsChecked")
        ' Like its Data Log counterpart, this entry defaults to False and has no condition string,
        ' so nothing here ties it to EnableAll.
        AddBool("ExportAlarmLoggingPassword", "Export Password", "Include the database password in plain text when exporting the alarm logging configuration.  When disabled the DB Password column is left blank.  Enable All Features does not grant this option.", False)
        EndTab("Alarm Log")

        BeginTab("TabAlarmNotification", "Alarm Notification", "appbar.Alarm.png")
        ' The alarm notification permissions default to True and use only the EnableAll-negated
        ' Enabled expression. There is no export-password entry on this tab.
        AddBool("GetAlarmNotificationGroupNames", "Get Alarm Notification Names", "Enable or disable the ability for a user to get the alarm notification group names.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("AddAlarmNotificationGroup", "Add Alarm Notification Group", "Enable or disable the ability for a user to add a alarm notification group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("DeleteAlarmNotificationGroup", "Delete Alarm Notification Group", "Enable or disable the ability for a user to delete an alarm notification group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SetAlarmNotificationParameter", "Set Alarm Notification Parameter", "Enable or disable the ability for a user to set parameter values of an alarm notification group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetAlarmNotificationParameter", "Get Alarm Notification Parameter", "Enable or disable the ability for a user to get parameter values of an alarm notification group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SaveAlarmNotificationConfiguration", "Save Alarm Notification Config.", "Enable or disable the ability for a user to save the alarm notification configuration.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("LoadAlarmNotificationConfiguration", "Load Alarm Notification Config.", "Enable or disable the ability for a user to load an alarm notification configuration.", True, "Enabled,!EnableAll.IsChecked")
        EndTab("Alarm Notification")

        BeginTab("TabDashboard", "UI Engine", "appbar.monitor.png")
        ' This is the only enum entry in the list, and it defaults to DashboardAccessTypes.Admin.
        ' It passes no condition string, so its state is not tied to EnableAll here, which matches
        ' its description.
        AddEnum(Of DashboardAccessTypes)("DashboardAccessLevel", "Access Level", "Admin: Full access to editing options and screens." & vbCrLf &
                                                                                 "Editor: Access to add, delete, and edit screens." & vbCrLf &
                                                                                 "No Access: Restricted from editing UI Engine." & vbCrLf &
                                                                                 "This level applies whether or not Enable All Features is set.", DashboardAccessTypes.Admin)
        EndTab("UI Engine")

        BeginTab("TabReports", "Reports", "appbar.Report.png")
        ' Reports, Recipes, Data Route and UDP Broadcast each add seven permissions in the same
        ' Get names, Add, Delete, Set, Get, Save, Load order. All default to True and use the
        ' EnableAll-negated Enabled expression.
        AddBool("GetReportNames", "Get Report Names", "Enable or disable the ability for a user to get the report group names.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("AddReport", "Add Report", "Enable or disable the ability for a user to add a report group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("DeleteReport", "Delete Report", "Enable or disable the ability for a user to delete a report group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SetReportParameter", "Set Report Parameter", "Enable or disable the ability for a user to set parameter values of a report group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetReportParameter", "Get Report Parameter", "Enable or disable the ability for a user to get parameter values of a report group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SaveReportConfiguration", "Save Report Configuration", "Enable or disable the ability for a user to save the report configuration.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("LoadReportConfiguration", "Load Report Configuration", "Enable or disable the ability for a user to load a report configuration.", True, "Enabled,!EnableAll.IsChecked")
        EndTab("Reports")

        BeginTab("TabRecipes", "Recipes", "appbar.DB.png")
        AddBool("GetRecipeNames", "Get Recipe Names", "Enable or disable the ability for a user to get the Recipe group names.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("AddRecipe", "Add Recipe", "Enable or disable the ability for a user to add a Recipe group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("DeleteRecipe", "Delete Recipe", "Enable or disable the ability for a user to delete a Recipe group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SetRecipeParameter", "Set Recipe Parameter", "Enable or disable the ability for a user to set parameter values of a Recipe group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetRecipeParameter", "Get Recipe Parameter", "Enable or disable the ability for a user to get parameter values of a Recipe group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SaveRecipeConfiguration", "Save Recipe Configuration", "Enable or disable the ability for a user to save the Recipe configuration.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("LoadRecipeConfiguration", "Load Recipe Configuration", "Enable or disable the ability for a user to load a Recipe configuration.", True, "Enabled,!EnableAll.IsChecked")
        EndTab("Recipes")

        BeginTab("TabDataRoute", "Data Route", "appbar.Tag.png")
        AddBool("GetDataRouteGroupNames", "Get Data Route Group Names", "Enable or disable the ability for a user to get the data route group names.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("AddDataRouteGroup", "Add Data Route Group", "Enable or disable the ability for a user to add a data route group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("DeleteDataRouteGroup", "Delete Data Route Group", "Enable or disable the ability for a user to delete a data route group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SetDataRouteParameter", "Set Data Route Parameter", "Enable or disable the ability for a user to set parameter values of a data route group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetDataRouteParameter", "Get Data Route Parameter", "Enable or disable the ability for a user to get parameter values of a data route group.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SaveDataRouteConfiguration", "Save Data Route Configuration", "Enable or disable the ability for a user to save the data route configuration.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("LoadDataRouteConfiguration", "Load Data Route Configuration", "Enable or disable the ability for a user to load a data route configuration.", True, "Enabled,!EnableAll.IsChecked")
        EndTab("Data Route")

        BeginTab("TabUDPBroadcast", "UDP Broadcast", "appbar.Network.png")
        AddBool("GetUDPBroadcastIPAddresses", "Get UDP Broadcast IP Addresses", "Enable or disable the ability for a user to get the list of UDP Broadcast IP Addresses.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("AddUDPBroadcastIPAddress", "Add UDP Broadcast IP Address", "Enable or disable the ability for a user to add a UDP Broadcast IP Address.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("DeleteUDPBroadcastIPAddress", "Delete UDP Broadcast IP Address", "Enable or disable the ability for a user to delete a UDP Broadcast IP Address.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SetUDPBroadcastParameters", "Set UDP Broadcast Parameter", "Enable or disable the ability for a user to set UDP Broadcast parameter.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetUDPBroadcastParameters", "Get UDP Broadcast Parameter", "Enable or disable the ability for a user to get UDP Broadcast parameter values.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SaveUDPBroadcast", "Save UDP Broadcast Configuration", "Enable or disable the ability for a user to save the UDP Broadcast configuration.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("LoadUDPBroadcast", "Load UDP Broadcast Configuration", "Enable or disable the ability for a user to load a UDP Broadcast configuration.", True, "Enabled,!EnableAll.IsChecked")
        EndTab("UDP Broadcast")

        ' Keys and labels differ on this tab: the keys end in RemoteSCADAHostServers while the
        ' labels read Live Data Cloud. The tab has six permissions and no entry for getting names.
        BeginTab("TabLiveDataCloud", "Live Data Cloud", "appbar.Network.png")
        AddBool("AddRemoteSCADAHostServers", "Add Live Data Cloud Server", "Enable or disable the ability for a user to add a Live Data Cloud Server.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("DeleteRemoteSCADAHostServers", "Delete Live Data Cloud Server", "Enable or disable the ability for a user to delete a Live Data Cloud Server.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SetRemoteSCADAHostServers", "Set Live Data Cloud Parameter", "Enable or disable the ability for a user to set Live Data Cloud Server parameters.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetRemoteSCADAHostServers", "Get Live Data Cloud Parameter", "Enable or disable the ability for a user to get Live Data Cloud Server parameters.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SaveRemoteSCADAHostServers", "Save Live Data Cloud Configuration", "Enable or disable the ability for a user to save the Live Data Cloud Servers configuration.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("LoadRemoteSCADAHostServers", "Load Live Data Cloud Configuration", "Enable or disable the ability for a user to load a Live Data Cloud Servers configuration.", True, "Enabled,!EnableAll.IsChecked")
        EndTab("Live Data Cloud")

        BeginTab("TabSecurity", "Security", "appbar.Security.png")
        ' MakeVisible and IsDefault have no label or description. MakeVisible's Visible expression
        ' reads its own checked state, and IsDefault's reads MakeVisible's. With the defaults True
        ' and False, both expressions evaluate to True.
        AddBool("MakeVisible", "", "", True, "Visible,MakeVisible.IsChecked")
        AddBool("IsDefault", "", "", False, "Visible,MakeVisible.IsChecked")
        ' This entry passes its message as both the label and the default value, with an empty
        ' description. It is visible while IsDefault is checked, which is the same state that
        ' makes the !IsDefault term in the checkboxes below evaluate to False.
        AddStr("SecurityGroupDisabled", "Security groups and users cannot be modified with Default access." & vbCrLf & "Define an admin group and user to create security groups and users.", "", "Security groups and users cannot be modified with Default access." & vbCrLf & "Define an admin group and user to create security groups and users.", ClassProperty.ePropInputType.Text_Multi_Line, "Visible,IsDefault.IsChecked")
        ' The security permissions add a second term, so Enabled needs both EnableAll and
        ' IsDefault unchecked. Traced: EnableAll False with IsDefault True gives True & False =
        ' False. Only EnableAll False with IsDefault False gives True.
        AddBool("GetSecurityGroupNames", "Get Security Group Names", "Enable or disable the ability for a user to get the list of Security Group names.", True, "Enabled,!EnableAll.IsChecked & !IsDefault.IsChecked")
        AddBool("AddSecurityGroup", "Add Security Group", "Enable or disable the ability for a user to add a Security Group.", True, "Enabled,!EnableAll.IsChecked & !IsDefault.IsChecked")
        AddBool("RemoveSecurityGroup", "Delete Security Group", "Enable or disable the ability for a user to delete a Security Group.", True, "Enabled,!EnableAll.IsChecked & !IsDefault.IsChecked")
        AddBool("SetSecurityParameter", "Set Security Parameter", "Enable or disable the ability for a user to set Security parameters.", True, "Enabled,!EnableAll.IsChecked & !IsDefault.IsChecked")
        AddBool("GetSecurityParameter", "Get Security Parameter", "Enable or disable the ability for a user to get Security parameters.", True, "Enabled,!EnableAll.IsChecked & !IsDefault.IsChecked")
        AddBool("GetSecurityUserNames", "Get Security User Names", "Enable or disable the ability for a user to get the list of Security User names.", True, "Enabled,!EnableAll.IsChecked & !IsDefault.IsChecked")
        AddBool("AddUser", "Add Security User", "Enable or disable the ability for a user to add a Security User.", True, "Enabled,!EnableAll.IsChecked & !IsDefault.IsChecked")
        AddBool("RemoveUser", "Delete Security User", "Enable or disable the ability for a user to delete a Security User.", True, "Enabled,!EnableAll.IsChecked & !IsDefault.IsChecked")
        AddBool("SetUserParameter", "Set Security User Parameter", "Enable or disable the ability for a user to set Security User parameters.", True, "Enabled,!EnableAll.IsChecked & !IsDefault.IsChecked")
        AddBool("GetUserParameter", "Get Security User Parameter", "Enable or disable the ability for a user to get Security User parameters.", True, "Enabled,!EnableAll.IsChecked & !IsDefault.IsChecked")
        AddBool("SaveSecurity", "Save Security Configuration", "Enable or disable the ability for a user to save the Security configuration.", True, "Enabled,!EnableAll.IsChecked & !IsDefault.IsChecked")
        AddBool("LoadSecurity", "Load Security Configuration", "Enable or disable the ability for a user to load a Security configuration.", True, "Enabled,!EnableAll.IsChecked & !IsDefault.IsChecked")
        EndTab("Security")

        BeginTab("TabOptions", "Options", "appbar.Options.png")
        ' The options permissions default to True and use only the EnableAll-negated Enabled
        ' expression.
        AddBool("SetOptions", "Set Options", "Enable or disable the ability for a user to set service options properties.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("GetOptions", "Get Options", "Enable or disable the ability for a user to get service options properties.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("SaveOptions", "Save Options", "Enable or disable the ability for a user to save service options.", True, "Enabled,!EnableAll.IsChecked")
        AddBool("LoadOptions", "Load Options", "Enable or disable the ability for a user to load service options.", True, "Enabled,!EnableAll.IsChecked")
        EndTab("Options")

        BeginTab("TabMCP", "MCP", "appbar.Network.png")
        ' MCPAccess defaults to True and is enabled only while EnableAll is unchecked. Its checked
        ' state is also a term in the conditions of the six tool checkboxes below, so it acts as
        ' their master switch.
        AddBool("MCPAccess", "MCP Access", "Enable or disable master access to MCP (Model Context Protocol) for AI/ML integration." & vbCrLf &
                "When disabled, this security group cannot use any MCP features.", True, ClassProperty.ePropInputType.Text, "Enabled,!EnableAll.IsChecked")
        ' Each MCP tool checkbox needs EnableAll unchecked and MCPAccess checked. Traced:
        ' EnableAll False and MCPAccess False give True & False = False, so unchecking MCPAccess
        ' alone disables all six tools.
        AddBool("MCPReadTags", "Read Tags Tool", "Enable or disable the ability to use the MCP read_tags tool to read tag runtime values.", True, "Enabled,!EnableAll.IsChecked & MCPAccess.IsChecked")
        AddBool("MCPBrowseTags", "Browse Tags Tool", "Enable or disable the ability to use the MCP browse_tags tool to discover available tags.", True, "Enabled,!EnableAll.IsChecked & MCPAccess.IsChecked")
        AddBool("MCPGetTagProperties", "Get Tag Properties Tool", "Enable or disable the ability to use the MCP get_tag_properties tool to read tag configuration.", True, "Enabled,!EnableAll.IsChecked & MCPAccess.IsChecked")
        AddBool("MCPGetSystemStatus", "Get System Status Tool", "Enable or disable the ability to use the MCP get_system_status tool to read system status.", True, "Enabled,!EnableAll.IsChecked & MCPAccess.IsChecked")
        AddBool("MCPGetAlarms", "Get Alarms Tool", "Enable or disable the ability to use the MCP get_alarms tool to read current alarms.", True, "Enabled,!EnableAll.IsChecked & MCPAccess.IsChecked")
        AddBool("MCPGetTrendData", "Get Trend Data Tool", "Enable or disable the ability to use the MCP get_trend_data tool to read historical and realtime trend data.", True, "Enabled,!EnableAll.IsChecked & MCPAccess.IsChecked")
        EndTab("MCP")

        ' This returns the m_TagProps field itself rather than a copy, so the caller and this
        ' instance hold the same list object.
        Return m_TagProps
    End Function
End Class
