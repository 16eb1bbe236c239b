' Keeps one alarm notification in step with the runtime: it applies tag value changes to
' activation and recipients, runs the periodic processing pass, reads e-mail replies to
' acknowledge alarms, tears down event tags at shutdown and builds the SMS provider client.
' DBEventTagUpdate decodes event tag names of the form
' "OPCSystemsClassAlarmNotification_<kind>_<name>", and Shutdown removes tags named the same way.
' ProcessValuesMaster arms CheckForIncomingAckTimer, whose ticks run CheckForIncomingAck on a 10
' second period. The m_SystemErrorNN flags are shared across all of these: a failure logs and sets
' its flag, and the next success or Shutdown logs a closing entry and clears it.
' m_PreviousAlarmIDsSentForAck holds the alarm IDs waiting for an e-mail acknowledgement, and
' CheckForIncomingAck empties it.
Imports System.IO
Imports System.IO.Ports
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Reflection.Metadata
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Authentication
Imports System.Text.Json
Imports Limilabs.Client.IMAP
Imports Limilabs.Client.POP3
Imports Limilabs.Mail
Imports Limilabs.Mail.MIME
Imports Org.BouncyCastle.Asn1
Imports SNMP

Partial Public Class ClassAlarmNotification
    Implements ISerializable

#Region "TagEvents"
    'Event Tag

    Friend Sub DBEventTagUpdate(TargetName As String, Value As Object, TagQuality As Boolean, TimeStamp As DateTime)
        Try
            ' Every prefix this method matches, such as
            ' "OPCSystemsClassAlarmNotification_TagForA_" or
            ' "OPCSystemsClassAlarmNotification_TagSMSR_", is 41 characters long. A name of 41
            ' characters or fewer therefore carries no notification name and is ignored.
            If TargetName.Length < 42 Then
                Exit Sub
            End If
            ' Takes everything after the 41 character prefix as the notification name. For
            ' example, "OPCSystemsClassAlarmNotification_TagForE_Pump1" gives "Pump1".
            Dim TagName As String = TargetName.Substring(41)
            ' Updates meant for other notifications, and updates with bad quality, are dropped
            ' before any value is applied.
            If Not TagName = m_Name Then Exit Sub
            If TagQuality = False Then Exit Sub

            Try
                ' Each case rebuilds the full tag name from the decoded name. Because of that,
                ' only the exact prefixes below match, and any other prefix falls through with no
                ' change.
                Select Case TargetName
                    Case "OPCSystemsClassAlarmNotification_TagForA_" & TagName
                        ' Both conditions are needed: the option must be on and a tag must be
                        ' configured, or the incoming value is ignored.
                        If m_UseTagValueToActivateNotification And Not m_TagForActivateNotification = "" Then
                            ' CBool throws when the value cannot be converted to Boolean. The
                            ' outer catch then logs error 47 and leaves NotificationActive
                            ' unchanged.
                            If CBool(Value) = True Then
                                NotificationActive = True
                            Else
                                NotificationActive = False
                            End If
                        End If
                    Case "OPCSystemsClassAlarmNotification_TagForE_" & TagName
                        If m_UseTagValueForEMailToAddress And Not m_TagForEMailToAddress = "" Then
                            ' The raw tag value is assigned as it arrives. The recipient list
                            ' built in CheckForIncomingAck later splits this value on commas,
                            ' semicolons and "::".
                            EMailToAddressToUse = Value
                            If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("ClassAlarmNotification: " & m_Name & " DBEventTagUpdate: EMailToAddressToUse: " & EMailToAddressToUse)
                        End If
                    Case "OPCSystemsClassAlarmNotification_TagForR_" & TagName
                        If m_UseTagValueForEMailResendToAddress And Not m_TagForEMailResendToAddress = "" Then
                            EMailResendToAddressToUse = Value
                        End If
                    Case "OPCSystemsClassAlarmNotification_TagForS_" & TagName
                        If m_UseTagValueForSMSToNumber And Not m_TagForSMSToNumber = "" Then
                            SMSToNumberToUse = Value
                        End If
                    Case "OPCSystemsClassAlarmNotification_TagSMSR_" & TagName
                        If m_UseTagValueForSMSResendToNumber And Not m_TagForSMSResendToNumber = "" Then
                            SMSResendToNumberToUse = Value
                        End If
                    Case "OPCSystemsClassAlarmNotification_TagForV_" & TagName
                        If m_UseTagValueForVoiceToNumber And Not m_TagForVoiceToNumber = "" Then
                            VoiceToNumberToUse = Value
                        End If
                    Case "OPCSystemsClassAlarmNotification_TagVoiR_" & TagName
                        If m_UseTagValueForVoiceResendToNumber And Not m_TagForVoiceResendToNumber = "" Then
                            VoiceResendToNumberToUse = Value
                        End If
                End Select
            Catch ex As Exception
                ' Rethrows so that the outer handler logs error 47 in a single place.
                Throw
            End Try

            ' Runs only after a successful update that follows an earlier failure. It writes one
            ' "Main OK" entry and clears the flag, so each failure/recovery pair is logged once
            ' and not on every update.
            If m_SystemError47 Then
                m_SystemError47 = False
                OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "DBEventTagUpdate", 47, "Main OK", False, False, "")
            End If

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "DBEventTagUpdate", 47, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemError47 = True
            If OASLogs.m_LogTransactionsAlarmNotification Then OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " DBEventTagUpdate: Main Exception: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Process"
    ''' <summary>
    ''' Does nothing unless the notification is active and the runtime is active. The step numbers
    ''' written to OASAlarms.m_LastProcessAlarmCountStep131Step record how far the pass got, so a
    ''' hang can be traced to the call that did not return.
    ''' </summary>
    Friend Sub ProcessValuesMaster()
        Try
            If m_NotificationActive And m_OPCSystemsRuntimeActive Then
                ' The refresh runs at most once per request. The flag is cleared before the call,
                ' so a request raised during the refresh survives to the next pass.
                If m_NeedsRefreshAllLogData Then
                    OASAlarms.m_LastProcessAlarmCountStep131Step = 4
                    m_NeedsRefreshAllLogData = False
                    RefreshAllAlarmData(False)
                End If

                OASAlarms.m_LastProcessAlarmCountStep131Step = 5

                OASAlarms.m_LastProcessAlarmCountStep131Step = 7

                OASAlarms.m_LastProcessAlarmCountStep131Step = 9
                ' The time-period checks run before the resend checks, within the same pass.
                CheckForOldAlarmsInTimePeriod()

                OASAlarms.m_LastProcessAlarmCountStep131Step = 10
                CheckForAlarmsStillActiveOverTimePeriod()

                OASAlarms.m_LastProcessAlarmCountStep131Step = 11
                CheckForResend()

                OASAlarms.m_LastProcessAlarmCountStep131Step = 12
                CheckForSMSResend()

                OASAlarms.m_LastProcessAlarmCountStep131Step = 13
                CheckForVoiceResend()
                CheckForWebhookResend()

                OASAlarms.m_LastProcessAlarmCountStep131Step = 14

                If m_EMailEnableAcknowledge Then
                    OASAlarms.m_LastProcessAlarmCountStep131Step = 15
                    ' The flag makes sure the timer is armed once, with a 10000 ms first delay and
                    ' period. Later passes do not reset its schedule.
                    If m_CheckForIncomingAckTimerEnabled = False Then
                        m_CheckForIncomingAckTimerEnabled = True
                        CheckForIncomingAckTimer.Change(10000, 10000)
                    End If
                End If
                OASAlarms.m_LastProcessAlarmCountStep131Step = 16
            End If
        Catch
            'Ignore errors...catch all
        End Try
    End Sub

    ''' <summary>
    ''' Timer callback that connects to the POP3 server, reads every message, treats a matching
    ''' reply as an acknowledgement of all pending alarm IDs, and then deletes the messages it read.
    ''' </summary>
    Private Sub CheckForIncomingAck(state As Object)
        ' Guards against overlapping ticks when one check runs longer than the 10 second period.
        ' Every exit below resets m_InCheckForIncomingAck; if one did not, every later tick would
        ' leave here at once.
        If m_InCheckForIncomingAck Then Exit Sub
        m_InCheckForIncomingAck = True
        Try
            If m_NotificationActive And m_OPCSystemsRuntimeActive And m_EMailEnableAcknowledge Then

                If m_PreviousAlarmIDsSentForAck.Count < 1 Then
                    If Not m_EMailEnableAcknowledge Then
                        m_InCheckForIncomingAck = False
                        Exit Sub
                    End If
                End If

                pop = New Pop3

                Try
                    ' Protocol priority is TLS 1.2, then TLS 1.1, then TLS 1.0. The SSL and SSL3
                    ' options both map to SslProtocols.None, which lets the operating system
                    ' choose the version.
                    If m_EMailSSL Or m_EmailSSL3 Or m_EmailTLS Or m_EmailTLS11 Or m_EmailTLS12 Then
                        If m_EmailTLS12 Then
                            pop.SSLConfiguration.EnabledSslProtocols = SslProtocols.Tls12
                        ElseIf m_EmailTLS11 Then
                            pop.SSLConfiguration.EnabledSslProtocols = SslProtocols.Tls11
                        ElseIf m_EmailTLS Then
                            pop.SSLConfiguration.EnabledSslProtocols = SslProtocols.Tls
                        ElseIf m_EmailSSL3 Then
                            pop.SSLConfiguration.EnabledSslProtocols = SslProtocols.None ' SSL 3.0 is refused by current systems; the operating system negotiates the version
                        ElseIf m_EMailSSL Then
                            pop.SSLConfiguration.EnabledSslProtocols = SslProtocols.None
                        End If
                        ' ConnectSSL opens an encrypted connection from the start. The Else branch
                        ' uses a plain Connect on the same port setting.
                        pop.ConnectSSL(m_EMailIncomingMailServer, m_EMailIncomingPortNumber)
                    Else
                        pop.SSLConfiguration.EnabledSslProtocols = SslProtocols.None
                        pop.Connect(m_EMailIncomingMailServer, m_EMailIncomingPortNumber)
                    End If
                    ' A successful connect after an earlier failure logs one "Connected" entry and
                    ' clears error 48.
                    If m_SystemError48 Then
                        m_SystemError48 = False
                        OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "Incoming Email", 48, "Connected to acknowlege email incoming server", False, False, "")
                    End If
                Catch ex As Exception
                    ' On a failed connect, the client is abandoned without a login attempt. Only
                    ' this tick is lost, because the next timer tick creates a new Pop3.
                    OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "Incoming Email", 48, "Unable to connect to acknowlege email incoming server: " & ex.Message, False, False, "", New StackFrame(0, True))
                    m_SystemError48 = True
                    m_InCheckForIncomingAck = False
                    Exit Sub
                End Try

                Try
                    ' An empty username skips login altogether. Any earlier error 49 is then
                    ' closed with a note that credentials are not used.
                    If Not m_EMailIncomingUsername = "" Then
                        pop.UseBestLogin(m_EMailIncomingUsername, m_EMailIncomingPassword)
                        If m_SystemError49 Then
                            m_SystemError49 = False
                            OASLogs.LogSystemErrorWithStack(0, False, "AlarmNotification", m_Name, "Incoming Email", 49, "Logged in with credentials to acknowlege email incoming server", False, False, "", New StackFrame(0, True))
                        End If
                    Else
                        If m_SystemError49 Then
                            m_SystemError49 = False
                            OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "Incoming Email", 49, "Credentials not used with acknowlege email incoming server", False, False, "", New StackFrame(0, True))
                        End If
                    End If
                Catch ex As Exception
                    OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "Incoming Email", 49, "Unable to login with credentials to acknowlege email incoming server: " & ex.Message, False, False, "", New StackFrame(0, True))
                    m_SystemError49 = True
                    ' Disposes the connected client before leaving, because the Close call further
                    ' down is never reached on this path.
                    pop.Dispose()
                    m_InCheckForIncomingAck = False
                    Exit Sub
                End Try

                Try
                    ' Checks that the mailbox can be queried before any messages are listed. A
                    ' failure here closes the client and logs error 50.
                    pop.GetAccountStat()
                    If m_SystemError50 Then
                        m_SystemError50 = False
                        OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "Incoming Email", 50, "GetAccountStat success with acknowlege email incoming server", False, False, "")
                    End If
                Catch ex As Exception
                    OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "Incoming Email", 50, "Unable to GetAccountStat with acknowlege email incoming server: " & ex.Message, False, False, "", New StackFrame(0, True))
                    m_SystemError50 = True
                    pop.Dispose()
                    m_InCheckForIncomingAck = False
                    Exit Sub
                End Try

                Dim EmailAcknowledge As Boolean = False
                Dim builder As New MailBuilder

                ' Collects the UID of every message read, whatever its sender, because all of them
                ' are deleted after the scan.
                Dim uidList As New List(Of Object)

                ' Only a reply from an address the alarm e-mails go to (To, CC or resend) acknowledges.
                Dim Recipients() As String = (EMailToAddressToUse & "," & m_EMailCCAddress & "," & EMailResendToAddressToUse).Replace("::", ",").Replace(";", ",").Split(","c).Select(Function(a) a.Trim()).Where(Function(a) a <> "").ToArray()
                Dim uid As String
                For Each uid In pop.GetAll
                    uidList.Add(uid)
                    Dim eml As IMail = builder.CreateFromEml(pop.GetMessageByUID(uid))
                    ' A message counts only if at least one of its From addresses equals a
                    ' recipient, compared ordinal and case-insensitive. Other messages are skipped
                    ' but are still deleted.
                    If Not eml.From.Any(Function(m) Recipients.Contains(m.Address, StringComparer.OrdinalIgnoreCase)) Then Continue For

                    ' With no required response set, any reply from a recipient acknowledges.
                    ' Otherwise the upper-cased plain text body must contain the upper-cased
                    ' response; for example, "ACK" matches a body of "ok, ack".
                    If m_EMailRequiredResponseToAcknowledge = "" Then
                        EmailAcknowledge = True
                    Else
                        If eml.Text.ToUpper.Contains(m_EMailRequiredResponseToAcknowledge.ToUpper) Then
                            EmailAcknowledge = True
                        End If
                    End If
                Next uid

                ' Deletion runs after the scan, so a message is never removed while it is still
                ' being read.
                For Each uid In uidList
                    pop.DeleteMessageByUID(uid)
                Next

                pop.Close()
                pop = Nothing

                ' A single acknowledging message acknowledges every pending alarm ID, not only the
                ' ones it mentions.
                If EmailAcknowledge Then
                    Dim AlarmIDs() As String
                    ' The IDs are copied and cleared under the dictionary lock. IDs added after
                    ' the clear stay pending for the next tick.
                    SyncLock m_PreviousAlarmIDsSentForAck
                        ' With nothing pending, there is nothing to acknowledge. The guard flag is
                        ' reset here because this exit skips the reset at the end of the method.
                        If m_PreviousAlarmIDsSentForAck.Count < 1 Then
                            m_InCheckForIncomingAck = False
                            Exit Sub
                        End If
                        ReDim AlarmIDs(m_PreviousAlarmIDsSentForAck.Count - 1)
                        m_PreviousAlarmIDsSentForAck.Keys.CopyTo(AlarmIDs, 0)
                        m_PreviousAlarmIDsSentForAck.Clear()
                    End SyncLock
                    ' The acknowledgement call runs outside the lock, using the configured
                    ' security user and password.
                    OASAlarms.SecureAckAlarmsWithUser(m_EMailAcknowledgeSecurityUserName, m_EMailAcknowledgeSecurityPassword, AlarmIDs, "", False, False)
                End If
            Else
                ' When the check is not running, any open incoming-mail errors (48 to 50) are
                ' closed with a "Disabled" entry.
                If m_SystemError48 Then
                    m_SystemError48 = False
                    OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "Incoming Email", 48, "Disabled", False, False, "")
                End If
                If m_SystemError49 Then
                    m_SystemError49 = False
                    OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "Incoming Email", 49, "Disabled", False, False, "", New StackFrame(0, True))
                End If
                If m_SystemError50 Then
                    m_SystemError50 = False
                    OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "Incoming Email", 50, "Disabled", False, False, "")
                End If
            End If
            ' Closes error 51 after a tick that completes without an unhandled exception.
            If m_SystemError51 Then
                m_SystemError51 = False
                OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "Incoming Email", 51, "CheckForIncomingAck: OK", False, False, "", New StackFrame(0, True))
            End If


        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "Incoming Email", 51, "CheckForIncomingAck: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemError51 = True
        End Try
        ' Reached on normal completion and after the main catch, so the next tick can run.
        m_InCheckForIncomingAck = False
    End Sub
#End Region

#Region "Startup/Shutdown"

    ''' <summary>
    ''' Runs the tag-value handlers for each recipient kind first and the activation handler last.
    ''' </summary>
    Friend Sub Startup()
        ProcessTagValueForEMailResendToAddress()
        ProcessTagValueForEMailToAddress()
        ProcessTagValueForSMSResendToNumber()
        ProcessTagValueForSMSToNumber()
        ProcessTagValueForVoiceResendToNumber()
        ProcessTagValueForVoiceToNumber()

        ProcessTagValueToActivateNotification()

    End Sub

    Friend Sub Shutdown()
        ' Each removal depends on its "Added" flag, and each name uses the same prefix and m_Name
        ' format that DBEventTagUpdate decodes.
        If m_OPCSystemsClassAlarmNotification_TagForA_Added Then
            OASEventTags.RemoveEventTag("OPCSystemsClassAlarmNotification_TagForA_" & m_Name)
        End If
        If m_OPCSystemsClassAlarmNotification_TagForE_Added Then
            OASEventTags.RemoveEventTag("OPCSystemsClassAlarmNotification_TagForE_" & m_Name)
        End If
        If m_OPCSystemsClassAlarmNotification_TagForR_Added Then
            OASEventTags.RemoveEventTag("OPCSystemsClassAlarmNotification_TagForR_" & m_Name)
        End If
        If m_OPCSystemsClassAlarmNotification_TagForS_Added Then
            OASEventTags.RemoveEventTag("OPCSystemsClassAlarmNotification_TagForS_" & m_Name)
        End If
        If m_OPCSystemsClassAlarmNotification_TagSMSR_Added Then
            OASEventTags.RemoveEventTag("OPCSystemsClassAlarmNotification_TagSMSR_" & m_Name)
        End If
        If m_OPCSystemsClassAlarmNotification_TagForV_Added Then
            OASEventTags.RemoveEventTag("OPCSystemsClassAlarmNotification_TagForV_" & m_Name)
        End If
        If m_OPCSystemsClassAlarmNotification_TagVoiR_Added Then
            OASEventTags.RemoveEventTag("OPCSystemsClassAlarmNotification_TagVoiR_" & m_Name)
        End If


        ' Each set flag from 01 to 50 is cleared and logged with "Shutdown", so every error still
        ' open is closed in the log.
        If m_SystemError01 Then
            m_SystemError01 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "Constructor", 1, "Shutdown", False, False, "")
        End If
        If m_SystemError02 Then
            m_SystemError02 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "Save", 2, "Shutdown", False, False, "")
        End If
        If m_SystemError03 Then
            m_SystemError03 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "LoadActiveAlarmHashtable", 3, "Shutdown", False, False, "")
        End If
        If m_SystemError04 Then
            m_SystemError04 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "StoreActiveAlarmsHashtable", 4, "Shutdown", False, False, "")
        End If
        If m_SystemError05 Then
            m_SystemError05 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "StopAllAlarmData", 5, "Shutdown", False, False, "")
        End If
        If m_SystemError06 Then
            m_SystemError06 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "ProcessValues", 6, "Shutdown", False, False, "")
        End If
        If m_SystemError07 Then
            m_SystemError07 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "CheckForOldAlarmsInTimePeriod", 7, "Shutdown", False, False, "")
        End If
        If m_SystemError08 Then
            m_SystemError08 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "Resend", 8, "Shutdown", False, False, "")
        End If
        If m_SystemError09 Then
            m_SystemError09 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "Resend", 9, "Shutdown", False, False, "")
        End If
        If m_SystemError10 Then
            m_SystemError10 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "SMSResend", 10, "Shutdown", False, False, "")
        End If
        If m_SystemError11 Then
            m_SystemError11 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "SMSResend", 11, "Shutdown", False, False, "")
        End If
        If m_SystemError12 Then
            m_SystemError12 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "VoiceResend", 12, "Shutdown", False, False, "")
        End If
        If m_SystemError13 Then
            m_SystemError13 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "VoiceResend", 13, "Shutdown", False, False, "")
        End If
        If m_SystemError14 Then
            m_SystemError14 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "VoiceResend", 14, "Shutdown", False, False, "")
        End If
        If m_SystemError15 Then
            m_SystemError15 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 15, "Shutdown", False, False, "")
        End If

        ' The suppression counter and flag 16 are reset under m_EmailErrorLogLock, the same lock
        ' that guards them while e-mail errors are logged.
        SyncLock m_EmailErrorLogLock
            m_EmailErrorsSuppressed = 0
            If m_SystemError16 Then
                m_SystemError16 = False
                OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "Email", 16, "Shutdown", False, False, "")
            End If
        End SyncLock

        If m_SystemError17 Then
            m_SystemError17 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 17, "Shutdown", False, False, "")
        End If
        If m_SystemError18 Then
            m_SystemError18 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 18, "Shutdown", False, False, "")
        End If
        If m_SystemError19 Then
            m_SystemError19 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 19, "Shutdown", False, False, "")
        End If
        If m_SystemError20 Then
            m_SystemError20 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 20, "Shutdown", False, False, "")
        End If
        If m_SystemError21 Then
            m_SystemError21 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 21, "Shutdown", False, False, "")
        End If
        If m_SystemError22 Then
            m_SystemError22 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 22, "Shutdown", False, False, "")
        End If
        If m_SystemError23 Then
            m_SystemError23 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 23, "Shutdown", False, False, "")
        End If
        If m_SystemError24 Then
            m_SystemError24 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 24, "Shutdown", False, False, "")
        End If
        If m_SystemError25 Then
            m_SystemError25 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 25, "Shutdown", False, False, "")
        End If
        If m_SystemError26 Then
            m_SystemError26 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestEmail", 26, "Shutdown", False, False, "")
        End If
        If m_SystemError27 Then
            m_SystemError27 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 27, "Shutdown", False, False, "")
        End If
        If m_SystemError28 Then
            m_SystemError28 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 28, "Shutdown", False, False, "")
        End If
        If m_SystemError29 Then
            m_SystemError29 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 29, "Shutdown", False, False, "")
        End If
        If m_SystemError30 Then
            m_SystemError30 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 30, "Shutdown", False, False, "")
        End If
        If m_SystemError31 Then
            m_SystemError31 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 31, "Shutdown", False, False, "")
        End If
        If m_SystemError32 Then
            m_SystemError32 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 32, "Shutdown", False, False, "")
        End If
        If m_SystemError33 Then
            m_SystemError33 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 33, "Shutdown", False, False, "")
        End If
        If m_SystemError34 Then
            m_SystemError34 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 34, "Shutdown", False, False, "")
        End If
        If m_SystemError35 Then
            m_SystemError35 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 35, "Shutdown", False, False, "")
        End If
        If m_SystemError36 Then
            m_SystemError36 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 36, "Shutdown", False, False, "")
        End If
        If m_SystemError37 Then
            m_SystemError37 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 37, "Shutdown", False, False, "")
        End If
        If m_SystemError38 Then
            m_SystemError38 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 38, "Shutdown", False, False, "")
        End If
        If m_SystemError39 Then
            m_SystemError39 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 39, "Shutdown", False, False, "")
        End If
        If m_SystemError40 Then
            m_SystemError40 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 40, "Shutdown", False, False, "")
        End If
        If m_SystemError41 Then
            m_SystemError41 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 41, "Shutdown", False, False, "")
        End If
        If m_SystemError42 Then
            m_SystemError42 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 42, "Shutdown", False, False, "")
        End If
        If m_SystemError43 Then
            m_SystemError43 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 43, "Shutdown", False, False, "")
        End If
        If m_SystemError44 Then
            m_SystemError44 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "RemoveAlarm", 44, "Shutdown", False, False, "")
        End If
        If m_SystemError45 Then
            m_SystemError45 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "DeleteDataForNode", 45, "Shutdown", False, False, "")
        End If
        If m_SystemError46 Then
            m_SystemError46 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "PropertyChanged", 46, "Shutdown", False, False, "")
        End If
        If m_SystemError47 Then
            m_SystemError47 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "DBEventTagUpdate", 47, "Shutdown", False, False, "")
        End If

        If m_SystemError48 Then
            m_SystemError48 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "Incoming Email", 48, "Shutdown", False, False, "")
        End If
        If m_SystemError49 Then
            m_SystemError49 = False
            OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "Incoming Email", 49, "Shutdown", False, False, "", New StackFrame(0, True))
        End If

        If m_SystemError50 Then
            m_SystemError50 = False
            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "Incoming Email", 50, "Shutdown", False, False, "")
        End If

    End Sub
