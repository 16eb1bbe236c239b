' Builds the complete property sheet for one data logging group and returns it as the list held in
' m_TagProps. It works only by calling this class's BeginTab, Add and EndTab helpers in a fixed
' order: common settings, tags, database, then CSV output, each wrapped in its own tab. The
' OneClickDataLogging flag decides the layout. When True, the tabs are captioned Step 1 to Step 5,
' and an extra first tab asks for a tag group, a base name and a tag count per group. When False,
' the group name and the two tag grids are added instead. Most properties carry a visibility rule
' written as a string that names other properties and enum members, so those names act as a
' contract shared across the whole method.
Imports BrateRa

Partial Public Class ClassOASProperties

    ''' <summary>
    ''' Returns the shared field m_TagProps rather than a list built locally, so the caller sees
    ''' whatever that field holds once every helper call below has run. The calls run strictly in
    ''' source order. Moving a line therefore changes which BeginTab/EndTab pair a property falls
    ''' between, and where it sits relative to its neighbours. The flag is tested in several
    ''' independent If blocks rather than in one branch, and every block is decided by the same
    ''' argument.
    ''' </summary>
    Public Function GetDefaultDataLoggingConfig(ByVal OneClickDataLogging As Boolean) As List(Of ClassProperty)

        ' In standard mode the group name is the first property, and it is registered before any
        ' BeginTab call, so it belongs to no tab. In one-click mode this block is skipped and a
        ' property with the same key "Name" is added inside Step 1 instead. Because the two blocks
        ' test opposite values of the same flag, exactly one "Name" property is registered per
        ' call.
        If OneClickDataLogging = False Then
            AddStr("Name", "Logging Group Name", "The name used To identify the data logging group." & vbNewLine _
                  & "The name will be used for reference for .NET and REST API programmatic methods, for trend history pens, and will appear in System Errors if an error occurs.", "")
        End If

        ' One-click mode only. This extra first tab collects where the tags come from and how the
        ' generated groups are named. Without it, one-click mode would have neither a group name
        ' nor a tag source, because the tag grids further down are added only in standard mode.
        If OneClickDataLogging = True Then
            BeginTab("Step1", "Step 1", "appbar.Common.png", "")
            ' Shares the key "Name" with the standard-mode property above. Any code or rule string
            ' that refers to "Name" therefore finds one property in either mode, but with
            ' different help text and a different visibility string.
            AddStr("Name", "Name", "The name used to identify the data logging group, referenced by .NET and REST API programmatic methods, trend history pens, and System Errors if an error occurs.", "Visible,LoggingType.Hide")
            ' Uses the BrowseTagGroup input type rather than BrowseTags, so the value picked is a
            ' group of tags, not a single tag. It has no default value in the call, and the
            ' trailing empty string takes the slot that other calls fill with a Visible rule.
            AddStr("TagGroup", "Tag Group", "Browse for a Tag Group to select all Tags within the Group to log." & vbNewLine _
                 & "Leave blank to select all tags from a service", ClassProperty.ePropInputType.BrowseTagGroup, "")
            ' Base name for the generated logging groups. The four-argument form ends with an
            ' empty string in the position that later four-argument calls use for a "Visible,..."
            ' rule, so this property has no visibility condition within Step 1.
            AddStr("DBBaseGroupName", "Base Group Name", "The name of the logging groups that will be created." & vbNewLine _
                         & "_0001 to _9999 will be added to each group name unless only one group Is needed", "")
            ' The same text is passed as both the label and the value, with the DisplayOnly input
            ' type, so it acts as a fixed instruction line rather than an editable field. The
            ' leading vbNewLine puts a blank line ahead of the message.
            AddStr("Step1Label", vbNewLine & "Complete Steps 1 to 5 before selecting OK.", "", vbNewLine & "Complete Steps 1 to 5 before selecting OK.", ClassProperty.ePropInputType.DisplayOnly, "")
            EndTab("Step 1")
        End If

        ' The tab id "TabCommon" is the same in both modes and only the caption differs, so any
        ' lookup by id finds the same tab whichever layout was built.
        If OneClickDataLogging = True Then
            BeginTab("TabCommon", "Step 2", "appbar.Common.png", "")
        Else
            BeginTab("TabCommon", "Common", "appbar.Common.png", "")
        End If

        ' Defaults to True, and its rule "!UseTagValueToActivateLogging.IsChecked" hides it once
        ' tag-driven activation is chosen. The rule names a property that is registered on the
        ' next line, so rules may refer forward to later keys. Renaming a key means updating every
        ' rule string that spells it.
        AddBool("LoggingActive", "Logging Active", "Must be enabled for the logging group to be active." & vbNewLine _
                & "The logging group's active state can also be controled dynamically with a Boolean Tag with the Activate Logging with Tag property", True, ClassProperty.ePropInputType.Standard, "Visible,!UseTagValueToActivateLogging.IsChecked")
        ' Registered without an input type or visibility rule, so it is always present on this tab
        ' and acts as the switch between the fixed LoggingActive flag above and the tag below.
        AddBool("UseTagValueToActivateLogging", "Activate Logging with Tag -->", "Enable and disable the logging group with a Boolean Tag.", False, "")
        ' Its rule is the exact complement of the LoggingActive rule. With the checkbox clear,
        ' only LoggingActive shows; once it is checked, only this tag browser shows. The empty
        ' label lets it sit beside the checkbox, whose own label ends in an arrow.
        AddStr("TagForActivateLogging", "", "Tag that will enable and disable the logging group when the Activate Logging with Tag is enabled.", ClassProperty.ePropInputType.BrowseTags, "Visible,UseTagValueToActivateLogging.IsChecked")
        ' The short description goes in the main call, and the longer explanation is chained on
        ' with Detail. The Add helper therefore returns an object that accepts further settings,
        ' and the trailing dot continues the statement onto the next line.
        AddBool("KeepItemsOnScanWhenDisabled", "Keep Tags On Scan When Inactive", "Puts Tags and DirectOPC Items on scan even when the logging group is disabled.", False, "").
            Detail("Will put Tags and DirectOPC Items on scan even when the Logging group is disabled.  Each Tag has a property for OPC Items or Driver Interface to Keep On Scan.  When the Tag's property Keep On Scan is disabled it is put on scan when it is displayed trended, has an alarm limit enabled, or is being logged.  This property will put the Tags defined in the Tags tab on scan always.")
        ' Defaults to LoggingTypes.Continuous. Many rules below key on its value, spelled as
        ' LoggingType.<member> using the enum member names as written in code, such as
        ' Event_x_Driven. For example, choosing Data Change Narrow makes DataChangeDeadband,
        ' DisableNewTimeStampCheck, DisableLoggingInitialValuesOnActive and the narrow field-name
        ' properties visible. The same choice hides LoggingRate, because that rule lists only
        ' Continuous, Continuous Narrow and Snapshot.
        AddEnum("LoggingType", "Logging Type", "Continuous: Log data at the specified Logging Rate in a wide table format. The minimum logging rate is 100 nanoseconds." & vbNewLine _
                & "Continuous Narrow: Log data at the specified Logging Rate in a narrow table format. The minimum logging rate is 100 nanoseconds." & vbNewLine _
                & "Event Driven: Log data when the Event Driven Logging Tag Parameter value transitions. The time resolution for this feature is 100 nanoseconds. The trigger can be a Boolean set to transition from False to True, True to False, or Both. The trigger can also come from an Integer tag that will trigger the logging anytime the value changes and the value is non-zero." & vbNewLine _
                & "Snapshot: Log a collection of data that is buffered at the time set in Snapshot Time when the Event Driven Logging Tag Parameter value transitions." & vbNewLine _
                & "Specific Time of Day: Logging occurs at the specific Time Of Day." & vbNewLine _
                & "Data Change Row: Will log a new row anytime one or more of the Tag values changes.  All Tags are logged in the record in a wide table format." & vbNewLine _
                & "Data Change Narrow: Will log a new record for every tag any time they change. This logging type has a narrow table format logging the Date and Time, Tag Name Alias, and Value for each value. This logging type has the benefit of being able to specify more than 1,000 tags in a logging group, but can use up more disk space in the database engine if all of the values are changing frequently." & vbNewLine _
                & "Merlin: This a special type of logging group designed specifically for an OEM customer. This type is not applicable for logging." _
                , LoggingTypes.Continuous, "")
        ' One-click mode only, with a default of 500. Its rule lists the five wide-table types, so
        ' a narrow type or Merlin hides it. The extra trailing empty string selects the AddInt
        ' form that also takes a unit text, here blank.
        If OneClickDataLogging = True Then
            AddInt("NumberOfTagsPerGroup", "Number of Tags Per Group", "For wide table format this will be the maximum number of fields created for each logging group." & vbNewLine _
                & "Each logging group will have _0000 to _9999 added to the logging group name.", 500, ClassProperty.ePropInputType.Standard, "Visible,LoggingType.Continuous | LoggingType.Event_x_Driven | LoggingType.Snapshot | LoggingType.Specific_x_Time_x_of_x_Day | LoggingType.Data_x_Change_x_Row", "")
        End If

        ' A DisplayOnly note shown for the three narrow types: Continuous Narrow, Event Driven
        ' Narrow and Data Change Narrow. It has no label, so only the message text appears.
        AddStr("TrendHistoryLabel", "", "", "Narrow table format is not supported by trend history.", ClassProperty.ePropInputType.DisplayOnly, "Visible,LoggingType.Continuous_x_Narrow | LoggingType.Event_x_Driven_x_Narrow | LoggingType.Data_x_Change_x_Narrow")
        ' Appears only when Merlin is the selected logging type. Later rules use
        ' "!LoggingType.Merlin" to hide the date and time columns for that same case.
        AddStr("MerlinLabel", "", "", "Merlin is not a standard logging type and specific to an OEM vendor.", ClassProperty.ePropInputType.DisplayOnly, "Visible,LoggingType.Merlin")

        ' Shown for Event Driven, Event Driven Narrow and Snapshot, the three types that need a
        ' trigger. The Digital Trigger Type enum on the next line uses the identical rule, so the
        ' tag and its trigger edge always appear together.
        AddStr("TagForEventDrivenLogging", "Trigger Tag", "Tag that will trigger Event Driven or Snapshot Logging Types.", ClassProperty.ePropInputType.BrowseTags, "Visible,LoggingType.Event_x_Driven | LoggingType.Event_x_Driven_x_Narrow | LoggingType.Snapshot").
            Detail("A Boolean Tag can be defined to trigger with transition from False to True, True to False, or both.  An Integer Tag can also be used to Trigger the logging when its value changes and is not a value of 0.")
        ' Defaults to EventLoggingTypes.False_x_to_x_True. Because its rule matches the trigger
        ' tag's rule exactly, changing one of the two rules without the other would show an edge
        ' setting with no tag, or a tag with no edge setting.
        AddEnum("EventDrivenDigitalLogType", "Digital Trigger Type", "A Boolean Tag can be defined to trigger with transition from False to True, True to False, or both.  An Integer Tag can also be used to Trigger the logging when its value changes and is not a value of 0.", EventLoggingTypes.False_x_to_x_True, "Visible,LoggingType.Event_x_Driven | LoggingType.Event_x_Driven_x_Narrow | LoggingType.Snapshot")
        ' The rule lists only the two event-driven types, so a Snapshot group does not offer the
        ' device read even though it shares the trigger tag above.
        AddBool("PerformOPCDeviceRead", "Perform Device Read", "Causes a Device Read to OPC Servers to obtain the latest value from the server to log when the Event Trigger fires.  All Tags need to be local.", False, ClassProperty.ePropInputType.Standard, "Visible,LoggingType.Event_x_Driven | LoggingType.Event_x_Driven_x_Narrow")
        ' Defaults to 60. The final argument "Seconds" is the unit text, and the rule shows it
        ' only for Snapshot.
        AddDouble("SnapshotTime", "Snapshot Time", "The amount of time to cache that will be logged when the Snapshot Trigger executes.  This is the amount of time in seconds that the logging will go back in time to then log when the even occurs.", 60, "Visible,LoggingType.Snapshot", "Seconds")
        ' Defaults to 0, and it is shown only for the two data-change types. Its description gives
        ' the threshold in engineering units rather than seconds, which is why no unit text is
        ' passed.
        AddDouble("DataChangeDeadband", "Data Change Deadband", "The amount in engineering units that a value would need to change for a new record to be logged.", 0, "Visible,LoggingType.Data_x_Change_x_Row | LoggingType.Data_x_Change_x_Narrow", "")
        ' Uses the same visibility rule as the deadband above, so both data-change refinements
        ' appear and disappear together.
        AddBool("DisableNewTimeStampCheck", "Disable New Timestamp Check", "When enabled and only the timestamp on a Tag changes a new record will not be logged.  A new record will only be logged when the value or quality changes when this property is enabled.", False, ClassProperty.ePropInputType.Standard, "Visible,LoggingType.Data_x_Change_x_Row | LoggingType.Data_x_Change_x_Narrow")
        ' AddTime is called with no default value, and it is visible only for the Specific Time of
        ' Day type.
        AddTime("TimeOfDayToLogData", "Time of Day", "The time a record will be logged when the Logging Type is set to Specific Time of Day.", "Visible,LoggingType.Specific_x_Time_x_of_x_Day")
        ' Defaults to 1 second. The parentheses group the three rate-based types, and "&
        ' !UseTagValueForLoggingRate.IsChecked" then applies to all of them. For example, with
        ' Snapshot selected and the checkbox clear, this field shows; checking the box hides it,
        ' and the tag browser two lines down appears instead.
        AddDouble("LoggingRate", "Logging Rate", "The logging frequency in seconds for Continuous our Snapshot Logging Types.  The fastest rate is 0.0000001 or 100 nanoseconds.", 1, "Visible,(LoggingType.Continuous | LoggingType.Continuous_x_Narrow | LoggingType.Snapshot) & !UseTagValueForLoggingRate.IsChecked", "Seconds")
        ' Its rule has no checkbox term, so the switch stays visible for the three rate-based
        ' types whichever way it is set. This keeps it possible to switch back.
        AddBool("UseTagValueForLoggingRate", "Set Logging Rate with Tag -->", "When enabled the logging rate can be dynamically set with a Tag Parameter value.", False, ClassProperty.ePropInputType.Standard, "Visible,LoggingType.Continuous | LoggingType.Continuous_x_Narrow | LoggingType.Snapshot")
        ' Mirrors the LoggingRate rule with the checkbox term un-negated. For any rate-based type,
        ' exactly one of the fixed rate and this tag field is visible.
        AddStr("TagForLoggingRate", "", "Tag name and variable to assign to logging rate when Logging Rate is set with Tag.", ClassProperty.ePropInputType.BrowseTags, "Visible,(LoggingType.Continuous | LoggingType.Continuous_x_Narrow | LoggingType.Snapshot) & UseTagValueForLoggingRate.IsChecked")
        ' Limited to the two data-change types by the same rule as the deadband, with a longer
        ' explanation attached through Detail.
        AddBool("DisableLoggingInitialValuesOnActive", "Disable Logging Initial Values", "With a Data Change Logging Type, rejects the initial current values when logging first becomes active.", False, ClassProperty.ePropInputType.Standard, "Visible,LoggingType.Data_x_Change_x_Row | LoggingType.Data_x_Change_x_Narrow").
            Detail("When logging is first made active and Data Change Logging Type (see below) is selected this option will reject the initial current values from being logging. Only new changes will be logged after the logging is active when this option is selected.")
        ' Passes no visibility rule, so it appears for every logging type, including Merlin.
        AddBool("DisableLoggingNullValues", "Disable Logging Null Values", "When enabled bad quality data will not be logged as null values." & vbNewLine _
                & "Will hold last good value received for wide table format logging.  Continuous logging will log values as null until tag changes to good quality to receive at least one good value.", False, "")
        ' Shown for Event Driven, Event Driven Narrow and Specific Time of Day. It is not shown
        ' for Continuous or Data Change types.
        AddBool("SetDateAndTimeToPreviousDay", "Set Date to Previous Day 23:59:59", "Sets the logged time stamp to the previous day date at 11:59:59.000.", False, ClassProperty.ePropInputType.Standard, "Visible,LoggingType.Event_x_Driven | LoggingType.Event_x_Driven_x_Narrow | LoggingType.Specific_x_Time_x_of_x_Day").
            Detail("Works well with Event Driven or Specific Time Of Day logging to set the logged time stamp to the previous day date and the time at 11:59:59.000.  This helps with report queries by rolling back the date to the previous day just before midnight. Often used in end of day reporting that has to occur after midnight.")
        ' The visibility rule lists only Event Driven and Data Change Row. The Detail text notes
        ' that the index is made only when the table is created, which ties it to the Create Table
        ' And Fields option on the Database tab.
        AddBool("CreatePrimaryIndexForEventLogging", "Create Primary Index", "Creates a primary index on the Date and Time field for Event Driven, Data Change Row, or Data Change logging.", False, ClassProperty.ePropInputType.Standard, "Visible,LoggingType.Event_x_Driven | LoggingType.Data_x_Change_x_Row").
            Detail("With Logging Type set to Event Driven, Data Change Row, or Data Change this option will create a primary index on the Date and Time field together with the Millisecond, Microsecond, and Nanosecond fields if they are specified. If you use this option make certain that all of the records will have a unique Date and Time for each record." & vbNewLine _
                    & "The index is only created when the table is created.")

        ' Defaults to False and has no visibility rule. The local-time option below is hidden
        ' while this one is checked, which matches the stated precedence that UTC wins when both
        ' are set.
        AddBool("ConvertTimestampsToUTC", "Convert Timestamps to UTC", "When enabled this will convert all times incoming to the data logging group to UTC time." & vbNewLine _
                & "This will then result in the date and time being logged with UTC time" & vbNewLine _
                & "When both Convert Timestamps to Local Time and Convert Timestamps to UTC are enabled the system will convert to UTC time." & vbNewLine _
                & "This property should only be used with logging of local tags or from remote services that are in the same time zone.", False, "")
        ' The help text is built by concatenating OEMSettings.OEM_Engine_Service each time this
        ' method runs, so it reflects that setting at call time. The rule
        ' "!ConvertTimestampsToUTC.IsChecked" hides this option once UTC is chosen. Both default
        ' to False, so both are visible until UTC is checked.
        AddBool("ConvertTimestampsToLocalTime", "Convert Timestamps to Local Time", "When enabled this will convert all times incoming to the data logging group to local time where the " & OEMSettings.OEM_Engine_Service & " is running." & vbNewLine _
                & "This will then result in the date and time being logged with local time where the service is running." & vbNewLine _
                & "When both Convert Timestamps to Local Time and Convert Timestamps to UTC are enabled the system will convert to UTC time." & vbNewLine _
                & "It is important when using this feature that the option Use UTC Timestamps is enabled under Configure-Options-Time on all remote services that data is being logged from, and the local service is logging data from local tags.", False, ClassProperty.ePropInputType.Standard, "Visible,!ConvertTimestampsToUTC.IsChecked")

        ' Integer hour offset, defaulting to 0, with no visibility rule. The final argument
        ' "Hours" is its unit text.
        AddInt("TimeStampOffsetHours", "Recorded Date and Time Offset", "This will offset the Date and Time recorded to the database by the offset specified.  Used commonly to change the Date and Time to a different time zone time that what the OPC Server is in." & vbNewLine _
                     & "If you prefer to use Universal Time Code select the option Use UTC TimeStamp under Configure - Options - Time.", 0, ClassProperty.ePropInputType.Standard, "", "Hours")
        ' Defaults to 0.001, and it is shown for every logging type. Both trailing empty strings
        ' leave the visibility rule and the unit text blank.
        AddDouble("IncrementTimeWhenMultipleTagsPerField", "Multiple Tags Per Field Inc. Time", "The amount time to add to each record for the Date and Time Field when there are multiple tags defined per field.", 0.001, "", "")
        ' Master switch for the confirmation feature. The Confirmation Tag browser and the Confirm
        ' With Success option below both depend on it being checked, so clearing it hides both.
        AddBool("UseTagValueForConfirmation", "Enable Confirmation Tag -->", "The Confirmation Tag can be set to a Boolean Tag to give feedback that the data logging has succeeded. The Tag value will be set to False when one or more records is to be recorded, then when the record has been successfully logged to the database the value of the Tag will be set to True." & vbNewLine _
                & "Following is a common sequence of operation in the PLC:" & vbNewLine _
                & " 1. Set the confirmation bit and trigger bit in the PLC to False." & vbNewLine _
                & " 2. Set the values to be logged." & vbNewLine _
                & " 3. Wait for trigger bit feedback using Target of OPC Tunnel to confirm trigger has been received as False." & vbNewLine _
                & " 4. Set the Trigger bit high." & vbNewLine _
                & " 5. Wait for the confirmation bit to be True or the Error Integer feedback to be non-zero if there is an error." & vbNewLine _
                & " 6. If confirmation received repeat again starting with step 1." & vbNewLine _
                & "With the property Confirm With Success Immediately Before Database Write (see below) enabled the Confirmation Tag value will be set to True immediately unless the data quality of one or more of the values to be recorded is bad.", False, "")
        ' Its Detail text repeats the help text of the switch above word for word. Any change to
        ' the described PLC sequence has to be made in both places by hand.
        AddStr("TagForConfirmation", "", "A Boolean Tag that gives feedback that the data logging has succeeded; set to False when records are to be recorded and to True once they are logged.", ClassProperty.ePropInputType.BrowseTags, "Visible,UseTagValueForConfirmation.IsChecked").
            Detail("The Confirmation Tag can be set to a Boolean Tag to give feedback that the data logging has succeeded. The Tag value will be set to False when one or more records is to be recorded, then when the record has been successfully logged to the database the value of the Tag will be set to True." & vbNewLine _
                & "Following is a common sequence of operation in the PLC:" & vbNewLine _
                & " 1. Set the confirmation bit and trigger bit in the PLC to False." & vbNewLine _
                & " 2. Set the values to be logged." & vbNewLine _
                & " 3. Wait for trigger bit feedback using Target of OPC Tunnel to confirm trigger has been received as False." & vbNewLine _
                & " 4. Set the Trigger bit high." & vbNewLine _
                & " 5. Wait for the confirmation bit to be True or the Error Integer feedback to be non-zero if there is an error." & vbNewLine _
                & " 6. If confirmation received repeat again starting with step 1." & vbNewLine _
                & "With the property Confirm With Success Immediately Before Database Write (see below) enabled the Confirmation Tag value will be set to True immediately unless the data quality of one or more of the values to be recorded is bad.")
        ' Visible only when the confirmation switch is checked. With this set, the help states
        ' that only error 16 is reported, which links it to the Error Tag list below.
        AddBool("ConfirmWithSuccessWhenWrittenToBuffer", "Confirm With Success Immediately Before Database Write", "Sets the Confirmation Tag to True immediately before the database write, unless the data quality of one or more values is bad.", False, ClassProperty.ePropInputType.Standard, "Visible,UseTagValueForConfirmation.IsChecked").
            Detail("With this property enabled the Confirmation Tag value will be set to True immediately unless the data quality of one or more of the values to be recorded is bad.  If this property is used make sure to enable the Store Data Logging Buffer to Disk property under Configure-Options to True so there is no data loss if there is a database engine failure.")
        ' The numbered error-code list is written out in full here and again in the Detail of
        ' TagForErrors, and OEMSettings.OEM_Short_Product_Name is concatenated into code 1 in both
        ' copies. Adding or renumbering a code means editing both lists.
        AddBool("UseTagValueForErrors", "Enable Error Tag -->", "The Error Tag can be set to an Integer Tag to give feedback that the data logging has failed due to 1 of 16 different reasons. The Tag value will be set to 0 when one or more records is to be recorded, then when the record has been successfully logged to the database the value of the Confirmation Tag will be set to True." & vbNewLine _
                & "If there is an error in the recording the Error Tag value will be set to non zero for one of the following causes:" & vbNewLine _
                & "    - 0 = No Error" & vbNewLine _
                & "    - 1 = " & OEMSettings.OEM_Short_Product_Name & " Data Log is not licensed" & vbNewLine _
                & "    - 2 = Error opening database connection" & vbNewLine _
                & "    - 3 = Error opening database connection after creation" & vbNewLine _
                & "    - 4 = Error creating database" & vbNewLine _
                & "    - 5 = Error accessing open connect during table creation" & vbNewLine _
                & "    - 6 = Error creating table" & vbNewLine _
                & "    - 7 = Error creating fields" & vbNewLine _
                & "    - 8 = Error creating stored procedure" & vbNewLine _
                & "    - 9 = Error writing to database, command is not setup" & vbNewLine _
                & "    - 10 = Error picking up values to write" & vbNewLine _
                & "    - 11 = Error writing values, failed both stored procedure and update method" & vbNewLine _
                & "    - 12 = Error writing values, connection is not open" & vbNewLine _
                & "    - 13 = Error creating CSV file" & vbNewLine _
                & "    - 14 = Error opening CSV file to append" & vbNewLine _
                & "    - 15 = Error writing to CSV file" & vbNewLine _
                & "    - 16 = Error in data quality, bad OPC quality or null value." & vbNewLine _
                & "    - 17 = Error in primary index of duplicate index, invalid column name, overflow, or invalid value.  See Configure-System Errors for the full details." & vbNewLine _
                & "With the property Confirm With Success Immediately Before Database Write (see below) enabled only error 16 on bad data quality will be used for the confirmation.", False, "")
        ' Example and Detail are both chained onto the same returned object, one after the other.
        ' Visible only while UseTagValueForErrors is checked.
        AddStr("TagForErrors", "", "An Integer Tag that gives feedback when the data logging fails; set to 0 when records are to be recorded and to a non-zero error code when a failure occurs.", ClassProperty.ePropInputType.BrowseTags, "Visible,UseTagValueForErrors.IsChecked").
            Example("0 = No Error; non-zero indicates an error, e.g. 16 = bad OPC quality or null value. See Configure-System Errors for full details.").
            Detail("The Error Tag can be set to an Integer Tag to give feedback that the data logging has failed due to 1 of 16 different reasons. The Tag value will be set to 0 when one or more records is to be recorded, then when the record has been successfully logged to the database the value of the Confirmation Tag will be set to True." & vbNewLine _
                & "If there is an error in the recording the Error Tag value will be set to non zero for one of the following causes:" & vbNewLine _
                & "    - 0 = No Error" & vbNewLine _
                & "    - 1 = " & OEMSettings.OEM_Short_Product_Name & " Data Log is not licensed" & vbNewLine _
                & "    - 2 = Error opening database connection" & vbNewLine _
                & "    - 3 = Error opening database connection after creation" & vbNewLine _
                & "    - 4 = Error creating database" & vbNewLine _
                & "    - 5 = Error accessing open connect during table creation" & vbNewLine _
                & "    - 6 = Error creating table" & vbNewLine _
                & "    - 7 = Error creating fields" & vbNewLine _
                & "    - 8 = Error creating stored procedure" & vbNewLine _
                & "    - 9 = Error writing to database, command is not setup" & vbNewLine _
                & "    - 10 = Error picking up values to write" & vbNewLine _
                & "    - 11 = Error writing values, failed both stored procedure and udpate method" & vbNewLine _
                & "    - 12 = Error writing values, connection is not open" & vbNewLine _
                & "    - 13 = Error creating CSV file" & vbNewLine _
                & "    - 14 = Error opening CSV file to append" & vbNewLine _
                & "    - 15 = Error writing to CSV file" & vbNewLine _
                & "    - 16 = Error in data quality, bad OPC quality or null value." & vbNewLine _
                & "    - 17 = Error in primary index of duplicate index, invalid column name, overflow, or invalid value.  See Configure-System Errors for the full details." & vbNewLine _
                & "With the property Confirm With Success Immediately Before Database Write (see below) enabled only error 16 on bad data quality will be used for the confirmation.")
        ' Has no visibility rule and closes the common settings. The discard options for null and
        ' primary-index rejects on the Database tab are separate properties with their own
        ' defaults.
        AddBool("DoNotBufferOnError", "Do Not Buffer Data On Error", "When this property is enabled no data buffering occurs if there is an error in writing values to the database engine or CSV file.", False, "")
        EndTab("Common")

        ' Uses the id "TabTags" in both modes, with the caption switching between Step 3 and Tags.
        If OneClickDataLogging = True Then
            BeginTab("TabTags", "Step 3", "appbar.Tag.png", "")
        Else
            BeginTab("TabTags", "Tags", "appbar.Tag.png", "")
        End If

        ' Defaults to True and is hidden for Merlin. Several properties below depend on its
        ' checked state: the field name, the high-precision option and the warning.
        AddBool("UseDateAndTimeField", "Include Date and Time Field -->", "When enabled a Date and Time Column will be added to the fields to be logged which will include the date and time from the timestamp of the data source.", True, ClassProperty.ePropInputType.Standard, "Visible,!LoggingType.Merlin")
        ' Defaults to "DateAndTime". The rule needs both not-Merlin and the checkbox above
        ' checked, so it disappears as soon as either condition fails.
        AddStr("DateTimeFieldName", " -->", "The field name to be created in the database table or CSV file header of the date and time stamp." & vbNewLine _
                   & "Note: Do not use a field name of DateTime or Date. These names are data types and have special meaning for SQL commands." & vbNewLine _
                   & "Note: To specify non-standard characters and spaces put [ in front of the field name and ] at the end of the file name.  Example: [my.field-name value].", "DateAndTime", "Visible,!LoggingType.Merlin & UseDateAndTimeField.IsChecked")
        ' Defaults to True and uses the CheckBox input type. While it is checked, the separate
        ' millisecond, microsecond and nanosecond toggles and their names are all hidden, because
        ' their rules start with "!DateTimeFieldHighRes.IsChecked".
        AddBool("DateTimeFieldHighRes", "High Precision", "When enabled mySQL, SQL Server, and Oracle Date And Time resolution will be increased to include full millisecond and microsecond resolution." & vbNewLine _
                    & "Not compatible with older database engines, check the following for the database engine you are using." & vbNewLine _
                    & "SQL Server: DateTime2(7) / DateTime" & vbNewLine _
                    & "mySQL: Timstamp(6) / Timestamp(3)" & vbNewLine _
                    & "Oracle: Timestamp(6) / Timestamp(3)", True, ClassProperty.ePropInputType.CheckBox, "Visible,!LoggingType.Merlin & UseDateAndTimeField.IsChecked")
        ' Shown whenever the date and time column is turned off. Unlike its neighbours it has no
        ' Merlin term, so it can appear for Merlin groups too.
        AddStr("DateTimeWarning", "", "", "UI Engine DataGrid and trend history is not supported without a Date and Time column", ClassProperty.ePropInputType.DisplayOnly, "Visible,!UseDateAndTimeField.IsChecked")
        ' Each of the three sub-second parts is a pair: a toggle that needs high precision off and
        ' not Merlin, and a name field that also needs its toggle checked. For example, with High
        ' Precision cleared and Include Millisecond checked, the name field appears with the
        ' default "ms".
        AddBool("UseMilliSecondFieldName", "Include Millisecond Field -->", "When enabled a Millisecond Column will be added to the fields to be logged which will include the millisecond portion from the timestamp of the data source.", False, ClassProperty.ePropInputType.Standard, "Visible,!DateTimeFieldHighRes.IsChecked & !LoggingType.Merlin")
        AddStr("MilliSecondFieldName", "", "The field name to be created in the database table or CSV file header of the millisecond portion of the date and time.", "ms", "Visible,!DateTimeFieldHighRes.IsChecked & !LoggingType.Merlin & UseMilliSecondFieldName.IsChecked")
        ' Same pattern as the millisecond pair, with the default name "us". It is independent of
        ' the millisecond toggle, so any combination of the three parts can be enabled.
        AddBool("UseMicroSecondFieldName", "Include Microsecond Field -->", "When enabled a Microsecond Column will be added to the fields to be logged which will include the microsecond portion from the timestamp of the data source.", False, ClassProperty.ePropInputType.Standard, "Visible,!DateTimeFieldHighRes.IsChecked & !LoggingType.Merlin")
        AddStr("MicroSecondFieldName", "", "The field name to be created in the database table or CSV file header of the microsecond portion of the date and time.", "us", "Visible,!DateTimeFieldHighRes.IsChecked & !LoggingType.Merlin & UseMicroSecondFieldName.IsChecked")
        ' Last of the three sub-second pairs, with the default name "ns". All three pairs vanish
        ' together when High Precision is checked.
        AddBool("UseNanoSecondFieldName", "Include Nanosecond Field -->", "When enabled a Nanosecond Column will be added to the fields to be logged which will include the nanosecond portion from the timestamp of the data source.", False, ClassProperty.ePropInputType.Standard, "Visible,!DateTimeFieldHighRes.IsChecked & !LoggingType.Merlin")
        AddStr("NanoSecondFieldName", "", "The field name to be created in the database table or CSV file header of the nanosecond portion of the date and time.", "ns", "Visible,!DateTimeFieldHighRes.IsChecked & !LoggingType.Merlin & UseNanoSecondFieldName.IsChecked")
        ' Narrow-format column names default to "TagName" and "DataValue", and both are shown only
        ' for the three narrow types. The value name avoids "Value", which its own help text warns
        ' against.
        AddStr("DataChangeTagFieldName", "Tag Field Name", "Field name for the tag or alias name for narrow table format logging.", "TagName", "Visible,LoggingType.Continuous_x_Narrow | LoggingType.Event_x_Driven_x_Narrow | LoggingType.Data_x_Change_x_Narrow")
        AddStr("DataChangeValueFieldName", "Value Field Name", "With the Logging Type set to a narrow table format this is the field name for the value that is logged. Do not use the name Value as this has special meaning for many database queries." & vbNewLine _
                   & "Note: Do not use a field name of Value. This name has special meaning for SQL commands and should not be used as a field name." & vbNewLine _
                   & "Note: To specify non-standard characters and spaces put [ in front of the field name and ] at the end of the file name.", "DataValue", "Visible,LoggingType.Continuous_x_Narrow | LoggingType.Event_x_Driven_x_Narrow | LoggingType.Data_x_Change_x_Narrow").
                    Example("[my.field-name value]")
        ' Defaults to DBFieldDataTypes.Double. Its value feeds the text length rule two lines
        ' down.
        AddEnum("DataChangeValueDataType", "Value Field Data Type", "With the Logging Type set to a narrow table format this is the data type for the value field.", DBFieldDataTypes.Double, "Visible,LoggingType.Continuous_x_Narrow | LoggingType.Event_x_Driven_x_Narrow | LoggingType.Data_x_Change_x_Narrow")
        ' Has no visibility rule, so it appears for wide and narrow formats alike.
        AddBool("LogBooleanTrueAs1", "Log Boolean True As 1", "When Field data type is set to numeric a boolean value of true will be logged as 1 instead of -1.", False, "")
        ' Defaults to 100. Both parenthesised groups must hold: the type must be narrow and the
        ' data type must be String, NChar, Varchar or NVarchar. For example, Data Change Narrow
        ' with NVarchar shows it, while Data Change Narrow with Double hides it.
        AddInt("DataChangeValueTextLength", "Value Text Length", "With the Logging Type set to Data Change this is the length of the value field when the data type for the value field is set to String.", 100, ClassProperty.ePropInputType.Standard, "Visible,(LoggingType.Continuous_x_Narrow | LoggingType.Event_x_Driven_x_Narrow | LoggingType.Data_x_Change_x_Narrow) & (DataChangeValueDataType.String | DataChangeValueDataType.NChar | DataChangeValueDataType.Varchar | DataChangeValueDataType.NVarchar)", "")
        ' Standard mode only. In one-click mode neither tag grid is added, so the only tag source
        ' that mode registers is the Tag Group property on the first tab.
        If OneClickDataLogging = False Then
            ' The TagGrid input serves the five wide types, matching the NumberOfTagsPerGroup
            ' rule. The help text is one long concatenation, and the leading comma on the
            ' continuation line starts the next argument.
            AddObject("DBFields", "Fields", "For each tag value that is logged with the wide table format each point will have a corresponding field name. Specify a field name up to 64 characters in length; do not use special characters or spaces that will be incompatible with other third party reporting systems." & vbNewLine _
                   & "Do not use the names DateTime or Date as these have special meaning for many database queries." & vbNewLine _
                   & "Note: To specify non-standard characters and spaces put [ in front of the field name and ] at the end of the file name. Example: [my.field-name value]." & vbNewLine _
                   & "Insert Only is used for 2 features.  When the property Update Records with Query is selected this property will control if the value will be included in the update or will be only included when an insert is performed." & vbNewLine _
                   & "Insert Only also disables inserting a new record when the value of the tags defined change with the Logging Type Data Change Row." & vbNewLine _
                   & "Normally for the wide table format there is only one tag per field. The common parameter would be Tag Name.Value, but all tag parameters can be logged. It is possible to define multiple tags per field, but this is very rare and you should consider the Data Change narrow table format if you need to limit the number of fields in the table." & vbNewLine _
                   & "When logging to Stored Procedure set the Field Name to the Stored Procedure Parameter Name" _
                   , ClassProperty.ePropInputType.TagGrid, "Visible,LoggingType.Continuous | LoggingType.Event_x_Driven | LoggingType.Snapshot | LoggingType.Specific_x_Time_x_of_x_Day | LoggingType.Data_x_Change_x_Row")
            ' Serves the three narrow types plus Merlin. Because the wide and narrow rules share
            ' no logging type, one grid is visible for any type and the other is hidden.
            AddObject("DataChangeTagsWithAlias", "", "The Tags to log when the Logging Type is set to one of the narrow table formats.  The Alias name is the string that will be logged which can be the same or different that the Tag parameter.", ClassProperty.ePropInputType.TagWithAliases, "Visible,LoggingType.Continuous_x_Narrow | LoggingType.Event_x_Driven_x_Narrow | LoggingType.Data_x_Change_x_Narrow | LoggingType.Merlin")
        End If
        EndTab("Tags")

        ' Database settings. In standard mode the id is "TabDatabase", while the one-click branch
        ' passes "TabTags" with the caption Step 4.
        If OneClickDataLogging = True Then
            BeginTab("TabTags", "Step 4", "appbar.DB.png", "")
        Else
            BeginTab("TabDatabase", "Database", "appbar.DB.png", "")
        End If

        ' Defaults to False and has no rule of its own. Most properties on this tab include
        ' LogToDB.IsChecked in their rules, so the provider settings stay hidden until database
        ' logging is switched on.
        AddBool("LogToDB", "Log to Database", "Enable Logging to a database table. Logging Active must also be set to True.", False, "")
        ' Defaults to DBProviderTypes.SQL_x_Server. Provider rules below spell members the same
        ' way, for example DBProvider.SQL_x_Server_x_MDSE and DBProvider.MS_x_Access. Renaming an
        ' enum member would leave those rule strings pointing at a name that no longer exists.
        AddEnum("DBProvider", "Provider", "Database provider to use:" & vbNewLine _
                   & "SQLServerDesktop_MSDE: Use SQL Server Desktop or MSDE database engine." & vbNewLine _
                   & "SQLServer: Use SQL Server or SQL Server Express." & vbNewLine _
                   & "MSAccess: Use Microsoft Access Jet Database engine." & vbNewLine _
                   & "Oracle: Does not automatically create database. You must create the database schema first to use this provider." & vbNewLine _
                   & "mySQL: Use mySQL database engine." & vbNewLine _
                   & "ODBC: Use ODBC data source. Does not automatically create database, table, or field names. You must create database, table, and all fields with the proper names and data types first to use this provider." & vbNewLine _
                   & "MSMQ: Send messages to Microsoft Message Queuing." & vbNewLine _
                   & "MongoDB: Use MongoDB engine." & vbNewLine _
                   & "Cassandra: Use Cassandra engine." & vbNewLine _
                   & "PostgreSQL: Use PostgreSQL engine." & vbNewLine _
                   & "MariaDB: Use MariaDB engine." & vbNewLine _
                   & "SQLite: Use SQLite engine." & vbNewLine _
                   & "InfluxDB: Use InfluxDB engine for short term data only. " & vbNewLine _
                   & "Redshift: Use Amazon Redshift cloud services." & vbNewLine _
                   & "Firebase: Use Google Firebase.", DBProviderTypes.SQL_x_Server, "Visible,LogToDB.IsChecked")
        ' Both time zone options apply to PostgreSQL only, and their rules do not test LogToDB.
        ' The logging option also needs Create With Time Zone checked, so clearing that box hides
        ' both choices about logging the offset.
        AddBool("WithTimeZone", "Create With Time Zone", "When enabled PostgreSQL date and time field is created with time zone.", True, ClassProperty.ePropInputType.CheckBox, "Visible,!LoggingType.Merlin & DBProvider.PostgreSQL")
        AddBool("LogWithTimeZone", "Log With Time Zone", "When enabled PostgreSQL date and time values are logged with with time zone offset.", False, ClassProperty.ePropInputType.CheckBox, "Visible,!LoggingType.Merlin & WithTimeZone.IsChecked & DBProvider.PostgreSQL")
        ' Defaults to VersionTypes.V1, and the version splits the InfluxDB settings. V2 shows Url,
        ' Bucket, Org and Token, while V1 shows Server, Database and Port. For example, switching
        ' to V2 hides DBServerName, because that rule only admits InfluxDB together with V1.
        AddEnum("InfluxDBVersion", "Version", "InfluxDB version.", VersionTypes.V1, "Visible,LogToDB.IsChecked & DBProvider.InfluxDB")
        ' The V2 connection settings are plain strings with no default value. Each of the four
        ' uses the same rule: logging on, provider InfluxDB and version V2.
        AddStr("InfluxDBUrl", "Url", "The InfluxDB Url to connect to." & vbNewLine _
                   & "For local connections find the Url within the file C:\Users\<user>\.influxdbv2\configs.", "Visible,LogToDB.IsChecked & DBProvider.InfluxDB & InfluxDBVersion.V2").
                    Example("http://localhost:8086 (common default for local connections)")
        AddStr("InfluxDBBucket", "Bucket", "InfluxDB Bucket." & vbNewLine _
                   & "Do not use a bucket name that contains ' (single quote)", "Visible,LogToDB.IsChecked & DBProvider.InfluxDB & InfluxDBVersion.V2")
        AddStr("InfluxDBOrg", "Org", "InfluxDB Organization." & vbNewLine _
                   & "Organization" & vbNewLine _
                   & "For local connections find the Organization within the file C:\Users\<user>\.influxdbv2\configs.", "Visible,LogToDB.IsChecked & DBProvider.InfluxDB & InfluxDBVersion.V2")
        AddStr("InfluxDBToken", "Token", "InfluxDB Token." & vbNewLine _
                   & "Token for connection" & vbNewLine _
                   & "For local connections find the Token within the file C:\Users\<user>\.influxdbv2\configs.", "Visible,LogToDB.IsChecked & DBProvider.InfluxDB & InfluxDBVersion.V2")
        ' The Firebase endpoint uses a generic key, "Url", distinct from "InfluxDBUrl". Firebase
        ' also reuses SecretKey, DBUserName and DBPassword, which are registered below.
        AddStr("Url", "Url", "The Google Firebase Realtime Database URL endpoint to log data to. Set this to your Firebase project's database URL when the Provider is set to Firebase.", "Visible,LogToDB.IsChecked & DBProvider.Firebase")
        ' Defaults to "localhost". The provider list leaves out Access, SQLite, ODBC, Redshift,
        ' Firebase and InfluxDB V2, which take their location from other properties. Like the rate
        ' and activation pairs, it hides once the server name comes from a tag.
        AddStr("DBServerName", "Server", "The name of the datbase Server to use.  If you are are unsure what the server should be use your database admin tool and copy the Server from it.", "localhost", "Visible,((DBProvider.InfluxDB & InfluxDBVersion.V1) | DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle | DBProvider.mySQL | DBProvider.MSMQ | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB) & LogToDB.IsChecked & !UseTagValueForDBServerName.IsChecked")
        ' Uses the same provider list as DBServerName but without the tag term, so the switch
        ' stays visible in both states. The tag browser on the next line needs it checked.
        AddBool("UseTagValueForDBServerName", "Set Server Name with Tag -->", "When enabled the server name can be dynamically set with a Tag Parameter value.", False, ClassProperty.ePropInputType.Standard, "Visible,((DBProvider.InfluxDB & InfluxDBVersion.V1) | DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle | DBProvider.mySQL | DBProvider.MSMQ | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB) & LogToDB.IsChecked")
        AddStr("TagForDBServerName", "", "When enabled the server name can be dynamically set with a Tag Parameter value.", ClassProperty.ePropInputType.BrowseTags, "Visible,((DBProvider.InfluxDB & InfluxDBVersion.V1) | DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle | DBProvider.mySQL | DBProvider.MSMQ | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB) & UseTagValueForDBServerName.IsChecked & LogToDB.IsChecked")
        ' Shown for MongoDB with logging on, and it defaults to False.
        AddBool("MongoDBSrv", "Add Srv", "Adds +srv option to MongoDB server.", False, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.MongoDB & LogToDB.IsChecked")
        ' The region list comes from FENREVELDataLog.localGetAmazonRegions(), with "us-east-2" as
        ' the value passed in. Only the PropValue of the returned property is used, as the default
        ' of the Amazon Region enum on the next line.
        Dim AmazonRegion As ClassProperty = New ClassProperty
        AmazonRegion = CreateDelayedEnumProp("AmazonRegion", FENREVELDataLog.localGetAmazonRegions(), "us-east-2")
        AddEnum("AmazonRegion", "Amazon Region", "The Amazon region to use with Redshift.", AmazonRegion.PropValue, "Visible,DBProvider.Redshift & LogToDB.IsChecked")
        ' The Redshift credentials are plain strings with no defaults. SecretKey alone also admits
        ' Firebase, which its rule expresses with a parenthesised OR before the LogToDB term.
        AddStr("Cluster", "Cluster", "The cluster to use with Redshift.", "Visible,DBProvider.Redshift & LogToDB.IsChecked")
        AddStr("AccessKey", "Access Key", "The access key to use with Redshift.", "Visible,DBProvider.Redshift & LogToDB.IsChecked")
        AddStr("SecretKey", "Secret Key", "The secret key to use with Redshift or Firebase.", "Visible,(DBProvider.Redshift | DBProvider.Firebase) & LogToDB.IsChecked")

        ' Offered for PostgreSQL, MariaDB and MongoDB. The certificate and key paths below list
        ' only PostgreSQL and MariaDB, so a MongoDB group with SSL enabled shows neither path.
        AddBool("EnableSSL", "Enable SSL", "Enable SSL/TLS for PostgreSQL, MariaDB, or MongoDB.", False, ClassProperty.ePropInputType.Standard, "Visible,(DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.MongoDB) & LogToDB.IsChecked")
        AddStr("SSLCertificate", "SSL Certificate", "The path to the SSL Certificate (client certificate for mutual TLS) for PostgreSQL or MariaDB.", "Visible,(DBProvider.PostgreSQL | DBProvider.MariaDB) & LogToDB.IsChecked & EnableSSL.IsChecked")
        AddStr("SSLKey", "SSL Key", "The path to the SSL Key (client key for mutual TLS) for PostgreSQL or MariaDB.", "Visible,(DBProvider.PostgreSQL | DBProvider.MariaDB) & LogToDB.IsChecked & EnableSSL.IsChecked")

        ' mySQL handles SSL through this enum, with MySQLSSLModes.Preferred as the default,
        ' instead of the Enable SSL checkbox above.
        AddEnum("MySQLSSLMode", "SSL Mode", "SSL Mode to use for mySQL.", MySQLSSLModes.Preferred, "Visible,DBProvider.mySQL & LogToDB.IsChecked")
        ' Each engine has its own port key with that engine's conventional default: 27017, 9042,
        ' 5432, 1433, 1521, 3306, 8086 and 5439. They all share the label "Port", so switching
        ' provider changes which value the user sees. mySQL and MariaDB both default to 3306 but
        ' are stored separately.
        AddInt("MongoDBPort", "Port", "The port number to use for MongoDB.", 27017, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.MongoDB & LogToDB.IsChecked", "")
        AddInt("CassandraPort", "Port", "The port number to use for Cassandra.", 9042, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.Cassandra & LogToDB.IsChecked", "")
        AddInt("PostgreSQLPort", "Port", "The port number to use for PostgreSQL.", 5432, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.PostgreSQL & LogToDB.IsChecked", "")
        AddInt("SQLServerPort", "Port", "The port number to use for SQL Server.", 1433, ClassProperty.ePropInputType.Standard, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & LogToDB.IsChecked", "")
        AddInt("OraclePort", "Port", "The port number to use for Oracle.", 1521, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.Oracle & LogToDB.IsChecked", "")
        AddInt("mySQLPort", "Port", "The port number to use for mySQL.", 3306, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.mySQL & LogToDB.IsChecked", "")
        AddInt("MariaDBPort", "Port", "The port number to use for MariaDB.", 3306, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.MariaDB & LogToDB.IsChecked", "")
        ' The InfluxDB port is shown only for V1. V2 connects through the Url property, which
        ' carries the host and port.
        AddInt("InfluxDBPort", "Port", "The port number to use for InfluxDB.", 8086, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.InfluxDB & InfluxDBVersion.V1 & LogToDB.IsChecked", "")
        AddInt("RedshiftPort", "Port", "The port number to use for Redshift.", 5439, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.Redshift & LogToDB.IsChecked", "")

        ' Both Oracle TNS settings need Oracle with logging on, and the folder also needs this box
        ' checked. The folder uses the DirectoryLocation input type rather than a plain string.
        AddBool("OracleUseTNSNamesFile", "Use TNSNames File", "When enabled the Database property will be set to the service name within the tnsnames.ora file that is specified." & vbNewLine _
                & "Set the Database property to the ConnectionString to use with the tnsnames.ora file.", False, ClassProperty.ePropInputType.Standard, "Visible,DBProvider.Oracle & LogToDB.IsChecked")
        AddStr("OracleTNSNamesFolder", "TNSNames Folder", "The folder path where the tnsnames.ora file is located.", ClassProperty.ePropInputType.DirectoryLocation, "Visible,DBProvider.Oracle & LogToDB.IsChecked & OracleUseTNSNamesFile.IsChecked")
        ' The provider list is wider than for the server name. It adds Access, SQLite, Redshift
        ' and ODBC, and it still admits InfluxDB only with V1. Firebase is absent. The
        ' concatenated OEMSettings page text is read each time the method runs, and the Example
        ' attaches a path-style sample.
        AddStr("DatabaseName", "Database", "The name of the Database to log to." & vbNewLine _
                   & "When using SQLite or Microsoft Access specify the full path of the database." & vbNewLine _
                   & "When logging to a mapped drive with Access refer to " & OEMSettings.OEM_Access_Remote_Mapped_Drive_Web_Page & vbNewLine _
                   & "When using Oracle set this to the service name within the tnsnames.ora file when Use TNSNames File is enabled.", "Visible,((DBProvider.InfluxDB & InfluxDBVersion.V1) | DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.MS_x_Access | DBProvider.Oracle | DBProvider.mySQL | DBProvider.MSMQ | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.SQLite | DBProvider.Redshift | DBProvider.ODBC) & LogToDB.IsChecked & !UseTagValueForDatabaseName.IsChecked").
                       Example("C:\DatabaseName.mdb for older versions and C:\DatabaseName.accdb for Access 2007 and greater")
        ' Same provider list as DatabaseName, minus the tag term. The tag browser on the next line
        ' adds that term back un-negated, completing the same either-or pair used for the server
        ' name.
        AddBool("UseTagValueForDatabaseName", "Set Database Name with Tag -->", "When enabled the database name can be dynamically set with a Tag Parameter value.", False, ClassProperty.ePropInputType.Standard, "Visible,((DBProvider.InfluxDB & InfluxDBVersion.V1) | DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.MS_x_Access | DBProvider.Oracle | DBProvider.mySQL | DBProvider.MSMQ | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.SQLite | DBProvider.Redshift | DBProvider.ODBC) & LogToDB.IsChecked")
        AddStr("TagForDatabaseName", "", "When enabled the database name can be dynamically set with a Tag Parameter value.", ClassProperty.ePropInputType.BrowseTags, "Visible,((DBProvider.InfluxDB & InfluxDBVersion.V1) | DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.MS_x_Access | DBProvider.Oracle | DBProvider.mySQL | DBProvider.MSMQ | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.SQLite | DBProvider.Redshift | DBProvider.ODBC) & UseTagValueForDatabaseName.IsChecked & LogToDB.IsChecked")
        ' Applies to every provider, with no provider term. It hides when the table name comes
        ' from a tag, while the switch on the next line stays visible whenever logging to a
        ' database is on.
        AddStr("TableName", "Table", "The name of the Table to log to.", "Visible,LogToDB.IsChecked & !UseTagValueForTableName.IsChecked")
        AddBool("UseTagValueForTableName", "Set Table Name with Tag -->", "When enabled the table name can be dynamically set with a Tag Parameter value.", False, ClassProperty.ePropInputType.Standard, "Visible,LogToDB.IsChecked")
        ' One-click mode only. The note about numeric suffixes sits between the table-name switch
        ' and its tag browser.
        If OneClickDataLogging = True Then
            AddStr("TableLabel", "", "", "_0001 to _9999 will be added to each table name when multiple logging groups are created.", ClassProperty.ePropInputType.DisplayOnly, "Visible,LogToDB.IsChecked")
        End If
        AddStr("TagForTableName", "", "When enabled the table name can be dynamically set with a Tag Parameter value.", ClassProperty.ePropInputType.BrowseTags, "Visible,UseTagValueForTableName.IsChecked & LogToDB.IsChecked")
        ' Both InfluxDB-specific table settings apply to either version. The default indexed
        ' field, "DateAndTime", is the same as the default date and time column name on the Tags
        ' tab, so renaming that column also calls for editing this list. The retention default is
        ' "7d".
        AddStr("InfluxDBIndexedFields", "Indexed Fields", "The fields that are to be defined as InfluxDB Tags." & vbNewLine _
                   & "separate  multiple fields with a comma: DateAndTime,Field2", "DateAndTime", "Visible,DBProvider.InfluxDB & LogToDB.IsChecked")
        AddStr("InfluxDBRetentionTime", "Retention Time", "The Retention Policy Time." & vbNewLine _
                   & "The minimum time is 1 second (1s), maximum is infinite (INF)" & vbNewLine _
                   & "Examples: 30s, 1min, 1h, 7d, 4w, 12m, 10y, INF", "7d", "Visible,DBProvider.InfluxDB & LogToDB.IsChecked")

        ' Limited to six providers. Once checked, it hides Update Records with Query, Log Only One
        ' Record, Create Table And Fields and all the bulk insert settings, because their rules
        ' include "!StoredProcedureLogging.IsChecked".
        AddBool("StoredProcedureLogging", "Log to Stored Procedure", "Log values to stored procedure instead of a table." & vbNewLine _
                & "Stored procedure must already exist." & vbNewLine _
                & "Table name property will change to Stored Procedure name." & vbNewLine _
                & "Database field names will be the stored procedure parameter names.", False, ClassProperty.ePropInputType.Standard, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle | DBProvider.mySQL | DBProvider.PostgreSQL | DBProvider.MariaDB) & LogToDB.IsChecked")

        ' The default follows FENREVELSystem.WinOS, so Windows authentication starts on only on a
        ' Windows host. User Name and Password are hidden for SQL Server while it is checked.
        AddBool("UseWinNTAuthentication", "Use Windows Authentication", "Use Windows Logon Security Authentication when the provider is set to SQL Server Desktop or SQL Server.", FENREVELSystem.WinOS, ClassProperty.ePropInputType.Standard, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & LogToDB.IsChecked")
        ' For SQL Server, User Name appears only when Windows authentication is off. Every other
        ' listed provider shows it regardless of that box. For example, SQL Server with Windows
        ' authentication checked hides it, while mySQL shows it in either case. Password uses the
        ' identical rule with the PasswordBox input type.
        AddStr("DBUserName", "User Name", "User Name for database security.", "Visible,(((DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & !UseWinNTAuthentication.IsChecked) | DBProvider.MS_x_Access | DBProvider.Oracle | DBProvider.ODBC | DBProvider.mySQL | DBProvider.MongoDB | DBProvider.InfluxDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.Redshift | DBProvider.Firebase) & LogToDB.IsChecked")
        AddStr("DBPassword", "Password", "Password for database security.", ClassProperty.ePropInputType.PasswordBox, "Visible,(((DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & !UseWinNTAuthentication.IsChecked) | DBProvider.MS_x_Access | DBProvider.Oracle | DBProvider.ODBC | DBProvider.mySQL | DBProvider.MongoDB | DBProvider.InfluxDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.Redshift | DBProvider.Firebase) & LogToDB.IsChecked")
        ' Defaults to True. SQL Server shows it whatever the SSL setting, while PostgreSQL,
        ' MariaDB, mySQL and MongoDB show it only when Enable SSL is checked. The Detail text
        ' states what each setting means.
        AddBool("TrustServerCertificate", "Trust Server Certificate", "Accept the database server's certificate without validating it.", True, ClassProperty.ePropInputType.Standard, "Visible,((DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) | ((DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.mySQL | DBProvider.MongoDB) & EnableSSL.IsChecked)) & LogToDB.IsChecked").
            Detail("On (default) = encrypt but don't validate; off = validate the server certificate. Applies to SQL Server (always encrypted) and, when Enable SSL is on, to PostgreSQL / MariaDB / mySQL / MongoDB.")
        ' Defaults to 15 seconds, and it is shown for the two SQL Server providers only.
        AddInt("ConnectTimeout", "Connect Timeout", "The amount of time to wait for the connection to succeed.", 15, ClassProperty.ePropInputType.Standard, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & LogToDB.IsChecked", "Seconds")
        ' The term "(!DBProvider.InfluxDB | InfluxDBVersion.V1)" is true for every non-InfluxDB
        ' provider and for InfluxDB V1, so only InfluxDB V2 hides this option. MSMQ and
        ' stored-procedure logging also hide it. The query properties that follow repeat the
        ' InfluxDB and stored-procedure terms and add "UpdateWithQueryString.IsChecked".
        AddBool("UpdateWithQueryString", "Update Records with Query", "Updates records that match the Query String instead of inserting a new record.", False, ClassProperty.ePropInputType.Standard, "Visible,(!DBProvider.InfluxDB | InfluxDBVersion.V1) & !DBProvider.MSMQ & LogToDB.IsChecked & !StoredProcedureLogging.IsChecked").
            Detail("This will enable an update to the table instead of an insert. The records that match the Query String will all be updated. If no records are found to match the Query String then the record can be inserted if the option Insert if Records Do Not Exist from Query String is enabled.")
        ' The fixed query string and its tag form an either-or pair on UseTagValueForQueryString,
        ' like the other tag-driven values. Both vanish when Update Records with Query is cleared.
        AddStr("QueryString", "Query String", "The query string to use to find matching records to update when the option Update Records with Query String is enabled.", "Visible,(!DBProvider.InfluxDB | InfluxDBVersion.V1) & UpdateWithQueryString.IsChecked & LogToDB.IsChecked & !UseTagValueForQueryString.IsChecked & !StoredProcedureLogging.IsChecked")
        AddBool("UseTagValueForQueryString", "Set Query String with Tag -->", "When enabled the Query String will be dynamically set based on the value form a String Tag.", False, ClassProperty.ePropInputType.Standard, "Visible,(!DBProvider.InfluxDB | InfluxDBVersion.V1) & UpdateWithQueryString.IsChecked & LogToDB.IsChecked & !StoredProcedureLogging.IsChecked")
        AddStr("TagForQueryString", "", "Tag value that will update the Query String to update records.", ClassProperty.ePropInputType.BrowseTags, "Visible,(!DBProvider.InfluxDB | InfluxDBVersion.V1) & UseTagValueForQueryString.IsChecked & UpdateWithQueryString.IsChecked & LogToDB.IsChecked & !StoredProcedureLogging.IsChecked")
        ' Defaults to True, so with the update option on, a query that matches no rows still
        ' results in an insert unless this is cleared.
        AddBool("InsertIfQueryRecordsDoNotExist", "Insert if Records Do Not Exist from Query String", "Insert new record when Update with Query String is enabled and the record to update does not exist.", True, ClassProperty.ePropInputType.Standard, "Visible,(!DBProvider.InfluxDB | InfluxDBVersion.V1) & UpdateWithQueryString.IsChecked & LogToDB.IsChecked & !StoredProcedureLogging.IsChecked")
        ' Shares the InfluxDB V2, MSMQ and stored-procedure exclusions of the update option. Its
        ' help text describes different effects for wide types and for Data Change.
        AddBool("CreateOnlyOneRecord", "Log Only One Record", "When enabled and the Logging Type  is set to Continuous, Event Driven, Specific Time of Day, or Data Change Row all of the records in the table will be deleted except the latest one in the table." & vbNewLine _
                   & "When enabled and the Logging Type  is set to Data Change the existing records that have the matching tag alias name will be updated. If there are no matching records that exist then a new record will be added.", False, ClassProperty.ePropInputType.Standard, "Visible,(!DBProvider.InfluxDB | InfluxDBVersion.V1) & !DBProvider.MSMQ & LogToDB.IsChecked & !StoredProcedureLogging.IsChecked")
        ' Defaults to True. Hidden for MSMQ and for stored-procedure logging, where no table is
        ' written.
        AddBool("CreateAndVerifyTable", "Create Table And Fields", "If the table does not exist it will automatically be created with the fields defined under the Tags properties" & vbNewLine _
                   & "If the table does exist each field will be verified to match data type and field name. Fields that do not exist in the table will be created. Fields that do exist and their data type does not match the data type defined will be converted to the defined data type." & vbNewLine _
                   & "When this option is disabled no attempt will be made to create the table or fields and the table must already exist with the correct field names and types.", True, ClassProperty.ePropInputType.Standard, "Visible,!DBProvider.MSMQ & LogToDB.IsChecked & !StoredProcedureLogging.IsChecked")
        ' Both discard options default to True and are hidden only for MSMQ. A record rejected for
        ' these reasons is therefore dropped rather than buffered unless the user clears the
        ' option.
        AddBool("DoNotBufferWhenNullsAreNotAllowedInDatabase", "Discard Null Rejects", "When one or more of the fields in the database table has been changed to not allow nulls and the data quality of the value is bad an error will occur in the logging that nulls are not allowed." & vbNewLine _
                    & "With this option selected the record will be ignored when the error is returned from the database engine and will not be buffered for the field to be corrected, the record will be lost.", True, ClassProperty.ePropInputType.Standard, "Visible,!DBProvider.MSMQ & LogToDB.IsChecked")
        AddBool("DoNotBufferOnPrimaryIndexFailure", "Discard Primary Index Rejects", "Discards records that fail with a PRIMARY INDEX violation instead of buffering them.", True, ClassProperty.ePropInputType.Standard, "Visible,!DBProvider.MSMQ & LogToDB.IsChecked").
            Detail("When this option is selected and an error indicating that the PRIMARY INDEX violation has occurred data will not be buffered to RAM or disk. With this option selected the record will be ignored and will not be buffered and the record will be lost.")
        ' Defaults to 10, the record count that switches to the bulk path. The provider list is
        ' shared exactly with the fallback option on the next line, so the two always appear
        ' together.
        AddInt("MultipleWriteLimit", "Records to Enable Bulk Insert", "The number of records to be logged that will cause the logging to use an optimized logging of multiple records in one call." & vbNewLine _
                   & "Bulk inserts fire a differnet trigger for BulkCopy instead of Insert INTOSet to a high number of records to disable the Bulk Insert", 10, ClassProperty.ePropInputType.Standard, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle | DBProvider.mySQL | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.SQLite | DBProvider.InfluxDB) & LogToDB.IsChecked & !StoredProcedureLogging.IsChecked", "")
        AddBool("WriteSingleAfterMultipleWriteFail", "Single Insert if Bulk Insert Fails", "Try a single insert into table for all records if the bulk insert fails.", True, ClassProperty.ePropInputType.Standard, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle | DBProvider.mySQL | DBProvider.MongoDB | DBProvider.Cassandra | DBProvider.PostgreSQL | DBProvider.MariaDB | DBProvider.SQLite | DBProvider.InfluxDB) & LogToDB.IsChecked & !StoredProcedureLogging.IsChecked")
        ' The retry count, the wait between retries and the two insert timeouts apply to the SQL
        ' Server providers only. Retries default to 0, the wait to 1 second, and both timeouts to
        ' 30 seconds. The help text says 0 means wait indefinitely for the timeouts.
        AddInt("NumberOfRetries", "Number Of Retries", "Number of retries for single and bulk inserts if failure is returned.", 0, ClassProperty.ePropInputType.Standard, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & LogToDB.IsChecked", "")
        AddDouble("RetryWaitTime", "Retry Wait Time", "Time to wait between failures to retry call to database.", 1, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & LogToDB.IsChecked", "Seconds")
        ' Defaults to 60 seconds, and it is the only connection timing setting offered for every
        ' database provider.
        AddInt("ReconnectTime", "Reconnect Time", "Time delay is seconds to wait after connection is closed to try to open connection.", 60, ClassProperty.ePropInputType.Standard, "Visible,LogToDB.IsChecked", "Seconds")
        AddInt("Timeout", "Single Insert Timeout", "Timeout for single inserts and calls to stored procedure.  Value of 0 will wait indefinitely.", 30, ClassProperty.ePropInputType.Standard, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & LogToDB.IsChecked", "Seconds")
        AddInt("BulkCopyTimeout", "Bulk Insert Timeout", "Timeout for bulk copy inserts in seconds.  Value of 0 will wait indefinitely.", 30, ClassProperty.ePropInputType.Standard, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & LogToDB.IsChecked & !StoredProcedureLogging.IsChecked", "Seconds")
        ' Defaults to 0, and it is offered for SQL Server and Oracle only. The extra unit-position
        ' text, "Use 0 to insert all records in same call", is the same rule the description and
        ' Detail restate.
        AddInt("BulkCopyBatchSize", "Records with Bulk Insert", "The number of records included in each optimized batch write. A value of 0 writes all records in one batch.", 0, ClassProperty.ePropInputType.Standard, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server | DBProvider.Oracle) & LogToDB.IsChecked & !StoredProcedureLogging.IsChecked", "Use 0 to insert all records in same call").
            Detail("The number of records to be logged exceed Number of Records to Enable Multiple Write the optimized write will include this number of records in each batch write. This is a way to break up the network packet size to remote SQL Server nodes with large amounts of data to record. A value of 0 will write all records in one batch.")
        ' These three bulk options apply to SQL Server alone and default to False. Use Get App
        ' Lock serialises bulk writes across every group that has it enabled, so turning it on for
        ' one group affects the throughput of others.
        AddBool("MultipleWriteWithTableLock", "Bulk Insert With TableLock", "When using SQL Server and the number of records to be logged exceed Number of Records to Enable Bulk Insert the optimized write will be called with a TableLock.", False, ClassProperty.ePropInputType.Standard, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & LogToDB.IsChecked & !StoredProcedureLogging.IsChecked")
        AddBool("UseGetAppLock", "Use Get App Lock", "Serializes SQL Server bulk inserts so only one logging group writes to the database at a time.", False, ClassProperty.ePropInputType.Standard, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & LogToDB.IsChecked & !StoredProcedureLogging.IsChecked").
            Detail("When using SQL Server and the number of records to be logged exceed Number of Records to Enable Bulk Insert only one call at a time will be able to processed for all logging groups that have Use Get App Lock enabled. This will disable parallel processing to the database to only execute one data logging group to the database at a time when using SQL Server.")
        AddBool("MultipleWriteWithFireEvents", "Fire Events on Bulk Insert", "When using SQL Server and the number of records to be logged exceed Number of Records to Enable Bulk Insert the optimized write will fire an event on each execution.", False, ClassProperty.ePropInputType.Standard, "Visible,(DBProvider.SQL_x_Server_x_MDSE | DBProvider.SQL_x_Server) & LogToDB.IsChecked & !StoredProcedureLogging.IsChecked")
        ' Defaults to False. The day count below defaults to 90 and appears only once this is
        ' checked.
        AddBool("RemoveOldData", "Delete Old Database Data -->", "Enable to automatically delete data from the current specified database table.  When enabled specify the amount of days to keep. This feature is not available for CSV logging.", False, ClassProperty.ePropInputType.Standard, "Visible,LogToDB.IsChecked")
        AddInt("RemoveOldDataDays", "", "The number of days to keep database data when the property to Delete Old Database Data is enabled.", 90, ClassProperty.ePropInputType.Standard, "Visible,LogToDB.IsChecked & RemoveOldData.IsChecked", "Days")
        EndTab("Database")

        ' CSV output. In standard mode the id is "TabCSVLogging", while the one-click branch again
        ' passes "TabTags", here with the caption Step 5.
        If OneClickDataLogging = True Then
            BeginTab("TabTags", "Step 5", "appbar.CSV.png", "")
        Else
            BeginTab("TabCSVLogging", "CSV Logging", "appbar.CSV.png", "")
        End If

        ' Independent of LogToDB, so a group can write to a database and to CSV files at the same
        ' time. Every CSV property below except the header warning requires this box to be
        ' checked.
        AddBool("LogToCSV", "Log to CSV File", "Enable Logging to a Comma Separated File. Logging Active must also be set to True.", False, "")
        ' The default folder depends on the host: "C:\" normally, replaced by "/home/" when
        ' FENREVELSystem.LinuxOS is true. For example, on Linux the Path property starts as
        ' "/home/".
        Dim CSVFilePath As String = "C:\"
        If FENREVELSystem.LinuxOS Then
            CSVFilePath = "/home/"
        End If
        ' Uses the DirectoryLocation input type. Unlike the file name, the path stays visible even
        ' when it is also being set from a tag.
        AddStr("PathForCSVFileName", "Path", "The directory path to log the CSV files to.  Make sure to include a backslash at the end of the Path.", CSVFilePath, ClassProperty.ePropInputType.DirectoryLocation, "Visible,LogToCSV.IsChecked")
        AddBool("UseTagValueToChangePathForCSVFileName", "Set Path with Tag -->", "When enabled the Path can be dynamically set with a Tag Parameter value.", False, ClassProperty.ePropInputType.Standard, "Visible,LogToCSV.IsChecked & !TagForPathForCSVFileName.IsChecked")
        AddStr("TagForPathForCSVFileName", "", "", ClassProperty.ePropInputType.BrowseTags, "Visible,UseTagValueToChangePathForCSVFileName.IsChecked & LogToCSV.IsChecked")
        ' Hides when the file name comes from a tag. The switch and its tag browser a few lines
        ' down follow the same either-or pattern as the database settings.
        AddStr("CSVFileName", "File Name", "The base name of the CSV files to create and log to.", "Visible,LogToCSV.IsChecked  & !UseTagValueToChangeCSVFileName.IsChecked").
            Detail("The base name of the CSV files to create and log to. You can also specify to append Date, Hour, and Minute to this base file name. If the file already exists data will be appended. If the file does not exist it will be created.")
        If OneClickDataLogging = True Then
            ' One-click mode only, placed between the file name and its tag switch.
            AddStr("CSVFileNameLabel", "", "", "_0001 to _9999 will be added to each file name when multiple logging groups are created.", ClassProperty.ePropInputType.DisplayOnly, "Visible,LogToCSV.IsChecked")
        End If
        AddBool("UseTagValueToChangeCSVFileName", "Set File Name with Tag -->", "When enabled the base file name of the CSV file can be dynamically set with a Tag Parameter value. If the file already exists data will be appended. If the file does not exist it will be created.", False, ClassProperty.ePropInputType.Standard, "Visible,LogToCSV.IsChecked")
        AddStr("TagForCSVFileName", "", "", ClassProperty.ePropInputType.BrowseTags, "Visible,UseTagValueToChangeCSVFileName.IsChecked & LogToCSV.IsChecked")
        ' The defaults are ".csv" for the extension, "yyyy-MM-dd" for the date and "HH:mm:ss.fff"
        ' for the time. These are .NET custom format patterns, where fff is milliseconds, so the
        ' default time carries three decimal places.
        AddStr("CSVFileNameExtension", "File Extension", "The extension to append to the end of the file name. Csv is the common extension name that Excel recognizes, but any extension can be used.", ".csv", "Visible,LogToCSV.IsChecked")
        AddStr("Date_Format", "Date Format", "The format of the date for CSV logging.", "yyyy-MM-dd", "Visible,LogToCSV.IsChecked")
        AddStr("Time_Format", "Time Format", "The format of the time for CSV logging." & vbNewLine _
                & "Examples:" & vbNewLine _
                & "HH:mm:ss" & vbNewLine _
                & "HH:mm:ss.fff:" & vbNewLine _
                & "HH:mm:ss.fffffff:", "HH:mm:ss.fff", "Visible,LogToCSV.IsChecked")
        ' Defaults to False. The time column name, defaulting to "Time", needs both this box and
        ' CSV logging checked.
        AddBool("IncludeTimeField", "Include Time Field -->", "When enabled an additional column will be added for just the time portion of the date and time.  When disabled the time will be included in the Date column.", False, ClassProperty.ePropInputType.Standard, "Visible,LogToCSV.IsChecked")
        AddStr("TimeFieldName", "", "The name of the additional Time column when included.", "Time", "Visible,IncludeTimeField.IsChecked & LogToCSV.IsChecked")
        ' Of the six append options, only Append Date defaults to True. With the base name left as
        ' is, new files therefore get the date added in the form YYYYMMDD, and the others add
        ' nothing until enabled.
        AddBool("AppendYearToCSVFileName", "Append Year to File Name", "Append the year to the base file name in the form of YYYY to the end of the file name. If the file already exists data will be appended. If the file does not exist it will be created.", False, ClassProperty.ePropInputType.Standard, "Visible,LogToCSV.IsChecked")
        AddBool("AppendMonthToCSVFileName", "Append Month to File Name", "Append the month to the base file name in the form of MM to the end of the file name. If the file already exists data will be appended. If the file does not exist it will be created.", False, ClassProperty.ePropInputType.Standard, "Visible,LogToCSV.IsChecked")
        AddBool("AppendDayToCSVFileName", "Append Day to File Name", "Append the day to the base file name in the form of DD to the end of the file name. If the file already exists data will be appended. If the file does not exist it will be created.", False, ClassProperty.ePropInputType.Standard, "Visible,LogToCSV.IsChecked")
        AddBool("AppendDateToCSVFileName", "Append Date to File Name", "Append the date to the base file name in the form of YYYYMMDD to the end of the file name. If the file already exists data will be appended. If the file does not exist it will be created.", True, ClassProperty.ePropInputType.Standard, "Visible,LogToCSV.IsChecked")
        AddBool("AppendHourToCSVFileName", "Append Hour to File Name", "Append the year to the base file name in the form of HH to the end of the file name. If the file already exists data will be appended. If the file does not exist it will be created.", False, ClassProperty.ePropInputType.Standard, "Visible,LogToCSV.IsChecked")
        AddBool("AppendMinuteToCSVFileName", "Append Minute to File Name", "Append the year to the base file name in the form of mm to the end of the file name. If the file already exists data will be appended. If the file does not exist it will be created.", False, ClassProperty.ePropInputType.Standard, "Visible,LogToCSV.IsChecked")
        ' Defaults to ",". It is a free string rather than an enum, so any separator can be
        ' entered.
        AddStr("CSVSeparatorCharacter", "Separator Character", "The separator character to use. Most commonly it is a comma that is used for Comma Separated Variable files.", ",", "Visible,LogToCSV.IsChecked")
        ' Defaults to True. The warning on the next line has no LogToCSV term in its rule, so it
        ' shows whenever the header box is cleared, even with CSV logging off.
        AddBool("IncludeCSVHeader", "Include Header", "Include header row anytime a new file is created.  A header is required for trend history to work.", True, ClassProperty.ePropInputType.Standard, "Visible,LogToCSV.IsChecked")
        AddStr("IncludeCSVHeaderWarning", "A Header is required for trend history to work.", "Warning displayed when Include Header is disabled; a header row must be written to the CSV file for trend history to work.", "Visible,!IncludeCSVHeader.IsChecked")
        ' Defaults to False, so existing files are appended to unless this is set.
        AddBool("CSVOverwriteFile", "Overwrite File", "Replace entire file with new data.  When set to True only the last values to be logged will appear in the file.  When set to False records are appended if the file already exists.", False, ClassProperty.ePropInputType.Standard, "Visible,LogToCSV.IsChecked")
        ' Defaults to False. Its help explains that deletion matches files by name prefix and
        ' extension, so groups whose names share a prefix can remove each other's files.
        AddBool("RemoveOldCSVFiles", "Delete Old CSV Files -->", "Enable to automatically delete old csv files from directory.  When enabled specify the amount of days to keep." & vbNewLine _
                & "Note: This feature will delete all files that begin with the File Name specified and end with the File Extension that are older than the number of days from the direcotry of the File Path." & vbNewLine _
                & "An example: myFile20200101.csv and myFileFromAnotherGroup20200101.csv would both be deleted if older than the number of days and the File Name specified is myFile.", False, ClassProperty.ePropInputType.Standard, "Visible,LogToCSV.IsChecked")
        ' Defaults to 90 days and appears only once deletion is enabled. The unit text "Days" and
        ' an Example are attached, and the Example repeats the prefix-matching case from the
        ' switch above.
        AddInt("RemoveOldCSVFilesDays", "", "The number of days to keep CSV files when the property to Delete Old CSV Files is enabled." & vbNewLine _
               & "Note: This feature will delete all files that begin with the File Name specified and end with the File Extension that are older than the number of days from the direcotry of the File Path.", 90, ClassProperty.ePropInputType.Standard, "Visible,LogToCSV.IsChecked & RemoveOldCSVFiles.IsChecked", "Days").
                Example("myFile20200101.csv and myFileFromAnotherGroup20200101.csv would both be deleted if older than the number of days and the File Name specified is myFile.")
        EndTab("CSV Logging")

        ' Hands back the shared m_TagProps field itself, not a copy made here, with all the tabs
        ' and properties that the calls above registered.
        Return m_TagProps
    End Function

End Class
