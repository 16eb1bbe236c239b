' Reads one setting of a named alarm notification group and returns it in a two-slot Object array,
' so callers can test the result instead of catching exceptions. The group is looked up by key in
' AlarmNotifications.colNotifications while that collection is locked, and then cast to
' ClassAlarmNotification. One property is then chosen by matching ParameterType against a long
' Select Case of literal names. Most settings come back as the property holds them, but the SMS
' and voice providers and the voice language are turned into member names as text. Each failure
' path returns "Error" with its own message, and every log write is guarded by m_LogErrors.
Partial Friend Class OASAlarmNotification

#Region "Methods to read and write from Alarm Notification Configuration File"

#Region "Read Individual AlarmNotification Parameters from config file"

    ' This module is to get the value of each individual Alarm Notification Parameter
    'The caller should supply which parameter to read and the name of the Alarm Notification Group
    Friend Shared Function localGetAlarmNotification_Parameter_ValueProcess(ByVal ParameterType As String, ByVal Name As String) As Object() 'array holds (Success<>Error -  Value<>ErrorMessage)


        ' The result is always a two-slot array. Slot 0 holds "Success" or "Error". Slot 1 holds
        ' the setting value on success or a readable message on error. Callers must check slot 0
        ' before using slot 1, because an error message is also a String and could be mistaken for
        ' a text setting.
        Dim xResults(1) As Object
        ' The outer Try also wraps the SyncLock. An exception raised while entering the lock, in
        ' ContainsKey or in the cast therefore ends in the bottom Catch and does not reach the
        ' caller.
        Try

            ' VB initialises an Object local to Nothing, so obj starts as Nothing. Each matched
            ' Case writes it. The three inner enum Select Case blocks write it only for the values
            ' they list.
            Dim obj As Object
            ' The whole read runs under the lock on colNotifications, including the existence
            ' check, the fetch and the property read. Code that locks the same collection cannot
            ' add or remove the group between ContainsKey and Item. Each Return inside the block
            ' releases the lock on the way out. LogError is also called while the lock is held, so
            ' a slow log write delays other users of the collection.
            SyncLock AlarmNotifications.colNotifications
                ' The group is checked for existence before Item is called, so a missing name
                ' becomes the "does not exist" error here. It never reaches either Catch block.
                ' Only this path is logged; an unknown ParameterType further down returns an error
                ' without logging.
                If AlarmNotifications.colNotifications.ContainsKey(Name) = False Then
                    ' The log line carries both the requested parameter and the group name so a
                    ' missing group can be traced to the request that asked for it.
                    If m_LogErrors Then LogError("GetAlarmNotification_Parameter_Value: Alarm Notification Group does not exist " & "ParameterType: " & ParameterType & " Name: " & Name)
                    ' Slot 0 and slot 1 are both filled before the Return, so the caller always
                    ' gets a complete pair.
                    xResults(0) = "Error"
                    ' The resulting text is "Cannot Obtain Alarm Notification Group Parameter,
                    ' Alarm Notification Group does not exist". A caller that needs to tell this
                    ' case apart can look at the part after the comma, because the prefix is
                    ' shared with the unknown-parameter error.
                    xResults(1) = "Cannot Obtain Alarm Notification Group Parameter" & ", " & "Alarm Notification Group does not exist"
                    ' This Return leaves the SyncLock and the outer Try in one step. The lock is
                    ' released, and the outer Catch does not run because nothing was thrown.
                    Return xResults
                End If
                ' CType throws InvalidCastException if the stored item is not a
                ' ClassAlarmNotification. That exception is outside the inner Try, so the outer
                ' Catch handles it and the caller gets the generic "Error obtaining" message.
                Dim AG As ClassAlarmNotification = CType(AlarmNotifications.colNotifications.Item(Name), ClassAlarmNotification)
                ' This inner Try covers only the property reads. If a getter throws, the caller
                ' gets a message that includes ex.Message and the parameter is logged. The outer
                ' Catch gives only a fixed text.
                Try


                    ' ParameterType is matched against the literal names below using VB Select
                    ' Case string comparison. Under the default binary compare, the mixed
                    ' spellings must be sent exactly as written, for example "EmailSubject",
                    ' "EmailSSL3" and "EmailTLS12" beside "EMailSubjectFromAlarmMessage". Any name
                    ' not listed falls to Case Else. A new property on ClassAlarmNotification is
                    ' not readable here until it gets its own Case.
                    Select Case ParameterType
                        ' Name is read from the group object itself, not echoed from the Name
                        ' argument used as the lookup key. If the item stored under the key is
                        ' Nothing, the cast gives Nothing and any Case that reads AG throws
                        ' NullReferenceException inside the inner Try. The caller then gets the
                        ' ex.Message text rather than the generic outer message.
                        Case "Name"
                            obj = AG.Name
                        ' NetworkNodes is handed back as the property returns it. Its element type
                        ' and layout are decided by ClassAlarmNotification, not here.
                        Case "NetworkNodes"
                            obj = AG.NetworkNodes
                        ' The four Include...Alarm state flags from here to
                        ' IncludeNotActiveAckedAlarm are separate properties. A caller that needs
                        ' all of them makes four calls, taking and releasing the lock each time,
                        ' so they are not read as one snapshot.
                        Case "IncludeActiveAlarm"
                            obj = AG.IncludeActiveAlarm
                        Case "IncludeNotActiveAlarm"
                            obj = AG.IncludeNotActiveAlarm
                        Case "IncludeActiveAckedAlarm"
                            obj = AG.IncludeActiveAckedAlarm
                        Case "IncludeNotActiveAckedAlarm"
                            obj = AG.IncludeNotActiveAckedAlarm
                        ' The source flags here and the limit-type flags after them follow the
                        ' same pattern: one Case per property, each read straight through without
                        ' conversion.
                        Case "IncludeSystemAlarm"
                            obj = AG.IncludeSystemAlarm
                        Case "IncludeOPCAlarm"
                            obj = AG.IncludeOPCAlarm
                        Case "IncludeTagClientAlarm"
                            obj = AG.IncludeTagClientAlarm
                        Case "IncludeHighHighAlarm"
                            obj = AG.IncludeHighHighAlarm
                        Case "IncludeHighAlarm"
                            obj = AG.IncludeHighAlarm
                        Case "IncludeLowAlarm"
                            obj = AG.IncludeLowAlarm
                        Case "IncludeLowLowAlarm"
                            obj = AG.IncludeLowLowAlarm
                        Case "IncludeDigitalAlarm"
                            obj = AG.IncludeDigitalAlarm
                        Case "IncludeROCAlarm"
                            obj = AG.IncludeROCAlarm
                        Case "IncludeTagEvents"
                            obj = AG.IncludeTagEvents
                        Case "IncludeOperatorEvents"
                            obj = AG.IncludeOperatorEvents
                        ' MinPriority and MaxPriority are read independently, and nothing in this
                        ' function compares them. A caller that needs a valid range has to check
                        ' it after reading both.
                        Case "MinPriority"
                            obj = AG.MinPriority
                        Case "MaxPriority"
                            obj = AG.MaxPriority
                        ' AlarmGroups, like NetworkNodes, is returned as whatever object the
                        ' property gives back.
                        Case "AlarmGroups"
                            obj = AG.AlarmGroups
                        Case "NotificationActive"
                            obj = AG.NotificationActive
                        ' A UseTagValue... flag and its matching TagFor... name are always
                        ' separate Cases, here and in the many pairs below. This function never
                        ' chooses between them, so a caller reads the flag and then the tag name
                        ' if it needs the effective source.
                        Case "UseTagValueToActivateNotification"
                            obj = AG.UseTagValueToActivateNotification
                        Case "TagForActivateNotification"
                            obj = AG.TagForActivateNotification

                        ' The settings that follow control e-mail delivery, covering outgoing and
                        ' incoming mail servers, resend and acknowledgement.
                        Case "EMailAlarms"
                            obj = AG.EMailAlarms
                        ' The From and To addresses are returned as stored text, with no parsing
                        ' or validation in this function.
                        Case "EMailFromAddress"
                            obj = AG.EMailFromAddress
                        Case "EMailToAddress"
                            obj = AG.EMailToAddress
                        Case "UseTagValueForEMailToAddress"
                            obj = AG.UseTagValueForEMailToAddress
                        Case "TagForEMailToAddress"
                            obj = AG.TagForEMailToAddress
                        Case "EMailOutgoingMailServer"
                            obj = AG.EMailOutgoingMailServer
                        ' EMailUsername and EMailPassword are returned whatever
                        ' EMailUseCredentials holds. The function does not consult one setting
                        ' when reading another.
                        Case "EMailUseCredentials"
                            obj = AG.EMailUseCredentials
                        Case "EMailOutgoingPortNumber"
                            obj = AG.EMailOutgoingPortNumber
                        Case "EMailUsername"
                            obj = AG.EMailUsername
                        Case "EMailPassword"
                            obj = AG.EMailPassword
                        Case "EmailSubject"
                            obj = AG.EmailSubject
                        Case "EMailSubjectFromAlarmMessage"
                            obj = AG.EMailSubjectFromAlarmMessage
                        ' Each EMailInclude... flag is its own Case. The ...Format settings that
                        ' follow some of them are separate reads, so fetching a flag does not also
                        ' fetch its format.
                        Case "EMailIncludeAlarmID"
                            obj = AG.EMailIncludeAlarmID
                        Case "EMailIncludeAlarmType"
                            obj = AG.EMailIncludeAlarmType
                        Case "EMailIncludeAlarmGroup"
                            obj = AG.EMailIncludeAlarmGroup
                        Case "EMailIncludeAlarmPriority"
                            obj = AG.EMailIncludeAlarmPriority
                        Case "EMailIncludeAlarmText"
                            obj = AG.EMailIncludeAlarmText
                        Case "EMailIncludeAlarmActiveStatus"
                            obj = AG.EMailIncludeAlarmActiveStatus
                        Case "EMailIncludeAlarmAcknowledgedStatus"
                            obj = AG.EMailIncludeAlarmAcknowledgedStatus
                        Case "EMailIncludeTimeDelay"
                            obj = AG.EMailIncludeTimeDelay
                        Case "EMailIncludeAlarmValue"
                            obj = AG.EMailIncludeAlarmValue
                        Case "EMailAlarmValueFormat"
                            obj = AG.EMailAlarmValueFormat
                        Case "EMailIncludeClearedValue"
                            obj = AG.EMailIncludeClearedValue
                        Case "EMailClearedValueFormat"
                            obj = AG.EMailClearedValueFormat
                        Case "EMailIncludeAlarmTime"
                            obj = AG.EMailIncludeAlarmTime
                        Case "EMailIncludeClearedTime"
                            obj = AG.EMailIncludeClearedTime
                        Case "EMailIncludeAcknowledgedTime"
                            obj = AG.EMailIncludeAcknowledgedTime
                        ' The date and time format is returned as stored. It is not applied to any
                        ' value in this function.
                        Case "EMailDateAndTimeFormat"
                            obj = AG.EMailDateAndTimeFormat
                        ' EMailDisableSendingMultipleEMails and
                        ' EMailDisableSendingTimePeriodMinutes are read separately. SMS and voice
                        ' use the same pairing further down.
                        Case "EMailDisableSendingMultipleEMails"
                            obj = AG.EMailDisableSendingMultipleEMails
                        Case "EMailDisableSendingTimePeriodMinutes"
                            obj = AG.EMailDisableSendingTimePeriodMinutes
                        ' EMailIncludeAlarmLimit and EMailAlarmLimitFormat are a flag and a format
                        ' read in separate calls, the same as the value and cleared-value pairs
                        ' above.
                        Case "EMailIncludeAlarmLimit"
                            obj = AG.EMailIncludeAlarmLimit
                        Case "EMailAlarmLimitFormat"
                            obj = AG.EMailAlarmLimitFormat
                        Case "EMailIncludeDocument"
                            obj = AG.EMailIncludeDocument
                        Case "EMailIncludeComment"
                            obj = AG.EMailIncludeComment
                        Case "EMailIncludeItemNames"
                            obj = AG.EMailIncludeItemNames
                        ' The ten Case lines from here to TagForNotActiveAckedAlarms form five
                        ' flag-and-tag pairs, one per state name. The block after them repeats the
                        ' same five states with Count appended.
                        Case "UseTagValueForActiveAlarms"
                            obj = AG.UseTagValueForActiveAlarms
                        Case "TagForActiveAlarms"
                            obj = AG.TagForActiveAlarms
                        Case "UseTagValueForActiveNotAckedAlarms"
                            obj = AG.UseTagValueForActiveNotAckedAlarms
                        Case "TagForActiveNotAckedAlarms"
                            obj = AG.TagForActiveNotAckedAlarms
                        Case "UseTagValueForActiveAckedAlarms"
                            obj = AG.UseTagValueForActiveAckedAlarms
                        Case "TagForActiveAckedAlarms"
                            obj = AG.TagForActiveAckedAlarms
                        Case "UseTagValueForNotActiveNotAckedAlarms"
                            obj = AG.UseTagValueForNotActiveNotAckedAlarms
                        Case "TagForNotActiveNotAckedAlarms"
                            obj = AG.TagForNotActiveNotAckedAlarms
                        Case "UseTagValueForNotActiveAckedAlarms"
                            obj = AG.UseTagValueForNotActiveAckedAlarms
                        Case "TagForNotActiveAckedAlarms"
                            obj = AG.TagForNotActiveAckedAlarms
                        ' Each name in this block is the one above with Count appended. A request
                        ' without the suffix therefore reaches the non-count setting, not this
                        ' one.
                        Case "UseTagValueForActiveAlarmsCount"
                            obj = AG.UseTagValueForActiveAlarmsCount
                        Case "TagForActiveAlarmsCount"
                            obj = AG.TagForActiveAlarmsCount
                        Case "UseTagValueForActiveNotAckedAlarmsCount"
                            obj = AG.UseTagValueForActiveNotAckedAlarmsCount
                        Case "TagForActiveNotAckedAlarmsCount"
                            obj = AG.TagForActiveNotAckedAlarmsCount
                        Case "UseTagValueForActiveAckedAlarmsCount"
                            obj = AG.UseTagValueForActiveAckedAlarmsCount
                        Case "TagForActiveAckedAlarmsCount"
                            obj = AG.TagForActiveAckedAlarmsCount
                        Case "UseTagValueForNotActiveNotAckedAlarmsCount"
                            obj = AG.UseTagValueForNotActiveNotAckedAlarmsCount
                        Case "TagForNotActiveNotAckedAlarmsCount"
                            obj = AG.TagForNotActiveNotAckedAlarmsCount
                        Case "UseTagValueForNotActiveAckedAlarmsCount"
                            obj = AG.UseTagValueForNotActiveAckedAlarmsCount
                        Case "TagForNotActiveAckedAlarmsCount"
                            obj = AG.TagForNotActiveAckedAlarmsCount
                        ' The NumberOfActiveAlarmsInPeriod group has five settings: the
                        ' flag-and-tag pair, the period, a store flag and a folder path. Like
                        ' everything else here, each is read with one call.
                        Case "UseTagValueForNumberOfActiveAlarmsInPeriod"
                            obj = AG.UseTagValueForNumberOfActiveAlarmsInPeriod
                        Case "TagForNumberOfActiveAlarmsInPeriod"
                            obj = AG.TagForNumberOfActiveAlarmsInPeriod
                        Case "TimePeriodForNumberOfActiveAlarms"
                            obj = AG.TimePeriodForNumberOfActiveAlarms
                        Case "StoreNumberOfActiveAlarmsInPeriod"
                            obj = AG.StoreNumberOfActiveAlarmsInPeriod
                        Case "FolderPathForNumberOfActiveAlarmsInPeriod"
                            obj = AG.FolderPathForNumberOfActiveAlarmsInPeriod

                        ' Case order has no effect on which branch runs, because each literal
                        ' appears only once. EMailCCAddress and the other e-mail settings placed
                        ' after the count block are matched just as if they sat with the e-mail
                        ' group.
                        Case "EMailCCAddress"
                            obj = AG.EMailCCAddress
                        ' This group is a flag-and-tag pair plus its own period setting,
                        ' TimePeriodForNumberOfAlarmsStillActive, whose name drops the
                        ' MoreThanPeriod part.
                        Case "UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod"
                            obj = AG.UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod
                        Case "TagForNumberOfAlarmsStillActiveMoreThanPeriod"
                            obj = AG.TagForNumberOfAlarmsStillActiveMoreThanPeriod
                        Case "TimePeriodForNumberOfAlarmsStillActive"
                            obj = AG.TimePeriodForNumberOfAlarmsStillActive
                        ' EMailDateOffset is returned without being applied to any time here.
                        ' SMSDateOffset and VoiceDateOffset further down are handled the same way.
                        Case "EMailDateOffset"
                            obj = AG.EMailDateOffset
                        ' The five security flags from EMailSSL to EmailTLS12 are separate
                        ' properties. Nothing here checks them against each other or combines
                        ' them, so the caller sees each one as stored.
                        Case "EMailSSL"
                            obj = AG.EMailSSL
                        Case "EmailSSL3"
                            obj = AG.EmailSSL3
                        Case "EmailTLS"
                            obj = AG.EmailTLS
                        Case "EmailTLS11"
                            obj = AG.EmailTLS11
                        Case "EmailTLS12"
                            obj = AG.EmailTLS12
                        Case "AlternateMailConnection"
                            obj = AG.AlternateMailConnection
                        ' The e-mail resend filters and delay below use bare Resend... names with
                        ' no EMail prefix. The SMS and voice equivalents carry SMSResend... and
                        ' VoiceResend..., so for e-mail the name cannot be built by adding a
                        ' channel prefix.
                        Case "EMailResend"
                            obj = AG.EMailResend
                        Case "EMailResendContinuously"
                            obj = AG.EMailResendContinuously
                        ' EMailResendToAddress has its own UseTagValue and TagFor pair. That pair
                        ' is read independently of UseTagValueForEMailToAddress and
                        ' TagForEMailToAddress.
                        Case "EMailResendToAddress"
                            obj = AG.EMailResendToAddress
                        Case "UseTagValueForEMailResendToAddress"
                            obj = AG.UseTagValueForEMailResendToAddress
                        Case "TagForEMailResendToAddress"
                            obj = AG.TagForEMailResendToAddress
                        Case "ResendIncludeActiveAlarm"
                            obj = AG.ResendIncludeActiveAlarm
                        Case "ResendIncludeNotActiveAlarm"
                            obj = AG.ResendIncludeNotActiveAlarm
                        Case "ResendIncludeActiveAckedAlarm"
                            obj = AG.ResendIncludeActiveAckedAlarm
                        Case "ResendIncludeNotActiveAckedAlarm"
                            obj = AG.ResendIncludeNotActiveAckedAlarm
                        Case "ResendTimeDelay"
                            obj = AG.ResendTimeDelay
                        ' The incoming server and acknowledgement security settings are read like
                        ' any other. EMailIncomingUsername and EMailIncomingPassword are separate
                        ' properties from the outgoing EMailUsername and EMailPassword.
                        Case "EMailEnableAcknowledge"
                            obj = AG.EMailEnableAcknowledge
                        Case "EMailIncomingMailServer"
                            obj = AG.EMailIncomingMailServer
                        Case "EMailIncomingPortNumber"
                            obj = AG.EMailIncomingPortNumber
                        Case "EMailIncomingUsername"
                            obj = AG.EMailIncomingUsername
                        Case "EMailIncomingPassword"
                            obj = AG.EMailIncomingPassword
                        Case "EMailRequiredResponseToAcknowledge"
                            obj = AG.EMailRequiredResponseToAcknowledge
                        Case "EMailAcknowledgeSecurityUserName"
                            obj = AG.EMailAcknowledgeSecurityUserName
                        Case "EMailAcknowledgeSecurityPassword"
                            obj = AG.EMailAcknowledgeSecurityPassword

                        ' The settings that follow control SMS delivery. They mirror the e-mail
                        ' and voice blocks Case for Case where a setting exists in each.
                        Case "SMSAlarms"
                            obj = AG.SMSAlarms
                        Case "SMSProvider"
                            ' The provider is returned as its name in a String, not as the enum
                            ' value, so callers compare text such as "Twilio". A provider added to
                            ' NotificationProviderTypes needs its own Case here to get a name.
                            ' Each Case block has its own scope, so reusing the name xResult in
                            ' the Voice cases does not clash.
                            Dim xResult As ClassFENREVELProperties.NotificationProviderTypes = AG.SMSProvider
                            ' There is no Case Else. A provider value other than ClickSend or
                            ' Twilio leaves obj as Nothing, and the call still finishes with
                            ' "Success" and Nothing in slot 1.
                            Select Case xResult
                                Case ClassFENREVELProperties.NotificationProviderTypes.ClickSend
                                    obj = "ClickSend"
                                Case ClassFENREVELProperties.NotificationProviderTypes.Twilio
                                    obj = "Twilio"
                            End Select
                        ' SMSFromNumber and SMSToNumber come back as stored. As with e-mail, the
                        ' tag-based destination is a separate UseTagValue and TagFor pair.
                        Case "SMSFromNumber"
                            obj = AG.SMSFromNumber
                        Case "SMSToNumber"
                            obj = AG.SMSToNumber
                        Case "UseTagValueForSMSToNumber"
                            obj = AG.UseTagValueForSMSToNumber
                        Case "TagForSMSToNumber"
                            obj = AG.TagForSMSToNumber
                        ' The account settings for both providers are exposed: username and API
                        ' key, SID and token. Each is returned whatever SMSProvider is set to.
                        Case "SMSAccountUsername"
                            obj = AG.SMSAccountUsername
                        Case "SMSAccountAPIKey"
                            obj = AG.SMSAccountAPIKey
                        Case "SMSAccountSID"
                            obj = AG.SMSAccountSID
                        Case "SMSAuthenticationToken"
                            obj = AG.SMSAuthenticationToken
                        Case "SMSIncludeAlarmID"
                            obj = AG.SMSIncludeAlarmID
                        Case "SMSIncludeAlarmType"
                            obj = AG.SMSIncludeAlarmType
                        Case "SMSIncludeAlarmGroup"
                            obj = AG.SMSIncludeAlarmGroup
                        Case "SMSIncludeAlarmPriority"
                            obj = AG.SMSIncludeAlarmPriority
                        Case "SMSIncludeAlarmText"
                            obj = AG.SMSIncludeAlarmText
                        Case "SMSIncludeAlarmActiveStatus"
                            obj = AG.SMSIncludeAlarmActiveStatus
                        Case "SMSIncludeAlarmAcknowledgedStatus"
                            obj = AG.SMSIncludeAlarmAcknowledgedStatus
                        Case "SMSIncludeTimeDelay"
                            obj = AG.SMSIncludeTimeDelay
                        Case "SMSIncludeAlarmValue"
                            obj = AG.SMSIncludeAlarmValue
                        Case "SMSAlarmValueFormat"
                            obj = AG.SMSAlarmValueFormat
                        Case "SMSIncludeClearedValue"
                            obj = AG.SMSIncludeClearedValue
                        Case "SMSClearedValueFormat"
                            obj = AG.SMSClearedValueFormat
                        Case "SMSIncludeAlarmTime"
                            obj = AG.SMSIncludeAlarmTime
                        Case "SMSIncludeClearedTime"
                            obj = AG.SMSIncludeClearedTime
                        Case "SMSIncludeAcknowledgedTime"
                            obj = AG.SMSIncludeAcknowledgedTime
                        Case "SMSDateAndTimeFormat"
                            obj = AG.SMSDateAndTimeFormat
                        Case "SMSIncludeAlarmLimit"
                            obj = AG.SMSIncludeAlarmLimit
                        Case "SMSAlarmLimitFormat"
                            obj = AG.SMSAlarmLimitFormat

                        ' SMSIncludeDocument through SMSDateOffset mirror the e-mail settings with
                        ' the same suffixes. The one exception is the disable flag, which is named
                        ' SMSDisableSendingMultipleSMS.
                        Case "SMSIncludeDocument"
                            obj = AG.SMSIncludeDocument
                        Case "SMSIncludeComment"
                            obj = AG.SMSIncludeComment
                        Case "SMSDisableSendingMultipleSMS"
                            obj = AG.SMSDisableSendingMultipleSMS
                        Case "SMSDisableSendingTimePeriodMinutes"
                            obj = AG.SMSDisableSendingTimePeriodMinutes
                        Case "SMSIncludeItemNames"
                            obj = AG.SMSIncludeItemNames
                        Case "SMSDateOffset"
                            obj = AG.SMSDateOffset

                        ' The SMS resend block matches the e-mail one, with SMSResendToNumber in
                        ' place of EMailResendToAddress and its own tag pair.
                        Case "SMSResend"
                            obj = AG.SMSResend
                        Case "SMSResendContinuously"
                            obj = AG.SMSResendContinuously
                        Case "SMSResendToNumber"
                            obj = AG.SMSResendToNumber
                        Case "UseTagValueForSMSResendToNumber"
                            obj = AG.UseTagValueForSMSResendToNumber
                        Case "TagForSMSResendToNumber"
                            obj = AG.TagForSMSResendToNumber
                        Case "SMSResendIncludeActiveAlarm"
                            obj = AG.SMSResendIncludeActiveAlarm
                        Case "SMSResendIncludeNotActiveAlarm"
                            obj = AG.SMSResendIncludeNotActiveAlarm
                        Case "SMSResendIncludeActiveAckedAlarm"
                            obj = AG.SMSResendIncludeActiveAckedAlarm
                        Case "SMSResendIncludeNotActiveAckedAlarm"
                            obj = AG.SMSResendIncludeNotActiveAckedAlarm
                        Case "SMSResendTimeDelay"
                            obj = AG.SMSResendTimeDelay

                        ' The settings that follow control voice delivery. The provider and
                        ' language are turned into text, and all other settings are returned as
                        ' stored.
                        Case "VoiceAlarms"
                            obj = AG.VoiceAlarms

                        Case "VoiceProvider"
                            ' This maps the voice provider the same way as SMSProvider above, so
                            ' the two must be kept in step when a provider is added.
                            Dim xResult As ClassFENREVELProperties.NotificationProviderTypes = AG.VoiceProvider
                            ' This Select has no Case Else either. A provider value that matches
                            ' neither Case gives "Success" with Nothing in slot 1.
                            Select Case xResult
                                Case ClassFENREVELProperties.NotificationProviderTypes.ClickSend
                                    obj = "ClickSend"
                                Case ClassFENREVELProperties.NotificationProviderTypes.Twilio
                                    obj = "Twilio"
                            End Select
                        ' The voice from and to numbers, and the tag pair for the destination,
                        ' mirror the SMS settings one for one.
                        Case "VoiceFromNumber"
                            obj = AG.VoiceFromNumber
                        Case "VoiceToNumber"
                            obj = AG.VoiceToNumber
                        Case "UseTagValueForVoiceToNumber"
                            obj = AG.UseTagValueForVoiceToNumber
                        Case "TagForVoiceToNumber"
                            obj = AG.TagForVoiceToNumber
                        Case "VoiceAccountUsername"
                            obj = AG.VoiceAccountUsername
                        Case "VoiceAccountAPIKey"
                            obj = AG.VoiceAccountAPIKey
                        Case "VoiceLanguage"

                            ' The returned strings match the VoiceLanguages member names exactly,
                            ' for example VoiceLanguages.English_UK gives "English_UK". A caller
                            ' can therefore parse the text back with the member name. A language
                            ' added to the enum needs a matching Case here to be returned by name.
                            Dim xResult As VoiceLanguages = AG.VoiceLanguage
                            ' There is no Case Else here. A VoiceLanguage value outside the listed
                            ' members leaves obj as Nothing and is reported as "Success".
                            Select Case xResult
                                Case VoiceLanguages.DefaultVoice
                                    obj = "DefaultVoice"
                                Case VoiceLanguages.Catalan_Spain
                                    obj = "Catalan_Spain"
                                Case VoiceLanguages.Chinese_Mandarin
                                    obj = "Chinese_Mandarin"
                                Case VoiceLanguages.Chinese_Cantonese
                                    obj = "Chinese_Cantonese"
                                Case VoiceLanguages.Chinese_Taiwanese_Mandarin
                                    obj = "Chinese_Taiwanese_Mandarin"
                                Case VoiceLanguages.Danish_Denmark
                                    obj = "Danish_Denmark"
                                Case VoiceLanguages.Dutch_Netherlands
                                    obj = "Dutch_Netherlands"
                                Case VoiceLanguages.English_Australia
                                    obj = "English_Australia"
                                Case VoiceLanguages.English_Canada
                                    obj = "English_Canada"
                                Case VoiceLanguages.English_India
                                    obj = "English_India"
                                Case VoiceLanguages.English_UK
                                    obj = "English_UK"
                                Case VoiceLanguages.English_US
                                    obj = "English_US"
                                Case VoiceLanguages.Finnish_Finland
                                    obj = "Finnish_Finland"
                                Case VoiceLanguages.French_Canada
                                    obj = "French_Canada"
                                Case VoiceLanguages.French_France
                                    obj = "French_France"
                                Case VoiceLanguages.German_Germany
                                    obj = "German_Germany"
                                Case VoiceLanguages.Italian_Italy
                                    obj = "Italian_Italy"
                                Case VoiceLanguages.Japanese_Japan
                                    obj = "Japanese_Japan"
                                Case VoiceLanguages.Korean_Korea
                                    obj = "Korean_Korea"
                                Case VoiceLanguages.Norwegian_Norway
                                    obj = "Norwegian_Norway"
                                Case VoiceLanguages.Polish_Poland
                                    obj = "Polish_Poland"
                                Case VoiceLanguages.Portuguese_Brazil
                                    obj = "Portuguese_Brazil"
                                Case VoiceLanguages.Portuguese_Portugal
                                    obj = "Portuguese_Portugal"
                                Case VoiceLanguages.Russian_Russia
                                    obj = "Russian_Russia"
                                Case VoiceLanguages.Spanish_Mexico
                                    obj = "Spanish_Mexico"
                                Case VoiceLanguages.Spanish_Spain
                                    obj = "Spanish_Spain"
                                Case VoiceLanguages.Swedish_Sweden
                                    obj = "Swedish_Sweden"
                            End Select

                        ' VoiceAccountSID and VoiceAuthenticationToken are placed after the
                        ' language block, but matching does not depend on that position.
                        Case "VoiceAccountSID"
                            obj = AG.VoiceAccountSID
                        Case "VoiceAuthenticationToken"
                            obj = AG.VoiceAuthenticationToken
                        ' The Voice...Include flags and formats mirror the SMS ones suffix for
                        ' suffix. A setting added to one channel can be copied here by changing
                        ' the prefix in both the Case literal and the property name.
                        Case "VoiceIncludeAlarmID"
                            obj = AG.VoiceIncludeAlarmID
                        Case "VoiceIncludeAlarmType"
                            obj = AG.VoiceIncludeAlarmType
                        Case "VoiceIncludeAlarmGroup"
                            obj = AG.VoiceIncludeAlarmGroup
                        Case "VoiceIncludeAlarmPriority"
                            obj = AG.VoiceIncludeAlarmPriority
                        Case "VoiceIncludeAlarmText"
                            obj = AG.VoiceIncludeAlarmText
                        Case "VoiceIncludeAlarmActiveStatus"
                            obj = AG.VoiceIncludeAlarmActiveStatus
                        Case "VoiceIncludeAlarmAcknowledgedStatus"
                            obj = AG.VoiceIncludeAlarmAcknowledgedStatus
                        Case "VoiceIncludeTimeDelay"
                            obj = AG.VoiceIncludeTimeDelay
                        Case "VoiceIncludeAlarmValue"
                            obj = AG.VoiceIncludeAlarmValue
                        Case "VoiceAlarmValueFormat"
                            obj = AG.VoiceAlarmValueFormat
                        Case "VoiceIncludeClearedValue"
                            obj = AG.VoiceIncludeClearedValue
                        Case "VoiceClearedValueFormat"
                            obj = AG.VoiceClearedValueFormat
                        Case "VoiceIncludeAlarmTime"
                            obj = AG.VoiceIncludeAlarmTime
                        Case "VoiceIncludeClearedTime"
                            obj = AG.VoiceIncludeClearedTime
                        Case "VoiceIncludeAcknowledgedTime"
                            obj = AG.VoiceIncludeAcknowledgedTime
                        Case "VoiceDateAndTimeFormat"
                            obj = AG.VoiceDateAndTimeFormat
                        Case "VoiceIncludeAlarmLimit"
                            obj = AG.VoiceIncludeAlarmLimit
                        Case "VoiceAlarmLimitFormat"
                            obj = AG.VoiceAlarmLimitFormat
                        Case "VoiceIncludeDocument"
                            obj = AG.VoiceIncludeDocument
                        Case "VoiceIncludeComment"
                            obj = AG.VoiceIncludeComment
                        ' The disable flag is VoiceDisableSendingMultipleVoice, which follows the
                        ' SMS pattern of naming the channel in both places.
                        Case "VoiceDisableSendingMultipleVoice"
                            obj = AG.VoiceDisableSendingMultipleVoice
                        Case "VoiceDisableSendingTimePeriodMinutes"
                            obj = AG.VoiceDisableSendingTimePeriodMinutes
                        Case "VoiceIncludeItemNames"
                            obj = AG.VoiceIncludeItemNames

                        Case "VoiceDateOffset"
                            obj = AG.VoiceDateOffset


                        ' Voice resend mirrors SMS resend, with VoiceResendToNumber and its own
                        ' tag pair.
                        Case "VoiceResend"
                            obj = AG.VoiceResend
                        Case "VoiceResendContinuously"
                            obj = AG.VoiceResendContinuously
                        Case "VoiceResendToNumber"
                            obj = AG.VoiceResendToNumber
                        Case "UseTagValueForVoiceResendToNumber"
                            obj = AG.UseTagValueForVoiceResendToNumber
                        Case "TagForVoiceResendToNumber"
                            obj = AG.TagForVoiceResendToNumber
                        Case "VoiceResendIncludeActiveAlarm"
                            obj = AG.VoiceResendIncludeActiveAlarm
                        Case "VoiceResendIncludeNotActiveAlarm"
                            obj = AG.VoiceResendIncludeNotActiveAlarm
                        Case "VoiceResendIncludeActiveAckedAlarm"
                            obj = AG.VoiceResendIncludeActiveAckedAlarm
                        Case "VoiceResendIncludeNotActiveAckedAlarm"
                            obj = AG.VoiceResendIncludeNotActiveAckedAlarm
                        Case "VoiceResendTimeDelay"
                            obj = AG.VoiceResendTimeDelay

                        ' The settings that follow control webhook delivery.
                        Case "WebhookAlarms"
                            ' The webhook block has no tag-based destination pair and no per-field
                            ' include flags. WebhookEndpoints is returned as whatever the property
                            ' holds.
                            obj = AG.WebhookAlarms
                        Case "WebhookTitle"
                            obj = AG.WebhookTitle
                        Case "WebhookEndpoints"
                            obj = AG.WebhookEndpoints
                        ' WebhookDisableSendingMultiple has nothing after Multiple, unlike the
                        ' e-mail, SMS and voice flags, so callers must send this exact name.
                        Case "WebhookDisableSendingMultiple"
                            obj = AG.WebhookDisableSendingMultiple
                        Case "WebhookDisableSendingTimePeriodMinutes"
                            obj = AG.WebhookDisableSendingTimePeriodMinutes
                        Case "WebhookResend"
                            obj = AG.WebhookResend
                        Case "WebhookResendContinuously"
                            obj = AG.WebhookResendContinuously
                        Case "WebhookResendTimeDelay"
                            obj = AG.WebhookResendTimeDelay
                        ' WebhookEnableAcknowledge and WebhookAckBaseUrl are the last listed
                        ' settings. Any other string reaching this Select falls to Case Else.
                        Case "WebhookEnableAcknowledge"
                            obj = AG.WebhookEnableAcknowledge
                        Case "WebhookAckBaseUrl"
                            obj = AG.WebhookAckBaseUrl

                        ' An unknown ParameterType is reported as "Parameter does not exist" while
                        ' the group does exist. This lets a caller tell a misspelt setting apart
                        ' from a missing group by the message text.
                        Case Else
                            ' For example, ParameterType "EmailPort" with an existing group gives
                            ' slot 0 "Error" and slot 1 "Cannot Obtain Alarm Notification Group
                            ' Parameter, Parameter does not exist". No log line is written.
                            xResults(0) = "Error"
                            xResults(1) = "Cannot Obtain Alarm Notification Group Parameter" & ", " & "Parameter does not exist"
                            ' This Return leaves the inner Try, the SyncLock and the outer Try
                            ' without running either Catch.
                            Return xResults

                    End Select
                Catch ex As Exception
                    ' ex.Message is written to the log only when m_LogErrors is set, but it always
                    ' goes into slot 1. The caller therefore sees the getter's message either way.
                    If m_LogErrors Then LogError("GetAlarmNotification_Parameter_Value: " & "ParameterType: " & ParameterType & " Name: " & Name & "Exception: " & ex.Message)
                    ' Only exceptions thrown by the property reads and the enum mappings inside
                    ' this inner Try reach here. The lookup and cast above are handled by the
                    ' outer Catch.
                    xResults(0) = "Error"
                    ' This message separates its parts with vbCrLf, unlike the ", " used by the
                    ' other two error texts, so it spans two lines when displayed.
                    xResults(1) = "Cannot Obtain Alarm Notification Group Parameter" & vbCrLf & "Exception: " & ex.Message
                    ' Returning from the Catch also leaves the SyncLock, so the lock is released
                    ' even though a property getter threw.
                    Return xResults
                End Try
                ' This is reached only after a Case assigned obj. Setting values of value types
                ' come back boxed in Object, so the caller must cast slot 1 to the property's own
                ' type.
                xResults(0) = "Success"
                ' Slot 1 can be Nothing on success. This happens when a property holds Nothing or
                ' when an enum mapping above matched no Case, so "Success" alone does not
                ' guarantee a value.
                xResults(1) = obj
                ' This is the only path that returns "Success". It sits inside the SyncLock, so
                ' the lock is released as the Return leaves the block.
                Return xResults
            End SyncLock
        Catch ex As Exception
            ' This catches failures outside the property reads, such as the cast of the stored
            ' item. The caller gets only a fixed message, and the detail goes to the log alone,
            ' and only when m_LogErrors is set.
            If m_LogErrors Then LogError("ModuleCommon: localGetAlarmNotification_Parameter_Value: Main Exception: " & ex.Message)
            ' For example, if the item stored under Name is some other type, the cast throws and
            ' the caller gets slot 0 "Error" with slot 1 "Error obtaining Alarm Notification
            ' Parameter Value".
            xResults(0) = "Error"
            xResults(1) = "Error obtaining Alarm Notification Parameter Value"
            ' Each path through the function ends in an explicit Return, so nothing falls past End
            ' Try.
            Return xResults
        End Try
    End Function

#End Region

#End Region

End Class
