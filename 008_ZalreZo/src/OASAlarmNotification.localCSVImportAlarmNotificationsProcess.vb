' Imports alarm notification group settings from delimited text, one group per data row, into the
' shared AlarmNotifications.colNotifications collection. The header row fixes the delimiter and
' maps each recognised column name to its position. It then builds a fixed list of parameter names
' with a parallel value array that every data row reuses. Each data row is parsed with quote
' handling and checked against the header's field count. If its name is not yet a key of the
' collection, the group is created through SecureAddAlarmNotification, and then all its values go
' out in one SecureSetAlarmNotification_Parameter_Values call. Lookups in the collection are made
' under a lock on it, and failed row numbers and the added and updated counts form the two-element
' result.
Partial Friend Class OASAlarmNotification

#Region "Import Export Functions"
    ''' <summary>
    ''' Imports notification group settings from delimited text lines. The first element must be the
    ''' header row and every later element is one data row. The result always has two elements: a
    ''' status of "Success" or "Error", then a message with the counts of groups added and updated.
    ''' If an exception escapes, it is only logged and the function returns Nothing, because no
    ''' value has been assigned to the function name on that path. Rows applied before the exception
    ''' stay applied.
    ''' </summary>
    Friend Shared Function localCSVImportAlarmNotificationsProcess(NotificationStrings As String()) As String()

        ' Two slots: index 0 holds the status and index 1 holds the message.
        Dim Results(1) As String

        ' Every step below runs inside this Try, header parsing included. An exception at any
        ' point therefore skips the result assembly at the end, and the Catch is the last code to
        ' run.
        Try
            ' This starting text never reaches the caller. It is replaced by the real counts
            ' before either result is built.
            Dim cAlarmNotificationGroupCount As String = "? Alarm Notification Groups Imported Successfully"

            ' Comma-separated list of data row numbers that were not imported. An empty string
            ' means every row succeeded.
            Dim colErrors As String = ""
            ' An empty value means the header has not been read yet, so the first element of
            ' NotificationStrings is treated as the header.
            Dim strHeader As String = ""

            ' Receives each element of NotificationStrings in turn from the For Each below,
            ' starting with the header.
            Dim strLine As String
            ' Fields of the current data row after quote-aware parsing. It is reset to an empty
            ' array at the start of each row and grows by one slot for each field pushed.
            Dim Notification() As String
            ' The number of fields in the header. Every data row is checked against it.
            Dim cParamCount As Integer = 0
            ' Field count of the current data row. It is compared with cParamCount to accept or
            ' reject the row.
            Dim gParamCount As Integer = 0

            ' Counts rows whose group was absent before the row and present after the add call. It
            ' is reported first in the message.
            Dim AlarmNotificationAdded As Integer = 0
            ' True only when the current row created its group, which keeps that group out of the
            ' updated count.
            Dim bNotificationfound As Boolean
            ' Counts rows whose group already existed and whose values were sent. A file that
            ' names one existing group in three rows adds 3 here.
            Dim AlarmNotificationGroupUpdated As Integer = 0
            ' Position of the header field being matched. It lines up with the Notification index
            ' for the same column on every data row.
            Dim ColumnCount As Integer
            ' The data row number used in error messages. The header is not counted.
            Dim LCount As Integer = 0

            ' True once the row's group is known to exist, either before the row or after the add
            ' call. Only then are the row's values sent.
            Dim bField As Boolean
            ' The trimmed name cell of the current row. It is the key checked in colNotifications,
            ' the name given to the add call and the group named in the set call.
            Dim strval As String

            'config
            Dim Param_Name As Integer = -1
            ' Each Param_ variable holds the zero-based position of its column in the header, or
            ' -1 when the header lacks that column.
            Dim Param_NetworkNodes As Integer = -1
            ' The four alarm-state filters, from Include Active Alarm to Include Not Active Acked
            ' Alarm, are passed on as cell text.
            Dim Param_IncludeActiveAlarm As Integer = -1
            Dim Param_IncludeNotActiveAlarm As Integer = -1
            Dim Param_IncludeActiveAckedAlarm As Integer = -1
            Dim Param_IncludeNotActiveAckedAlarm As Integer = -1
            ' The alarm source and alarm kind filters, down to Include Operator Events, are
            ' likewise passed on as text with no conversion.
            Dim Param_IncludeSystemAlarm As Integer = -1
            Dim Param_IncludeOPCAlarm As Integer = -1
            Dim Param_IncludeTagClientAlarm As Integer = -1
            Dim Param_IncludeHighHighAlarm As Integer = -1
            Dim Param_IncludeHighAlarm As Integer = -1
            Dim Param_IncludeLowAlarm As Integer = -1
            Dim Param_IncludeLowLowAlarm As Integer = -1
            Dim Param_IncludeDigitalAlarm As Integer = -1
            Dim Param_IncludeROCAlarm As Integer = -1
            Dim Param_IncludeTagEvents As Integer = -1
            Dim Param_IncludeOperatorEvents As Integer = -1
            ' Min Priority and Max Priority are the only columns whose cells go through
            ' Convert.ToInt32. A non-integer cell in either stops the whole import.
            Dim Param_MinPriority As Integer = -1
            Dim Param_MaxPriority As Integer = -1
            ' Alarm Groups and Network Nodes are the two columns whose cells are split on
            ' semicolons into String arrays rather than sent as text.
            Dim Param_AlarmGroups As Integer = -1
            Dim Param_NotificationActive As Integer = -1
            ' The webhook columns. Webhook Disable Sending Time Period Minutes is parsed to
            ' Integer and Webhook Resend Time Delay to Double, while the other webhook cells are
            ' sent as text.
            Dim Param_WebhookAlarms As Integer = -1
            Dim Param_WebhookTitle As Integer = -1
            Dim Param_WebhookDisableSendingMultiple As Integer = -1
            Dim Param_WebhookDisableSendingTimePeriodMinutes As Integer = -1
            Dim Param_WebhookResend As Integer = -1
            Dim Param_WebhookResendContinuously As Integer = -1
            Dim Param_WebhookResendTimeDelay As Integer = -1
            Dim Param_WebhookEnableAcknowledge As Integer = -1
            Dim Param_WebhookAckBaseUrl As Integer = -1
            ' The activation pair is a flag column and a tag column. Both are optional and both
            ' are sent as text.
            Dim Param_UseTagValueToActivateNotification As Integer = -1
            Dim Param_TagForActivateNotification As Integer = -1
            ' Email settings from here on are all sent as text, port numbers and time periods
            ' included. No checking of their content happens in this function.
            Dim Param_EMailAlarms As Integer = -1
            Dim Param_EMailFromAddress As Integer = -1
            Dim Param_EMailToAddress As Integer = -1
            Dim Param_UseTagValueForEMailToAddress As Integer = -1
            Dim Param_TagForEMailToAddress As Integer = -1
            Dim Param_EMailOutgoingMailServer As Integer = -1
            Dim Param_EMailUseCredentials As Integer = -1
            Dim Param_EMailOutgoingPortNumber As Integer = -1
            Dim Param_EMailUsername As Integer = -1
            Dim Param_EMailPassword As Integer = -1
            Dim Param_EmailSubject As Integer = -1
            Dim Param_EMailSubjectFromAlarmMessage As Integer = -1
            Dim Param_EMailIncludeAlarmID As Integer = -1
            Dim Param_EMailIncludeAlarmType As Integer = -1
            Dim Param_EMailIncludeAlarmGroup As Integer = -1
            Dim Param_EMailIncludeAlarmPriority As Integer = -1
            Dim Param_EMailIncludeAlarmText As Integer = -1
            Dim Param_EMailIncludeAlarmActiveStatus As Integer = -1
            Dim Param_EMailIncludeAlarmAcknowledgedStatus As Integer = -1
            Dim Param_EMailIncludeTimeDelay As Integer = -1
            Dim Param_EMailIncludeAlarmValue As Integer = -1
            Dim Param_EMailAlarmValueFormat As Integer = -1
            Dim Param_EMailIncludeClearedValue As Integer = -1
            Dim Param_EMailClearedValueFormat As Integer = -1
            Dim Param_EMailIncludeAlarmTime As Integer = -1
            Dim Param_EMailIncludeClearedTime As Integer = -1
            Dim Param_EMailIncludeAcknowledgedTime As Integer = -1
            Dim Param_EMailDateAndTimeFormat As Integer = -1
            Dim Param_EMailDisableSendingMultipleEMails As Integer = -1
            Dim Param_EMailDisableSendingTimePeriodMinutes As Integer = -1
            Dim Param_EMailIncludeAlarmLimit As Integer = -1
            Dim Param_EMailAlarmLimitFormat As Integer = -1
            Dim Param_EMailIncludeDocument As Integer = -1
            Dim Param_EMailIncludeComment As Integer = -1
            Dim Param_EMailIncludeItemNames As Integer = -1
            Dim Param_EMailEnableAcknowledge As Integer = -1
            Dim Param_EMailIncomingMailServer As Integer = -1
            Dim Param_EMailIncomingPortNumber As Integer = -1
            Dim Param_EMailIncomingUsername As Integer = -1
            Dim Param_EMailIncomingPassword As Integer = -1
            Dim Param_EMailRequiredResponseToAcknowledge As Integer = -1
            Dim Param_EMailAcknowledgeSecurityUsername As Integer = -1
            Dim Param_EMailAcknowledgeSecurityPassword As Integer = -1
            ' In this stretch each UseTagValueFor position is filled by a header that starts with
            ' Enable Tag For, not Use Tag Value For. Each one is followed by its TagFor position.
            Dim Param_UseTagValueForActiveAlarms As Integer = -1
            Dim Param_TagForActiveAlarms As Integer = -1
            Dim Param_UseTagValueForActiveNotAckedAlarms As Integer = -1
            Dim Param_TagForActiveNotAckedAlarms As Integer = -1
            Dim Param_UseTagValueForActiveAckedAlarms As Integer = -1
            Dim Param_TagForActiveAckedAlarms As Integer = -1
            Dim Param_UseTagValueForNotActiveNotAckedAlarms As Integer = -1
            Dim Param_TagForNotActiveNotAckedAlarms As Integer = -1
            Dim Param_UseTagValueForNotActiveAckedAlarms As Integer = -1
            Dim Param_TagForNotActiveAckedAlarms As Integer = -1
            Dim Param_UseTagValueForActiveAlarmsCount As Integer = -1
            Dim Param_TagForActiveAlarmsCount As Integer = -1
            Dim Param_UseTagValueForActiveNotAckedAlarmsCount As Integer = -1
            Dim Param_TagForActiveNotAckedAlarmsCount As Integer = -1
            Dim Param_UseTagValueForActiveAckedAlarmsCount As Integer = -1
            Dim Param_TagForActiveAckedAlarmsCount As Integer = -1
            Dim Param_UseTagValueForNotActiveNotAckedAlarmsCount As Integer = -1
            Dim Param_TagForNotActiveNotAckedAlarmsCount As Integer = -1
            Dim Param_UseTagValueForNotActiveAckedAlarmsCount As Integer = -1
            Dim Param_TagForNotActiveAckedAlarmsCount As Integer = -1
            Dim Param_UseTagValueForNumberOfActiveAlarmsInPeriod As Integer = -1
            Dim Param_TagForNumberOfActiveAlarmsInPeriod As Integer = -1
            Dim Param_TimePeriodForNumberOfActiveAlarms As Integer = -1
            Dim Param_StoreNumberOfActiveAlarmsInPeriod As Integer = -1
            Dim Param_FolderPathForNumberOfActiveAlarmsInPeriod As Integer = -1
            ' EMail CC Address is declared among the period settings, and its parameter slot is
            ' also assigned there, after the folder path. Its header case, however, sits next to
            ' EMail To Address.
            Dim Param_EMailCCAddress As Integer = -1
            Dim Param_UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod As Integer = -1
            Dim Param_TagForNumberOfAlarmsStillActiveMoreThanPeriod As Integer = -1
            Dim Param_TimePeriodForNumberOfAlarmsStillActive As Integer = -1
            ' EMail Date Offset is handled apart from the other EMail formatting columns. Its slot
            ' comes after the still-active period settings.
            Dim Param_EMailDateOffset As Integer = -1
            ' The five secure-connection columns. Each header is matched on its own text, and each
            ' cell is passed on as text.
            Dim Param_EmailSSL As Integer = -1
            Dim Param_EmailSSL3 As Integer = -1
            Dim Param_EmailTLS As Integer = -1
            Dim Param_EmailTLS11 As Integer = -1
            Dim Param_EmailTLS12 As Integer = -1
            Dim Param_AlternateMailConnection As Integer = -1
            ' Email resend settings. The Resend Include and Resend Time Delay headers carry no
            ' EMail prefix, unlike their SMS and Voice counterparts.
            Dim Param_EMailResend As Integer = -1
            Dim Param_EMailResendContinuously As Integer = -1
            Dim Param_EMailResendToAddress As Integer = -1
            Dim Param_UseTagValueForEMailResendToAddress As Integer = -1
            Dim Param_TagForEMailResendToAddress As Integer = -1
            Dim Param_ResendIncludeActiveAlarm As Integer = -1
            Dim Param_ResendIncludeNotActiveAlarm As Integer = -1
            Dim Param_ResendIncludeActiveAckedAlarm As Integer = -1
            Dim Param_ResendIncludeNotActiveAckedAlarm As Integer = -1
            Dim Param_ResendTimeDelay As Integer = -1
            ' The SMS columns are all sent as text, including the resend delay and the disable
            ' period, which the webhook set converts to numbers.
            Dim Param_SMSAlarms As Integer = -1
            Dim Param_SMSProvider As Integer = -1
            Dim Param_SMSFromNumber As Integer = -1
            Dim Param_SMSToNumber As Integer = -1
            Dim Param_UseTagValueForSMSToNumber As Integer = -1
            Dim Param_TagForSMSToNumber As Integer = -1
            Dim Param_SMSAccountUsername As Integer = -1
            Dim Param_SMSAccountAPIKey As Integer = -1
            Dim Param_SMSAccountSID As Integer = -1
            Dim Param_SMSAuthenticationToken As Integer = -1
            Dim Param_SMSIncludeAlarmID As Integer = -1
            Dim Param_SMSIncludeAlarmType As Integer = -1
            Dim Param_SMSIncludeAlarmGroup As Integer = -1
            Dim Param_SMSIncludeAlarmPriority As Integer = -1
            Dim Param_SMSIncludeAlarmText As Integer = -1
            Dim Param_SMSIncludeAlarmActiveStatus As Integer = -1
            Dim Param_SMSIncludeAlarmAcknowledgedStatus As Integer = -1
            Dim Param_SMSIncludeTimeDelay As Integer = -1
            Dim Param_SMSIncludeAlarmValue As Integer = -1
            Dim Param_SMSAlarmValueFormat As Integer = -1
            Dim Param_SMSIncludeClearedValue As Integer = -1
            Dim Param_SMSClearedValueFormat As Integer = -1
            Dim Param_SMSIncludeAlarmTime As Integer = -1
            Dim Param_SMSIncludeClearedTime As Integer = -1
            Dim Param_SMSIncludeAcknowledgedTime As Integer = -1
            Dim Param_SMSDateAndTimeFormat As Integer = -1
            Dim Param_SMSIncludeAlarmLimit As Integer = -1
            Dim Param_SMSAlarmLimitFormat As Integer = -1
            Dim Param_SMSIncludeDocument As Integer = -1
            Dim Param_SMSIncludeComment As Integer = -1
            Dim Param_SMSDisableSendingMultipleSMS As Integer = -1
            Dim Param_SMSDisableSendingTimePeriodMinutes As Integer = -1
            Dim Param_SMSIncludeItemNames As Integer = -1
            Dim Param_SMSDateOffset As Integer = -1
            Dim Param_SMSResend As Integer = -1
            Dim Param_SMSResendContinuously As Integer = -1
            Dim Param_SMSResendToNumber As Integer = -1
            Dim Param_UseTagValueForSMSResendToNumber As Integer = -1
            Dim Param_TagForSMSResendToNumber As Integer = -1
            Dim Param_SMSResendIncludeActiveAlarm As Integer = -1
            Dim Param_SMSResendIncludeNotActiveAlarm As Integer = -1
            Dim Param_SMSResendIncludeActiveAckedAlarm As Integer = -1
            Dim Param_SMSResendIncludeNotActiveAckedAlarm As Integer = -1
            Dim Param_SMSResendTimeDelay As Integer = -1
            ' The Voice columns follow the SMS set and add Voice Language. All of them are sent as
            ' text.
            Dim Param_VoiceAlarms As Integer = -1
            Dim Param_VoiceProvider As Integer = -1
            Dim Param_VoiceFromNumber As Integer = -1
            Dim Param_VoiceToNumber As Integer = -1
            Dim Param_UseTagValueForVoiceToNumber As Integer = -1
            Dim Param_TagForVoiceToNumber As Integer = -1
            Dim Param_VoiceAccountUsername As Integer = -1
            Dim Param_VoiceAccountAPIKey As Integer = -1
            Dim Param_VoiceLanguage As Integer = -1
            Dim Param_VoiceAccountSID As Integer = -1
            Dim Param_VoiceAuthenticationToken As Integer = -1
            Dim Param_VoiceIncludeAlarmID As Integer = -1
            Dim Param_VoiceIncludeAlarmType As Integer = -1
            Dim Param_VoiceIncludeAlarmGroup As Integer = -1
            Dim Param_VoiceIncludeAlarmPriority As Integer = -1
            Dim Param_VoiceIncludeAlarmText As Integer = -1
            Dim Param_VoiceIncludeAlarmActiveStatus As Integer = -1
            Dim Param_VoiceIncludeAlarmAcknowledgedStatus As Integer = -1
            Dim Param_VoiceIncludeTimeDelay As Integer = -1
            Dim Param_VoiceIncludeAlarmValue As Integer = -1
            Dim Param_VoiceAlarmValueFormat As Integer = -1
            Dim Param_VoiceIncludeClearedValue As Integer = -1
            Dim Param_VoiceClearedValueFormat As Integer = -1
            Dim Param_VoiceIncludeAlarmTime As Integer = -1
            Dim Param_VoiceIncludeClearedTime As Integer = -1
            Dim Param_VoiceIncludeAcknowledgedTime As Integer = -1
            Dim Param_VoiceDateAndTimeFormat As Integer = -1
            Dim Param_VoiceIncludeAlarmLimit As Integer = -1
            Dim Param_VoiceAlarmLimitFormat As Integer = -1
            Dim Param_VoiceIncludeDocument As Integer = -1
            Dim Param_VoiceIncludeComment As Integer = -1
            Dim Param_VoiceDisableSendingMultipleVoice As Integer = -1
            Dim Param_VoiceDisableSendingTimePeriodMinutes As Integer = -1
            Dim Param_VoiceIncludeItemNames As Integer = -1
            Dim Param_VoiceDateOffset As Integer = -1
            Dim Param_VoiceResend As Integer = -1
            Dim Param_VoiceResendContinuously As Integer = -1
            Dim Param_VoiceResendToNumber As Integer = -1
            Dim Param_UseTagValueForVoiceResendToNumber As Integer = -1
            Dim Param_TagForVoiceResendToNumber As Integer = -1
            Dim Param_VoiceResendIncludeActiveAlarm As Integer = -1
            Dim Param_VoiceResendIncludeNotActiveAlarm As Integer = -1
            Dim Param_VoiceResendIncludeActiveAckedAlarm As Integer = -1
            Dim Param_VoiceResendIncludeNotActiveAckedAlarm As Integer = -1
            Dim Param_VoiceResendTimeDelay As Integer = -1

            ' Each _Index variable holds the slot of the parameter in GParamList and GParamvalues,
            ' or -1 when the column is absent. These slots are not the header positions.
            Dim Param_Name_Index As Integer = -1
            ' Their declaration order plays no part in slot numbering. Slots are given out in the
            ' order of the build blocks that follow the header match.
            Dim Param_NetworkNodes_Index As Integer = -1
            Dim Param_IncludeActiveAlarm_Index As Integer = -1
            Dim Param_IncludeNotActiveAlarm_Index As Integer = -1
            Dim Param_IncludeActiveAckedAlarm_Index As Integer = -1
            Dim Param_IncludeNotActiveAckedAlarm_Index As Integer = -1
            Dim Param_IncludeSystemAlarm_Index As Integer = -1
            Dim Param_IncludeOPCAlarm_Index As Integer = -1
            Dim Param_IncludeTagClientAlarm_Index As Integer = -1
            Dim Param_IncludeHighHighAlarm_Index As Integer = -1
            Dim Param_IncludeHighAlarm_Index As Integer = -1
            Dim Param_IncludeLowAlarm_Index As Integer = -1
            Dim Param_IncludeLowLowAlarm_Index As Integer = -1
            Dim Param_IncludeDigitalAlarm_Index As Integer = -1
            Dim Param_IncludeROCAlarm_Index As Integer = -1
            Dim Param_IncludeTagEvents_Index As Integer = -1
            Dim Param_IncludeOperatorEvents_Index As Integer = -1
            Dim Param_MinPriority_Index As Integer = -1
            Dim Param_MaxPriority_Index As Integer = -1
            Dim Param_AlarmGroups_Index As Integer = -1
            Dim Param_WebhookAlarms_Index As Integer = -1
            Dim Param_WebhookTitle_Index As Integer = -1
            Dim Param_WebhookDisableSendingMultiple_Index As Integer = -1
            Dim Param_WebhookDisableSendingTimePeriodMinutes_Index As Integer = -1
            Dim Param_WebhookResend_Index As Integer = -1
            Dim Param_WebhookResendContinuously_Index As Integer = -1
            Dim Param_WebhookResendTimeDelay_Index As Integer = -1
            Dim Param_WebhookEnableAcknowledge_Index As Integer = -1
            Dim Param_WebhookAckBaseUrl_Index As Integer = -1
            Dim Param_NotificationActive_Index As Integer = -1
            Dim Param_UseTagValueToActivateNotification_Index As Integer = -1
            Dim Param_TagForActivateNotification_Index As Integer = -1
            Dim Param_EMailAlarms_Index As Integer = -1
            Dim Param_EMailFromAddress_Index As Integer = -1
            Dim Param_EMailToAddress_Index As Integer = -1
            Dim Param_EMailOutgoingMailServer_Index As Integer = -1
            Dim Param_EMailUseCredentials_Index As Integer = -1
            Dim Param_EMailOutgoingPortNumber_Index As Integer = -1
            Dim Param_EMailUsername_Index As Integer = -1
            Dim Param_EMailPassword_Index As Integer = -1
            Dim Param_EmailSubject_Index As Integer = -1
            Dim Param_EMailSubjectFromAlarmMessage_Index As Integer = -1
            Dim Param_EMailIncludeAlarmID_Index As Integer = -1
            Dim Param_EMailIncludeAlarmType_Index As Integer = -1
            Dim Param_EMailIncludeAlarmGroup_Index As Integer = -1
            Dim Param_EMailIncludeAlarmPriority_Index As Integer = -1
            Dim Param_EMailIncludeAlarmText_Index As Integer = -1
            Dim Param_EMailIncludeAlarmActiveStatus_Index As Integer = -1
            Dim Param_EMailIncludeAlarmAcknowledgedStatus_Index As Integer = -1
            Dim Param_EMailIncludeTimeDelay_Index As Integer = -1
            Dim Param_EMailIncludeAlarmValue_Index As Integer = -1
            Dim Param_EMailAlarmValueFormat_Index As Integer = -1
            Dim Param_EMailIncludeClearedValue_Index As Integer = -1
            Dim Param_EMailClearedValueFormat_Index As Integer = -1
            Dim Param_EMailIncludeAlarmTime_Index As Integer = -1
            Dim Param_EMailIncludeClearedTime_Index As Integer = -1
            Dim Param_EMailIncludeAcknowledgedTime_Index As Integer = -1
            Dim Param_EMailDateAndTimeFormat_Index As Integer = -1
            Dim Param_EMailDisableSendingMultipleEMails_Index As Integer = -1
            Dim Param_EMailDisableSendingTimePeriodMinutes_Index As Integer = -1
            Dim Param_EMailIncludeAlarmLimit_Index As Integer = -1
            Dim Param_EMailAlarmLimitFormat_Index As Integer = -1
            Dim Param_EMailIncludeDocument_Index As Integer = -1
            Dim Param_EMailIncludeComment_Index As Integer = -1
            Dim Param_EMailIncludeItemNames_Index As Integer = -1
            Dim Param_UseTagValueForActiveAlarms_Index As Integer = -1
            Dim Param_TagForActiveAlarms_Index As Integer = -1
            Dim Param_UseTagValueForActiveNotAckedAlarms_Index As Integer = -1
            Dim Param_TagForActiveNotAckedAlarms_Index As Integer = -1
            Dim Param_UseTagValueForActiveAckedAlarms_Index As Integer = -1
            Dim Param_TagForActiveAckedAlarms_Index As Integer = -1
            Dim Param_UseTagValueForNotActiveNotAckedAlarms_Index As Integer = -1
            Dim Param_TagForNotActiveNotAckedAlarms_Index As Integer = -1
            Dim Param_UseTagValueForNotActiveAckedAlarms_Index As Integer = -1
            Dim Param_TagForNotActiveAckedAlarms_Index As Integer = -1
            Dim Param_UseTagValueForActiveAlarmsCount_Index As Integer = -1
            Dim Param_TagForActiveAlarmsCount_Index As Integer = -1
            Dim Param_UseTagValueForActiveNotAckedAlarmsCount_Index As Integer = -1
            Dim Param_TagForActiveNotAckedAlarmsCount_Index As Integer = -1
            Dim Param_UseTagValueForActiveAckedAlarmsCount_Index As Integer = -1
            Dim Param_TagForActiveAckedAlarmsCount_Index As Integer = -1
            Dim Param_UseTagValueForNotActiveNotAckedAlarmsCount_Index As Integer = -1
            Dim Param_TagForNotActiveNotAckedAlarmsCount_Index As Integer = -1
            Dim Param_UseTagValueForNotActiveAckedAlarmsCount_Index As Integer = -1
            Dim Param_TagForNotActiveAckedAlarmsCount_Index As Integer = -1
            Dim Param_UseTagValueForNumberOfActiveAlarmsInPeriod_Index As Integer = -1
            Dim Param_TagForNumberOfActiveAlarmsInPeriod_Index As Integer = -1
            Dim Param_TimePeriodForNumberOfActiveAlarms_Index As Integer = -1
            Dim Param_StoreNumberOfActiveAlarmsInPeriod_Index As Integer = -1
            Dim Param_FolderPathForNumberOfActiveAlarmsInPeriod_Index As Integer = -1
            Dim Param_EMailCCAddress_Index As Integer = -1
            Dim Param_UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod_Index As Integer = -1
            Dim Param_TagForNumberOfAlarmsStillActiveMoreThanPeriod_Index As Integer = -1
            Dim Param_TimePeriodForNumberOfAlarmsStillActive_Index As Integer = -1
            Dim Param_UseTagValueForEMailToAddress_Index As Integer = -1
            Dim Param_TagForEMailToAddress_Index As Integer = -1
            Dim Param_EMailDateOffset_Index As Integer = -1
            Dim Param_EmailSSL_Index As Integer = -1
            Dim Param_EmailSSL3_Index As Integer = -1
            Dim Param_EmailTLS_Index As Integer = -1
            Dim Param_EmailTLS11_Index As Integer = -1
            Dim Param_EmailTLS12_Index As Integer = -1
            Dim Param_AlternateMailConnection_Index As Integer = -1
            Dim Param_EMailResend_Index As Integer = -1
            Dim Param_EMailResendContinuously_Index As Integer = -1
            Dim Param_EMailResendToAddress_Index As Integer = -1
            Dim Param_UseTagValueForEMailResendToAddress_Index As Integer = -1
            Dim Param_TagForEMailResendToAddress_Index As Integer = -1
            Dim Param_ResendIncludeActiveAlarm_Index As Integer = -1
            Dim Param_ResendIncludeNotActiveAlarm_Index As Integer = -1
            Dim Param_ResendIncludeActiveAckedAlarm_Index As Integer = -1
            Dim Param_ResendIncludeNotActiveAckedAlarm_Index As Integer = -1
            Dim Param_ResendTimeDelay_Index As Integer = -1
            Dim Param_EMailEnableAcknowledge_Index As Integer = -1
            Dim Param_EMailIncomingMailServer_Index As Integer = -1
            Dim Param_EMailIncomingPortNumber_Index As Integer = -1
            Dim Param_EMailIncomingUsername_Index As Integer = -1
            Dim Param_EMailIncomingPassword_Index As Integer = -1
            Dim Param_EMailRequiredResponseToAcknowledge_Index As Integer = -1
            Dim Param_EMailAcknowledgeSecurityUsername_Index As Integer = -1
            Dim Param_EMailAcknowledgeSecurityPassword_Index As Integer = -1
            Dim Param_SMSAlarms_Index As Integer = -1
            Dim Param_SMSProvider_Index As Integer = -1
            Dim Param_SMSFromNumber_Index As Integer = -1
            Dim Param_SMSToNumber_Index As Integer = -1
            Dim Param_UseTagValueForSMSToNumber_Index As Integer = -1
            Dim Param_TagForSMSToNumber_Index As Integer = -1
            Dim Param_SMSAccountUsername_Index As Integer = -1
            Dim Param_SMSAccountAPIKey_Index As Integer = -1
            Dim Param_SMSAccountSID_Index As Integer = -1
            Dim Param_SMSAuthenticationToken_Index As Integer = -1
            Dim Param_SMSIncludeAlarmID_Index As Integer = -1
            Dim Param_SMSIncludeAlarmType_Index As Integer = -1
            Dim Param_SMSIncludeAlarmGroup_Index As Integer = -1
            Dim Param_SMSIncludeAlarmPriority_Index As Integer = -1
            Dim Param_SMSIncludeAlarmText_Index As Integer = -1
            Dim Param_SMSIncludeAlarmActiveStatus_Index As Integer = -1
            Dim Param_SMSIncludeAlarmAcknowledgedStatus_Index As Integer = -1
            Dim Param_SMSIncludeTimeDelay_Index As Integer = -1
            Dim Param_SMSIncludeAlarmValue_Index As Integer = -1
            Dim Param_SMSAlarmValueFormat_Index As Integer = -1
            Dim Param_SMSIncludeClearedValue_Index As Integer = -1
            Dim Param_SMSClearedValueFormat_Index As Integer = -1
            Dim Param_SMSIncludeAlarmTime_Index As Integer = -1
            Dim Param_SMSIncludeClearedTime_Index As Integer = -1
            Dim Param_SMSIncludeAcknowledgedTime_Index As Integer = -1
            Dim Param_SMSDateAndTimeFormat_Index As Integer = -1
            Dim Param_SMSIncludeAlarmLimit_Index As Integer = -1
            Dim Param_SMSAlarmLimitFormat_Index As Integer = -1
            Dim Param_SMSIncludeDocument_Index As Integer = -1
            Dim Param_SMSIncludeComment_Index As Integer = -1
            Dim Param_SMSDisableSendingMultipleSMS_Index As Integer = -1
            Dim Param_SMSDisableSendingTimePeriodMinutes_Index As Integer = -1
            Dim Param_SMSIncludeItemNames_Index As Integer = -1
            Dim Param_SMSDateOffset_Index As Integer = -1
            Dim Param_SMSResend_Index As Integer = -1
            Dim Param_SMSResendContinuously_Index As Integer = -1
            Dim Param_SMSResendToNumber_Index As Integer = -1
            Dim Param_UseTagValueForSMSResendToNumber_Index As Integer = -1
            Dim Param_TagForSMSResendToNumber_Index As Integer = -1
            Dim Param_SMSResendIncludeActiveAlarm_Index As Integer = -1
            Dim Param_SMSResendIncludeNotActiveAlarm_Index As Integer = -1
            Dim Param_SMSResendIncludeActiveAckedAlarm_Index As Integer = -1
            Dim Param_SMSResendIncludeNotActiveAckedAlarm_Index As Integer = -1
            Dim Param_SMSResendTimeDelay_Index As Integer = -1
            Dim Param_VoiceAlarms_Index As Integer = -1
            Dim Param_VoiceProvider_Index As Integer = -1
            Dim Param_VoiceFromNumber_Index As Integer = -1
            Dim Param_VoiceToNumber_Index As Integer = -1
            Dim Param_UseTagValueForVoiceToNumber_Index As Integer = -1
            Dim Param_TagForVoiceToNumber_Index As Integer = -1
            Dim Param_VoiceAccountUsername_Index As Integer = -1
            Dim Param_VoiceAccountAPIKey_Index As Integer = -1
            Dim Param_VoiceLanguage_Index As Integer = -1
            Dim Param_VoiceAccountSID_Index As Integer = -1
            Dim Param_VoiceAuthenticationToken_Index As Integer = -1
            Dim Param_VoiceIncludeAlarmID_Index As Integer = -1
            Dim Param_VoiceIncludeAlarmType_Index As Integer = -1
            Dim Param_VoiceIncludeAlarmGroup_Index As Integer = -1
            Dim Param_VoiceIncludeAlarmPriority_Index As Integer = -1
            Dim Param_VoiceIncludeAlarmText_Index As Integer = -1
            Dim Param_VoiceIncludeAlarmActiveStatus_Index As Integer = -1
            Dim Param_VoiceIncludeAlarmAcknowledgedStatus_Index As Integer = -1
            Dim Param_VoiceIncludeTimeDelay_Index As Integer = -1
            Dim Param_VoiceIncludeAlarmValue_Index As Integer = -1
            Dim Param_VoiceAlarmValueFormat_Index As Integer = -1
            Dim Param_VoiceIncludeClearedValue_Index As Integer = -1
            Dim Param_VoiceClearedValueFormat_Index As Integer = -1
            Dim Param_VoiceIncludeAlarmTime_Index As Integer = -1
            Dim Param_VoiceIncludeClearedTime_Index As Integer = -1
            Dim Param_VoiceIncludeAcknowledgedTime_Index As Integer = -1
            Dim Param_VoiceDateAndTimeFormat_Index As Integer = -1
            Dim Param_VoiceIncludeAlarmLimit_Index As Integer = -1
            Dim Param_VoiceAlarmLimitFormat_Index As Integer = -1
            Dim Param_VoiceIncludeDocument_Index As Integer = -1
            Dim Param_VoiceIncludeComment_Index As Integer = -1
            Dim Param_VoiceDisableSendingMultipleVoice_Index As Integer = -1
            Dim Param_VoiceDisableSendingTimePeriodMinutes_Index As Integer = -1
            Dim Param_VoiceIncludeItemNames_Index As Integer = -1
            Dim Param_VoiceDateOffset_Index As Integer = -1
            Dim Param_VoiceResend_Index As Integer = -1
            Dim Param_VoiceResendContinuously_Index As Integer = -1
            Dim Param_VoiceResendToNumber_Index As Integer = -1
            Dim Param_UseTagValueForVoiceResendToNumber_Index As Integer = -1
            Dim Param_TagForVoiceResendToNumber_Index As Integer = -1
            Dim Param_VoiceResendIncludeActiveAlarm_Index As Integer = -1
            Dim Param_VoiceResendIncludeNotActiveAlarm_Index As Integer = -1
            Dim Param_VoiceResendIncludeActiveAckedAlarm_Index As Integer = -1
            Dim Param_VoiceResendIncludeNotActiveAckedAlarm_Index As Integer = -1
            Dim Param_VoiceResendTimeDelay_Index As Integer = -1

            ' GParamList holds the parameter names, and GParamvalues holds the values at the same
            ' positions. Both are sized once from the header and reused for every row.
            Dim GParamList As New List(Of String)
            ' Declared with upper bound -1, so it has no elements until the header step resizes
            ' it. After that, the same array is filled again for every row.
            Dim GParamvalues(-1) As Object
            ' The next free slot. Once the header is processed it equals the number of recognised
            ' columns.
            Dim GParamCounter As Integer = 0

            ' At least two lines are needed: the header and one data row. With zero or one line
            ' nothing is read, not even the header check, and the result is "Success" with both
            ' counts at 0.
            If NotificationStrings.GetLength(0) - 1 > 0 Then

                ' Holds the Network Nodes cell split on semicolons for the current row. A new
                ' array is made on each split.
                Dim networknodes() As String
                ' The Alarm Groups counterpart of networknodes, used only when the cell is not
                ' empty.
                Dim alarmgroups() As String
                ' Index of the character read in the outer scan of a data row.
                Dim GLoop As Integer
                ' Index into the line during the quoted-field scan. It starts on the first
                ' character inside the quotes.
                Dim QLoop As Integer
                ' Length of the current data line. Both scans stop at LineLength - 1.
                Dim LineLength As Integer
                ' Characters of the field being built. Each push stores tstr.Trim and then clears
                ' it.
                Dim tstr As String
                ' Set when the character just copied and the next one are both quotes, so that the
                ' next one is dropped.
                Dim qskip As Boolean
                ' Quote count within one quoted field. It is used to tell a closing quote from a
                ' doubled one.
                Dim qc As Integer
                ' The comma is used when the header gives no other delimiter.
                Dim delim As String = ","

                ' Lines are handled in order. The first one sets the delimiter and the columns for
                ' every later row.
                For Each strLine In NotificationStrings

                    ' Only the first line takes this branch, because strHeader is set from it. An
                    ' empty first line leaves strHeader empty but still fails the name-column
                    ' check, so the import stops with the error result.
                    If strHeader = "" Then

                        'parse first line to indentify delimiter
                        strHeader = strLine

                        ' The delimiter is the single character right after the text Notification
                        ' Group Name in the header. That column name is required, so its position
                        ' is always known when the header is usable. Detection has to happen
                        ' before the split below, which depends on it.
                        Dim instrIZ As Integer = strHeader.IndexOf("Notification Group Name")

                        ' When the name text is not in the header at all, the comma stays and no
                        ' header field can match Notification Group Name. The name check below
                        ' then stops the import.
                        If instrIZ >= 0 Then
                            ' Guards the Substring call. When Notification Group Name is the last
                            ' thing on the header line, the default comma is kept.
                            If strHeader.Length > instrIZ + "Notification Group Name".Length Then
                                ' Notification Group Name;Network Nodes gives ";" and a tab after
                                ' the name gives a tab. The character taken is whatever comes
                                ' first, so a space between the name and the real delimiter makes
                                ' the space the delimiter.
                                delim = strHeader.Substring(instrIZ + "Notification Group Name".Length, 1)
                            End If
                        End If

                        'use delim to get column names
                        Dim Notificationitems() As String = strLine.Split(delim)
                        ' The header is split without quote handling. cParamCount counts every
                        ' header field, including names not matched below, and every data row must
                        ' give exactly this many fields.
                        cParamCount = Notificationitems.GetLength(0)
                        ' Starts at -1 so the first increment gives position 0 for the first
                        ' header field.
                        ColumnCount = -1

                        ' Trim removes spaces only, so a header cell wrapped in quotes keeps its
                        ' quotes and matches no case.
                        For Each item In Notificationitems

                            ' Incremented before the match, so an unrecognised field still uses up
                            ' a position and later columns keep their real index.
                            ColumnCount = ColumnCount + 1

                            ' Header names are trimmed before matching, so spaces around them do
                            ' not matter. Names not listed here are skipped but still occupy a
                            ' position. When a name appears twice, the later position wins because
                            ' the variable is simply overwritten.
                            Select Case item.Trim

                                ' This column is the only required one. It names the group each
                                ' row creates or updates.
                                Case "Notification Group Name"
                                    ' Param_Name is the position read on every data row to get
                                    ' both the group key and the Name value.
                                    Param_Name = ColumnCount

                                Case "Network Nodes"
                                    ' Cells in this column are split on semicolons into a String
                                    ' array before being sent.
                                    Param_NetworkNodes = ColumnCount

                                Case "Include Active Alarm"
                                    Param_IncludeActiveAlarm = ColumnCount

                                Case "Include Not Active Alarm"
                                    Param_IncludeNotActiveAlarm = ColumnCount

                                Case "Include Active Acked Alarm"
                                    Param_IncludeActiveAckedAlarm = ColumnCount

                                Case "Include Not Active Acked Alarm"
                                    Param_IncludeNotActiveAckedAlarm = ColumnCount

                                Case "Include System Alarm"
                                    Param_IncludeSystemAlarm = ColumnCount

                                Case "Include OPC Alarm"
                                    Param_IncludeOPCAlarm = ColumnCount

                                Case "Include Tag Client Alarm"
                                    Param_IncludeTagClientAlarm = ColumnCount

                                Case "Include High High Alarm"
                                    Param_IncludeHighHighAlarm = ColumnCount

                                Case "Include High Alarm"
                                    Param_IncludeHighAlarm = ColumnCount

                                Case "Include Low Alarm"
                                    Param_IncludeLowAlarm = ColumnCount

                                Case "Include Low Low Alarm"
                                    Param_IncludeLowLowAlarm = ColumnCount

                                Case "Include Digital Alarm"
                                    Param_IncludeDigitalAlarm = ColumnCount

                                Case "Include ROC Alarm"
                                    Param_IncludeROCAlarm = ColumnCount

                                Case "Include Tag Events"
                                    Param_IncludeTagEvents = ColumnCount

                                Case "Include Operator Events"
                                    Param_IncludeOperatorEvents = ColumnCount

                                Case "Min Priority"
                                    ' Cells in this column are converted with Convert.ToInt32 on
                                    ' every accepted row.
                                    Param_MinPriority = ColumnCount

                                Case "Max Priority"
                                    ' Max Priority cells are converted the same way as Min
                                    ' Priority cells.
                                    Param_MaxPriority = ColumnCount

                                Case "Alarm Groups"
                                    ' An empty cell in this column is sent as a zero-length array.
                                    ' Any other text is split on semicolons.
                                    Param_AlarmGroups = ColumnCount

                                Case "Notification Active"
                                    ' When every header from Notification Group Name through Alarm
                                    ' Groups is present, NotificationActive gets slot 20, after
                                    ' Name at 0 and AlarmGroups at 19.
                                    Param_NotificationActive = ColumnCount

                                ' Each header from here on is optional. A missing header leaves
                                ' its variable at -1, so no parameter name or value is sent for it
                                ' on any row.
                                Case "Webhook Alarms"
                                    ' Webhook Alarms is the first of the optional webhook headers.
                                    ' Its cell is passed on as text.
                                    Param_WebhookAlarms = ColumnCount

                                Case "Webhook Title"
                                    Param_WebhookTitle = ColumnCount

                                Case "Webhook Disable Sending Multiple"
                                    Param_WebhookDisableSendingMultiple = ColumnCount

                                Case "Webhook Disable Sending Time Period Minutes"
                                    ' Its cells are parsed with Int32.TryParse, so text that is
                                    ' not a whole number becomes 0 instead of failing the row.
                                    Param_WebhookDisableSendingTimePeriodMinutes = ColumnCount

                                Case "Webhook Resend"
                                    Param_WebhookResend = ColumnCount

                                Case "Webhook Resend Continuously"
                                    Param_WebhookResendContinuously = ColumnCount

                                Case "Webhook Resend Time Delay"
                                    ' Its cells are parsed with Double.TryParse under the current
                                    ' culture. Text that does not parse becomes 0.
                                    Param_WebhookResendTimeDelay = ColumnCount

                                Case "Webhook Enable Acknowledge"
                                    Param_WebhookEnableAcknowledge = ColumnCount

                                Case "Webhook Ack Base Url"
                                    Param_WebhookAckBaseUrl = ColumnCount

                                Case "Use Tag Value To Activate Notification"
                                    ' The activation flag and its tag are separate columns, and
                                    ' either can be present without the other.
                                    Param_UseTagValueToActivateNotification = ColumnCount

                                Case "Tag For Activate Notification"
                                    Param_TagForActivateNotification = ColumnCount

                                Case "EMail Alarms"
                                    Param_EMailAlarms = ColumnCount

                                Case "EMail From Address"
                                    Param_EMailFromAddress = ColumnCount

                                Case "EMail To Address"
                                    Param_EMailToAddress = ColumnCount

                                Case "Use Tag Value For EMail To Address"
                                    ' This header keeps the Use Tag Value For wording, unlike the
                                    ' Enable Tag For headers further down. The two sets must be
                                    ' written differently in a file.
                                    Param_UseTagValueForEMailToAddress = ColumnCount

                                Case "Tag For EMail To Address"
                                    Param_TagForEMailToAddress = ColumnCount

                                Case "EMail CC Address"
                                    ' The CC column's slot is assigned well after the To Address
                                    ' slot, next to the period settings. The header order in the
                                    ' file affects neither slot.
                                    Param_EMailCCAddress = ColumnCount

                                Case "EMail Outgoing Mail Server"
                                    Param_EMailOutgoingMailServer = ColumnCount

                                Case "EMail Use Credentials"
                                    Param_EMailUseCredentials = ColumnCount

                                Case "EMail Outgoing Port Number"
                                    Param_EMailOutgoingPortNumber = ColumnCount

                                Case "EMail Username"
                                    Param_EMailUsername = ColumnCount

                                Case "EMail Password"
                                    ' The password cell is copied as text like any other cell.
                                    ' Nothing here masks or transforms it.
                                    Param_EMailPassword = ColumnCount

                                ' This header is written Email Subject, unlike the other headers
                                ' that start with EMail. A header must match this text to be
                                ' recognised.
                                Case "Email Subject"
                                    Param_EmailSubject = ColumnCount

                                Case "EMail Subject From Alarm Message"
                                    Param_EMailSubjectFromAlarmMessage = ColumnCount

                                Case "EMail Include Alarm ID"
                                    Param_EMailIncludeAlarmID = ColumnCount

                                Case "EMail Include Alarm Type"
                                    Param_EMailIncludeAlarmType = ColumnCount

                                Case "EMail Include Alarm Group"
                                    Param_EMailIncludeAlarmGroup = ColumnCount

                                Case "EMail Include Alarm Priority"
                                    Param_EMailIncludeAlarmPriority = ColumnCount

                                Case "EMail Include Alarm Text"
                                    Param_EMailIncludeAlarmText = ColumnCount

                                Case "EMail Include Alarm Active Status"
                                    Param_EMailIncludeAlarmActiveStatus = ColumnCount

                                Case "EMail Include Alarm Acknowledged Status"
                                    Param_EMailIncludeAlarmAcknowledgedStatus = ColumnCount

                                Case "EMail Include Time Delay"
                                    Param_EMailIncludeTimeDelay = ColumnCount

                                Case "EMail Include Alarm Value"
                                    Param_EMailIncludeAlarmValue = ColumnCount

                                Case "EMail Alarm Value Format"
                                    Param_EMailAlarmValueFormat = ColumnCount

                                Case "EMail Include Cleared Value"
                                    Param_EMailIncludeClearedValue = ColumnCount

                                Case "EMail Cleared Value Format"
                                    Param_EMailClearedValueFormat = ColumnCount

                                Case "EMail Include Alarm Time"
                                    Param_EMailIncludeAlarmTime = ColumnCount

                                Case "EMail Include Cleared Time"
                                    Param_EMailIncludeClearedTime = ColumnCount

                                Case "EMail Include Acknowledged Time"
                                    Param_EMailIncludeAcknowledgedTime = ColumnCount

                                Case "EMail Date And Time Format"
                                    Param_EMailDateAndTimeFormat = ColumnCount

                                Case "EMail Date Offset"
                                    ' Matched here, but its slot is given after the still-active
                                    ' period slot, so in GParamList it does not sit next to the
                                    ' date format.
                                    Param_EMailDateOffset = ColumnCount

                                Case "EMail Disable Sending Multiple EMails"
                                    Param_EMailDisableSendingMultipleEMails = ColumnCount

                                Case "EMail Disable Sending Time Period Minutes"
                                    ' Unlike the webhook period, this cell is not parsed: 15 is
                                    ' sent as the text 15.
                                    Param_EMailDisableSendingTimePeriodMinutes = ColumnCount

                                Case "EMail Include Alarm Limit"
                                    Param_EMailIncludeAlarmLimit = ColumnCount

                                Case "EMail Alarm Limit Format"
                                    Param_EMailAlarmLimitFormat = ColumnCount

                                Case "EMail Include Document"
                                    Param_EMailIncludeDocument = ColumnCount

                                Case "EMail Include Comment"
                                    Param_EMailIncludeComment = ColumnCount

                                Case "EMail Include Item Names"
                                    Param_EMailIncludeItemNames = ColumnCount

                                Case "EMail Enable Acknowledge"
                                    Param_EMailEnableAcknowledge = ColumnCount

                                Case "EMail Incoming Mail Server"
                                    Param_EMailIncomingMailServer = ColumnCount

                                Case "EMail Incoming Port Number"
                                    Param_EMailIncomingPortNumber = ColumnCount

                                Case "EMail Incoming Username"
                                    Param_EMailIncomingUsername = ColumnCount

                                Case "EMail Incoming Password"
                                    Param_EMailIncomingPassword = ColumnCount

                                Case "EMail Required Response To Acknowledge"
                                    Param_EMailRequiredResponseToAcknowledge = ColumnCount

                                Case "EMail Acknowledge Security Username"
                                    Param_EMailAcknowledgeSecurityUsername = ColumnCount

                                Case "EMail Acknowledge Security Password"
                                    Param_EMailAcknowledgeSecurityPassword = ColumnCount

                                ' The Enable Tag For headers feed the UseTagValueFor parameters.
                                ' The header text and the parameter name differ for this whole
                                ' set.
                                Case "Enable Tag For Active Alarms"
                                    Param_UseTagValueForActiveAlarms = ColumnCount

                                Case "Tag For Active Alarms"
                                    ' Tag For headers map straight to TagFor parameter names. Only
                                    ' their enabling partners are renamed.
                                    Param_TagForActiveAlarms = ColumnCount

                                Case "Enable Tag For Active Not Acked Alarms"
                                    Param_UseTagValueForActiveNotAckedAlarms = ColumnCount

                                Case "Tag For Active Not Acked Alarms"
                                    Param_TagForActiveNotAckedAlarms = ColumnCount

                                Case "Enable Tag For Active Acked Alarms"
                                    Param_UseTagValueForActiveAckedAlarms = ColumnCount

                                Case "Tag For Active Acked Alarms"
                                    Param_TagForActiveAckedAlarms = ColumnCount

                                Case "Enable Tag For Not Active Not Acked Alarms"
                                    Param_UseTagValueForNotActiveNotAckedAlarms = ColumnCount

                                Case "Tag For Not Active Not Acked Alarms"
                                    Param_TagForNotActiveNotAckedAlarms = ColumnCount

                                Case "Enable Tag For Not Active Acked Alarms"
                                    Param_UseTagValueForNotActiveAckedAlarms = ColumnCount

                                Case "Tag For Not Active Acked Alarms"
                                    Param_TagForNotActiveAckedAlarms = ColumnCount

                                Case "Enable Tag For Active Alarms Count"
                                    Param_UseTagValueForActiveAlarmsCount = ColumnCount

                                Case "Tag For Active Alarms Count"
                                    Param_TagForActiveAlarmsCount = ColumnCount

                                Case "Enable Tag For Active Not Acked Alarms Count"
                                    Param_UseTagValueForActiveNotAckedAlarmsCount = ColumnCount

                                Case "Tag For Active Not Acked Alarms Count"
                                    Param_TagForActiveNotAckedAlarmsCount = ColumnCount

                                Case "Enable Tag For Active Acked Alarms Count"
                                    Param_UseTagValueForActiveAckedAlarmsCount = ColumnCount

                                Case "Tag For Active Acked Alarms Count"
                                    Param_TagForActiveAckedAlarmsCount = ColumnCount

                                Case "Enable Tag For Not Active Not Acked Alarms Count"
                                    Param_UseTagValueForNotActiveNotAckedAlarmsCount = ColumnCount

                                Case "Tag For Not Active Not Acked Alarms Count"
                                    Param_TagForNotActiveNotAckedAlarmsCount = ColumnCount

                                Case "Enable Tag For Not Active Acked Alarms Count"
                                    Param_UseTagValueForNotActiveAckedAlarmsCount = ColumnCount

                                Case "Tag For Not Active Acked Alarms Count"
                                    Param_TagForNotActiveAckedAlarmsCount = ColumnCount

                                Case "Enable Tag For Number Of Active Alarms In Period"
                                    Param_UseTagValueForNumberOfActiveAlarmsInPeriod = ColumnCount

                                Case "Tag For Number Of Active Alarms In Period"
                                    Param_TagForNumberOfActiveAlarmsInPeriod = ColumnCount

                                Case "Time Period For Number Of Active Alarms"
                                    ' This time period is sent as text. No unit or range is
                                    ' checked here.
                                    Param_TimePeriodForNumberOfActiveAlarms = ColumnCount

                                Case "Store Number Of Active Alarms In Period"
                                    Param_StoreNumberOfActiveAlarmsInPeriod = ColumnCount

                                Case "Folder Path For Number Of Active Alarms In Period"
                                    Param_FolderPathForNumberOfActiveAlarmsInPeriod = ColumnCount

                                Case "Enable Tag For Number Of Alarms Still Active More Than Period"
                                    Param_UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod = ColumnCount

                                Case "Tag For Number Of Alarms Still Active More Than Period"
                                    Param_TagForNumberOfAlarmsStillActiveMoreThanPeriod = ColumnCount

                                Case "Time Period For Number Of Alarms Still Active"
                                    Param_TimePeriodForNumberOfAlarmsStillActive = ColumnCount

                                ' The SSL and TLS headers are matched one by one. EMail SSL and
                                ' EMail SSL3 are separate columns.
                                Case "EMail SSL"
                                    Param_EmailSSL = ColumnCount

                                Case "EMail SSL3"
                                    Param_EmailSSL3 = ColumnCount

                                Case "EMail TLS"
                                    Param_EmailTLS = ColumnCount

                                Case "EMail TLS11"
                                    Param_EmailTLS11 = ColumnCount

                                Case "EMail TLS12"
                                    Param_EmailTLS12 = ColumnCount

                                Case "Alternate Mail Connection"
                                    ' Alternate Mail Connection has no EMail prefix in either the
                                    ' header or the parameter name.
                                    Param_AlternateMailConnection = ColumnCount

                                Case "EMail Resend"
                                    Param_EMailResend = ColumnCount

                                Case "EMail Resend Continuously"
                                    Param_EMailResendContinuously = ColumnCount

                                Case "EMail Resend To Address"
                                    Param_EMailResendToAddress = ColumnCount

                                Case "Use Tag Value For EMail Resend To Address"
                                    Param_UseTagValueForEMailResendToAddress = ColumnCount

                                Case "Tag For EMail Resend To Address"
                                    Param_TagForEMailResendToAddress = ColumnCount

                                Case "Resend Include Active Alarm"
                                    ' Resend Include headers without a prefix feed the
                                    ' ResendInclude parameters. The SMS and Voice versions carry
                                    ' their prefix in both places.
                                    Param_ResendIncludeActiveAlarm = ColumnCount

                                Case "Resend Include Not Active Alarm"
                                    Param_ResendIncludeNotActiveAlarm = ColumnCount

                                Case "Resend Include Active Acked Alarm"
                                    Param_ResendIncludeActiveAckedAlarm = ColumnCount

                                Case "Resend Include Not Active Acked Alarm"
                                    Param_ResendIncludeNotActiveAckedAlarm = ColumnCount

                                Case "Resend Time Delay"
                                    ' Resend Time Delay is sent as text, unlike Webhook Resend
                                    ' Time Delay, which is parsed to Double.
                                    Param_ResendTimeDelay = ColumnCount

                                Case "SMS Alarms"
                                    Param_SMSAlarms = ColumnCount

                                Case "SMS Provider"
                                    ' SMS Provider text is passed on unchanged. Which providers
                                    ' are accepted is not decided here.
                                    Param_SMSProvider = ColumnCount

                                Case "SMS From Number"
                                    Param_SMSFromNumber = ColumnCount

                                Case "SMS To Number"
                                    Param_SMSToNumber = ColumnCount

                                Case "Use Tag Value For SMS To Number"
                                    Param_UseTagValueForSMSToNumber = ColumnCount

                                Case "Tag For SMS To Number"
                                    Param_TagForSMSToNumber = ColumnCount

                                Case "SMS Account Username"
                                    Param_SMSAccountUsername = ColumnCount

                                Case "SMS Account API Key"
                                    ' The API key, SID and token columns are copied as text, the
                                    ' same as every other SMS cell.
                                    Param_SMSAccountAPIKey = ColumnCount

                                Case "SMS Account SID"
                                    Param_SMSAccountSID = ColumnCount

                                Case "SMS Authentication Token"
                                    Param_SMSAuthenticationToken = ColumnCount

                                Case "SMS Include Alarm ID"
                                    Param_SMSIncludeAlarmID = ColumnCount

                                Case "SMS Include Alarm Type"
                                    Param_SMSIncludeAlarmType = ColumnCount

                                Case "SMS Include Alarm Group"
                                    Param_SMSIncludeAlarmGroup = ColumnCount

                                Case "SMS Include Alarm Priority"
                                    Param_SMSIncludeAlarmPriority = ColumnCount

                                Case "SMS Include Alarm Text"
                                    Param_SMSIncludeAlarmText = ColumnCount

                                Case "SMS Include Alarm Active Status"
                                    Param_SMSIncludeAlarmActiveStatus = ColumnCount

                                Case "SMS Include Alarm Acknowledged Status"
                                    Param_SMSIncludeAlarmAcknowledgedStatus = ColumnCount

                                Case "SMS Include Time Delay"
                                    Param_SMSIncludeTimeDelay = ColumnCount

                                Case "SMS Include Alarm Value"
                                    Param_SMSIncludeAlarmValue = ColumnCount

                                Case "SMS Alarm Value Format"
                                    Param_SMSAlarmValueFormat = ColumnCount

                                Case "SMS Include Cleared Value"
                                    Param_SMSIncludeClearedValue = ColumnCount

                                Case "SMS Cleared Value Format"
                                    Param_SMSClearedValueFormat = ColumnCount

                                Case "SMS Include Alarm Time"
                                    Param_SMSIncludeAlarmTime = ColumnCount

                                Case "SMS Include Cleared Time"
                                    Param_SMSIncludeClearedTime = ColumnCount

                                Case "SMS Include Acknowledged Time"
                                    Param_SMSIncludeAcknowledgedTime = ColumnCount

                                Case "SMS Date And Time Format"
                                    Param_SMSDateAndTimeFormat = ColumnCount

                                Case "SMS Include Alarm Limit"
                                    Param_SMSIncludeAlarmLimit = ColumnCount

                                Case "SMS Alarm Limit Format"
                                    Param_SMSAlarmLimitFormat = ColumnCount

                                Case "SMS Include Document"
                                    Param_SMSIncludeDocument = ColumnCount

                                Case "SMS Include Comment"
                                    Param_SMSIncludeComment = ColumnCount

                                Case "SMS Disable Sending Multiple SMS"
                                    Param_SMSDisableSendingMultipleSMS = ColumnCount

                                Case "SMS Disable Sending Time Period Minutes"
                                    Param_SMSDisableSendingTimePeriodMinutes = ColumnCount

                                Case "SMS Include Item Names"
                                    Param_SMSIncludeItemNames = ColumnCount

                                Case "SMS Date Offset"
                                    Param_SMSDateOffset = ColumnCount

                                Case "SMS Resend"
                                    Param_SMSResend = ColumnCount

                                Case "SMS Resend Continuously"
                                    Param_SMSResendContinuously = ColumnCount

                                Case "SMS Resend To Number"
                                    Param_SMSResendToNumber = ColumnCount

                                Case "Use Tag Value For SMS Resend To Number"
                                    Param_UseTagValueForSMSResendToNumber = ColumnCount

                                Case "Tag For SMS Resend To Number"
                                    Param_TagForSMSResendToNumber = ColumnCount

                                Case "SMS Resend Include Active Alarm"
                                    Param_SMSResendIncludeActiveAlarm = ColumnCount

                                Case "SMS Resend Include Not Active Alarm"
                                    Param_SMSResendIncludeNotActiveAlarm = ColumnCount

                                Case "SMS Resend Include Active Acked Alarm"
                                    Param_SMSResendIncludeActiveAckedAlarm = ColumnCount

                                Case "SMS Resend Include Not Active Acked Alarm"
                                    Param_SMSResendIncludeNotActiveAckedAlarm = ColumnCount

                                Case "SMS Resend Time Delay"
                                    ' SMS Resend Time Delay is sent as text.
                                    Param_SMSResendTimeDelay = ColumnCount

                                Case "Voice Alarms"
                                    ' Voice Alarms begins the voice headers, which repeat the SMS
                                    ' set with Voice in place of SMS.
                                    Param_VoiceAlarms = ColumnCount

                                Case "Voice Provider"
                                    Param_VoiceProvider = ColumnCount

                                Case "Voice From Number"
                                    Param_VoiceFromNumber = ColumnCount

                                Case "Voice To Number"
                                    Param_VoiceToNumber = ColumnCount

                                Case "Use Tag Value For Voice To Number"
                                    Param_UseTagValueForVoiceToNumber = ColumnCount

                                Case "Tag For Voice To Number"
                                    Param_TagForVoiceToNumber = ColumnCount

                                Case "Voice Account Username"
                                    Param_VoiceAccountUsername = ColumnCount

                                Case "Voice Account API Key"
                                    Param_VoiceAccountAPIKey = ColumnCount

                                Case "Voice Language"
                                    ' Voice Language has no SMS or email counterpart among the
                                    ' headers.
                                    Param_VoiceLanguage = ColumnCount

                                Case "Voice Account SID"
                                    Param_VoiceAccountSID = ColumnCount

                                Case "Voice Authentication Token"
                                    Param_VoiceAuthenticationToken = ColumnCount

                                Case "Voice Include Alarm ID"
                                    Param_VoiceIncludeAlarmID = ColumnCount

                                Case "Voice Include Alarm Type"
                                    Param_VoiceIncludeAlarmType = ColumnCount

                                Case "Voice Include Alarm Group"
                                    Param_VoiceIncludeAlarmGroup = ColumnCount

                                Case "Voice Include Alarm Priority"
                                    Param_VoiceIncludeAlarmPriority = ColumnCount

                                Case "Voice Include Alarm Text"
                                    Param_VoiceIncludeAlarmText = ColumnCount

                                Case "Voice Include Alarm Active Status"
                                    Param_VoiceIncludeAlarmActiveStatus = ColumnCount

                                Case "Voice Include Alarm Acknowledged Status"
                                    Param_VoiceIncludeAlarmAcknowledgedStatus = ColumnCount

                                Case "Voice Include Time Delay"
                                    Param_VoiceIncludeTimeDelay = ColumnCount

                                Case "Voice Include Alarm Value"
                                    Param_VoiceIncludeAlarmValue = ColumnCount

                                Case "Voice Alarm Value Format"
                                    Param_VoiceAlarmValueFormat = ColumnCount

                                Case "Voice Include Cleared Value"
                                    Param_VoiceIncludeClearedValue = ColumnCount

                                Case "Voice Cleared Value Format"
                                    Param_VoiceClearedValueFormat = ColumnCount

                                Case "Voice Include Alarm Time"
                                    Param_VoiceIncludeAlarmTime = ColumnCount

                                Case "Voice Include Cleared Time"
                                    Param_VoiceIncludeClearedTime = ColumnCount

                                Case "Voice Include Acknowledged Time"
                                    Param_VoiceIncludeAcknowledgedTime = ColumnCount

                                Case "Voice Date And Time Format"
                                    Param_VoiceDateAndTimeFormat = ColumnCount

                                Case "Voice Include Alarm Limit"
                                    Param_VoiceIncludeAlarmLimit = ColumnCount

                                Case "Voice Alarm Limit Format"
                                    Param_VoiceAlarmLimitFormat = ColumnCount

                                Case "Voice Include Document"
                                    Param_VoiceIncludeDocument = ColumnCount

                                Case "Voice Include Comment"
                                    Param_VoiceIncludeComment = ColumnCount

                                Case "Voice Disable Sending Multiple Voice"
                                    Param_VoiceDisableSendingMultipleVoice = ColumnCount

                                Case "Voice Disable Sending Time Period Minutes"
                                    Param_VoiceDisableSendingTimePeriodMinutes = ColumnCount

                                Case "Voice Include Item Names"
                                    Param_VoiceIncludeItemNames = ColumnCount

                                Case "Voice Date Offset"
                                    Param_VoiceDateOffset = ColumnCount

                                Case "Voice Resend"
                                    Param_VoiceResend = ColumnCount

                                Case "Voice Resend Continuously"
                                    Param_VoiceResendContinuously = ColumnCount

                                Case "Voice Resend To Number"
                                    Param_VoiceResendToNumber = ColumnCount

                                Case "Use Tag Value For Voice Resend To Number"
                                    Param_UseTagValueForVoiceResendToNumber = ColumnCount

                                Case "Tag For Voice Resend To Number"
                                    Param_TagForVoiceResendToNumber = ColumnCount

                                Case "Voice Resend Include Active Alarm"
                                    Param_VoiceResendIncludeActiveAlarm = ColumnCount

                                Case "Voice Resend Include Not Active Alarm"
                                    Param_VoiceResendIncludeNotActiveAlarm = ColumnCount

                                Case "Voice Resend Include Active Acked Alarm"
                                    Param_VoiceResendIncludeActiveAckedAlarm = ColumnCount

                                Case "Voice Resend Include Not Active Acked Alarm"
                                    Param_VoiceResendIncludeNotActiveAckedAlarm = ColumnCount

                                Case "Voice Resend Time Delay"
                                    ' The last recognised header. Any other text falls through the
                                    ' Select without setting a position.
                                    Param_VoiceResendTimeDelay = ColumnCount

                            End Select
                        Next

                        ' The check runs right after the header is read and before any data row,
                        ' so a header without this column imports nothing.
                        If Param_Name < 0 Then

                            Results(0) = "Error"
                            ' Unlike the row-error message, this one carries no counts, because
                            ' nothing has been read yet.
                            Results(1) = "No Notification Groups were imported.  Notification Group Name column is required"
                            ' Assigning to the function name is what makes Exit Function return
                            ' Results. Without this assignment the caller would get Nothing.
                            localCSVImportAlarmNotificationsProcess = Results

                            ' Leaves from inside the header branch, so no data row is read and no
                            ' group is created or changed.
                            Exit Function
                        End If

                        'build parameter list
                        If Param_Name > -1 Then
                            ' Name is always the first entry because the name column is guaranteed
                            ' by the check above. Its slot is always 0.
                            GParamList.Add("Name")
                            ' ReDim without Preserve is enough because no values are stored until
                            ' data rows are read. After the last block GParamvalues has exactly
                            ' GParamCounter slots, one for each GParamList entry. Three recognised
                            ' columns give upper bounds 0, 1 and 2, which leaves three slots.
                            ReDim GParamvalues(GParamCounter)
                            ' The name slot is 0. The value step fills it from the same cell as
                            ' strval.
                            Param_Name_Index = GParamCounter
                            ' After this GParamCounter is 1, so the first optional column present
                            ' gets slot 1.
                            GParamCounter = GParamCounter + 1
                        End If

                        ' Each present column adds its parameter name to GParamList and records
                        ' its slot. Slot order follows the order of these blocks, not the header
                        ' column order. With the header Network Nodes,Notification Group Name,
                        ' Name gets slot 0 and NetworkNodes slot 1, even though their columns are
                        ' 1 and 0.
                        If Param_NetworkNodes > -1 Then
                            ' This slot will hold a String array from splitting the cell, not the
                            ' cell text.
                            GParamList.Add("NetworkNodes")
                            ReDim GParamvalues(GParamCounter)
                            Param_NetworkNodes_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_IncludeActiveAlarm > -1 Then
                            GParamList.Add("IncludeActiveAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_IncludeActiveAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_IncludeNotActiveAlarm > -1 Then
                            GParamList.Add("IncludeNotActiveAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_IncludeNotActiveAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_IncludeActiveAckedAlarm > -1 Then
                            GParamList.Add("IncludeActiveAckedAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_IncludeActiveAckedAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_IncludeNotActiveAckedAlarm > -1 Then
                            GParamList.Add("IncludeNotActiveAckedAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_IncludeNotActiveAckedAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_IncludeSystemAlarm > -1 Then
                            GParamList.Add("IncludeSystemAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_IncludeSystemAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_IncludeOPCAlarm > -1 Then
                            GParamList.Add("IncludeOPCAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_IncludeOPCAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_IncludeTagClientAlarm > -1 Then
                            GParamList.Add("IncludeTagClientAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_IncludeTagClientAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_IncludeHighHighAlarm > -1 Then
                            GParamList.Add("IncludeHighHighAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_IncludeHighHighAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_IncludeHighAlarm > -1 Then
                            GParamList.Add("IncludeHighAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_IncludeHighAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_IncludeLowAlarm > -1 Then
                            GParamList.Add("IncludeLowAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_IncludeLowAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_IncludeLowLowAlarm > -1 Then
                            GParamList.Add("IncludeLowLowAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_IncludeLowLowAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_IncludeDigitalAlarm > -1 Then
                            GParamList.Add("IncludeDigitalAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_IncludeDigitalAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_IncludeROCAlarm > -1 Then
                            GParamList.Add("IncludeROCAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_IncludeROCAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_IncludeTagEvents > -1 Then
                            GParamList.Add("IncludeTagEvents")
                            ReDim GParamvalues(GParamCounter)
                            Param_IncludeTagEvents_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_IncludeOperatorEvents > -1 Then
                            GParamList.Add("IncludeOperatorEvents")
                            ReDim GParamvalues(GParamCounter)
                            Param_IncludeOperatorEvents_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_MinPriority > -1 Then
                            ' This slot will hold an Integer produced by Convert.ToInt32.
                            GParamList.Add("MinPriority")
                            ReDim GParamvalues(GParamCounter)
                            Param_MinPriority_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_MaxPriority > -1 Then
                            ' This slot will hold an Integer as well.
                            GParamList.Add("MaxPriority")
                            ReDim GParamvalues(GParamCounter)
                            Param_MaxPriority_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_AlarmGroups > -1 Then
                            ' This slot will hold a String array, which is zero-length when the
                            ' cell is empty.
                            GParamList.Add("AlarmGroups")
                            ReDim GParamvalues(GParamCounter)
                            Param_AlarmGroups_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_NotificationActive > -1 Then
                            GParamList.Add("NotificationActive")
                            ReDim GParamvalues(GParamCounter)
                            Param_NotificationActive_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_WebhookAlarms > -1 Then
                            GParamList.Add("WebhookAlarms")
                            ReDim GParamvalues(GParamCounter)
                            Param_WebhookAlarms_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_WebhookTitle > -1 Then
                            GParamList.Add("WebhookTitle")
                            ReDim GParamvalues(GParamCounter)
                            Param_WebhookTitle_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_WebhookDisableSendingMultiple > -1 Then
                            GParamList.Add("WebhookDisableSendingMultiple")
                            ReDim GParamvalues(GParamCounter)
                            Param_WebhookDisableSendingMultiple_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_WebhookDisableSendingTimePeriodMinutes > -1 Then
                            ' This slot will hold an Integer from Int32.TryParse, or 0 when the
                            ' cell does not parse.
                            GParamList.Add("WebhookDisableSendingTimePeriodMinutes")
                            ReDim GParamvalues(GParamCounter)
                            Param_WebhookDisableSendingTimePeriodMinutes_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_WebhookResend > -1 Then
                            GParamList.Add("WebhookResend")
                            ReDim GParamvalues(GParamCounter)
                            Param_WebhookResend_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_WebhookResendContinuously > -1 Then
                            GParamList.Add("WebhookResendContinuously")
                            ReDim GParamvalues(GParamCounter)
                            Param_WebhookResendContinuously_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_WebhookResendTimeDelay > -1 Then
                            ' This slot will hold a Double from Double.TryParse.
                            GParamList.Add("WebhookResendTimeDelay")
                            ReDim GParamvalues(GParamCounter)
                            Param_WebhookResendTimeDelay_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_WebhookEnableAcknowledge > -1 Then
                            GParamList.Add("WebhookEnableAcknowledge")
                            ReDim GParamvalues(GParamCounter)
                            Param_WebhookEnableAcknowledge_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_WebhookAckBaseUrl > -1 Then
                            GParamList.Add("WebhookAckBaseUrl")
                            ReDim GParamvalues(GParamCounter)
                            Param_WebhookAckBaseUrl_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueToActivateNotification > -1 Then
                            GParamList.Add("UseTagValueToActivateNotification")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueToActivateNotification_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForActivateNotification > -1 Then
                            GParamList.Add("TagForActivateNotification")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForActivateNotification_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailAlarms > -1 Then
                            GParamList.Add("EMailAlarms")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailAlarms_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailFromAddress > -1 Then
                            GParamList.Add("EMailFromAddress")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailFromAddress_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailToAddress > -1 Then
                            GParamList.Add("EMailToAddress")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailToAddress_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForEMailToAddress > -1 Then
                            GParamList.Add("UseTagValueForEMailToAddress")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForEMailToAddress_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForEMailToAddress > -1 Then
                            GParamList.Add("TagForEMailToAddress")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForEMailToAddress_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailOutgoingMailServer > -1 Then
                            GParamList.Add("EMailOutgoingMailServer")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailOutgoingMailServer_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailUseCredentials > -1 Then
                            GParamList.Add("EMailUseCredentials")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailUseCredentials_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailOutgoingPortNumber > -1 Then
                            GParamList.Add("EMailOutgoingPortNumber")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailOutgoingPortNumber_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailUsername > -1 Then
                            GParamList.Add("EMailUsername")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailUsername_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailPassword > -1 Then
                            GParamList.Add("EMailPassword")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailPassword_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EmailSubject > -1 Then
                            ' The parameter name is EmailSubject, matching the header's Email
                            ' spelling rather than the EMail prefix of its neighbours.
                            GParamList.Add("EmailSubject")
                            ReDim GParamvalues(GParamCounter)
                            Param_EmailSubject_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailSubjectFromAlarmMessage > -1 Then
                            GParamList.Add("EMailSubjectFromAlarmMessage")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailSubjectFromAlarmMessage_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncludeAlarmID > -1 Then
                            GParamList.Add("EMailIncludeAlarmID")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncludeAlarmID_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncludeAlarmType > -1 Then
                            GParamList.Add("EMailIncludeAlarmType")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncludeAlarmType_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncludeAlarmGroup > -1 Then
                            GParamList.Add("EMailIncludeAlarmGroup")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncludeAlarmGroup_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncludeAlarmPriority > -1 Then
                            GParamList.Add("EMailIncludeAlarmPriority")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncludeAlarmPriority_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncludeAlarmText > -1 Then
                            GParamList.Add("EMailIncludeAlarmText")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncludeAlarmText_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncludeAlarmActiveStatus > -1 Then
                            GParamList.Add("EMailIncludeAlarmActiveStatus")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncludeAlarmActiveStatus_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncludeAlarmAcknowledgedStatus > -1 Then
                            GParamList.Add("EMailIncludeAlarmAcknowledgedStatus")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncludeAlarmAcknowledgedStatus_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncludeTimeDelay > -1 Then
                            GParamList.Add("EMailIncludeTimeDelay")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncludeTimeDelay_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncludeAlarmValue > -1 Then
                            GParamList.Add("EMailIncludeAlarmValue")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncludeAlarmValue_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailAlarmValueFormat > -1 Then
                            GParamList.Add("EMailAlarmValueFormat")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailAlarmValueFormat_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncludeClearedValue > -1 Then
                            GParamList.Add("EMailIncludeClearedValue")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncludeClearedValue_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailClearedValueFormat > -1 Then
                            GParamList.Add("EMailClearedValueFormat")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailClearedValueFormat_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncludeAlarmTime > -1 Then
                            GParamList.Add("EMailIncludeAlarmTime")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncludeAlarmTime_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncludeClearedTime > -1 Then
                            GParamList.Add("EMailIncludeClearedTime")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncludeClearedTime_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncludeAcknowledgedTime > -1 Then
                            GParamList.Add("EMailIncludeAcknowledgedTime")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncludeAcknowledgedTime_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailDateAndTimeFormat > -1 Then
                            GParamList.Add("EMailDateAndTimeFormat")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailDateAndTimeFormat_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailDisableSendingMultipleEMails > -1 Then
                            GParamList.Add("EMailDisableSendingMultipleEMails")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailDisableSendingMultipleEMails_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailDisableSendingTimePeriodMinutes > -1 Then
                            GParamList.Add("EMailDisableSendingTimePeriodMinutes")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailDisableSendingTimePeriodMinutes_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncludeAlarmLimit > -1 Then
                            GParamList.Add("EMailIncludeAlarmLimit")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncludeAlarmLimit_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailAlarmLimitFormat > -1 Then
                            GParamList.Add("EMailAlarmLimitFormat")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailAlarmLimitFormat_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncludeDocument > -1 Then
                            GParamList.Add("EMailIncludeDocument")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncludeDocument_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncludeComment > -1 Then
                            GParamList.Add("EMailIncludeComment")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncludeComment_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncludeItemNames > -1 Then
                            GParamList.Add("EMailIncludeItemNames")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncludeItemNames_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailEnableAcknowledge > -1 Then
                            ' The slot is given here, after the item-names slot, although the
                            ' value step writes it after the resend values. Slot indexes, not
                            ' block order, pair each value with its name.
                            GParamList.Add("EMailEnableAcknowledge")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailEnableAcknowledge_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncomingMailServer > -1 Then
                            GParamList.Add("EMailIncomingMailServer")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncomingMailServer_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncomingPortNumber > -1 Then
                            GParamList.Add("EMailIncomingPortNumber")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncomingPortNumber_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncomingUsername > -1 Then
                            GParamList.Add("EMailIncomingUsername")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncomingUsername_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailIncomingPassword > -1 Then
                            GParamList.Add("EMailIncomingPassword")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailIncomingPassword_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailRequiredResponseToAcknowledge > -1 Then
                            GParamList.Add("EMailRequiredResponseToAcknowledge")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailRequiredResponseToAcknowledge_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailAcknowledgeSecurityUsername > -1 Then
                            ' The text added to GParamList is the parameter name passed to
                            ' SecureSetAlarmNotification_Parameter_Values, not the header text.
                            ' Here it is spelled EMailAcknowledgeSecurityUserName.
                            GParamList.Add("EMailAcknowledgeSecurityUserName")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailAcknowledgeSecurityUsername_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailAcknowledgeSecurityPassword > -1 Then
                            GParamList.Add("EMailAcknowledgeSecurityPassword")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailAcknowledgeSecurityPassword_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForActiveAlarms > -1 Then
                            GParamList.Add("UseTagValueForActiveAlarms")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForActiveAlarms_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForActiveAlarms > -1 Then
                            GParamList.Add("TagForActiveAlarms")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForActiveAlarms_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForActiveNotAckedAlarms > -1 Then
                            GParamList.Add("UseTagValueForActiveNotAckedAlarms")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForActiveNotAckedAlarms_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForActiveNotAckedAlarms > -1 Then
                            GParamList.Add("TagForActiveNotAckedAlarms")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForActiveNotAckedAlarms_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForActiveAckedAlarms > -1 Then
                            GParamList.Add("UseTagValueForActiveAckedAlarms")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForActiveAckedAlarms_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForActiveAckedAlarms > -1 Then
                            GParamList.Add("TagForActiveAckedAlarms")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForActiveAckedAlarms_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForNotActiveNotAckedAlarms > -1 Then
                            GParamList.Add("UseTagValueForNotActiveNotAckedAlarms")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForNotActiveNotAckedAlarms_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForNotActiveNotAckedAlarms > -1 Then
                            GParamList.Add("TagForNotActiveNotAckedAlarms")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForNotActiveNotAckedAlarms_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForNotActiveAckedAlarms > -1 Then
                            GParamList.Add("UseTagValueForNotActiveAckedAlarms")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForNotActiveAckedAlarms_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForNotActiveAckedAlarms > -1 Then
                            GParamList.Add("TagForNotActiveAckedAlarms")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForNotActiveAckedAlarms_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForActiveAlarmsCount > -1 Then
                            GParamList.Add("UseTagValueForActiveAlarmsCount")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForActiveAlarmsCount_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForActiveAlarmsCount > -1 Then
                            GParamList.Add("TagForActiveAlarmsCount")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForActiveAlarmsCount_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForActiveNotAckedAlarmsCount > -1 Then
                            GParamList.Add("UseTagValueForActiveNotAckedAlarmsCount")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForActiveNotAckedAlarmsCount_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForActiveNotAckedAlarmsCount > -1 Then
                            GParamList.Add("TagForActiveNotAckedAlarmsCount")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForActiveNotAckedAlarmsCount_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForActiveAckedAlarmsCount > -1 Then
                            GParamList.Add("UseTagValueForActiveAckedAlarmsCount")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForActiveAckedAlarmsCount_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForActiveAckedAlarmsCount > -1 Then
                            GParamList.Add("TagForActiveAckedAlarmsCount")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForActiveAckedAlarmsCount_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForNotActiveNotAckedAlarmsCount > -1 Then
                            GParamList.Add("UseTagValueForNotActiveNotAckedAlarmsCount")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForNotActiveNotAckedAlarmsCount_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForNotActiveNotAckedAlarmsCount > -1 Then
                            GParamList.Add("TagForNotActiveNotAckedAlarmsCount")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForNotActiveNotAckedAlarmsCount_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForNotActiveAckedAlarmsCount > -1 Then
                            GParamList.Add("UseTagValueForNotActiveAckedAlarmsCount")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForNotActiveAckedAlarmsCount_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForNotActiveAckedAlarmsCount > -1 Then
                            GParamList.Add("TagForNotActiveAckedAlarmsCount")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForNotActiveAckedAlarmsCount_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForNumberOfActiveAlarmsInPeriod > -1 Then
                            GParamList.Add("UseTagValueForNumberOfActiveAlarmsInPeriod")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForNumberOfActiveAlarmsInPeriod_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForNumberOfActiveAlarmsInPeriod > -1 Then
                            GParamList.Add("TagForNumberOfActiveAlarmsInPeriod")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForNumberOfActiveAlarmsInPeriod_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TimePeriodForNumberOfActiveAlarms > -1 Then
                            GParamList.Add("TimePeriodForNumberOfActiveAlarms")
                            ReDim GParamvalues(GParamCounter)
                            Param_TimePeriodForNumberOfActiveAlarms_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_StoreNumberOfActiveAlarmsInPeriod > -1 Then
                            GParamList.Add("StoreNumberOfActiveAlarmsInPeriod")
                            ReDim GParamvalues(GParamCounter)
                            Param_StoreNumberOfActiveAlarmsInPeriod_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_FolderPathForNumberOfActiveAlarmsInPeriod > -1 Then
                            GParamList.Add("FolderPathForNumberOfActiveAlarmsInPeriod")
                            ReDim GParamvalues(GParamCounter)
                            Param_FolderPathForNumberOfActiveAlarmsInPeriod_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailCCAddress > -1 Then
                            ' With every column present, this CC slot comes after
                            ' FolderPathForNumberOfActiveAlarmsInPeriod, not after EMailToAddress.
                            GParamList.Add("EMailCCAddress")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailCCAddress_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod > -1 Then
                            GParamList.Add("UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForNumberOfAlarmsStillActiveMoreThanPeriod > -1 Then
                            GParamList.Add("TagForNumberOfAlarmsStillActiveMoreThanPeriod")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForNumberOfAlarmsStillActiveMoreThanPeriod_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TimePeriodForNumberOfAlarmsStillActive > -1 Then
                            GParamList.Add("TimePeriodForNumberOfAlarmsStillActive")
                            ReDim GParamvalues(GParamCounter)
                            Param_TimePeriodForNumberOfAlarmsStillActive_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailDateOffset > -1 Then
                            ' EMailDateOffset's slot follows the still-active period settings.
                            GParamList.Add("EMailDateOffset")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailDateOffset_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EmailSSL > -1 Then
                            ' The parameter name sent here is EMailSSL, while the neighbouring TLS
                            ' and SSL3 entries use Email.
                            GParamList.Add("EMailSSL")
                            ReDim GParamvalues(GParamCounter)
                            Param_EmailSSL_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EmailSSL3 > -1 Then
                            GParamList.Add("EmailSSL3")
                            ReDim GParamvalues(GParamCounter)
                            Param_EmailSSL3_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EmailTLS > -1 Then
                            GParamList.Add("EmailTLS")
                            ReDim GParamvalues(GParamCounter)
                            Param_EmailTLS_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EmailTLS11 > -1 Then
                            GParamList.Add("EmailTLS11")
                            ReDim GParamvalues(GParamCounter)
                            Param_EmailTLS11_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EmailTLS12 > -1 Then
                            GParamList.Add("EmailTLS12")
                            ReDim GParamvalues(GParamCounter)
                            Param_EmailTLS12_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_AlternateMailConnection > -1 Then
                            GParamList.Add("AlternateMailConnection")
                            ReDim GParamvalues(GParamCounter)
                            Param_AlternateMailConnection_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailResend > -1 Then
                            GParamList.Add("EMailResend")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailResend_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailResendContinuously > -1 Then
                            GParamList.Add("EMailResendContinuously")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailResendContinuously_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_EMailResendToAddress > -1 Then
                            GParamList.Add("EMailResendToAddress")
                            ReDim GParamvalues(GParamCounter)
                            Param_EMailResendToAddress_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForEMailResendToAddress > -1 Then
                            GParamList.Add("UseTagValueForEMailResendToAddress")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForEMailResendToAddress_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForEMailResendToAddress > -1 Then
                            GParamList.Add("TagForEMailResendToAddress")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForEMailResendToAddress_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_ResendIncludeActiveAlarm > -1 Then
                            ' ResendInclude names carry no EMail prefix, matching their headers.
                            GParamList.Add("ResendIncludeActiveAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_ResendIncludeActiveAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_ResendIncludeNotActiveAlarm > -1 Then
                            GParamList.Add("ResendIncludeNotActiveAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_ResendIncludeNotActiveAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_ResendIncludeActiveAckedAlarm > -1 Then
                            GParamList.Add("ResendIncludeActiveAckedAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_ResendIncludeActiveAckedAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_ResendIncludeNotActiveAckedAlarm > -1 Then
                            GParamList.Add("ResendIncludeNotActiveAckedAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_ResendIncludeNotActiveAckedAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_ResendTimeDelay > -1 Then
                            GParamList.Add("ResendTimeDelay")
                            ReDim GParamvalues(GParamCounter)
                            Param_ResendTimeDelay_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSAlarms > -1 Then
                            GParamList.Add("SMSAlarms")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSAlarms_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSProvider > -1 Then
                            GParamList.Add("SMSProvider")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSProvider_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSFromNumber > -1 Then
                            GParamList.Add("SMSFromNumber")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSFromNumber_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSToNumber > -1 Then
                            GParamList.Add("SMSToNumber")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSToNumber_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForSMSToNumber > -1 Then
                            GParamList.Add("UseTagValueForSMSToNumber")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForSMSToNumber_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForSMSToNumber > -1 Then
                            GParamList.Add("TagForSMSToNumber")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForSMSToNumber_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSAccountUsername > -1 Then
                            GParamList.Add("SMSAccountUsername")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSAccountUsername_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSAccountAPIKey > -1 Then
                            GParamList.Add("SMSAccountAPIKey")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSAccountAPIKey_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSAccountSID > -1 Then
                            GParamList.Add("SMSAccountSID")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSAccountSID_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSAuthenticationToken > -1 Then
                            GParamList.Add("SMSAuthenticationToken")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSAuthenticationToken_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSIncludeAlarmID > -1 Then
                            GParamList.Add("SMSIncludeAlarmID")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSIncludeAlarmID_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSIncludeAlarmType > -1 Then
                            GParamList.Add("SMSIncludeAlarmType")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSIncludeAlarmType_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSIncludeAlarmGroup > -1 Then
                            GParamList.Add("SMSIncludeAlarmGroup")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSIncludeAlarmGroup_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSIncludeAlarmPriority > -1 Then
                            GParamList.Add("SMSIncludeAlarmPriority")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSIncludeAlarmPriority_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSIncludeAlarmText > -1 Then
                            GParamList.Add("SMSIncludeAlarmText")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSIncludeAlarmText_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSIncludeAlarmActiveStatus > -1 Then
                            GParamList.Add("SMSIncludeAlarmActiveStatus")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSIncludeAlarmActiveStatus_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSIncludeAlarmAcknowledgedStatus > -1 Then
                            GParamList.Add("SMSIncludeAlarmAcknowledgedStatus")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSIncludeAlarmAcknowledgedStatus_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSIncludeTimeDelay > -1 Then
                            GParamList.Add("SMSIncludeTimeDelay")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSIncludeTimeDelay_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSIncludeAlarmValue > -1 Then
                            GParamList.Add("SMSIncludeAlarmValue")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSIncludeAlarmValue_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSAlarmValueFormat > -1 Then
                            GParamList.Add("SMSAlarmValueFormat")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSAlarmValueFormat_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSIncludeClearedValue > -1 Then
                            GParamList.Add("SMSIncludeClearedValue")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSIncludeClearedValue_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSClearedValueFormat > -1 Then
                            GParamList.Add("SMSClearedValueFormat")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSClearedValueFormat_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSIncludeAlarmTime > -1 Then
                            GParamList.Add("SMSIncludeAlarmTime")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSIncludeAlarmTime_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSIncludeClearedTime > -1 Then
                            GParamList.Add("SMSIncludeClearedTime")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSIncludeClearedTime_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSIncludeAcknowledgedTime > -1 Then
                            GParamList.Add("SMSIncludeAcknowledgedTime")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSIncludeAcknowledgedTime_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSDateAndTimeFormat > -1 Then
                            GParamList.Add("SMSDateAndTimeFormat")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSDateAndTimeFormat_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSIncludeAlarmLimit > -1 Then
                            GParamList.Add("SMSIncludeAlarmLimit")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSIncludeAlarmLimit_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSAlarmLimitFormat > -1 Then
                            GParamList.Add("SMSAlarmLimitFormat")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSAlarmLimitFormat_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSIncludeDocument > -1 Then
                            GParamList.Add("SMSIncludeDocument")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSIncludeDocument_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSIncludeComment > -1 Then
                            GParamList.Add("SMSIncludeComment")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSIncludeComment_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSDisableSendingMultipleSMS > -1 Then
                            GParamList.Add("SMSDisableSendingMultipleSMS")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSDisableSendingMultipleSMS_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSDisableSendingTimePeriodMinutes > -1 Then
                            GParamList.Add("SMSDisableSendingTimePeriodMinutes")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSDisableSendingTimePeriodMinutes_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSIncludeItemNames > -1 Then
                            GParamList.Add("SMSIncludeItemNames")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSIncludeItemNames_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSDateOffset > -1 Then
                            GParamList.Add("SMSDateOffset")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSDateOffset_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSResend > -1 Then
                            GParamList.Add("SMSResend")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSResend_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSResendContinuously > -1 Then
                            GParamList.Add("SMSResendContinuously")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSResendContinuously_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSResendToNumber > -1 Then
                            GParamList.Add("SMSResendToNumber")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSResendToNumber_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForSMSResendToNumber > -1 Then
                            GParamList.Add("UseTagValueForSMSResendToNumber")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForSMSResendToNumber_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForSMSResendToNumber > -1 Then
                            GParamList.Add("TagForSMSResendToNumber")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForSMSResendToNumber_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSResendIncludeActiveAlarm > -1 Then
                            GParamList.Add("SMSResendIncludeActiveAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSResendIncludeActiveAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSResendIncludeNotActiveAlarm > -1 Then
                            GParamList.Add("SMSResendIncludeNotActiveAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSResendIncludeNotActiveAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSResendIncludeActiveAckedAlarm > -1 Then
                            GParamList.Add("SMSResendIncludeActiveAckedAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSResendIncludeActiveAckedAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSResendIncludeNotActiveAckedAlarm > -1 Then
                            GParamList.Add("SMSResendIncludeNotActiveAckedAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSResendIncludeNotActiveAckedAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_SMSResendTimeDelay > -1 Then
                            GParamList.Add("SMSResendTimeDelay")
                            ReDim GParamvalues(GParamCounter)
                            Param_SMSResendTimeDelay_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceAlarms > -1 Then
                            GParamList.Add("VoiceAlarms")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceAlarms_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceProvider > -1 Then
                            GParamList.Add("VoiceProvider")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceProvider_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceFromNumber > -1 Then
                            GParamList.Add("VoiceFromNumber")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceFromNumber_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceToNumber > -1 Then
                            GParamList.Add("VoiceToNumber")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceToNumber_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForVoiceToNumber > -1 Then
                            GParamList.Add("UseTagValueForVoiceToNumber")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForVoiceToNumber_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForVoiceToNumber > -1 Then
                            GParamList.Add("TagForVoiceToNumber")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForVoiceToNumber_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceAccountUsername > -1 Then
                            GParamList.Add("VoiceAccountUsername")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceAccountUsername_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceAccountAPIKey > -1 Then
                            GParamList.Add("VoiceAccountAPIKey")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceAccountAPIKey_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceLanguage > -1 Then
                            GParamList.Add("VoiceLanguage")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceLanguage_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceAccountSID > -1 Then
                            GParamList.Add("VoiceAccountSID")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceAccountSID_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceAuthenticationToken > -1 Then
                            GParamList.Add("VoiceAuthenticationToken")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceAuthenticationToken_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceIncludeAlarmID > -1 Then
                            GParamList.Add("VoiceIncludeAlarmID")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceIncludeAlarmID_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceIncludeAlarmType > -1 Then
                            GParamList.Add("VoiceIncludeAlarmType")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceIncludeAlarmType_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceIncludeAlarmGroup > -1 Then
                            GParamList.Add("VoiceIncludeAlarmGroup")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceIncludeAlarmGroup_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceIncludeAlarmPriority > -1 Then
                            GParamList.Add("VoiceIncludeAlarmPriority")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceIncludeAlarmPriority_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceIncludeAlarmText > -1 Then
                            GParamList.Add("VoiceIncludeAlarmText")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceIncludeAlarmText_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceIncludeAlarmActiveStatus > -1 Then
                            GParamList.Add("VoiceIncludeAlarmActiveStatus")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceIncludeAlarmActiveStatus_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceIncludeAlarmAcknowledgedStatus > -1 Then
                            GParamList.Add("VoiceIncludeAlarmAcknowledgedStatus")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceIncludeAlarmAcknowledgedStatus_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceIncludeTimeDelay > -1 Then
                            GParamList.Add("VoiceIncludeTimeDelay")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceIncludeTimeDelay_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceIncludeAlarmValue > -1 Then
                            GParamList.Add("VoiceIncludeAlarmValue")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceIncludeAlarmValue_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceAlarmValueFormat > -1 Then
                            GParamList.Add("VoiceAlarmValueFormat")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceAlarmValueFormat_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceIncludeClearedValue > -1 Then
                            GParamList.Add("VoiceIncludeClearedValue")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceIncludeClearedValue_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceClearedValueFormat > -1 Then
                            GParamList.Add("VoiceClearedValueFormat")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceClearedValueFormat_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceIncludeAlarmTime > -1 Then
                            GParamList.Add("VoiceIncludeAlarmTime")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceIncludeAlarmTime_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceIncludeClearedTime > -1 Then
                            GParamList.Add("VoiceIncludeClearedTime")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceIncludeClearedTime_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceIncludeAcknowledgedTime > -1 Then
                            GParamList.Add("VoiceIncludeAcknowledgedTime")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceIncludeAcknowledgedTime_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceDateAndTimeFormat > -1 Then
                            GParamList.Add("VoiceDateAndTimeFormat")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceDateAndTimeFormat_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceIncludeAlarmLimit > -1 Then
                            GParamList.Add("VoiceIncludeAlarmLimit")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceIncludeAlarmLimit_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceAlarmLimitFormat > -1 Then
                            GParamList.Add("VoiceAlarmLimitFormat")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceAlarmLimitFormat_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceIncludeDocument > -1 Then
                            GParamList.Add("VoiceIncludeDocument")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceIncludeDocument_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceIncludeComment > -1 Then
                            GParamList.Add("VoiceIncludeComment")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceIncludeComment_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceDisableSendingMultipleVoice > -1 Then
                            GParamList.Add("VoiceDisableSendingMultipleVoice")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceDisableSendingMultipleVoice_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceDisableSendingTimePeriodMinutes > -1 Then
                            GParamList.Add("VoiceDisableSendingTimePeriodMinutes")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceDisableSendingTimePeriodMinutes_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceIncludeItemNames > -1 Then
                            GParamList.Add("VoiceIncludeItemNames")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceIncludeItemNames_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceDateOffset > -1 Then
                            GParamList.Add("VoiceDateOffset")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceDateOffset_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceResend > -1 Then
                            GParamList.Add("VoiceResend")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceResend_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceResendContinuously > -1 Then
                            GParamList.Add("VoiceResendContinuously")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceResendContinuously_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceResendToNumber > -1 Then
                            GParamList.Add("VoiceResendToNumber")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceResendToNumber_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_UseTagValueForVoiceResendToNumber > -1 Then
                            GParamList.Add("UseTagValueForVoiceResendToNumber")
                            ReDim GParamvalues(GParamCounter)
                            Param_UseTagValueForVoiceResendToNumber_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_TagForVoiceResendToNumber > -1 Then
                            GParamList.Add("TagForVoiceResendToNumber")
                            ReDim GParamvalues(GParamCounter)
                            Param_TagForVoiceResendToNumber_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceResendIncludeActiveAlarm > -1 Then
                            GParamList.Add("VoiceResendIncludeActiveAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceResendIncludeActiveAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceResendIncludeNotActiveAlarm > -1 Then
                            GParamList.Add("VoiceResendIncludeNotActiveAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceResendIncludeNotActiveAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceResendIncludeActiveAckedAlarm > -1 Then
                            GParamList.Add("VoiceResendIncludeActiveAckedAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceResendIncludeActiveAckedAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceResendIncludeNotActiveAckedAlarm > -1 Then
                            GParamList.Add("VoiceResendIncludeNotActiveAckedAlarm")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceResendIncludeNotActiveAckedAlarm_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                        If Param_VoiceResendTimeDelay > -1 Then
                            ' The last build block. Once it runs, GParamList and GParamvalues both
                            ' have GParamCounter entries and keep that size for every row.
                            GParamList.Add("VoiceResendTimeDelay")
                            ReDim GParamvalues(GParamCounter)
                            Param_VoiceResendTimeDelay_Index = GParamCounter
                            GParamCounter = GParamCounter + 1
                        End If

                    Else

                        'parse row into fields
                        ReDim Notification(-1)
                        ' A blank line gives zero fields. cParamCount is at least 1 because Split
                        ' always returns at least one element, so a blank line is listed as a
                        ' failed row rather than skipped.
                        LineLength = strLine.Length
                        ' tstr is cleared per row so nothing from the previous row can be carried
                        ' into this row's first field.
                        tstr = ""

                        ' A line of only spaces is scanned and yields one empty field. Against a
                        ' one-column header it therefore passes the count check with an empty
                        ' group name.
                        If LineLength > 0 Then
                            ' GLoop is also moved forward inside the body when a quoted field is
                            ' consumed. The For loop's Next then adds one to whatever value was
                            ' left there.
                            For GLoop = 0 To LineLength - 1

                                ' Every delimiter outside a quoted field ends the current field,
                                ' so two adjacent delimiters produce an empty field: a,,b gives a,
                                ' an empty field and b.
                                If strLine(GLoop) = delim Then

                                    ' Grows the array by one. The new upper bound equals the old
                                    ' length, so a length of 2 becomes 3 and the new slot is at
                                    ' index 2.
                                    ReDim Preserve Notification(Notification.GetLength(0))
                                    ' Every field is trimmed, including text that was inside
                                    ' quotes. " b " and "" b "" both become b.
                                    Notification(Notification.GetLength(0) - 1) = tstr.Trim
                                    ' The quote check that follows looks only at the very next
                                    ' character. So x, "a,b" with a space before the quote is not
                                    ' treated as quoted and yields x, "a and b.
                                    tstr = ""

                                    ' A quote right after a delimiter starts the quote-aware scan,
                                    ' which keeps delimiters inside the value and turns a doubled
                                    ' quote into one. The GLoop + 2 bound requires at least one
                                    ' character after the opening quote. AndAlso keeps
                                    ' strLine(GLoop + 1) from being read unless that bound holds.
                                    If GLoop + 2 < LineLength AndAlso strLine(GLoop + 1) = """"c Then
                                        ' Skips both the delimiter and the opening quote, so the
                                        ' scan below starts on the first character inside the
                                        ' quotes. The opening quote is never copied into the
                                        ' field.
                                        GLoop = GLoop + 2
                                        ' qc counts quotes met in this quoted field. It starts at
                                        ' 1 because the opening quote has already been passed,
                                        ' which is what makes the even test work for the closing
                                        ' quote.
                                        qc = 1
                                        ' qskip must start False for each quoted field. A True
                                        ' left over from an earlier field would drop the first
                                        ' character of this one.
                                        qskip = False
                                        ' Both exits that close the field set GLoop to where the
                                        ' outer loop should resume. This scan has already copied
                                        ' the characters it passed.
                                        For QLoop = GLoop To LineLength - 1
                                            ' Every quote inside the field passes through here,
                                            ' whether it opens a doubled pair, ends one or closes
                                            ' the field.
                                            If strLine(QLoop) = """"c Then
                                                qc = qc + 1
                                                ' A quote that is the last character of the line
                                                ' ends the field and the row. The field is pushed
                                                ' here because no later delimiter will push it.
                                                If QLoop = LineLength - 1 Then
                                                    ' For x,"a" the closing quote is the last character,
                                                    ' so a is pushed here and the row gives x and a.
                                                    ReDim Preserve Notification(Notification.GetLength(0))
                                                    ' Trimmed like any other field: x," a " gives x and
                                                    ' a.
                                                    Notification(Notification.GetLength(0) - 1) = tstr.Trim
                                                    tstr = ""
                                                    ' Setting GLoop to the last index ends the outer
                                                    ' loop after this pass. tstr was cleared, so the
                                                    ' final-field step below adds nothing more.
                                                    GLoop = QLoop
                                                    Exit For
                                                Else
                                                    ' A quote followed by the delimiter closes the field
                                                    ' only when the number of quotes seen so far is
                                                    ' even. qc started at 1 for the opening quote, so an
                                                    ' even count means the opening quote, any doubled
                                                    ' pairs and this closing quote balance. An odd count
                                                    ' means the delimiter is part of the value. For
                                                    ' x,"a"",b",y the fields come out as x, a",b and y,
                                                    ' because the doubled quote raises the count to 3
                                                    ' before the embedded comma.
                                                    If strLine(QLoop + 1) = delim And qc Mod 2 = 0 Then
                                                        ' The closing quote itself is never copied, because
                                                        ' Exit For leaves before the copy step below.
                                                        ReDim Preserve Notification(Notification.GetLength(0))
                                                        Notification(Notification.GetLength(0) - 1) = tstr.Trim
                                                        tstr = ""
                                                        ' Leaves GLoop on the delimiter that follows the
                                                        ' closing quote. The outer Next then moves one past
                                                        ' it, so the outer loop never sees that delimiter
                                                        ' and does not push a second, empty field for it.
                                                        ' For x,"a,b",y the fields come out as x, a,b and y.
                                                        GLoop = QLoop + 1
                                                        Exit For
                                                    End If
                                                End If
                                            End If

                                            ' qskip is set by the first quote of a doubled pair,
                                            ' so the second quote of the pair is not copied.
                                            ' "a""b" becomes a"b.
                                            If qskip Then
                                                ' Clearing the flag right away means only one quote
                                                ' of each doubled pair is dropped. A run of four
                                                ' quotes inside a quoted field keeps two.
                                                qskip = False
                                            Else
                                                tstr = tstr & strLine(QLoop)
                                                ' Marks the next character for skipping when this
                                                ' one and the next are both quotes. The first quote
                                                ' of the pair has just been kept.
                                                If strLine(QLoop) = """"c And strLine(QLoop + 1) = """"c Then qskip = True
                                            End If
                                        Next
                                        ' When the quoted scan stopped on the last character,
                                        ' GLoop is left there too, so the outer loop ends after
                                        ' its Next.
                                        If QLoop = LineLength - 1 Then GLoop = QLoop
                                    End If

                                ElseIf GLoop > 0 And GLoop < LineLength - 1 Then
                                    ' Outside the quote-aware scan, a quote next to a delimiter is
                                    ' treated as a field boundary quote and dropped. Any other
                                    ' quote is kept as data, so a"b stays a"b. This is also where
                                    ' the closing quote of a quoted first field is removed.
                                    If Not ((strLine(GLoop - 1) = delim Or strLine(GLoop + 1) = delim) And strLine(GLoop) = """"c) Then
                                        ' A quote next to a delimiter is dropped even when it is
                                        ' part of the data, so a",b gives a and b.
                                        tstr = tstr & strLine(GLoop)
                                    End If
                                ElseIf strLine(GLoop) <> """"c Then
                                    ' Only the first and last characters reach this branch. The
                                    ' opening quote of a first field is dropped here, but
                                    ' delimiters inside it are not protected: "a,b",c yields a, b
                                    ' and c.
                                    tstr = tstr & strLine(GLoop)
                                End If
                            Next

                            ' Adds the field after the last delimiter. No delimiter follows it to
                            ' trigger the push inside the loop.
                            If tstr.Length > 0 Then
                                ' Only reached when tstr is not empty. A row ending in the
                                ' delimiter, such as a,b, gives two fields, not three, and fails
                                ' the count check against a three-column header.
                                ReDim Preserve Notification(Notification.GetLength(0))
                                Notification(Notification.GetLength(0) - 1) = tstr.Trim
                                tstr = ""
                            End If
                        End If

                        ' Counted after parsing, so delimiters inside quoted fields are already
                        ' resolved: x,"a,b" counts as two fields.
                        gParamCount = Notification.GetLength(0)
                        ' Row numbers count data rows only and start at 1 for the line after the
                        ' header. Rows that fail are counted too. With a header and three rows
                        ' where the second row is short, the message reports row 2.
                        LCount = LCount + 1

                        ' Each row must give exactly as many fields as the header had.
                        ' Unrecognised header columns count too, so an ignored column still needs
                        ' a cell. Matching counts also guarantee that every Param_ position, which
                        ' is always below cParamCount, is a valid index into Notification.
                        If gParamCount <> cParamCount Then
                            'Error
                            If colErrors = "" Then
                                ' The first failed row is written without a separator and later
                                ' ones follow ", ". Three failures give "2, 5, 7".
                                colErrors = colErrors & LCount.ToString
                            Else
                                colErrors = colErrors & ", " & LCount.ToString
                            End If
                        Else

                            ' Param_Name is always 0 or more here, because the header step returns
                            ' early when the name column is missing. The count check above makes
                            ' the index valid.
                            strval = Notification(Param_Name)
                            ' Reset for every row, so a group found on the previous row cannot let
                            ' this row's values be sent.
                            bField = False
                            ' Reset for every row. A True left over would keep an existing group
                            ' out of the updated count.
                            bNotificationfound = False

                            ' The lock is held only for the lookup. It is released before
                            ' SecureAddAlarmNotification is called.
                            SyncLock (AlarmNotifications.colNotifications)
                                ' The key is the trimmed name cell, so a name with spaces around
                                ' it in the file refers to the same group as the bare name.
                                If AlarmNotifications.colNotifications.ContainsKey(strval) Then
                                    ' An existing group skips the add call and goes straight to
                                    ' the value step.
                                    bField = True
                                End If
                            End SyncLock

                            If Not bField Then
                                ' Called only for names not yet in colNotifications. Success is
                                ' not taken from this call; it is judged by the presence check
                                ' that follows.
                                SecureAddAlarmNotification("", "", strval, True, True)

                                ' Re-checks presence after the add. A group that is present now is
                                ' counted as added by this row, whoever put it there.
                                SyncLock (AlarmNotifications.colNotifications)
                                    ' Checked under the lock again, because the add call ran
                                    ' outside it.
                                    If AlarmNotifications.colNotifications.ContainsKey(strval) Then
                                        bField = True
                                        AlarmNotificationAdded = AlarmNotificationAdded + 1
                                        ' bNotificationfound is True only when this row created
                                        ' the group, so the group is not also counted as updated
                                        ' below. When a name appears twice in the file, the first
                                        ' row counts as added and the later row as updated.
                                        bNotificationfound = True
                                    End If
                                End SyncLock
                            End If

                            ' When the group is still missing after the add attempt, the row
                            ' number is recorded and none of the row's values are sent.
                            If Not bField Then
                                ' A missing group is reported in the same way as a short or long
                                ' row, so the message alone does not say which check failed.
                                If colErrors = "" Then
                                    colErrors = colErrors & LCount.ToString
                                Else
                                    colErrors = colErrors & ", " & LCount.ToString
                                End If
                            Else
                                ' Every slot that the header step created has a matching block
                                ' here, and the count check guarantees every cell exists. Each row
                                ' therefore overwrites every slot of GParamvalues, and no value
                                ' from an earlier row remains.
                                If Param_Name_Index > -1 Then
                                    ' The Name value is the same text as strval, which is also
                                    ' passed separately as the group to set.
                                    GParamvalues(Param_Name_Index) = Notification(Param_Name)
                                End If

                                If Param_NetworkNodes_Index > -1 Then
                                    ' Network Nodes holds several nodes separated by semicolons
                                    ' and is sent as a string array. NodeA;NodeB becomes {"NodeA",
                                    ' "NodeB"}.
                                    networknodes = Notification(Param_NetworkNodes).Split(";")
                                    ' Split pieces are not trimmed and empty pieces are kept.
                                    ' NodeA; NodeB gives NodeA and a second piece with a leading
                                    ' space. An empty cell gives one empty string, unlike the
                                    ' empty case of Alarm Groups.
                                    GParamvalues(Param_NetworkNodes_Index) = networknodes
                                End If

                                If Param_IncludeActiveAlarm_Index > -1 Then
                                    ' The cell text goes in unchanged. A cell reading True puts
                                    ' the String True in this slot, not a Boolean.
                                    GParamvalues(Param_IncludeActiveAlarm_Index) = Notification(Param_IncludeActiveAlarm)
                                End If

                                If Param_IncludeNotActiveAlarm_Index > -1 Then
                                    GParamvalues(Param_IncludeNotActiveAlarm_Index) = Notification(Param_IncludeNotActiveAlarm)
                                End If

                                If Param_IncludeActiveAckedAlarm_Index > -1 Then
                                    GParamvalues(Param_IncludeActiveAckedAlarm_Index) = Notification(Param_IncludeActiveAckedAlarm)
                                End If

                                If Param_IncludeNotActiveAckedAlarm_Index > -1 Then
                                    GParamvalues(Param_IncludeNotActiveAckedAlarm_Index) = Notification(Param_IncludeNotActiveAckedAlarm)
                                End If

                                If Param_IncludeSystemAlarm_Index > -1 Then
                                    GParamvalues(Param_IncludeSystemAlarm_Index) = Notification(Param_IncludeSystemAlarm)
                                End If

                                If Param_IncludeOPCAlarm_Index > -1 Then
                                    GParamvalues(Param_IncludeOPCAlarm_Index) = Notification(Param_IncludeOPCAlarm)
                                End If

                                If Param_IncludeTagClientAlarm_Index > -1 Then
                                    GParamvalues(Param_IncludeTagClientAlarm_Index) = Notification(Param_IncludeTagClientAlarm)
                                End If

                                If Param_IncludeHighHighAlarm_Index > -1 Then
                                    GParamvalues(Param_IncludeHighHighAlarm_Index) = Notification(Param_IncludeHighHighAlarm)
                                End If

                                If Param_IncludeHighAlarm_Index > -1 Then
                                    GParamvalues(Param_IncludeHighAlarm_Index) = Notification(Param_IncludeHighAlarm)
                                End If

                                If Param_IncludeLowAlarm_Index > -1 Then
                                    GParamvalues(Param_IncludeLowAlarm_Index) = Notification(Param_IncludeLowAlarm)
                                End If

                                If Param_IncludeLowLowAlarm_Index > -1 Then
                                    GParamvalues(Param_IncludeLowLowAlarm_Index) = Notification(Param_IncludeLowLowAlarm)
                                End If

                                If Param_IncludeDigitalAlarm_Index > -1 Then
                                    GParamvalues(Param_IncludeDigitalAlarm_Index) = Notification(Param_IncludeDigitalAlarm)
                                End If

                                If Param_IncludeROCAlarm_Index > -1 Then
                                    GParamvalues(Param_IncludeROCAlarm_Index) = Notification(Param_IncludeROCAlarm)
                                End If

                                If Param_IncludeTagEvents_Index > -1 Then
                                    GParamvalues(Param_IncludeTagEvents_Index) = Notification(Param_IncludeTagEvents)
                                End If

                                If Param_IncludeOperatorEvents_Index > -1 Then
                                    GParamvalues(Param_IncludeOperatorEvents_Index) = Notification(Param_IncludeOperatorEvents)
                                End If

                                If Param_MinPriority_Index > -1 Then
                                    ' Convert.ToInt32 throws on empty, non-numeric or out-of-range
                                    ' text. That exception ends the whole import through the Catch
                                    ' below, and the function returns Nothing. Earlier rows stay
                                    ' applied, and this row's group may already have been created
                                    ' by the add step without any of its values.
                                    GParamvalues(Param_MinPriority_Index) = Convert.ToInt32(Notification(Param_MinPriority))
                                End If

                                If Param_MaxPriority_Index > -1 Then
                                    ' Follows the same rule as Min Priority: text that is not a
                                    ' valid integer ends the whole import instead of failing only
                                    ' this row.
                                    GParamvalues(Param_MaxPriority_Index) = Convert.ToInt32(Notification(Param_MaxPriority))
                                End If

                                If Param_AlarmGroups_Index > -1 Then
                                    ' An empty Alarm Groups cell is sent as a zero-length array
                                    ' rather than as an array holding one empty name.
                                    If Notification(Param_AlarmGroups) = "" Then
                                        Dim t1(-1) As String
                                        ' A fresh zero-length array is stored in the slot, so the
                                        ' previous row's groups are not carried over.
                                        GParamvalues(Param_AlarmGroups_Index) = t1
                                    Else
                                        ' Alarm groups are separated by semicolons. Pumps;Tanks
                                        ' becomes {"Pumps", "Tanks"}.
                                        alarmgroups = Notification(Param_AlarmGroups).Split(";")
                                        ' Pieces keep their spaces, and empty pieces stay:
                                        ' Pumps;;Tanks gives three names, the middle one empty.
                                        GParamvalues(Param_AlarmGroups_Index) = alarmgroups
                                    End If
                                End If

                                If Param_NotificationActive_Index > -1 Then
                                    ' Notification Active is sent as text, like the include flags.
                                    GParamvalues(Param_NotificationActive_Index) = Notification(Param_NotificationActive)
                                End If

                                If Param_WebhookAlarms_Index > -1 Then
                                    GParamvalues(Param_WebhookAlarms_Index) = Notification(Param_WebhookAlarms)
                                End If

                                If Param_WebhookTitle_Index > -1 Then
                                    GParamvalues(Param_WebhookTitle_Index) = Notification(Param_WebhookTitle)
                                End If

                                If Param_WebhookDisableSendingMultiple_Index > -1 Then
                                    GParamvalues(Param_WebhookDisableSendingMultiple_Index) = Notification(Param_WebhookDisableSendingMultiple)
                                End If

                                If Param_WebhookDisableSendingTimePeriodMinutes_Index > -1 Then
                                    ' The webhook period is sent as an Integer. Text that does not
                                    ' parse gives 0: "15" gives 15, while "7.5" and "" both give
                                    ' 0.
                                    Dim ivalue As Integer = 0
                                    ' The result of TryParse is not checked. ivalue stays 0 on
                                    ' failure because TryParse sets its output to 0 when parsing
                                    ' fails.
                                    Int32.TryParse(Notification(Param_WebhookDisableSendingTimePeriodMinutes), ivalue)
                                    ' An Integer is stored, so this slot's type differs from the
                                    ' text slots around it. A cell of 15 stores 15 and abc stores
                                    ' 0.
                                    GParamvalues(Param_WebhookDisableSendingTimePeriodMinutes_Index) = ivalue
                                End If

                                If Param_WebhookResend_Index > -1 Then
                                    GParamvalues(Param_WebhookResend_Index) = Notification(Param_WebhookResend)
                                End If

                                If Param_WebhookResendContinuously_Index > -1 Then
                                    GParamvalues(Param_WebhookResendContinuously_Index) = Notification(Param_WebhookResendContinuously)
                                End If

                                If Param_WebhookResendTimeDelay_Index > -1 Then
                                    ' The webhook resend delay is sent as a Double, parsed with
                                    ' the current culture's number format. Text that does not
                                    ' parse gives 0. Under a culture that uses a point as its
                                    ' decimal sign, "2.5" gives 2.5.
                                    Dim dvalue As Double = 0
                                    Double.TryParse(Notification(Param_WebhookResendTimeDelay), dvalue)
                                    ' A Double is stored. A cell of abc stores 0 and a cell of 3
                                    ' stores the Double 3.
                                    GParamvalues(Param_WebhookResendTimeDelay_Index) = dvalue
                                End If

                                If Param_WebhookEnableAcknowledge_Index > -1 Then
                                    GParamvalues(Param_WebhookEnableAcknowledge_Index) = Notification(Param_WebhookEnableAcknowledge)
                                End If

                                If Param_WebhookAckBaseUrl_Index > -1 Then
                                    GParamvalues(Param_WebhookAckBaseUrl_Index) = Notification(Param_WebhookAckBaseUrl)
                                End If

                                If Param_UseTagValueToActivateNotification_Index > -1 Then
                                    GParamvalues(Param_UseTagValueToActivateNotification_Index) = Notification(Param_UseTagValueToActivateNotification)
                                End If

                                If Param_TagForActivateNotification_Index > -1 Then
                                    GParamvalues(Param_TagForActivateNotification_Index) = Notification(Param_TagForActivateNotification)
                                End If

                                ' Apart from Network Nodes, Alarm Groups, the two priorities and
                                ' the two webhook numbers, every value is sent as the trimmed cell
                                ' text with no conversion here. This includes the other time
                                ' periods, port numbers and flags.
                                If Param_EMailAlarms_Index > -1 Then
                                    GParamvalues(Param_EMailAlarms_Index) = Notification(Param_EMailAlarms)
                                End If

                                If Param_EMailFromAddress_Index > -1 Then
                                    GParamvalues(Param_EMailFromAddress_Index) = Notification(Param_EMailFromAddress)
                                End If

                                If Param_EMailToAddress_Index > -1 Then
                                    GParamvalues(Param_EMailToAddress_Index) = Notification(Param_EMailToAddress)
                                End If

                                If Param_UseTagValueForEMailToAddress_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForEMailToAddress_Index) = Notification(Param_UseTagValueForEMailToAddress)
                                End If

                                If Param_TagForEMailToAddress_Index > -1 Then
                                    GParamvalues(Param_TagForEMailToAddress_Index) = Notification(Param_TagForEMailToAddress)
                                End If

                                If Param_EMailOutgoingMailServer_Index > -1 Then
                                    GParamvalues(Param_EMailOutgoingMailServer_Index) = Notification(Param_EMailOutgoingMailServer)
                                End If

                                If Param_EMailUseCredentials_Index > -1 Then
                                    GParamvalues(Param_EMailUseCredentials_Index) = Notification(Param_EMailUseCredentials)
                                End If

                                If Param_EMailOutgoingPortNumber_Index > -1 Then
                                    ' The port number stays text, so 587 is sent as the String
                                    ' 587.
                                    GParamvalues(Param_EMailOutgoingPortNumber_Index) = Notification(Param_EMailOutgoingPortNumber)
                                End If

                                If Param_EMailUsername_Index > -1 Then
                                    GParamvalues(Param_EMailUsername_Index) = Notification(Param_EMailUsername)
                                End If

                                If Param_EMailPassword_Index > -1 Then
                                    ' Copied as plain cell text, like the other account fields.
                                    GParamvalues(Param_EMailPassword_Index) = Notification(Param_EMailPassword)
                                End If

                                If Param_EmailSubject_Index > -1 Then
                                    GParamvalues(Param_EmailSubject_Index) = Notification(Param_EmailSubject)
                                End If

                                If Param_EMailSubjectFromAlarmMessage_Index > -1 Then
                                    GParamvalues(Param_EMailSubjectFromAlarmMessage_Index) = Notification(Param_EMailSubjectFromAlarmMessage)
                                End If

                                If Param_EMailIncludeAlarmID_Index > -1 Then
                                    GParamvalues(Param_EMailIncludeAlarmID_Index) = Notification(Param_EMailIncludeAlarmID)
                                End If

                                If Param_EMailIncludeAlarmType_Index > -1 Then
                                    GParamvalues(Param_EMailIncludeAlarmType_Index) = Notification(Param_EMailIncludeAlarmType)
                                End If

                                If Param_EMailIncludeAlarmGroup_Index > -1 Then
                                    GParamvalues(Param_EMailIncludeAlarmGroup_Index) = Notification(Param_EMailIncludeAlarmGroup)
                                End If

                                If Param_EMailIncludeAlarmPriority_Index > -1 Then
                                    GParamvalues(Param_EMailIncludeAlarmPriority_Index) = Notification(Param_EMailIncludeAlarmPriority)
                                End If

                                If Param_EMailIncludeAlarmText_Index > -1 Then
                                    GParamvalues(Param_EMailIncludeAlarmText_Index) = Notification(Param_EMailIncludeAlarmText)
                                End If

                                If Param_EMailIncludeAlarmActiveStatus_Index > -1 Then
                                    GParamvalues(Param_EMailIncludeAlarmActiveStatus_Index) = Notification(Param_EMailIncludeAlarmActiveStatus)
                                End If

                                If Param_EMailIncludeAlarmAcknowledgedStatus_Index > -1 Then
                                    GParamvalues(Param_EMailIncludeAlarmAcknowledgedStatus_Index) = Notification(Param_EMailIncludeAlarmAcknowledgedStatus)
                                End If

                                If Param_EMailIncludeTimeDelay_Index > -1 Then
                                    GParamvalues(Param_EMailIncludeTimeDelay_Index) = Notification(Param_EMailIncludeTimeDelay)
                                End If

                                If Param_EMailIncludeAlarmValue_Index > -1 Then
                                    GParamvalues(Param_EMailIncludeAlarmValue_Index) = Notification(Param_EMailIncludeAlarmValue)
                                End If

                                If Param_EMailAlarmValueFormat_Index > -1 Then
                                    GParamvalues(Param_EMailAlarmValueFormat_Index) = Notification(Param_EMailAlarmValueFormat)
                                End If

                                If Param_EMailIncludeClearedValue_Index > -1 Then
                                    GParamvalues(Param_EMailIncludeClearedValue_Index) = Notification(Param_EMailIncludeClearedValue)
                                End If

                                If Param_EMailClearedValueFormat_Index > -1 Then
                                    GParamvalues(Param_EMailClearedValueFormat_Index) = Notification(Param_EMailClearedValueFormat)
                                End If

                                If Param_EMailIncludeAlarmTime_Index > -1 Then
                                    GParamvalues(Param_EMailIncludeAlarmTime_Index) = Notification(Param_EMailIncludeAlarmTime)
                                End If

                                If Param_EMailIncludeClearedTime_Index > -1 Then
                                    GParamvalues(Param_EMailIncludeClearedTime_Index) = Notification(Param_EMailIncludeClearedTime)
                                End If

                                If Param_EMailIncludeAcknowledgedTime_Index > -1 Then
                                    GParamvalues(Param_EMailIncludeAcknowledgedTime_Index) = Notification(Param_EMailIncludeAcknowledgedTime)
                                End If

                                If Param_EMailDateAndTimeFormat_Index > -1 Then
                                    GParamvalues(Param_EMailDateAndTimeFormat_Index) = Notification(Param_EMailDateAndTimeFormat)
                                End If

                                If Param_EMailDisableSendingMultipleEMails_Index > -1 Then
                                    GParamvalues(Param_EMailDisableSendingMultipleEMails_Index) = Notification(Param_EMailDisableSendingMultipleEMails)
                                End If

                                If Param_EMailDisableSendingTimePeriodMinutes_Index > -1 Then
                                    ' Unlike the webhook period, the email period is not parsed:
                                    ' 7.5 is sent as the text 7.5.
                                    GParamvalues(Param_EMailDisableSendingTimePeriodMinutes_Index) = Notification(Param_EMailDisableSendingTimePeriodMinutes)
                                End If

                                If Param_EMailIncludeAlarmLimit_Index > -1 Then
                                    GParamvalues(Param_EMailIncludeAlarmLimit_Index) = Notification(Param_EMailIncludeAlarmLimit)
                                End If

                                If Param_EMailAlarmLimitFormat_Index > -1 Then
                                    GParamvalues(Param_EMailAlarmLimitFormat_Index) = Notification(Param_EMailAlarmLimitFormat)
                                End If

                                If Param_EMailIncludeDocument_Index > -1 Then
                                    GParamvalues(Param_EMailIncludeDocument_Index) = Notification(Param_EMailIncludeDocument)
                                End If

                                If Param_EMailIncludeComment_Index > -1 Then
                                    GParamvalues(Param_EMailIncludeComment_Index) = Notification(Param_EMailIncludeComment)
                                End If

                                If Param_EMailIncludeItemNames_Index > -1 Then
                                    GParamvalues(Param_EMailIncludeItemNames_Index) = Notification(Param_EMailIncludeItemNames)
                                End If

                                If Param_EMailDateOffset_Index > -1 Then
                                    GParamvalues(Param_EMailDateOffset_Index) = Notification(Param_EMailDateOffset)
                                End If

                                If Param_UseTagValueForActiveAlarms_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForActiveAlarms_Index) = Notification(Param_UseTagValueForActiveAlarms)
                                End If

                                If Param_TagForActiveAlarms_Index > -1 Then
                                    GParamvalues(Param_TagForActiveAlarms_Index) = Notification(Param_TagForActiveAlarms)
                                End If

                                If Param_UseTagValueForActiveNotAckedAlarms_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForActiveNotAckedAlarms_Index) = Notification(Param_UseTagValueForActiveNotAckedAlarms)
                                End If

                                If Param_TagForActiveNotAckedAlarms_Index > -1 Then
                                    GParamvalues(Param_TagForActiveNotAckedAlarms_Index) = Notification(Param_TagForActiveNotAckedAlarms)
                                End If

                                If Param_UseTagValueForActiveAckedAlarms_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForActiveAckedAlarms_Index) = Notification(Param_UseTagValueForActiveAckedAlarms)
                                End If

                                If Param_TagForActiveAckedAlarms_Index > -1 Then
                                    GParamvalues(Param_TagForActiveAckedAlarms_Index) = Notification(Param_TagForActiveAckedAlarms)
                                End If

                                If Param_UseTagValueForNotActiveNotAckedAlarms_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForNotActiveNotAckedAlarms_Index) = Notification(Param_UseTagValueForNotActiveNotAckedAlarms)
                                End If

                                If Param_TagForNotActiveNotAckedAlarms_Index > -1 Then
                                    GParamvalues(Param_TagForNotActiveNotAckedAlarms_Index) = Notification(Param_TagForNotActiveNotAckedAlarms)
                                End If

                                If Param_UseTagValueForNotActiveAckedAlarms_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForNotActiveAckedAlarms_Index) = Notification(Param_UseTagValueForNotActiveAckedAlarms)
                                End If

                                If Param_TagForNotActiveAckedAlarms_Index > -1 Then
                                    GParamvalues(Param_TagForNotActiveAckedAlarms_Index) = Notification(Param_TagForNotActiveAckedAlarms)
                                End If

                                If Param_UseTagValueForActiveAlarmsCount_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForActiveAlarmsCount_Index) = Notification(Param_UseTagValueForActiveAlarmsCount)
                                End If

                                If Param_TagForActiveAlarmsCount_Index > -1 Then
                                    GParamvalues(Param_TagForActiveAlarmsCount_Index) = Notification(Param_TagForActiveAlarmsCount)
                                End If

                                If Param_UseTagValueForActiveNotAckedAlarmsCount_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForActiveNotAckedAlarmsCount_Index) = Notification(Param_UseTagValueForActiveNotAckedAlarmsCount)
                                End If

                                If Param_TagForActiveNotAckedAlarmsCount_Index > -1 Then
                                    GParamvalues(Param_TagForActiveNotAckedAlarmsCount_Index) = Notification(Param_TagForActiveNotAckedAlarmsCount)
                                End If

                                If Param_UseTagValueForActiveAckedAlarmsCount_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForActiveAckedAlarmsCount_Index) = Notification(Param_UseTagValueForActiveAckedAlarmsCount)
                                End If

                                If Param_TagForActiveAckedAlarmsCount_Index > -1 Then
                                    GParamvalues(Param_TagForActiveAckedAlarmsCount_Index) = Notification(Param_TagForActiveAckedAlarmsCount)
                                End If

                                If Param_UseTagValueForNotActiveNotAckedAlarmsCount_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForNotActiveNotAckedAlarmsCount_Index) = Notification(Param_UseTagValueForNotActiveNotAckedAlarmsCount)
                                End If

                                If Param_TagForNotActiveNotAckedAlarmsCount_Index > -1 Then
                                    GParamvalues(Param_TagForNotActiveNotAckedAlarmsCount_Index) = Notification(Param_TagForNotActiveNotAckedAlarmsCount)
                                End If

                                If Param_UseTagValueForNotActiveAckedAlarmsCount_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForNotActiveAckedAlarmsCount_Index) = Notification(Param_UseTagValueForNotActiveAckedAlarmsCount)
                                End If

                                If Param_TagForNotActiveAckedAlarmsCount_Index > -1 Then
                                    GParamvalues(Param_TagForNotActiveAckedAlarmsCount_Index) = Notification(Param_TagForNotActiveAckedAlarmsCount)
                                End If

                                If Param_UseTagValueForNumberOfActiveAlarmsInPeriod_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForNumberOfActiveAlarmsInPeriod_Index) = Notification(Param_UseTagValueForNumberOfActiveAlarmsInPeriod)
                                End If

                                If Param_TagForNumberOfActiveAlarmsInPeriod_Index > -1 Then
                                    GParamvalues(Param_TagForNumberOfActiveAlarmsInPeriod_Index) = Notification(Param_TagForNumberOfActiveAlarmsInPeriod)
                                End If

                                If Param_TimePeriodForNumberOfActiveAlarms_Index > -1 Then
                                    ' Sent as text. No unit or range check is made here.
                                    GParamvalues(Param_TimePeriodForNumberOfActiveAlarms_Index) = Notification(Param_TimePeriodForNumberOfActiveAlarms)
                                End If

                                If Param_StoreNumberOfActiveAlarmsInPeriod_Index > -1 Then
                                    GParamvalues(Param_StoreNumberOfActiveAlarmsInPeriod_Index) = Notification(Param_StoreNumberOfActiveAlarmsInPeriod)
                                End If

                                If Param_FolderPathForNumberOfActiveAlarmsInPeriod_Index > -1 Then
                                    GParamvalues(Param_FolderPathForNumberOfActiveAlarmsInPeriod_Index) = Notification(Param_FolderPathForNumberOfActiveAlarmsInPeriod)
                                End If

                                If Param_EMailCCAddress_Index > -1 Then
                                    GParamvalues(Param_EMailCCAddress_Index) = Notification(Param_EMailCCAddress)
                                End If

                                If Param_UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod_Index) = Notification(Param_UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod)
                                End If

                                If Param_TagForNumberOfAlarmsStillActiveMoreThanPeriod_Index > -1 Then
                                    GParamvalues(Param_TagForNumberOfAlarmsStillActiveMoreThanPeriod_Index) = Notification(Param_TagForNumberOfAlarmsStillActiveMoreThanPeriod)
                                End If

                                If Param_TimePeriodForNumberOfAlarmsStillActive_Index > -1 Then
                                    GParamvalues(Param_TimePeriodForNumberOfAlarmsStillActive_Index) = Notification(Param_TimePeriodForNumberOfAlarmsStillActive)
                                End If

                                If Param_EmailSSL_Index > -1 Then
                                    GParamvalues(Param_EmailSSL_Index) = Notification(Param_EmailSSL)
                                End If

                                If Param_EmailSSL3_Index > -1 Then
                                    GParamvalues(Param_EmailSSL3_Index) = Notification(Param_EmailSSL3)
                                End If

                                If Param_EmailTLS_Index > -1 Then
                                    GParamvalues(Param_EmailTLS_Index) = Notification(Param_EmailTLS)
                                End If

                                If Param_EmailTLS11_Index > -1 Then
                                    GParamvalues(Param_EmailTLS11_Index) = Notification(Param_EmailTLS11)
                                End If

                                If Param_EmailTLS12_Index > -1 Then
                                    GParamvalues(Param_EmailTLS12_Index) = Notification(Param_EmailTLS12)
                                End If

                                If Param_AlternateMailConnection_Index > -1 Then
                                    GParamvalues(Param_AlternateMailConnection_Index) = Notification(Param_AlternateMailConnection)
                                End If

                                If Param_EMailResend_Index > -1 Then
                                    GParamvalues(Param_EMailResend_Index) = Notification(Param_EMailResend)
                                End If

                                If Param_EMailResendContinuously_Index > -1 Then
                                    GParamvalues(Param_EMailResendContinuously_Index) = Notification(Param_EMailResendContinuously)
                                End If

                                If Param_EMailResendToAddress_Index > -1 Then
                                    GParamvalues(Param_EMailResendToAddress_Index) = Notification(Param_EMailResendToAddress)
                                End If

                                If Param_UseTagValueForEMailResendToAddress_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForEMailResendToAddress_Index) = Notification(Param_UseTagValueForEMailResendToAddress)
                                End If

                                If Param_TagForEMailResendToAddress_Index > -1 Then
                                    GParamvalues(Param_TagForEMailResendToAddress_Index) = Notification(Param_TagForEMailResendToAddress)
                                End If

                                If Param_ResendIncludeActiveAlarm_Index > -1 Then
                                    GParamvalues(Param_ResendIncludeActiveAlarm_Index) = Notification(Param_ResendIncludeActiveAlarm)
                                End If

                                If Param_ResendIncludeNotActiveAlarm_Index > -1 Then
                                    GParamvalues(Param_ResendIncludeNotActiveAlarm_Index) = Notification(Param_ResendIncludeNotActiveAlarm)
                                End If

                                If Param_ResendIncludeActiveAckedAlarm_Index > -1 Then
                                    GParamvalues(Param_ResendIncludeActiveAckedAlarm_Index) = Notification(Param_ResendIncludeActiveAckedAlarm)
                                End If

                                If Param_ResendIncludeNotActiveAckedAlarm_Index > -1 Then
                                    GParamvalues(Param_ResendIncludeNotActiveAckedAlarm_Index) = Notification(Param_ResendIncludeNotActiveAckedAlarm)
                                End If

                                If Param_ResendTimeDelay_Index > -1 Then
                                    ' Sent as text, while the webhook resend delay above was
                                    ' stored as a Double.
                                    GParamvalues(Param_ResendTimeDelay_Index) = Notification(Param_ResendTimeDelay)
                                End If

                                ' These value blocks run in a different order from the build
                                ' blocks. Each one writes by its own slot index, so the order does
                                ' not change which name a value is paired with.
                                If Param_EMailEnableAcknowledge_Index > -1 Then
                                    GParamvalues(Param_EMailEnableAcknowledge_Index) = Notification(Param_EMailEnableAcknowledge)
                                End If

                                If Param_EMailIncomingMailServer_Index > -1 Then
                                    GParamvalues(Param_EMailIncomingMailServer_Index) = Notification(Param_EMailIncomingMailServer)
                                End If

                                If Param_EMailIncomingPortNumber_Index > -1 Then
                                    GParamvalues(Param_EMailIncomingPortNumber_Index) = Notification(Param_EMailIncomingPortNumber)
                                End If

                                If Param_EMailIncomingUsername_Index > -1 Then
                                    GParamvalues(Param_EMailIncomingUsername_Index) = Notification(Param_EMailIncomingUsername)
                                End If

                                If Param_EMailIncomingPassword_Index > -1 Then
                                    GParamvalues(Param_EMailIncomingPassword_Index) = Notification(Param_EMailIncomingPassword)
                                End If

                                If Param_EMailRequiredResponseToAcknowledge_Index > -1 Then
                                    GParamvalues(Param_EMailRequiredResponseToAcknowledge_Index) = Notification(Param_EMailRequiredResponseToAcknowledge)
                                End If

                                If Param_EMailAcknowledgeSecurityUsername_Index > -1 Then
                                    ' Stored in the slot named EMailAcknowledgeSecurityUserName,
                                    ' the spelling used when the slot was created.
                                    GParamvalues(Param_EMailAcknowledgeSecurityUsername_Index) = Notification(Param_EMailAcknowledgeSecurityUsername)
                                End If

                                If Param_EMailAcknowledgeSecurityPassword_Index > -1 Then
                                    GParamvalues(Param_EMailAcknowledgeSecurityPassword_Index) = Notification(Param_EMailAcknowledgeSecurityPassword)
                                End If

                                If Param_SMSAlarms_Index > -1 Then
                                    GParamvalues(Param_SMSAlarms_Index) = Notification(Param_SMSAlarms)
                                End If

                                If Param_SMSProvider_Index > -1 Then
                                    ' SMS Provider text is passed on unchanged.
                                    GParamvalues(Param_SMSProvider_Index) = Notification(Param_SMSProvider)
                                End If

                                If Param_SMSFromNumber_Index > -1 Then
                                    GParamvalues(Param_SMSFromNumber_Index) = Notification(Param_SMSFromNumber)
                                End If

                                If Param_SMSToNumber_Index > -1 Then
                                    GParamvalues(Param_SMSToNumber_Index) = Notification(Param_SMSToNumber)
                                End If

                                If Param_UseTagValueForSMSToNumber_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForSMSToNumber_Index) = Notification(Param_UseTagValueForSMSToNumber)
                                End If

                                If Param_TagForSMSToNumber_Index > -1 Then
                                    GParamvalues(Param_TagForSMSToNumber_Index) = Notification(Param_TagForSMSToNumber)
                                End If

                                If Param_SMSAccountUsername_Index > -1 Then
                                    GParamvalues(Param_SMSAccountUsername_Index) = Notification(Param_SMSAccountUsername)
                                End If

                                If Param_SMSAccountAPIKey_Index > -1 Then
                                    GParamvalues(Param_SMSAccountAPIKey_Index) = Notification(Param_SMSAccountAPIKey)
                                End If

                                If Param_SMSAccountSID_Index > -1 Then
                                    GParamvalues(Param_SMSAccountSID_Index) = Notification(Param_SMSAccountSID)
                                End If

                                If Param_SMSAuthenticationToken_Index > -1 Then
                                    GParamvalues(Param_SMSAuthenticationToken_Index) = Notification(Param_SMSAuthenticationToken)
                                End If

                                If Param_SMSIncludeAlarmID_Index > -1 Then
                                    GParamvalues(Param_SMSIncludeAlarmID_Index) = Notification(Param_SMSIncludeAlarmID)
                                End If

                                If Param_SMSIncludeAlarmType_Index > -1 Then
                                    GParamvalues(Param_SMSIncludeAlarmType_Index) = Notification(Param_SMSIncludeAlarmType)
                                End If

                                If Param_SMSIncludeAlarmGroup_Index > -1 Then
                                    GParamvalues(Param_SMSIncludeAlarmGroup_Index) = Notification(Param_SMSIncludeAlarmGroup)
                                End If

                                If Param_SMSIncludeAlarmPriority_Index > -1 Then
                                    GParamvalues(Param_SMSIncludeAlarmPriority_Index) = Notification(Param_SMSIncludeAlarmPriority)
                                End If

                                If Param_SMSIncludeAlarmText_Index > -1 Then
                                    GParamvalues(Param_SMSIncludeAlarmText_Index) = Notification(Param_SMSIncludeAlarmText)
                                End If

                                If Param_SMSIncludeAlarmActiveStatus_Index > -1 Then
                                    GParamvalues(Param_SMSIncludeAlarmActiveStatus_Index) = Notification(Param_SMSIncludeAlarmActiveStatus)
                                End If

                                If Param_SMSIncludeAlarmAcknowledgedStatus_Index > -1 Then
                                    GParamvalues(Param_SMSIncludeAlarmAcknowledgedStatus_Index) = Notification(Param_SMSIncludeAlarmAcknowledgedStatus)
                                End If

                                If Param_SMSIncludeTimeDelay_Index > -1 Then
                                    GParamvalues(Param_SMSIncludeTimeDelay_Index) = Notification(Param_SMSIncludeTimeDelay)
                                End If

                                If Param_SMSIncludeAlarmValue_Index > -1 Then
                                    GParamvalues(Param_SMSIncludeAlarmValue_Index) = Notification(Param_SMSIncludeAlarmValue)
                                End If

                                If Param_SMSAlarmValueFormat_Index > -1 Then
                                    GParamvalues(Param_SMSAlarmValueFormat_Index) = Notification(Param_SMSAlarmValueFormat)
                                End If

                                If Param_SMSIncludeClearedValue_Index > -1 Then
                                    GParamvalues(Param_SMSIncludeClearedValue_Index) = Notification(Param_SMSIncludeClearedValue)
                                End If

                                If Param_SMSClearedValueFormat_Index > -1 Then
                                    GParamvalues(Param_SMSClearedValueFormat_Index) = Notification(Param_SMSClearedValueFormat)
                                End If

                                If Param_SMSIncludeAlarmTime_Index > -1 Then
                                    GParamvalues(Param_SMSIncludeAlarmTime_Index) = Notification(Param_SMSIncludeAlarmTime)
                                End If

                                If Param_SMSIncludeClearedTime_Index > -1 Then
                                    GParamvalues(Param_SMSIncludeClearedTime_Index) = Notification(Param_SMSIncludeClearedTime)
                                End If

                                If Param_SMSIncludeAcknowledgedTime_Index > -1 Then
                                    GParamvalues(Param_SMSIncludeAcknowledgedTime_Index) = Notification(Param_SMSIncludeAcknowledgedTime)
                                End If

                                If Param_SMSDateAndTimeFormat_Index > -1 Then
                                    GParamvalues(Param_SMSDateAndTimeFormat_Index) = Notification(Param_SMSDateAndTimeFormat)
                                End If

                                If Param_SMSIncludeAlarmLimit_Index > -1 Then
                                    GParamvalues(Param_SMSIncludeAlarmLimit_Index) = Notification(Param_SMSIncludeAlarmLimit)
                                End If

                                If Param_SMSAlarmLimitFormat_Index > -1 Then
                                    GParamvalues(Param_SMSAlarmLimitFormat_Index) = Notification(Param_SMSAlarmLimitFormat)
                                End If

                                If Param_SMSIncludeDocument_Index > -1 Then
                                    GParamvalues(Param_SMSIncludeDocument_Index) = Notification(Param_SMSIncludeDocument)
                                End If

                                If Param_SMSIncludeComment_Index > -1 Then
                                    GParamvalues(Param_SMSIncludeComment_Index) = Notification(Param_SMSIncludeComment)
                                End If

                                If Param_SMSDisableSendingMultipleSMS_Index > -1 Then
                                    GParamvalues(Param_SMSDisableSendingMultipleSMS_Index) = Notification(Param_SMSDisableSendingMultipleSMS)
                                End If

                                If Param_SMSDisableSendingTimePeriodMinutes_Index > -1 Then
                                    ' The SMS disable period is sent as text, as the email one is.
                                    GParamvalues(Param_SMSDisableSendingTimePeriodMinutes_Index) = Notification(Param_SMSDisableSendingTimePeriodMinutes)
                                End If

                                If Param_SMSIncludeItemNames_Index > -1 Then
                                    GParamvalues(Param_SMSIncludeItemNames_Index) = Notification(Param_SMSIncludeItemNames)
                                End If

                                If Param_SMSDateOffset_Index > -1 Then
                                    GParamvalues(Param_SMSDateOffset_Index) = Notification(Param_SMSDateOffset)
                                End If

                                If Param_SMSResend_Index > -1 Then
                                    GParamvalues(Param_SMSResend_Index) = Notification(Param_SMSResend)
                                End If

                                If Param_SMSResendContinuously_Index > -1 Then
                                    GParamvalues(Param_SMSResendContinuously_Index) = Notification(Param_SMSResendContinuously)
                                End If

                                If Param_SMSResendToNumber_Index > -1 Then
                                    GParamvalues(Param_SMSResendToNumber_Index) = Notification(Param_SMSResendToNumber)
                                End If

                                If Param_UseTagValueForSMSResendToNumber_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForSMSResendToNumber_Index) = Notification(Param_UseTagValueForSMSResendToNumber)
                                End If

                                If Param_TagForSMSResendToNumber_Index > -1 Then
                                    GParamvalues(Param_TagForSMSResendToNumber_Index) = Notification(Param_TagForSMSResendToNumber)
                                End If

                                If Param_SMSResendIncludeActiveAlarm_Index > -1 Then
                                    GParamvalues(Param_SMSResendIncludeActiveAlarm_Index) = Notification(Param_SMSResendIncludeActiveAlarm)
                                End If

                                If Param_SMSResendIncludeNotActiveAlarm_Index > -1 Then
                                    GParamvalues(Param_SMSResendIncludeNotActiveAlarm_Index) = Notification(Param_SMSResendIncludeNotActiveAlarm)
                                End If

                                If Param_SMSResendIncludeActiveAckedAlarm_Index > -1 Then
                                    GParamvalues(Param_SMSResendIncludeActiveAckedAlarm_Index) = Notification(Param_SMSResendIncludeActiveAckedAlarm)
                                End If

                                If Param_SMSResendIncludeNotActiveAckedAlarm_Index > -1 Then
                                    GParamvalues(Param_SMSResendIncludeNotActiveAckedAlarm_Index) = Notification(Param_SMSResendIncludeNotActiveAckedAlarm)
                                End If

                                If Param_SMSResendTimeDelay_Index > -1 Then
                                    ' The SMS resend delay stays text.
                                    GParamvalues(Param_SMSResendTimeDelay_Index) = Notification(Param_SMSResendTimeDelay)
                                End If

                                If Param_VoiceAlarms_Index > -1 Then
                                    GParamvalues(Param_VoiceAlarms_Index) = Notification(Param_VoiceAlarms)
                                End If

                                If Param_VoiceProvider_Index > -1 Then
                                    GParamvalues(Param_VoiceProvider_Index) = Notification(Param_VoiceProvider)
                                End If

                                If Param_VoiceFromNumber_Index > -1 Then
                                    GParamvalues(Param_VoiceFromNumber_Index) = Notification(Param_VoiceFromNumber)
                                End If

                                If Param_VoiceToNumber_Index > -1 Then
                                    GParamvalues(Param_VoiceToNumber_Index) = Notification(Param_VoiceToNumber)
                                End If

                                If Param_UseTagValueForVoiceToNumber_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForVoiceToNumber_Index) = Notification(Param_UseTagValueForVoiceToNumber)
                                End If

                                If Param_TagForVoiceToNumber_Index > -1 Then
                                    GParamvalues(Param_TagForVoiceToNumber_Index) = Notification(Param_TagForVoiceToNumber)
                                End If

                                If Param_VoiceAccountUsername_Index > -1 Then
                                    GParamvalues(Param_VoiceAccountUsername_Index) = Notification(Param_VoiceAccountUsername)
                                End If

                                If Param_VoiceAccountAPIKey_Index > -1 Then
                                    GParamvalues(Param_VoiceAccountAPIKey_Index) = Notification(Param_VoiceAccountAPIKey)
                                End If

                                If Param_VoiceLanguage_Index > -1 Then
                                    ' Voice Language is sent as text.
                                    GParamvalues(Param_VoiceLanguage_Index) = Notification(Param_VoiceLanguage)
                                End If

                                If Param_VoiceAccountSID_Index > -1 Then
                                    GParamvalues(Param_VoiceAccountSID_Index) = Notification(Param_VoiceAccountSID)
                                End If

                                If Param_VoiceAuthenticationToken_Index > -1 Then
                                    GParamvalues(Param_VoiceAuthenticationToken_Index) = Notification(Param_VoiceAuthenticationToken)
                                End If

                                If Param_VoiceIncludeAlarmID_Index > -1 Then
                                    GParamvalues(Param_VoiceIncludeAlarmID_Index) = Notification(Param_VoiceIncludeAlarmID)
                                End If

                                If Param_VoiceIncludeAlarmType_Index > -1 Then
                                    GParamvalues(Param_VoiceIncludeAlarmType_Index) = Notification(Param_VoiceIncludeAlarmType)
                                End If

                                If Param_VoiceIncludeAlarmGroup_Index > -1 Then
                                    GParamvalues(Param_VoiceIncludeAlarmGroup_Index) = Notification(Param_VoiceIncludeAlarmGroup)
                                End If

                                If Param_VoiceIncludeAlarmPriority_Index > -1 Then
                                    GParamvalues(Param_VoiceIncludeAlarmPriority_Index) = Notification(Param_VoiceIncludeAlarmPriority)
                                End If

                                If Param_VoiceIncludeAlarmText_Index > -1 Then
                                    GParamvalues(Param_VoiceIncludeAlarmText_Index) = Notification(Param_VoiceIncludeAlarmText)
                                End If

                                If Param_VoiceIncludeAlarmActiveStatus_Index > -1 Then
                                    GParamvalues(Param_VoiceIncludeAlarmActiveStatus_Index) = Notification(Param_VoiceIncludeAlarmActiveStatus)
                                End If

                                If Param_VoiceIncludeAlarmAcknowledgedStatus_Index > -1 Then
                                    GParamvalues(Param_VoiceIncludeAlarmAcknowledgedStatus_Index) = Notification(Param_VoiceIncludeAlarmAcknowledgedStatus)
                                End If

                                If Param_VoiceIncludeTimeDelay_Index > -1 Then
                                    GParamvalues(Param_VoiceIncludeTimeDelay_Index) = Notification(Param_VoiceIncludeTimeDelay)
                                End If

                                If Param_VoiceIncludeAlarmValue_Index > -1 Then
                                    GParamvalues(Param_VoiceIncludeAlarmValue_Index) = Notification(Param_VoiceIncludeAlarmValue)
                                End If

                                If Param_VoiceAlarmValueFormat_Index > -1 Then
                                    GParamvalues(Param_VoiceAlarmValueFormat_Index) = Notification(Param_VoiceAlarmValueFormat)
                                End If

                                If Param_VoiceIncludeClearedValue_Index > -1 Then
                                    GParamvalues(Param_VoiceIncludeClearedValue_Index) = Notification(Param_VoiceIncludeClearedValue)
                                End If

                                If Param_VoiceClearedValueFormat_Index > -1 Then
                                    GParamvalues(Param_VoiceClearedValueFormat_Index) = Notification(Param_VoiceClearedValueFormat)
                                End If

                                If Param_VoiceIncludeAlarmTime_Index > -1 Then
                                    GParamvalues(Param_VoiceIncludeAlarmTime_Index) = Notification(Param_VoiceIncludeAlarmTime)
                                End If

                                If Param_VoiceIncludeClearedTime_Index > -1 Then
                                    GParamvalues(Param_VoiceIncludeClearedTime_Index) = Notification(Param_VoiceIncludeClearedTime)
                                End If

                                If Param_VoiceIncludeAcknowledgedTime_Index > -1 Then
                                    GParamvalues(Param_VoiceIncludeAcknowledgedTime_Index) = Notification(Param_VoiceIncludeAcknowledgedTime)
                                End If

                                If Param_VoiceDateAndTimeFormat_Index > -1 Then
                                    GParamvalues(Param_VoiceDateAndTimeFormat_Index) = Notification(Param_VoiceDateAndTimeFormat)
                                End If

                                If Param_VoiceIncludeAlarmLimit_Index > -1 Then
                                    GParamvalues(Param_VoiceIncludeAlarmLimit_Index) = Notification(Param_VoiceIncludeAlarmLimit)
                                End If

                                If Param_VoiceAlarmLimitFormat_Index > -1 Then
                                    GParamvalues(Param_VoiceAlarmLimitFormat_Index) = Notification(Param_VoiceAlarmLimitFormat)
                                End If

                                If Param_VoiceIncludeDocument_Index > -1 Then
                                    GParamvalues(Param_VoiceIncludeDocument_Index) = Notification(Param_VoiceIncludeDocument)
                                End If

                                If Param_VoiceIncludeComment_Index > -1 Then
                                    GParamvalues(Param_VoiceIncludeComment_Index) = Notification(Param_VoiceIncludeComment)
                                End If

                                If Param_VoiceDisableSendingMultipleVoice_Index > -1 Then
                                    GParamvalues(Param_VoiceDisableSendingMultipleVoice_Index) = Notification(Param_VoiceDisableSendingMultipleVoice)
                                End If

                                If Param_VoiceDisableSendingTimePeriodMinutes_Index > -1 Then
                                    GParamvalues(Param_VoiceDisableSendingTimePeriodMinutes_Index) = Notification(Param_VoiceDisableSendingTimePeriodMinutes)
                                End If

                                If Param_VoiceIncludeItemNames_Index > -1 Then
                                    GParamvalues(Param_VoiceIncludeItemNames_Index) = Notification(Param_VoiceIncludeItemNames)
                                End If

                                If Param_VoiceDateOffset_Index > -1 Then
                                    GParamvalues(Param_VoiceDateOffset_Index) = Notification(Param_VoiceDateOffset)
                                End If

                                If Param_VoiceResend_Index > -1 Then
                                    GParamvalues(Param_VoiceResend_Index) = Notification(Param_VoiceResend)
                                End If

                                If Param_VoiceResendContinuously_Index > -1 Then
                                    GParamvalues(Param_VoiceResendContinuously_Index) = Notification(Param_VoiceResendContinuously)
                                End If

                                If Param_VoiceResendToNumber_Index > -1 Then
                                    GParamvalues(Param_VoiceResendToNumber_Index) = Notification(Param_VoiceResendToNumber)
                                End If

                                If Param_UseTagValueForVoiceResendToNumber_Index > -1 Then
                                    GParamvalues(Param_UseTagValueForVoiceResendToNumber_Index) = Notification(Param_UseTagValueForVoiceResendToNumber)
                                End If

                                If Param_TagForVoiceResendToNumber_Index > -1 Then
                                    GParamvalues(Param_TagForVoiceResendToNumber_Index) = Notification(Param_TagForVoiceResendToNumber)
                                End If

                                If Param_VoiceResendIncludeActiveAlarm_Index > -1 Then
                                    GParamvalues(Param_VoiceResendIncludeActiveAlarm_Index) = Notification(Param_VoiceResendIncludeActiveAlarm)
                                End If

                                If Param_VoiceResendIncludeNotActiveAlarm_Index > -1 Then
                                    GParamvalues(Param_VoiceResendIncludeNotActiveAlarm_Index) = Notification(Param_VoiceResendIncludeNotActiveAlarm)
                                End If

                                If Param_VoiceResendIncludeActiveAckedAlarm_Index > -1 Then
                                    GParamvalues(Param_VoiceResendIncludeActiveAckedAlarm_Index) = Notification(Param_VoiceResendIncludeActiveAckedAlarm)
                                End If

                                If Param_VoiceResendIncludeNotActiveAckedAlarm_Index > -1 Then
                                    GParamvalues(Param_VoiceResendIncludeNotActiveAckedAlarm_Index) = Notification(Param_VoiceResendIncludeNotActiveAckedAlarm)
                                End If

                                If Param_VoiceResendTimeDelay_Index > -1 Then
                                    ' The last value block. After it, every slot holds this row's
                                    ' data and the set call can run.
                                    GParamvalues(Param_VoiceResendTimeDelay_Index) = Notification(Param_VoiceResendTimeDelay)
                                End If

                                ' Sends all columns of this row in one call for the group named
                                ' strval. GParamList.ToArray builds the same name list for every
                                ' row, because the list is fixed once the header is read.
                                SecureSetAlarmNotification_Parameter_Values("", "", GParamList.ToArray, GParamvalues, strval, 1, True, True)

                                ' Only groups that existed before this row are counted as updated.
                                ' A group created by this row was already counted as added.
                                If Not bNotificationfound Then AlarmNotificationGroupUpdated = AlarmNotificationGroupUpdated + 1

                            End If
                        End If
                    End If
                Next
            End If

            ' With 2 groups added and 3 updated, the message reads "2 Alarm Notification Groups
            ' Added ", a line break, then "3 Alarm Notification Groups Updated".
            cAlarmNotificationGroupCount = AlarmNotificationAdded.ToString & " Alarm Notification Groups Added " & vbNewLine & AlarmNotificationGroupUpdated.ToString & " Alarm Notification Groups Updated"

            ' "Success" is returned only when no data row failed. With no data rows at all, it is
            ' returned with both counts at 0.
            If colErrors = "" Then
                ' Reached only when colErrors is still empty, which means every data row was
                ' applied.
                Results(0) = "Success"
                Results(1) = cAlarmNotificationGroupCount
                Return Results
            Else
                ' A single failed row makes the overall status Error, even when every other row
                ' was applied.
                Results(0) = "Error"
                ' The row list follows the colon with no space. Failed rows 2 and 5 give "Errors
                ' in Rows:2, 5", a line break, then the counts. Rows that succeeded in the same
                ' run are still applied.
                Results(1) = "Errors in Rows:" & colErrors & vbNewLine & cAlarmNotificationGroupCount

                Return Results
            End If

        Catch ex As Exception

            ' The exception is logged only when m_LogErrors is set, and the caller gets Nothing
            ' instead of a two-element result.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localCSVImportAlarmNotifications: Main Exception: " & ex.Message)

        End Try

    End Function
#End Region

End Class
