' Reacts to a change of one named configuration property of an alarm notification by branching on
' the property name to the matching follow-up work. Changes to tag-driven addresses, numbers and
' activation go through a family of private processors. Each processor registers or removes one
' event tag in OASEventTags under a key made from a fixed prefix plus m_Name, and records the
' result in a matching _Added field. Other changes either set flags for later work or call the
' refresh, stop and resend-check routines at once. Failures are caught and logged as error 46, and
' the first successful call afterwards logs recovery.
Imports System.Runtime.Serialization

Partial Public Class ClassAlarmNotification
    Implements ISerializable


    ''' <summary>
    ''' Set when a call of PropertyChanged throws and cleared by the next call that completes, so
    ''' recovery from error 46 is logged once per run of failures rather than on every successful
    ''' call.
    ''' </summary>
    Private m_SystemError46 As Boolean
    ''' <summary>
    ''' Tag name for the activation event key; it is registered only while
    ''' m_UseTagValueToActivateNotification is also True.
    ''' </summary>
    Private m_TagForActivateNotification As String
    ''' <summary>
    ''' Tag name for the e-mail address event key; if it is empty, ProcessTagValueForEMailToAddress
    ''' removes the key even when its flag is set.
    ''' </summary>
    Private m_TagForEMailToAddress As String
    ''' <summary>
    ''' Tag name for the SMS number event key, handled by ProcessTagValueForSMSToNumber the same
    ''' way.
    ''' </summary>
    Private m_TagForSMSToNumber As String

    ''' <summary>
    ''' Every branch reads the current field values, so call this after the named property's field
    ''' has been updated; a name that matches no Case only runs the error-recovery check below.
    ''' </summary>
    Public Sub PropertyChanged(ByVal propertyName As String)

        Try

            Select Case propertyName

                Case "Name"
                    ' for named Event Tags for activations so remove old event tag from 
                    ' the OASEventTags list and add new EventTag to the list
                    RemoveEventTagsOfUnusedClassAlarmNotifications = True

                    ' The processors build their keys from the current m_Name only, so they can
                    ' add or remove entries under the new name but never touch keys made with the
                    ' old one.
                    ProcessTagValueForEMailResendToAddress()
                    ProcessTagValueForEMailToAddress()

                    ProcessTagValueForSMSResendToNumber()
                    ProcessTagValueForSMSToNumber()

                    ProcessTagValueForVoiceResendToNumber()
                    ProcessTagValueForVoiceToNumber()

                    ProcessTagValueToActivateNotification()

                Case "NetworkNodes"
                    ' Only marks log data for a full refresh; nothing is refreshed here.
                    m_NeedsRefreshAllLogData = True

                Case "UseTagValueForActiveAlarms",
                         "TagForActiveAlarms",
                         "UseTagValueForActiveNotAckedAlarms",
                         "TagForActiveNotAckedAlarms",
                         "UseTagValueForActiveAckedAlarms",
                         "TagForActiveAckedAlarms",
                         "UseTagValueForNotActiveNotAckedAlarms",
                         "TagForNotActiveNotAckedAlarms",
                         "UseTagValueForNotActiveAckedAlarms",
                         "TagForNotActiveAckedAlarms",
                         "UseTagValueForActiveAlarmsCount",
                         "TagForActiveAlarmsCount",
                         "UseTagValueForActiveNotAckedAlarmsCount",
                         "TagForActiveNotAckedAlarmsCount",
                         "UseTagValueForActiveAckedAlarmsCount",
                         "TagForActiveAckedAlarmsCount",
                         "UseTagValueForNotActiveNotAckedAlarmsCount",
                         "TagForNotActiveNotAckedAlarmsCount",
                         "UseTagValueForNotActiveAckedAlarmsCount",
                         "TagForNotActiveAckedAlarmsCount"

                    ' A change to any state or count output only marks the state for rewriting, so
                    ' the tags receive values on the next state write, not in this call.
                    m_NeedsStateWrite = True

                Case "UseTagValueForNumberOfActiveAlarmsInPeriod",
                    "TagForNumberOfActiveAlarmsInPeriod"

                    ' Likewise only flags the previous count for writing.
                    m_NeedsPreviousCountWrite = True

                Case "TimePeriodForNumberOfActiveAlarms"
                    ' Runs the period check immediately with the new period length.
                    CheckForOldAlarmsInTimePeriod()

                Case "UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod",
                 "TagForNumberOfAlarmsStillActiveMoreThanPeriod"

                Case "TimePeriodForNumberOfAlarmsStillActive"
                    ' called when property changed
                    CheckForAlarmsStillActiveOverTimePeriod()

                Case "IncludeActiveAlarm",
                 "IncludeNotActiveAlarm",
                 "IncludeActiveAckedAlarm",
                 "IncludeNotActiveAckedAlarm",
                 "IncludeSystemAlarm",
                 "IncludeOPCAlarm",
                 "IncludeTagClientAlarm",
                 "IncludeHighHighAlarm",
                 "IncludeHighAlarm",
                 "IncludeLowAlarm",
                 "IncludeLowLowAlarm",
                 "IncludeDigitalAlarm",
                 "IncludeROCAlarm",
                 "IncludeTagEvents",
                 "IncludeOperatorEvents",
                 "MinPriority",
                 "MaxPriority",
                 "AlarmGroups"

                    ' Filter changes matter only while notification is running; when it is off,
                    ' switching it on later goes through the NotificationActive case, which
                    ' refreshes with the filters current at that time.
                    If m_NotificationActive Then
                        ' if notification already active then this is a change to the notification otherwise nothing to do
                        RefreshAllAlarmData(True)
                    End If

                Case "NotificationActive"
                    ' Switching on resends everything that currently matches and switching off
                    ' stops all alarm data, so toggling off and on again resends the current set.
                    If m_NotificationActive Then
                        ' send all current alarm notifications
                        RefreshAllAlarmData(True)
                    Else
                        StopAllAlarmData()

                    End If

                ' The flag and the tag name feed the same add-or-remove decision, so a change to
                ' either one reprocesses the event tag.
                Case "UseTagValueToActivateNotification",
                 "TagForActivateNotification"

                    ProcessTagValueToActivateNotification()

                Case "UseTagValueForEMailToAddress",
                 "TagForEMailToAddress"

                    ProcessTagValueForEMailToAddress()

                Case "UseTagValueForEMailResendToAddress",
                 "TagForEMailResendToAddress"
                    ProcessTagValueForEMailResendToAddress()

                Case "ResendTimeDelay"
                    ' called when property changed
                    CheckForResend()

                Case "UseTagValueForSMSToNumber",
                 "TagForSMSToNumber"
                    ProcessTagValueForSMSToNumber()

                Case "UseTagValueForSMSResendToNumber",
                 "TagForSMSResendToNumber"
                    ProcessTagValueForSMSResendToNumber()

                Case "SMSResendTimeDelay"
                    ' Runs the SMS resend check right away with the new delay value.
                    CheckForSMSResend()


                Case "UseTagValueForVoiceToNumber",
                 "TagForVoiceToNumber"
                    ProcessTagValueForVoiceToNumber()

                Case "UseTagValueForVoiceResendToNumber",
                 "TagForVoiceResendToNumber"
                    ProcessTagValueForVoiceResendToNumber()

                Case "VoiceResendTimeDelay"
                    ' called when property changed
                    CheckForVoiceResend()

                ' Any of the three webhook resend settings leads to the same check.
                Case "WebhookResend",
                    "WebhookResendContinuously",
                    "WebhookResendTimeDelay"
                    ' called when property changed
                    CheckForWebhookResend()

            End Select
            ' This is reached only when no exception was thrown, so one earlier error 46 entry is
            ' followed by one Main OK entry.
            If m_SystemError46 Then
                m_SystemError46 = False
                LogSystemError(0, False, "AlarmNotification", m_Name, "PropertyChanged", 46, "Main OK", False, False, "")
            End If

        Catch ex As Exception
            ' StackFrame(0, True) captures this method's frame with file and line information for
            ' the log entry.
            LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "PropertyChanged", 46, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemError46 = True
            ' A second copy goes to the transaction log only when transaction logging for alarm
            ' notifications is enabled.
            If m_LogTransactionsAlarmNotification Then
                LogTransaction("*** ClassAlarmNotification: " & m_Name & " PropertyChanged: Main Exception: " & ex.Message)
            End If

        End Try
    End Sub

    Private Sub ProcessTagValueToActivateNotification()
        ' Example: with m_Name Pump1, the flag True and tag T1, the key
        ' OPCSystemsClassAlarmNotification_TagForA_Pump1 is added with T1; clearing either the
        ' flag or the tag name takes the Else branch and removes that key instead.
        If (m_UseTagValueToActivateNotification And m_TagForActivateNotification <> "") Then
            ' add new tag for this event
            OASEventTags.AddEventTag("OPCSystemsClassAlarmNotification_TagForA_" & m_Name, m_TagForActivateNotification)
            ' The Added field mirrors which branch ran last, so it stays in step with the key's
            ' presence as long as every change goes through this method.
            m_OPCSystemsClassAlarmNotification_TagForA_Added = True
        Else
            ' remove any old tag for whatever reason it is no longer valid
            OASEventTags.RemoveEventTag("OPCSystemsClassAlarmNotification_TagForA_" & m_Name)
            m_OPCSystemsClassAlarmNotification_TagForA_Added = False
        End If
    End Sub
    Private Sub ProcessTagValueForEMailToAddress()
        ' Same add-or-remove pattern as the activation tag, under its own key prefix.
        If (m_UseTagValueForEMailToAddress And m_TagForEMailToAddress <> "") Then
            ' add new tag for this event
            OASEventTags.AddEventTag("OPCSystemsClassAlarmNotification_TagForE_" & m_Name, m_TagForEMailToAddress)
            m_OPCSystemsClassAlarmNotification_TagForE_Added = True
        Else
            ' remove any old tag for whatever reason it is no longer valid
            OASEventTags.RemoveEventTag("OPCSystemsClassAlarmNotification_TagForE_" & m_Name)
            m_OPCSystemsClassAlarmNotification_TagForE_Added = False
        End If
    End Sub
    Private Sub ProcessTagValueForEMailResendToAddress()

        ' The resend address gets its own key, so it can be registered or removed independently of
        ' the primary e-mail tag.
        If (m_UseTagValueForEMailResendToAddress And m_TagForEMailResendToAddress <> "") Then
            ' add new tag for this event
            OASEventTags.AddEventTag("OPCSystemsClassAlarmNotification_TagForR_" & m_Name, m_TagForEMailResendToAddress)
            m_OPCSystemsClassAlarmNotification_TagForR_Added = True
        Else
            ' remove any old tag for whatever reason it is no longer valid
            OASEventTags.RemoveEventTag("OPCSystemsClassAlarmNotification_TagForR_" & m_Name)
            m_OPCSystemsClassAlarmNotification_TagForR_Added = False
        End If

    End Sub
    Private Sub ProcessTagValueForSMSToNumber()
        ' Same pattern for the SMS number; a tag name that is Nothing compares equal to an empty
        ' string in Visual Basic and also leads to removal.
        If (m_UseTagValueForSMSToNumber And m_TagForSMSToNumber <> "") Then
            ' add new tag for this event
            OASEventTags.AddEventTag("OPCSystemsClassAlarmNotification_TagForS_" & m_Name, m_TagForSMSToNumber)
            m_OPCSystemsClassAlarmNotification_TagForS_Added = True
        Else
            ' remove any old tag for whatever reason it is no longer valid
            OASEventTags.RemoveEventTag("OPCSystemsClassAlarmNotification_TagForS_" & m_Name)
            m_OPCSystemsClassAlarmNotification_TagForS_Added = False
        End If
    End Sub
    Private Sub ProcessTagValueForSMSResendToNumber()
        ' This key prefix has a different form from the TagFor keys, so the SMS resend key never
        ' collides with the SMS primary key for the same name.
        If (m_UseTagValueForSMSResendToNumber And m_TagForSMSResendToNumber <> "") Then
            ' add new tag for this event
            OASEventTags.AddEventTag("OPCSystemsClassAlarmNotification_TagSMSR_" & m_Name, m_TagForSMSResendToNumber)
            m_OPCSystemsClassAlarmNotification_TagSMSR_Added = True
        Else
            ' remove any old tag for whatever reason it is no longer valid
            OASEventTags.RemoveEventTag("OPCSystemsClassAlarmNotification_TagSMSR_" & m_Name)
            m_OPCSystemsClassAlarmNotification_TagSMSR_Added = False
        End If
    End Sub
    Private Sub ProcessTagValueForVoiceToNumber()
        ' Same pattern for the voice number, with its own key prefix.
        If (m_UseTagValueForVoiceToNumber And m_TagForVoiceToNumber <> "") Then
            ' add new tag for this event
            OASEventTags.AddEventTag("OPCSystemsClassAlarmNotification_TagForV_" & m_Name, m_TagForVoiceToNumber)
            m_OPCSystemsClassAlarmNotification_TagForV_Added = True
        Else
            ' remove any old tag for whatever reason it is no longer valid
            OASEventTags.RemoveEventTag("OPCSystemsClassAlarmNotification_TagForV_" & m_Name)
            m_OPCSystemsClassAlarmNotification_TagForV_Added = False
        End If
    End Sub

    Private Sub ProcessTagValueForVoiceResendToNumber()
        ' The voice resend key likewise has its own prefix, distinct from the voice primary key,
        ' so both can exist at the same time.
        If (m_UseTagValueForVoiceResendToNumber And m_TagForVoiceResendToNumber <> "") Then
            ' add new tag for this event
            OASEventTags.AddEventTag("OPCSystemsClassAlarmNotification_TagVoiR_" & m_Name, m_TagForVoiceResendToNumber)
            m_OPCSystemsClassAlarmNotification_TagVoiR_Added = True
        Else
            ' remove any old tag for whatever reason it is no longer valid
            OASEventTags.RemoveEventTag("OPCSystemsClassAlarmNotification_TagVoiR_" & m_Name)
            m_OPCSystemsClassAlarmNotification_TagVoiR_Added = False
        End If
    End Sub

End Class
