' Runs on-demand test sends for one notification group's e-mail, webhook, SMS and voice channels,
' using the group's configured addresses, numbers, credentials and providers. Each test takes its
' recipient from a per-test override field when that field is non-empty, and otherwise from the
' group's normal setting. The e-mail, SMS and voice tests report results only through OASLogs,
' while the webhook test returns a status pair to its caller. The numbered m_SystemError flags
' latch failures. A check logs its error every time it fails, but logs its recovery message only
' once, on the first passing run after a failure.
Option Strict Off
Option Explicit On

Imports System.Net.Mail
Imports System.Runtime.Serialization

Partial Public Class ClassAlarmNotification
    Implements ISerializable

    '*** The serializable fields that are saved between sessions
    Private m_SystemError26 As Boolean
    ''' <summary>
    ''' The flags map one-to-one to the codes 26 to 43 that are passed to OASLogs. A flag is set
    ''' True whenever its check fails. It is cleared, with a single OK log, the next time that same
    ''' check passes. Codes 27 and 28 are shared by the Twilio and ClickSend credential checks in
    ''' TestSMS, and 36 and 37 play the same role in TestVoice.
    ''' </summary>
    Private m_SystemError27 As Boolean
    Private m_SystemError28 As Boolean
    Private m_SystemError29 As Boolean
    Private m_SystemError30 As Boolean
    Private m_SystemError31 As Boolean
    Private m_SystemError32 As Boolean
    Private m_SystemError33 As Boolean
    Private m_SystemError34 As Boolean
    Private m_SystemError35 As Boolean
    Private m_SystemError36 As Boolean
    Private m_SystemError37 As Boolean
    Private m_SystemError38 As Boolean
    Private m_SystemError39 As Boolean
    Private m_SystemError40 As Boolean
    Private m_SystemError41 As Boolean
    Private m_SystemError42 As Boolean
    Private m_SystemError43 As Boolean

    '*** Temporary Varaiables
    Private EMailToAddressToUse As String
    ''' <summary>
    ''' When one of these override fields is non-empty, it replaces the group's configured recipient
    ''' in the matching test. An empty value makes the test fall back to the normal setting.
    ''' </summary>
    Private SMSToNumberToUse As String
    Private VoiceToNumberToUse As String


    '********************************************************************************************
    '*** Test E-Mail
    '********************************************************************************************
    Friend Sub TestEmail()

        ' MessageText is declared outside the Try so the Catch can put it in the error log. If the
        ' failure happens before the text is built, the log carries an empty string.
        Dim MessageText As String = ""
        Try

            Dim Subject As String = "Test EMail from " & OEMSettings.OEM_Short_Product_Name & " - Notification Group: " & m_Name
            MessageText = "Test EMail from " & OEMSettings.OEM_Short_Product_Name & " - Notification Group: " & m_Name
            Dim From As String = m_EMailFromAddress
            Dim SendTo As String

            ' The override address wins whenever it is set. Otherwise the group's configured To
            ' address is used.
            If Not (EMailToAddressToUse = "") Then
                SendTo = EMailToAddressToUse
            Else
                SendTo = EMailToAddress
            End If

            ' There are two sending paths. The alternate path builds and sends the message
            ' synchronously through the Limilabs client. The standard path queues it with
            ' System.Net.Mail's asynchronous send.
            If m_AlternateMailConnection Then

                '*** Alternate method
                '*** Create Message
                Dim oMailBuilder As New Limilabs.Mail.MailBuilder()
                ' The From address is trimmed here. The standard path below passes
                ' m_EMailFromAddress as it is.
                oMailBuilder.From.Add(New Limilabs.Mail.Headers.MailBox(From.Trim))

                '*** Check of SendTo has any commas
                Dim aAddresses() As String = SendTo.Replace(";", ",").Split(",")
                For Each Address In aAddresses
                    If Not (Address = "") Then oMailBuilder.To.Add(New Limilabs.Mail.Headers.MailBox(Address.Trim))
                Next

                ' CC is optional. When it is present, it is split, filtered and trimmed the same
                ' way as the To list.
                If Not (m_EMailCCAddress = "") Then
                    aAddresses = m_EMailCCAddress.Replace(";", ",").Split(",")
                    For Each Address In aAddresses
                        If Not (Address = "") Then oMailBuilder.Cc.Add(New Limilabs.Mail.Headers.MailBox(Address.Trim))
                    Next
                End If

                oMailBuilder.Subject = Subject
                oMailBuilder.Text = MessageText
                ' Create turns the builder's From, To, Cc, subject and text into the message
                ' object that SendMessage needs.
                Dim email = oMailBuilder.Create()

                '*** Send message
                Using SMTPClient As New Limilabs.Client.SMTP.Smtp()

                ' Setting any one of the five security flags selects an encrypted connection. Only
                ' the TLS 1.2 flag pins a protocol version. The other four leave the choice to the
                ' operating system, so m_EmailSSL3 alone, for example, does not force SSL 3.0.
                If m_EMailSSL Or m_EmailSSL3 Or m_EmailTLS Or m_EmailTLS11 Or m_EmailTLS12 Then
                    If m_EmailTLS12 Then
                        SMTPClient.SSLConfiguration.EnabledSslProtocols = Security.Authentication.SslProtocols.Tls12
                    Else
                        '*** Let the operating system negotiate the protocol version
                        SMTPClient.SSLConfiguration.EnabledSslProtocols = Security.Authentication.SslProtocols.None
                    End If

                    ' Server name and port come from the group's settings. A connection failure
                    ' throws into the Catch and sets flag 26.
                    SMTPClient.ConnectSSL(EMailOutgoingMailServer, m_EMailOutgoingPortNumber)

                Else
                    SMTPClient.SSLConfiguration.EnabledSslProtocols = Security.Authentication.SslProtocols.None
                    SMTPClient.Connect(EMailOutgoingMailServer, m_EMailOutgoingPortNumber)

                End If

                ' The client logs in only when the credentials flag is set. UseBestLogin lets the
                ' client pick the login method it uses with the server.
                If m_EMailUseCredentials Then SMTPClient.UseBestLogin(m_EMailUsername, m_EMailPassword)

                ' On this path the send is synchronous, so a rejection by the server surfaces as
                ' an exception here and is logged with code 26.
                SMTPClient.SendMessage(email)
                SMTPClient.Close()
                End Using

            Else
                '*** Standard Method
                '*** Create Message
                Dim SMTPMessage As New MailMessage
                SMTPMessage.From = New MailAddress(m_EMailFromAddress)

                ' MailAddressCollection.Add accepts a comma-separated list. That is why ';' is
                ' converted to ',' and the whole string is handed over in one call.
                SMTPMessage.To.Add(SendTo.Replace(";", ","))
                If Not (m_EMailCCAddress = "") Then SMTPMessage.CC.Add(m_EMailCCAddress.Replace(";", ","))

                SMTPMessage.Subject = Subject
                SMTPMessage.Body = (MessageText)

                '*** Send message
                Dim SMTPClient As New SmtpClient(EMailOutgoingMailServer)
                ' SmtpClient only has an on/off switch for SSL here, so on this path the TLS 1.2
                ' flag has the same effect as any of the other four.
                SMTPClient.EnableSsl = m_EMailSSL Or m_EmailSSL3 Or m_EmailTLS Or m_EmailTLS11 Or m_EmailTLS12
                SMTPClient.Port = m_EMailOutgoingPortNumber
                If m_EMailUseCredentials Then SMTPClient.Credentials = New System.Net.NetworkCredential(m_EMailUsername, m_EMailPassword)

                '*** Replace SendMail (to allow username and password) and to allow sending asynchronously
                Dim userState As Object = SMTPMessage
                ' The completion handler is attached before SendAsync so the outcome of the queued
                ' send is delivered to it. The message itself is passed as userState and comes
                ' back to that handler.
                AddHandler SMTPClient.SendCompleted, AddressOf SmtpClient_OnCompleted
                ' SendAsync returns before delivery finishes. Only exceptions raised while the
                ' message and client are being set up, or while the send is being started, reach
                ' this method's Catch.
                SMTPClient.SendAsync(SMTPMessage, userState)

            End If

            ' This is reached once the message has been sent (alternate path) or queued (standard
            ' path). If the previous test had latched code 26, the OK message is logged once and
            ' the flag is cleared.
            If m_SystemError26 Then
                m_SystemError26 = False
                OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestEmail", 26, "E-Mail Test OK", False, False, "")
            End If

        Catch ex As Exception
            ' Many exceptions have no InnerException. Reading its Message then throws, and the
            ' nested Try swallows that so InnerExceptionError stays "".
            Dim InnerExceptionError As String = ""
            Try
                InnerExceptionError = ex.InnerException.Message
            Catch exi As Exception
                ' ignore errors
            End Try

            ' The two log calls differ only in whether the inner exception text is appended. Both
            ' attach a stack frame for this method.
            If InnerExceptionError = "" Then
                OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestEmail", 26, "E-Mail Error: " & vbNewLine & MessageText & " Notification Group: " & m_Name & " Error: " & ex.Message, False, False, "",
                                                    New System.Diagnostics.StackFrame(0, True))
            Else
                OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestEmail", 26, "E-Mail Error: " & vbNewLine & MessageText & " Notification Group: " & m_Name & " Error: " & ex.Message & " Inner Exception: " & InnerExceptionError, False, False, "",
                                          New System.Diagnostics.StackFrame(0, True))

            End If

            ' Latching the flag means the next successful test logs "E-Mail Test OK" exactly once.
            m_SystemError26 = True

            ' Transaction logging is optional and follows OASLogs' alarm-notification switch. It
            ' records the same details plus a note when the inner exception was blank.
            If OASLogs.m_LogTransactionsAlarmNotification Then

                If InnerExceptionError = "" Then
                    OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestEmail: E-Mail Error: " & vbNewLine & MessageText & " Notification Group: " & m_Name & " Error: " & ex.Message & " Inner Exception was blank")
                Else
                    OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestEmail: E-Mail Error: " & vbNewLine & MessageText & " Notification Group: " & m_Name & " Error: " & ex.Message & " Inner Exception: " & InnerExceptionError)
                End If
            End If
        End Try
    End Sub


    '********************************************************************************************
    '*** Test Webhook
    '***  Fires the configured webhook endpoints for this group with a synthetic
    '***  alarm record. Returns ["Success" / "Error", message].
    '********************************************************************************************
    Friend Function TestWebhook() As String()
        Try
            ' ParseWebhookEndpoints supplies the group's endpoints. An empty list returns the
            ' error pair at once, without building the test alarm.
            Dim endpoints As List(Of ClassWebhook.Endpoint) = ParseWebhookEndpoints()
            If endpoints.Count = 0 Then
                Return New String() {"Error", "No webhook endpoints are configured for this group."}
            End If

            '*** Build a synthetic alarm
            Dim ad As New ClassWebhook.AlarmInfo
            ' A configured webhook title takes priority. Otherwise the title is "Test Alarm — "
            ' plus the group name.
            ad.Title = If(Not m_WebhookTitle = "", m_WebhookTitle, "Test Alarm — " & m_Name)
            ad.Active = True
            ad.AlarmName = m_Name & " (test)"
            ad.State = "Active · Unacknowledged"
            ' Priority, value and limit are fixed sample strings, so every test payload carries
            ' the same figures apart from title, names and time.
            ad.Priority = "1"
            ad.Value = "123.45"
            ad.Limit = "100"
            ad.GroupName = m_Name
            ' The timestamp is local time formatted as month-day-year with a 24-hour clock.
            ad.TimeText = DateTime.Now.ToString("MM-dd-yyyy HH:mm:ss")
            ad.AlarmText = "This is a test alarm notification from " & OEMSettings.OEM_Short_Product_Name & "."

            Dim okCount As Integer = 0
            Dim failCount As Integer = 0
            Dim sb As New System.Text.StringBuilder
            For Each ep As ClassWebhook.Endpoint In endpoints
                ' Null and disabled endpoints are skipped and counted in neither tally. This is
                ' how "none enabled" can be told apart from "all failed" below.
                If ep Is Nothing OrElse Not ep.Enabled Then Continue For
                ' Each result line is labelled with the endpoint's label, or with its URL when the
                ' label is empty.
                Dim label As String = If(String.IsNullOrEmpty(ep.Label), ep.Url, ep.Label)
                ' ClassWebhook.Test reports through its return value. A null or empty string means
                ' success, and anything else is error text that is shown to the user as it is.
                Dim err As String = ClassWebhook.Test(ep, ad)
                If String.IsNullOrEmpty(err) Then
                    okCount += 1
                    sb.AppendLine(label & ": OK")
                Else
                    failCount += 1
                    sb.AppendLine(label & ": " & err)
                End If
            Next

            ' Both counters are zero only when every endpoint was skipped. That case gets its own
            ' error message.
            If okCount = 0 AndAlso failCount = 0 Then
                Return New String() {"Error", "No enabled webhook endpoints to test."}
            End If

            ' For example, 2 successes and 1 failure give "2 of 3 endpoint(s) succeeded." followed
            ' by one line per endpoint. TrimEnd removes the line break left by the last
            ' AppendLine.
            Dim summary As String = okCount.ToString & " of " & (okCount + failCount).ToString &
                                    " endpoint(s) succeeded." & vbNewLine & sb.ToString.TrimEnd
            ' A single failure makes the status "Error" even if other endpoints succeeded.
            If failCount > 0 Then
                Return New String() {"Error", summary}
            Else
                Return New String() {"Success", summary}
            End If

        Catch ex As Exception
            ' Any exception is converted into the same two-element result, so callers always
            ' receive a status and a message.
            Return New String() {"Error", "Error testing webhook: " & ex.Message}
        End Try
    End Function

    '********************************************************************************************
    '*** Test SMS
    '********************************************************************************************
    Friend Sub TestSMS()

        ' These locals sit outside both Try blocks. The outer Catch (code 34) covers choosing the
        ' recipient, and the inner Catch (code 33) covers validation and sending.
        Dim MessageText As String
        Dim SendTo As String
        Dim ReturnValue As String
        Try
            '*** Set the SendTo number
            If Not (SMSToNumberToUse = "") Then
                SendTo = SMSToNumberToUse
            Else
                SendTo = SMSToNumber
            End If

            MessageText = "Test SMS from " & OEMSettings.OEM_Short_Product_Name & " - Notification Group: " & m_Name

            Try
                ' ToUpper makes the DEMO test case-insensitive, so "demo" also matches. In this
                ' branch the provider credential and From-number checks are all skipped, and code
                ' 3 is logged instead.
                If m_SMSFromNumber.ToUpper = "DEMO" Then
                    Dim st = New StackFrame(0, True)
                    OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "DEMO", 3, "TestSMS: Demo mode no longer supported. Sign up for a Twilio or Click Send account", False, False, "", st)
                    OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "DEMO", 3, "TestSMS", False, False, "")

                    If OASLogs.m_LogTransactionsAlarmNotification Then
                        OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestSMS: Demo mode no longer supported. Sign up for a Twilio or Click Send account")
                    End If

                Else

                    '*** Check the From number is not blank
                    If m_SMSProvider = ClassOASProperties.NotificationProviderTypes.Twilio And m_SMSAccountSID = "" Then
                        ' Each failed check logs with a stack frame, latches its flag and exits
                        ' the Sub. That skips the later checks, the send, and the OK logs for
                        ' codes 33 and 34 on this run.
                        Dim st = New StackFrame(0, True)
                        OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestSMS", 27, "SMS Account SID is blank", False, False, "", st)
                        ' Code 27 is also used by the ClickSend username check below, so it means
                        ' "account identifier missing" for either provider.
                        m_SystemError27 = True
                        If OASLogs.m_LogTransactionsAlarmNotification Then
                            OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestSMS: SMS Account SID is blank")
                        End If
                        ' Exit Sub inside the Try leaves the method immediately. Neither Catch
                        ' runs, and nothing after this point executes.
                        Exit Sub
                    Else
                        If m_SystemError27 Then
                            m_SystemError27 = False
                            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 27, "SMS Account OK", False, False, "")
                        End If
                    End If

                    ' Twilio also needs its authentication token. A blank token is reported under
                    ' code 28.
                    If m_SMSProvider = ClassOASProperties.NotificationProviderTypes.Twilio And m_SMSAuthenticationToken = "" Then
                        Dim st = New StackFrame(0, True)
                        OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestSMS", 28, "SMS Authentication Token is blank", False, False, "", st)
                        m_SystemError28 = True
                        If OASLogs.m_LogTransactionsAlarmNotification Then
                            OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestSMS: SMS Authentication Token is blank")
                        End If
                        Exit Sub
                    Else
                        If m_SystemError28 Then
                            m_SystemError28 = False
                            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 28, "SMS Account OK", False, False, "")
                        End If
                    End If

                    ' For ClickSend, the username takes the place of the Twilio SID and reuses
                    ' code 27.
                    If m_SMSProvider = ClassOASProperties.NotificationProviderTypes.ClickSend And m_SMSAccountUserName = "" Then
                        Dim st = New StackFrame(0, True)
                        OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestSMS", 27, "SMS Account Username is blank", False, False, "", st)
                        m_SystemError27 = True
                        If OASLogs.m_LogTransactionsAlarmNotification Then
                            OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestSMS: SMS Account Username is blank")
                        End If
                        Exit Sub

                    Else
                        If m_SystemError27 Then
                            m_SystemError27 = False
                            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 27, "SMS Account OK", False, False, "")
                        End If
                    End If

                    ' The ClickSend API key takes the place of the Twilio token and reuses code
                    ' 28.
                    If m_SMSProvider = ClassOASProperties.NotificationProviderTypes.ClickSend And m_SMSAccountAPIKey = "" Then
                        Dim st = New StackFrame(0, True)
                        OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestSMS", 28, "SMS Account API Key is blank", False, False, "", st)
                        m_SystemError28 = True
                        If OASLogs.m_LogTransactionsAlarmNotification Then
                            OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestSMS: SMS Account API Key is blank")
                        End If
                        Exit Sub

                    Else
                        If m_SystemError28 Then
                            m_SystemError28 = False
                            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 28, "SMS Account OK", False, False, "")
                        End If
                    End If

                    ' A From number is required whatever the provider, so this check also applies
                    ' to providers that are neither Twilio nor ClickSend.
                    If m_SMSFromNumber = "" Then
                        Dim st = New StackFrame(0, True)
                        OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestSMS", 29, "SMS From Number is blank", False, False, "", st)
                        m_SystemError29 = True
                        If OASLogs.m_LogTransactionsAlarmNotification Then
                            OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestSMS: SMS From Number is blank")
                        End If
                        Exit Sub
                    Else
                        If m_SystemError29 Then
                            m_SystemError29 = False
                            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 29, "SMS From Number is set", False, False, "")
                        End If
                    End If
                End If


                '*** Check the SendTo Number is not blank
                If SendTo = "" Then
                    ' The recipient check sits outside the DEMO branch, so it runs whether or not
                    ' DEMO was entered.
                    Dim st = New StackFrame(0, True)
                    OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestSMS", 30, "SMS To Number is blank", False, False, "", st)
                    m_SystemError30 = True
                    If OASLogs.m_LogTransactionsAlarmNotification Then
                        OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestSMS: SMS To Number is blank")
                    End If
                    Exit Sub
                Else
                    If m_SystemError30 Then
                        m_SystemError30 = False
                        OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 30, "SMS To Number is set", False, False, "")
                    End If
                End If

                ' This second DEMO test decides between logging code 31 and actually sending. Only
                ' a non-DEMO From number reaches the provider.
                If m_SMSFromNumber.ToUpper = "DEMO" Then
                    Dim st = New StackFrame(0, True)
                    OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestSMS", 31, "Demo mode no longer supported. Sign up for a Twilio or Click Send account", False, False, "", st)
                    m_SystemError31 = True
                    If OASLogs.m_LogTransactionsAlarmNotification Then
                        OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestSMS: Demo mode no longer supported. Sign up for a Twilio or Click Send account")
                    End If
                Else
                    If m_SystemError31 Then
                        m_SystemError31 = False
                        OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 31, "Twilio license mode", False, False, "")
                    End If
                    '*** Twilio
                    localSMSProvider = SetProvider(m_SMSProvider)
                    ' SetProvider returns the provider object for m_SMSProvider, and it is stored
                    ' in the class-level localSMSProvider, which TestVoice also overwrites. The
                    ' send reports its result through the returned string, and only the exact text
                    ' "Success" counts as sent.
                    ReturnValue = localSMSProvider.SendSMSMessage(m_SMSFromNumber, SendTo, MessageText)

                End If

                '*** Record whether there was a error and then record whether it is still an error or now OK (happens one time only)
                If Not (ReturnValue = "Success") Then
                    ' Any other return value is logged under code 32 together with the provider's
                    ' text, and the flag is latched.
                    Dim st = New StackFrame(0, True)
                    OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestSMS", 32, "Send SMS Message Error: " & ReturnValue, False, False, "", st)
                    m_SystemError32 = True
                    If OASLogs.m_LogTransactionsAlarmNotification Then
                        OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestSMS: Error: " & ReturnValue)
                    End If
                Else
                    ' Code 32's recovery is logged only on the first success after a failed send.
                    If m_SystemError32 Then
                        m_SystemError32 = False
                        OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 32, "Send SMS Success", False, False, "")
                    End If

                End If

                ' Getting here means validation and sending raised no exception, so a latched code
                ' 33 is cleared once.
                If m_SystemError33 Then
                    m_SystemError33 = False
                    OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 33, "SMS OK", False, False, "")
                End If

            Catch ex As Exception
                ' The inner Catch logs code 33 and then lets execution continue past this Try. The
                ' outer OK check for code 34 still runs after a send exception.
                Dim st = New StackFrame(0, True)
                OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestSMS", 33, "SMS Exception: " & ex.Message, False, False, "", st)
                m_SystemError33 = True
                If OASLogs.m_LogTransactionsAlarmNotification Then
                    OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestSMS: Exception: " & ex.Message)
                End If
            End Try


            ' Code 34 tracks failures outside the inner Try. It is cleared once on any run that
            ' reaches this point.
            If m_SystemError34 Then
                m_SystemError34 = False
                OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestSMS", 34, "Main OK", False, False, "")
            End If

        Catch ex As Exception
            ' This outer handler only sees exceptions raised while choosing the recipient or
            ' building the message text.
            Dim st = New StackFrame(0, True)
            OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestSMS", 34, "Main Exception: " & ex.Message, False, False, "", st)
            m_SystemError34 = True
            If OASLogs.m_LogTransactionsAlarmNotification Then
                OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestSMS: Main Exception: " & ex.Message)
            End If
        End Try


    End Sub

    '********************************************************************************************
    '*** Test Voice
    '********************************************************************************************
    Friend Sub TestVoice()

        ' Same layout as TestSMS. The outer Catch uses code 43 and the inner Catch uses code 42.
        Dim MessageText As String
        Dim SendTo As String
        Dim ReturnValue As String
        Try
            '*** Set the SendTo number
            If Not (VoiceToNumberToUse = "") Then
                ' The voice override number wins when set, and otherwise VoiceToNumber is used.
                SendTo = VoiceToNumberToUse
            Else
                SendTo = VoiceToNumber
            End If

            ' This text is passed to SendVoiceMessage as the message content.
            MessageText = "Test Voice from " & OEMSettings.OEM_Short_Product_Name & " dot net - Notification Group: " & m_Name
            Try

                '*** Check the From number is not blank
                If m_VoiceFromNumber.ToUpper = "DEMO" Then
                    ' Unlike TestSMS, the DEMO test comes first and has its own code, 35. A DEMO
                    ' From number skips every credential and From-number check.
                    Dim st = New StackFrame(0, True)
                    OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestVoice", 35, "Demo mode no longer supported. Sign up for a Twilio or Click Send account", False, False, "", st)
                    m_SystemError35 = True
                    If OASLogs.m_LogTransactionsAlarmNotification Then
                        OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestVoice: Demo mode no longer supported. Sign up for a Twilio or Click Send account")
                    End If
                Else
                    ' A non-DEMO number first clears a latched code 35 and then runs the provider
                    ' checks.
                    If m_SystemError35 Then
                        m_SystemError35 = False
                        OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 35, "Twilio license mode", False, False, "")
                    End If

                    ' Twilio voice needs an account SID. A blank SID is reported under code 36,
                    ' which the ClickSend username check also uses.
                    If m_VoiceProvider = ClassOASProperties.NotificationProviderTypes.Twilio And m_VoiceAccountSID = "" Then
                        Dim st = New StackFrame(0, True)
                        OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestVoice", 36, "Voice Account SID is blank", False, False, "", st)
                        m_SystemError36 = True
                        If OASLogs.m_LogTransactionsAlarmNotification Then
                            OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestVoice: Voice Account SID is blank")
                        End If
                        Exit Sub
                    Else
                        If m_SystemError36 Then
                            m_SystemError36 = False
                            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 36, "Voice Account is OK", False, False, "")
                        End If
                    End If

                    ' The Twilio token is checked under code 37, which is shared with the
                    ' ClickSend API key check.
                    If m_VoiceProvider = ClassOASProperties.NotificationProviderTypes.Twilio And m_VoiceAuthenticationToken = "" Then
                        Dim st = New StackFrame(0, True)
                        OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestVoice", 37, "Voice Authentication Token is blank", False, False, "", st)
                        m_SystemError37 = True
                        If OASLogs.m_LogTransactionsAlarmNotification Then
                            OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestVoice: Voice Authentication Token is blank")
                        End If
                        Exit Sub
                    Else
                        If m_SystemError37 Then
                            m_SystemError37 = False
                            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 37, "Voice Account is OK", False, False, "")
                        End If
                    End If

                    ' For ClickSend, the username takes the SID's place under code 36.
                    If m_VoiceProvider = ClassOASProperties.NotificationProviderTypes.ClickSend And m_VoiceAccountUserName = "" Then
                        Dim st = New StackFrame(0, True)
                        OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestVoice", 36, "Voice Account Username is blank", False, False, "", st)
                        m_SystemError36 = True
                        If OASLogs.m_LogTransactionsAlarmNotification Then
                            OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestVoice: Voice Account Username is blank")
                        End If
                        Exit Sub
                    Else
                        If m_SystemError36 Then
                            m_SystemError36 = False
                            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 36, "Voice Account is OK", False, False, "")
                        End If
                    End If

                    ' The ClickSend API key takes the token's place under code 37.
                    If m_VoiceProvider = ClassOASProperties.NotificationProviderTypes.ClickSend And m_VoiceAccountAPIKey = "" Then
                        Dim st = New StackFrame(0, True)
                        OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestVoice", 37, "Voice Account API Key is blank", False, False, "", st)
                        m_SystemError37 = True
                        If OASLogs.m_LogTransactionsAlarmNotification Then
                            OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestVoice: Voice Account API Key is blank")
                        End If
                        Exit Sub
                    Else
                        If m_SystemError37 Then
                            m_SystemError37 = False
                            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 37, "Voice Account is OK", False, False, "")
                        End If
                    End If

                    ' A From number is required for every provider. A blank one is reported under
                    ' code 38.
                    If m_VoiceFromNumber = "" Then
                        Dim st = New StackFrame(0, True)
                        OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestVoice", 38, "Voice From Number is blank", False, False, "", st)
                        m_SystemError38 = True
                        If OASLogs.m_LogTransactionsAlarmNotification Then
                            OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestVoice: Voice From Number is blank")
                        End If
                        Exit Sub
                    Else
                        If m_SystemError38 Then
                            m_SystemError38 = False
                            OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 38, "Voice From Number is set", False, False, "")
                        End If
                    End If
                End If

                '*** Check the SendTo Number is not blank
                If SendTo = "" Then
                    ' As in TestSMS, the recipient check runs in both the DEMO and the non-DEMO
                    ' branch.
                    Dim st = New StackFrame(0, True)
                    OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestVoice", 39, "Voice To Number is blank", False, False, "", st)
                    m_SystemError39 = True
                    If OASLogs.m_LogTransactionsAlarmNotification Then
                        OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestVoice: Voice To Number is blank")
                    End If
                    Exit Sub

                Else
                    If m_SystemError39 Then
                        m_SystemError39 = False
                        OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 39, "Voice To Number is set", False, False, "")
                    End If
                End If

                ' The second DEMO test logs code 40 instead of sending. Only a non-DEMO number
                ' reaches the provider.
                If m_VoiceFromNumber.ToUpper = "DEMO" Then
                    Dim st = New StackFrame(0, True)
                    OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestVoice", 40, "Demo mode no longer supported. Sign up for a Twilio or Click Send account", False, False, "", st)
                    m_SystemError40 = True
                    If OASLogs.m_LogTransactionsAlarmNotification Then
                        OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestVoice: Demo mode no longer supported. Sign up for a Twilio or Click Send account")
                    End If
                Else
                    If m_SystemError40 Then
                        m_SystemError40 = False
                        OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 40, "Twilio license mode", False, False, "")
                    End If
                    '*** Voice Twilio
                    If m_VoiceProvider = ClassOASProperties.NotificationProviderTypes.ClickSend Then
                        ' ClickSend authenticates with username and API key. Every other provider
                        ' value goes to the Twilio branch and authenticates with SID and token.
                        ' Either object is stored in localSMSProvider, replacing whatever TestSMS
                        ' left there.
                        Dim localVoiceProvider As New ClassClickSend
                        localVoiceProvider.Authenticate(m_VoiceAccountUserName, m_VoiceAccountAPIKey)
                        localSMSProvider = localVoiceProvider
                    Else
                        Dim localVoiceProvider As New ClassTwilio
                        localVoiceProvider.Authenticate(m_VoiceAccountSID, m_VoiceAuthenticationToken)
                        localSMSProvider = localVoiceProvider
                    End If
                    ' The value of getVoiceCode is passed as the fourth argument. As with SMS,
                    ' only the exact return "Success" counts as delivered.
                    ReturnValue = localSMSProvider.SendVoiceMessage(m_VoiceFromNumber, SendTo, MessageText, getVoiceCode())
                End If

                '*** Record whether there was a error and then record whether it is still an error or now OK (happens one time only)
                If Not (ReturnValue = "Success") Then
                    Dim st = New StackFrame(0, True)
                    ' A non-success result is logged under code 41 with the provider's returned
                    ' text, and the flag is latched.
                    OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestVoice", 41, "Error: " & ReturnValue, False, False, "", st)
                    m_SystemError41 = True
                    If OASLogs.m_LogTransactionsAlarmNotification Then
                        OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " Test Voice: Error: " & ReturnValue)
                    End If
                Else
                    If m_SystemError41 Then
                        m_SystemError41 = False
                        OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 41, "Test Voice Sucess", False, False, "")
                    End If

                End If

                ' Reaching this point without an exception clears a latched code 42 once.
                If m_SystemError42 Then
                    m_SystemError42 = False
                    OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 42, "OK", False, False, "")
                End If

            Catch ex As Exception
                ' The inner Catch logs code 42 and lets execution fall through to the outer code
                ' 43 check.
                Dim st = New StackFrame(0, True)
                OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestVoice", 42, "Exception: " & ex.Message, False, False, "", st)
                m_SystemError42 = True
                If OASLogs.m_LogTransactionsAlarmNotification Then
                    OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestVoice: Exception: " & ex.Message)
                End If
            End Try

            ' Code 43 is cleared once on any run that gets past the inner Try.
            If m_SystemError43 Then
                m_SystemError43 = False
                OASLogs.LogSystemError(0, False, "AlarmNotification", m_Name, "TestVoice", 43, "Main OK", False, False, "")
            End If

        Catch ex As Exception
            Dim st = New StackFrame(0, True)
            ' Only exceptions raised while choosing the recipient or building the text reach this
            ' outer handler.
            OASLogs.LogSystemErrorWithStack(0, True, "AlarmNotification", m_Name, "TestVoice", 43, "Main Exception: " & ex.Message, False, False, "", st)
            m_SystemError43 = True
            If OASLogs.m_LogTransactionsAlarmNotification Then
                OASLogs.LogTransaction("*** ClassAlarmNotification: " & m_Name & " TestVoice: Main Exception: " & ex.Message)
            End If
        End Try

    End Sub

End Class
