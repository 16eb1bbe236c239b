' Takes one alarm report and files it under one of four active/acknowledged state tables, counting
' each new activation. It then sends the report on up to four channels: email, SMS, webhook and
' voice. Each channel checks the same gates in turn: a per-state include flag, a startup delay, a
' license check, an optional minimum gap since that channel last sent, and a duplicate test
' against a per-state sent table that a changed comment can override (webhooks excepted). After
' each channel, its sent, comment and resend tables are moved to the alarm's current state. This
' means re-entering a state later notifies again.
Imports System.Data.SqlClient
Imports System.Runtime.Serialization
Imports System.IO
Imports Limilabs.Mail
Imports Limilabs.Client.SMTP

Partial Public Class ClassAlarmNotification
    Implements ISerializable

    ''' <summary>
    ''' Called once per alarm report. The Active and Acked inputs pick one of four states, and an
    ''' AlarmText of DELETEALARM is treated as a command, not as text. The method returns nothing
    ''' and reports problems only through FENREVELLogs, so a caller cannot tell whether any
    ''' notification went out.
    ''' </summary>
    Private Sub AddAlarm(ByVal NetworkNode As String, ByVal RemoteSCADAHostingName As String, ByVal AlarmID As String, ByVal AlarmType As String, ByVal Group As String, ByVal Priority As Integer, ByVal AlarmText As String, ByVal Active As Boolean, ByVal Acked As Boolean, ByVal DelayTime As Integer, ByVal AlarmValue As Double, ByVal ClearedValue As Double, ByVal AlarmDateTime As Date, ByVal ClearedDateTime As Date, ByVal AckedDateTime As Date, ByVal AlarmLimit As Double, ByVal Document As String, ByVal Comment As String)
        ' One Try covers the whole method. An exception at any step is logged as system error 25
        ' and skips every later step, including the sent-table bookkeeping and the remaining
        ' channels. For example, a failed connect or login on the alternate mail path also stops
        ' SMS, webhook and voice for this call.
        Try
            Dim CheckAlarmID As String
            ' Builds the key used by every table below. A remote host name adds a marker so remote
            ' and local alarms with the same ID stay apart. Node N1, host H and alarm A give
            ' N1.RemoteSCADAHost.H_A; with no host the key is N1_A.
            If RemoteSCADAHostingName <> "" Then
                CheckAlarmID = NetworkNode & ".RemoteSCADAHost." & RemoteSCADAHostingName & "_" & AlarmID
            Else
                CheckAlarmID = NetworkNode & "_" & AlarmID
            End If

            ' Records every key ever seen, including those of DELETEALARM reports. Key and value
            ' are the same string. The ContainsKey guard is needed because Add throws on a key
            ' that already exists.
            If m_AlarmIDPreviouslyAdded.ContainsKey(CheckAlarmID) = False Then
                m_AlarmIDPreviouslyAdded.Add(CheckAlarmID, CheckAlarmID)
            End If

            ' For any Active/Acked pair, exactly one of the four state flags below ends up True.
            ' SendNotification is reused by each channel to hold its own
            ' first-time-or-comment-changed result.
            Dim ActiveNotAcked As Boolean = False
            Dim ActiveAcked As Boolean = False
            Dim NotActiveNotAcked As Boolean = False
            Dim NotActiveAcked As Boolean = False
            Dim DoEmailThisAlarm As Boolean = False
            Dim DoSMSThisAlarm As Boolean = False
            Dim DoVoiceThisAlarm As Boolean = False
            Dim SendNotification As Boolean = False
            ' AlarmINDex is the state-prefixed key, such as ActiveAcked_N1_A, that the sent and
            ' comment tables use. SendAlarmMessage is the include-flag result that every channel
            ' starts from.
            Dim AlarmINDex As String = ""
            Dim SendAlarmMessage As Boolean = False

            ' DELETEALARM removes the key from all four state tables, each under its own lock.
            ' m_NeedsStateWrite is raised only when something was actually removed, so deleting an
            ' unknown alarm leaves it unchanged.
            If AlarmText = "DELETEALARM" Then
                SyncLock m_HashTableActiveNotAcked
                    If m_HashTableActiveNotAcked.ContainsKey(CheckAlarmID) Then
                        m_HashTableActiveNotAcked.Remove(CheckAlarmID)
                        m_NeedsStateWrite = True
                    End If
                End SyncLock

                SyncLock m_HashTableActiveAcked
                    If m_HashTableActiveAcked.ContainsKey(CheckAlarmID) Then
                        m_HashTableActiveAcked.Remove(CheckAlarmID)
                        m_NeedsStateWrite = True
                    End If
                End SyncLock

                SyncLock m_HashTableNotActiveNotAcked
                    If m_HashTableNotActiveNotAcked.ContainsKey(CheckAlarmID) Then
                        m_HashTableNotActiveNotAcked.Remove(CheckAlarmID)
                        m_NeedsStateWrite = True
                    End If
                End SyncLock

                SyncLock m_HashTableNotActiveAcked
                    If m_HashTableNotActiveAcked.ContainsKey(CheckAlarmID) Then
                        m_HashTableNotActiveAcked.Remove(CheckAlarmID)
                        m_NeedsStateWrite = True
                    End If
                End SyncLock

                ' Leaves before any occurrence counting, notification or sent-table cleanup. The
                ' sent, comment and resend entries for this alarm stay as they were.
                Exit Sub
            End If

            ' Because Active and Acked are Boolean, And and Not act as logical operators and the
            ' four results are mutually exclusive. For example, Active=True with Acked=False sets
            ' only ActiveNotAcked.
            ActiveNotAcked = Active And (Not Acked)
            ActiveAcked = Active And Acked
            NotActiveNotAcked = (Not Active) And (Not Acked)
            NotActiveAcked = (Not Active) And Acked

            ' All six tables are locked in one fixed nesting order, so the state move looks atomic
            ' to other threads that lock them. Any code that holds two of these locks at once must
            ' take them in this same order, or threads can deadlock.
            SyncLock m_HashTableActiveNotAcked
                SyncLock m_HashTableActiveAcked
                    SyncLock m_HashTableNotActiveNotAcked
                        SyncLock m_HashTableNotActiveAcked
                            SyncLock m_HashTablePrevious
                                SyncLock m_HashTablePreviousForCheck
                                    ' Counts activations. The first active report of a key is
                                    ' logged once in m_HashTablePrevious, and
                                    ' m_HashTablePreviousForCheck marks the key as counted until
                                    ' an inactive report clears it. The sequence active, active,
                                    ' inactive, active therefore yields two occurrences.
                                    If Active = True Then
                                        If m_HashTablePreviousForCheck.ContainsKey(CheckAlarmID) = False Then
                                            ' The occurrence key appends the alarm time to the
                                            ' millisecond (17 digits), so two activations of one
                                            ' alarm only collide if they carry the same timestamp.
                                            ' In that case the second is not added and no count
                                            ' write is flagged.
                                            If m_HashTablePrevious.ContainsKey(CheckAlarmID & "_" & AlarmDateTime.ToString("yyyyMMddHHmmssfff")) = False Then
                                                m_HashTablePrevious.Add(CheckAlarmID & "_" & AlarmDateTime.ToString("yyyyMMddHHmmssfff"), AlarmDateTime)
                                                ' Keeps the earliest stored occurrence time.
                                                ' m_NeedsPreviousCountWrite is raised only when a
                                                ' new occurrence is actually stored.
                                                If AlarmDateTime < m_OldestAlarmDateTime Then
                                                    m_OldestAlarmDateTime = AlarmDateTime
                                                End If
                                                m_NeedsPreviousCountWrite = True
                                            End If
                                            ' Marked even when the occurrence key already existed,
                                            ' so later active reports of the same activation are
                                            ' not counted again.
                                            m_HashTablePreviousForCheck.Add(CheckAlarmID, AlarmDateTime)
                                        End If
                                    Else
                                        ' Any inactive report ends the activation, whether
                                        ' acknowledged or not, so the next active report counts as
                                        ' a new occurrence.
                                        If m_HashTablePreviousForCheck.ContainsKey(CheckAlarmID) = True Then
                                            m_HashTablePreviousForCheck.Remove(CheckAlarmID)
                                        End If
                                    End If
                                End SyncLock
                            End SyncLock

                            ' Each of the four blocks below either files the key in its table with
                            ' the latest alarm time or removes it. This leaves the key in exactly
                            ' one table. m_NeedsStateWrite is raised only when membership changes.
                            AlarmINDex = ""
                            If ActiveNotAcked Then
                                If m_HashTableActiveNotAcked.ContainsKey(CheckAlarmID) Then
                                    ' Refreshes the stored time of an alarm already in this state
                                    ' without flagging a state write.
                                    m_HashTableActiveNotAcked(CheckAlarmID) = AlarmDateTime
                                Else
                                    m_HashTableActiveNotAcked.Add(CheckAlarmID, AlarmDateTime)
                                    m_NeedsStateWrite = True
                                End If
                                ' The block whose state holds sets AlarmINDex. Since exactly one
                                ' state always holds, AlarmINDex always ends with exactly one
                                ' prefix.
                                AlarmINDex = "ActiveNotAcked_" & CheckAlarmID
                            Else
                                If m_HashTableActiveNotAcked.ContainsKey(CheckAlarmID) Then
                                    m_HashTableActiveNotAcked.Remove(CheckAlarmID)
                                    m_NeedsStateWrite = True
                                End If
                            End If

                            ' Same pattern for the active-and-acknowledged table. The four blocks
                            ' are not chained with Else, so every table is visited and membership
                            ' left over from a previous state is removed here.
                            If ActiveAcked Then
                                If m_HashTableActiveAcked.ContainsKey(CheckAlarmID) Then
                                    m_HashTableActiveAcked(CheckAlarmID) = AlarmDateTime
                                Else
                                    m_HashTableActiveAcked.Add(CheckAlarmID, AlarmDateTime)
                                    m_NeedsStateWrite = True
                                End If
                                AlarmINDex = "ActiveAcked_" & CheckAlarmID
                            Else
                                If m_HashTableActiveAcked.ContainsKey(CheckAlarmID) Then
                                    m_HashTableActiveAcked.Remove(CheckAlarmID)
                                    m_NeedsStateWrite = True
                                End If
                            End If

                            If NotActiveNotAcked Then
                                If m_HashTableNotActiveNotAcked.ContainsKey(CheckAlarmID) Then
                                    m_HashTableNotActiveNotAcked(CheckAlarmID) = AlarmDateTime
                                Else
                                    m_HashTableNotActiveNotAcked.Add(CheckAlarmID, AlarmDateTime)
                                    m_NeedsStateWrite = True
                                End If
                                AlarmINDex = "NotActiveNotAcked_" & CheckAlarmID
                            Else
                                If m_HashTableNotActiveNotAcked.ContainsKey(CheckAlarmID) Then
                                    m_HashTableNotActiveNotAcked.Remove(CheckAlarmID)
                                    m_NeedsStateWrite = True
                                End If
                            End If

                            If NotActiveAcked Then
                                If m_HashTableNotActiveAcked.ContainsKey(CheckAlarmID) Then
                                    m_HashTableNotActiveAcked(CheckAlarmID) = AlarmDateTime
                                Else
                                    m_HashTableNotActiveAcked.Add(CheckAlarmID, AlarmDateTime)
                                    m_NeedsStateWrite = True
                                End If
                                AlarmINDex = "NotActiveAcked_" & CheckAlarmID
                            Else
                                If m_HashTableNotActiveAcked.ContainsKey(CheckAlarmID) Then
                                    m_HashTableNotActiveAcked.Remove(CheckAlarmID)
                                    m_NeedsStateWrite = True
                                End If
                            End If

                        End SyncLock
                    End SyncLock
                End SyncLock
            End SyncLock

            ' Each state has its own include flag, and SendAlarmMessage is True when the current
            ' state's flag is set. For example, an alarm reported Active and Acked with only
            ' m_IncludeActiveAlarm set sends nothing on any channel.
            SendAlarmMessage = False
            If m_IncludeActiveAlarm = True And ActiveNotAcked = True Then
                SendAlarmMessage = True
            End If

            If m_IncludeNotActiveAlarm = True And NotActiveNotAcked = True Then
                SendAlarmMessage = True
            End If

            If m_IncludeActiveAckedAlarm = True And ActiveAcked = True Then
                SendAlarmMessage = True
            End If

            If m_IncludeNotActiveAckedAlarm = True And NotActiveAcked = True Then
                SendAlarmMessage = True
            End If

            ' Email gate. The startup delay applies only when DelayForAlarmLoggingAndNotification
            ' is at least 1. With 30, reports arriving within 30 seconds after DateRuntimeStarted
            ' (compared against Date.UtcNow) are not emailed; later ones are. If neither license
            ' flag is set, email is blocked no matter what the delay check decided.
            If m_EMailAlarms = True And SendAlarmMessage = True Then
                If DelayForAlarmLoggingAndNotification < 1 Then
                    DoEmailThisAlarm = True
                ElseIf Date.UtcNow > DateRuntimeStarted.AddSeconds(DelayForAlarmLoggingAndNotification) = True Then
                    DoEmailThisAlarm = True
                End If

                If (FENREVELLicense.AlarmNET_License = False) And (FENREVELLicense.WebAlarm_License = False) Then
                    DoEmailThisAlarm = False
                End If

                If DoEmailThisAlarm = True Then
                    ' Optional throttle: if the last email went out less than
                    ' m_EMailDisableSendingTimePeriodMinutes ago, this one is dropped, not queued.
                    ' With 10, an email at time T blocks every email until just after T+10
                    ' minutes. With 0, the window ends at now, so only a last-sent time in the
                    ' future could block.
                    If m_EMailDisableSendingMultipleEMails = True Then
                        If (m_LastEmailedTime > Date.UtcNow.AddMinutes(-m_EMailDisableSendingTimePeriodMinutes)) Then
                            If FENREVELLogs.m_LogTransactionsAlarmNotification = True Then
                                FENREVELLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " AddAlarm: Email not sent because previous email was sent recently and multiple emails are disabled by " & m_EMailDisableSendingTimePeriodMinutes.ToString & " minutes")
                            End If
                            DoEmailThisAlarm = False
                        End If
                    End If
                End If

                ' First-or-changed check. If there is no stored comment for this state key, or the
                ' stored one differs from Comment, SendNotification is set and the new text is
                ' stored. The comment table is updated only on this path, when email passed its
                ' gates.
                If DoEmailThisAlarm = True Then
                    SendNotification = False
                    SyncLock m_HashTableComments
                        If m_HashTableComments.ContainsKey(AlarmINDex) Then
                            If Comment <> CStr(m_HashTableComments.Item(AlarmINDex)) Then
                                SendNotification = True
                                m_HashTableComments(AlarmINDex) = Comment
                            End If
                        Else
                            SendNotification = True
                            m_HashTableComments.Add(AlarmINDex, Comment)
                        End If
                    End SyncLock

                    ' m_HashTableEMailed stays locked for the whole build and send. On the
                    ' alternate path this includes the synchronous SMTP conversation, so other
                    ' reports wait behind it.
                    SyncLock m_HashTableEMailed
                        ' Sends when this state key was never recorded in m_HashTableEMailed, or
                        ' when the comment changed. The bookkeeping after this block records the
                        ' key on every call, sent or not. So a report blocked by the startup
                        ' delay, license or throttle is not emailed by a later repeat in the same
                        ' state unless its comment changes.
                        If m_HashTableEMailed.ContainsKey(AlarmINDex) = False Or SendNotification = True Then
                            If EMailToAddressToUse = "" Then
                                ' Error 15 is a latch: it is logged once when the address goes
                                ' missing, and a matching clear entry is logged once when the
                                ' address returns. This stops repeated calls from flooding the
                                ' system log. Each numbered m_SystemError flag in this method
                                ' works the same way. With no address nothing is sent and
                                ' m_LastEmailedTime is not touched.
                                If m_SystemError15 = False Then
                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "AddAlarm", 15, "The To email address is not set", False, False, "", New StackFrame(0, True))
                                    m_SystemError15 = True
                                End If

                                If FENREVELLogs.m_LogTransactionsAlarmNotification = True Then
                                    FENREVELLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " AddAlarm: EMailToAddressToUse is not set")
                                End If
                            Else
                                ' The address is present again. Latch 15 is cleared with a single
                                ' log entry and sending continues.
                                If m_SystemError15 = True Then
                                    m_SystemError15 = False
                                    FENREVELLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 15, "The To email address is set", False, False, "")
                                End If

                                If FENREVELLogs.m_LogTransactionsAlarmNotification = True Then
                                    FENREVELLogs.LogTransaction("ClassAlarmNotification: " & m_Name & " AddAlarm: EMailToAddressToUse: " & EMailToAddressToUse)
                                End If

                                ' The throttle time is stamped before the message is built or
                                ' sent, so a failed send still starts the quiet period.
                                m_LastEmailedTime = Date.UtcNow

                                Dim FromEMail As String = m_EMailFromAddress
                                Dim Message As String = ""

                                ' The body is built field by field in a fixed order, and each
                                ' field appears only if its include flag is set.
                                ' m_EMailIncludeItemNames adds labels such as Alarm ID:. Each line
                                ' ends with three spaces and CRLF. When enabled, the acknowledge
                                ' instruction always comes first.
                                If m_EMailEnableAcknowledge = True Then
                                    Message = Message & "To Acknowledge Alarm Reply with: " & m_EMailRequiredResponseToAcknowledge & "   " & vbCrLf & vbCrLf
                                End If

                                If m_EMailIncludeAlarmID = True Then
                                    If m_EMailIncludeItemNames = True Then
                                        Message = Message & "Alarm ID: "
                                    End If
                                    Message = Message & AlarmID & "   " & vbCrLf
                                End If

                                If m_EMailIncludeAlarmType = True Then
                                    If m_EMailIncludeItemNames = True Then
                                        Message = Message & "Alarm Type: "
                                    End If
                                    Message = Message & AlarmType & "   " & vbCrLf
                                End If

                                If m_EMailIncludeAlarmGroup = True Then
                                    If m_EMailIncludeItemNames = True Then
                                        Message = Message & "Alarm Group: "
                                    End If
                                    Message = Message & Group & "   " & vbCrLf
                                End If

                                If m_EMailIncludeAlarmPriority = True Then
                                    If m_EMailIncludeItemNames = True Then
                                        Message = Message & "Alarm Priority: "
                                    End If
                                    Message = Message & Priority.ToString("0") & "   " & vbCrLf
                                End If

                                If m_EMailIncludeAlarmText = True Then
                                    If m_EMailIncludeItemNames = True Then
                                        Message = Message & "Alarm Text: "
                                    End If
                                    Message = Message & AlarmText & "   " & vbCrLf
                                End If

                                If m_EMailIncludeAlarmActiveStatus = True Then
                                    If m_EMailIncludeItemNames = True Then
                                        Message = Message & "Alarm State: "
                                    End If

                                    If Active = True Then
                                        Message = Message & "Alarm Is Active   " & vbCrLf
                                    Else
                                        Message = Message & "Alarm Is Not Active   " & vbCrLf
                                    End If
                                End If

                                If m_EMailIncludeAlarmAcknowledgedStatus = True Then
                                    If m_EMailIncludeItemNames = True Then
                                        Message = Message & "Alarm Acknowledged: "
                                    End If

                                    If Acked = True Then
                                        Message = Message & "Alarm Is Acknowledged   " & vbCrLf
                                    Else
                                        Message = Message & "Alarm Is Not Acknowledged   " & vbCrLf
                                    End If
                                End If

                                If m_EMailIncludeTimeDelay = True Then
                                    If m_EMailIncludeItemNames = True Then
                                        Message = Message & "Time Delay: "
                                    End If
                                    Message = Message & DelayTime.ToString("0") & "   " & vbCrLf
                                End If

                                If m_EMailIncludeAlarmValue = True Then
                                    If m_EMailIncludeItemNames = True Then
                                        Message = Message & "Alarm Value: "
                                    End If
                                    Dim ConvertedAlarmValue As String

                                    ' A bad custom format string makes Double.ToString throw
                                    ' FormatException. The value then falls back to the default
                                    ' format, and only if that also fails does the body show a
                                    ' question mark. The cleared value and the limit use the same
                                    ' fallback.
                                    Try
                                        ConvertedAlarmValue = AlarmValue.ToString(m_EMailAlarmValueFormat)
                                    Catch ex As Exception
                                        Try
                                            ConvertedAlarmValue = AlarmValue.ToString
                                        Catch
                                            ConvertedAlarmValue = "?"
                                        End Try
                                    End Try
                                    Message = Message & ConvertedAlarmValue & "   " & vbCrLf
                                End If

                                If m_EMailIncludeClearedValue = True Then
                                    If m_EMailIncludeItemNames = True Then
                                        Message = Message & "Cleared Value: "
                                    End If
                                    Dim ConvertedClearedValue As String

                                    Try
                                        ConvertedClearedValue = ClearedValue.ToString(m_EMailAlarmValueFormat)
                                    Catch ex As Exception
                                        Try
                                            ConvertedClearedValue = ClearedValue.ToString
                                        Catch
                                            ConvertedClearedValue = "?"
                                        End Try
                                    End Try
                                    Message = Message & ConvertedClearedValue & "   " & vbCrLf
                                End If

                                If m_EMailIncludeAlarmLimit = True Then
                                    If m_EMailIncludeItemNames = True Then
                                        Message = Message & "Alarm Limit: "
                                    End If
                                    Dim ConvertedAlarmLimit As String

                                    Try
                                        ConvertedAlarmLimit = AlarmLimit.ToString(m_EMailAlarmLimitFormat)
                                    Catch ex As Exception
                                        Try
                                            ConvertedAlarmLimit = AlarmLimit.ToString
                                        Catch
                                            ConvertedAlarmLimit = "?"
                                        End Try
                                    End Try
                                    Message = Message & ConvertedAlarmLimit & "   " & vbCrLf
                                End If

                                If m_EMailIncludeAlarmTime = True Then
                                    If m_EMailIncludeItemNames = True Then
                                        Message = Message & "Alarm Time: "
                                    End If
                                    ' Times go through AddHoursToDate with m_EMailDateOffset, then
                                    ' are formatted with m_EMailDateAndTimeFormat. ClearedDateTime
                                    ' and AckedDateTime are printed in any state, so they show
                                    ' whatever the caller passed, even for an alarm not yet
                                    ' cleared or acknowledged.
                                    Message = Message & AddHoursToDate(AlarmDateTime, m_EMailDateOffset).ToString(m_EMailDateAndTimeFormat) & "   " & vbCrLf
                                End If

                                If m_EMailIncludeClearedTime = True Then
                                    If m_EMailIncludeItemNames = True Then
                                        Message = Message & "Cleared Time: "
                                    End If
                                    Message = Message & AddHoursToDate(ClearedDateTime, m_EMailDateOffset).ToString(m_EMailDateAndTimeFormat) & "   " & vbCrLf
                                End If

                                If m_EMailIncludeAcknowledgedTime = True Then
                                    If m_EMailIncludeItemNames = True Then
                                        Message = Message & "Acknowledged Time: "
                                    End If
                                    Message = Message & AddHoursToDate(AckedDateTime, m_EMailDateOffset).ToString(m_EMailDateAndTimeFormat) & "   " & vbCrLf
                                End If

                                If m_EMailIncludeDocument = True Then
                                    If m_EMailIncludeItemNames = True Then
                                        Message = Message & "Document: "
                                    End If
                                    Message = Message & Document & "   " & vbCrLf
                                End If

                                ' The comment is included as given, which is the same text the
                                ' first-or-changed check compared above.
                                If m_EMailIncludeComment = True Then
                                    If m_EMailIncludeItemNames = True Then
                                        Message = Message & "Comment: "
                                    End If
                                    Message = Message & Comment & "   " & vbCrLf
                                End If

                                ' For unacknowledged alarms mailed with an acknowledge request,
                                ' records the raw AlarmID (not CheckAlarmID). The ContainsKey
                                ' guard makes repeats harmless. Because the key carries no node or
                                ' host prefix, equal IDs from different nodes share one entry.
                                If m_EMailEnableAcknowledge And Acked = False Then
                                    SyncLock m_PreviousAlarmIDsSentForAck
                                        If m_PreviousAlarmIDsSentForAck.ContainsKey(AlarmID) = False Then
                                            m_PreviousAlarmIDsSentForAck.Add(AlarmID, AlarmID)
                                        End If
                                    End SyncLock
                                End If

                                ' When transaction logging is on, the whole body is logged before
                                ' sending, including the comment and document text.
                                If FENREVELLogs.m_LogTransactionsAlarmNotification = True Then
                                    FENREVELLogs.LogTransaction("ClassAlarmNotification: " & m_Name & " Sending Email: " & Message)
                                End If

                                ' The subject is either the alarm text or the fixed configured
                                ' subject. Line breaks are turned into spaces because a mail
                                ' header value cannot carry raw CR or LF characters.
                                Dim m_Subject As String
                                If m_EMailSubjectFromAlarmMessage = True Then
                                    m_Subject = AlarmText
                                Else
                                    m_Subject = m_EMailSubject
                                End If
                                m_Subject = m_Subject.Replace(vbCr, " ").Replace(vbLf, " ")

                                ' There are two sending paths. The alternate path builds the
                                ' message with Limilabs.Mail and sends it synchronously. The other
                                ' path uses System.Net.Mail.SmtpClient.SendAsync and returns
                                ' before delivery finishes.
                                If m_AlternateMailConnection = True Then
                                    Dim mailBuilder1 As New MailBuilder
                                    ' The sender is added before the loops below reuse the
                                    ' FromEMail variable for each recipient, so that reuse does
                                    ' not change the From header.
                                    mailBuilder1.From.Add(New Limilabs.Mail.Headers.MailBox(FromEMail.Trim))
                                    ' Semicolons become commas and the list is split on commas.
                                    ' Empty pieces, such as one after a trailing separator, are
                                    ' skipped and each address is trimmed. A list written one;two;
                                    ' yields two recipients.
                                    Dim TOEMailAddresses() As String = EMailToAddressToUse.Replace(";", ",").Split(",")
                                    For Each FromEMail In TOEMailAddresses
                                        If FromEMail <> "" Then
                                            mailBuilder1.To.Add(New Limilabs.Mail.Headers.MailBox(FromEMail.Trim))
                                        End If
                                    Next
                                    If m_EMailCCAddress <> "" Then
                                        Dim CCEMailAddresses() As String = m_EMailCCAddress.Replace(";", ",").Split(",")
                                        For Each FromEMail In CCEMailAddresses
                                            If FromEMail <> "" Then
                                                mailBuilder1.Cc.Add(New Limilabs.Mail.Headers.MailBox(FromEMail.Trim))
                                            End If
                                        Next
                                    End If

                                    mailBuilder1.Subject = m_Subject
                                    mailBuilder1.Text = Message

                                    ' Create turns the builder into the message object that
                                    ' SendMessage transmits below.
                                    Dim mail1 As IMail = mailBuilder1.Create()

                                    Dim smtp1 As New Smtp
                                    Try

                                    ' The strongest enabled flag decides the protocol: TLS 1.2
                                    ' first, then 1.1, then 1.0. The SSL3 and SSL flags leave the
                                    ' choice to the operating system. ConnectSSL then connects to
                                    ' EMailOutgoingMailServer on m_EMailOutgoingPortNumber.
                                    If (m_EMailSSL Or m_EmailSSL3 Or m_EmailTLS Or m_EmailTLS11 Or m_EmailTLS12) Then
                                        If m_EmailTLS12 Then
                                            smtp1.SSLConfiguration.EnabledSslProtocols = System.Security.Authentication.SslProtocols.Tls12
                                        ElseIf m_EmailTLS11 Then
                                            smtp1.SSLConfiguration.EnabledSslProtocols = System.Security.Authentication.SslProtocols.Tls11
                                        ElseIf m_EmailTLS Then
                                            smtp1.SSLConfiguration.EnabledSslProtocols = System.Security.Authentication.SslProtocols.Tls
                                        ElseIf m_EmailSSL3 Then
                                            smtp1.SSLConfiguration.EnabledSslProtocols = System.Security.Authentication.SslProtocols.None ' SSL 3.0 is refused by current systems; the operating system negotiates the version
                                        ElseIf m_EMailSSL Then
                                            smtp1.SSLConfiguration.EnabledSslProtocols = System.Security.Authentication.SslProtocols.None
                                        End If

                                        smtp1.ConnectSSL(EMailOutgoingMailServer, m_EMailOutgoingPortNumber)
                                    Else
                                        smtp1.SSLConfiguration.EnabledSslProtocols = System.Security.Authentication.SslProtocols.None
                                        ' No encryption flag is set, so this is a plain connection
                                        ' on the configured port.
                                        smtp1.Connect(EMailOutgoingMailServer, m_EMailOutgoingPortNumber)
                                    End If


                                    ' UseBestLogin authenticates with the stored user name and
                                    ' password. The inner Try does not cover a connect or login
                                    ' exception. Such an exception leaves through the Finally
                                    ' below and reaches the method-level handler.
                                    If m_EMailUseCredentials = True Then
                                        smtp1.UseBestLogin(m_EMailUsername, m_EMailPassword)
                                    End If

                                    ' Only the send itself is caught. Success clears the email
                                    ' error through ClearEmailError. Failure is recorded through
                                    ' LogEmailError with a stack frame, and also in the
                                    ' transaction log if that is on.
                                    Try
                                        If FENREVELLogs.m_LogTransactionsAlarmNotification = True Then
                                            FENREVELLogs.LogTransaction("ClassAlarmNotification: " & m_Name & " Emailing to:" & EMailToAddressToUse & vbCrLf & " Message: " & Message)
                                        End If
                                        smtp1.SendMessage(mail1)
                                        ClearEmailError()
                                    Catch ex1 As Exception
                                        LogEmailError("Send Email Message Exception: " & ex1.Message, New StackFrame(0, True))
                                        If FENREVELLogs.m_LogTransactionsAlarmNotification = True Then
                                            FENREVELLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " AddAlarm: SendAsync: Exception: " & ex1.Message)
                                        End If
                                    End Try
                                    Finally
                                        ' Close runs on every path out of the Try, including after
                                        ' a connect or login exception.
                                        smtp1.Close()
                                    End Try

                                Else
                                    Dim NewMAil As New System.Net.Mail.MailMessage

                                    NewMAil.From = New System.Net.Mail.MailAddress(m_EMailFromAddress)
                                    ' MailAddressCollection.Add accepts a comma-separated list, so
                                    ' the semicolon-to-comma conversion lets one call add every
                                    ' recipient. A malformed address makes Add throw
                                    ' FormatException, which is not caught here and reaches the
                                    ' method-level handler.
                                    NewMAil.To.Add(EMailToAddressToUse.Replace(";", ","))
                                    If m_EMailCCAddress <> "" Then
                                        NewMAil.CC.Add(m_EMailCCAddress.Replace(";", ","))
                                    End If

                                    NewMAil.Subject = m_Subject
                                    NewMAil.Body = Message

                                    Dim Smtp_Server As System.Net.Mail.SmtpClient
                                    Smtp_Server = New System.Net.Mail.SmtpClient(EMailOutgoingMailServer)
                                    ' Any of the five encryption flags turns on EnableSsl, which
                                    ' SmtpClient uses as STARTTLS on the given port. Which
                                    ' protocol flag is set makes no difference on this path.
                                    Smtp_Server.EnableSsl = (m_EMailSSL Or m_EmailSSL3 Or m_EmailTLS Or m_EmailTLS11 Or m_EmailTLS12)
                                    Smtp_Server.Port = m_EMailOutgoingPortNumber

                                    If m_EMailUseCredentials = True Then
                                        Smtp_Server.Credentials = New System.Net.NetworkCredential(m_EMailUsername, m_EMailPassword)
                                    End If

                                    Dim userState As Object = NewMAil
                                    ' The handler is attached before SendAsync so that delivery
                                    ' results, which arrive later, are reported by
                                    ' SmtpClient_OnCompleted. The message itself is passed as the
                                    ' user state for that handler.
                                    AddHandler Smtp_Server.SendCompleted, AddressOf SmtpClient_OnCompleted
                                    Try
                                        If FENREVELLogs.m_LogTransactionsAlarmNotification = True Then
                                            FENREVELLogs.LogTransaction("ClassAlarmNotification: " & m_Name & " Emailing to:" & EMailToAddressToUse & vbCrLf & " Message: " & Message)
                                        End If
                                        ' Only errors that SendAsync throws straight away land in
                                        ' this Catch. Network and server failures during delivery
                                        ' are reported through the completion event instead.
                                        Smtp_Server.SendAsync(NewMAil, userState)
                                    Catch ex1 As Exception
                                        LogEmailError("Send Email Message Exception: " & ex1.Message, New StackFrame(0, True))
                                        If FENREVELLogs.m_LogTransactionsAlarmNotification = True Then
                                            FENREVELLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " AddAlarm: SendAsync: Exception: " & ex1.Message)
                                        End If
                                    End Try
                                End If

                                ' Queues the built email for resend, keyed by CheckAlarmID. A new
                                ' entry replaces any earlier one, so each alarm keeps only its
                                ' latest subject, body, UTC queue time and state flags.
                                If m_EMailResend = True Then
                                    SyncLock m_HashTableEmailResend
                                        ' In VB, And binds tighter than Or, so this condition is
                                        ' four state tests joined by Or. The message is queued
                                        ' when the resend flag for the current state is set.
                                        If m_ResendIncludeActiveAlarm = True And Active = True And Acked = False _
                                        Or m_ResendIncludeNotActiveAlarm = True And Active = False And Acked = False _
                                        Or m_ResendIncludeActiveAckedAlarm = True And Active = True And Acked = True _
                                        Or m_ResendIncludeNotActiveAckedAlarm = True And Active = False And Acked = True Then
                                            If m_HashTableEmailResend.ContainsKey(CheckAlarmID) Then
                                                m_HashTableEmailResend(CheckAlarmID) = New ClassEMail(m_Subject, Message, Date.UtcNow, Active, Acked)
                                            Else
                                                m_HashTableEmailResend.Add(CheckAlarmID, New ClassEMail(m_Subject, Message, Date.UtcNow, Active, Acked))
                                            End If
                                        End If
                                    End SyncLock
                                End If
                            End If
                        End If
                    End SyncLock
                End If
            End If

            ' Runs on every call that gets here, whether or not an email was sent. The current
            ' state key is stamped with the alarm time, and the other three states' sent and
            ' comment entries are dropped. Example: for ActiveNotAcked, then ActiveAcked, then
            ' ActiveNotAcked again, the middle call removed the ActiveNotAcked_ entry, so the
            ' third call emails again.
            SyncLock m_HashTableEMailed
                SyncLock m_HashTableComments
                    If m_HashTableEMailed.ContainsKey(AlarmINDex) Then
                        m_HashTableEMailed(AlarmINDex) = AlarmDateTime
                    Else
                        m_HashTableEMailed.Add(AlarmINDex, AlarmDateTime)
                    End If
                    If ActiveNotAcked = False Then
                        If m_HashTableEMailed.ContainsKey("ActiveNotAcked_" & CheckAlarmID) Then
                            m_HashTableEMailed.Remove("ActiveNotAcked_" & CheckAlarmID)
                        End If
                        If m_HashTableComments.ContainsKey("ActiveNotAcked_" & CheckAlarmID) Then
                            m_HashTableComments.Remove("ActiveNotAcked_" & CheckAlarmID)
                        End If
                    End If
                    If ActiveAcked = False Then
                        If m_HashTableEMailed.ContainsKey("ActiveAcked_" & CheckAlarmID) Then
                            m_HashTableEMailed.Remove("ActiveAcked_" & CheckAlarmID)
                        End If
                        If m_HashTableComments.ContainsKey("ActiveAcked_" & CheckAlarmID) Then
                            m_HashTableComments.Remove("ActiveAcked_" & CheckAlarmID)
                        End If
                    End If
                    If NotActiveNotAcked = False Then
                        If m_HashTableEMailed.ContainsKey("NotActiveNotAcked_" & CheckAlarmID) Then
                            m_HashTableEMailed.Remove("NotActiveNotAcked_" & CheckAlarmID)
                        End If
                        If m_HashTableComments.ContainsKey("NotActiveNotAcked_" & CheckAlarmID) Then
                            m_HashTableComments.Remove("NotActiveNotAcked_" & CheckAlarmID)
                        End If
                    End If
                    If NotActiveAcked = False Then
                        If m_HashTableEMailed.ContainsKey("NotActiveAcked_" & CheckAlarmID) Then
                            m_HashTableEMailed.Remove("NotActiveAcked_" & CheckAlarmID)
                        End If
                        If m_HashTableComments.ContainsKey("NotActiveAcked_" & CheckAlarmID) Then
                            m_HashTableComments.Remove("NotActiveAcked_" & CheckAlarmID)
                        End If
                    End If
                End SyncLock
            End SyncLock

            ' Drops a queued resend when the alarm's current state is no longer included for
            ' resend, even if nothing was emailed on this call. While the current state is still
            ' included, the entry stays.
            SyncLock m_HashTableEmailResend
                If m_HashTableEmailResend.ContainsKey(CheckAlarmID) Then
                    If m_ResendIncludeActiveAlarm = False And Active = True And Acked = False Then
                        m_HashTableEmailResend.Remove(CheckAlarmID)
                    End If
                    If m_ResendIncludeNotActiveAlarm = False And Active = False And Acked = False Then
                        m_HashTableEmailResend.Remove(CheckAlarmID)
                    End If
                    If m_ResendIncludeActiveAckedAlarm = False And Active = True And Acked = True Then
                        m_HashTableEmailResend.Remove(CheckAlarmID)
                    End If
                    If m_ResendIncludeNotActiveAckedAlarm = False And Active = False And Acked = True Then
                        m_HashTableEmailResend.Remove(CheckAlarmID)
                    End If
                End If
            End SyncLock

            ' SMS gate, with the same four checks as email: include flag, startup delay, license
            ' and throttle. Unlike email, a throttled SMS is dropped without a transaction log
            ' entry.
            If m_SMSAlarms = True And SendAlarmMessage = True Then

                If DelayForAlarmLoggingAndNotification < 1 Then
                    DoSMSThisAlarm = True
                ElseIf Date.UtcNow > DateRuntimeStarted.AddSeconds(DelayForAlarmLoggingAndNotification) = True Then
                    DoSMSThisAlarm = True
                End If

                If (FENREVELLicense.AlarmNET_License = False) And (FENREVELLicense.WebAlarm_License = False) Then
                    DoSMSThisAlarm = False
                End If

                If DoSMSThisAlarm = True Then
                    If m_SMSDisableSendingMultipleSMS = True Then
                        If (m_LastSMSTime > Date.UtcNow.AddMinutes(-m_SMSDisableSendingTimePeriodMinutes)) Then
                            DoSMSThisAlarm = False
                        End If
                    End If
                End If

                If DoSMSThisAlarm = True Then
                    SendNotification = False
                    SyncLock m_HashTableSMSComments
                        If m_HashTableSMSComments.ContainsKey(AlarmINDex) Then
                            If Comment <> CStr(m_HashTableSMSComments.Item(AlarmINDex)) Then
                                SendNotification = True
                                m_HashTableSMSComments(AlarmINDex) = Comment
                            End If
                        Else
                            SendNotification = True
                            m_HashTableSMSComments.Add(AlarmINDex, Comment)
                        End If
                    End SyncLock

                    SyncLock m_HashTableSMSSent
                        ' Same first-or-changed test as email, against the SMS tables. Error 17
                        ' latches a missing destination number. m_LastSMSTime is stamped before
                        ' sending, so the throttle starts even when the provider rejects the
                        ' message.
                        If m_HashTableSMSSent.ContainsKey(AlarmINDex) = False Or SendNotification = True Then
                            If SMSToNumberToUse = "" Then
                                If m_SystemError17 = False Then
                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "AddAlarm", 17, "The To SMS Number is not set", False, False, "", New StackFrame(0, True))
                                    m_SystemError17 = True
                                End If
                            Else
                                If m_SystemError17 = True Then
                                    m_SystemError17 = False
                                    FENREVELLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 17, "The To SMS Number is set", False, False, "")
                                End If
                                m_LastSMSTime = Date.UtcNow

                                ' SMS fields are joined by a space and a lone carriage return
                                ' (vbCr) instead of CRLF.
                                Dim Message As String = ""

                                If m_SMSIncludeAlarmID = True Then
                                    If m_SMSIncludeItemNames = True Then
                                        Message = Message & "Alarm ID: "
                                    End If
                                    Message = Message & AlarmID & " " & vbCr
                                End If

                                If m_SMSIncludeAlarmType = True Then
                                    If m_SMSIncludeItemNames = True Then
                                        Message = Message & "Alarm Type: "
                                    End If
                                    Message = Message & AlarmType & " " & vbCr
                                End If

                                If m_SMSIncludeAlarmGroup = True Then
                                    If m_SMSIncludeItemNames = True Then
                                        Message = Message & "Alarm Group: "
                                    End If
                                    Message = Message & Group & " " & vbCr
                                End If

                                If m_SMSIncludeAlarmPriority = True Then
                                    If m_SMSIncludeItemNames = True Then
                                        Message = Message & "Alarm Priority: "
                                    End If
                                    Message = Message & Priority.ToString("0") & " " & vbCr
                                End If

                                If m_SMSIncludeAlarmText = True Then
                                    If m_SMSIncludeItemNames = True Then
                                        Message = Message & "Alarm Text: "
                                    End If
                                    Message = Message & AlarmText & " " & vbCr
                                End If

                                If m_SMSIncludeAlarmActiveStatus = True Then
                                    If m_SMSIncludeItemNames = True Then
                                        Message = Message & "Alarm State: "
                                    End If
                                    If Active = True Then
                                        Message = Message & "Alarm Is Active " & vbCr
                                    Else
                                        Message = Message & "Alarm Is Not Active " & vbCr
                                    End If
                                End If

                                ' The acknowledged status is written without a label, whatever
                                ' m_SMSIncludeItemNames says.
                                If m_SMSIncludeAlarmAcknowledgedStatus = True Then
                                    If Acked = True Then
                                        Message = Message & "Alarm Is Acknowledged " & vbCr
                                    Else
                                        Message = Message & "Alarm Is Not Acknowledged " & vbCr
                                    End If
                                End If

                                If m_SMSIncludeTimeDelay = True Then
                                    If m_SMSIncludeItemNames = True Then
                                        Message = Message & "Time Delay: "
                                    End If
                                    Message = Message & DelayTime.ToString("0") & " " & vbCr
                                End If

                                If m_SMSIncludeAlarmValue = True Then
                                    If m_SMSIncludeItemNames = True Then
                                        Message = Message & "Alarm Value: "
                                    End If
                                    Dim ConvertedAlarmValue As String

                                    Try
                                        ConvertedAlarmValue = AlarmValue.ToString(m_SMSAlarmValueFormat)
                                    Catch ex As Exception
                                        Try
                                            ConvertedAlarmValue = AlarmValue.ToString
                                        Catch
                                            ConvertedAlarmValue = "?"
                                        End Try
                                    End Try
                                    Message = Message & ConvertedAlarmValue & " " & vbCr
                                End If

                                If m_SMSIncludeClearedValue = True Then
                                    If m_SMSIncludeItemNames = True Then
                                        Message = Message & "Cleared Value: "
                                    End If
                                    Dim ConvertedClearedValue As String

                                    Try
                                        ConvertedClearedValue = ClearedValue.ToString(m_SMSAlarmValueFormat)
                                    Catch ex As Exception
                                        Try
                                            ConvertedClearedValue = ClearedValue.ToString
                                        Catch
                                            ConvertedClearedValue = "?"
                                        End Try
                                    End Try
                                    Message = Message & ConvertedClearedValue & " " & vbCr
                                End If

                                If m_SMSIncludeAlarmLimit = True Then
                                    If m_SMSIncludeItemNames = True Then
                                        Message = Message & "Alarm Limit: "
                                    End If
                                    Dim ConvertedAlarmLimit As String

                                    Try
                                        ConvertedAlarmLimit = AlarmLimit.ToString(m_SMSAlarmLimitFormat)
                                    Catch ex As Exception
                                        Try
                                            ConvertedAlarmLimit = AlarmLimit.ToString
                                        Catch
                                            ConvertedAlarmLimit = "?"
                                        End Try
                                    End Try
                                    Message = Message & ConvertedAlarmLimit & " " & vbCr
                                End If

                                If m_SMSIncludeAlarmTime = True Then
                                    If m_SMSIncludeItemNames = True Then
                                        Message = Message & "Alarm Time: "
                                    End If
                                    Message = Message & AddHoursToDate(AlarmDateTime, m_SMSDateOffset).ToString(m_SMSDateAndTimeFormat) & " " & vbCr
                                End If

                                If m_SMSIncludeClearedTime = True Then
                                    If m_SMSIncludeItemNames = True Then
                                        Message = Message & "Cleared Time: "
                                    End If
                                    Message = Message & AddHoursToDate(ClearedDateTime, m_SMSDateOffset).ToString(m_SMSDateAndTimeFormat) & " " & vbCr
                                End If

                                If m_SMSIncludeAcknowledgedTime = True Then
                                    If m_SMSIncludeItemNames = True Then
                                        Message = Message & "Acknowledged Time: "
                                    End If
                                    Message = Message & AddHoursToDate(AckedDateTime, m_SMSDateOffset).ToString(m_SMSDateAndTimeFormat) & " " & vbCr
                                End If

                                If m_SMSIncludeDocument = True Then
                                    If m_SMSIncludeItemNames = True Then
                                        Message = Message & "Document: "
                                    End If
                                    Message = Message & Document & " " & vbCr
                                End If

                                If m_SMSIncludeComment = True Then
                                    If m_SMSIncludeItemNames = True Then
                                        Message = Message & "Comment: "
                                    End If
                                    ' The comment is the last field and gets no trailing
                                    ' separator.
                                    Message = Message & Comment
                                End If

                                Try
                                    ' A from-number of DEMO, in any letter case, stops SMS sending
                                    ' and latches error 18. Any other value clears that latch and
                                    ' goes on to send.
                                    If m_SMSFromNumber.ToUpper = "DEMO" Then
                                        FENREVELLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "AddAlarm", 18, "Demo mode no longer supported. Sign up for a Twilio or Click Send account", False, False, "", New StackFrame(0, True))
                                        m_SystemError18 = True
                                        If FENREVELLogs.m_LogTransactionsAlarmNotification = True Then
                                            FENREVELLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " AddAlarm: Demo mode no longer supported. Sign up for a Twilio or Click Send account")
                                        End If
                                    Else
                                        If m_SystemError18 = True Then
                                            m_SystemError18 = False
                                            FENREVELLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 18, "Twilio license mode", False, False, "")
                                        End If

                                        ' Splits the text into parts of at most 160 characters,
                                        ' breaking at the last space seen where possible. The
                                        ' space at the break is dropped and the rest is carried
                                        ' into the next part.
                                        Dim SendArray As New List(Of Object)
                                        Dim SendAreaSize As Integer = 160

                                        ' A message of 160 characters or fewer goes out as a
                                        ' single part.
                                        If Message.Length > SendAreaSize Then
                                            Dim TempSmsMessage As New System.Text.StringBuilder
                                            Dim StartOfLineSpacerPosn As Integer
                                            Dim TempCharacterCount As Integer

                                            Dim MessageChars() As Char = Message.ToCharArray
                                            StartOfLineSpacerPosn = -1
                                            TempCharacterCount = 0
                                            ' TempCharacterCount is the position of the current
                                            ' character within the part being built.
                                            ' StartOfLineSpacerPosn holds the position of the most
                                            ' recent space in that part, or -1 if there has been
                                            ' none since the last break.
                                            For TempCharacterCounter = 0 To MessageChars.Length - 1
                                                Select Case MessageChars(TempCharacterCounter)
                                                    Case " "
                                                        StartOfLineSpacerPosn = TempCharacterCount
                                                    Case Else
                                                        'Nothing Special
                                                End Select
                                                TempCharacterCount += 1
                                                TempSmsMessage.Append(MessageChars(TempCharacterCounter))
                                                ' Example: a 200-character message whose last space
                                                ' before the limit sits at part position 150. When
                                                ' the part reaches 160, characters 0 to 149 are
                                                ' sent, 151 to 159 carry over as 9 characters, and
                                                ' the remaining 40 follow, giving a final part of
                                                ' 49.
                                                If TempSmsMessage.Length >= SendAreaSize Then
                                                    ' A space at position 0 is not used as a break,
                                                    ' because that would send an empty part. With no
                                                    ' usable space, all 160 characters are cut as they
                                                    ' stand.
                                                    If StartOfLineSpacerPosn > 0 Then
                                                        Dim Temp As String = TempSmsMessage.ToString.Substring(0, StartOfLineSpacerPosn)
                                                        SendArray.Add(Temp)
                                                        Dim Temp2 As String = TempSmsMessage.ToString.Substring(StartOfLineSpacerPosn + 1)
                                                        TempSmsMessage = New System.Text.StringBuilder
                                                        TempSmsMessage.Append(Temp2)
                                                    Else
                                                        SendArray.Add(TempSmsMessage.ToString)
                                                        TempSmsMessage = New System.Text.StringBuilder
                                                    End If
                                                    ' The count restarts at the carried text's length.
                                                    ' The space position resets to -1, so spaces inside
                                                    ' the carried text are not used as later break
                                                    ' points.
                                                    TempCharacterCount = TempSmsMessage.Length
                                                    StartOfLineSpacerPosn = -1
                                                End If
                                            Next
                                            ' Whatever is left after the loop becomes the last
                                            ' part.
                                            If TempSmsMessage.Length > 0 Then
                                                SendArray.Add(TempSmsMessage.ToString)
                                            End If
                                        Else
                                            SendArray.Add(Message)
                                        End If

                                        ' The provider object is chosen from m_SMSProvider on
                                        ' every send and stored in the localSMSProvider field,
                                        ' which the voice path also sets.
                                        localSMSProvider = SetProvider(m_SMSProvider)

                                        For Each TempSendMessage As String In SendArray
                                            If FENREVELLogs.m_LogTransactionsAlarmNotification Then
                                                FENREVELLogs.LogTransaction("ClassAlarmNotification: " & m_Name & " SMS Message to Send: " & TempSendMessage & vbCrLf & "Send to: " & SMSToNumberToUse)
                                            End If

                                            ' Each part is sent separately and in order, and only
                                            ' the exact string Success counts as delivered. A
                                            ' failed part logs error 19, but the loop carries on
                                            ' with the remaining parts, and a later successful
                                            ' part clears the latch.
                                            Dim SendResult As String = localSMSProvider.SendSMSMessage(m_SMSFromNumber, SMSToNumberToUse, TempSendMessage)
                                            If SendResult <> "Success" Then
                                                If FENREVELLogs.m_LogTransactionsAlarmNotification Then FENREVELLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " *** SMS Message Send Failure: Result: " & SendResult & vbCrLf & "Send to: " & SMSToNumberToUse)
                                                FENREVELLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "AddAlarm", 19, "SMS Send: " & SendResult, False, False, "", New StackFrame(0, True))
                                                m_SystemError19 = True
                                            Else
                                                If m_SystemError19 Then
                                                    m_SystemError19 = False
                                                    FENREVELLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 19, "SMS Send Sucess", False, False, "")
                                                End If
                                            End If
                                        Next

                                    End If

                                    ' Error 20 covers exceptions from choosing the provider or
                                    ' sending. Reaching here without one clears it, in DEMO mode
                                    ' too.
                                    If m_SystemError20 Then
                                        m_SystemError20 = False
                                        FENREVELLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 20, "SMS Message Send OK", False, False, "")
                                    End If
                                Catch ex As Exception
                                    If FENREVELLogs.m_LogTransactionsAlarmNotification Then FENREVELLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " *** SMS Message Send Exception: " & ex.Message)
                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "AddAlarm", 20, "SMS Message Send Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                    m_SystemError20 = True
                                End Try

                                ' Same resend queue rule as email. The entry is a ClassEMail with
                                ' an empty subject and the whole SMS text, not split into parts.
                                If m_SMSResend = True Then
                                    SyncLock m_HashTableSMSResend
                                        If m_SMSResendIncludeActiveAlarm = True And Active = True And Acked = False _
                                        Or m_SMSResendIncludeNotActiveAlarm = True And Active = False And Acked = False _
                                        Or m_SMSResendIncludeActiveAckedAlarm = True And Active = True And Acked = True _
                                        Or m_SMSResendIncludeNotActiveAckedAlarm = True And Active = False And Acked = True Then
                                            If m_HashTableSMSResend.ContainsKey(CheckAlarmID) Then
                                                m_HashTableSMSResend(CheckAlarmID) = New ClassEMail("", Message, Date.UtcNow, Active, Acked)
                                            Else
                                                m_HashTableSMSResend.Add(CheckAlarmID, New ClassEMail("", Message, Date.UtcNow, Active, Acked))
                                            End If
                                        End If
                                    End SyncLock
                                End If
                            End If
                        End If
                    End SyncLock
                End If
            End If

            ' SMS bookkeeping mirrors email: the current state key is recorded on every call, and
            ' the other states' sent and comment entries are removed, so a later state change
            ' notifies again.
            SyncLock m_HashTableSMSSent
                SyncLock m_HashTableSMSComments
                    If m_HashTableSMSSent.ContainsKey(AlarmINDex) Then
                        m_HashTableSMSSent(AlarmINDex) = AlarmDateTime
                    Else
                        m_HashTableSMSSent.Add(AlarmINDex, AlarmDateTime)
                    End If
                    If ActiveNotAcked = False Then
                        If m_HashTableSMSSent.ContainsKey("ActiveNotAcked_" & CheckAlarmID) Then
                            m_HashTableSMSSent.Remove("ActiveNotAcked_" & CheckAlarmID)
                        End If
                        If m_HashTableSMSComments.ContainsKey("ActiveNotAcked_" & CheckAlarmID) Then
                            m_HashTableSMSComments.Remove("ActiveNotAcked_" & CheckAlarmID)
                        End If
                    End If
                    If ActiveAcked = False Then
                        If m_HashTableSMSSent.ContainsKey("ActiveAcked_" & CheckAlarmID) Then
                            m_HashTableSMSSent.Remove("ActiveAcked_" & CheckAlarmID)
                        End If
                        If m_HashTableSMSComments.ContainsKey("ActiveAcked_" & CheckAlarmID) Then
                            m_HashTableSMSComments.Remove("ActiveAcked_" & CheckAlarmID)
                        End If
                    End If
                    If NotActiveNotAcked = False Then
                        If m_HashTableSMSSent.ContainsKey("NotActiveNotAcked_" & CheckAlarmID) Then
                            m_HashTableSMSSent.Remove("NotActiveNotAcked_" & CheckAlarmID)
                        End If
                        If m_HashTableSMSComments.ContainsKey("NotActiveNotAcked_" & CheckAlarmID) Then
                            m_HashTableSMSComments.Remove("NotActiveNotAcked_" & CheckAlarmID)
                        End If
                    End If
                    If NotActiveAcked = False Then
                        If m_HashTableSMSSent.ContainsKey("NotActiveAcked_" & CheckAlarmID) Then
                            m_HashTableSMSSent.Remove("NotActiveAcked_" & CheckAlarmID)
                        End If
                        If m_HashTableSMSComments.ContainsKey("NotActiveAcked_" & CheckAlarmID) Then
                            m_HashTableSMSComments.Remove("NotActiveAcked_" & CheckAlarmID)
                        End If
                    End If
                End SyncLock
            End SyncLock

            ' SMS resend entries whose current state is no longer included are dropped.
            SyncLock m_HashTableSMSResend
                If m_HashTableSMSResend.ContainsKey(CheckAlarmID) Then
                    If m_SMSResendIncludeActiveAlarm = False And Active = True And Acked = False Then
                        m_HashTableSMSResend.Remove(CheckAlarmID)
                    End If
                    If m_SMSResendIncludeNotActiveAlarm = False And Active = False And Acked = False Then
                        m_HashTableSMSResend.Remove(CheckAlarmID)
                    End If
                    If m_SMSResendIncludeActiveAckedAlarm = False And Active = True And Acked = True Then
                        m_HashTableSMSResend.Remove(CheckAlarmID)
                    End If
                    If m_SMSResendIncludeNotActiveAckedAlarm = False And Active = False And Acked = True Then
                        m_HashTableSMSResend.Remove(CheckAlarmID)
                    End If
                End If
            End SyncLock

            ' Webhook alarm notification
            If m_WebhookAlarms = True And SendAlarmMessage = True And AlarmINDex <> "" Then
                ' Webhook gate: the same include flag, startup delay, license and throttle checks
                ' as the other channels. There is no comment-change override, so a state is posted
                ' at most once until the alarm leaves that state.
                Dim DoWebhookThisAlarm As Boolean = False

                If DelayForAlarmLoggingAndNotification < 1 Then
                    DoWebhookThisAlarm = True
                ElseIf Date.UtcNow > DateRuntimeStarted.AddSeconds(DelayForAlarmLoggingAndNotification) Then
                    DoWebhookThisAlarm = True
                End If

                If (FENREVELLicense.AlarmNET_License = False) And (FENREVELLicense.WebAlarm_License = False) Then
                    DoWebhookThisAlarm = False
                End If

                If DoWebhookThisAlarm = True Then
                    If m_WebhookDisableSendingMultiple = True Then
                        If (m_LastWebhookTime > Date.UtcNow.AddMinutes(-m_WebhookDisableSendingTimePeriodMinutes)) Then
                            DoWebhookThisAlarm = False
                        End If
                    End If
                End If

                ' The sent-table lock is held across the whole send, so two concurrent reports for
                ' the same state cannot both pass the ContainsKey test.
                SyncLock m_HashTableWebhookSent
                    If DoWebhookThisAlarm = True AndAlso m_HashTableWebhookSent.ContainsKey(AlarmINDex) = False Then
                        ' The throttle time is stamped before the endpoint list is read. The quiet
                        ' period therefore starts even when no endpoint is configured or sending
                        ' throws.
                        m_LastWebhookTime = Date.UtcNow
                        Try
                            ' ParseWebhookEndpoints supplies the targets. With an empty list,
                            ' nothing is built, sent or queued.
                            Dim Endpoints As List(Of ClassWebhook.Endpoint) = ParseWebhookEndpoints()
                            If Endpoints.Count > 0 Then
                                Dim WebhookInfo As New ClassWebhook.AlarmInfo()
                                WebhookInfo.Active = Active

                                ' Title: use configured title or fall back to alarm ID
                                WebhookInfo.Title = If(m_WebhookTitle <> "", m_WebhookTitle, AlarmID)
                                WebhookInfo.AlarmName = AlarmID

                                ' State description
                                Dim StateText As String = If(Active, "Active", "Normal / Cleared")
                                ' The state text combines both flags. An active, unacknowledged
                                ' alarm gives Active · Unacknowledged; a cleared, acknowledged one
                                ' gives Normal / Cleared · Acknowledged.
                                StateText &= If(Acked, " · Acknowledged", " · Unacknowledged")
                                WebhookInfo.State = StateText

                                WebhookInfo.Priority = Priority.ToString("0")

                                WebhookInfo.GroupName = Group

                                ' Alarm message
                                WebhookInfo.AlarmText = AlarmText

                                ' Value / limit
                                Try
                                    ' Up to six decimals with no trailing zeros: 12.3456789
                                    ' becomes 12.345679 and 12 stays 12.
                                    WebhookInfo.Value = AlarmValue.ToString("0.######")
                                Catch
                                    WebhookInfo.Value = AlarmValue.ToString()
                                End Try

                                Try
                                    WebhookInfo.Limit = AlarmLimit.ToString("0.######")
                                Catch
                                    WebhookInfo.Limit = AlarmLimit.ToString()
                                End Try

                                ' Timestamp
                                WebhookInfo.TimeText = AlarmDateTime.ToString("MM-dd-yyyy HH:mm:ss")


                                ' Build ack URL if acknowledge is enabled
                                If m_WebhookEnableAcknowledge = True AndAlso Not String.IsNullOrWhiteSpace(m_WebhookAckBaseUrl) Then
                                    ' The ack URL is built only when acknowledgement is on and the
                                    ' base URL is not blank; otherwise AckUrl keeps its default.
                                    ' TimeText above uses AlarmDateTime without the date offset
                                    ' the other channels apply.
                                    WebhookInfo.AckUrl = BuildWebhookAckUrl(m_WebhookAckBaseUrl, AlarmID, Group)
                                End If

                                ' Send to all enabled endpoints
                                For Each ep As ClassWebhook.Endpoint In Endpoints
                                    ' Disabled and null endpoints are skipped. The Catch surrounds
                                    ' the whole loop, so an endpoint that throws leaves the
                                    ' endpoints after it unsent.
                                    If ep IsNot Nothing AndAlso ep.Enabled Then
                                        ClassWebhook.Send(ep, WebhookInfo, m_Name)
                                    End If
                                Next

                                ' Queue for resend if the alarm is active and unacknowledged and resend is enabled
                                If m_WebhookResend = True Then
                                    ' Only active, unacknowledged alarms are queued, and the other
                                    ' channels' resend include flags are not consulted. The
                                    ' indexer assignment adds or replaces this alarm's entry,
                                    ' starting at zero sends.
                                    If ActiveNotAcked = True Then
                                        SyncLock m_HashTableWebhookResend
                                            m_HashTableWebhookResend(CheckAlarmID) = New ClassWebhook.ResendItem() With {
                                                .Info = WebhookInfo,
                                                .LastSent = Date.UtcNow,
                                                .TimesSent = 0
                                            }
                                        End SyncLock
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' Webhook failures go only to the transaction log, and only when that
                            ' log is enabled. No numbered system error is latched.
                            If FENREVELLogs.m_LogTransactionsAlarmNotification Then
                                FENREVELLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " *** Webhook Send Exception: " & ex.Message)
                            End If
                        End Try
                    End If
                End SyncLock
            End If

            ' Remove the other states from the webhook sent table and record the current state.
            SyncLock m_HashTableWebhookSent
                ' Runs for every report: entries for the other three states are removed and the
                ' current state is recorded, so re-entering a state posts again.
                If ActiveNotAcked = False Then m_HashTableWebhookSent.Remove("ActiveNotAcked_" & CheckAlarmID)
                If ActiveAcked = False Then m_HashTableWebhookSent.Remove("ActiveAcked_" & CheckAlarmID)
                If NotActiveNotAcked = False Then m_HashTableWebhookSent.Remove("NotActiveNotAcked_" & CheckAlarmID)
                If NotActiveAcked = False Then m_HashTableWebhookSent.Remove("NotActiveAcked_" & CheckAlarmID)
                If AlarmINDex <> "" Then
                    m_HashTableWebhookSent(AlarmINDex) = AlarmDateTime
                End If
            End SyncLock

            ' Remove from resend queue if the alarm is no longer active and unacknowledged
            If ActiveNotAcked = False Then
                ' An alarm that has been acknowledged or cleared is no longer resent.
                SyncLock m_HashTableWebhookResend
                    m_HashTableWebhookResend.Remove(CheckAlarmID)
                End SyncLock
            End If

            ' Voice gate, identical to SMS: include flag, startup delay, license and throttle,
            ' then the first-or-changed comment test. Error 21 latches a missing destination
            ' number.
            If m_VoiceAlarms = True And SendAlarmMessage = True Then
                If DelayForAlarmLoggingAndNotification < 1 Then
                    DoVoiceThisAlarm = True
                ElseIf Date.UtcNow > DateRuntimeStarted.AddSeconds(DelayForAlarmLoggingAndNotification) = True Then
                    DoVoiceThisAlarm = True
                End If

                If (FENREVELLicense.AlarmNET_License = False) And (FENREVELLicense.WebAlarm_License = False) Then
                    DoVoiceThisAlarm = False
                End If

                If DoVoiceThisAlarm = True Then
                    If m_VoiceDisableSendingMultipleVoice = True Then
                        If (m_LastVoiceTime > Date.UtcNow.AddMinutes(-m_VoiceDisableSendingTimePeriodMinutes)) Then
                            DoVoiceThisAlarm = False
                        End If
                    End If
                End If

                If DoVoiceThisAlarm = True Then
                    SendNotification = False
                    SyncLock m_HashTableVoiceComments
                        If m_HashTableVoiceComments.ContainsKey(AlarmINDex) Then
                            If Comment <> CStr(m_HashTableVoiceComments.Item(AlarmINDex)) Then
                                SendNotification = True
                                m_HashTableVoiceComments(AlarmINDex) = Comment
                            End If
                        Else
                            SendNotification = True
                            m_HashTableVoiceComments.Add(AlarmINDex, Comment)
                        End If
                    End SyncLock

                    SyncLock m_HashTableVoiceSent
                        If m_HashTableVoiceSent.ContainsKey(AlarmINDex) = False Or SendNotification = True Then
                            If VoiceToNumberToUse = "" Then
                                If m_SystemError21 = False Then
                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "AddAlarm", 21, "The To Voice Number is not set", False, False, "", New StackFrame(0, True))
                                    m_SystemError21 = True
                                End If
                            Else
                                If m_SystemError21 = True Then
                                    m_SystemError21 = False
                                    FENREVELLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 21, "The To Voice Number is set", False, False, "")
                                End If
                                m_LastVoiceTime = Date.UtcNow

                                ' The spoken text joins fields with " . " and uses "is" labels.
                                ' Some fields are added only in certain states.
                                Dim Message As String = ""

                                If m_VoiceIncludeAlarmID = True Then
                                    If m_VoiceIncludeItemNames = True Then
                                        Message = Message & "Alarm ID is "
                                    End If
                                    Message = Message & AlarmID & " . "
                                End If

                                If m_VoiceIncludeAlarmType = True Then
                                    If m_VoiceIncludeItemNames = True Then
                                        Message = Message & "Alarm Type is "
                                    End If
                                    Message = Message & AlarmType & " . "
                                End If

                                If m_VoiceIncludeAlarmGroup = True Then
                                    If m_VoiceIncludeItemNames = True Then
                                        Message = Message & "Alarm Group is "
                                    End If
                                    Message = Message & Group & " . "
                                End If

                                If m_VoiceIncludeAlarmPriority = True Then
                                    If m_VoiceIncludeItemNames = True Then
                                        Message = Message & "Alarm Priority is "
                                    End If
                                    Message = Message & Priority.ToString("0") & " . "
                                End If

                                If m_VoiceIncludeAlarmText = True Then
                                    If m_VoiceIncludeItemNames = True Then
                                        Message = Message & "Alarm Text is "
                                    End If
                                    Message = Message & AlarmText & " . "
                                End If

                                If m_VoiceIncludeAlarmActiveStatus = True Then
                                    If m_VoiceIncludeItemNames = True Then
                                        Message = Message & "Alarm is "
                                    End If
                                    If Active = True Then
                                        Message = Message & "Active . "
                                    Else
                                        Message = Message & "Not Active . "
                                    End If
                                End If

                                If m_VoiceIncludeAlarmAcknowledgedStatus = True Then
                                    If Acked = True Then
                                        Message = Message & "Alarm Is Acknowledged . "
                                    Else
                                        Message = Message & "Alarm Is Not Acknowledged . "
                                    End If
                                End If

                                If m_VoiceIncludeTimeDelay = True Then
                                    If m_VoiceIncludeItemNames = True Then
                                        Message = Message & "Time Delay is "
                                    End If
                                    Message = Message & DelayTime.ToString("0") & " . "
                                End If

                                If m_VoiceIncludeAlarmValue = True Then
                                    If m_VoiceIncludeItemNames = True Then
                                        Message = Message & "Alarm Value is "
                                    End If
                                    Dim ConvertedAlarmValue As String

                                    ' When neither format works, voice uses the word unknown
                                    ' instead of the question mark that email and SMS use.
                                    Try
                                        ConvertedAlarmValue = AlarmValue.ToString(m_VoiceAlarmValueFormat)
                                    Catch ex As Exception
                                        Try
                                            ConvertedAlarmValue = AlarmValue.ToString
                                        Catch
                                            ConvertedAlarmValue = "unknown"
                                        End Try
                                    End Try
                                    Message = Message & ConvertedAlarmValue & " . "
                                End If

                                ' The cleared value and time are spoken only for inactive alarms,
                                ' and the acknowledged time only for acknowledged ones. Email and
                                ' SMS print these in any state.
                                If m_VoiceIncludeClearedValue = True And Active = False Then
                                    If m_VoiceIncludeItemNames = True Then
                                        Message = Message & "Cleared Value is "
                                    End If
                                    Dim ConvertedClearedValue As String

                                    Try
                                        ConvertedClearedValue = ClearedValue.ToString(m_VoiceAlarmValueFormat)
                                    Catch ex As Exception
                                        Try
                                            ConvertedClearedValue = ClearedValue.ToString
                                        Catch
                                            ConvertedClearedValue = "unknown"
                                        End Try
                                    End Try
                                    Message = Message & ConvertedClearedValue & " . "
                                End If

                                If m_VoiceIncludeAlarmLimit = True Then
                                    If m_VoiceIncludeItemNames = True Then
                                        Message = Message & "Alarm Limit is "
                                    End If
                                    Dim ConvertedAlarmLimit As String

                                    Try
                                        ConvertedAlarmLimit = AlarmLimit.ToString(m_VoiceAlarmLimitFormat)
                                    Catch ex As Exception
                                        Try
                                            ConvertedAlarmLimit = AlarmLimit.ToString
                                        Catch
                                            ConvertedAlarmLimit = "unknown"
                                        End Try
                                    End Try
                                    Message = Message & ConvertedAlarmLimit & " . "
                                End If

                                If m_VoiceIncludeAlarmTime = True Then
                                    If m_VoiceIncludeItemNames = True Then
                                        Message = Message & "Alarm Time is "
                                    End If
                                    ' Times use the current culture's long date and long time
                                    ' patterns, not a configured format. They are adjusted through
                                    ' AddHoursToDate with m_VoiceDateOffset first.
                                    Message = Message & AddHoursToDate(AlarmDateTime, m_VoiceDateOffset).ToLongDateString & " " & AddHoursToDate(AlarmDateTime, m_VoiceDateOffset).ToLongTimeString & " . "
                                End If

                                If m_VoiceIncludeClearedTime = True And Active = False Then
                                    If m_VoiceIncludeItemNames = True Then
                                        Message = Message & "Cleared Time is "
                                    End If
                                    Message = Message & AddHoursToDate(ClearedDateTime, m_VoiceDateOffset).ToLongDateString & " " & AddHoursToDate(ClearedDateTime, m_VoiceDateOffset).ToLongTimeString & " . "
                                End If

                                If m_VoiceIncludeAcknowledgedTime = True And Acked = True Then
                                    If m_VoiceIncludeItemNames = True Then
                                        Message = Message & "Acknowledged Time is "
                                    End If
                                    Message = Message & AddHoursToDate(AckedDateTime, m_VoiceDateOffset).ToLongDateString & " " & AddHoursToDate(AckedDateTime, m_VoiceDateOffset).ToLongTimeString & " . "
                                End If

                                ' An empty document or comment is skipped even when its include
                                ' flag is set.
                                If Document <> "" Then
                                    If m_VoiceIncludeDocument = True Then
                                        If m_VoiceIncludeItemNames = True Then
                                            Message = Message & "Document is "
                                        End If
                                        Message = Message & Document & " . "
                                    End If
                                End If

                                If Comment <> "" Then
                                    If m_VoiceIncludeComment = True Then
                                        If m_VoiceIncludeItemNames = True Then
                                            Message = Message & "Comment is "
                                        End If
                                        Message = Message & Comment & " ."
                                    End If
                                End If
                                Dim SendResult As String
                                Try
                                    ' DEMO, in any letter case, latches error 22 and skips the
                                    ' call. Otherwise the provider is chosen from m_SMSProvider,
                                    ' the same setting SMS uses, and getVoiceCode() is passed
                                    ' along with the text.
                                    If m_VoiceFromNumber.ToUpper = "DEMO" Then
                                        FENREVELLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "AddAlarm", 22, "Demo mode no longer supported. Sign up for a Twilio or Click Send account", False, False, "", New StackFrame(0, True))
                                        m_SystemError22 = True
                                        If FENREVELLogs.m_LogTransactionsAlarmNotification = True Then
                                            FENREVELLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " AddAlarm: Demo mode no longer supported. Sign up for a Twilio or Click Send account")
                                        End If
                                    Else
                                        If m_SystemError22 = True Then
                                            m_SystemError22 = False
                                            FENREVELLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 22, "Twilio license mode", False, False, "")
                                        End If

                                        localSMSProvider = SetProvider(m_SMSProvider)
                                        SendResult = localSMSProvider.SendVoiceMessage(m_VoiceFromNumber, VoiceToNumberToUse, Message, getVoiceCode())
                                    End If

                                    ' Only the exact string Success counts as delivered. Anything
                                    ' else latches error 23, and a later success clears it.
                                    If SendResult <> "Success" Then
                                        FENREVELLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "AddAlarm", 23, "AddAlarm: Voice: " & SendResult, False, False, "", New StackFrame(0, True))
                                        m_SystemError23 = True
                                        If FENREVELLogs.m_LogTransactionsAlarmNotification = True Then
                                            FENREVELLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " AddAlarm: Voice: " & SendResult)
                                        End If
                                    Else
                                        If m_SystemError23 = True Then
                                            m_SystemError23 = False
                                            FENREVELLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 23, "AddAlarm: Voice: OK", False, False, "")
                                        End If
                                    End If

                                    ' Error 24 covers exceptions raised by the voice call.
                                    ' Finishing this Try without one clears it.
                                    If m_SystemError24 = True Then
                                        m_SystemError24 = False
                                        FENREVELLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 24, "Voice OK", False, False, "")
                                    End If
                                Catch ex As Exception
                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "AddAlarm", 24, "Voice: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                    m_SystemError24 = True
                                    If FENREVELLogs.m_LogTransactionsAlarmNotification = True Then
                                        FENREVELLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " AddAlarm: Voice: Exception: " & ex.Message)
                                    End If
                                End Try


                                ' Same resend queue rule as SMS, storing the spoken text with an
                                ' empty subject.
                                If m_VoiceResend = True Then
                                    SyncLock m_HashTableVoiceResend
                                        If m_VoiceResendIncludeActiveAlarm = True And Active = True And Acked = False _
                                        Or m_VoiceResendIncludeNotActiveAlarm = True And Active = False And Acked = False _
                                        Or m_VoiceResendIncludeActiveAckedAlarm = True And Active = True And Acked = True _
                                        Or m_VoiceResendIncludeNotActiveAckedAlarm = True And Active = False And Acked = True Then
                                            If m_HashTableVoiceResend.ContainsKey(CheckAlarmID) Then
                                                m_HashTableVoiceResend(CheckAlarmID) = New ClassEMail("", Message, Date.UtcNow, Active, Acked)
                                            Else
                                                m_HashTableVoiceResend.Add(CheckAlarmID, New ClassEMail("", Message, Date.UtcNow, Active, Acked))
                                            End If
                                        End If
                                    End SyncLock
                                End If
                            End If
                        End If
                    End SyncLock
                End If
            End If

            ' Voice bookkeeping, the same as SMS and email: record the current state key and drop
            ' the other states' sent and comment entries.
            SyncLock m_HashTableVoiceSent
                SyncLock m_HashTableVoiceComments
                    If m_HashTableVoiceSent.ContainsKey(AlarmINDex) Then
                        m_HashTableVoiceSent(AlarmINDex) = AlarmDateTime
                    Else
                        m_HashTableVoiceSent.Add(AlarmINDex, AlarmDateTime)
                    End If

                    If ActiveNotAcked = False Then
                        If m_HashTableVoiceSent.ContainsKey("ActiveNotAcked_" & CheckAlarmID) Then
                            m_HashTableVoiceSent.Remove("ActiveNotAcked_" & CheckAlarmID)
                        End If
                        If m_HashTableVoiceComments.ContainsKey("ActiveNotAcked_" & CheckAlarmID) Then
                            m_HashTableVoiceComments.Remove("ActiveNotAcked_" & CheckAlarmID)
                        End If
                    End If

                    If ActiveAcked = False Then
                        If m_HashTableVoiceSent.ContainsKey("ActiveAcked_" & CheckAlarmID) Then
                            m_HashTableVoiceSent.Remove("ActiveAcked_" & CheckAlarmID)
                        End If
                        If m_HashTableVoiceComments.ContainsKey("ActiveAcked_" & CheckAlarmID) Then
                            m_HashTableVoiceComments.Remove("ActiveAcked_" & CheckAlarmID)
                        End If
                    End If

                    If NotActiveNotAcked = False Then
                        If m_HashTableVoiceSent.ContainsKey("NotActiveNotAcked_" & CheckAlarmID) Then
                            m_HashTableVoiceSent.Remove("NotActiveNotAcked_" & CheckAlarmID)
                        End If
                        If m_HashTableVoiceComments.ContainsKey("NotActiveNotAcked_" & CheckAlarmID) Then
                            m_HashTableVoiceComments.Remove("NotActiveNotAcked_" & CheckAlarmID)
                        End If
                    End If

                    If NotActiveAcked = False Then
                        If m_HashTableVoiceSent.ContainsKey("NotActiveAcked_" & CheckAlarmID) Then
                            m_HashTableVoiceSent.Remove("NotActiveAcked_" & CheckAlarmID)
                        End If
                        If m_HashTableVoiceComments.ContainsKey("NotActiveAcked_" & CheckAlarmID) Then
                            m_HashTableVoiceComments.Remove("NotActiveAcked_" & CheckAlarmID)
                        End If
                    End If

                End SyncLock
            End SyncLock

            ' A queued voice resend whose current state is no longer included is dropped.
            SyncLock m_HashTableVoiceResend
                If m_HashTableVoiceResend.ContainsKey(CheckAlarmID) Then
                    If m_VoiceResendIncludeActiveAlarm = False And Active = True And Acked = False Then
                        m_HashTableVoiceResend.Remove(CheckAlarmID)
                    End If
                    If m_VoiceResendIncludeNotActiveAlarm = False And Active = False And Acked = False Then
                        m_HashTableVoiceResend.Remove(CheckAlarmID)
                    End If
                    If m_VoiceResendIncludeActiveAckedAlarm = False And Active = True And Acked = True Then
                        m_HashTableVoiceResend.Remove(CheckAlarmID)
                    End If
                    If m_VoiceResendIncludeNotActiveAckedAlarm = False And Active = False And Acked = True Then
                        m_HashTableVoiceResend.Remove(CheckAlarmID)
                    End If
                End If
            End SyncLock
            ' Reaching the end clears the main-exception latch 25 with one OK entry.
            If m_SystemError25 = True Then
                m_SystemError25 = False
                FENREVELLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "AddAlarm", 25, "Main OK", False, False, "")
            End If
        Catch ex As Exception
            ' Any exception not handled by the steps above lands here. Tables already updated stay
            ' updated, and every later step is skipped for this report.
            FENREVELLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "AddAlarm", 25, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemError25 = True
            If FENREVELLogs.m_LogTransactionsAlarmNotification = True Then
                FENREVELLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " AddAlarm: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

End Class
