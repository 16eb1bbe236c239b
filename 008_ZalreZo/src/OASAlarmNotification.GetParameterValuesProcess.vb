' Copies the settings of one alarm notification group, found by name in the shared
' AlarmNotifications.colNotifications collection, into a reply for the caller. While holding a
' lock on that collection, one long straight-line pass reads each group member once and writes it
' to two views side by side: a fixed-slot Data array and a pair of name and value lists. The
' Version argument then picks which view goes back. For Version 2 and up, the lists are turned
' into ClassProperty records and handed, with the two serialization arguments, to
' ClassOASProperties.ConvertPropertiesToArray. The method itself assigns nothing on the group or
' the collection, so it only reads shared state.
Imports BrateRa
Imports System.Collections.Concurrent

Partial Class OASAlarmNotification
    ' Alarm Notification
    Friend Shared Function localGetAlarmNotification_Parameter_ValuesProcess(Name As String, Version As Integer, ConvertPropertiesVersion As Integer, UseProtobuf As Boolean) As Object
        ' Looks up a notification group by Name and returns a two-element array. Element 0 is
        ' "Success" or "Error". On success, element 1 holds the settings in one of two forms
        ' chosen by Version. On error, it holds a fixed message. A missing group and an exception
        ' both report "Error" and differ only in the message text.
        Dim Params(1) As Object
        ' The Try sits outside the SyncLock, so by the time the Catch body runs the lock has
        ' already been released. Logging an error there therefore does not hold up other code
        ' waiting on colNotifications.
        Try
            ' ContainsKey, the Item fetch and every read of the group's settings all run while the
            ' lock on colNotifications is held. Code that locks the same collection therefore
            ' cannot add or remove groups partway through this copy. Leaving the block by Return
            ' or by an exception releases the lock.
            SyncLock AlarmNotifications.colNotifications
                ' Name is used as given, with no trimming or case change here, so any matching
                ' rule is whatever the collection applies. A lookup miss takes the Else branch and
                ' returns without an exception, unlike a failure while reading the group.
                If AlarmNotifications.colNotifications.ContainsKey(Name) Then
                    ' If the stored item is not a ClassAlarmNotification, CType throws
                    ' InvalidCastException. The Catch below reports that as the generic error, not
                    ' as a missing group.
                    Dim MyGroup As ClassAlarmNotification = CType(AlarmNotifications.colNotifications.Item(Name), ClassAlarmNotification)
                    ' Data takes its length from AlarmNotificationParameterTypesArray, so that
                    ' table needs at least 212 rows to hold slots 0 to 211 below. For example, 212
                    ' rows give Data an upper bound of 211. With fewer rows, a store past the end
                    ' throws, and the caller gets the generic error from the Catch instead of any
                    ' settings. With more rows, the extra slots stay Nothing.
                    Dim Data(AlarmNotificationParameterTypesArray.GetLength(0) - 1) As Object
                    ' colPropNames and colPropValues are joined by index when the properties are
                    ' built below. Each name added must therefore be matched by exactly one value
                    ' added to the other list, in the same order. An extra or missing Add on
                    ' either side shifts every later property onto the wrong value.
                    Dim colPropNames As New List(Of Object)
                    ' Both lists hold Object, so each setting keeps the runtime type of the group
                    ' member it came from. Nothing here converts flags, numbers or text before
                    ' they reach the property records.
                    Dim colPropValues As New List(Of Object)
                    ' Only the positional array puts the status in slot 0. The name and value
                    ' lists have no entry for it, so list index i matches Data(i + 1). For
                    ' example, EMailSSL is Data(92) and entry 91 in both lists, and
                    ' WebhookAckBaseUrl is Data(211) and entry 210.
                    Data(0) = "Success"
                    ' Slots 1 to 211 are read by position by clients below Version 2, so a
                    ' setting's index must stay fixed. New settings go after the last slot, with
                    ' the parameter-type table grown to match. The name strings are the keys that
                    ' Version 2 clients read, so renaming one changes what they receive.
                    Data(1) = MyGroup.Name
                    ' Name is list entry 0 and Data(1). A Version 2 client finds it under the key
                    ' "Name", while an older client reads slot 1, and both carry the same value.
                    colPropNames.Add("Name")
                    colPropValues.Add(MyGroup.Name)
                    ' NetworkNodes is Data(2) and list entry 1, passed along in whatever form the
                    ' group holds it.
                    Data(2) = MyGroup.NetworkNodes
                    colPropNames.Add("NetworkNodes")
                    colPropValues.Add(MyGroup.NetworkNodes)
                    ' The four alarm-state filters at 3 to 6 run active, not active, active acked,
                    ' not active acked. The SMS resend filters at 134 to 137 and the voice ones at
                    ' 174 to 177 keep the same order as well.
                    Data(3) = MyGroup.IncludeActiveAlarm
                    colPropNames.Add("IncludeActiveAlarm")
                    colPropValues.Add(MyGroup.IncludeActiveAlarm)
                    Data(4) = MyGroup.IncludeNotActiveAlarm
                    colPropNames.Add("IncludeNotActiveAlarm")
                    colPropValues.Add(MyGroup.IncludeNotActiveAlarm)
                    Data(5) = MyGroup.IncludeActiveAckedAlarm
                    colPropNames.Add("IncludeActiveAckedAlarm")
                    colPropValues.Add(MyGroup.IncludeActiveAckedAlarm)
                    Data(6) = MyGroup.IncludeNotActiveAckedAlarm
                    colPropNames.Add("IncludeNotActiveAckedAlarm")
                    colPropValues.Add(MyGroup.IncludeNotActiveAckedAlarm)
                    ' Slots 7 to 9 are the source filters, system, OPC and tag client, which are
                    ' list entries 6 to 8.
                    Data(7) = MyGroup.IncludeSystemAlarm
                    colPropNames.Add("IncludeSystemAlarm")
                    colPropValues.Add(MyGroup.IncludeSystemAlarm)
                    Data(8) = MyGroup.IncludeOPCAlarm
                    colPropNames.Add("IncludeOPCAlarm")
                    colPropValues.Add(MyGroup.IncludeOPCAlarm)
                    Data(9) = MyGroup.IncludeTagClientAlarm
                    colPropNames.Add("IncludeTagClientAlarm")
                    colPropValues.Add(MyGroup.IncludeTagClientAlarm)
                    ' The alarm-kind filters at 10 to 15 run HighHigh, High, Low, LowLow, Digital
                    ' and ROC. Neither the SMS block nor the voice block has copies of these
                    ' filters.
                    Data(10) = MyGroup.IncludeHighHighAlarm
                    colPropNames.Add("IncludeHighHighAlarm")
                    colPropValues.Add(MyGroup.IncludeHighHighAlarm)
                    Data(11) = MyGroup.IncludeHighAlarm
                    colPropNames.Add("IncludeHighAlarm")
                    colPropValues.Add(MyGroup.IncludeHighAlarm)
                    Data(12) = MyGroup.IncludeLowAlarm
                    colPropNames.Add("IncludeLowAlarm")
                    colPropValues.Add(MyGroup.IncludeLowAlarm)
                    Data(13) = MyGroup.IncludeLowLowAlarm
                    colPropNames.Add("IncludeLowLowAlarm")
                    colPropValues.Add(MyGroup.IncludeLowLowAlarm)
                    Data(14) = MyGroup.IncludeDigitalAlarm
                    colPropNames.Add("IncludeDigitalAlarm")
                    colPropValues.Add(MyGroup.IncludeDigitalAlarm)
                    Data(15) = MyGroup.IncludeROCAlarm
                    colPropNames.Add("IncludeROCAlarm")
                    colPropValues.Add(MyGroup.IncludeROCAlarm)
                    ' The two priority bounds go out as stored in slots 16 and 17. This method
                    ' does not compare them, so a group whose minimum exceeds its maximum is
                    ' reported that way rather than rejected.
                    Data(16) = MyGroup.MinPriority
                    colPropNames.Add("MinPriority")
                    colPropValues.Add(MyGroup.MinPriority)
                    Data(17) = MyGroup.MaxPriority
                    colPropNames.Add("MaxPriority")
                    colPropValues.Add(MyGroup.MaxPriority)
                    Data(18) = MyGroup.AlarmGroups
                    colPropNames.Add("AlarmGroups")
                    colPropValues.Add(MyGroup.AlarmGroups)
                    ' NotificationActive at 19 is followed by UseTagValueToActivateNotification
                    ' and its tag at 20 and 21. This flag-then-tag pairing recurs through the
                    ' layout, for example at 80 and 81 for the email To address.
                    Data(19) = MyGroup.NotificationActive
                    colPropNames.Add("NotificationActive")
                    colPropValues.Add(MyGroup.NotificationActive)
                    Data(20) = MyGroup.UseTagValueToActivateNotification
                    colPropNames.Add("UseTagValueToActivateNotification")
                    colPropValues.Add(MyGroup.UseTagValueToActivateNotification)
                    Data(21) = MyGroup.TagForActivateNotification
                    colPropNames.Add("TagForActivateNotification")
                    colPropValues.Add(MyGroup.TagForActivateNotification)
                    ' Slots 22 and 23 cover tag events and operator events. They sit between the
                    ' filter block and the email block and have no SMS or voice counterparts in
                    ' this layout.
                    Data(22) = MyGroup.IncludeTagEvents
                    colPropNames.Add("IncludeTagEvents")
                    colPropValues.Add(MyGroup.IncludeTagEvents)
                    Data(23) = MyGroup.IncludeOperatorEvents
                    colPropNames.Add("IncludeOperatorEvents")
                    colPropValues.Add(MyGroup.IncludeOperatorEvents)
                    ' The email block begins at 24. Unlike the SMS and voice blocks, it keeps its
                    ' value and limit format settings apart, at 93 to 96, so no single offset maps
                    ' every email slot onto an SMS slot.
                    Data(24) = MyGroup.EMailAlarms
                    colPropNames.Add("EMailAlarms")
                    colPropValues.Add(MyGroup.EMailAlarms)
                    ' The addresses and the outgoing server sit at 25 to 27, but the outgoing port
                    ' is far away at 56, and the incoming server and port are at 180 and 181. A
                    ' change to mail server handling touches slots spread across the array.
                    Data(25) = MyGroup.EMailFromAddress
                    colPropNames.Add("EMailFromAddress")
                    colPropValues.Add(MyGroup.EMailFromAddress)
                    Data(26) = MyGroup.EMailToAddress
                    colPropNames.Add("EMailToAddress")
                    colPropValues.Add(MyGroup.EMailToAddress)
                    Data(27) = MyGroup.EMailOutgoingMailServer
                    colPropNames.Add("EMailOutgoingMailServer")
                    colPropValues.Add(MyGroup.EMailOutgoingMailServer)
                    ' Slot 28 is the credentials flag, and 29 and 30 are the username and password
                    ' that follow it. The password is list entry 29 and also goes out under the
                    ' key "EMailPassword" in the Version 2 form.
                    Data(28) = MyGroup.EMailUseCredentials
                    colPropNames.Add("EMailUseCredentials")
                    colPropValues.Add(MyGroup.EMailUseCredentials)
                    Data(29) = MyGroup.EMailUsername
                    colPropNames.Add("EMailUsername")
                    colPropValues.Add(MyGroup.EMailUsername)
                    Data(30) = MyGroup.EMailPassword
                    colPropNames.Add("EMailPassword")
                    colPropValues.Add(MyGroup.EMailPassword)
                    ' The key strings mix spellings: "EmailSubject" at 31 sits between
                    ' "EMailPassword" and "EMailIncludeAlarmID". Keys are sent exactly as written,
                    ' so a client that matches them case-sensitively must use these spellings.
                    Data(31) = MyGroup.EmailSubject
                    colPropNames.Add("EmailSubject")
                    colPropValues.Add(MyGroup.EmailSubject)
                    ' The include flags at 32 to 44 run ID, type, group, priority, text, active
                    ' status, acknowledged status, time delay, value, cleared value, alarm time,
                    ' cleared time and acknowledged time. The SMS and voice blocks list the same
                    ' flags in the same order, but with format settings placed between some of
                    ' them.
                    Data(32) = MyGroup.EMailIncludeAlarmID
                    colPropNames.Add("EMailIncludeAlarmID")
                    colPropValues.Add(MyGroup.EMailIncludeAlarmID)
                    Data(33) = MyGroup.EMailIncludeAlarmType
                    colPropNames.Add("EMailIncludeAlarmType")
                    colPropValues.Add(MyGroup.EMailIncludeAlarmType)
                    Data(34) = MyGroup.EMailIncludeAlarmGroup
                    colPropNames.Add("EMailIncludeAlarmGroup")
                    colPropValues.Add(MyGroup.EMailIncludeAlarmGroup)
                    Data(35) = MyGroup.EMailIncludeAlarmPriority
                    colPropNames.Add("EMailIncludeAlarmPriority")
                    colPropValues.Add(MyGroup.EMailIncludeAlarmPriority)
                    Data(36) = MyGroup.EMailIncludeAlarmText
                    colPropNames.Add("EMailIncludeAlarmText")
                    colPropValues.Add(MyGroup.EMailIncludeAlarmText)
                    Data(37) = MyGroup.EMailIncludeAlarmActiveStatus
                    colPropNames.Add("EMailIncludeAlarmActiveStatus")
                    colPropValues.Add(MyGroup.EMailIncludeAlarmActiveStatus)
                    Data(38) = MyGroup.EMailIncludeAlarmAcknowledgedStatus
                    colPropNames.Add("EMailIncludeAlarmAcknowledgedStatus")
                    colPropValues.Add(MyGroup.EMailIncludeAlarmAcknowledgedStatus)
                    Data(39) = MyGroup.EMailIncludeTimeDelay
                    colPropNames.Add("EMailIncludeTimeDelay")
                    colPropValues.Add(MyGroup.EMailIncludeTimeDelay)
                    Data(40) = MyGroup.EMailIncludeAlarmValue
                    colPropNames.Add("EMailIncludeAlarmValue")
                    colPropValues.Add(MyGroup.EMailIncludeAlarmValue)
                    Data(41) = MyGroup.EMailIncludeClearedValue
                    colPropNames.Add("EMailIncludeClearedValue")
                    colPropValues.Add(MyGroup.EMailIncludeClearedValue)
                    Data(42) = MyGroup.EMailIncludeAlarmTime
                    colPropNames.Add("EMailIncludeAlarmTime")
                    colPropValues.Add(MyGroup.EMailIncludeAlarmTime)
                    Data(43) = MyGroup.EMailIncludeClearedTime
                    colPropNames.Add("EMailIncludeClearedTime")
                    colPropValues.Add(MyGroup.EMailIncludeClearedTime)
                    Data(44) = MyGroup.EMailIncludeAcknowledgedTime
                    colPropNames.Add("EMailIncludeAcknowledgedTime")
                    colPropValues.Add(MyGroup.EMailIncludeAcknowledgedTime)
                    ' The date and time format at 45 closes the first email run. The email date
                    ' offset that sits beside it by name is much later, at 82.
                    Data(45) = MyGroup.EMailDateAndTimeFormat
                    colPropNames.Add("EMailDateAndTimeFormat")
                    colPropValues.Add(MyGroup.EMailDateAndTimeFormat)
                    ' Slots 46 to 55 pair each UseTagValueFor flag with its tag name in the next
                    ' slot. The flag sits in the even slot and the tag in the odd one, for example
                    ' 46 and 47.
                    Data(46) = MyGroup.UseTagValueForActiveAlarms
                    colPropNames.Add("UseTagValueForActiveAlarms")
                    colPropValues.Add(MyGroup.UseTagValueForActiveAlarms)
                    Data(47) = MyGroup.TagForActiveAlarms
                    colPropNames.Add("TagForActiveAlarms")
                    colPropValues.Add(MyGroup.TagForActiveAlarms)
                    ' For example, the active-not-acked flag is Data(48) and its tag is Data(49),
                    ' which are list entries 47 and 48.
                    Data(48) = MyGroup.UseTagValueForActiveNotAckedAlarms
                    colPropNames.Add("UseTagValueForActiveNotAckedAlarms")
                    colPropValues.Add(MyGroup.UseTagValueForActiveNotAckedAlarms)
                    Data(49) = MyGroup.TagForActiveNotAckedAlarms
                    colPropNames.Add("TagForActiveNotAckedAlarms")
                    colPropValues.Add(MyGroup.TagForActiveNotAckedAlarms)
                    Data(50) = MyGroup.UseTagValueForActiveAckedAlarms
                    colPropNames.Add("UseTagValueForActiveAckedAlarms")
                    colPropValues.Add(MyGroup.UseTagValueForActiveAckedAlarms)
                    Data(51) = MyGroup.TagForActiveAckedAlarms
                    colPropNames.Add("TagForActiveAckedAlarms")
                    colPropValues.Add(MyGroup.TagForActiveAckedAlarms)
                    ' The five pairs cover active, active not acked, active acked, not active not
                    ' acked and not active acked. The count pairs at 57 to 66 use the same five
                    ' states in the same order, each 11 slots later, so ActiveAlarms at 46 matches
                    ' ActiveAlarmsCount at 57.
                    Data(52) = MyGroup.UseTagValueForNotActiveNotAckedAlarms
                    colPropNames.Add("UseTagValueForNotActiveNotAckedAlarms")
                    colPropValues.Add(MyGroup.UseTagValueForNotActiveNotAckedAlarms)
                    Data(53) = MyGroup.TagForNotActiveNotAckedAlarms
                    colPropNames.Add("TagForNotActiveNotAckedAlarms")
                    colPropValues.Add(MyGroup.TagForNotActiveNotAckedAlarms)
                    Data(54) = MyGroup.UseTagValueForNotActiveAckedAlarms
                    colPropNames.Add("UseTagValueForNotActiveAckedAlarms")
                    colPropValues.Add(MyGroup.UseTagValueForNotActiveAckedAlarms)
                    Data(55) = MyGroup.TagForNotActiveAckedAlarms
                    colPropNames.Add("TagForNotActiveAckedAlarms")
                    colPropValues.Add(MyGroup.TagForNotActiveAckedAlarms)
                    ' EMailOutgoingPortNumber at 56 sits between the two flag-and-tag runs, so it
                    ' breaks the even and odd pattern.
                    Data(56) = MyGroup.EMailOutgoingPortNumber
                    ' Moving this port next to the server at 27 would shift slots 28 to 55 for
                    ' every client below Version 2. Version 2 clients would be unaffected, because
                    ' they read it by the key string rather than by slot.
                    colPropNames.Add("EMailOutgoingPortNumber")
                    colPropValues.Add(MyGroup.EMailOutgoingPortNumber)
                    ' Slots 57 to 66 repeat the flag-then-tag pairing for the alarm counts, but
                    ' here the flag sits in the odd slot, for example 57 and 58.
                    Data(57) = MyGroup.UseTagValueForActiveAlarmsCount
                    colPropNames.Add("UseTagValueForActiveAlarmsCount")
                    colPropValues.Add(MyGroup.UseTagValueForActiveAlarmsCount)
                    Data(58) = MyGroup.TagForActiveAlarmsCount
                    colPropNames.Add("TagForActiveAlarmsCount")
                    colPropValues.Add(MyGroup.TagForActiveAlarmsCount)
                    Data(59) = MyGroup.UseTagValueForActiveNotAckedAlarmsCount
                    colPropNames.Add("UseTagValueForActiveNotAckedAlarmsCount")
                    colPropValues.Add(MyGroup.UseTagValueForActiveNotAckedAlarmsCount)
                    Data(60) = MyGroup.TagForActiveNotAckedAlarmsCount
                    colPropNames.Add("TagForActiveNotAckedAlarmsCount")
                    colPropValues.Add(MyGroup.TagForActiveNotAckedAlarmsCount)
                    ' For example, UseTagValueForActiveAckedAlarmsCount is Data(61), 11 after
                    ' UseTagValueForActiveAckedAlarms at 50, and its tag is Data(62), list entry
                    ' 61.
                    Data(61) = MyGroup.UseTagValueForActiveAckedAlarmsCount
                    colPropNames.Add("UseTagValueForActiveAckedAlarmsCount")
                    colPropValues.Add(MyGroup.UseTagValueForActiveAckedAlarmsCount)
                    Data(62) = MyGroup.TagForActiveAckedAlarmsCount
                    colPropNames.Add("TagForActiveAckedAlarmsCount")
                    colPropValues.Add(MyGroup.TagForActiveAckedAlarmsCount)
                    Data(63) = MyGroup.UseTagValueForNotActiveNotAckedAlarmsCount
                    colPropNames.Add("UseTagValueForNotActiveNotAckedAlarmsCount")
                    colPropValues.Add(MyGroup.UseTagValueForNotActiveNotAckedAlarmsCount)
                    Data(64) = MyGroup.TagForNotActiveNotAckedAlarmsCount
                    colPropNames.Add("TagForNotActiveNotAckedAlarmsCount")
                    colPropValues.Add(MyGroup.TagForNotActiveNotAckedAlarmsCount)
                    Data(65) = MyGroup.UseTagValueForNotActiveAckedAlarmsCount
                    colPropNames.Add("UseTagValueForNotActiveAckedAlarmsCount")
                    colPropValues.Add(MyGroup.UseTagValueForNotActiveAckedAlarmsCount)
                    Data(66) = MyGroup.TagForNotActiveAckedAlarmsCount
                    colPropNames.Add("TagForNotActiveAckedAlarmsCount")
                    colPropValues.Add(MyGroup.TagForNotActiveAckedAlarmsCount)
                    ' Slots 67 to 71 keep the in-period count settings together: flag, tag, time
                    ' period, store flag and folder path, in that order.
                    Data(67) = MyGroup.UseTagValueForNumberOfActiveAlarmsInPeriod
                    colPropNames.Add("UseTagValueForNumberOfActiveAlarmsInPeriod")
                    colPropValues.Add(MyGroup.UseTagValueForNumberOfActiveAlarmsInPeriod)
                    Data(68) = MyGroup.TagForNumberOfActiveAlarmsInPeriod
                    colPropNames.Add("TagForNumberOfActiveAlarmsInPeriod")
                    colPropValues.Add(MyGroup.TagForNumberOfActiveAlarmsInPeriod)
                    ' The time period at 69 is copied as stored, with no unit conversion or range
                    ' check here. The same holds for the still-active period at 77.
                    Data(69) = MyGroup.TimePeriodForNumberOfActiveAlarms
                    colPropNames.Add("TimePeriodForNumberOfActiveAlarms")
                    colPropValues.Add(MyGroup.TimePeriodForNumberOfActiveAlarms)
                    Data(70) = MyGroup.StoreNumberOfActiveAlarmsInPeriod
                    colPropNames.Add("StoreNumberOfActiveAlarmsInPeriod")
                    colPropValues.Add(MyGroup.StoreNumberOfActiveAlarmsInPeriod)
                    Data(71) = MyGroup.FolderPathForNumberOfActiveAlarmsInPeriod
                    colPropNames.Add("FolderPathForNumberOfActiveAlarmsInPeriod")
                    colPropValues.Add(MyGroup.FolderPathForNumberOfActiveAlarmsInPeriod)
                    ' Slots 72 and 73 pair EMailDisableSendingMultipleEMails with its minutes
                    ' setting. SMS and voice repeat this pair at 126 and 127 and at 166 and 167.
                    Data(72) = MyGroup.EMailDisableSendingMultipleEMails
                    colPropNames.Add("EMailDisableSendingMultipleEMails")
                    colPropValues.Add(MyGroup.EMailDisableSendingMultipleEMails)
                    Data(73) = MyGroup.EMailDisableSendingTimePeriodMinutes
                    colPropNames.Add("EMailDisableSendingTimePeriodMinutes")
                    colPropValues.Add(MyGroup.EMailDisableSendingTimePeriodMinutes)
                    ' The CC address at 74 is stored well apart from the To address at 26, and
                    ' there is no flag-and-tag pair for CC in this layout.
                    Data(74) = MyGroup.EMailCCAddress
                    colPropNames.Add("EMailCCAddress")
                    colPropValues.Add(MyGroup.EMailCCAddress)
                    ' Slots 75 to 77 follow the same flag, tag and time-period order for alarms
                    ' still active beyond a period.
                    Data(75) = MyGroup.UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod
                    colPropNames.Add("UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod")
                    colPropValues.Add(MyGroup.UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod)
                    Data(76) = MyGroup.TagForNumberOfAlarmsStillActiveMoreThanPeriod
                    colPropNames.Add("TagForNumberOfAlarmsStillActiveMoreThanPeriod")
                    colPropValues.Add(MyGroup.TagForNumberOfAlarmsStillActiveMoreThanPeriod)
                    Data(77) = MyGroup.TimePeriodForNumberOfAlarmsStillActive
                    colPropNames.Add("TimePeriodForNumberOfAlarmsStillActive")
                    colPropValues.Add(MyGroup.TimePeriodForNumberOfAlarmsStillActive)
                    Data(78) = MyGroup.EMailIncludeItemNames
                    colPropNames.Add("EMailIncludeItemNames")
                    colPropValues.Add(MyGroup.EMailIncludeItemNames)
                    Data(79) = MyGroup.EMailSubjectFromAlarmMessage
                    colPropNames.Add("EMailSubjectFromAlarmMessage")
                    colPropValues.Add(MyGroup.EMailSubjectFromAlarmMessage)
                    ' The flag and tag for the To address sit at 80 and 81, far from the fixed To
                    ' address at 26. SMS, by contrast, keeps its To number at 101 with its flag
                    ' and tag directly after it at 102 and 103.
                    Data(80) = MyGroup.UseTagValueForEMailToAddress
                    colPropNames.Add("UseTagValueForEMailToAddress")
                    colPropValues.Add(MyGroup.UseTagValueForEMailToAddress)
                    Data(81) = MyGroup.TagForEMailToAddress
                    colPropNames.Add("TagForEMailToAddress")
                    colPropValues.Add(MyGroup.TagForEMailToAddress)
                    ' The date offset appears once per channel: 82 for email, 129 for SMS and 169
                    ' for voice.
                    Data(82) = MyGroup.EMailDateOffset
                    colPropNames.Add("EMailDateOffset")
                    colPropValues.Add(MyGroup.EMailDateOffset)
                    ' The email resend run at 83 to 91 has the same order as the SMS run at 130 to
                    ' 138: resend flag, resend address or number, its flag and tag, four state
                    ' filters, then the delay. Each SMS slot is 47 after its email match, for
                    ' example 83 and 130.
                    Data(83) = MyGroup.EMailResend
                    colPropNames.Add("EMailResend")
                    colPropValues.Add(MyGroup.EMailResend)
                    Data(84) = MyGroup.EMailResendToAddress
                    colPropNames.Add("EMailResendToAddress")
                    colPropValues.Add(MyGroup.EMailResendToAddress)
                    Data(85) = MyGroup.UseTagValueForEMailResendToAddress
                    colPropNames.Add("UseTagValueForEMailResendToAddress")
                    colPropValues.Add(MyGroup.UseTagValueForEMailResendToAddress)
                    Data(86) = MyGroup.TagForEMailResendToAddress
                    colPropNames.Add("TagForEMailResendToAddress")
                    colPropValues.Add(MyGroup.TagForEMailResendToAddress)
                    ' The email resend filters at 87 to 90 use the same four alarm states as the
                    ' main filters at 3 to 6, in the same order.
                    Data(87) = MyGroup.ResendIncludeActiveAlarm
                    colPropNames.Add("ResendIncludeActiveAlarm")
                    colPropValues.Add(MyGroup.ResendIncludeActiveAlarm)
                    Data(88) = MyGroup.ResendIncludeNotActiveAlarm
                    colPropNames.Add("ResendIncludeNotActiveAlarm")
                    colPropValues.Add(MyGroup.ResendIncludeNotActiveAlarm)
                    Data(89) = MyGroup.ResendIncludeActiveAckedAlarm
                    colPropNames.Add("ResendIncludeActiveAckedAlarm")
                    colPropValues.Add(MyGroup.ResendIncludeActiveAckedAlarm)
                    Data(90) = MyGroup.ResendIncludeNotActiveAckedAlarm
                    colPropNames.Add("ResendIncludeNotActiveAckedAlarm")
                    colPropValues.Add(MyGroup.ResendIncludeNotActiveAckedAlarm)
                    ' ResendTimeDelay at 91 ends the email resend run and matches
                    ' SMSResendTimeDelay at 138 and VoiceResendTimeDelay at 178.
                    Data(91) = MyGroup.ResendTimeDelay
                    colPropNames.Add("ResendTimeDelay")
                    colPropValues.Add(MyGroup.ResendTimeDelay)
                    ' EMailSSL at 92 is separate from the EmailSSL3 and TLS flags at 191 to 194.
                    ' Both sets go out, and this method does not reconcile them.
                    Data(92) = MyGroup.EMailSSL
                    colPropNames.Add("EMailSSL")
                    colPropValues.Add(MyGroup.EMailSSL)
                    ' Slots 93 to 98 hold the email value formats, the limit flag and format, and
                    ' the document and comment flags. In the SMS block the matching settings sit
                    ' next to their include flags, for example SMSAlarmValueFormat at 115 right
                    ' after SMSIncludeAlarmValue at 114.
                    Data(93) = MyGroup.EMailAlarmValueFormat
                    colPropNames.Add("EMailAlarmValueFormat")
                    colPropValues.Add(MyGroup.EMailAlarmValueFormat)
                    Data(94) = MyGroup.EMailClearedValueFormat
                    colPropNames.Add("EMailClearedValueFormat")
                    colPropValues.Add(MyGroup.EMailClearedValueFormat)
                    Data(95) = MyGroup.EMailIncludeAlarmLimit
                    colPropNames.Add("EMailIncludeAlarmLimit")
                    colPropValues.Add(MyGroup.EMailIncludeAlarmLimit)
                    Data(96) = MyGroup.EMailAlarmLimitFormat
                    colPropNames.Add("EMailAlarmLimitFormat")
                    colPropValues.Add(MyGroup.EMailAlarmLimitFormat)
                    Data(97) = MyGroup.EMailIncludeDocument
                    colPropNames.Add("EMailIncludeDocument")
                    colPropValues.Add(MyGroup.EMailIncludeDocument)
                    Data(98) = MyGroup.EMailIncludeComment
                    colPropNames.Add("EMailIncludeComment")
                    colPropValues.Add(MyGroup.EMailIncludeComment)
                    ' The SMS block runs from slot 99 to 138. The voice block at 139 to 178 uses
                    ' the same layout, so a voice setting sits 40 slots after its SMS counterpart.
                    ' For example, SMSAlarmValueFormat is 115 and VoiceAlarmValueFormat is 155.
                    Data(99) = MyGroup.SMSAlarms
                    colPropNames.Add("SMSAlarms")
                    colPropValues.Add(MyGroup.SMSAlarms)
                    ' The From and To numbers take 100 and 101, and the To flag and tag take 102
                    ' and 103. The voice block holds the same four at 140 to 143.
                    Data(100) = MyGroup.SMSFromNumber
                    colPropNames.Add("SMSFromNumber")
                    colPropValues.Add(MyGroup.SMSFromNumber)
                    Data(101) = MyGroup.SMSToNumber
                    colPropNames.Add("SMSToNumber")
                    colPropValues.Add(MyGroup.SMSToNumber)
                    Data(102) = MyGroup.UseTagValueForSMSToNumber
                    colPropNames.Add("UseTagValueForSMSToNumber")
                    colPropValues.Add(MyGroup.UseTagValueForSMSToNumber)
                    Data(103) = MyGroup.TagForSMSToNumber
                    colPropNames.Add("TagForSMSToNumber")
                    colPropValues.Add(MyGroup.TagForSMSToNumber)
                    ' The account SID and token at 104 and 105 are one of two sets of SMS account
                    ' fields. The username and API key are at 197 and 198, after the provider at
                    ' 196, and voice splits its fields the same way at 144, 145 and 199 to 201.
                    Data(104) = MyGroup.SMSAccountSID
                    colPropNames.Add("SMSAccountSID")
                    colPropValues.Add(MyGroup.SMSAccountSID)
                    Data(105) = MyGroup.SMSAuthenticationToken
                    colPropNames.Add("SMSAuthenticationToken")
                    colPropValues.Add(MyGroup.SMSAuthenticationToken)
                    ' SMS include flags start 74 slots after the email ones, so SMSIncludeAlarmID
                    ' at 106 matches EMailIncludeAlarmID at 32. That offset holds up to the value
                    ' flag at 114, which matches 40.
                    Data(106) = MyGroup.SMSIncludeAlarmID
                    colPropNames.Add("SMSIncludeAlarmID")
                    colPropValues.Add(MyGroup.SMSIncludeAlarmID)
                    Data(107) = MyGroup.SMSIncludeAlarmType
                    colPropNames.Add("SMSIncludeAlarmType")
                    colPropValues.Add(MyGroup.SMSIncludeAlarmType)
                    Data(108) = MyGroup.SMSIncludeAlarmGroup
                    colPropNames.Add("SMSIncludeAlarmGroup")
                    colPropValues.Add(MyGroup.SMSIncludeAlarmGroup)
                    Data(109) = MyGroup.SMSIncludeAlarmPriority
                    colPropNames.Add("SMSIncludeAlarmPriority")
                    colPropValues.Add(MyGroup.SMSIncludeAlarmPriority)
                    Data(110) = MyGroup.SMSIncludeAlarmText
                    colPropNames.Add("SMSIncludeAlarmText")
                    colPropValues.Add(MyGroup.SMSIncludeAlarmText)
                    Data(111) = MyGroup.SMSIncludeAlarmActiveStatus
                    colPropNames.Add("SMSIncludeAlarmActiveStatus")
                    colPropValues.Add(MyGroup.SMSIncludeAlarmActiveStatus)
                    Data(112) = MyGroup.SMSIncludeAlarmAcknowledgedStatus
                    colPropNames.Add("SMSIncludeAlarmAcknowledgedStatus")
                    colPropValues.Add(MyGroup.SMSIncludeAlarmAcknowledgedStatus)
                    Data(113) = MyGroup.SMSIncludeTimeDelay
                    colPropNames.Add("SMSIncludeTimeDelay")
                    colPropValues.Add(MyGroup.SMSIncludeTimeDelay)
                    Data(114) = MyGroup.SMSIncludeAlarmValue
                    colPropNames.Add("SMSIncludeAlarmValue")
                    colPropValues.Add(MyGroup.SMSIncludeAlarmValue)
                    ' The value format inserted at 115 raises the offset to 75, so
                    ' SMSIncludeClearedValue is 116 against EMailIncludeClearedValue at 41.
                    ' Another format at 117 makes it 76 from the alarm time at 118 onward, for
                    ' example 121 against 45 for the date format.
                    Data(115) = MyGroup.SMSAlarmValueFormat
                    colPropNames.Add("SMSAlarmValueFormat")
                    colPropValues.Add(MyGroup.SMSAlarmValueFormat)
                    Data(116) = MyGroup.SMSIncludeClearedValue
                    colPropNames.Add("SMSIncludeClearedValue")
                    colPropValues.Add(MyGroup.SMSIncludeClearedValue)
                    Data(117) = MyGroup.SMSClearedValueFormat
                    colPropNames.Add("SMSClearedValueFormat")
                    colPropValues.Add(MyGroup.SMSClearedValueFormat)
                    Data(118) = MyGroup.SMSIncludeAlarmTime
                    colPropNames.Add("SMSIncludeAlarmTime")
                    colPropValues.Add(MyGroup.SMSIncludeAlarmTime)
                    Data(119) = MyGroup.SMSIncludeClearedTime
                    colPropNames.Add("SMSIncludeClearedTime")
                    colPropValues.Add(MyGroup.SMSIncludeClearedTime)
                    Data(120) = MyGroup.SMSIncludeAcknowledgedTime
                    colPropNames.Add("SMSIncludeAcknowledgedTime")
                    colPropValues.Add(MyGroup.SMSIncludeAcknowledgedTime)
                    Data(121) = MyGroup.SMSDateAndTimeFormat
                    colPropNames.Add("SMSDateAndTimeFormat")
                    colPropValues.Add(MyGroup.SMSDateAndTimeFormat)
                    ' The limit flag and format at 122 and 123 and the document and comment flags
                    ' at 124 and 125 mirror email slots 95 to 98, but here they sit inside the
                    ' channel block.
                    Data(122) = MyGroup.SMSIncludeAlarmLimit
                    colPropNames.Add("SMSIncludeAlarmLimit")
                    colPropValues.Add(MyGroup.SMSIncludeAlarmLimit)
                    Data(123) = MyGroup.SMSAlarmLimitFormat
                    colPropNames.Add("SMSAlarmLimitFormat")
                    colPropValues.Add(MyGroup.SMSAlarmLimitFormat)
                    Data(124) = MyGroup.SMSIncludeDocument
                    colPropNames.Add("SMSIncludeDocument")
                    colPropValues.Add(MyGroup.SMSIncludeDocument)
                    Data(125) = MyGroup.SMSIncludeComment
                    colPropNames.Add("SMSIncludeComment")
                    colPropValues.Add(MyGroup.SMSIncludeComment)
                    ' The repeat-limit pair for SMS is 126 and 127, the counterpart of email 72
                    ' and 73.
                    Data(126) = MyGroup.SMSDisableSendingMultipleSMS
                    colPropNames.Add("SMSDisableSendingMultipleSMS")
                    colPropValues.Add(MyGroup.SMSDisableSendingMultipleSMS)
                    Data(127) = MyGroup.SMSDisableSendingTimePeriodMinutes
                    colPropNames.Add("SMSDisableSendingTimePeriodMinutes")
                    colPropValues.Add(MyGroup.SMSDisableSendingTimePeriodMinutes)
                    ' Item names at 128 and the date offset at 129 match email 78 and 82. The
                    ' email subject-from-message setting at 79 has no SMS or voice counterpart
                    ' here.
                    Data(128) = MyGroup.SMSIncludeItemNames
                    colPropNames.Add("SMSIncludeItemNames")
                    colPropValues.Add(MyGroup.SMSIncludeItemNames)
                    Data(129) = MyGroup.SMSDateOffset
                    colPropNames.Add("SMSDateOffset")
                    colPropValues.Add(MyGroup.SMSDateOffset)
                    ' SMS resend settings fill 130 to 138. The continuous-resend flag for SMS is
                    ' not in this run but at 188.
                    Data(130) = MyGroup.SMSResend
                    colPropNames.Add("SMSResend")
                    colPropValues.Add(MyGroup.SMSResend)
                    Data(131) = MyGroup.SMSResendToNumber
                    colPropNames.Add("SMSResendToNumber")
                    colPropValues.Add(MyGroup.SMSResendToNumber)
                    Data(132) = MyGroup.UseTagValueForSMSResendToNumber
                    colPropNames.Add("UseTagValueForSMSResendToNumber")
                    colPropValues.Add(MyGroup.UseTagValueForSMSResendToNumber)
                    Data(133) = MyGroup.TagForSMSResendToNumber
                    colPropNames.Add("TagForSMSResendToNumber")
                    colPropValues.Add(MyGroup.TagForSMSResendToNumber)
                    Data(134) = MyGroup.SMSResendIncludeActiveAlarm
                    colPropNames.Add("SMSResendIncludeActiveAlarm")
                    colPropValues.Add(MyGroup.SMSResendIncludeActiveAlarm)
                    Data(135) = MyGroup.SMSResendIncludeNotActiveAlarm
                    colPropNames.Add("SMSResendIncludeNotActiveAlarm")
                    colPropValues.Add(MyGroup.SMSResendIncludeNotActiveAlarm)
                    Data(136) = MyGroup.SMSResendIncludeActiveAckedAlarm
                    colPropNames.Add("SMSResendIncludeActiveAckedAlarm")
                    colPropValues.Add(MyGroup.SMSResendIncludeActiveAckedAlarm)
                    Data(137) = MyGroup.SMSResendIncludeNotActiveAckedAlarm
                    colPropNames.Add("SMSResendIncludeNotActiveAckedAlarm")
                    colPropValues.Add(MyGroup.SMSResendIncludeNotActiveAckedAlarm)
                    Data(138) = MyGroup.SMSResendTimeDelay
                    colPropNames.Add("SMSResendTimeDelay")
                    colPropValues.Add(MyGroup.SMSResendTimeDelay)
                    ' The voice block copies the SMS layout with "Voice" in place of "SMS" in each
                    ' key, even in the middle of names, so SMSDisableSendingMultipleSMS at 126
                    ' becomes VoiceDisableSendingMultipleVoice at 166.
                    Data(139) = MyGroup.VoiceAlarms
                    colPropNames.Add("VoiceAlarms")
                    colPropValues.Add(MyGroup.VoiceAlarms)
                    Data(140) = MyGroup.VoiceFromNumber
                    colPropNames.Add("VoiceFromNumber")
                    colPropValues.Add(MyGroup.VoiceFromNumber)
                    Data(141) = MyGroup.VoiceToNumber
                    colPropNames.Add("VoiceToNumber")
                    colPropValues.Add(MyGroup.VoiceToNumber)
                    Data(142) = MyGroup.UseTagValueForVoiceToNumber
                    colPropNames.Add("UseTagValueForVoiceToNumber")
                    colPropValues.Add(MyGroup.UseTagValueForVoiceToNumber)
                    Data(143) = MyGroup.TagForVoiceToNumber
                    colPropNames.Add("TagForVoiceToNumber")
                    colPropValues.Add(MyGroup.TagForVoiceToNumber)
                    ' The voice account SID and token are 144 and 145, 40 after the SMS pair at
                    ' 104 and 105. The other voice account fields sit at 200 and 201.
                    Data(144) = MyGroup.VoiceAccountSID
                    colPropNames.Add("VoiceAccountSID")
                    colPropValues.Add(MyGroup.VoiceAccountSID)
                    Data(145) = MyGroup.VoiceAuthenticationToken
                    colPropNames.Add("VoiceAuthenticationToken")
                    colPropValues.Add(MyGroup.VoiceAuthenticationToken)
                    Data(146) = MyGroup.VoiceIncludeAlarmID
                    colPropNames.Add("VoiceIncludeAlarmID")
                    colPropValues.Add(MyGroup.VoiceIncludeAlarmID)
                    Data(147) = MyGroup.VoiceIncludeAlarmType
                    colPropNames.Add("VoiceIncludeAlarmType")
                    colPropValues.Add(MyGroup.VoiceIncludeAlarmType)
                    Data(148) = MyGroup.VoiceIncludeAlarmGroup
                    colPropNames.Add("VoiceIncludeAlarmGroup")
                    colPropValues.Add(MyGroup.VoiceIncludeAlarmGroup)
                    Data(149) = MyGroup.VoiceIncludeAlarmPriority
                    colPropNames.Add("VoiceIncludeAlarmPriority")
                    colPropValues.Add(MyGroup.VoiceIncludeAlarmPriority)
                    Data(150) = MyGroup.VoiceIncludeAlarmText
                    colPropNames.Add("VoiceIncludeAlarmText")
                    colPropValues.Add(MyGroup.VoiceIncludeAlarmText)
                    Data(151) = MyGroup.VoiceIncludeAlarmActiveStatus
                    colPropNames.Add("VoiceIncludeAlarmActiveStatus")
                    colPropValues.Add(MyGroup.VoiceIncludeAlarmActiveStatus)
                    Data(152) = MyGroup.VoiceIncludeAlarmAcknowledgedStatus
                    colPropNames.Add("VoiceIncludeAlarmAcknowledgedStatus")
                    colPropValues.Add(MyGroup.VoiceIncludeAlarmAcknowledgedStatus)
                    Data(153) = MyGroup.VoiceIncludeTimeDelay
                    colPropNames.Add("VoiceIncludeTimeDelay")
                    colPropValues.Add(MyGroup.VoiceIncludeTimeDelay)
                    Data(154) = MyGroup.VoiceIncludeAlarmValue
                    colPropNames.Add("VoiceIncludeAlarmValue")
                    colPropValues.Add(MyGroup.VoiceIncludeAlarmValue)
                    Data(155) = MyGroup.VoiceAlarmValueFormat
                    colPropNames.Add("VoiceAlarmValueFormat")
                    colPropValues.Add(MyGroup.VoiceAlarmValueFormat)
                    Data(156) = MyGroup.VoiceIncludeClearedValue
                    colPropNames.Add("VoiceIncludeClearedValue")
                    colPropValues.Add(MyGroup.VoiceIncludeClearedValue)
                    Data(157) = MyGroup.VoiceClearedValueFormat
                    colPropNames.Add("VoiceClearedValueFormat")
                    colPropValues.Add(MyGroup.VoiceClearedValueFormat)
                    Data(158) = MyGroup.VoiceIncludeAlarmTime
                    colPropNames.Add("VoiceIncludeAlarmTime")
                    colPropValues.Add(MyGroup.VoiceIncludeAlarmTime)
                    Data(159) = MyGroup.VoiceIncludeClearedTime
                    colPropNames.Add("VoiceIncludeClearedTime")
                    colPropValues.Add(MyGroup.VoiceIncludeClearedTime)
                    Data(160) = MyGroup.VoiceIncludeAcknowledgedTime
                    colPropNames.Add("VoiceIncludeAcknowledgedTime")
                    colPropValues.Add(MyGroup.VoiceIncludeAcknowledgedTime)
                    Data(161) = MyGroup.VoiceDateAndTimeFormat
                    colPropNames.Add("VoiceDateAndTimeFormat")
                    colPropValues.Add(MyGroup.VoiceDateAndTimeFormat)
                    Data(162) = MyGroup.VoiceIncludeAlarmLimit
                    colPropNames.Add("VoiceIncludeAlarmLimit")
                    colPropValues.Add(MyGroup.VoiceIncludeAlarmLimit)
                    Data(163) = MyGroup.VoiceAlarmLimitFormat
                    colPropNames.Add("VoiceAlarmLimitFormat")
                    colPropValues.Add(MyGroup.VoiceAlarmLimitFormat)
                    Data(164) = MyGroup.VoiceIncludeDocument
                    colPropNames.Add("VoiceIncludeDocument")
                    colPropValues.Add(MyGroup.VoiceIncludeDocument)
                    Data(165) = MyGroup.VoiceIncludeComment
                    colPropNames.Add("VoiceIncludeComment")
                    colPropValues.Add(MyGroup.VoiceIncludeComment)
                    Data(166) = MyGroup.VoiceDisableSendingMultipleVoice
                    colPropNames.Add("VoiceDisableSendingMultipleVoice")
                    colPropValues.Add(MyGroup.VoiceDisableSendingMultipleVoice)
                    Data(167) = MyGroup.VoiceDisableSendingTimePeriodMinutes
                    colPropNames.Add("VoiceDisableSendingTimePeriodMinutes")
                    colPropValues.Add(MyGroup.VoiceDisableSendingTimePeriodMinutes)
                    Data(168) = MyGroup.VoiceIncludeItemNames
                    colPropNames.Add("VoiceIncludeItemNames")
                    colPropValues.Add(MyGroup.VoiceIncludeItemNames)
                    Data(169) = MyGroup.VoiceDateOffset
                    colPropNames.Add("VoiceDateOffset")
                    colPropValues.Add(MyGroup.VoiceDateOffset)
                    ' VoiceResend at 170 is 40 after SMSResend at 130 and 87 after EMailResend at
                    ' 83.
                    Data(170) = MyGroup.VoiceResend
                    colPropNames.Add("VoiceResend")
                    colPropValues.Add(MyGroup.VoiceResend)
                    Data(171) = MyGroup.VoiceResendToNumber
                    colPropNames.Add("VoiceResendToNumber")
                    colPropValues.Add(MyGroup.VoiceResendToNumber)
                    Data(172) = MyGroup.UseTagValueForVoiceResendToNumber
                    colPropNames.Add("UseTagValueForVoiceResendToNumber")
                    colPropValues.Add(MyGroup.UseTagValueForVoiceResendToNumber)
                    Data(173) = MyGroup.TagForVoiceResendToNumber
                    colPropNames.Add("TagForVoiceResendToNumber")
                    colPropValues.Add(MyGroup.TagForVoiceResendToNumber)
                    ' The voice resend state filters at 174 to 177, followed by the delay at 178,
                    ' close the voice block. The next slot, 179, starts the email acknowledge
                    ' settings.
                    Data(174) = MyGroup.VoiceResendIncludeActiveAlarm
                    colPropNames.Add("VoiceResendIncludeActiveAlarm")
                    colPropValues.Add(MyGroup.VoiceResendIncludeActiveAlarm)
                    Data(175) = MyGroup.VoiceResendIncludeNotActiveAlarm
                    colPropNames.Add("VoiceResendIncludeNotActiveAlarm")
                    colPropValues.Add(MyGroup.VoiceResendIncludeNotActiveAlarm)
                    Data(176) = MyGroup.VoiceResendIncludeActiveAckedAlarm
                    colPropNames.Add("VoiceResendIncludeActiveAckedAlarm")
                    colPropValues.Add(MyGroup.VoiceResendIncludeActiveAckedAlarm)
                    Data(177) = MyGroup.VoiceResendIncludeNotActiveAckedAlarm
                    colPropNames.Add("VoiceResendIncludeNotActiveAckedAlarm")
                    colPropValues.Add(MyGroup.VoiceResendIncludeNotActiveAckedAlarm)
                    Data(178) = MyGroup.VoiceResendTimeDelay
                    colPropNames.Add("VoiceResendTimeDelay")
                    colPropValues.Add(MyGroup.VoiceResendTimeDelay)
                    ' Slots 179 to 186 hold the email acknowledge settings, incoming server first
                    ' and the acknowledge security user last. They were placed after the voice
                    ' block, not inside the email block at 24 to 45.
                    Data(179) = MyGroup.EMailEnableAcknowledge
                    colPropNames.Add("EMailEnableAcknowledge")
                    colPropValues.Add(MyGroup.EMailEnableAcknowledge)
                    ' The incoming server, port, username and password at 180 to 183 are separate
                    ' from the outgoing server at 27, the port at 56 and the credentials at 29 and
                    ' 30.
                    Data(180) = MyGroup.EMailIncomingMailServer
                    colPropNames.Add("EMailIncomingMailServer")
                    colPropValues.Add(MyGroup.EMailIncomingMailServer)
                    Data(181) = MyGroup.EMailIncomingPortNumber
                    colPropNames.Add("EMailIncomingPortNumber")
                    colPropValues.Add(MyGroup.EMailIncomingPortNumber)
                    Data(182) = MyGroup.EMailIncomingUsername
                    colPropNames.Add("EMailIncomingUsername")
                    colPropValues.Add(MyGroup.EMailIncomingUsername)
                    Data(183) = MyGroup.EMailIncomingPassword
                    colPropNames.Add("EMailIncomingPassword")
                    colPropValues.Add(MyGroup.EMailIncomingPassword)
                    ' Slot 184 holds the required response setting, and 185 and 186 hold the
                    ' acknowledge security user name and password, which are list entries 184 and
                    ' 185.
                    Data(184) = MyGroup.EMailRequiredResponseToAcknowledge
                    colPropNames.Add("EMailRequiredResponseToAcknowledge")
                    colPropValues.Add(MyGroup.EMailRequiredResponseToAcknowledge)
                    Data(185) = MyGroup.EMailAcknowledgeSecurityUserName
                    colPropNames.Add("EMailAcknowledgeSecurityUserName")
                    colPropValues.Add(MyGroup.EMailAcknowledgeSecurityUserName)
                    Data(186) = MyGroup.EMailAcknowledgeSecurityPassword
                    colPropNames.Add("EMailAcknowledgeSecurityPassword")
                    colPropValues.Add(MyGroup.EMailAcknowledgeSecurityPassword)
                    ' Slots 187 to 189 hold the continuous-resend flags for email, SMS and voice,
                    ' in that order.
                    Data(187) = MyGroup.EMailResendContinuously
                    colPropNames.Add("EMailResendContinuously")
                    colPropValues.Add(MyGroup.EMailResendContinuously)
                    ' Each channel's continuous flag is kept apart from its resend run: email
                    ' resend ends at 91, SMS at 138 and voice at 178, yet the three flags sit
                    ' together at 187 to 189. The webhook settings instead keep their continuous
                    ' flag at 208, inside their own resend run.
                    Data(188) = MyGroup.SMSResendContinuously
                    colPropNames.Add("SMSResendContinuously")
                    colPropValues.Add(MyGroup.SMSResendContinuously)
                    Data(189) = MyGroup.VoiceResendContinuously
                    colPropNames.Add("VoiceResendContinuously")
                    colPropValues.Add(MyGroup.VoiceResendContinuously)
                    ' The name goes in before the Select. The list pairing then holds only if the
                    ' matching Case adds exactly one value; every setting after this one depends
                    ' on that.
                    colPropNames.Add("VoiceLanguage")
                    ' The positional array gets the language as its member-name text. The property
                    ' list gets the ClassOASProperties enum value instead, so the two outputs
                    ' carry different types for this setting.
                    Data(190) = MyGroup.VoiceLanguage.ToString
                    ' Each member of the group's VoiceLanguages is mapped onto
                    ' ClassOASProperties.VoiceLanguages by member name. The two enums are tied by
                    ' name here, not by numeric value, so a language added to one needs a matching
                    ' Case and member on the other side.
                    Select Case MyGroup.VoiceLanguage
                        ' Case clauses are tested top to bottom, and only the first equal one
                        ' runs. The order of the Cases would therefore matter only if two
                        ' VoiceLanguages members shared a value. VoiceLanguage is list entry 189
                        ' and Data(190).
                        Case VoiceLanguages.DefaultVoice
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.DefaultVoice)
                        Case VoiceLanguages.Catalan_Spain
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Catalan_Spain)
                        Case VoiceLanguages.Chinese_Mandarin
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Chinese_Mandarin)
                        Case VoiceLanguages.Chinese_Cantonese
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Chinese_Cantonese)
                        Case VoiceLanguages.Chinese_Taiwanese_Mandarin
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Chinese_Taiwanese_Mandarin)
                        Case VoiceLanguages.Danish_Denmark
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Danish_Denmark)
                        Case VoiceLanguages.Dutch_Netherlands
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Dutch_Netherlands)
                        Case VoiceLanguages.English_Australia
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.English_Australia)
                        Case VoiceLanguages.English_Canada
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.English_Canada)
                        Case VoiceLanguages.English_India
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.English_India)
                        Case VoiceLanguages.English_UK
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.English_UK)
                        Case VoiceLanguages.English_US
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.English_US)
                        Case VoiceLanguages.Finnish_Finland
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Finnish_Finland)
                        Case VoiceLanguages.French_Canada
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.French_Canada)
                        Case VoiceLanguages.French_France
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.French_France)
                        Case VoiceLanguages.German_Germany
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.German_Germany)
                        Case VoiceLanguages.Italian_Italy
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Italian_Italy)
                        Case VoiceLanguages.Japanese_Japan
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Japanese_Japan)
                        Case VoiceLanguages.Korean_Korea
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Korean_Korea)
                        Case VoiceLanguages.Norwegian_Norway
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Norwegian_Norway)
                        Case VoiceLanguages.Polish_Poland
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Polish_Poland)
                        Case VoiceLanguages.Portuguese_Brazil
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Portuguese_Brazil)
                        Case VoiceLanguages.Portuguese_Portugal
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Portuguese_Portugal)
                        Case VoiceLanguages.Russian_Russia
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Russian_Russia)
                        Case VoiceLanguages.Spanish_Mexico
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Spanish_Mexico)
                        Case VoiceLanguages.Spanish_Spain
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Spanish_Spain)
                        Case VoiceLanguages.Swedish_Sweden
                            ' Swedish_Sweden is the last of the 27 Cases. Whichever Case matches,
                            ' the value added is a ClassOASProperties.VoiceLanguages member, not a
                            ' member of the group's own enum type.
                            colPropValues.Add(ClassOASProperties.VoiceLanguages.Swedish_Sweden)
                    End Select
                    ' Slots 191 to 195 hold the mail protocol flags and the alternate connection
                    ' setting, one slot each.
                    Data(191) = MyGroup.EmailSSL3
                    ' The keys from here to EmailTLS12 at 194 use the Email spelling, unlike
                    ' EMailSSL at 92.
                    colPropNames.Add("EmailSSL3")
                    colPropValues.Add(MyGroup.EmailSSL3)
                    Data(192) = MyGroup.EmailTLS
                    colPropNames.Add("EmailTLS")
                    colPropValues.Add(MyGroup.EmailTLS)
                    Data(193) = MyGroup.EmailTLS11
                    colPropNames.Add("EmailTLS11")
                    colPropValues.Add(MyGroup.EmailTLS11)
                    Data(194) = MyGroup.EmailTLS12
                    colPropNames.Add("EmailTLS12")
                    colPropValues.Add(MyGroup.EmailTLS12)
                    Data(195) = MyGroup.AlternateMailConnection
                    colPropNames.Add("AlternateMailConnection")
                    colPropValues.Add(MyGroup.AlternateMailConnection)
                    ' As with the voice language, the positional array gets the provider's text
                    ' form. The property list gets the SMSProvider value itself.
                    Data(196) = MyGroup.SMSProvider.ToString
                    ' SMSProvider is list entry 195 and Data(196).
                    colPropNames.Add("SMSProvider")
                    colPropValues.Add(MyGroup.SMSProvider)
                    ' The SMS username and API key at 197 and 198 follow the provider at 196.
                    ' Voice mirrors this three-slot run at 199 to 201.
                    Data(197) = MyGroup.SMSAccountUsername
                    colPropNames.Add("SMSAccountUsername")
                    colPropValues.Add(MyGroup.SMSAccountUsername)
                    Data(198) = MyGroup.SMSAccountAPIKey
                    colPropNames.Add("SMSAccountAPIKey")
                    colPropValues.Add(MyGroup.SMSAccountAPIKey)
                    ' The voice provider follows the same split as the SMS provider: text in
                    ' Data(199), the value itself in the property list.
                    Data(199) = MyGroup.VoiceProvider.ToString
                    colPropNames.Add("VoiceProvider")
                    colPropValues.Add(MyGroup.VoiceProvider)
                    ' VoiceAccountUsername at 200 is 3 after SMSAccountUsername at 197, not 40 as
                    ' in the main voice block, because these settings come after both channel
                    ' blocks.
                    Data(200) = MyGroup.VoiceAccountUsername
                    colPropNames.Add("VoiceAccountUsername")
                    colPropValues.Add(MyGroup.VoiceAccountUsername)
                    Data(201) = MyGroup.VoiceAccountAPIKey
                    colPropNames.Add("VoiceAccountAPIKey")
                    colPropValues.Add(MyGroup.VoiceAccountAPIKey)
                    ' The webhook settings fill slots 202 to 211. Slot 211 is the last one
                    ' written, which is why the parameter-type table needs at least 212 rows.
                    Data(202) = MyGroup.WebhookAlarms
                    colPropNames.Add("WebhookAlarms")
                    colPropValues.Add(MyGroup.WebhookAlarms)
                    ' The title and endpoints at 203 and 204 follow WebhookAlarms at 202, the same
                    ' leading position that EMailAlarms, SMSAlarms and VoiceAlarms hold in their
                    ' blocks. The endpoints go out in whatever form the group holds them.
                    Data(203) = MyGroup.WebhookTitle
                    colPropNames.Add("WebhookTitle")
                    colPropValues.Add(MyGroup.WebhookTitle)
                    Data(204) = MyGroup.WebhookEndpoints
                    colPropNames.Add("WebhookEndpoints")
                    colPropValues.Add(MyGroup.WebhookEndpoints)
                    ' The webhook repeat-limit pair at 205 and 206 matches email 72 and 73 in both
                    ' order and key pattern, apart from the channel word.
                    Data(205) = MyGroup.WebhookDisableSendingMultiple
                    colPropNames.Add("WebhookDisableSendingMultiple")
                    colPropValues.Add(MyGroup.WebhookDisableSendingMultiple)
                    Data(206) = MyGroup.WebhookDisableSendingTimePeriodMinutes
                    colPropNames.Add("WebhookDisableSendingTimePeriodMinutes")
                    colPropValues.Add(MyGroup.WebhookDisableSendingTimePeriodMinutes)
                    ' The webhook resend run is shorter than the others: resend flag at 207,
                    ' continuous flag at 208 and delay at 209, with no resend address and no state
                    ' filters.
                    Data(207) = MyGroup.WebhookResend
                    colPropNames.Add("WebhookResend")
                    colPropValues.Add(MyGroup.WebhookResend)
                    Data(208) = MyGroup.WebhookResendContinuously
                    colPropNames.Add("WebhookResendContinuously")
                    colPropValues.Add(MyGroup.WebhookResendContinuously)
                    Data(209) = MyGroup.WebhookResendTimeDelay
                    colPropNames.Add("WebhookResendTimeDelay")
                    colPropValues.Add(MyGroup.WebhookResendTimeDelay)
                    ' The acknowledge flag at 210 corresponds by name to EMailEnableAcknowledge at
                    ' 179. Slot 211 is list entry 210, the last entry in both lists.
                    Data(210) = MyGroup.WebhookEnableAcknowledge
                    colPropNames.Add("WebhookEnableAcknowledge")
                    colPropValues.Add(MyGroup.WebhookEnableAcknowledge)
                    Data(211) = MyGroup.WebhookAckBaseUrl
                    colPropNames.Add("WebhookAckBaseUrl")
                    colPropValues.Add(MyGroup.WebhookAckBaseUrl)
                    ' The status is set before the version branch, so both output forms report
                    ' success with the same marker.
                    Params(0) = "Success"
                    ' A Version of 2 or higher gets the named property list. Any lower value,
                    ' including 0 or a negative number, gets the positional Data array, whose
                    ' meaning rests entirely on slot numbers.
                    If Version >= 2 Then
                        ' MyProperties is made only to call ConvertPropertiesToArray, and colProps
                        ' is rebuilt from the two lists on every call.
                        Dim MyProperties As New ClassOASProperties
                        Dim colProps As New List(Of ClassProperty)
                        ' The loop bound comes from the names list. With every setting added once,
                        ' colPropNames.Count is 211, so i runs from 0 to 210 and reads the value
                        ' at the same i.
                        For i As Integer = 0 To colPropNames.Count - 1
                            Dim MyProp As New ClassProperty
                            ' Every name is a string literal, so CStr only narrows the Object back
                            ' to String.
                            MyProp.PropName = CStr(colPropNames(i))
                            ' PropValue gets the list value as is, so the three enum-based
                            ' settings reach the conversion as enum values rather than as the text
                            ' held in Data.
                            MyProp.PropValue = colPropValues(i)
                            ' colProps keeps the Add order, from Name first to WebhookAckBaseUrl
                            ' last, so the order given to the conversion matches the slot order of
                            ' Data shifted by one.
                            colProps.Add(MyProp)
                        Next
                        ' ConvertPropertiesVersion and UseProtobuf are passed through unchanged
                        ' and decide the serialized form. An exception thrown during conversion
                        ' reaches the Catch below. The caller then gets the generic error, even
                        ' though the group was found and read.
                        Params(1) = MyProperties.ConvertPropertiesToArray(colProps, ConvertPropertiesVersion, UseProtobuf)
                    Else
                        ' The same Data array is returned with slot 0 included, so an older client
                        ' sees "Success" both in Params(0) and in Data(0).
                        Params(1) = Data
                    End If
                    ' Params and Data are new arrays on every call, so one caller changing its
                    ' reply does not touch another caller's reply or the collection.
                    Return Params
                Else
                    ' A missing name is not treated as an exception. It is logged only when
                    ' m_LogErrors is on, and the returned message does not repeat the name.
                    If OASLogs.m_LogErrors Then OASLogs.LogError("GetAlarmNotification_Parameter_Values: Alarm Notification Group does not exist Name: " & Name)
                    Params(0) = "Error"
                    ' This message is returned the same way whatever the Version, so a Version 2
                    ' caller receives plain text in slot 1 here, not converted properties.
                    Params(1) = "Cannot Obtain Alarm Notification Parameters, Group does not exist"
                    Return Params
                End If
            End SyncLock
        Catch ex As Exception
            ' Every failure inside the Try ends here: a cast error, a Data array that is too
            ' short, or a conversion failure. Only ex.Message is logged, and only when m_LogErrors
            ' is on. The caller gets fixed text without the detail.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetAlarmNotification_Parameter_Values: Main Exception: " & ex.Message)
            ' If the exception came from ConvertPropertiesToArray, Params(0) already holds
            ' "Success". These two stores overwrite both slots, so the caller does not receive a
            ' success marker alongside a failure.
            Params(0) = "Error"
            Params(1) = "Error obtaining Alarm Notification Parameter Value"
            ' By this point the lock has been released, and any partly built Data array or
            ' property list is dropped. Only the fixed error pair leaves the method.
            Return Params
        End Try
    End Function

End Class
