' Saves an alarm notification's settings into a SerializationInfo under fixed key names, and
' stores and reloads two of its dictionaries in a file named after the notification. GetObjectData
' writes a version number first, then every setting as a name and value pair.
' StoreActiveAlarmsHashtable writes a version integer, then the dictionary
' m_HashTablePreviousForCheck, then m_HashTablePrevious. LoadActiveAlarmsHashtable reads them back
' in that same order, so both methods must change together. Each method has its own m_SystemError
' flag: it logs every failure, then logs one OK entry when a later call succeeds.
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO

Partial Public Class ClassAlarmNotification
    Implements ISerializable


#Region "Serialization"
    ''' <summary>
    ''' Settings are stored by key name, not by position, so the order of the AddValue calls matters
    ''' only to people reading the code. A reader finds keys by exact, case-sensitive name, so
    ''' renaming a key, or changing its case, stops older saved data from being found under it.
    ''' Adding a name that is already present makes AddValue throw. The Catch below then logs the
    ''' error and leaves the info only partly filled.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Try
            Dim AlarmNotificationVersionNumber As Integer
            ' This number goes into the data with every save, so a reader can tell which keys to
            ' expect. It should be raised whenever keys are added, as the version notes further
            ' down show.
            AlarmNotificationVersionNumber = 26

            info.AddValue("AlarmNotificationVersionNumber", AlarmNotificationVersionNumber)
            'AlarmNotificationVersionNumber is used to determine the version number of the serialized AlarmNotification
            info.AddValue("Name", m_Name)
            ' Arrays are saved as a count, then one numbered key per element. For example, three
            ' nodes give NetworkNodeCount = 3 and the keys NetworkNode0, NetworkNode1 and
            ' NetworkNode2.
            info.AddValue("NetworkNodeCount", m_NetworkNodes.GetLength(0))
            Dim loopc As Integer
            Dim EnumValue As Integer
            For loopc = 0 To m_NetworkNodes.GetLength(0) - 1
                ' The "0" format writes the index as plain digits, with no padding or separators,
                ' so index 12 becomes "NetworkNode12". A reader must build the same names from the
                ' count.
                info.AddValue("NetworkNode" & loopc.ToString("0"), m_NetworkNodes(loopc))
            Next
            ' These flags choose which alarm states, sources and kinds the notification covers.
            ' Each flag is saved as its own Boolean key.
            info.AddValue("IncludeActiveAlarm", m_IncludeActiveAlarm)
            info.AddValue("IncludeNotActiveAlarm", m_IncludeNotActiveAlarm)
            info.AddValue("IncludeActiveAckedAlarm", m_IncludeActiveAckedAlarm)
            info.AddValue("IncludeNotActiveAckedAlarm", m_IncludeNotActiveAckedAlarm)
            info.AddValue("IncludeSystemAlarm", m_IncludeSystemAlarm)
            info.AddValue("IncludeOPCAlarm", m_IncludeOPCAlarm)
            info.AddValue("IncludeTagClientAlarm", m_IncludeTagClientAlarm)
            info.AddValue("IncludeHighHighAlarm", m_IncludeHighHighAlarm)
            info.AddValue("IncludeHighAlarm", m_IncludeHighAlarm)
            info.AddValue("IncludeLowAlarm", m_IncludeLowAlarm)
            info.AddValue("IncludeLowLowAlarm", m_IncludeLowLowAlarm)
            info.AddValue("IncludeDigitalAlarm", m_IncludeDigitalAlarm)
            info.AddValue("IncludeROCAlarm", m_IncludeROCAlarm)
            info.AddValue("IncludeTagEvents", m_IncludeTagEvents)
            info.AddValue("IncludeOperatorEvents", m_IncludeOperatorEvents)
            ' The priority bounds are saved as they are, with no check that MinPriority is not
            ' above MaxPriority.
            info.AddValue("MinPriority", m_MinPriority)
            info.AddValue("MaxPriority", m_MaxPriority)

            'Alarm Group Filtering
            info.AddValue("AlarmGroupCount", m_AlarmGroups.GetLength(0))
            ' This loop uses the same count-then-numbered-key pattern as the network nodes, here
            ' named AlarmGroupCount and AlarmGroup0, AlarmGroup1 and so on.
            For loopc = 0 To m_AlarmGroups.GetLength(0) - 1
                info.AddValue("AlarmGroup" & loopc.ToString("0"), m_AlarmGroups(loopc))
            Next

            ' When UseTagValueToActivateNotification is set, the tag name in
            ' TagForActivateNotification is saved next to it. The two are kept as separate keys,
            ' so either can be read without the other.
            info.AddValue("NotificationActive", m_NotificationActive)
            info.AddValue("UseTagValueToActivateNotification", m_UseTagValueToActivateNotification)
            info.AddValue("TagForActivateNotification", m_TagForActivateNotification)

            ' Outgoing mail settings and the list of fields to include in the message body, each
            ' saved under its own key.
            info.AddValue("EMailAlarms", m_EMailAlarms)
            info.AddValue("EMailFromAddress", m_EMailFromAddress)
            info.AddValue("EMailToAddress", m_EMailToAddress)
            info.AddValue("EMailOutgoingMailServer", m_EMailOutgoingMailServer)
            info.AddValue("EMailUseCredentials", m_EMailUseCredentials)
            info.AddValue("EMailUsername", m_EMailUsername)
            info.AddValue("EMailPassword", m_EMailPassword)
            info.AddValue("EmailSubject", m_EMailSubject)
            info.AddValue("EMailIncludeAlarmID", m_EMailIncludeAlarmID)
            info.AddValue("EMailIncludeAlarmType", m_EMailIncludeAlarmType)
            info.AddValue("EMailIncludeAlarmGroup", m_EMailIncludeAlarmGroup)
            info.AddValue("EMailIncludeAlarmPriority", m_EMailIncludeAlarmPriority)
            info.AddValue("EMailIncludeAlarmText", m_EMailIncludeAlarmText)
            info.AddValue("EMailIncludeAlarmActiveStatus", m_EMailIncludeAlarmActiveStatus)
            info.AddValue("EMailIncludeAlarmAcknowledgedStatus", m_EMailIncludeAlarmAcknowledgedStatus)
            info.AddValue("EMailIncludeTimeDelay", m_EMailIncludeTimeDelay)
            info.AddValue("EMailIncludeAlarmValue", m_EMailIncludeAlarmValue)
            info.AddValue("EMailIncludeClearedValue", m_EMailIncludeClearedValue)
            info.AddValue("EMailIncludeAlarmTime", m_EMailIncludeAlarmTime)
            info.AddValue("EMailIncludeClearedTime", m_EMailIncludeClearedTime)
            info.AddValue("EMailIncludeAcknowledgedTime", m_EMailIncludeAcknowledgedTime)
            info.AddValue("EMailDateAndTimeFormat", m_EMailDateAndTimeFormat)

            ' Each UseTagValue flag is followed by the tag name it refers to. This pairing repeats
            ' for the count tags, the tags for alarms in a period, and the tags for address and
            ' number lookups below.
            info.AddValue("UseTagValueForActiveAlarms", m_UseTagValueForActiveAlarms)
            info.AddValue("TagForActiveAlarms", m_TagForActiveAlarms)
            info.AddValue("UseTagValueForActiveNotAckedAlarms", m_UseTagValueForActiveNotAckedAlarms)
            info.AddValue("TagForActiveNotAckedAlarms", m_TagForActiveNotAckedAlarms)
            info.AddValue("UseTagValueForActiveAckedAlarms", m_UseTagValueForActiveAckedAlarms)
            info.AddValue("TagForActiveAckedAlarms", m_TagForActiveAckedAlarms)
            info.AddValue("UseTagValueForNotActiveNotAckedAlarms", m_UseTagValueForNotActiveNotAckedAlarms)
            info.AddValue("TagForNotActiveNotAckedAlarms", m_TagForNotActiveNotAckedAlarms)
            info.AddValue("UseTagValueForNotActiveAckedAlarms", m_UseTagValueForNotActiveAckedAlarms)
            info.AddValue("TagForNotActiveAckedAlarms", m_TagForNotActiveAckedAlarms)

            ' The port number sits apart from the other mail server settings. Its position has no
            ' effect on reading, because keys are found by name.
            info.AddValue("EMailOutgoingPortNumber", m_EMailOutgoingPortNumber)

            info.AddValue("UseTagValueForActiveAlarmsCount", m_UseTagValueForActiveAlarmsCount)
            info.AddValue("TagForActiveAlarmsCount", m_TagForActiveAlarmsCount)
            info.AddValue("UseTagValueForActiveNotAckedAlarmsCount", m_UseTagValueForActiveNotAckedAlarmsCount)
            info.AddValue("TagForActiveNotAckedAlarmsCount", m_TagForActiveNotAckedAlarmsCount)
            info.AddValue("UseTagValueForActiveAckedAlarmsCount", m_UseTagValueForActiveAckedAlarmsCount)
            info.AddValue("TagForActiveAckedAlarmsCount", m_TagForActiveAckedAlarmsCount)
            info.AddValue("UseTagValueForNotActiveNotAckedAlarmsCount", m_UseTagValueForNotActiveNotAckedAlarmsCount)
            info.AddValue("TagForNotActiveNotAckedAlarmsCount", m_TagForNotActiveNotAckedAlarmsCount)
            info.AddValue("UseTagValueForNotActiveAckedAlarmsCount", m_UseTagValueForNotActiveAckedAlarmsCount)
            info.AddValue("TagForNotActiveAckedAlarmsCount", m_TagForNotActiveAckedAlarmsCount)

            ' This key gives the folder that StoreActiveAlarmsHashtable and
            ' LoadActiveAlarmsHashtable use, and StoreNumberOfActiveAlarmsInPeriod turns that file
            ' handling on.
            info.AddValue("UseTagValueForNumberOfActiveAlarmsInPeriod", m_UseTagValueForNumberOfActiveAlarmsInPeriod)
            info.AddValue("TagForNumberOfActiveAlarmsInPeriod", m_TagForNumberOfActiveAlarmsInPeriod)
            info.AddValue("TimePeriodForNumberOfActiveAlarms", m_TimePeriodForNumberOfActiveAlarms)
            info.AddValue("StoreNumberOfActiveAlarmsInPeriod", m_StoreNumberOfActiveAlarmsInPeriod)
            info.AddValue("FolderPathForNumberOfActiveAlarmsInPeriod", m_FolderPathForNumberOfActiveAlarmsInPeriod)

            ' These keys hold a switch and a period in minutes that limit repeated e-mails.
            info.AddValue("EMailDisableSendingMultipleEMails", m_EMailDisableSendingMultipleEMails)
            info.AddValue("EMailDisableSendingTimePeriodMinutes", m_EMailDisableSendingTimePeriodMinutes)

            info.AddValue("EMailCCAddress", m_EMailCCAddress)

            info.AddValue("UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod", m_UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod)
            info.AddValue("TagForNumberOfAlarmsStillActiveMoreThanPeriod", m_TagForNumberOfAlarmsStillActiveMoreThanPeriod)
            info.AddValue("TimePeriodForNumberOfAlarmsStillActive", m_TimePeriodForNumberOfAlarmsStillActive)

            info.AddValue("EMailIncludeItemNames", m_EMailIncludeItemNames)

            info.AddValue("EMailSubjectFromAlarmMessage", m_EMailSubjectFromAlarmMessage)

            info.AddValue("UseTagValueForEMailToAddress", m_UseTagValueForEMailToAddress)
            info.AddValue("TagForEMailToAddress", m_TagForEMailToAddress)
            info.AddValue("EMailDateOffset", m_EMailDateOffset)

            ' Resend settings: the address to resend to, either fixed or taken from a tag, which
            ' alarm states qualify, and the delay before resending.
            info.AddValue("EMailResend", m_EMailResend)
            info.AddValue("EMailResendToAddress", m_EMailResendToAddress)
            info.AddValue("UseTagValueForEMailResendToAddress", m_UseTagValueForEMailResendToAddress)
            info.AddValue("TagForEMailResendToAddress", m_TagForEMailResendToAddress)
            info.AddValue("ResendIncludeActiveAlarm", m_ResendIncludeActiveAlarm)
            info.AddValue("ResendIncludeNotActiveAlarm", m_ResendIncludeNotActiveAlarm)
            info.AddValue("ResendIncludeActiveAckedAlarm", m_ResendIncludeActiveAckedAlarm)
            info.AddValue("ResendIncludeNotActiveAckedAlarm", m_ResendIncludeNotActiveAckedAlarm)
            info.AddValue("ResendTimeDelay", m_ResendTimeDelay)

            info.AddValue("EMailSSL", m_EMailSSL)

            info.AddValue("EMailAlarmValueFormat", m_EMailAlarmValueFormat)
            info.AddValue("EMailClearedValueFormat", m_EMailClearedValueFormat)

            info.AddValue("EMailIncludeAlarmLimit", m_EMailIncludeAlarmLimit)
            info.AddValue("EMailAlarmLimitFormat", m_EMailAlarmLimitFormat)

            info.AddValue("EMailIncludeDocument", m_EMailIncludeDocument)
            info.AddValue("EMailIncludeComment", m_EMailIncludeComment)

            ' The SMS settings follow the same shape as the e-mail settings, with "Number" in
            ' place of "Address". The voice settings below repeat that shape again.
            info.AddValue("SMSAlarms", m_SMSAlarms)
            info.AddValue("SMSFromNumber", m_SMSFromNumber)
            info.AddValue("SMSToNumber", m_SMSToNumber)
            info.AddValue("UseTagValueForSMSToNumber", m_UseTagValueForSMSToNumber)
            info.AddValue("TagForSMSToNumber", m_TagForSMSToNumber)
            info.AddValue("SMSAccountSID", m_SMSAccountSID)
            info.AddValue("SMSAuthenticationToken", m_SMSAuthenticationToken)
            info.AddValue("SMSIncludeAlarmID", m_SMSIncludeAlarmID)
            info.AddValue("SMSIncludeAlarmType", m_SMSIncludeAlarmType)
            info.AddValue("SMSIncludeAlarmGroup", m_SMSIncludeAlarmGroup)
            info.AddValue("SMSIncludeAlarmPriority", m_SMSIncludeAlarmPriority)
            info.AddValue("SMSIncludeAlarmText", m_SMSIncludeAlarmText)
            info.AddValue("SMSIncludeAlarmActiveStatus", m_SMSIncludeAlarmActiveStatus)
            info.AddValue("SMSIncludeAlarmAcknowledgedStatus", m_SMSIncludeAlarmAcknowledgedStatus)
            info.AddValue("SMSIncludeTimeDelay", m_SMSIncludeTimeDelay)

            info.AddValue("SMSIncludeAlarmValue", m_SMSIncludeAlarmValue)
            info.AddValue("SMSAlarmValueFormat", m_SMSAlarmValueFormat)
            info.AddValue("SMSIncludeClearedValue", m_SMSIncludeClearedValue)
            info.AddValue("SMSClearedValueFormat", m_SMSClearedValueFormat)
            info.AddValue("SMSIncludeAlarmTime", m_SMSIncludeAlarmTime)
            info.AddValue("SMSIncludeClearedTime", m_SMSIncludeClearedTime)
            info.AddValue("SMSIncludeAcknowledgedTime", m_SMSIncludeAcknowledgedTime)
            info.AddValue("SMSDateAndTimeFormat", m_SMSDateAndTimeFormat)

            info.AddValue("SMSIncludeAlarmLimit", m_SMSIncludeAlarmLimit)
            info.AddValue("SMSAlarmLimitFormat", m_SMSAlarmLimitFormat)

            info.AddValue("SMSIncludeDocument", m_SMSIncludeDocument)
            info.AddValue("SMSIncludeComment", m_SMSIncludeComment)

            info.AddValue("SMSDisableSendingMultipleSMS", m_SMSDisableSendingMultipleSMS)
            info.AddValue("SMSDisableSendingTimePeriodMinutes", m_SMSDisableSendingTimePeriodMinutes)

            info.AddValue("SMSIncludeItemNames", m_SMSIncludeItemNames)

            info.AddValue("SMSDateOffset", m_SMSDateOffset)

            info.AddValue("SMSResend", m_SMSResend)
            info.AddValue("SMSResendToNumber", m_SMSResendToNumber)
            info.AddValue("UseTagValueForSMSResendToNumber", m_UseTagValueForSMSResendToNumber)
            info.AddValue("TagForSMSResendToNumber", m_TagForSMSResendToNumber)
            info.AddValue("SMSResendIncludeActiveAlarm", m_SMSResendIncludeActiveAlarm)
            info.AddValue("SMSResendIncludeNotActiveAlarm", m_SMSResendIncludeNotActiveAlarm)
            info.AddValue("SMSResendIncludeActiveAckedAlarm", m_SMSResendIncludeActiveAckedAlarm)
            info.AddValue("SMSResendIncludeNotActiveAckedAlarm", m_SMSResendIncludeNotActiveAckedAlarm)
            info.AddValue("SMSResendTimeDelay", m_SMSResendTimeDelay)

            info.AddValue("VoiceAlarms", m_VoiceAlarms)
            info.AddValue("VoiceFromNumber", m_VoiceFromNumber)
            info.AddValue("VoiceToNumber", m_VoiceToNumber)
            info.AddValue("UseTagValueForVoiceToNumber", m_UseTagValueForVoiceToNumber)
            info.AddValue("TagForVoiceToNumber", m_TagForVoiceToNumber)
            info.AddValue("VoiceAccountSID", m_VoiceAccountSID)
            info.AddValue("VoiceAuthenticationToken", m_VoiceAuthenticationToken)
            info.AddValue("VoiceIncludeAlarmID", m_VoiceIncludeAlarmID)
            info.AddValue("VoiceIncludeAlarmType", m_VoiceIncludeAlarmType)
            info.AddValue("VoiceIncludeAlarmGroup", m_VoiceIncludeAlarmGroup)
            info.AddValue("VoiceIncludeAlarmPriority", m_VoiceIncludeAlarmPriority)
            info.AddValue("VoiceIncludeAlarmText", m_VoiceIncludeAlarmText)
            info.AddValue("VoiceIncludeAlarmActiveStatus", m_VoiceIncludeAlarmActiveStatus)
            info.AddValue("VoiceIncludeAlarmAcknowledgedStatus", m_VoiceIncludeAlarmAcknowledgedStatus)
            info.AddValue("VoiceIncludeTimeDelay", m_VoiceIncludeTimeDelay)
            info.AddValue("VoiceIncludeAlarmValue", m_VoiceIncludeAlarmValue)
            info.AddValue("VoiceAlarmValueFormat", m_VoiceAlarmValueFormat)
            info.AddValue("VoiceIncludeClearedValue", m_VoiceIncludeClearedValue)
            info.AddValue("VoiceClearedValueFormat", m_VoiceClearedValueFormat)
            info.AddValue("VoiceIncludeAlarmTime", m_VoiceIncludeAlarmTime)
            info.AddValue("VoiceIncludeClearedTime", m_VoiceIncludeClearedTime)
            info.AddValue("VoiceIncludeAcknowledgedTime", m_VoiceIncludeAcknowledgedTime)
            info.AddValue("VoiceDateAndTimeFormat", m_VoiceDateAndTimeFormat)

            info.AddValue("VoiceIncludeAlarmLimit", m_VoiceIncludeAlarmLimit)
            info.AddValue("VoiceAlarmLimitFormat", m_VoiceAlarmLimitFormat)

            info.AddValue("VoiceIncludeDocument", m_VoiceIncludeDocument)
            info.AddValue("VoiceIncludeComment", m_VoiceIncludeComment)

            info.AddValue("VoiceDisableSendingMultipleVoice", m_VoiceDisableSendingMultipleVoice)
            info.AddValue("VoiceDisableSendingTimePeriodMinutes", m_VoiceDisableSendingTimePeriodMinutes)

            info.AddValue("VoiceIncludeItemNames", m_VoiceIncludeItemNames)

            info.AddValue("VoiceDateOffset", m_VoiceDateOffset)

            info.AddValue("VoiceResend", m_VoiceResend)
            info.AddValue("VoiceResendToNumber", m_VoiceResendToNumber)
            info.AddValue("UseTagValueForVoiceResendToNumber", m_UseTagValueForVoiceResendToNumber)
            info.AddValue("TagForVoiceResendToNumber", m_TagForVoiceResendToNumber)
            info.AddValue("VoiceResendIncludeActiveAlarm", m_VoiceResendIncludeActiveAlarm)
            info.AddValue("VoiceResendIncludeNotActiveAlarm", m_VoiceResendIncludeNotActiveAlarm)
            info.AddValue("VoiceResendIncludeActiveAckedAlarm", m_VoiceResendIncludeActiveAckedAlarm)
            info.AddValue("VoiceResendIncludeNotActiveAckedAlarm", m_VoiceResendIncludeNotActiveAckedAlarm)
            info.AddValue("VoiceResendTimeDelay", m_VoiceResendTimeDelay)

            ' Settings for incoming mail, used for acknowledging alarms by e-mail reply, are saved
            ' separately from the outgoing server settings.
            info.AddValue("EMailEnableAcknowledge", m_EMailEnableAcknowledge)
            info.AddValue("EMailIncomingMailServer", m_EMailIncomingMailServer)
            info.AddValue("EMailIncomingPortNumber", m_EMailIncomingPortNumber)
            info.AddValue("EMailIncomingUsername", m_EMailIncomingUsername)
            info.AddValue("EMailIncomingPassword", m_EMailIncomingPassword)
            info.AddValue("EMailRequiredResponseToAcknowledge", m_EMailRequiredResponseToAcknowledge)
            info.AddValue("EMailAcknowledgeSecurityUserName", m_EMailAcknowledgeSecurityUserName)
            info.AddValue("EMailAcknowledgeSecurityPassword", m_EMailAcknowledgeSecurityPassword)
            info.AddValue("EMailResendContinuously", m_EmailResendContinuously)
            info.AddValue("SMSResendContinuously", m_SMSResendContinuously)
            info.AddValue("VoiceResendContinuously", m_VoiceResendContinuously)
            ' Each protocol choice is saved as its own flag rather than as one combined value.
            info.AddValue("EmailSSL3", m_EmailSSL3)
            info.AddValue("EmailTLS", m_EmailTLS)
            info.AddValue("EmailTLS11", m_EmailTLS11)
            info.AddValue("EmailTLS12", m_EmailTLS12)
            info.AddValue("AlternateMailConnection", m_AlternateMailConnection)
            ' Enums are saved as their Integer values through CInt. Renumbering the members of any
            ' of these enums would change what saved numbers mean when they are read back.
            EnumValue = CInt(m_VoiceLanguage)
            info.AddValue("VoiceLanguage", EnumValue)
            EnumValue = CInt(m_SMSProvider)
            info.AddValue("SMSProvider", EnumValue)
            ' The SMS and voice provider values are saved just before each provider's account name
            ' and key.
            info.AddValue("SMSAccountUsername", m_SMSAccountUserName)
            info.AddValue("SMSAccountAPIKey", m_SMSAccountAPIKey)
            EnumValue = CInt(m_VoiceProvider)
            info.AddValue("VoiceProvider", EnumValue)
            info.AddValue("VoiceAccountUsername", m_VoiceAccountUserName)
            info.AddValue("VoiceAccountAPIKey", m_VoiceAccountAPIKey)

            'For --- AlarmNotificationVersionNumber = 17 ---
            info.AddValue("WebhookAlarms", m_WebhookAlarms)
            ' The webhook title and endpoints are saved as single values, not with the numbered
            ' pattern used for the arrays above.
            info.AddValue("WebhookTitle", m_WebhookTitle)
            info.AddValue("WebhookEndpoints", m_WebhookEndpoints)
            info.AddValue("WebhookDisableSendingMultiple", m_WebhookDisableSendingMultiple)
            info.AddValue("WebhookDisableSendingTimePeriodMinutes", m_WebhookDisableSendingTimePeriodMinutes)
            info.AddValue("WebhookResend", m_WebhookResend)
            info.AddValue("WebhookResendContinuously", m_WebhookResendContinuously)
            info.AddValue("WebhookResendTimeDelay", m_WebhookResendTimeDelay)
            'For --- AlarmNotificationVersionNumber = 19
            info.AddValue("WebhookEnableAcknowledge", m_WebhookEnableAcknowledge)
            ' This is the last key in the data. Adding keys here, together with a higher version
            ' number, keeps the earlier keys as they are.
            info.AddValue("WebhookAckBaseUrl", m_WebhookAckBaseUrl)

            ' The flag is True only after an earlier save failed. Clearing it here logs one OK
            ' entry with the same code, 2, so the log shows both the failure and the recovery.
            If m_SystemError02 = True Then m_SystemError02 = False : OASLogs.LogSystemError(0, False, "AlarmNotification", Me.m_Name, "Save", 2, "ClassAlarmNotification: Save: OK", False, False, "")

        Catch ex As Exception
            ' Every failing save logs again with a stack frame, because the flag is set each time
            ' and is not checked first.
            OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", Me.m_Name, "Save", 2, "ClassAlarmNotification: Save: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemError02 = True
            ' A transaction line is written only when the alarm-notification transaction log
            ' switch is on.
            If OASLogs.m_LogTransactionsAlarmNotification = True Then OASLogs.LogTransaction("*** ClassAlarmNotification: " & Me.m_Name & " GetObjectData: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Restores both dictionaries from the file that StoreActiveAlarmsHashtable writes. Nothing
    ''' happens unless storing is turned on and the file exists.
    ''' </summary>
    Private Sub LoadActiveAlarmsHashtable()
        If m_StoreNumberOfActiveAlarmsInPeriod = True Then
            ' The folder and the name are joined with no separator, so the folder path must end
            ' with one. For example, folder "Counts\" and name "Pump1" give
            ' "Counts\Pump1.NotificationCount".
            Dim FileName As String = m_FolderPathForNumberOfActiveAlarmsInPeriod & m_Name & ".NotificationCount"
            If File.Exists(FileName) Then
                Try
                    ' FileMode.Open needs an existing file. The Using block closes the stream on
                    ' every path, including exceptions caught below.
                    Using fs As New FileStream(FileName, FileMode.Open)
                    Dim binform As New BinaryFormatter()
                    ' The same binder is set for reading and writing, so both sides resolve types
                    ' in the same way.
                    binform.Binder = TypeOnlyBinder.Default
                    Dim VersionNumber As Integer
                    ' The first object in the file must be the Integer version. Any other first
                    ' object makes CType throw, which the Catch logs as a failed load.
                    VersionNumber = CType(binform.Deserialize(fs), Integer)
                    ' Store always writes 1. A version below 1 skips both tables and leaves the
                    ' dictionaries as they were.
                    If VersionNumber >= 1 Then

                        SyncLock m_HashTablePreviousForCheck
                            ' Tables are saved as Hashtable and rebuilt as Dictionary(Of String,
                            ' Object) with string keys. The existing dictionary is emptied before
                            ' it is filled. An exception while copying therefore
                            ' leaves it partly filled, and the Previous table below is then not
                            ' read.
                            Dim PreviousForCheckTable As Hashtable = CType(binform.Deserialize(fs), Hashtable)
                            m_HashTablePreviousForCheck.Clear()
                            If PreviousForCheckTable IsNot Nothing Then
                                Dim CurrentIDE As IDictionaryEnumerator = PreviousForCheckTable.GetEnumerator()
                                Do While CurrentIDE.MoveNext()
                                    Dim CurrentDE As DictionaryEntry = CType(CurrentIDE.Current, DictionaryEntry)
                                    ' Keys are turned back into strings with ToString. Two
                                    ' Hashtable keys with the same text would make Add throw
                                    ' partway through the copy.
                                    m_HashTablePreviousForCheck.Add(CurrentDE.Key.ToString, CurrentDE.Value)
                                Loop
                            End If
                        End SyncLock

                        ' Locking the dictionary object itself makes other code that locks it wait
                        ' until the new contents are complete.
                        SyncLock m_HashTablePrevious
                            ' This table is read only after the check table, which matches the
                            ' order in which Store writes them.
                            Dim PreviousTable As Hashtable = CType(binform.Deserialize(fs), Hashtable)
                            m_HashTablePrevious.Clear()
                            If PreviousTable IsNot Nothing Then
                                Dim CurrentIDE As IDictionaryEnumerator = PreviousTable.GetEnumerator()
                                Do While CurrentIDE.MoveNext()
                                    Dim CurrentDE As DictionaryEntry = CType(CurrentIDE.Current, DictionaryEntry)
                                    m_HashTablePrevious.Add(CurrentDE.Key.ToString, CurrentDE.Value)
                                Loop
                            End If
                        End SyncLock

                    End If
                    End Using

                    ' A clean load clears the failure flag and logs one OK entry with code 3.
                    If m_SystemError03 = True Then m_SystemError03 = False : OASLogs.LogSystemError(0, False, "AlarmNotification", Me.m_Name, "LoadActiveAlarmHashtable", 3, "LoadActiveAlarmHashtable: OK", False, False, "")
                Catch ex As Exception
                    ' The failure is logged on every failing load. The dictionaries may already be
                    ' cleared or partly filled by then.
                    OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", Me.m_Name, "LoadActiveAlarmHashtable", 3, "LoadActiveAlarmHashtable: Main Exception", False, False, "", New StackFrame(0, True))
                    m_SystemError03 = True
                    If OASLogs.m_LogTransactionsAlarmNotification = True Then OASLogs.LogTransaction("*** ClassAlarmNotification: " & Me.m_Name & " LoadActiveAlarmHashtable" & Me.m_Name & " Exception")
                End Try
                ' This is set whenever the file existed, whether the load succeeded or failed. It
                ' is not set when the file is missing.
                m_NeedsPreviousCountWrite = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the file that LoadActiveAlarmsHashtable reads: the version 1, then the check table,
    ''' then the previous table. It does nothing unless StoreNumberOfActiveAlarmsInPeriod is set.
    ''' </summary>
    Private Sub StoreActiveAlarmsHashtable()
        If m_StoreNumberOfActiveAlarmsInPeriod = True Then
            Try
                ' The file name is built the same way as in Load. FileMode.Create replaces any
                ' existing file, so a failure partway through leaves a shortened file, which the
                ' next Load reports as an error.
                Using fs As New FileStream(m_FolderPathForNumberOfActiveAlarmsInPeriod & m_Name & ".NotificationCount", FileMode.Create)
                Dim binform As New BinaryFormatter()
                binform.Binder = TypeOnlyBinder.Default
                Dim VersionNumber As Integer = 1
                ' The version goes first so that Load can check it before reading either table.
                binform.Serialize(fs, VersionNumber)
                SyncLock m_HashTablePreviousForCheck
                    ' Each dictionary is copied into a new Hashtable while its lock is held.
                    ' Serialization then works on that Hashtable, in the form Load expects.
                    binform.Serialize(fs, New Hashtable(m_HashTablePreviousForCheck))
                End SyncLock
                SyncLock m_HashTablePrevious
                    ' Each lock is taken on its own and released before the next, so the two
                    ' tables are not one atomic snapshot.
                    binform.Serialize(fs, New Hashtable(m_HashTablePrevious))
                End SyncLock
                End Using

                ' A successful store clears the failure flag and logs one OK entry with code 4.
                If m_SystemError04 = True Then m_SystemError04 = False : OASLogs.LogSystemError(0, False, "AlarmNotification", Me.m_Name, "StoreActiveAlarmsHashtable", 4, "StoreActiveAlarmsHashtable: OK", False, False, "")
            Catch ex As Exception
                ' Every failing store logs with a stack frame and sets the flag, so the next
                ' success logs a recovery.
                OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", Me.m_Name, "StoreActiveAlarmsHashtable", 4, "StoreActiveAlarmsHashtable: Main Exception", False, False, "", New StackFrame(0, True))
                m_SystemError04 = True
                If OASLogs.m_LogTransactionsAlarmNotification = True Then OASLogs.LogTransaction("*** ClassAlarmNotification: " & Me.m_Name & " StoreActiveAlarmHashtable" & Me.m_Name & " Exception")
            End Try
        End If
    End Sub

#End Region

End Class
