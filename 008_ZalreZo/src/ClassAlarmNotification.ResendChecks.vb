' Re-sends queued alarm notifications by e-mail, SMS and voice, moving through a rotation of
' recipients. Each Check method locks its own queue and picks entries whose last send time is
' older than the configured delay, or lies in the future. It sends each of those to the next
' "::"-separated recipient group, chosen by NumberOfTimesSent, and drops the entry once every
' group has had it, unless continuous resend is on. E-mail goes either synchronously through the
' Limilabs SMTP client or asynchronously through System.Net.Mail.SmtpClient, whose
' SmtpClient_OnCompleted handler reports the outcome and disposes client and message. Failures and
' recoveries are logged as numbered system errors, and boolean flags limit each recovery entry to
' the first success after a failure; e-mail errors pass through LogEmailError and ClearEmailError,
' which throttle repeats and count the ones not written.
Imports System.Security.Authentication
Imports System.Text

Imports Limilabs.Client.SMTP
Imports Limilabs.Mail
Imports Limilabs.Mail.Headers

Imports Newtonsoft.Json
Imports System.Net.Mail

Partial Public Class ClassAlarmNotification
    Implements System.Runtime.Serialization.ISerializable

#Region "Dynamics"

    ''' <summary>
    ''' Latched failure flags, each named after the system error code it tracks below (8, 9, 10 and
    ''' so on). Each is set when its error is logged and cleared, with a single recovery entry, on
    ''' the next success. Code 16 is handled by LogEmailError and ClearEmailError under
    ''' m_EmailErrorLogLock.
    ''' </summary>
    Private m_SystemError08 As Boolean
    Private m_SystemError09 As Boolean
    Private m_SystemError10 As Boolean
    Private m_SystemError11 As Boolean
    Private m_SystemError12 As Boolean
    Private m_SystemError13 As Boolean
    Private m_SystemError14 As Boolean
    Private m_SystemError16 As Boolean

    ''' <summary>
    ''' Recipient lists for the three resend channels, each made of groups separated by "::". An
    ''' empty value makes the matching Check method return without touching its queue. Within an
    ''' e-mail group, addresses may be separated by ";" or ",".
    ''' </summary>
    Private EMailResendToAddressToUse As String
    Private SMSResendToNumberToUse As String
    Private VoiceResendToNumberToUse As String
    ''' <summary>
    ''' Reassigned from SetProvider(m_SMSProvider) immediately before each SMS batch and each voice
    ''' call below, so sends use the provider setting current at that moment.
    ''' </summary>
    Private localSMSProvider As ClassSMS

    ''' <summary>
    ''' Walks the e-mail resend queue and re-sends each due entry to the next recipient group. An
    ''' entry is due when its OriginalSentTime is more than m_ResendTimeDelay minutes old or lies in
    ''' the future, for example after the clock was set back. With a delay of 5, an entry stamped
    ''' 10:00 UTC is skipped at 10:04 and sent at 10:06. Exceptions not caught by the per-message
    ''' handlers end up in the bottom handler as system error 9.
    ''' </summary>
    Private Sub CheckForResend()
        Dim TimeNow As Date
        Dim CheckTime As Date
        Try

            ' With resend switched off the queue is emptied, so old entries are not sent in a
            ' burst if resend is switched back on later.
            If m_EMailResend = False Then
                If Not m_HashTableEmailResend.Count = 0 Then
                    SyncLock m_HashTableEmailResend
                        m_HashTableEmailResend.Clear()
                    End SyncLock
                End If
                Exit Sub
            End If

            If EMailResendToAddressToUse = "" Then Exit Sub

            ' Read once per pass, so every entry in this pass is tested against, and restamped
            ' with, the same instant.
            TimeNow = Date.UtcNow

            ' The queue stays locked for the whole pass, sends included, so other threads cannot
            ' add or remove entries while it is being enumerated.
            SyncLock m_HashTableEmailResend
                If m_HashTableEmailResend.Count > 0 Then
                    ' Keys to drop are collected here and removed after the loop, because removing
                    ' from a Hashtable during For Each invalidates its enumerator.
                    Dim RemoveItems As New List(Of Object)
                    For Each kvp In m_HashTableEmailResend
                        Dim EMailDetails As ClassEMail = kvp.Value
                        CheckTime = EMailDetails.OriginalSentTime
                        If CheckTime > TimeNow Or CheckTime < TimeNow.AddMinutes(-m_ResendTimeDelay) Then
                            ' Two send paths: the Limilabs client, used synchronously here, or
                            ' System.Net.Mail.SmtpClient, sent asynchronously in the Else branch.
                            If m_AlternateMailConnection = True Then
                                Dim builder As New MailBuilder()
                                Dim TempStr As String = m_EMailFromAddress
                                Dim TestMailAddress As String

                                builder.From.Add(New MailBox(TempStr.Trim))

                                ' NumberOfTimesSent selects the "::" group to use and wraps to 0
                                ' when it has run past the end. With "a@x::b@x;c@x", a new entry
                                ' goes to a@x and is restamped. On its next due pass it goes to
                                ' b@x and c@x, and unless m_EmailResendContinuously is set it is
                                ' then removed because the count reached 2. With continuous resend
                                ' the count wraps and the cycle repeats.
                                Dim splitStr() As String = EMailResendToAddressToUse.Split(New String() {"::"}, StringSplitOptions.RemoveEmptyEntries)

                                If EMailDetails.NumberOfTimesSent >= splitStr.Length Then
                                    EMailDetails.NumberOfTimesSent = 0
                                End If

                                Dim TempStringEMail As String = splitStr(EMailDetails.NumberOfTimesSent)

                                EMailDetails.NumberOfTimesSent += 1
                                ' Removal is only scheduled here; the message for this final group
                                ' is still built and sent below.
                                If m_EmailResendContinuously = False And EMailDetails.NumberOfTimesSent >= splitStr.Length Then
                                    RemoveItems.Add(kvp.Key)
                                Else
                                    EMailDetails.OriginalSentTime = TimeNow
                                End If


                                ' A group may hold several addresses separated by ";" or ",".
                                ' Empty pieces from doubled or trailing separators are skipped,
                                ' and each address is trimmed before being added.
                                Dim TempArray As String() = TempStringEMail.Replace(";", ",").Split(",", StringSplitOptions.None)
                                For Each TestMailAddress In TempArray
                                    If TestMailAddress <> "" Then
                                        builder.To.Add(New MailBox(TestMailAddress.Trim))
                                    End If
                                Next

                                ' m_EMailCCAddress is copied onto every resend, using the same
                                ' separator rules.
                                If m_EMailCCAddress <> "" Then
                                    TempArray = m_EMailCCAddress.Replace(";", ",").Split(",", StringSplitOptions.None)
                                    For Each TestMailAddress In TempArray
                                        If TestMailAddress <> "" Then
                                            builder.Cc.Add(New MailBox(TestMailAddress.Trim))
                                        End If
                                    Next
                                End If

                                builder.Subject = EMailDetails.Subject
                                builder.Text = EMailDetails.Body

                                Dim email As IMail = builder.Create()

                                ' The protocol is picked by precedence: TLS 1.2, then 1.1, then
                                ' 1.0, then the SSL settings. Any SSL or TLS flag opens the
                                ' connection with ConnectSSL; with none set, Connect is used
                                ' without encryption.
                                Using smtp As New Smtp()
                                If m_EMailSSL = True Or m_EmailSSL3 = True Or m_EmailTLS = True Or m_EmailTLS11 = True Or m_EmailTLS12 = True Then
                                    If m_EmailTLS12 = True Then
                                        smtp.SSLConfiguration.EnabledSslProtocols = SslProtocols.Tls12
                                    ElseIf m_EmailTLS11 = True Then
                                        smtp.SSLConfiguration.EnabledSslProtocols = SslProtocols.Tls11
                                    ElseIf m_EmailTLS = True Then
                                        smtp.SSLConfiguration.EnabledSslProtocols = SslProtocols.Tls
                                    ElseIf m_EmailSSL3 = True Then
                                        smtp.SSLConfiguration.EnabledSslProtocols = SslProtocols.None ' SSL 3.0 is refused by current systems; the operating system negotiates the version
                                    ElseIf m_EMailSSL = True Then
                                        smtp.SSLConfiguration.EnabledSslProtocols = SslProtocols.None
                                    End If
                                    smtp.ConnectSSL(EMailOutgoingMailServer, m_EMailOutgoingPortNumber)
                                Else
                                    smtp.SSLConfiguration.EnabledSslProtocols = SslProtocols.None
                                    smtp.Connect(EMailOutgoingMailServer, m_EMailOutgoingPortNumber)
                                End If

                                ' Login happens only when both username and password are
                                ' non-empty; otherwise the message is sent without authentication.
                                If m_EMailUsername <> "" And m_EMailPassword <> "" Then
                                    smtp.UseBestLogin(m_EMailUsername, m_EMailPassword)
                                End If

                                ' A failed send goes to the throttled LogEmailError, and a success
                                ' clears error 16 through ClearEmailError, so one good message
                                ' ends a run of failures. The rotation has already advanced, so a
                                ' failed attempt still counts as a send.
                                Try
                                    smtp.SendMessage(email)
                                    ClearEmailError()
                                Catch ex As Exception
                                    LogEmailError("Send Email Message Exception: " + ex.Message, New StackFrame(0, True))
                                    If OASLogs.m_LogTransactionsAlarmNotification = True Then OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " CheckForResend: SendAsync: Exception: " & ex.Message)
                                End Try
                                ' Connect or login failures are not caught by the inner Try. They
                                ' leave the Using block, which disposes the client, and reach the
                                ' outer handler as error 9, skipping the remaining entries and the
                                ' removals of this pass.
                                smtp.Close()
                                End Using
                            Else

                                ' Same recipient rotation as the Limilabs branch above.
                                Dim splitStr() As String = EMailResendToAddressToUse.Split(New String() {"::"}, StringSplitOptions.RemoveEmptyEntries)

                                If EMailDetails.NumberOfTimesSent >= splitStr.Length Then
                                    EMailDetails.NumberOfTimesSent = 0
                                End If

                                Dim TempStringEMail As String = splitStr(EMailDetails.NumberOfTimesSent)

                                EMailDetails.NumberOfTimesSent += 1
                                If m_EmailResendContinuously = False And EMailDetails.NumberOfTimesSent >= splitStr.Length Then
                                    RemoveItems.Add(kvp.Key)
                                Else
                                    EMailDetails.OriginalSentTime = TimeNow
                                End If

                                ' MailAddressCollection.Add accepts a comma-separated list, so ";"
                                ' is turned into "," and the whole group is added in one call.
                                Dim mailMessage As New MailMessage()
                                mailMessage.From = New System.Net.Mail.MailAddress(m_EMailFromAddress)
                                mailMessage.To.Add(TempStringEMail.Replace(";", ","))
                                If m_EMailCCAddress <> "" Then
                                    mailMessage.CC.Add(m_EMailCCAddress.Replace(";", ","))
                                End If

                                mailMessage.Subject = EMailDetails.Subject
                                mailMessage.Body = EMailDetails.Body

                                Dim smtpClient As New SmtpClient(EMailOutgoingMailServer)

                                ' Any of the SSL or TLS flags turns on EnableSsl; no specific
                                ' protocol version is set on this path.
                                smtpClient.EnableSsl = m_EMailSSL Or m_EmailSSL3 Or m_EmailTLS Or m_EmailTLS11 Or m_EmailTLS12

                                smtpClient.Port = m_EMailOutgoingPortNumber

                                ' Credentials here depend on m_EMailUseCredentials, not on whether
                                ' the username and password are filled in as on the other path.
                                If m_EMailUseCredentials = True Then
                                    smtpClient.Credentials = New System.Net.NetworkCredential(m_EMailUsername, m_EMailPassword)

                                End If
                                ' The message itself is passed as the user state, so
                                ' SmtpClient_OnCompleted can read its body for logging and dispose
                                ' it.
                                Dim userstateObject As Object
                                userstateObject = mailMessage

                                ' A new SmtpClient is created for each message with the handler
                                ' attached; the handler disposes both client and message when the
                                ' send finishes.
                                AddHandler smtpClient.SendCompleted, AddressOf SmtpClient_OnCompleted
                                Try
                                    smtpClient.SendAsync(mailMessage, userstateObject)
                                    ' Error 8 covers only a SendAsync call that throws at once;
                                    ' the actual delivery outcome arrives later in
                                    ' SmtpClient_OnCompleted.
                                    If m_SystemError08 = True Then
                                        m_SystemError08 = False
                                        OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "Resend", 8, "Send Message Sucess", False, False, "")
                                    End If
                                Catch ex As Exception
                                    OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "Resend", 8, "Send Message Exception: " + ex.Message, False, False, "", New StackFrame(0, True))
                                    m_SystemError08 = True
                                    ' The send did not start, so client and message are disposed
                                    ' here rather than in the completion handler.
                                    smtpClient.Dispose()
                                    mailMessage.Dispose()
                                    If OASLogs.m_LogTransactionsAlarmNotification = True Then OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " CheckForResend: SendAsync: Exception: " & ex.Message)
                                End Try
                            End If
                        End If
                    Next

                    ' Entries whose last group was just used leave the queue; with continuous
                    ' resend nothing is added to RemoveItems.
                    If RemoveItems.Count > 0 Then
                        For Each TestKey As String In RemoveItems
                            m_HashTableEmailResend.Remove(TestKey)
                        Next
                    End If
                End If
            End SyncLock

            ' Reached only when the pass finished without an exception, so it logs the recovery of
            ' error 9 once.
            If m_SystemError09 = True Then
                m_SystemError09 = False
                OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "Resend", 9, "Resend OK", False, False, "")
            End If
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "Resend", 9, "Resend Main Exception: " + ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemError09 = True
        End Try
    End Sub

    ''' <summary>
    ''' Throttles e-mail error 16. The first error after a success is always logged. Later ones are
    ''' logged only when EmailErrorLogIntervalSeconds have passed since the last logged one, or when
    ''' the clock has moved backwards; the rest are counted in m_EmailErrorsSuppressed. With a
    ''' 60-second interval, errors at 0, 10 and 30 s log only the first; an error at 65 s is logged
    ''' with "2 more E-Mail errors" appended and resets the counter.
    ''' </summary>
    Private Sub LogEmailError(Message As String, localStackFrame As Diagnostics.StackFrame)
        ' The lock matters because SmtpClient_OnCompleted may call this on a different thread from
        ' the resend pass.
        SyncLock m_EmailErrorLogLock
            Dim lOASTime As Date = Date.UtcNow
            If (Not m_SystemError16) Or (lOASTime < m_LastEmailErrorLogTime) Or (lOASTime >= m_LastEmailErrorLogTime.AddSeconds(EmailErrorLogIntervalSeconds)) Then
                If m_EmailErrorsSuppressed > 0 Then
                    Message = Message & vbCrLf & m_EmailErrorsSuppressed.ToString & " more E-Mail errors since the last entry were not logged"
                End If
                OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, ("Email"), 16, Message, False, False, "", localStackFrame)
                m_LastEmailErrorLogTime = lOASTime
                m_EmailErrorsSuppressed = 0
            Else
                m_EmailErrorsSuppressed += 1
            End If
            ' The flag is set whether or not this error was written, so ClearEmailError knows a
            ' failure is outstanding.
            m_SystemError16 = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes a single "OK" entry for error 16 only while an error is outstanding, including the
    ''' count of errors the throttle held back, then resets the counter. Repeated successes log
    ''' nothing.
    ''' </summary>
    Private Sub ClearEmailError()
        SyncLock m_EmailErrorLogLock
            If m_SystemError16 Then
                m_SystemError16 = False
                Dim Message As String = "Send Email Message OK"
                If m_EmailErrorsSuppressed > 0 Then
                    Message = Message & " (" & m_EmailErrorsSuppressed.ToString & " more E-Mail errors since the last entry were not logged)"
                End If
                m_EmailErrorsSuppressed = 0
                OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, ("Email"), 16, Message, False, False, "")
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Completion handler for the asynchronous sends. Cancellation and errors go to the throttled
    ''' LogEmailError together with the message body and group name, and a clean completion calls
    ''' ClearEmailError. The Finally block disposes the sending client and the UserState message in
    ''' every case, including the early Exit Sub on cancellation.
    ''' </summary>
    Private Sub SmtpClient_OnCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Try
            Dim TempMailMessage As MailMessage = e.UserState
            Dim localSubject As String = TempMailMessage.Subject
            Dim localBody As String = TempMailMessage.Body

            If e.Cancelled Then
                LogEmailError("SmtpClient_OnCompleted: E-Mail Cancelled " & localBody & " Notification Group: " & m_Name, New StackFrame(0, True))
                If OASLogs.m_LogTransactionsAlarmNotification = True Then OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " SmtpClient_OnCompleted: E-Mail Cancelled " & localBody & " Notification Group: " & m_Name)
                Exit Sub
            End If

            If e.Error IsNot Nothing Then
                Dim localInnerMessage As String = ""
                ' InnerException may be Nothing; the resulting exception is swallowed,
                ' localInnerMessage stays "" and the shorter log text is used.
                Try
                    localInnerMessage = e.Error.InnerException.Message
                Catch exp As Exception

                End Try

                If localInnerMessage = "" Then
                    LogEmailError("ClassAlarmNotification: SmtpClient_OnCompleted: E-Mail Error: " & vbCrLf & localBody & " Notification Group: " & m_Name & " Error: " & e.Error.Message, New StackFrame(0, True))
                Else
                    LogEmailError("ClassAlarmNotification: SmtpClient_OnCompleted: E-Mail Error: " & vbCrLf & localBody & " Notification Group: " & m_Name & " Error: " & e.Error.Message & " Inner Exception: " & localInnerMessage, New StackFrame(0, True))
                End If

                If OASLogs.m_LogTransactionsAlarmNotification = True Then
                    If localInnerMessage = "" Then
                        OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " SmtpClient_OnCompleted: E-Mail Error: " & vbCrLf & localBody & " Notification Group: " & m_Name & " Error: " & e.Error.Message & " Inner Exception was blank")
                    Else
                        OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " SmtpClient_OnCompleted: E-Mail Error: " & vbCrLf & localBody & " Notification Group: " & m_Name & " Error: " & e.Error.Message & " Inner Exception: " & localInnerMessage)
                    End If
                End If
            Else
                ClearEmailError()
            End If
        Catch ex As Exception
            LogEmailError("SmtpClient_OnCompleted: Main Exception: " & ex.Message, New StackFrame(0, True))
            If OASLogs.m_LogTransactionsAlarmNotification = True Then OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " SmtpClient_OnCompleted: Main Exception: " & ex.Message)
        Finally
            Dim TempSmtpClient As SmtpClient = TryCast(sender, SmtpClient)
            If TempSmtpClient IsNot Nothing Then TempSmtpClient.Dispose()
            Dim TempDisposeMessage As MailMessage = TryCast(e.UserState, MailMessage)
            If TempDisposeMessage IsNot Nothing Then TempDisposeMessage.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' SMS counterpart of CheckForResend, with its own queue, m_SMSResendTimeDelay and
    ''' m_SMSResendContinuously. Each due entry's body is cut into parts of at most 160 characters,
    ''' and every part is sent to one number picked by the same "::" rotation. An exception in one
    ''' entry is logged as error 11 and the loop goes on with the remaining entries.
    ''' </summary>
    Private Sub CheckForSMSResend()
        Dim TimeNow As Date
        Dim CheckTime As Date
        Try
            If m_SMSResend = False Then
                If Not m_HashTableSMSResend.Count = 0 Then
                    SyncLock m_HashTableSMSResend
                        m_HashTableSMSResend.Clear()
                    End SyncLock
                End If
                Exit Sub
            End If

            If SMSResendToNumberToUse = "" Then Exit Sub

            TimeNow = Date.UtcNow

            SyncLock m_HashTableSMSResend
                If m_HashTableSMSResend.Count > 0 Then
                    Dim RemoveItems As New List(Of Object)
                    For Each kvp In m_HashTableSMSResend
                        Dim EMailDetails As ClassEMail = kvp.Value
                        CheckTime = EMailDetails.OriginalSentTime
                        If CheckTime > TimeNow Or CheckTime < TimeNow.AddMinutes(-m_SMSResendTimeDelay) Then
                            Try
                                Dim SMSStatus As String = ""
                                Dim TempBody As String = EMailDetails.Body

                                ' "DEMO" as the from-number, in any letter case, only logs that
                                ' demo mode is unsupported and then a cleared entry for the same
                                ' code 1. The entry is neither advanced nor removed, so it stays
                                ' due on every pass.
                                If m_SMSFromNumber.ToUpper = "DEMO" Then
                                    OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "Demo", 1, "Demo mode no longer supported. Sign up for a Twilio or Click Send account", False, False, "", New StackFrame(0, True))
                                    OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "Demo", 1, "", False, False, "")
                                    If OASLogs.m_LogTransactionsAlarmNotification = True Then OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " AddAlarm: Demo mode no longer supported. Sign up for a Twilio or Click Send account")
                                Else
                                    Dim SplitMessages As New List(Of Object)
                                    ' lastSpaceLen holds the builder length before the current
                                    ' character, so lastSpacePos is the builder index of the
                                    ' latest space. At 160 characters the builder is cut at that
                                    ' space, which is dropped, and the text after it carries over;
                                    ' without a space past index 0 all 160 characters form one
                                    ' part. For example, 200 characters with the last space at
                                    ' index 150 give a 150-character part, carry 9 characters, and
                                    ' end with a 49-character part.
                                    Dim SingleMessageMaxLength As Integer = 160

                                    If TempBody.Length > SingleMessageMaxLength Then
                                        Dim TempStrBuilder As New StringBuilder

                                        Dim lastSpacePos As Integer = -1
                                        Dim lastSpaceLen As Integer = 0

                                        For i = 0 To TempBody.Length - 1
                                            Dim TestChar As Char = TempBody(i)
                                            If TestChar = " " Then
                                                lastSpacePos = lastSpaceLen
                                            End If

                                            lastSpaceLen += 1

                                            TempStrBuilder.Append(TestChar)
                                            If TempStrBuilder.Length >= SingleMessageMaxLength Then
                                                If lastSpacePos > 0 Then
                                                    Dim TempMessage As String = TempStrBuilder.ToString.Substring(0, lastSpacePos)
                                                    SplitMessages.Add(TempMessage)
                                                    Dim TempStr As String = TempStrBuilder.ToString.Substring(lastSpacePos + 1)
                                                    TempStrBuilder = New StringBuilder
                                                    TempStrBuilder.Append(TempStr)

                                                Else
                                                    SplitMessages.Add(TempStrBuilder.ToString)
                                                    TempStrBuilder = New StringBuilder
                                                End If
                                                lastSpaceLen = TempStrBuilder.Length
                                                lastSpacePos = -1
                                            End If
                                        Next
                                        ' Whatever remains after the last cut becomes the final
                                        ' part; a body of 160 characters or fewer skips splitting
                                        ' and is sent as a single part.
                                        If TempStrBuilder.Length > 0 Then
                                            SplitMessages.Add(TempStrBuilder.ToString)
                                        End If
                                    Else
                                        SplitMessages.Add(TempBody)
                                    End If

                                    ' The rotation advances before the provider is contacted, so a
                                    ' failed send still uses up this number.
                                    Dim splitStr() As String = SMSResendToNumberToUse.Split(New String() {"::"}, StringSplitOptions.RemoveEmptyEntries)

                                    If EMailDetails.NumberOfTimesSent >= splitStr.Length Then
                                        EMailDetails.NumberOfTimesSent = 0
                                    End If

                                    Dim TempResendNumberToUse As String = splitStr(EMailDetails.NumberOfTimesSent)

                                    EMailDetails.NumberOfTimesSent += 1
                                    If m_SMSResendContinuously = False And EMailDetails.NumberOfTimesSent >= splitStr.Length Then
                                        RemoveItems.Add(kvp.Key)
                                    Else
                                        EMailDetails.OriginalSentTime = TimeNow
                                    End If

                                    localSMSProvider = SetProvider(m_SMSProvider)

                                    For Each tempBodySingle As String In SplitMessages
                                        If OASLogs.m_LogTransactionsAlarmNotification = True Then
                                            OASLogs.LogTransaction("ClassAlarmNotification: " & m_Name & " SMS Message to Send: " & tempBodySingle & vbCrLf & "Send to: " & TempResendNumberToUse)
                                        End If
                                        SMSStatus = localSMSProvider.SendSMSMessage(m_SMSFromNumber, TempResendNumberToUse, tempBodySingle)
                                        ' Each part is a separate provider call. A status other
                                        ' than "Success" on one part is logged as error 10, and
                                        ' the following parts are still sent.
                                        If Not SMSStatus = "Success" Then
                                            If OASLogs.m_LogTransactionsAlarmNotification = True Then OASLogs.LogTransaction("ClassAlarmNotification: " & m_Name & " *** SMS Message Send Failure: Result: " & SMSStatus & vbCrLf & "Send to: " & TempResendNumberToUse)
                                            OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "SMSResend", 10, "Resend Error " & SMSStatus, False, False, "", New StackFrame(0, True))
                                            m_SystemError10 = True
                                            If OASLogs.m_LogTransactionsAlarmNotification = True Then OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " CheckForSMSResend: SMS: " & SMSStatus)
                                        Else
                                            If m_SystemError10 = True Then
                                                m_SystemError10 = False
                                                OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "SMSResend", 10, "Resend Success", False, False, "")
                                            End If
                                        End If
                                    Next
                                End If

                                ' Error 11 clears after any entry processed without an exception,
                                ' even when a part failed with error 10, because those failures
                                ' come back as a status string rather than an exception.
                                If m_SystemError11 = True Then
                                    m_SystemError11 = False
                                    OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "SMSResend", 11, "SMS Message Send OK", False, False, "")
                                End If

                            Catch ex As Exception
                                If OASLogs.m_LogTransactionsAlarmNotification = True Then OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " *** SMS Message Send Exception: " & ex.Message)
                                OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "SMSResend", 11, "SMS Message Send Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                m_SystemError11 = True
                            End Try
                        End If
                    Next
                    ' Removal after enumeration, for the same reason as in the e-mail pass.
                    If RemoveItems.Count > 0 Then
                        For Each TestKey As String In RemoveItems
                            m_HashTableSMSResend.Remove(TestKey)
                        Next
                    End If
                End If
            End SyncLock
        Catch ex As Exception


        End Try

    End Sub

    ''' <summary>
    ''' Voice counterpart, using m_HashTableVoiceResend, m_VoiceResendTimeDelay and
    ''' m_VoiceResendContinuously. Each due entry's whole body goes in one SendVoiceMessage call,
    ''' together with getVoiceCode(), to the next number in the "::" rotation. Error 12 marks the
    ''' demo from-number, 13 a result other than "Success", and 14 an exception within an entry.
    ''' Exceptions outside the per-entry handler are discarded by the empty Catch at the end.
    ''' </summary>
    Private Sub CheckForVoiceResend()
        Dim TimeNow As Date
        Dim CheckTime As Date
        Dim TempBody As String
        Dim Result As String
        Try
            If m_VoiceResend = False Then
                If Not m_HashTableVoiceResend.Count = 0 Then
                    SyncLock m_HashTableVoiceResend
                        m_HashTableVoiceResend.Clear()
                    End SyncLock
                End If
                Exit Sub
            End If

            If VoiceResendToNumberToUse = "" Then Exit Sub

            TimeNow = Date.UtcNow

            SyncLock m_HashTableVoiceResend
                If m_HashTableVoiceResend.Count > 0 Then
                    Dim RemoveItems As New List(Of Object)
                    For Each kvp In m_HashTableVoiceResend
                        Dim EMailDetails As ClassEMail = kvp.Value
                        CheckTime = EMailDetails.OriginalSentTime
                        If CheckTime > TimeNow Or CheckTime < TimeNow.AddMinutes(-m_VoiceResendTimeDelay) Then

                            Try
                                TempBody = EMailDetails.Body

                                ' Unlike the SMS path, demo mode here keeps error 12 latched until
                                ' a send with a real from-number clears it.
                                If m_VoiceFromNumber.ToUpper = "DEMO" Then
                                    OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "VoiceResend", 12, "Demo mode no longer supported. Sign up for a Twilio or Click Send account", False, False, "", New StackFrame(0, True))
                                    m_SystemError12 = True
                                    If OASLogs.m_LogTransactionsAlarmNotification = True Then OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " AddAlarm: Demo mode no longer supported. Sign up for a Twilio or Click Send account")
                                Else
                                    Dim splitStr As String() = VoiceResendToNumberToUse.Split(New String() {"::"}, StringSplitOptions.RemoveEmptyEntries)

                                    If EMailDetails.NumberOfTimesSent >= splitStr.Length Then
                                        EMailDetails.NumberOfTimesSent = 0
                                    End If

                                    Dim TempResendNumberToUse As String = splitStr(EMailDetails.NumberOfTimesSent)

                                    EMailDetails.NumberOfTimesSent += 1
                                    If m_VoiceResendContinuously = False And EMailDetails.NumberOfTimesSent >= splitStr.Length Then
                                        RemoveItems.Add(kvp.Key)
                                    Else
                                        EMailDetails.OriginalSentTime = TimeNow
                                    End If

                                    ' Reaching this branch means a non-demo from-number is
                                    ' configured, so a pending error 12 is cleared before the
                                    ' call.
                                    If m_SystemError12 = True Then
                                        m_SystemError12 = False
                                        OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "VoiceResend", 12, "Twilio licensed mode", False, False, "")
                                    End If

                                    localSMSProvider = SetProvider(m_SMSProvider)

                                    ' "Success" means the call went through; any other returned
                                    ' string is logged as error 13 text.
                                    Result = localSMSProvider.SendVoiceMessage(m_VoiceFromNumber, TempResendNumberToUse, TempBody, getVoiceCode())
                                End If

                                If Not Result = "Success" Then
                                    OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "VoiceResend", 13, "CheckForVoiceResend: Voice: " & Result, False, False, "", New StackFrame(0, True))
                                    m_SystemError13 = True
                                    If OASLogs.m_LogTransactionsAlarmNotification = True Then OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " CheckForVoiceResend: Voice: " & Result)
                                Else
                                    If m_SystemError13 = True Then
                                        m_SystemError13 = False
                                        OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "VoiceResend", 13, "CheckForVoiceResend: Voice Success", False, False, "")
                                    End If
                                End If

                                ' Error 14 clears after any entry handled without an exception,
                                ' whatever result was checked just above.
                                If m_SystemError14 = True Then
                                    m_SystemError14 = False
                                    OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "VoiceResend", 14, "CheckForVoiceResend: Voice: OK", False, False, "")
                                End If
                            Catch ex As Exception
                                OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "VoiceResend", 14, "CheckForVoiceResend: Voice: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                m_SystemError14 = True
                                If OASLogs.m_LogTransactionsAlarmNotification = True Then OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " CheckForVoiceResend: Voice: Exception: " & ex.Message)
                            End Try
                        End If

                    Next

                    ' Keys are cast to String here, so the voice queue is expected to be keyed by
                    ' strings, as are the other two.
                    If RemoveItems.Count > 0 Then
                        For Each TestKey As String In RemoveItems
                            m_HashTableVoiceResend.Remove(TestKey)
                        Next
                    End If
                End If
            End SyncLock
        Catch : End Try

    End Sub

#End Region

End Class