#End Region

#Region "Provider Factory"
    ''' <summary>Maps the on-disk Provider int to the enum. For file versions before 24
    ''' the int stored 0=Twilio / 1=ClickSend; from v24 on the int IS the enum.</summary>
    Private Shared Function ProviderFromFile(stored As Integer, versionNumber As Integer) As ClassOASProperties.NotificationProviderTypes
        ' Before version 24 the stored value is two-way: 0 gives Twilio and any other number gives
        ' ClickSend. For example, version 23 with stored 5 gives ClickSend.
        If versionNumber < 24 Then
            Return If(stored = 0, ClassOASProperties.NotificationProviderTypes.Twilio, ClassOASProperties.NotificationProviderTypes.ClickSend)
        Else
            ' From version 24 on, CType converts the integer to the enum without checking that the
            ' value is a defined member.
            Return CType(stored, ClassOASProperties.NotificationProviderTypes)
        End If
    End Function

    ''' <summary>
    ''' Builds and authenticates the SMS client for the given provider, so callers receive a ready
    ''' ClassSMS.
    ''' </summary>
    Private Function SetProvider(Provider As ClassOASProperties.NotificationProviderTypes) As ClassSMS
        Select Case Provider
            Case ClassOASProperties.NotificationProviderTypes.ClickSend
                ' ClickSend authenticates with the account username and API key.
                Dim result As New ClassClickSend
                result.Authenticate(m_SMSAccountUserName, m_SMSAccountAPIKey)
                Return result
            ' Twilio, and any value with no case of its own, falls through to Twilio authenticated
            ' with the account SID and token.
            Case Else
                Dim result As New ClassTwilio
                result.Authenticate(m_SMSAccountSID, m_SMSAuthenticationToken)
                Return result
        End Select
    End Function

#End Region


End Class
