' Supplies the default settings of an alarm notification group as a list of property descriptors,
' filled by one long run of Add calls into the class's m_TagProps list. BeginTab and EndTab
' bracket each run, so the calls between them land on that tab. Four channel tabs (E-Mail, SMS,
' Voice and Teams / Slack) share a shape: an enable checkbox whose key appears in the Visible
' condition of every other property on the tab, then destinations, optional tag overrides, resend
' options and message content switches. The Common, Filters and Nodes tabs decide whether the
' group runs and which alarms it sees, and the Tags tab sends alarm states and counts to tags.
Imports BrateRa

Partial Public Class ClassOASProperties

    ''' <summary>
    ''' Builds the default property list for one alarm notification group, in screen order: a
    ''' Name outside any tab, then the Common, Filters, Nodes, E-Mail, SMS, Voice, Teams / Slack
    ''' and Tags tabs. The Visible conditions below match other properties by their key strings,
    ''' and the compiler does not check those. Renaming a key means updating every condition
    ''' that mentions it.
    ''' </summary>
    Public Function GetDefaultAlarmNotificationConfig() As List(Of ClassProperty)

        ' Added before the first BeginTab, so Name sits outside every tab. Its default is
        ' empty, so a new group has no name until one is entered.
        AddStr("Name", "Notification Group Name", "The name used to identify the alarm notification group." & vbCrLf & "The name will bue used for reference for .NET and REST API programmatic methods and will appear in System Errors if an error occurs.", "")

        ' Each BeginTab is closed by an EndTab whose argument is the tab's display name
        ' ("Common"), not its key ("TabCommon"). Keep the two in step when a tab is renamed.
        BeginTab("TabCommon", "Common", "appbar.Common.png", "")
        ' The condition is negated, so this checkbox is hidden once activation by tag is
        ' checked. Only one of the two ways of activating the group is shown at a time.
        AddBool("NotificationActive", "Nofication Active", "Must be enabled for the notification group to be active." & vbCrLf & "The notification group's active state can also be controled dynamically with a Boolean Tag with the Activate Notification with Tag property", True, ClassProperty.ePropInputType.NotInUse, "Visible,!UseTagValueToActivateNotification.IsChecked")
        ' Has an empty condition, so it always shows. It defaults to False, so a new group is
        ' governed by NotificationActive, which defaults to True. A newly created group is
        ' therefore active at once.
        AddBool("UseTagValueToActivateNotification", "Activate Notification with Tag -->", "Enable and disable the notification group with a Boolean Tag.", False, "")
        ' The empty label leaves the wording to the checkbox above, whose label ends in "-->"
        ' to point here. The same pattern is used for every tag picker below.
        AddStr("TagForActivateNotification", "", "Tag that will enable and disable the notification group when the Activate Notification with Tag is enabled.", ClassProperty.ePropInputType.TagName, "Visible,UseTagValueToActivateNotification.IsChecked")
        EndTab("Common")

        ' Every property on this tab has an empty condition, so each filter always shows, whatever
        ' the channel tabs hold.
        BeginTab("TabFilters", "Filters", "appbar.Filters.png", "")
        ' Of the four acknowledge and active state filters, only active and not acknowledged
        ' is on by default. A new group therefore reports fresh alarms but not their later
        ' state changes.
        AddBool("IncludeActiveAlarm", "Include Active Alarms", "Include alarms that are active and not acknowledged.", True, "")
        ' The four state boxes together cover each combination of active and acknowledged once.
        ' Checking all four passes alarms in every state, and clearing all four passes none of
        ' them by state.
        AddBool("IncludeActiveAckedAlarm", "Include Active Alarms Acked", "Include alarms that are active and acknowledged.", False, "")
        ' With this box checked as well, the group also reports alarms that have cleared but were
        ' never acknowledged.
        AddBool("IncludeNotActiveAlarm", "Include Inactive Alarms", "Include alarms that are not active and not acknowledged.", False, "")
        AddBool("IncludeNotActiveAckedAlarm", "Include Inactive Alarms Acked", "Include alarms that are not active and acknowledged.", False, "")
        ' Together with MaxPriority this forms an inclusive range. With the defaults of 0 and
        ' 1000000, every priority from 0 to 1000000 passes. Raising this to 500 would drop an
        ' alarm of priority 499 and keep one of 500.
        AddInt("MinPriority", "Minimum Priority", "Include alarms that have a priority equal to or greater than this minimum priority.", 0, "", "")
        ' The default of 1000000 is the top of the range that MinPriority opens. The two AddInt
        ' calls in this pair pass empty strings for condition and unit, where the channel tabs
        ' pass a condition and Minutes.
        AddInt("MaxPriority", "Maximum Priority", "Include alarms that have a priority equal to or less than this maximum priority.", 1000000, "", "")
        ' Defaults to on, like operator events and system alarms. Per the help text, a limit set
        ' to Log As Event arrives as a tag event rather than an alarm.
        AddBool("IncludeTagEvents", "Include Tag Events", "Include tag events.  Any Alarm Limit can be changed to post as an event instead of an alarm in the property Log As Event in the Tag Alarm Limit.", True, "")
        ' The Detail text is chained onto the property that AddBool returns, as with the other
        ' Detail and Example calls in this method.
        AddBool("IncludeOperatorEvents", "Include Operator Events", "Notify on value changes made by users and client applications (operator writes).", True, "").Detail("Records each write - the value written and, if the client is logged in with a security user, who performed it.")
        AddBool("IncludeSystemAlarm", "Include System Alarms", "Include system error alarms.", True, "")
        ' This box and the next are the only source filters that default to off. A new group
        ' therefore reports tag events, operator events and system alarms, but not driver or
        ' tag-client communication failures.
        AddBool("IncludeOPCAlarm", "Include Communication Alarms", "Include communication alarms from Driver Interfaces and OPC Servers.", False, "")
        AddBool("IncludeTagClientAlarm", "Include Tag Client Failures", "Include communication alarms from Tags with data source of Calculation or Tag when the source Tag cannot be reached due to netwrok error invalid configuration.", False, "")
        ' The six limit-type boxes, from High High through ROC, all default to on. A new group is
        ' therefore narrowed only by the state and priority filters.
        AddBool("IncludeHighHighAlarm", "Include High High Alarms", "Notify on the tag's High High alarm state (the most severe high limit).", True, "")
        AddBool("IncludeHighAlarm", "Include High Alarms", "Notify on the tag's High alarm state (value above the high limit).", True, "")
        AddBool("IncludeLowAlarm", "Include Low Alarms", "Notify on the tag's Low alarm state (value below the low limit).", True, "")
        AddBool("IncludeLowLowAlarm", "Include Low Low Alarms", "Notify on the tag's Low Low alarm state (the most severe low limit).", True, "")
        AddBool("IncludeDigitalAlarm", "Include Digital Alarms", "Notify on the tag's Digital alarm state (a Boolean or discrete condition).", True, "")
        AddBool("IncludeROCAlarm", "Include ROC Alarms", "Include Rate of Change Alarms.", True, "")
        ' Per the help text, an empty list means all alarm groups are included, so an empty
        ' default filters nothing out.
        AddStrArr("AlarmGroups", "Alarm Groups", "The Alarm Groups to include.  If no Alarm Groups are specified all are included.  Alarm Groups are specified in the Tag Alarm Limit and there are some defaults like System.", ClassProperty.ePropInputType.Comments, "")
        EndTab("Filters")

        BeginTab("TabNodes", "Nodes", "appbar.Network.png", "")
        ' Per the help text, an empty list here means localhost only, so the default listens
        ' to the local service alone.
        AddStrArr("NetworkNodes", "Network Nodes", "The list of services to receive alarms and events from.  The default is just localhost for the local service only.  Any licensed service with Web Alarm or .NET Alarm enabled can be included.", ClassProperty.ePropInputType.NetworkNodes, "")
        EndTab("Nodes")

        BeginTab("TabEMail", "E-Mail", "appbar.Email.png", "")
        ' Every property on this tab is hidden until this box is checked. The group-wide
        ' NotificationActive flag must also be on, so this switch alone does not send
        ' anything.
        AddBool("EMailAlarms", "Enable E-Mail -->", "Enable sending emails. Notification Active must also be set to True under the Common tab.", False, "")
        ' Per its description, the test sends to the To Address through the Outgoing Mail Server,
        ' so those fields, and credentials and security boxes where the server needs them, have to
        ' be filled in before a test shows anything useful.
        AddObject("TestEmail", "Test Email", "Test sending an email to the To Address with the Outgoing Mail Server.", ClassProperty.ePropInputType.TestEMail, "Visible,EMailAlarms.IsChecked")
        ' Has no default sender, so a new group has to be given one before email can go out.
        AddStr("EMailFromAddress", "From Address", "The sending email address to use.", "Visible,EMailAlarms.IsChecked")
        ' Several recipients are separated by semicolons or commas, for example two addresses
        ' joined by a semicolon. The negated term hides this field once the tag option is checked,
        ' so only one source of To addresses is editable.
        AddStr("EMailToAddress", "To Addresses", "The email addresses to send to.  When sending to multiple addresses separate  each one with a semicolon or a comma.  When Set To Address with Tag is used this property is not applicable.", "Visible,EMailAlarms.IsChecked & !UseTagValueForEMailToAddress.IsChecked")
        ' Defaults to False. When checked, the tag picker below replaces the To Addresses field.
        AddBool("UseTagValueForEMailToAddress", "Set To Address with Tag -->", "When enabled the To Address is set by a Tag Value.  The Tag should be a string and the value should be one or more valid email addresses.  When sending to multiple addresses separate  each one with a semicolon or a comma.", False, "Visible,EMailAlarms.IsChecked")
        ' Repeats EMailAlarms.IsChecked even though its own checkbox already depends on it.
        ' Without that term, the picker would stay visible after email is disabled if the tag
        ' box was left checked. Nested conditions throughout repeat every ancestor for the
        ' same reason.
        AddStr("TagForEMailToAddress", "", "Tag that dynamically sets the To Addresses when Set To Address with Tag is enabled.", ClassProperty.ePropInputType.TagName, "Visible,UseTagValueForEMailToAddress.IsChecked & EMailAlarms.IsChecked").Detail("The Tag should be a string holding one or more email addresses; separate multiple addresses with a semicolon or comma.")
        ' Defaults to False. Every resend property from here through the resend tag picker
        ' includes EMailResend.IsChecked in its condition, so unchecking this hides the whole
        ' block.
        AddBool("EMailResend", "Resend EMail After Time Delay -->", "When enabled and the alarm is still active it will send the message again to a different email address specified in the Resend To Addresses field.", False, "Visible,EMailAlarms.IsChecked")
        ' This key and the four ResendInclude keys below have no EMail prefix, yet they belong
        ' to the email resend. Their conditions show that, and the SMS and Voice tabs use
        ' their own prefixed keys. The delay is a Double in minutes, so 0.5 means a 30 second
        ' wait. The default is 5.
        AddDouble("ResendTimeDelay", "", "The time delay to wait before resending the alarm.  The value is in minutes.", 5, "Visible,EMailResend.IsChecked & EMailAlarms.IsChecked", "Minutes")
        ' Per the help text, checking this repeats the send at each delay until the alarm clears.
        ' With a delay of 5, resends go out 5, 10 and 15 minutes after the alarm, and so on, for
        ' as long as it stays active.
        AddBool("EMailResendContinuously", "Resend Continuously", "Send alarm continuously at the resend time delay frequency until the alarm clears.", False, "Visible,EMailResend.IsChecked & EMailAlarms.IsChecked")
        ' Mirrors the four Include filters on the Filters tab, but only governs resends. By
        ' default only alarms that are active and not acknowledged are resent.
        AddBool("ResendIncludeActiveAlarm", "Resend Active Alarm -->", "When Resend Alarm After Time Delay is enabled resend alarms at the frequency specified if the alarm is active and not acknowledged.", True, "Visible,EMailResend.IsChecked & EMailAlarms.IsChecked")
        AddBool("ResendIncludeActiveAckedAlarm", "Resend Active and Acked Alarm", "When Resend Alarm After Time Delay is enabled resend alarms at the frequency specified if the alarm is active and acknowledged.", False, "Visible,EMailResend.IsChecked & EMailAlarms.IsChecked")
        AddBool("ResendIncludeNotActiveAlarm", "Resend Not Active Alarm -->", "When Resend Alarm After Time Delay is enabled resend alarms at the frequency specified if the alarm is not active and not acknowledged.", False, "Visible,EMailResend.IsChecked & EMailAlarms.IsChecked")
        AddBool("ResendIncludeNotActiveAckedAlarm", "Resend Not Active and Acked Alarm", "When Resend Alarm After Time Delay is enabled resend alarms at the frequency specified if the alarm is not active and acknowledged.", False, "Visible,EMailResend.IsChecked & EMailAlarms.IsChecked")
        ' Worked example from the Example value: three groups separated by "::". The first
        ' resend goes to the first group, the next to the second, then the third. With Resend
        ' Continuously the fourth goes back to the first. Within one group, addresses are
        ' separated by commas.
        AddStr("EMailResendToAddress", "Resend To Addresses", "The email addresses for resend messages; separate multiple with a semicolon or comma.", "Visible,EMailResend.IsChecked & EMailAlarms.IsChecked & !UseTagValueForEMailResendToAddress.IsChecked").Detail("Not applicable when Set Resend To Address with Tag is used. Separate escalation groups with :: - each group is notified in turn, and within a group separate addresses with a comma. With Resend Continuously the cycle restarts after the last group.").Example("first@email.com::second@email.com::third@email.com")
        ' Same pattern as the To Address tag option: checking this hides Resend To Addresses and
        ' shows the picker below.
        AddBool("UseTagValueForEMailResendToAddress", "Set Resend To Address with Tag -->", "When enabled the Resend To Address is set by a Tag Value.  The Tag should be a string and the value should be one or more valid email addresses.  When sending to multiple addresses separate  each one with a semicolon or a comma.", False, "Visible,EMailResend.IsChecked & EMailAlarms.IsChecked")
        ' Its condition has three terms, email enabled, resend enabled and the tag option.
        ' Clearing any one hides the picker.
        AddStr("TagForEMailResendToAddress", "", "Tag that dynamically sets the Resend To Addresses when Set Resend To Address with Tag is enabled.", ClassProperty.ePropInputType.TagName, "Visible,EMailResend.IsChecked & UseTagValueForEMailResendToAddress.IsChecked & EMailAlarms.IsChecked").Detail("The Tag should be a string holding one or more email addresses; separate multiple addresses with a semicolon or comma.")
        ' Has no tag alternative, unlike To and Resend To. It shows whenever email is enabled.
        AddStr("EMailCCAddress", "CC Addresses", "The email addresses to carbon copy.  When sending to multiple addresses separate  each one with a semicolon or a comma.", "Visible,EMailAlarms.IsChecked")
        ' The same server guidance block is repeated in the port and SSL help texts below.
        ' Changing the guidance means editing all three strings.
        AddStr("EMailOutgoingMailServer", "Outgoing Mail Server", "The outgoing mail server to use." & vbCrLf & "When using a gmail account to send emails an app password should be used." & vbCrLf & "See https://support.google.com/mail/answer/185833?hl=en" & vbCrLf & "Port 587" & vbCrLf & "Enable TLS12" & vbCrLf & "User Name will be your gmail email address including @gmail.com." & vbCrLf & "Password will be the app password you create.", "Visible,EMailAlarms.IsChecked")
        ' The default of 25 is the standard SMTP port. The guidance text itself names 587 for
        ' the account type it describes.
        AddInt("EMailOutgoingPortNumber", "Outgoing Port Number", "The port number to use for sending the emails." & vbCrLf & "When using a gmail account to send emails an app password should be used." & vbCrLf & "See https://support.google.com/mail/answer/185833?hl=en" & vbCrLf & "Port 587" & vbCrLf & "Enable TLS12" & vbCrLf & "User Name will be your gmail email address including @gmail.com." & vbCrLf & "Password will be the app password you create.", 25, "Visible,EMailAlarms.IsChecked", "")
        ' Per the help text this chooses between two mail clients. The default, False, uses the
        ' standard framework SMTP client.
        AddBool("AlternateMailConnection", "Use Alternate Connection", "Enable to use LimiLabs email client.  When disabled uses standard mail SMTPClient.", False, "Visible,EMailAlarms.IsChecked")
        ' This box and the four protocol boxes after it are independent checkboxes. Each defaults
        ' to off and none of them hides another, so any combination can be saved.
        AddBool("EMailSSL", "Enable SSL", "Enable or disable SSL for sending the emails." & vbCrLf & "When using a gmail account to send emails an app password should be used." & vbCrLf & "See https://support.google.com/mail/answer/185833?hl=en" & vbCrLf & "Port 587" & vbCrLf & "Enable TLS12" & vbCrLf & "User Name will be your gmail email address including @gmail.com." & vbCrLf & "Password will be the app password you create.", False, "Visible,EMailAlarms.IsChecked")
        AddBool("EmailSSL3", "Enable SSL3", "Enable or disable Security Protocol SSL3 for sending the emails.", False, "Visible,EMailAlarms.IsChecked")
        AddBool("EmailTLS", "Enable TLS", "Enable or disable Security Protocol TLS for sending the emails.", False, "Visible,EMailAlarms.IsChecked")
        AddBool("EmailTLS11", "Enable TLS11", "Enable or disable Security Protocol TLS11 for sending the emails.", False, "Visible,EMailAlarms.IsChecked")
        AddBool("EmailTLS12", "Enable TLS12", "Enable or disable Security Protocol TLS12 for sending the emails.", False, "Visible,EMailAlarms.IsChecked")
        ' Defaults to False. The user name and password below show only while this is checked, and
        ' each also repeats EMailAlarms.IsChecked.
        AddBool("EMailUseCredentials", "Enable User Credentials", "Enable to specify the sending account user name and password.", False, "Visible,EMailAlarms.IsChecked")
        AddStr("EMailUsername", "User Name", "The user name for the sending account.", "Visible,EMailUseCredentials.IsChecked & EMailAlarms.IsChecked")
        AddStr("EMailPassword", "Password", "The password for the sending account.", ClassProperty.ePropInputType.Password, "Visible,EMailUseCredentials.IsChecked & EMailAlarms.IsChecked")
        ' The default is built from OEMSettings.OEM_Short_Product_Name followed by " Alarm". Per
        ' the help text it is ignored when Set Subject to Alarm Text is checked, yet no condition
        ' hides it in that case.
        AddStr("EmailSubject", "Subject", "The subject to use when sending an email.  This is not applicable if Set Subject to Alarm Text is enabled.", OEMSettings.OEM_Short_Product_Name & " Alarm", "Visible,EMailAlarms.IsChecked")
        AddBool("EMailSubjectFromAlarmMessage", "Set Subject to Alarm Text", "The subject is set to the Alarm Text when sending an email.", False, "Visible,EMailAlarms.IsChecked")
        ' Defaults to on, so each value in the body is preceded by its identifier.
        AddBool("EMailIncludeItemNames", "Include Item Names in Body", "When enabled each item identifier is included before each item value.", True, "Visible,EMailAlarms.IsChecked")
        ' Sixteen content switches follow, and all default to on except Alarm ID, Time Delay,
        ' Cleared Value and Cleared Time. The SMS and Voice tabs repeat the same sixteen with the
        ' same defaults under their own prefixes.
        AddBool("EMailIncludeAlarmID", "Include Alarm ID -->", "Include the Alarm ID in the message.", False, "Visible,EMailAlarms.IsChecked")
        AddBool("EMailIncludeAlarmType", "Include Alarm Type", "Include the Alarm Type in the message.", True, "Visible,EMailAlarms.IsChecked")
        AddBool("EMailIncludeAlarmGroup", "Include Alarm Group -->", "Include the Alarm Group in the message.", True, "Visible,EMailAlarms.IsChecked")
        AddBool("EMailIncludeAlarmPriority", "Include Alarm Priority", "Include the Alarm Priority in the message.", True, "Visible,EMailAlarms.IsChecked")
        AddBool("EMailIncludeAlarmText", "Include Alarm Text -->", "Include the Alarm Text in the message.", True, "Visible,EMailAlarms.IsChecked")
        AddBool("EMailIncludeAlarmActiveStatus", "Include Alarm Active Status", "Include the Alarm Active Status in the message.", True, "Visible,EMailAlarms.IsChecked")
        AddBool("EMailIncludeAlarmAcknowledgedStatus", "Include Alarm Acknowledged -->", "Include the Alarm Acknowledge state in the message.", True, "Visible,EMailAlarms.IsChecked")
        AddBool("EMailIncludeTimeDelay", "Include Time Delay", "Include the Alarm Time Delay in the message.", False, "Visible,EMailAlarms.IsChecked")
        AddBool("EMailIncludeAlarmValue", "Include Alarm Value -->", "Include the Alarm Value in the message.", True, "Visible,EMailAlarms.IsChecked")
        ' Defaults to off, although its format field, EMailClearedValueFormat, is always shown
        ' with a default of "0.00".
        AddBool("EMailIncludeClearedValue", "Include Cleared Value", "Include the Alarm Cleared Value in the message.", False, "Visible,EMailAlarms.IsChecked")
        AddBool("EMailIncludeAlarmTime", "Include Alarm Time -->", "Include the time the Alarm became active in the message.", True, "Visible,EMailAlarms.IsChecked")
        ' Defaults to off, like the Cleared Value switch. A new group's emails therefore show when
        ' an alarm started but not when it cleared.
        AddBool("EMailIncludeClearedTime", "Include Cleared Time", "Include the time the Alarm cleared in the message.", False, "Visible,EMailAlarms.IsChecked")
        AddBool("EMailIncludeAcknowledgedTime", "Include Acknowledged Time -->", "Include the time the Alarm was acknowledged in the message.", True, "Visible,EMailAlarms.IsChecked")
        AddBool("EMailIncludeAlarmLimit", "Include Alarm Limit", "Include the Alarm Limit in the message.", True, "Visible,EMailAlarms.IsChecked")
        ' Includes the Document path set on the Alarm Limit, not a file attachment, per the help
        ' text.
        AddBool("EMailIncludeDocument", "Include Document -->", "Include the Document path set for the Alarm Limit in the message.", True, "Visible,EMailAlarms.IsChecked")
        AddBool("EMailIncludeComment", "Include Comment", "Include the Comment for the Alarm in the message.", True, "Visible,EMailAlarms.IsChecked")
        ' A .NET custom date and time format: month-day-year with a 24-hour clock, since HH
        ' runs 00 to 23. It applies to the alarm, cleared and acknowledged times alike.
        AddStr("EMailDateAndTimeFormat", "Date / Time Format", "The format for the alarm time, cleared time, and acknowledged time.", "MM-dd-yyyy HH:mm:ss", "Visible,EMailAlarms.IsChecked")
        ' A whole number of hours, so half-hour offsets cannot be entered. With an offset of
        ' -5, a time of 14:00 would be shown as 09:00.
        AddInt("EMailDateOffset", "Date / Time Offset", "The time in hours to offset the alarm time, cleared time, and acknowledged time.", 0, "Visible,EMailAlarms.IsChecked", "")
        ' A .NET custom numeric format. With "0.00", a value of 7 is shown as 7.00 and 3.14159 as
        ' 3.14. The cleared-value and limit formats below share this default.
        AddStr("EMailAlarmValueFormat", "Alarm Value Format", "The format for the Alarm Value.", "0.00", "Visible,EMailAlarms.IsChecked")
        AddStr("EMailClearedValueFormat", "Alarm Cleared Format", "The format for the Alarm Cleared Value.", "0.00", "Visible,EMailAlarms.IsChecked")
        AddStr("EMailAlarmLimitFormat", "Alarm Limit Format", "The format for the Alarm Limit Value.", "0.00", "Visible,EMailAlarms.IsChecked")
        ' Per the help text, once the first message goes out, later ones are held until the period
        ' elapses. With the default of 10, an email at 08:00 blocks further emails from this group
        ' until 08:10. The period is an Int, so only whole minutes can be set, whereas the resend
        ' delay is a Double.
        AddBool("EMailDisableSendingMultipleEMails", "Disable Sending Multiple Emails -->", "When enabled it only sends the first alarm message and does not send any other messages until the Time Period specified in minutes elapses.", False, "Visible,EMailAlarms.IsChecked")
        AddInt("EMailDisableSendingTimePeriodMinutes", "Time Period", "Time to wait before sending another email if Disable Sending Multiple Emails is enabled.", 10, "Visible,EMailDisableSendingMultipleEMails.IsChecked & EMailAlarms.IsChecked", "Minutes")
        ' Defaults to off. Per the help text, received emails are deleted once read, so the
        ' incoming account has to be one that is used for nothing else.
        AddBool("EMailEnableAcknowledge", "Enable Acknowledge from E-Mail", "The alarms will be acknowledged when an email is received." & vbCrLf & "Note: Only use an email account dedicated for this service" & vbCrLf & "Emails will be deleted after being received.", False, "Visible,EMailAlarms.IsChecked")
        ' Has no default. This field and the incoming port, user name, password, required response
        ' and security user all show only while acknowledgement by email is checked.
        AddStr("EMailIncomingMailServer", "Incoming Mail Server", "Incoming mail server to use when Enable Acknowledge from E-Mail is enabled.", "Visible,EMailEnableAcknowledge.IsChecked & EMailAlarms.IsChecked")
        ' The default of 110 is the standard POP3 port.
        AddInt("EMailIncomingPortNumber", "Incoming Port Number", "Incoming port number to use when Enable Acknowledge from E-Mail is enabled.", 110, "Visible,EMailEnableAcknowledge.IsChecked & EMailAlarms.IsChecked", "")
        ' These incoming credentials are separate keys from EMailUsername and EMailPassword for
        ' sending, so the sending and receiving accounts can differ.
        AddStr("EMailIncomingUsername", "Incoming User Name", "Incoming User Name to use when Enable Acknowledge from E-Mail is enabled.", "Visible,EMailEnableAcknowledge.IsChecked & EMailAlarms.IsChecked")
        AddStr("EMailIncomingPassword", "Incoming Password", "Incoming Password to use when Enable Acknowledge from E-Mail is enabled.", ClassProperty.ePropInputType.Password, "Visible,EMailEnableAcknowledge.IsChecked & EMailAlarms.IsChecked")
        ' Per the help text, the default text "ACK FROM USER" must appear in a reply for it to
        ' acknowledge the alarm. A blank value lets any received email acknowledge.
        AddStr("EMailRequiredResponseToAcknowledge", "Required Response", "This is a string that the user must include in the email response in order to acknowledge the alarm.  If left blank any email received will acknowledge the alarm.", "ACK FROM USER", "Visible,EMailEnableAcknowledge.IsChecked & EMailAlarms.IsChecked")
        ' Names a security user of this product rather than a mail account. The Detail text is
        ' chained onto the returned property.
        AddStr("EMailAcknowledgeSecurityUserName", "Security User Name", "The " & OEMSettings.OEM_Short_Product_Name & " security user name used to acknowledge alarms received by email.", "Visible,EMailEnableAcknowledge.IsChecked & EMailAlarms.IsChecked").Detail("This user name is recorded on the alarm as the one that acknowledged it.")
        AddStr("EMailAcknowledgeSecurityPassword", "Security Password", "The password for the " & OEMSettings.OEM_Short_Product_Name & " security user used to acknowledge alarms received by email.", ClassProperty.ePropInputType.Password, "Visible,EMailEnableAcknowledge.IsChecked & EMailAlarms.IsChecked").Detail("Used together with the Security User Name to authenticate the email acknowledgement.")
        EndTab("E-Mail")

        BeginTab("TabSMS", "SMS", "appbar.SMS.png", "")
        ' Same gating as email: nothing on this tab shows until this is checked, and
        ' NotificationActive must also be on.
        AddBool("SMSAlarms", "Enable SMS", "Enable sending SMS Text messages. Notification Active must also be set to True under the Common tab.", False, "")
        ' Defaults to Twilio. The credential fields below are split by provider: ClickSend shows a
        ' username and an API key, and Twilio shows an account SID and a token. The two pairs
        ' never show together.
        AddEnum(Of NotificationProviderTypes)("SMSProvider", "Provider", "The service provider for SMS text messages.", NotificationProviderTypes.Twilio, "Visible,SMSAlarms.IsChecked")
        ' Per its description, the test sends to the To Number, so the number and the provider's
        ' credentials have to be set first.
        AddObject("TestSMS", "Test SMS", "Test sending a SMS Text message to the To Number.", ClassProperty.ePropInputType.TestSMS, "Visible,SMSAlarms.IsChecked")
        AddStr("SMSFromNumber", "From Number", "The number to use to send the text message.", "Visible,SMSAlarms.IsChecked")
        ' The negated term hides this field once Set To Number with Tag is checked, as on the
        ' E-Mail tab.
        AddStr("SMSToNumber", "To Number", "The number to send the text messages to.  When Set To Number with Tag is used this property is not applicable.", "Visible,SMSAlarms.IsChecked & !UseTagValueForSMSToNumber.IsChecked")
        AddBool("UseTagValueForSMSToNumber", "Set To Number with Tag -->", "When enabled the To Number is set by a Tag Value.  The Tag should be a string.", False, "Visible,SMSAlarms.IsChecked")
        AddStr("TagForSMSToNumber", "", "The Tag to use to dynamically set the To Number when Set To Number with Tag is enabled.  The Tag should be a string.", ClassProperty.ePropInputType.TagName, "Visible,UseTagValueForSMSToNumber.IsChecked & SMSAlarms.IsChecked")
        ' Both conditions in this pair test SMSProvider.ClickSend, so they show only for that
        ' provider.
        AddStr("SMSAccountUsername", "Account Username", "The ClickSend account username.", "Visible,SMSAlarms.IsChecked & SMSProvider.ClickSend")
        AddStr("SMSAccountAPIKey", "Account API Key", "The ClickSend account API key.", ClassProperty.ePropInputType.Password, "Visible,SMSAlarms.IsChecked & SMSProvider.ClickSend")
        ' Both Twilio fields use the Password input type, whereas the ClickSend username is plain
        ' text.
        AddStr("SMSAccountSID", "Account SID", "The Twillio account SID.", ClassProperty.ePropInputType.Password, "Visible,SMSAlarms.IsChecked & SMSProvider.Twilio")
        AddStr("SMSAuthenticationToken", "Authentication Token", "The Twillio athentication token.", ClassProperty.ePropInputType.Password, "Visible,SMSAlarms.IsChecked & SMSProvider.Twilio")
        ' Defaults to False. Every resend property that follows includes SMSResend.IsChecked, so
        ' unchecking it hides the block.
        AddBool("SMSResend", "Resend SMS After Time Delay -->", "When enabled and the alarm is still active it will send the message again to a different number specified in the Resend To Number field.", False, "Visible,SMSAlarms.IsChecked")
        ' Unlike the email delay, this key has the SMS prefix. It is a Double in minutes, so 1.5
        ' means 90 seconds. The default is 5.
        AddDouble("SMSResendTimeDelay", "", "The time delay to wait before resending the alarm.  The value is in minutes.", 5, "Visible,SMSResend.IsChecked & SMSAlarms.IsChecked", "Minutes")
        AddBool("SMSResendContinuously", "Resend Continuously", "Send alarm continuously at the resend time delay frequency until the alarm clears.", False, "Visible,SMSResend.IsChecked & SMSAlarms.IsChecked")
        ' These four keys mirror the email resend filters with the SMS prefix and the same
        ' defaults: only active, not-acknowledged alarms are resent.
        AddBool("SMSResendIncludeActiveAlarm", "Resend Active Alarm -->", "When Resend Alarm After Time Delay is enabled resend alarms at the frequency specified if the alarm is active and not acknowledged.", True, "Visible,SMSResend.IsChecked & SMSAlarms.IsChecked")
        AddBool("SMSResendIncludeActiveAckedAlarm", "Resend Active and Acked Alarm", "When Resend Alarm After Time Delay is enabled resend alarms at the frequency specified if the alarm is active and acknowledged.", False, "Visible,SMSResend.IsChecked & SMSAlarms.IsChecked")
        AddBool("SMSResendIncludeNotActiveAlarm", "Resend Inactive Alarm -->", "When Resend Alarm After Time Delay is enabled resend alarms at the frequency specified if the alarm is not active and not acknowledged.", False, "Visible,SMSResend.IsChecked & SMSAlarms.IsChecked")
        AddBool("SMSResendIncludeNotActiveAckedAlarm", "Resend Inactive and Acked Alarm", "When Resend Alarm After Time Delay is enabled resend alarms at the frequency specified if the alarm is not active and acknowledged.", False, "Visible,SMSResend.IsChecked & SMSAlarms.IsChecked")
        ' Worked example from the Example value: three numbers separated by "::" are messaged
        ' one per resend, in order. With Resend Continuously the fourth resend goes back to
        ' the first number.
        AddStr("SMSResendToNumber", "Resend To Number", "The number to send resend messages to.", "Visible,SMSResend.IsChecked & SMSAlarms.IsChecked & !UseTagValueForSMSResendToNumber.IsChecked").Detail("Not applicable when Set Resend To Number with Tag is used. Separate escalation numbers with :: - each is messaged in turn, and with Resend Continuously the cycle restarts after the last number.").Example("5555555551::5555555552::5555555553")
        ' Checking this hides Resend To Number and shows the tag picker below, whose condition has
        ' the same three terms as the email resend picker.
        AddBool("UseTagValueForSMSResendToNumber", "Set Resend To Number with Tag -->", "When enabled the Resend To Number is set by a Tag Value.  The Tag should be a string.", False, "Visible,SMSResend.IsChecked & SMSAlarms.IsChecked")
        AddStr("TagForSMSResendToNumber", "", "The Tag to use to dynamically set the Resend To Number when Set Resend To Number with Tag is enabled.  The Tag should be a string.", ClassProperty.ePropInputType.TagName, "Visible,SMSResend.IsChecked & UseTagValueForSMSResendToNumber.IsChecked & SMSAlarms.IsChecked")
        ' The label says Message, not Body, but the switch and the sixteen that follow behave as
        ' on the E-Mail tab.
        AddBool("SMSIncludeItemNames", "Include Item Names in Message", "When enabled each item identifier is included before each item value.", True, "Visible,SMSAlarms.IsChecked")
        AddBool("SMSIncludeAlarmID", "Include Alarm ID -->", "Include the Alarm ID in the message.", False, "Visible,SMSAlarms.IsChecked")
        AddBool("SMSIncludeAlarmType", "Include Alarm Type", "Include the Alarm Type in the message.", True, "Visible,SMSAlarms.IsChecked")
        AddBool("SMSIncludeAlarmGroup", "Include Alarm Group -->", "Include the Alarm Group in the message.", True, "Visible,SMSAlarms.IsChecked")
        AddBool("SMSIncludeAlarmPriority", "Include Alarm Priority", "Include the Alarm Priority in the message.", True, "Visible,SMSAlarms.IsChecked")
        AddBool("SMSIncludeAlarmText", "Include Alarm Text -->", "Include the Alarm Text in the message.", True, "Visible,SMSAlarms.IsChecked")
        AddBool("SMSIncludeAlarmActiveStatus", "Include Alarm Active Status", "Include the Alarm Active Status in the message.", True, "Visible,SMSAlarms.IsChecked")
        AddBool("SMSIncludeAlarmAcknowledgedStatus", "Include Alarm Acknowledged -->", "Include the Alarm Acknowledge state in the message.", True, "Visible,SMSAlarms.IsChecked")
        AddBool("SMSIncludeTimeDelay", "Include Time Delay", "Include the Alarm Time Delay in the message.", False, "Visible,SMSAlarms.IsChecked")
        AddBool("SMSIncludeAlarmValue", "Include Alarm Value -->", "Include the Alarm Value in the message.", True, "Visible,SMSAlarms.IsChecked")
        AddBool("SMSIncludeClearedValue", "Include Cleared Value", "Include the Alarm Cleared Value in the message.", False, "Visible,SMSAlarms.IsChecked")
        AddBool("SMSIncludeAlarmTime", "Include Alarm Time -->", "Include the time the Alarm became active in the message.", True, "Visible,SMSAlarms.IsChecked")
        AddBool("SMSIncludeClearedTime", "Include Cleared Time", "Include the time the Alarm cleared in the message.", False, "Visible,SMSAlarms.IsChecked")
        AddBool("SMSIncludeAcknowledgedTime", "Include Acknowledged Time -->", "Include the time the Alarm was acknowledged in the message.", True, "Visible,SMSAlarms.IsChecked")
        AddBool("SMSIncludeAlarmLimit", "Include Alarm Limit", "Include the Alarm Limit in the message.", True, "Visible,SMSAlarms.IsChecked")
        AddBool("SMSIncludeDocument", "Include Document -->", "Include the Document path set for the Alarm Limit in the message.", True, "Visible,SMSAlarms.IsChecked")
        AddBool("SMSIncludeComment", "Include Comment", "Include the Comment for the Alarm in the message.", True, "Visible,SMSAlarms.IsChecked")
        ' Same default as the email format, but a separate key, so changing one channel's format
        ' leaves the others unchanged.
        AddStr("SMSDateAndTimeFormat", "Date / Time Format", "The format for the alarm time, cleared time, and acknowledged time.", "MM-dd-yyyy HH:mm:ss", "Visible,SMSAlarms.IsChecked")
        ' Whole hours, as for email. The offset is set per channel, so SMS and email can show the
        ' same alarm at different times.
        AddInt("SMSDateOffset", "Date / Time Offset", "The time in hours to offset the alarm time, cleared time, and acknowledged time.", 0, "Visible,SMSAlarms.IsChecked", "")
        AddStr("SMSAlarmValueFormat", "Alarm Value Format", "The format for the Alarm Value.", "0.00", "Visible,SMSAlarms.IsChecked")
        AddStr("SMSClearedValueFormat", "Alarm Cleared Format", "The format for the Alarm Cleared Value.", "0.00", "Visible,SMSAlarms.IsChecked")
        AddStr("SMSAlarmLimitFormat", "Alarm Limit Format", "The format for the Alarm Limit Value.", "0.00", "Visible,SMSAlarms.IsChecked")
        ' The key ends in SMS, while the email key ends in EMails and the voice key in Voice. A
        ' search for one of them will not find the others.
        AddBool("SMSDisableSendingMultipleSMS", "Disable Multiple Messages -->", "When enabled it only sends the first alarm message and does not send any other messages until the Time Period specified in minutes elapses.", False, "Visible,SMSAlarms.IsChecked")
        ' Has an empty label and empty help text, and relies on the checkbox label above. Its
        ' value is in whole minutes, with a default of 10.
        AddInt("SMSDisableSendingTimePeriodMinutes", "", "", 10, "Visible,SMSDisableSendingMultipleSMS.IsChecked & SMSAlarms.IsChecked", "Minutes")
        EndTab("SMS")

        BeginTab("TabVoice", "Voice", "appbar.Phone.png", "")
        ' Defaults to False. Per the help text, the message is turned into speech and played after
        ' the number is dialled, so the content switches below decide what is spoken.
        AddBool("VoiceAlarms", "Enable Voice Call", "Enable converting message into voice recording to play after dialing a phone number. Notification Active must also be set to True under the Common tab.", False, "")
        ' The provider enum is the same one used for SMS, but this is a separate key. SMS and
        ' voice can use different providers.
        AddEnum(Of NotificationProviderTypes)("VoiceProvider", "Provider", "The service provider for voice messages.", NotificationProviderTypes.Twilio, "Visible,VoiceAlarms.IsChecked")
        ' Per its description, the test calls the To Number, so the number and the provider's
        ' credentials have to be set first.
        AddObject("TestVoice", "Test Voice", "Test sending a voice message to the To Number.", ClassProperty.ePropInputType.TestVoice, "Visible,VoiceAlarms.IsChecked")
        AddStr("VoiceFromNumber", "From Number", "The number to use to send the voice message.", "Visible,VoiceAlarms.IsChecked")
        ' The negated term hides this field once Set To Number with Tag is checked.
        AddStr("VoiceToNumber", "To Number", "The number to send the voice messages to.  When Set To Number with Tag is used this property is not applicable.", "Visible,VoiceAlarms.IsChecked & !UseTagValueForVoiceToNumber.IsChecked")
        AddBool("UseTagValueForVoiceToNumber", "Set To Number with Tag -->", "When enabled the To Number is set by a Tag Value.  The Tag should be a string.", False, "Visible,VoiceAlarms.IsChecked")
        AddStr("TagForVoiceToNumber", "", "The Tag to use to dynamically set the To Number when Set To Number with Tag is enabled.  The Tag should be a string.", ClassProperty.ePropInputType.TagName, "Visible,UseTagValueForVoiceToNumber.IsChecked & VoiceAlarms.IsChecked")
        ' Shown only for ClickSend, as on the SMS tab. The Twilio SID and token follow after
        ' VoiceLanguage.
        AddStr("VoiceAccountUsername", "Account Username", "The ClickSend account username.", "Visible,VoiceAlarms.IsChecked & VoiceProvider.ClickSend")
        AddStr("VoiceAccountAPIKey", "Account API Key", "The ClickSend account API key.", ClassProperty.ePropInputType.Password, "Visible,VoiceAlarms.IsChecked & VoiceProvider.ClickSend")
        ' Only shown when the provider is Twilio. The default is DefaultVoice.
        AddEnum(Of VoiceLanguages)("VoiceLanguage", "Voice Language", "The voice and language to use in translation of the alarm message.", VoiceLanguages.DefaultVoice, "Visible,VoiceAlarms.IsChecked & VoiceProvider.Twilio")
        AddStr("VoiceAccountSID", "Account SID", "The Twillio account SID.", ClassProperty.ePropInputType.Password, "Visible,VoiceAlarms.IsChecked & VoiceProvider.Twilio")
        AddStr("VoiceAuthenticationToken", "Authentication Token", "The Twillio athentication token.", ClassProperty.ePropInputType.Password, "Visible,VoiceAlarms.IsChecked & VoiceProvider.Twilio")
        ' Defaults to False. Every resend property that follows includes VoiceResend.IsChecked.
        AddBool("VoiceResend", "Resend Message After Time Delay -->", "When enabled and the alarm is still active it will send the message again to a different number specified in the Resend To Number field.", False, "Visible,VoiceAlarms.IsChecked")
        ' A Double in minutes with a default of 5, the same as the SMS and email delays but stored
        ' under its own key.
        AddDouble("VoiceResendTimeDelay", "", "The time delay to wait before resending the alarm.  The value is in minutes.", 5, "Visible,VoiceResend.IsChecked & VoiceAlarms.IsChecked", "Minutes")
        AddBool("VoiceResendContinuously", "Resend Continuously", "Send alarm continuously at the resend time delay frequency until the alarm clears.", False, "Visible,VoiceResend.IsChecked & VoiceAlarms.IsChecked")
        ' Same defaults as the SMS and email resend filters: only the active, not-acknowledged box
        ' starts checked.
        AddBool("VoiceResendIncludeActiveAlarm", "Resend Active Alarm -->", "When Resend Alarm After Time Delay is enabled resend alarms at the frequency specified if the alarm is active and not acknowledged.", True, "Visible,VoiceResend.IsChecked & VoiceAlarms.IsChecked")
        AddBool("VoiceResendIncludeActiveAckedAlarm", "Resend Active and Acked Alarm", "When Resend Alarm After Time Delay is enabled resend alarms at the frequency specified if the alarm is active and acknowledged.", False, "Visible,VoiceResend.IsChecked & VoiceAlarms.IsChecked")
        AddBool("VoiceResendIncludeNotActiveAlarm", "Resend Inactive Alarm -->", "When Resend Alarm After Time Delay is enabled resend alarms at the frequency specified if the alarm is not active and not acknowledged.", False, "Visible,VoiceResend.IsChecked & VoiceAlarms.IsChecked")
        AddBool("VoiceResendIncludeNotActiveAckedAlarm", "Resend Inactive and Acked Alarm", "When Resend Alarm After Time Delay is enabled resend alarms at the frequency specified if the alarm is not active and acknowledged.", False, "Visible,VoiceResend.IsChecked & VoiceAlarms.IsChecked")
        ' Same "::" escalation as the SMS resend number: each number is called in turn, and
        ' with Resend Continuously the cycle restarts after the last one.
        AddStr("VoiceResendToNumber", "Resend To Number", "The number to call for resend messages.", "Visible,VoiceResend.IsChecked & VoiceAlarms.IsChecked & !UseTagValueForVoiceResendToNumber.IsChecked").Detail("Not applicable when Set Resend To Number with Tag is used. Separate escalation numbers with :: - each is called in turn, and with Resend Continuously the cycle restarts after the last number.").Example("5555555551::5555555552::5555555553")
        AddBool("UseTagValueForVoiceResendToNumber", "Set Resend To Number with Tag -->", "When enabled the Resend To Number is set by a Tag Value.  The Tag should be a string.", False, "Visible,VoiceResend.IsChecked & VoiceAlarms.IsChecked")
        AddStr("TagForVoiceResendToNumber", "", "The Tag to use to dynamically set the Resend To Number when Set Resend To Number with Tag is enabled.  The Tag should be a string.", ClassProperty.ePropInputType.TagName, "Visible,VoiceResend.IsChecked & UseTagValueForVoiceResendToNumber.IsChecked & VoiceAlarms.IsChecked")
        ' The label says Message. The sixteen switches and their defaults match the SMS tab.
        AddBool("VoiceIncludeItemNames", "Include Item Names in Message", "When enabled each item identifier is included before each item value.", True, "Visible,VoiceAlarms.IsChecked")
        AddBool("VoiceIncludeAlarmID", "Include Alarm ID -->", "Include the Alarm ID in the message.", False, "Visible,VoiceAlarms.IsChecked")
        AddBool("VoiceIncludeAlarmType", "Include Alarm Type", "Include the Alarm Type in the message.", True, "Visible,VoiceAlarms.IsChecked")
        AddBool("VoiceIncludeAlarmGroup", "Include Alarm Group -->", "Include the Alarm Group in the message.", True, "Visible,VoiceAlarms.IsChecked")
        AddBool("VoiceIncludeAlarmPriority", "Include Alarm Priority", "Include the Alarm Priority in the message.", True, "Visible,VoiceAlarms.IsChecked")
        AddBool("VoiceIncludeAlarmText", "Include Alarm Text -->", "Include the Alarm Text in the message.", True, "Visible,VoiceAlarms.IsChecked")
        AddBool("VoiceIncludeAlarmActiveStatus", "Include Alarm Active Status", "Include the Alarm Active Status in the message.", True, "Visible,VoiceAlarms.IsChecked")
        AddBool("VoiceIncludeAlarmAcknowledgedStatus", "Include Alarm Acknowledged -->", "Include the Alarm Acknowledge state in the message.", True, "Visible,VoiceAlarms.IsChecked")
        AddBool("VoiceIncludeTimeDelay", "Include Time Delay", "Include the Alarm Time Delay in the message.", False, "Visible,VoiceAlarms.IsChecked")
        AddBool("VoiceIncludeAlarmValue", "Include Alarm Value -->", "Include the Alarm Value in the message.", True, "Visible,VoiceAlarms.IsChecked")
        AddBool("VoiceIncludeClearedValue", "Include Cleared Value", "Include the Alarm Cleared Value in the message.", False, "Visible,VoiceAlarms.IsChecked")
        AddBool("VoiceIncludeAlarmTime", "Include Alarm Time -->", "Include the time the Alarm became active in the message.", True, "Visible,VoiceAlarms.IsChecked")
        AddBool("VoiceIncludeClearedTime", "Include Cleared Time", "Include the time the Alarm cleared in the message.", False, "Visible,VoiceAlarms.IsChecked")
        AddBool("VoiceIncludeAcknowledgedTime", "Include Acknowledged Time -->", "Include the time the Alarm was acknowledged in the message.", True, "Visible,VoiceAlarms.IsChecked")
        AddBool("VoiceIncludeAlarmLimit", "Include Alarm Limit", "Include the Alarm Limit in the message.", True, "Visible,VoiceAlarms.IsChecked")
        AddBool("VoiceIncludeDocument", "Include Document -->", "Include the Document path set for the Alarm Limit in the message.", True, "Visible,VoiceAlarms.IsChecked")
        AddBool("VoiceIncludeComment", "Include Comment", "Include the Comment for the Alarm in the message.", True, "Visible,VoiceAlarms.IsChecked")
        ' Same default format as the other channels, under its own key.
        AddStr("VoiceDateAndTimeFormat", "Date / Time Format", "The format for the alarm time, cleared time, and acknowledged time.", "MM-dd-yyyy HH:mm:ss", "Visible,VoiceAlarms.IsChecked")
        AddInt("VoiceDateOffset", "Date / Time Offset", "The time in hours to offset the alarm time, cleared time, and acknowledged time.", 0, "Visible,VoiceAlarms.IsChecked", "")
        AddStr("VoiceAlarmValueFormat", "Alarm Value Format", "The format for the Alarm Value.", "0.00", "Visible,VoiceAlarms.IsChecked")
        AddStr("VoiceClearedValueFormat", "Alarm Cleared Format", "The format for the Alarm Cleared Value.", "0.00", "Visible,VoiceAlarms.IsChecked")
        AddStr("VoiceAlarmLimitFormat", "Alarm Limit Format", "The format for the Alarm Limit Value.", "0.00", "Visible,VoiceAlarms.IsChecked")
        ' Same throttle as SMS, with a default of 10 whole minutes, set in the field on the next
        ' line.
        AddBool("VoiceDisableSendingMultipleVoice", "Disable Multiple Messages -->", "When enabled it only sends the first alarm message and does not send any other messages until the Time Period specified in minutes elapses.", False, "Visible,VoiceAlarms.IsChecked")
        AddInt("VoiceDisableSendingTimePeriodMinutes", "", "Time to wait before sending another message if Disable Sending Multiple Messages is enabled.", 10, "Visible,VoiceDisableSendingMultipleVoice.IsChecked & VoiceAlarms.IsChecked", "Minutes")
        EndTab("Voice")

        ' This tab has no From or To fields, no tag overrides, no per-state resend filters and no
        ' "::" escalation. Destinations live in WebhookEndpoints, and per the help text a resend
        ' goes to every enabled endpoint.
        BeginTab("TabWebhook", "Teams / Slack", "appbar.Network.png", "")
        AddBool("WebhookAlarms", "Enable Webhook -->", "Enable sending alarm notifications to Microsoft Teams, Slack, or a generic JSON webhook.  Notification Active must also be set to True under the Common tab.", False, "")
        ' Per the help text, a blank title falls back to the alarm name, so an empty default is
        ' usable.
        AddStr("WebhookTitle", "Message Title", "Optional title shown at the top of the Teams or Slack message.  Leave blank to use the alarm name.", "Visible,WebhookAlarms.IsChecked")
        ' A single property holds every endpoint, each with a label, URL and format, using its
        ' own input type. There is no separate key per endpoint.
        AddStr("WebhookEndpoints", "Endpoints", "One or more webhook destinations.  Each destination has a label, a URL, and a format (Slack, Teams connector, Teams workflow, or generic JSON).", ClassProperty.ePropInputType.WebhookEndpoints, "Visible,WebhookAlarms.IsChecked")
        ' Per its description, the test sends a sample alarm message to every enabled endpoint in
        ' WebhookEndpoints.
        AddObject("TestWebhook", "Test Webhook", "Send a sample alarm message to every enabled endpoint and report the result.", ClassProperty.ePropInputType.TestWebhook, "Visible,WebhookAlarms.IsChecked")
        ' Per the help text, the throttle applies to repeats of the same alarm. The email and SMS
        ' throttles instead hold back any further message. The period below is in whole minutes,
        ' with a default of 10.
        AddBool("WebhookDisableSendingMultiple", "Throttle Repeat Messages -->", "When enabled the same alarm will not be resent to a webhook within the time period specified below.", False, "Visible,WebhookAlarms.IsChecked")
        AddInt("WebhookDisableSendingTimePeriodMinutes", "", "The minimum number of minutes between repeat messages for the same alarm.", 10, "Visible,WebhookDisableSendingMultiple.IsChecked & WebhookAlarms.IsChecked", "Minutes")
        ' Defaults to False. It gates both the continuous option and the delay below.
        AddBool("WebhookResend", "Resend While Active -->", "When enabled, an active alarm's webhook message is re-sent to all enabled endpoints after the delay below - useful to keep a chat channel reminded until the alarm clears.", False, "Visible,WebhookAlarms.IsChecked")
        ' Added before the delay, whereas the other tabs add the delay first, so the two appear in
        ' the opposite order. Per the help text, without this box an alarm is resent only once.
        AddBool("WebhookResendContinuously", "Resend Continuously", "When enabled, keep re-sending every delay period until the alarm clears; otherwise the alarm is re-sent only once.", False, "Visible,WebhookResend.IsChecked & WebhookAlarms.IsChecked")
        ' A Double in minutes with a default of 5. With a delay of 2.5, a still-active alarm is
        ' resent 150 seconds after the last send.
        AddDouble("WebhookResendTimeDelay", "", "The number of minutes to wait before re-sending an active alarm to the webhook.", 5, "Visible,WebhookResend.IsChecked & WebhookAlarms.IsChecked", "Minutes")
        ' Defaults to off. The Detail text is chained onto the returned property and explains that
        ' the link opens in the operator's browser.
        AddBool("WebhookEnableAcknowledge", "Include Acknowledge Link", "Add an Open / Acknowledge in OAS link to each webhook card.", False, "Visible,WebhookAlarms.IsChecked").Detail("The link opens a per-alarm web page where an operator views live state and acknowledges. It opens in the operator's browser - OAS needs no inbound port, but the browser must be able to reach the OAS web config app (LAN / VPN / Live Data Cloud).")
        ' Has two gates. The field shows only when the checkbox is on, and per the help text a
        ' blank value leaves the link out even then.
        AddStr("WebhookAckBaseUrl", "OAS Base URL", "The base URL where operators reach this OAS web config app; leave blank to omit the acknowledge link.", "Visible,WebhookEnableAcknowledge.IsChecked & WebhookAlarms.IsChecked").Detail("The acknowledge link is built as <base>/app/config/alarm?id=...").Example("https://oas.example.com")
        EndTab("Teams / Slack")

        ' No checkbox on this tab has a condition, so each of them shows whether or not
        ' NotificationActive or any channel is enabled.
        BeginTab("TabTags", "Tags", "appbar.Tag.png", "")
        ' The vbCrLf splits the long labels on this tab over two lines. The tag pickers that
        ' follow have empty labels and descriptions and rely on these checkbox labels.
        AddBool("UseTagValueForActiveAlarms", "Set Tag When Alarm Is Active" & vbCrLf & " -->", "Will set a Boolean Tag to True when any alarm is active.", False, "")
        ' The picker has an empty label and empty help text, and it shows only while its checkbox
        ' is checked. Every picker on this tab follows that pattern.
        AddStr("TagForActiveAlarms", "", "", ClassProperty.ePropInputType.TagName, "Visible,UseTagValueForActiveAlarms.IsChecked")
        ' The five state checkboxes, this one included, each drive a Boolean tag. The five count
        ' checkboxes that follow drive Integer tags instead, so the chosen tag's type has to
        ' match.
        AddBool("UseTagValueForActiveNotAckedAlarms", "Set Tag When Alarm Is Active" & vbCrLf & "and Not Acknowledged -->", "Will set a Boolean Tag to True when an alarm is active and not yet acknowledged.", False, "")
        AddStr("TagForActiveNotAckedAlarms", "", "", ClassProperty.ePropInputType.TagName, "Visible,UseTagValueForActiveNotAckedAlarms.IsChecked")
        AddBool("UseTagValueForActiveAckedAlarms", "Set Tag When Alarm Is Active" & vbCrLf & "and Acknowledged -->", "Will set a Boolean Tag to True when an alarm is active and acknowledged.", False, "")
        AddStr("TagForActiveAckedAlarms", "", "", ClassProperty.ePropInputType.TagName, "Visible,UseTagValueForActiveAckedAlarms.IsChecked")
        AddBool("UseTagValueForNotActiveNotAckedAlarms", "Set Tag When Alarm Is Inactive" & vbCrLf & "and Not Acknowledged -->", "Will set a Boolean Tag to True when an alarm is not active and not yet acknowledged.", False, "")
        AddStr("TagForNotActiveNotAckedAlarms", "", "", ClassProperty.ePropInputType.TagName, "Visible,UseTagValueForNotActiveNotAckedAlarms.IsChecked")
        AddBool("UseTagValueForNotActiveAckedAlarms", "Set Tag When Alarm Inactive" & vbCrLf & "and Acknowledged -->", "Will set a Boolean Tag to True when an alarm is not active and acknowledged.", False, "")
        AddStr("TagForNotActiveAckedAlarms", "", "", ClassProperty.ePropInputType.TagName, "Visible,UseTagValueForNotActiveAckedAlarms.IsChecked")
        ' Worked example from the help texts: with three active alarms, one of them acknowledged,
        ' this count is 3, active and not acknowledged is 2, and active and acknowledged is 1.
        AddBool("UseTagValueForActiveAlarmsCount", "Set Integer Tag with Number of" & vbCrLf & "Alarms Active -->", "Will set an Integer Tag to the number of alarms that are active.", False, "")
        AddStr("TagForActiveAlarmsCount", "", "", ClassProperty.ePropInputType.TagName, "Visible,UseTagValueForActiveAlarmsCount.IsChecked")
        AddBool("UseTagValueForActiveNotAckedAlarmsCount", "Set Integer Tag with Number of" & vbCrLf & "Alarms Active and Not Acked -->", "Will set an Integer Tag to the number of alarms that are active and not yet acknowledged.", False, "")
        AddStr("TagForActiveNotAckedAlarmsCount", "", "", ClassProperty.ePropInputType.TagName, "Visible,UseTagValueForActiveNotAckedAlarmsCount.IsChecked")
        AddBool("UseTagValueForActiveAckedAlarmsCount", "Set Integer Tag with Number of" & vbCrLf & "Alarms Active and Acked -->", "Will set an Integer Tag to the number of alarms that are active and acknowledged.", False, "")
        AddStr("TagForActiveAckedAlarmsCount", "", "", ClassProperty.ePropInputType.TagName, "Visible,UseTagValueForActiveAckedAlarmsCount.IsChecked")
        AddBool("UseTagValueForNotActiveNotAckedAlarmsCount", "Set Integer Tag with Number of" & vbCrLf & "Alarms Inactive and Not Acked -->", "Will set an Integer Tag to the number of alarms that are not active and not yet acknowledged.", False, "")
        AddStr("TagForNotActiveNotAckedAlarmsCount", "", "", ClassProperty.ePropInputType.TagName, "Visible,UseTagValueForNotActiveNotAckedAlarmsCount.IsChecked")
        AddBool("UseTagValueForNotActiveAckedAlarmsCount", "Set Integer Tag with Number of" & vbCrLf & "Alarms Inactive and Acked -->", "Will set an Integer Tag to the number of alarms that are not active and acknowledged.", False, "")
        AddStr("TagForNotActiveAckedAlarmsCount", "", "", ClassProperty.ePropInputType.TagName, "Visible,UseTagValueForNotActiveAckedAlarmsCount.IsChecked")
        ' Counts alarms that occurred within a rolling period, set in hours on the line after the
        ' picker. The store-to-file option also hangs off this checkbox.
        AddBool("UseTagValueForNumberOfActiveAlarmsInPeriod", "Set Integer Tag with Number of" & vbCrLf & "Alarms In A Given Period -->", "Will set an Integer Tag to the number of alarms that have occured over the specified time period.", False, "")
        AddStr("TagForNumberOfActiveAlarmsInPeriod", "", "", ClassProperty.ePropInputType.TagName, "Visible,UseTagValueForNumberOfActiveAlarmsInPeriod.IsChecked")
        ' A Double in hours with a default of 24. With the default, an alarm from 23 hours ago is
        ' counted and one from 30 hours ago is not.
        AddDouble("TimePeriodForNumberOfActiveAlarms", "Time for Number of Alarms", "The time period in hours to monitor for the number of alarms that have occurred within the time period.", 24, "Visible,UseTagValueForNumberOfActiveAlarmsInPeriod.IsChecked", "Hours")
        ' Shown only while the period count is enabled. Checking it reveals the folder field
        ' below.
        AddBool("StoreNumberOfActiveAlarmsInPeriod", "Store Number of Alarms" & vbCrLf & "In A Given Period To File -->", "Store the number of active alarms in a specified time period to a file." & vbCrLf & "Note: The folder path for storing the number of active alarms in a period is relative to the " & OEMSettings.OEM_Engine_Service & " you are connected to.", False, "Visible,UseTagValueForNumberOfActiveAlarmsInPeriod.IsChecked")
        ' Needs both the count tag and the store-to-file box checked to be shown.
        AddStr("FolderPathForNumberOfActiveAlarmsInPeriod", "", "", ClassProperty.ePropInputType.FolderPath, "Visible,UseTagValueForNumberOfActiveAlarmsInPeriod.IsChecked & StoreNumberOfActiveAlarmsInPeriod.IsChecked")
        ' Counts alarms that stay active beyond the period set two lines below, not alarms that
        ' merely occurred within it, which the period count above handles.
        AddBool("UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod", "Set Integer Tag with Number of" & vbCrLf & "Alarms Still Active -->", "Will set an Integer Tag to the number of alarms that are active for more than the time period specified.", False, "")
        AddStr("TagForNumberOfAlarmsStillActiveMoreThanPeriod", "", "", ClassProperty.ePropInputType.TagName, "Visible,UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod.IsChecked")
        ' In hours, defaulting to 1. With the default, an alarm active for 90 minutes is
        ' counted and one active for 30 minutes is not.
        AddDouble("TimePeriodForNumberOfAlarmsStillActive", "Time Period for Alarms Still Active", "The time period in hours to wait before the active alarm is included in the count for Alarms Still Active Longer Than A Given Period.", 1, "Visible,UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod.IsChecked", "Hours")
        EndTab("Tags")

        ' Returns the field m_TagProps. Nothing in this method creates or clears it.
        Return m_TagProps
    End Function

End Class
