' Keeps the shared collection of alarm notification groups and lets callers list, add and remove
' groups by name. Every reply is a string array whose first element is "Success" or "Error". Each
' request passes through three layers. A Secure function checks the user against a named
' permission. A local function rejects blank names and then either runs the work inline or puts it
' on OASAlarmLog's config queue and polls for the reply. A Process function does the work against
' AlarmNotifications. SetParameterStrings fills the table of parameter names, and
' GetAlarmNotification_ParameterType_Strings returns Nothing until it has run.
Partial Friend Class OASAlarmNotification
    ''' <summary>
    ''' Every Process function calls into this collection with no Nothing check. If it has not been
    ''' assigned, the call throws and that function's catch returns the generic two-element error
    ''' reply.
    ''' </summary>
    Friend Shared AlarmNotifications As ClassAlarmNotifications
    Friend Shared m_LoadDefaultAlarmNotificationConfiguration As Boolean = True
    ''' <summary>
    ''' The folder segment and the file name are joined with the platform's directory separator,
    ''' while the backslash at the start of the segment is written literally.
    ''' </summary>
    Friend Shared m_AlarmNotificationConfigurationFilePath As String = "\DemoFiles" & System.IO.Path.DirectorySeparatorChar & "DemoAlarms.AlarmNotification"

    ''' <summary>
    ''' Maps an index to a parameter name. The position of each name is its index, so the order set
    ''' in SetParameterStrings is part of the table's meaning.
    ''' </summary>
    Friend Shared AlarmNotificationParameterTypesArray() As String

    Friend Shared Sub SetParameterStrings()
        ' An upper bound of 211 gives 212 slots, indices 0 to 211, and each slot is filled exactly
        ' once below. To add a name, raise this bound and use the next index; otherwise the new
        ' assignment throws IndexOutOfRangeException. ReDim without Preserve throws away any
        ' earlier contents, so calling this again rebuilds the table from scratch.
        ReDim AlarmNotificationParameterTypesArray(211)
        ' Slots 0 and 1 come before the channel blocks. After them come general filters at 2 to
        ' 18, activation at 19 to 21, extra events at 22 and 23, email at 24 to 98, SMS at 99 to
        ' 138 and voice at 139 to 178.
        AlarmNotificationParameterTypesArray(0) = "ReturnSuccess"
        AlarmNotificationParameterTypesArray(1) = "Name"

        '---------- General Filters
        AlarmNotificationParameterTypesArray(2) = "NetworkNodes"
        AlarmNotificationParameterTypesArray(3) = "IncludeActiveAlarm"
        AlarmNotificationParameterTypesArray(4) = "IncludeNotActiveAlarm"
        AlarmNotificationParameterTypesArray(5) = "IncludeActiveAckedAlarm"
        AlarmNotificationParameterTypesArray(6) = "IncludeNotActiveAckedAlarm"
        AlarmNotificationParameterTypesArray(7) = "IncludeSystemAlarm"
        AlarmNotificationParameterTypesArray(8) = "IncludeOPCAlarm"
        AlarmNotificationParameterTypesArray(9) = "IncludeTagClientAlarm"
        AlarmNotificationParameterTypesArray(10) = "IncludeHighHighAlarm"
        AlarmNotificationParameterTypesArray(11) = "IncludeHighAlarm"
        AlarmNotificationParameterTypesArray(12) = "IncludeLowAlarm"
        AlarmNotificationParameterTypesArray(13) = "IncludeLowLowAlarm"
        AlarmNotificationParameterTypesArray(14) = "IncludeDigitalAlarm"
        AlarmNotificationParameterTypesArray(15) = "IncludeROCAlarm"
        AlarmNotificationParameterTypesArray(16) = "MinPriority"
        AlarmNotificationParameterTypesArray(17) = "MaxPriority"
        AlarmNotificationParameterTypesArray(18) = "AlarmGroups"

        '---------- Activate Notifications
        AlarmNotificationParameterTypesArray(19) = "NotificationActive"
        AlarmNotificationParameterTypesArray(20) = "UseTagValueToActivateNotification"
        AlarmNotificationParameterTypesArray(21) = "TagForActivateNotification"

        '---------- General Additional
        AlarmNotificationParameterTypesArray(22) = "IncludeTagEvents"
        AlarmNotificationParameterTypesArray(23) = "IncludeOperatorEvents"

        '---------- EMail
        AlarmNotificationParameterTypesArray(24) = "EMailAlarms"
        AlarmNotificationParameterTypesArray(25) = "EMailFromAddress"
        AlarmNotificationParameterTypesArray(26) = "EMailToAddress"
        AlarmNotificationParameterTypesArray(27) = "EMailOutgoingMailServer"
        AlarmNotificationParameterTypesArray(28) = "EMailUseCredentials"
        AlarmNotificationParameterTypesArray(29) = "EMailUsername"
        AlarmNotificationParameterTypesArray(30) = "EMailPassword"
        AlarmNotificationParameterTypesArray(31) = "EmailSubject"
        AlarmNotificationParameterTypesArray(32) = "EMailIncludeAlarmID"
        AlarmNotificationParameterTypesArray(33) = "EMailIncludeAlarmType"
        AlarmNotificationParameterTypesArray(34) = "EMailIncludeAlarmGroup"
        AlarmNotificationParameterTypesArray(35) = "EMailIncludeAlarmPriority"
        AlarmNotificationParameterTypesArray(36) = "EMailIncludeAlarmText"
        AlarmNotificationParameterTypesArray(37) = "EMailIncludeAlarmActiveStatus"
        AlarmNotificationParameterTypesArray(38) = "EMailIncludeAlarmAcknowledgedStatus"
        AlarmNotificationParameterTypesArray(39) = "EMailIncludeTimeDelay"
        AlarmNotificationParameterTypesArray(40) = "EMailIncludeAlarmValue"
        AlarmNotificationParameterTypesArray(41) = "EMailIncludeClearedValue"
        AlarmNotificationParameterTypesArray(42) = "EMailIncludeAlarmTime"
        AlarmNotificationParameterTypesArray(43) = "EMailIncludeClearedTime"
        AlarmNotificationParameterTypesArray(44) = "EMailIncludeAcknowledgedTime"
        AlarmNotificationParameterTypesArray(45) = "EMailDateAndTimeFormat"
        ' From 46 to 55, each UseTagValueFor flag sits at an even index and the TagFor name it
        ' controls sits at the odd index right after it. The count pairs from 57 to 66 reverse
        ' this, with the flag at the odd index.
        AlarmNotificationParameterTypesArray(46) = "UseTagValueForActiveAlarms"
        AlarmNotificationParameterTypesArray(47) = "TagForActiveAlarms"
        AlarmNotificationParameterTypesArray(48) = "UseTagValueForActiveNotAckedAlarms"
        AlarmNotificationParameterTypesArray(49) = "TagForActiveNotAckedAlarms"
        AlarmNotificationParameterTypesArray(50) = "UseTagValueForActiveAckedAlarms"
        AlarmNotificationParameterTypesArray(51) = "TagForActiveAckedAlarms"
        AlarmNotificationParameterTypesArray(52) = "UseTagValueForNotActiveNotAckedAlarms"
        AlarmNotificationParameterTypesArray(53) = "TagForNotActiveNotAckedAlarms"
        AlarmNotificationParameterTypesArray(54) = "UseTagValueForNotActiveAckedAlarms"
        AlarmNotificationParameterTypesArray(55) = "TagForNotActiveAckedAlarms"
        ' The outgoing port at 56 sits between two runs of tag pairs, so names inside the email
        ' block are not grouped by topic. Find a name's slot here rather than guessing it from its
        ' neighbours.
        AlarmNotificationParameterTypesArray(56) = "EMailOutgoingPortNumber"
        AlarmNotificationParameterTypesArray(57) = "UseTagValueForActiveAlarmsCount"
        AlarmNotificationParameterTypesArray(58) = "TagForActiveAlarmsCount"
        AlarmNotificationParameterTypesArray(59) = "UseTagValueForActiveNotAckedAlarmsCount"
        AlarmNotificationParameterTypesArray(60) = "TagForActiveNotAckedAlarmsCount"
        AlarmNotificationParameterTypesArray(61) = "UseTagValueForActiveAckedAlarmsCount"
        AlarmNotificationParameterTypesArray(62) = "TagForActiveAckedAlarmsCount"
        AlarmNotificationParameterTypesArray(63) = "UseTagValueForNotActiveNotAckedAlarmsCount"
        AlarmNotificationParameterTypesArray(64) = "TagForNotActiveNotAckedAlarmsCount"
        AlarmNotificationParameterTypesArray(65) = "UseTagValueForNotActiveAckedAlarmsCount"
        AlarmNotificationParameterTypesArray(66) = "TagForNotActiveAckedAlarmsCount"
        AlarmNotificationParameterTypesArray(67) = "UseTagValueForNumberOfActiveAlarmsInPeriod"
        AlarmNotificationParameterTypesArray(68) = "TagForNumberOfActiveAlarmsInPeriod"
        AlarmNotificationParameterTypesArray(69) = "TimePeriodForNumberOfActiveAlarms"
        AlarmNotificationParameterTypesArray(70) = "StoreNumberOfActiveAlarmsInPeriod"
        AlarmNotificationParameterTypesArray(71) = "FolderPathForNumberOfActiveAlarmsInPeriod"
        ' The settings at 72 to 98 cover repeat suppression, CC, subject, resend and value
        ' formats. Resend-related names run from 83 to 91, each with its own slot.
        AlarmNotificationParameterTypesArray(72) = "EMailDisableSendingMultipleEMails"
        AlarmNotificationParameterTypesArray(73) = "EMailDisableSendingTimePeriodMinutes"
        AlarmNotificationParameterTypesArray(74) = "EMailCCAddress"
        AlarmNotificationParameterTypesArray(75) = "UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod"
        AlarmNotificationParameterTypesArray(76) = "TagForNumberOfAlarmsStillActiveMoreThanPeriod"
        AlarmNotificationParameterTypesArray(77) = "TimePeriodForNumberOfAlarmsStillActive"
        AlarmNotificationParameterTypesArray(78) = "EMailIncludeItemNames"
        AlarmNotificationParameterTypesArray(79) = "EMailSubjectFromAlarmMessage"
        AlarmNotificationParameterTypesArray(80) = "UseTagValueForEMailToAddress"
        AlarmNotificationParameterTypesArray(81) = "TagForEMailToAddress"
        AlarmNotificationParameterTypesArray(82) = "EMailDateOffset"
        AlarmNotificationParameterTypesArray(83) = "EMailResend"
        AlarmNotificationParameterTypesArray(84) = "EMailResendToAddress"
        AlarmNotificationParameterTypesArray(85) = "UseTagValueForEMailResendToAddress"
        AlarmNotificationParameterTypesArray(86) = "TagForEMailResendToAddress"
        AlarmNotificationParameterTypesArray(87) = "ResendIncludeActiveAlarm"
        AlarmNotificationParameterTypesArray(88) = "ResendIncludeNotActiveAlarm"
        AlarmNotificationParameterTypesArray(89) = "ResendIncludeActiveAckedAlarm"
        AlarmNotificationParameterTypesArray(90) = "ResendIncludeNotActiveAckedAlarm"
        AlarmNotificationParameterTypesArray(91) = "ResendTimeDelay"
        AlarmNotificationParameterTypesArray(92) = "EMailSSL"
        AlarmNotificationParameterTypesArray(93) = "EMailAlarmValueFormat"
        AlarmNotificationParameterTypesArray(94) = "EMailClearedValueFormat"
        AlarmNotificationParameterTypesArray(95) = "EMailIncludeAlarmLimit"
        AlarmNotificationParameterTypesArray(96) = "EMailAlarmLimitFormat"

        AlarmNotificationParameterTypesArray(97) = "EMailIncludeDocument"
        AlarmNotificationParameterTypesArray(98) = "EMailIncludeComment"

        '---------- SMS
        AlarmNotificationParameterTypesArray(99) = "SMSAlarms"
        AlarmNotificationParameterTypesArray(100) = "SMSFromNumber"
        AlarmNotificationParameterTypesArray(101) = "SMSToNumber"
        AlarmNotificationParameterTypesArray(102) = "UseTagValueForSMSToNumber"
        AlarmNotificationParameterTypesArray(103) = "TagForSMSToNumber"
        AlarmNotificationParameterTypesArray(104) = "SMSAccountSID"
        AlarmNotificationParameterTypesArray(105) = "SMSAuthenticationToken"
        AlarmNotificationParameterTypesArray(106) = "SMSIncludeAlarmID"
        AlarmNotificationParameterTypesArray(107) = "SMSIncludeAlarmType"
        AlarmNotificationParameterTypesArray(108) = "SMSIncludeAlarmGroup"
        AlarmNotificationParameterTypesArray(109) = "SMSIncludeAlarmPriority"
        AlarmNotificationParameterTypesArray(110) = "SMSIncludeAlarmText"
        AlarmNotificationParameterTypesArray(111) = "SMSIncludeAlarmActiveStatus"
        AlarmNotificationParameterTypesArray(112) = "SMSIncludeAlarmAcknowledgedStatus"
        AlarmNotificationParameterTypesArray(113) = "SMSIncludeTimeDelay"
        AlarmNotificationParameterTypesArray(114) = "SMSIncludeAlarmValue"
        AlarmNotificationParameterTypesArray(115) = "SMSAlarmValueFormat"
        AlarmNotificationParameterTypesArray(116) = "SMSIncludeClearedValue"
        AlarmNotificationParameterTypesArray(117) = "SMSClearedValueFormat"
        AlarmNotificationParameterTypesArray(118) = "SMSIncludeAlarmTime"
        AlarmNotificationParameterTypesArray(119) = "SMSIncludeClearedTime"
        AlarmNotificationParameterTypesArray(120) = "SMSIncludeAcknowledgedTime"
        AlarmNotificationParameterTypesArray(121) = "SMSDateAndTimeFormat"
        AlarmNotificationParameterTypesArray(122) = "SMSIncludeAlarmLimit"
        AlarmNotificationParameterTypesArray(123) = "SMSAlarmLimitFormat"

        AlarmNotificationParameterTypesArray(124) = "SMSIncludeDocument"
        AlarmNotificationParameterTypesArray(125) = "SMSIncludeComment"

        AlarmNotificationParameterTypesArray(126) = "SMSDisableSendingMultipleSMS"
        AlarmNotificationParameterTypesArray(127) = "SMSDisableSendingTimePeriodMinutes"
        AlarmNotificationParameterTypesArray(128) = "SMSIncludeItemNames"
        AlarmNotificationParameterTypesArray(129) = "SMSDateOffset"
        AlarmNotificationParameterTypesArray(130) = "SMSResend"
        AlarmNotificationParameterTypesArray(131) = "SMSResendToNumber"
        AlarmNotificationParameterTypesArray(132) = "UseTagValueForSMSResendToNumber"
        AlarmNotificationParameterTypesArray(133) = "TagForSMSResendToNumber"
        AlarmNotificationParameterTypesArray(134) = "SMSResendIncludeActiveAlarm"
        AlarmNotificationParameterTypesArray(135) = "SMSResendIncludeNotActiveAlarm"
        AlarmNotificationParameterTypesArray(136) = "SMSResendIncludeActiveAckedAlarm"
        AlarmNotificationParameterTypesArray(137) = "SMSResendIncludeNotActiveAckedAlarm"
        AlarmNotificationParameterTypesArray(138) = "SMSResendTimeDelay"

        '---------- Voice
        AlarmNotificationParameterTypesArray(139) = "VoiceAlarms"
        ' The voice slots 139 to 178 repeat the SMS slots 99 to 138 setting for setting, so each
        ' voice index is its SMS counterpart plus 40. For example, SMSIncludeDocument at 124
        ' matches VoiceIncludeDocument at 164, and SMSResendTimeDelay at 138 matches
        ' VoiceResendTimeDelay at 178.
        AlarmNotificationParameterTypesArray(140) = "VoiceFromNumber"
        AlarmNotificationParameterTypesArray(141) = "VoiceToNumber"
        AlarmNotificationParameterTypesArray(142) = "UseTagValueForVoiceToNumber"
        AlarmNotificationParameterTypesArray(143) = "TagForVoiceToNumber"
        AlarmNotificationParameterTypesArray(144) = "VoiceAccountSID"
        AlarmNotificationParameterTypesArray(145) = "VoiceAuthenticationToken"
        AlarmNotificationParameterTypesArray(146) = "VoiceIncludeAlarmID"
        AlarmNotificationParameterTypesArray(147) = "VoiceIncludeAlarmType"
        AlarmNotificationParameterTypesArray(148) = "VoiceIncludeAlarmGroup"
        AlarmNotificationParameterTypesArray(149) = "VoiceIncludeAlarmPriority"
        AlarmNotificationParameterTypesArray(150) = "VoiceIncludeAlarmText"
        AlarmNotificationParameterTypesArray(151) = "VoiceIncludeAlarmActiveStatus"
        AlarmNotificationParameterTypesArray(152) = "VoiceIncludeAlarmAcknowledgedStatus"
        AlarmNotificationParameterTypesArray(153) = "VoiceIncludeTimeDelay"
        AlarmNotificationParameterTypesArray(154) = "VoiceIncludeAlarmValue"
        AlarmNotificationParameterTypesArray(155) = "VoiceAlarmValueFormat"
        AlarmNotificationParameterTypesArray(156) = "VoiceIncludeClearedValue"
        AlarmNotificationParameterTypesArray(157) = "VoiceClearedValueFormat"
        AlarmNotificationParameterTypesArray(158) = "VoiceIncludeAlarmTime"
        AlarmNotificationParameterTypesArray(159) = "VoiceIncludeClearedTime"
        AlarmNotificationParameterTypesArray(160) = "VoiceIncludeAcknowledgedTime"
        AlarmNotificationParameterTypesArray(161) = "VoiceDateAndTimeFormat"
        AlarmNotificationParameterTypesArray(162) = "VoiceIncludeAlarmLimit"
        AlarmNotificationParameterTypesArray(163) = "VoiceAlarmLimitFormat"

        AlarmNotificationParameterTypesArray(164) = "VoiceIncludeDocument"
        AlarmNotificationParameterTypesArray(165) = "VoiceIncludeComment"

        AlarmNotificationParameterTypesArray(166) = "VoiceDisableSendingMultipleVoice"
        AlarmNotificationParameterTypesArray(167) = "VoiceDisableSendingTimePeriodMinutes"
        AlarmNotificationParameterTypesArray(168) = "VoiceIncludeItemNames"
        AlarmNotificationParameterTypesArray(169) = "VoiceDateOffset"
        AlarmNotificationParameterTypesArray(170) = "VoiceResend"
        AlarmNotificationParameterTypesArray(171) = "VoiceResendToNumber"
        AlarmNotificationParameterTypesArray(172) = "UseTagValueForVoiceResendToNumber"
        AlarmNotificationParameterTypesArray(173) = "TagForVoiceResendToNumber"
        AlarmNotificationParameterTypesArray(174) = "VoiceResendIncludeActiveAlarm"
        AlarmNotificationParameterTypesArray(175) = "VoiceResendIncludeNotActiveAlarm"
        AlarmNotificationParameterTypesArray(176) = "VoiceResendIncludeActiveAckedAlarm"
        AlarmNotificationParameterTypesArray(177) = "VoiceResendIncludeNotActiveAckedAlarm"
        AlarmNotificationParameterTypesArray(178) = "VoiceResendTimeDelay"

        ' From 179 onward, new email, SMS, voice and connection settings are added after the voice
        ' block instead of inside their own channel's range, so every lower index keeps its
        ' position. The resend-continuously flags at 187, 188 and 189 follow the order email, SMS,
        ' voice.
        AlarmNotificationParameterTypesArray(179) = "EMailEnableAcknowledge"
        AlarmNotificationParameterTypesArray(180) = "EMailIncomingMailServer"
        AlarmNotificationParameterTypesArray(181) = "EMailIncomingPortNumber"
        AlarmNotificationParameterTypesArray(182) = "EMailIncomingUsername"
        AlarmNotificationParameterTypesArray(183) = "EMailIncomingPassword"
        AlarmNotificationParameterTypesArray(184) = "EMailRequiredResponseToAcknowledge"
        AlarmNotificationParameterTypesArray(185) = "EMailAcknowledgeSecurityUserName"
        AlarmNotificationParameterTypesArray(186) = "EMailAcknowledgeSecurityPassword"
        AlarmNotificationParameterTypesArray(187) = "EMailResendContinuously"
        AlarmNotificationParameterTypesArray(188) = "SMSResendContinuously"
        AlarmNotificationParameterTypesArray(189) = "VoiceResendContinuously"

        AlarmNotificationParameterTypesArray(190) = "VoiceLanguage"

        ' These four protocol flags at 191 to 194 sit apart from the EMailSSL flag at 92.
        AlarmNotificationParameterTypesArray(191) = "EmailSSL3"
        AlarmNotificationParameterTypesArray(192) = "EmailTLS"
        AlarmNotificationParameterTypesArray(193) = "EmailTLS11"
        AlarmNotificationParameterTypesArray(194) = "EmailTLS12"

        AlarmNotificationParameterTypesArray(195) = "AlternateMailConnection"

        ' Provider, account username and API key form a triple, for SMS at 196 to 198 and for
        ' voice at 199 to 201. They sit next to the SID and token pairs at 104 to 105 and 144 to
        ' 145.
        AlarmNotificationParameterTypesArray(196) = "SMSProvider"
        AlarmNotificationParameterTypesArray(197) = "SMSAccountUsername"
        AlarmNotificationParameterTypesArray(198) = "SMSAccountAPIKey"

        AlarmNotificationParameterTypesArray(199) = "VoiceProvider"
        AlarmNotificationParameterTypesArray(200) = "VoiceAccountUsername"
        AlarmNotificationParameterTypesArray(201) = "VoiceAccountAPIKey"

        '---------- Webhook
        AlarmNotificationParameterTypesArray(202) = "WebhookAlarms"
        ' The webhook settings at 202 to 211 end the table. Index 211 is the last one, which
        ' matches the bound set by the ReDim above.
        AlarmNotificationParameterTypesArray(203) = "WebhookTitle"
        AlarmNotificationParameterTypesArray(204) = "WebhookEndpoints"
        AlarmNotificationParameterTypesArray(205) = "WebhookDisableSendingMultiple"
        AlarmNotificationParameterTypesArray(206) = "WebhookDisableSendingTimePeriodMinutes"
        AlarmNotificationParameterTypesArray(207) = "WebhookResend"
        AlarmNotificationParameterTypesArray(208) = "WebhookResendContinuously"
        AlarmNotificationParameterTypesArray(209) = "WebhookResendTimeDelay"
        AlarmNotificationParameterTypesArray(210) = "WebhookEnableAcknowledge"
        AlarmNotificationParameterTypesArray(211) = "WebhookAckBaseUrl"
    End Sub

    ''' <summary>
    ''' Checks the caller against the GetAlarmNotificationGroupNames permission and, if allowed,
    ''' returns whatever localGetAlarmNotificationNames produces. Only this layer checks the user;
    ''' the local function never does.
    ''' </summary>
    Friend Shared Function SecureGetAlarmNotificationNames(SecUserName As String, SecPasswordEncrypted As String, CallDirectly As Boolean) As String()
        Dim retStrings(1) As String
        Try
            Dim ErrorString As String = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmNotificationGroupNames", ErrorString, False) = False Then
                retStrings(0) = "Error"
                ' ValidUserID fills ErrorString by reference. Its text follows the fixed message
                ' after two line breaks, so the caller sees both the general refusal and the
                ' specific reason.
                retStrings(1) = "Invalid Security Access for Obtaining Alarm Notification Group Names" & vbCrLf & vbCrLf & ErrorString
                Return retStrings
            End If
            Return localGetAlarmNotificationNames(CallDirectly)
        Catch ex As Exception
            ' An exception from validation lands here. The reply still has the two-element error
            ' shape because retStrings was sized for two slots at the start.
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: SecureGetAlarmNotificationNames: Main Exception: " & ex.Message)
            retStrings(0) = "Error"
            retStrings(1) = "Error Obtaining Alarm Notification Group Names"
            Return retStrings
        End Try
    End Function

    ''' <summary>
    ''' Decides whether the listing runs on the calling thread or goes through OASAlarmLog's config
    ''' queue. On the direct path the reply comes straight from
    ''' localGetAlarmNotificationNamesProcess; on the queued path it is the response's Value,
    ''' converted to a String array.
    ''' </summary>
    Private Shared Function localGetAlarmNotificationNames(CallDirectly As Boolean) As String()
        Dim retStrings(1) As String
        Try
            ' The inline path runs when the caller asks for it or when OASRuntime reports that it
            ' is stopped; in all other cases the request is queued.
            If CallDirectly = True Or OASRuntime.m_Stopped = True Then
                Return localGetAlarmNotificationNamesProcess()
            Else
                'Setup Request Info
                Dim RequestID As String = Guid.NewGuid.ToString

                'Send Request to OASAlarmLog
                SyncLock OASAlarmLog.m_AlarmDBConfigQueue
                    ' A new GUID string is the key for this request, so its reply can be picked
                    ' out of the shared response dictionary. The add and remove paths lock the
                    ' queue in the same way before enqueuing. The request carries Nothing as its
                    ' object because listing needs no input.
                    OASAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localGetAlarmNotificationNames", Nothing, RequestID))
                End SyncLock

                'Wait For Response
                Do
                    ' Polls every 50 ms with no time limit, so the caller stays blocked until an
                    ' entry with this RequestID appears in m_AlarmDBConfigResponses.
                    Threading.Thread.Sleep(50)
                Loop Until OASAlarmLog.m_AlarmDBConfigResponses.ContainsKey(RequestID)

                'Get Response
                Dim tempObject As ClassNameAndObject = OASAlarmLog.m_AlarmDBConfigResponses.Item(RequestID)
                ' The entry is removed after it is read, so each completed request's reply is
                ' taken out of the shared dictionary.
                OASAlarmLog.m_AlarmDBConfigResponses.Remove(RequestID)

                'retrieve return info
                Dim ResponseStrings() As String = tempObject.Value

                ' The conversion assumes Value holds a String array. If it holds something else,
                ' the conversion throws and the catch below returns the error pair.
                Return ResponseStrings

            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: localGetAlarmNotificationNames: Main Exception: " & ex.Message)
            ' This array literal gives the same two-element error shape as the other failure
            ' returns in this file.
            Return {"Error", "Error obtaining Alarm Notification Group names"}
        End Try
    End Function

    ''' <summary>
    ''' Builds the listing reply straight from AlarmNotifications: element 0 holds the status and
    ''' the group names follow from index 1.
    ''' </summary>
    Friend Shared Function localGetAlarmNotificationNamesProcess() As String()
        Dim retStrings(1) As String
        Try
            Dim AlarmNotificationNames() As String = {}
            ' The empty initializer above is replaced at once by the result of
            ' GetNotificationNames.
            AlarmNotificationNames = AlarmNotifications.GetNotificationNames
            ' A Nothing result is reported as an error. An empty array is not; it goes on to
            ' produce a plain success reply.
            If AlarmNotificationNames Is Nothing Then
                retStrings(0) = "Error"
                retStrings(1) = "Could not return Alarm Notification Group Names"
                Return retStrings
            End If
            ' ReDim to the name count leaves one extra slot for the status. With three names the
            ' array has indices 0 to 3, with "Success" at 0 and the names at 1, 2 and 3. With zero
            ' names, ReDim(0) leaves just {"Success"}.
            ReDim retStrings(AlarmNotificationNames.GetLength(0))
            retStrings(0) = "Success"
            If AlarmNotificationNames.GetLength(0) > 0 Then
                ' Copying to destination index 1 keeps slot 0 free for the status. The length
                ' check skips the copy when there are no names.
                AlarmNotificationNames.CopyTo(retStrings, 1)
            End If
            Return retStrings
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: localGetAlarmNotificationNames: Main Exception: " & ex.Message)
            ' The array must be resized back to two slots because an exception during CopyTo can
            ' arrive after it was already resized to the name count plus one.
            ReDim retStrings(1)
            retStrings(0) = "Error"
            retStrings(1) = "Error obtaining Alarm Notification Group names"
            Return retStrings
        End Try
    End Function

    ''' <summary>
    ''' Returns the shared array itself, not a copy, so a caller that writes into it changes the
    ''' table for every later caller. Before SetParameterStrings has run, it returns Nothing.
    ''' </summary>
    Friend Shared Function GetAlarmNotification_ParameterType_Strings() As String()

        Return AlarmNotificationParameterTypesArray

    End Function

    ''' <summary>
    ''' Adds a group under the AddAlarmNotificationGroup permission. Setting localMasterOverride to
    ''' True skips the user check completely, and in that case SecUserName and SecPasswordEncrypted
    ''' are never read.
    ''' </summary>
    Friend Shared Function SecureAddAlarmNotification(SecUserName As String, SecPasswordEncrypted As String, Name As String, CallDirectly As Boolean, localMasterOverride As Boolean) As String()
        Dim retStrings(1) As String
        Try
            Dim ErrorString As String = ""
            If localMasterOverride = False Then
                If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddAlarmNotificationGroup", ErrorString, False) = False Then
                    retStrings(0) = "Error"
                    retStrings(1) = "Invalid Security Access for Adding Alarm Notification Group" & vbCrLf & vbCrLf & ErrorString
                    Return retStrings
                End If
            End If
            Return localAddAlarmNotification(Name, CallDirectly)
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: SecureAddAlarmNotification: Main Exception: " & ex.Message)
            retStrings(0) = "Error"
            retStrings(1) = "Error Adding Alarm Notification Group"
            Return retStrings
        End Try
    End Function

    ''' <summary>
    ''' Rejects a blank name before choosing a path, so neither the inline call nor a queued request
    ''' ever gets one. In Visual Basic a Nothing string compares equal to "", so Nothing is rejected
    ''' in the same way.
    ''' </summary>
    Private Shared Function localAddAlarmNotification(Name As String, CallDirectly As Boolean) As String()
        Dim retStrings(1) As String
        Try
            If Name = "" Then
                retStrings(0) = "Error"
                retStrings(1) = "Cannot Add Alarm Notification Group, Group Name is Blank"
                Return retStrings
            End If

            If CallDirectly = True Or OASRuntime.m_Stopped = True Then
                Return localAddAlarmNotificationProcess(Name)
            Else
                'Setup Request Info
                Dim RequestID As String = Guid.NewGuid.ToString

                'Send Request to OASAlarmLog
                SyncLock OASAlarmLog.m_AlarmDBConfigQueue
                    ' The group name travels in the request's object slot. The lock, the unbounded
                    ' 50 ms poll and the removal of the response match the listing function step
                    ' for step.
                    OASAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localAddAlarmNotification", Name, RequestID))
                End SyncLock

                'Wait For Response
                Do
                    Threading.Thread.Sleep(50)
                Loop Until OASAlarmLog.m_AlarmDBConfigResponses.ContainsKey(RequestID)

                'Get Response
                Dim tempObject As ClassNameAndObject = OASAlarmLog.m_AlarmDBConfigResponses.Item(RequestID)
                OASAlarmLog.m_AlarmDBConfigResponses.Remove(RequestID)

                'retrieve return info
                Dim ResponseStrings() As String = tempObject.Value

                Return ResponseStrings

            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: localAddAlarmNotification: Main Exception: " & ex.Message)
            ' The array is resized to keep the two-element error shape the callers expect on
            ' failure.
            ReDim retStrings(1)
            retStrings(0) = "Error"
            retStrings(1) = "Error adding Alarm Notification Group"
            Return retStrings
        End Try
    End Function

    ''' <summary>
    ''' Creates a ClassAlarmNotification from Name and adds it to the shared collection. Success
    ''' returns a one-element {"Success"} array, unlike the listing reply. If AddNotification
    ''' returns False, the reply is "Error" with a fixed message.
    ''' </summary>
    Friend Shared Function localAddAlarmNotificationProcess(Name As String) As String()
        Dim retStrings(1) As String
        Try
            Dim tempAlarmNotification As New ClassAlarmNotification(Name)
            If AlarmNotifications.AddNotification(tempAlarmNotification) = True Then
                ' Shrinking to one slot drops the unused message element, so callers can tell
                ' success from element 0 alone and should not rely on the array length.
                ReDim retStrings(0)
                retStrings(0) = "Success"
                Return retStrings
            Else
                ' The Dim above already left two slots, so this failure path needs no resize. When
                ' AddNotification returns False is decided inside that collection.
                retStrings(0) = "Error"
                retStrings(1) = "Cannot Add Alarm Notification Group"
            End If
            Return retStrings
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: localAddAlarmNotification: Main Exception: " & ex.Message)
            ReDim retStrings(1)
            retStrings(0) = "Error"
            retStrings(1) = "Error adding Alarm Notification Group"
            Return retStrings
        End Try
    End Function

    ''' <summary>
    ''' Removes a group under the DeleteAlarmNotificationGroup permission. Unlike the add entry it
    ''' has no override flag, so the user check always runs here.
    ''' </summary>
    Friend Shared Function SecureRemoveAlarmNotification(SecUserName As String, SecPasswordEncrypted As String, Name As String, CallDirectly As Boolean) As String()
        Dim retStrings(1) As String
        Try
            Dim ErrorString As String = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteAlarmNotificationGroup", ErrorString, False) = False Then
                retStrings(0) = "Error"
                retStrings(1) = "Invalid Security Access for Deleting Alarm Notification Group" & vbCrLf & vbCrLf & ErrorString
                Return retStrings
            End If
            Return localRemoveAlarmNotification(Name, CallDirectly)
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: SecureRemoveAlarmNotification: Main Exception: " & ex.Message)
            retStrings(0) = "Error"
            retStrings(1) = "Error Deleting Alarm Notification Group"
            Return retStrings
        End Try
    End Function

    ''' <summary>
    ''' Uses the same blank-name guard and the same inline-or-queued dispatch as the add path, with
    ''' the queued request tagged localRemoveAlarmNotification and carrying Name.
    ''' </summary>
    Private Shared Function localRemoveAlarmNotification(Name As String, CallDirectly As Boolean) As String()
        Dim retStrings(1) As String
        Try
            If Name = "" Then
                retStrings(0) = "Error"
                retStrings(1) = "Cannot Delete Alarm Notification Group, Group Name is Blank"
                Return retStrings
            End If

            If CallDirectly = True Or OASRuntime.m_Stopped = True Then
                Return localRemoveAlarmNotificationProcess(Name)
            Else
                'Setup Request Info
                Dim RequestID As String = Guid.NewGuid.ToString

                'Send Request to OASAlarmLog
                SyncLock OASAlarmLog.m_AlarmDBConfigQueue
                    OASAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localRemoveAlarmNotification", Name, RequestID))
                End SyncLock

                'Wait For Response
                Do
                    ' This is the same unbounded 50 ms poll used by the listing and add paths;
                    ' control returns only once the reply for this RequestID exists.
                    Threading.Thread.Sleep(50)
                Loop Until OASAlarmLog.m_AlarmDBConfigResponses.ContainsKey(RequestID)

                'Get Response
                Dim tempObject As ClassNameAndObject = OASAlarmLog.m_AlarmDBConfigResponses.Item(RequestID)
                OASAlarmLog.m_AlarmDBConfigResponses.Remove(RequestID)

                'retrieve return info
                Dim ResponseStrings() As String = tempObject.Value

                Return ResponseStrings

            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: localRemoveAlarmNotification: Main Exception: " & ex.Message)
            ' The array is resized so the catch always returns two elements, whichever step threw.
            ReDim retStrings(1)
            retStrings(0) = "Error"
            retStrings(1) = "Error removing Alarm Notification Group"
            Return retStrings
        End Try
    End Function

    ''' <summary>
    ''' Removes the named group from the shared collection. It answers with the same one-element
    ''' success or two-element failure shape as localAddAlarmNotificationProcess.
    ''' </summary>
    Friend Shared Function localRemoveAlarmNotificationProcess(Name As String) As String()
        Dim retStrings(1) As String
        Try
            If AlarmNotifications.RemoveNotification(Name) = True Then
                ' As with add, success shrinks the reply to the single "Success" element.
                ReDim retStrings(0)
                retStrings(0) = "Success"
                Return retStrings
            Else
                retStrings(0) = "Error"
                retStrings(1) = "Cannot Delete Alarm Notification Group"
            End If
            Return retStrings
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: localRemoveAlarmNotification: Main Exception: " & ex.Message)
            ReDim retStrings(1)
            retStrings(0) = "Error"
            retStrings(1) = "Error removing Alarm Notification Group"
            Return retStrings
        End Try
    End Function

End Class
