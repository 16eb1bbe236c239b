' Rebuilds an alarm notification from serialized data by reading a stored format version first,
' then reading each group of settings only when that version is high enough. Settings added in
' later versions either keep the values they held before this constructor body ran or get explicit
' defaults. After the raw values are read, it derives three things: a keyed map of the network
' nodes, a sorted array of alarm group names, and the fixed "ToUse" recipients. It then runs the
' tag-value processors and raises a property change for NotificationActive. Any exception is
' logged rather than rethrown, and it sets m_SystemError01.
Imports System.Collections.Generic

Partial Public Class ClassAlarmNotification

    ''' <summary>
    ''' The (SerializationInfo, StreamingContext) signature is the one .NET serialization calls when
    ''' it recreates an object from a stream. Every value comes from info by key name, so each key
    ''' string here must match the name used when the object was written. The context argument is
    ''' never read.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        'Load Variables From File

        Try

            ' This is set before anything is read from info. As a result, it holds the current
            ' time, as UTC or local time per TimeStampIsUTC, even if a later read throws and the
            ' catch block ends the load.
            If TimeStampIsUTC Then
                m_OldestAlarmDateTime = Date.UtcNow
            Else
                m_OldestAlarmDateTime = Date.Now
            End If

            ' Every later block is gated on this number. A file written at version 5 reads the
            ' version 1 to 5 blocks and skips the rest. If the key is missing, GetInt32 throws and
            ' control goes straight to the catch block, so nothing else is loaded.
            Dim Version As Integer = info.GetInt32("AlarmNotificationVersionNumber")

            ' The version 1 block holds the name, the nodes, the alarm filters, the priorities,
            ' the alarm groups and the activation tag. A version below 1 skips all of them,
            ' including the rebuild of the node map and the alarm group array.
            If Version >= 1 Then
                m_Name = info.GetString("Name")
                Dim nodeCount As Integer = info.GetInt32("NetworkNodeCount")

                ' For nodeCount 0 this gives an upper bound of -1, which is an empty array, and
                ' the loop does not run. The keys read are "NetworkNode0", "NetworkNode1" and so
                ' on, because the "0" format writes the index as plain digits.
                ReDim m_NetworkNodes(nodeCount - 1)
                For index As Integer = 0 To nodeCount - 1
                    m_NetworkNodes(index) = info.GetString("NetworkNode" & index.ToString("0"))
                Next

                'Create the value for the hastable
                SyncLock m_NetworkNodesAsRemoteSCADAHost
                    ' The map is cleared and refilled while holding the lock on the map object
                    ' itself. Any other code that locks the same object never sees it half
                    ' rebuilt.
                    m_NetworkNodesAsRemoteSCADAHost.Clear()

                    For Each tempNode As String In m_NetworkNodes
                        Dim tempRemoteNode As String
                        Dim tempRemoteHOst As String = ""

                        ' Worked example: "RemoteSCADAHosting.NodeA.RemoteSCADAHost.HostB" loses
                        ' its 19-character prefix and becomes "NodeA.RemoteSCADAHost.HostB". The
                        ' marker is found at index 5, so the node is "NodeA" and the host is what
                        ' follows index 5+17, which is "HostB".
                        If tempNode.StartsWith("RemoteSCADAHosting.") Then
                            Dim tempNode1 As String = tempNode.Remove(0, 19) ' starts with "RemoteSCADAHosting." 19
                            Dim idxDot As Int32 = tempNode1.IndexOf(".RemoteSCADAHost.")
                            ' The test idxDot < 1 rejects two cases: a path with no
                            ' ".RemoteSCADAHost." marker (-1) and a path where the marker comes
                            ' first, leaving an empty node name (0). Such entries stay in
                            ' m_NetworkNodes but get no map entry.
                            If idxDot < 1 Then
                                'bad path
                                Continue For
                            End If
                            tempRemoteNode = tempNode1.Remove(idxDot)
                            tempRemoteHOst = tempNode1.Remove(0, idxDot + 17) ' ".RemoteSCADAHost." is 17 
                        Else
                            ' A plain node such as "NodeA" is given an empty host. Its key becomes
                            ' "NodeA.RemoteSCADAHost.", so plain and hosted nodes share one key
                            ' format.
                            tempRemoteNode = tempNode
                            tempRemoteHOst = ""
                        End If

                        'Check that node is not already present, it should not be

                        If Not m_NetworkNodesAsRemoteSCADAHost.ContainsKey(tempRemoteNode & ".RemoteSCADAHost." & tempRemoteHOst) Then
                            ' The key is always node + ".RemoteSCADAHost." + host, and the value
                            ' is the original path string. If two paths produce the same key, only
                            ' the first is kept.
                            m_NetworkNodesAsRemoteSCADAHost.Add(tempRemoteNode & ".RemoteSCADAHost." & tempRemoteHOst, tempNode)
                        End If

                    Next

                End SyncLock

                ' The alarm state and type filters are read in a fixed order. Each key must exist
                ' in any file at version 1 or higher, or the read throws and the remaining
                ' settings are not loaded.
                m_IncludeActiveAlarm = info.GetBoolean("IncludeActiveAlarm")
                m_IncludeNotActiveAlarm = info.GetBoolean("IncludeNotActiveAlarm")
                m_IncludeActiveAckedAlarm = info.GetBoolean("IncludeActiveAckedAlarm")
                m_IncludeNotActiveAckedAlarm = info.GetBoolean("IncludeNotActiveAckedAlarm")
                m_IncludeSystemAlarm = info.GetBoolean("IncludeSystemAlarm")
                m_IncludeOPCAlarm = info.GetBoolean("IncludeOPCAlarm")
                m_IncludeTagClientAlarm = info.GetBoolean("IncludeTagClientAlarm")
                m_IncludeHighHighAlarm = info.GetBoolean("IncludeHighHighAlarm")
                m_IncludeHighAlarm = info.GetBoolean("IncludeHighAlarm")
                m_IncludeLowAlarm = info.GetBoolean("IncludeLowAlarm")
                m_IncludeLowLowAlarm = info.GetBoolean("IncludeLowLowAlarm")
                m_IncludeDigitalAlarm = info.GetBoolean("IncludeDigitalAlarm")
                If Version >= 8 Then
                    ' The rate-of-change filter exists only from version 8. Older files leave
                    ' m_IncludeROCAlarm at the value it held before this constructor body ran.
                    m_IncludeROCAlarm = info.GetBoolean("IncludeROCAlarm")
                End If

                m_IncludeTagEvents = info.GetBoolean("IncludeTagEvents")
                m_IncludeOperatorEvents = info.GetBoolean("IncludeOperatorEvents")

                ' The priority bounds are read as stored. Nothing here checks that MinPriority is
                ' not greater than MaxPriority.
                m_MinPriority = info.GetInt32("MinPriority")
                m_MaxPriority = info.GetInt32("MaxPriority")

                Dim tempString As String
                ' The group count drives keys "AlarmGroup0" to "AlarmGroup{count-1}". A count of 0
                ' leaves the collection empty and the temporary list empty.
                Dim tempCount As Integer = info.GetInt32("AlarmGroupCount")
                Dim AlarmGroupArray As New List(Of Object)
                SyncLock m_colAlarmGroups
                    m_colAlarmGroups.Clear()
                    For idx As Integer = 0 To tempCount - 1
                        tempString = info.GetString("AlarmGroup" & idx.ToString("0"))
                        ' Each group name is used both as the collection key and as the item. It
                        ' is also gathered into the temporary list so a sorted array can be built
                        ' after the lock is released.
                        m_colAlarmGroups.Add(tempString, tempString)
                        AlarmGroupArray.Add(tempString)
                    Next
                End SyncLock
                If AlarmGroupArray.Count > 0 Then
                    ' Example: groups read as "Pumps" then "Boilers" end up in m_AlarmGroups as
                    ' {"Boilers", "Pumps"}, sorted by the default comparer for strings.
                    AlarmGroupArray.Sort()
                    ReDim m_AlarmGroups(AlarmGroupArray.Count - 1)
                    AlarmGroupArray.CopyTo(m_AlarmGroups, 0)
                Else
                    ' With no groups, the array is set to zero length rather than left as whatever
                    ' it held before. Code that loops over m_AlarmGroups then sees no groups.
                    ReDim m_AlarmGroups(-1)
                End If

                ' The activation settings are read last in the version 1 block.
                ' ProcessTagValueToActivateNotification is called near the end of the constructor,
                ' after every field is loaded.
                m_NotificationActive = info.GetBoolean("NotificationActive")
                m_UseTagValueToActivateNotification = info.GetBoolean("UseTagValueToActivateNotification")
                m_TagForActivateNotification = info.GetString("TagForActivateNotification")
            End If
            If Version >= 2 Then
                ' The version 2 block adds the e-mail sending, content and format settings, plus
                ' the tags for alarm states. Files written at version 1 skip all of these reads.
                m_EMailAlarms = info.GetBoolean("EMailAlarms")
                m_EMailFromAddress = info.GetString("EMailFromAddress")
                m_EMailToAddress = info.GetString("EMailToAddress")
                m_EMailOutgoingMailServer = info.GetString("EMailOutgoingMailServer")
                m_EMailUseCredentials = info.GetBoolean("EMailUseCredentials")
                m_EMailUsername = info.GetString("EMailUsername")
                m_EMailPassword = info.GetString("EMailPassword")
                ' The key here is spelled "EmailSubject" with a lowercase m. Key names are
                ' case-sensitive, so this must match the spelling used when writing.
                m_EMailSubject = info.GetString("EmailSubject")
                m_EMailIncludeAlarmID = info.GetBoolean("EMailIncludeAlarmID")
                m_EMailIncludeAlarmType = info.GetBoolean("EMailIncludeAlarmType")
                m_EMailIncludeAlarmGroup = info.GetBoolean("EMailIncludeAlarmGroup")
                m_EMailIncludeAlarmPriority = info.GetBoolean("EMailIncludeAlarmPriority")
                m_EMailIncludeAlarmText = info.GetBoolean("EMailIncludeAlarmText")
                m_EMailIncludeAlarmActiveStatus = info.GetBoolean("EMailIncludeAlarmActiveStatus")
                m_EMailIncludeAlarmAcknowledgedStatus = info.GetBoolean("EMailIncludeAlarmAcknowledgedStatus")
                m_EMailIncludeTimeDelay = info.GetBoolean("EMailIncludeTimeDelay")
                m_EMailIncludeAlarmValue = info.GetBoolean("EMailIncludeAlarmValue")
                m_EMailIncludeClearedValue = info.GetBoolean("EMailIncludeClearedValue")
                m_EMailIncludeAlarmTime = info.GetBoolean("EMailIncludeAlarmTime")
                m_EMailIncludeClearedTime = info.GetBoolean("EMailIncludeClearedTime")
                m_EMailIncludeAcknowledgedTime = info.GetBoolean("EMailIncludeAcknowledgedTime")
                m_EMailDateAndTimeFormat = info.GetString("EMailDateAndTimeFormat")

                ' Each state has a Use flag and a tag name read as a pair. The pair is only loaded
                ' from version 2 onward.
                m_UseTagValueForActiveAlarms = info.GetBoolean("UseTagValueForActiveAlarms")
                m_TagForActiveAlarms = info.GetString("TagForActiveAlarms")
                m_UseTagValueForActiveNotAckedAlarms = info.GetBoolean("UseTagValueForActiveNotAckedAlarms")
                m_TagForActiveNotAckedAlarms = info.GetString("TagForActiveNotAckedAlarms")
                m_UseTagValueForActiveAckedAlarms = info.GetBoolean("UseTagValueForActiveAckedAlarms")
                m_TagForActiveAckedAlarms = info.GetString("TagForActiveAckedAlarms")
                m_UseTagValueForNotActiveNotAckedAlarms = info.GetBoolean("UseTagValueForNotActiveNotAckedAlarms")
                m_TagForNotActiveNotAckedAlarms = info.GetString("TagForNotActiveNotAckedAlarms")
                m_UseTagValueForNotActiveAckedAlarms = info.GetBoolean("UseTagValueForNotActiveAckedAlarms")
                m_TagForNotActiveAckedAlarms = info.GetString("TagForNotActiveAckedAlarms")

            End If
            If Version >= 3 Then
                ' The outgoing port exists only from version 3. Older files leave
                ' m_EMailOutgoingPortNumber at the value it held before this constructor body ran.
                m_EMailOutgoingPortNumber = info.GetInt32("EMailOutgoingPortNumber")
            End If
            If Version >= 4 Then
                ' The version 4 block adds count tags for each alarm state, plus the settings for
                ' counting active alarms within a time period.
                m_UseTagValueForActiveAlarmsCount = info.GetBoolean("UseTagValueForActiveAlarmsCount")
                m_TagForActiveAlarmsCount = info.GetString("TagForActiveAlarmsCount")
                m_UseTagValueForActiveNotAckedAlarmsCount = info.GetBoolean("UseTagValueForActiveNotAckedAlarmsCount")
                m_TagForActiveNotAckedAlarmsCount = info.GetString("TagForActiveNotAckedAlarmsCount")
                m_UseTagValueForActiveAckedAlarmsCount = info.GetBoolean("UseTagValueForActiveAckedAlarmsCount")
                m_TagForActiveAckedAlarmsCount = info.GetString("TagForActiveAckedAlarmsCount")
                m_UseTagValueForNotActiveNotAckedAlarmsCount = info.GetBoolean("UseTagValueForNotActiveNotAckedAlarmsCount")
                m_TagForNotActiveNotAckedAlarmsCount = info.GetString("TagForNotActiveNotAckedAlarmsCount")
                m_UseTagValueForNotActiveAckedAlarmsCount = info.GetBoolean("UseTagValueForNotActiveAckedAlarmsCount")
                m_TagForNotActiveAckedAlarmsCount = info.GetString("TagForNotActiveAckedAlarmsCount")

                m_UseTagValueForNumberOfActiveAlarmsInPeriod = info.GetBoolean("UseTagValueForNumberOfActiveAlarmsInPeriod")
                m_TagForNumberOfActiveAlarmsInPeriod = info.GetString("TagForNumberOfActiveAlarmsInPeriod")

                ' The period is stored as a Double. The folder path read a few lines below may
                ' later be swapped between the Windows and Linux defaults.
                m_TimePeriodForNumberOfActiveAlarms = info.GetDouble("TimePeriodForNumberOfActiveAlarms")
                m_StoreNumberOfActiveAlarmsInPeriod = info.GetBoolean("StoreNumberOfActiveAlarmsInPeriod")
                m_FolderPathForNumberOfActiveAlarmsInPeriod = info.GetString("FolderPathForNumberOfActiveAlarmsInPeriod")
            End If

            If Version >= 5 Then
                ' Suppression of repeated e-mails and its period in minutes exist only from
                ' version 5.
                m_EMailDisableSendingMultipleEMails = info.GetBoolean("EMailDisableSendingMultipleEMails")
                m_EMailDisableSendingTimePeriodMinutes = info.GetInt32("EMailDisableSendingTimePeriodMinutes")
            End If

            If Version >= 6 Then
                ' The CC address exists only from version 6. There is no Else, so older files keep
                ' its prior value.
                m_EMailCCAddress = info.GetString("EMailCCAddress")
            End If

            If Version >= 7 Then
                ' The version 7 block adds the tag for the number of alarms still active beyond a
                ' period, together with that period as a Double.
                m_UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod = info.GetBoolean("UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod")
                m_TagForNumberOfAlarmsStillActiveMoreThanPeriod = info.GetString("TagForNumberOfAlarmsStillActiveMoreThanPeriod")
                m_TimePeriodForNumberOfAlarmsStillActive = info.GetDouble("TimePeriodForNumberOfAlarmsStillActive")
            End If

            If Version >= 9 Then
                m_EMailIncludeItemNames = info.GetBoolean("EMailIncludeItemNames")
            Else
                ' Files older than version 9 default to including item names in e-mails.
                m_EMailIncludeItemNames = True
            End If

            If Version >= 10 Then
                m_EMailSubjectFromAlarmMessage = info.GetBoolean("EMailSubjectFromAlarmMessage")
            Else
                ' Files older than version 10 default to a fixed subject rather than one taken
                ' from the alarm message.
                m_EMailSubjectFromAlarmMessage = False
            End If

            If Version >= 11 Then
                m_UseTagValueForEMailToAddress = info.GetBoolean("UseTagValueForEMailToAddress")
                ' The version 11 block reads whether the To address comes from a tag, and the
                ' tag's name.
                m_TagForEMailToAddress = info.GetString("TagForEMailToAddress")

                If m_LogTransactionsAlarmNotification Then
                    ' When transaction logging is on, an empty tag name is logged as "blank" so
                    ' the log line does not end with nothing after the colon.
                    If m_TagForEMailToAddress = "" Then
                        LogTransaction("ClassAlarmNotification: " & m_Name & " Constructor from File load: UseTagValueForEMailToAddress: " & m_UseTagValueForEMailToAddress.ToString & " TagForEMailToAddress: blank")
                    Else
                        LogTransaction("ClassAlarmNotification: " & m_Name & " Constructor from File load: UseTagValueForEMailToAddress: " & m_UseTagValueForEMailToAddress.ToString & " TagForEMailToAddress: " & m_TagForEMailToAddress)
                    End If
                End If
            End If

            ' This test runs for every version. For files older than version 11, the two fields
            ' were not read above, so it uses their values as they stood before this constructor
            ' body. Or evaluates both sides, which is harmless here. When the test fails,
            ' EMailToAddressToUse is left unchanged here and ProcessTagValueForEMailToAddress is
            ' called later.
            If m_UseTagValueForEMailToAddress = False Or m_TagForEMailToAddress = "" Then
                'Not using a tag value so use m_EMailToAddress property directly
                EMailToAddressToUse = m_EMailToAddress

                If m_LogTransactionsAlarmNotification Then
                    LogTransaction("ClassAlarmNotification: " & m_Name & " New Constructor: EMailToAddressToUse: " & EMailToAddressToUse)
                End If
            End If

            If Version >= 12 Then
                ' The date offset exists only from version 12. Older files get 0.
                m_EMailDateOffset = info.GetInt32("EMailDateOffset")
            Else
                m_EMailDateOffset = 0
            End If

            If Version >= 13 Then
                'Resend Email properites
                m_EMailResend = info.GetBoolean("EMailResend")
                ' The resend recipient uses the same pattern as the primary recipient: a fixed
                ' address plus an optional tag. Its fallback to the fixed address is applied
                ' further down.
                m_EMailResendToAddress = info.GetString("EMailResendToAddress")
                m_UseTagValueForEMailResendToAddress = info.GetBoolean("UseTagValueForEMailResendToAddress")
                m_TagForEMailResendToAddress = info.GetString("TagForEMailResendToAddress")

                m_ResendIncludeActiveAlarm = info.GetBoolean("ResendIncludeActiveAlarm")
                m_ResendIncludeNotActiveAlarm = info.GetBoolean("ResendIncludeNotActiveAlarm")
                m_ResendIncludeActiveAckedAlarm = info.GetBoolean("ResendIncludeActiveAckedAlarm")
                m_ResendIncludeNotActiveAckedAlarm = info.GetBoolean("ResendIncludeNotActiveAckedAlarm")

                m_ResendTimeDelay = info.GetDouble("ResendTimeDelay")
            Else
                m_EMailResend = False
                m_EMailResendToAddress = ""
                m_UseTagValueForEMailResendToAddress = False
                m_TagForEMailResendToAddress = ""

                ' For files older than version 13, resend is off and, if later enabled, covers
                ' only active alarms, with a delay value of 5.
                m_ResendIncludeActiveAlarm = True
                m_ResendIncludeNotActiveAlarm = False
                m_ResendIncludeActiveAckedAlarm = False
                m_ResendIncludeNotActiveAckedAlarm = False

                ' The value 5 is stored as a Double, matching the GetDouble read used when the key
                ' is present.
                m_ResendTimeDelay = 5
            End If

            If Version >= 14 Then
                'TLS support
                m_EMailSSL = info.GetBoolean("EMailSSL")
            Else
                'New with version 14 of ClassAlarmNotification
                m_EMailSSL = False
            End If

            ' The value format strings exist only from version 15. There is no Else, so older
            ' files keep the prior values.
            If Version >= 15 Then
                'Format
                m_EMailAlarmValueFormat = info.GetString("EMailAlarmValueFormat")
                m_EMailClearedValueFormat = info.GetString("EMailClearedValueFormat")
            End If

            If Version >= 16 Then
                ' The version 16 block adds the alarm limit, its format, and whether the document
                ' and comment are included in e-mails.
                m_EMailIncludeAlarmLimit = info.GetBoolean("EMailIncludeAlarmLimit")
                m_EMailAlarmLimitFormat = info.GetString("EMailAlarmLimitFormat")
                m_EMailIncludeDocument = info.GetBoolean("EMailIncludeDocument")
                m_EMailIncludeComment = info.GetBoolean("EMailIncludeComment")
            End If

            If Version >= 17 Then
                ' The version 17 block adds SMS settings and then voice settings. The fields
                ' mirror the e-mail ones: recipient and tag, account credentials, content flags
                ' and formats, repeat suppression, and resend.
                m_SMSAlarms = info.GetBoolean("SMSAlarms")
                m_SMSFromNumber = info.GetString("SMSFromNumber")
                m_SMSToNumber = info.GetString("SMSToNumber")
                m_UseTagValueForSMSToNumber = info.GetBoolean("UseTagValueForSMSToNumber")
                m_TagForSMSToNumber = info.GetString("TagForSMSToNumber")

                ' The account SID and token are read as plain strings from the stream.
                m_SMSAccountSID = info.GetString("SMSAccountSID")
                m_SMSAuthenticationToken = info.GetString("SMSAuthenticationToken")

                m_SMSIncludeAlarmID = info.GetBoolean("SMSIncludeAlarmID")
                m_SMSIncludeAlarmType = info.GetBoolean("SMSIncludeAlarmType")
                m_SMSIncludeAlarmGroup = info.GetBoolean("SMSIncludeAlarmGroup")
                m_SMSIncludeAlarmPriority = info.GetBoolean("SMSIncludeAlarmPriority")
                m_SMSIncludeAlarmText = info.GetBoolean("SMSIncludeAlarmText")
                m_SMSIncludeAlarmActiveStatus = info.GetBoolean("SMSIncludeAlarmActiveStatus")
                m_SMSIncludeAlarmAcknowledgedStatus = info.GetBoolean("SMSIncludeAlarmAcknowledgedStatus")
                m_SMSIncludeTimeDelay = info.GetBoolean("SMSIncludeTimeDelay")
                m_SMSIncludeAlarmValue = info.GetBoolean("SMSIncludeAlarmValue")
                m_SMSAlarmValueFormat = info.GetString("SMSAlarmValueFormat")
                m_SMSIncludeClearedValue = info.GetBoolean("SMSIncludeClearedValue")
                m_SMSClearedValueFormat = info.GetString("SMSClearedValueFormat")
                m_SMSIncludeAlarmTime = info.GetBoolean("SMSIncludeAlarmTime")
                m_SMSIncludeClearedTime = info.GetBoolean("SMSIncludeClearedTime")
                m_SMSIncludeAcknowledgedTime = info.GetBoolean("SMSIncludeAcknowledgedTime")
                m_SMSDateAndTimeFormat = info.GetString("SMSDateAndTimeFormat")
                m_SMSIncludeAlarmLimit = info.GetBoolean("SMSIncludeAlarmLimit")
                m_SMSAlarmLimitFormat = info.GetString("SMSAlarmLimitFormat")
                m_SMSIncludeDocument = info.GetBoolean("SMSIncludeDocument")
                m_SMSIncludeComment = info.GetBoolean("SMSIncludeComment")
                m_SMSDisableSendingMultipleSMS = info.GetBoolean("SMSDisableSendingMultipleSMS")
                m_SMSDisableSendingTimePeriodMinutes = info.GetInt32("SMSDisableSendingTimePeriodMinutes")
                m_SMSIncludeItemNames = info.GetBoolean("SMSIncludeItemNames")
                ' The SMS date offset is an Int32, like the e-mail offset.
                m_SMSDateOffset = info.GetInt32("SMSDateOffset")
                m_SMSResend = info.GetBoolean("SMSResend")
                m_SMSResendToNumber = info.GetString("SMSResendToNumber")
                m_UseTagValueForSMSResendToNumber = info.GetBoolean("UseTagValueForSMSResendToNumber")
                m_TagForSMSResendToNumber = info.GetString("TagForSMSResendToNumber")
                m_SMSResendIncludeActiveAlarm = info.GetBoolean("SMSResendIncludeActiveAlarm")
                m_SMSResendIncludeNotActiveAlarm = info.GetBoolean("SMSResendIncludeNotActiveAlarm")
                m_SMSResendIncludeActiveAckedAlarm = info.GetBoolean("SMSResendIncludeActiveAckedAlarm")
                m_SMSResendIncludeNotActiveAckedAlarm = info.GetBoolean("SMSResendIncludeNotActiveAckedAlarm")

                ' The SMS resend delay is a Double, matching ResendTimeDelay for e-mail.
                m_SMSResendTimeDelay = info.GetDouble("SMSResendTimeDelay")

                ' The voice fields follow the same order and pattern as the SMS fields directly
                ' above. Each is read only from version 17.
                m_VoiceAlarms = info.GetBoolean("VoiceAlarms")
                m_VoiceFromNumber = info.GetString("VoiceFromNumber")
                m_VoiceToNumber = info.GetString("VoiceToNumber")
                m_UseTagValueForVoiceToNumber = info.GetBoolean("UseTagValueForVoiceToNumber")
                m_TagForVoiceToNumber = info.GetString("TagForVoiceToNumber")

                m_VoiceAccountSID = info.GetString("VoiceAccountSID")
                m_VoiceAuthenticationToken = info.GetString("VoiceAuthenticationToken")

                m_VoiceIncludeAlarmID = info.GetBoolean("VoiceIncludeAlarmID")
                m_VoiceIncludeAlarmType = info.GetBoolean("VoiceIncludeAlarmType")
                m_VoiceIncludeAlarmGroup = info.GetBoolean("VoiceIncludeAlarmGroup")
                m_VoiceIncludeAlarmPriority = info.GetBoolean("VoiceIncludeAlarmPriority")
                m_VoiceIncludeAlarmText = info.GetBoolean("VoiceIncludeAlarmText")
                m_VoiceIncludeAlarmActiveStatus = info.GetBoolean("VoiceIncludeAlarmActiveStatus")
                m_VoiceIncludeAlarmAcknowledgedStatus = info.GetBoolean("VoiceIncludeAlarmAcknowledgedStatus")
                m_VoiceIncludeTimeDelay = info.GetBoolean("VoiceIncludeTimeDelay")
                m_VoiceIncludeAlarmValue = info.GetBoolean("VoiceIncludeAlarmValue")
                m_VoiceAlarmValueFormat = info.GetString("VoiceAlarmValueFormat")
                m_VoiceIncludeClearedValue = info.GetBoolean("VoiceIncludeClearedValue")
                m_VoiceClearedValueFormat = info.GetString("VoiceClearedValueFormat")
                m_VoiceIncludeAlarmTime = info.GetBoolean("VoiceIncludeAlarmTime")
                m_VoiceIncludeClearedTime = info.GetBoolean("VoiceIncludeClearedTime")
                m_VoiceIncludeAcknowledgedTime = info.GetBoolean("VoiceIncludeAcknowledgedTime")
                m_VoiceDateAndTimeFormat = info.GetString("VoiceDateAndTimeFormat")
                m_VoiceIncludeAlarmLimit = info.GetBoolean("VoiceIncludeAlarmLimit")
                m_VoiceAlarmLimitFormat = info.GetString("VoiceAlarmLimitFormat")
                m_VoiceIncludeDocument = info.GetBoolean("VoiceIncludeDocument")
                m_VoiceIncludeComment = info.GetBoolean("VoiceIncludeComment")
                m_VoiceDisableSendingMultipleVoice = info.GetBoolean("VoiceDisableSendingMultipleVoice")
                m_VoiceDisableSendingTimePeriodMinutes = info.GetInt32("VoiceDisableSendingTimePeriodMinutes")
                m_VoiceIncludeItemNames = info.GetBoolean("VoiceIncludeItemNames")
                ' The voice date offset is an Int32.
                m_VoiceDateOffset = info.GetInt32("VoiceDateOffset")

                m_VoiceResend = info.GetBoolean("VoiceResend")
                m_VoiceResendToNumber = info.GetString("VoiceResendToNumber")
                m_UseTagValueForVoiceResendToNumber = info.GetBoolean("UseTagValueForVoiceResendToNumber")
                m_TagForVoiceResendToNumber = info.GetString("TagForVoiceResendToNumber")
                m_VoiceResendIncludeActiveAlarm = info.GetBoolean("VoiceResendIncludeActiveAlarm")
                m_VoiceResendIncludeNotActiveAlarm = info.GetBoolean("VoiceResendIncludeNotActiveAlarm")
                m_VoiceResendIncludeActiveAckedAlarm = info.GetBoolean("VoiceResendIncludeActiveAckedAlarm")
                m_VoiceResendIncludeNotActiveAckedAlarm = info.GetBoolean("VoiceResendIncludeNotActiveAckedAlarm")

                ' The voice resend delay is a Double.
                m_VoiceResendTimeDelay = info.GetDouble("VoiceResendTimeDelay")
            End If

            If Version >= 18 Then
                'Enable ack from email
                m_EMailEnableAcknowledge = info.GetBoolean("EMailEnableAcknowledge")
                ' The version 18 block adds acknowledgment by e-mail reply: an incoming server and
                ' port, its credentials, the reply text required, and the security user the
                ' acknowledgment is made under.
                m_EMailIncomingMailServer = info.GetString("EMailIncomingMailServer")
                m_EMailIncomingPortNumber = info.GetInt32("EMailIncomingPortNumber")
                m_EMailIncomingUsername = info.GetString("EMailIncomingUsername")
                m_EMailIncomingPassword = info.GetString("EMailIncomingPassword")
                m_EMailRequiredResponseToAcknowledge = info.GetString("EMailRequiredResponseToAcknowledge")
                m_EMailAcknowledgeSecurityUserName = info.GetString("EMailAcknowledgeSecurityUserName")
                m_EMailAcknowledgeSecurityPassword = info.GetString("EMailAcknowledgeSecurityPassword")
            End If

            If Version >= 19 Then
                'Added with version 19
                m_EmailResendContinuously = info.GetBoolean("EMailResendContinuously")
                ' The continuous-resend flags for all three channels appear together from version
                ' 19.
                m_SMSResendContinuously = info.GetBoolean("SMSResendContinuously")
                m_VoiceResendContinuously = info.GetBoolean("VoiceResendContinuously")

            End If

            If Version >= 20 Then
                Dim value As Integer = info.GetInt32("VoiceLanguage")
                ' CType to an enum does not check range. An integer with no matching
                ' VoiceLanguages member is stored as it is.
                m_VoiceLanguage = CType(value, VoiceLanguages)
            End If

            If Version >= 21 Then
                'added with version 22.1.4.0 of aLarmNotification & EMailProvider
                m_EmailSSL3 = info.GetBoolean("EmailSSL3")
                ' The per-protocol flags exist only from version 21 and sit alongside m_EMailSSL
                ' from version 14.
                m_EmailTLS = info.GetBoolean("EmailTLS")
                m_EmailTLS11 = info.GetBoolean("EmailTLS11")
                m_EmailTLS12 = info.GetBoolean("EmailTLS12")
            End If

            If Version >= 22 Then
                'added with version 22.1.5 of ClassAlarmNotification
                m_AlternateMailConnection = info.GetBoolean("AlternateMailConnection")
            End If

            If Version >= 23 Then
                'Added with Version 22.2.2.0
                m_SMSProvider = ProviderFromFile(info.GetInt32("SMSProvider"), Version)

                ' The key is spelled "SMSAccountUsername" while the field ends in "UserName". The
                ' key spelling is the one that must match the stream.
                m_SMSAccountUserName = info.GetString("SMSAccountUsername")
                m_SMSAccountAPIKey = info.GetString("SMSAccountAPIKey")

                m_VoiceProvider = ProviderFromFile(info.GetInt32("VoiceProvider"), Version)

                m_VoiceAccountUserName = info.GetString("VoiceAccountUsername")
                m_VoiceAccountAPIKey = info.GetString("VoiceAccountAPIKey")
            End If

            If Version >= 24 Then
                'Added with Version 22.2.3.0
                m_WebhookAlarms = info.GetBoolean("WebhookAlarms")
                ' The version 24 block adds the webhook settings: on/off, title, endpoints as one
                ' string, and repeat suppression in minutes.
                m_WebhookTitle = info.GetString("WebhookTitle")
                m_WebhookEndpoints = info.GetString("WebhookEndpoints")
                m_WebhookDisableSendingMultiple = info.GetBoolean("WebhookDisableSendingMultiple")
                m_WebhookDisableSendingTimePeriodMinutes = info.GetInt32("WebhookDisableSendingTimePeriodMinutes")

            End If

            If Version >= 25 Then
                'Added with Version 22.2.3.1
                m_WebhookResend = info.GetBoolean("WebhookResend")
                ' Webhook resend and its Double delay exist only from version 25.
                m_WebhookResendContinuously = info.GetBoolean("WebhookResendContinuously")
                m_WebhookResendTimeDelay = info.GetDouble("WebhookResendTimeDelay")
            End If

            If Version >= 26 Then
                'Added with Version 22.3.4
                m_WebhookEnableAcknowledge = info.GetBoolean("WebhookEnableAcknowledge")
                ' Webhook acknowledgment and its base URL exist only from version 26.
                m_WebhookAckBaseUrl = info.GetString("WebhookAckBaseUrl")
            End If

            ' This runs for every version. Only the exact values "C:\" and "/home/" are swapped to
            ' suit the running OS, and any other folder path is kept as stored.
            If OASSystem.LinuxOS Then
                'Change directory path if the process is Linux
                If m_FolderPathForNumberOfActiveAlarmsInPeriod = "C:\" Then m_FolderPathForNumberOfActiveAlarmsInPeriod = "/home/"
            ElseIf OASSystem.WinOS Then
                'Change directory path if the process is Wndows
                If m_FolderPathForNumberOfActiveAlarmsInPeriod = "/home/" Then m_FolderPathForNumberOfActiveAlarmsInPeriod = "C:\"
            End If

            ' The SMS recipient gets the same fallback as e-mail. With no tag in use, or an empty
            ' tag name, the fixed number is used; otherwise SMSToNumberToUse is left for
            ' ProcessTagValueForSMSToNumber.
            If Not (m_UseTagValueForSMSToNumber) Or (m_TagForSMSToNumber = "") Then SMSToNumberToUse = m_SMSToNumber
            If Not (m_UseTagValueForSMSResendToNumber) Or (m_TagForSMSResendToNumber = "") Then SMSResendToNumberToUse = m_SMSResendToNumber

            ' The voice primary and resend numbers use the same fallback rule as SMS.
            If Not (m_UseTagValueForVoiceToNumber) Or (m_TagForVoiceToNumber = "") Then VoiceToNumberToUse = m_VoiceToNumber
            If Not (m_UseTagValueForVoiceResendToNumber) Or (m_TagForVoiceResendToNumber = "") Then VoiceResendToNumberToUse = m_VoiceResendToNumber

            ' The e-mail resend address uses the same rule. Every fixed fallback is assigned
            ' before any ProcessTagValue call below runs.
            If Not (m_UseTagValueForEMailResendToAddress) Or (m_TagForEMailResendToAddress = "") Then EMailResendToAddressToUse = m_EMailResendToAddress

            'Load Previously Active Alarms
            LoadActiveAlarmsHashtable()

            ' The tag processors run only after the previously active alarms are loaded and all
            ' fields are set. For each channel, the resend recipient is processed before the
            ' primary one.
            ProcessTagValueForEMailResendToAddress()
            ProcessTagValueForEMailToAddress()

            ProcessTagValueForSMSResendToNumber()
            ProcessTagValueForSMSToNumber()

            ProcessTagValueForVoiceResendToNumber()
            ProcessTagValueForVoiceToNumber()

            ProcessTagValueToActivateNotification()

            ' NotificationActive is announced once, after the activation tag has been processed,
            ' so listeners see the final loaded state.
            PropertyChanged("NotificationActive")

            ' If m_SystemError01 is set when the load finishes without an exception, it is cleared
            ' and a "Created" entry is written to the system log.
            If m_SystemError01 Then
                'Reset The backup variable
                m_SystemError01 = False
                LogSystemError(0, False, "AlarmNotification", m_Name, "Constructor", 1, "ClassAlarmNotification: Created", False, False, "")
            End If



        Catch ex As Exception
            'Log an error in the System log, display is displayed.
            LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "Constructor", 1, "ClassAlarmNotification: New: Main Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))

            'Set backup variable to show errors when this project was running.
            m_SystemError01 = True

            ' Because the exception is not rethrown, the object still exists with only the fields
            ' read before the failing key. The same message goes to the transaction log only when
            ' transaction logging is on.
            If m_LogTransactionsAlarmNotification Then LogTransaction("*** ClassAlarmNotification: " & m_Name & "  New: Main Exception: " & ex.Message)

        End Try


    End Sub
End Class
