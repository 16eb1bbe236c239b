' Sends test alarm notifications to a named notification group over e-mail, SMS, voice or webhook,
' and checks the sending number of a group. Each channel follows the same chain. A Secure method
' checks the caller's credentials and then calls a local method. The local method rejects a blank
' name and then either runs the Process method at once or queues the request for another thread
' through queues shared with FENREVELAlarmLog. The Process method makes the single
' AlarmNotifications call. Failures come back as a two-element array: "Error" and a message.
Imports System.Threading

Partial Friend Class OASAlarmNotification
#Region "Test E-Mail"
    ''' <summary>
    ''' Entry point for an e-mail test that carries user credentials. The name and the CallDirectly
    ''' flag pass through unchanged once the user is validated.
    ''' </summary>
    Friend Shared Function SecureTestEMailAlarmNotification(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Name As String, ByVal CallDirectly As Boolean) As String()
        Try
            Dim ErrorMessage As String = ""

            ' Testing a group is gated by the same "AddAlarmNotificationGroup" permission used for
            ' adding one. On refusal, the validator's own message is appended after a blank line,
            ' so the caller sees both the generic and the specific reason.
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddAlarmNotificationGroup", ErrorMessage, False) Then
                Return {"Error", "Invalid Security Access for Adding Alarm Notification Group" & vbCrLf & vbCrLf & ErrorMessage}
            End If

            Return localTestEMailAlarmNotification(Name, CallDirectly)

        Catch ex As Exception
            ' Any exception here, including one escaping the validator or the local call, becomes
            ' a generic error array. The log entry is written only when m_LogErrors is set.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureTestEMailAlarmNotification: Main Exception: " & ex.Message)
            Return {"Error", "Error Testing Alarm Notification Group"}
        End Try
    End Function
    ''' <summary>
    ''' Runs the e-mail test on the calling thread or hands it to the alarm-log queue, and returns
    ''' the resulting status array either way.
    ''' </summary>
    Friend Shared Function localTestEMailAlarmNotification(ByVal Name As String, ByVal CallDirectly As Boolean) As String()
        Try
            ' In Visual Basic, Nothing compares equal to "", so a null name is also rejected here,
            ' before anything is queued.
            If Name = "" Then
                Return {"Error", "Cannot Test Alarm Notification Group, Group Name is Blank"}
            End If

            ' A True CallDirectly or a set m_Stopped runs the test on this thread, skipping the
            ' queue and the wait below. Or evaluates both operands, which is harmless since both
            ' are plain reads.
            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                Return localTestEMailAlarmNotificationProcess(Name)
            End If

            ' A fresh GUID is the correlation key. It travels with the queued item so the response
            ' can be found in m_AlarmDBConfigResponses under the same key.
            Dim AlarmID As String = Guid.NewGuid.ToString

            ' The lock is taken on the queue object itself, so whatever dequeues from it must lock
            ' the same object for the Enqueue to be protected.
            SyncLock FENREVELAlarmLog.m_AlarmDBConfigQueue
                ' The string label names the operation for the consumer, and the group name and
                ' AlarmID ride along as the item's data.
                FENREVELAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localTestEMailAlarmNotification", Name, AlarmID))
            End SyncLock

            ' Polls every 50 ms and returns only once a response keyed by this AlarmID has been
            ' added. The calling thread is blocked for the whole wait.
            Do
                Thread.Sleep(50)
            Loop Until FENREVELAlarmLog.m_AlarmDBConfigResponses.ContainsKey(AlarmID)

            ' The response is read and then removed, so each AlarmID's entry is consumed exactly
            ' once and the dictionary does not keep finished results.
            Dim ResultsObject As ClassNameAndObject = FENREVELAlarmLog.m_AlarmDBConfigResponses(AlarmID)
            FENREVELAlarmLog.m_AlarmDBConfigResponses.Remove(AlarmID)
            Return ResultsObject.Value

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localTestEMailAlarmNotification: Main Exception: " & ex.Message)
            Return New String() {"Error", "Error testing Alarm Notification Group"}
        End Try
    End Function
    ''' <summary>
    ''' Does the real e-mail send. Success means TestEmail returned without throwing, and any
    ''' exception is turned into the generic error array.
    ''' </summary>
    Friend Shared Function localTestEMailAlarmNotificationProcess(ByVal Name As String) As String()
        Dim ErrorDescription As String() = New String() {"Error", ""}
        Try
            AlarmNotifications.TestEmail(Name)
            Return {"Success"}
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localTestEMailAlarmNotification: Main Exception: " & ex.Message)
            Return {"Error", "Error testing Alarm Notification Group"}
        End Try
    End Function
#End Region
#Region "Test SMS"
    ''' <summary>
    ''' SMS counterpart of the e-mail entry point, with the same permission check and error
    ''' wrapping.
    ''' </summary>
    Friend Shared Function SecureTestSMSAlarmNotification(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Name As String, ByVal CallDirectly As Boolean) As String()
        Try
            Dim ErrorMessage As String = ""

            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddAlarmNotificationGroup", ErrorMessage, False) Then
                Return {"Error", "Invalid Security Access for Adding Alarm Notification Group" & vbCrLf & vbCrLf & ErrorMessage}
            End If

            Return localTestSMSAlarmNotification(Name, CallDirectly)

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureTestSMSAlarmNotification: Main Exception: " & ex.Message)
            Return {"Error", "Error Testing Alarm Notification Group"}
        End Try
    End Function
    ''' <summary>
    ''' Same direct-or-queued dispatch as the e-mail test, but it queues under the
    ''' "localTestSMSAlarmNotification" label.
    ''' </summary>
    Friend Shared Function localTestSMSAlarmNotification(ByVal Name As String, ByVal CallDirectly As Boolean) As String()
        Try
            If Name = "" Then
                Return {"Error", "Cannot Test Alarm Notification Group, Group Name is Blank"}
            End If

            ' The direct path applies in the same two cases: the caller asked for it, or m_Stopped
            ' is set.
            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                Return localTestSMSAlarmNotificationProcess(Name)
            End If

            Dim AlarmID As String = Guid.NewGuid.ToString

            SyncLock FENREVELAlarmLog.m_AlarmDBConfigQueue
                FENREVELAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localTestSMSAlarmNotification", Name, AlarmID))
            End SyncLock

            ' Blocks in 50 ms steps until the response for this AlarmID appears, then takes and
            ' removes it.
            Do
                Thread.Sleep(50)
            Loop Until FENREVELAlarmLog.m_AlarmDBConfigResponses.ContainsKey(AlarmID)

            Dim ResultsObject As ClassNameAndObject = FENREVELAlarmLog.m_AlarmDBConfigResponses(AlarmID)
            FENREVELAlarmLog.m_AlarmDBConfigResponses.Remove(AlarmID)
            Return ResultsObject.Value

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localTestSMSAlarmNotification: Main Exception: " & ex.Message)
            Return New String() {"Error", "Error testing Alarm Notification Group"}
        End Try
    End Function
    ''' <summary>
    ''' Success is reported only when TestSMS completes without an exception.
    ''' </summary>
    Friend Shared Function localTestSMSAlarmNotificationProcess(ByVal Name As String) As String()
        Dim ErrorDescription As String() = New String() {"Error", ""}
        Try
            AlarmNotifications.TestSMS(Name)
            Return {"Success"}
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localTestSMSAlarmNotification: Main Exception: " & ex.Message)
            Return {"Error", "Error testing Alarm Notification Group"}
        End Try
    End Function
#End Region
#Region "Test Voice"
    ''' <summary>
    ''' Voice counterpart of the e-mail entry point, gated by the same permission.
    ''' </summary>
    Friend Shared Function SecureTestVoiceAlarmNotification(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Name As String, ByVal CallDirectly As Boolean) As String()
        Try
            Dim ErrorMessage As String = ""

            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddAlarmNotificationGroup", ErrorMessage, False) Then
                Return {"Error", "Invalid Security Access for Adding Alarm Notification Group" & vbCrLf & vbCrLf & ErrorMessage}
            End If

            Return localTestVoiceAlarmNotification(Name, CallDirectly)

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureTestSMSAlarmNotification: Main Exception: " & ex.Message)
            Return {"Error", "Error Testing Alarm Notification Group"}
        End Try
    End Function
    ''' <summary>
    ''' Same direct-or-queued dispatch, queued under the "localTestVoiceAlarmNotification" label.
    ''' </summary>
    Friend Shared Function localTestVoiceAlarmNotification(ByVal Name As String, ByVal CallDirectly As Boolean) As String()
        Try
            If Name = "" Then
                Return {"Error", "Cannot Test Alarm Notification Group, Group Name is Blank"}
            End If

            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                Return localTestVoiceAlarmNotificationProcess(Name)
            End If

            Dim AlarmID As String = Guid.NewGuid.ToString

            SyncLock FENREVELAlarmLog.m_AlarmDBConfigQueue
                FENREVELAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localTestVoiceAlarmNotification", Name, AlarmID))
            End SyncLock

            ' Blocks until the consumer posts a response keyed by this AlarmID.
            Do
                Thread.Sleep(50)
            Loop Until FENREVELAlarmLog.m_AlarmDBConfigResponses.ContainsKey(AlarmID)

            Dim ResultsObject As ClassNameAndObject = FENREVELAlarmLog.m_AlarmDBConfigResponses(AlarmID)
            FENREVELAlarmLog.m_AlarmDBConfigResponses.Remove(AlarmID)
            Return ResultsObject.Value

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localTestVoiceAlarmNotification: Main Exception: " & ex.Message)
            Return New String() {"Error", "Error testing Alarm Notification Group"}
        End Try
    End Function
    ''' <summary>
    ''' Success is reported only when TestVoice completes without an exception.
    ''' </summary>
    Friend Shared Function localTestVoiceAlarmNotificationProcess(ByVal Name As String) As String()
        Dim ErrorDescription As String() = New String() {"Error", ""}
        Try
            AlarmNotifications.TestVoice(Name)
            Return {"Success"}
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localTestVoiceAlarmNotification: Main Exception: " & ex.Message)
            Return {"Error", "Error testing Alarm Notification Group"}
        End Try
    End Function
#End Region
#Region "Test Webhook"
    ''' <summary>
    ''' Webhook counterpart of the e-mail entry point, with the same permission check.
    ''' </summary>
    Friend Shared Function SecureTestWebhookAlarmNotification(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Name As String, ByVal CallDirectly As Boolean) As String()
        Try
            Dim ErrorMessage As String = ""

            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddAlarmNotificationGroup", ErrorMessage, False) Then
                Return {"Error", "Invalid Security Access for Adding Alarm Notification Group" & vbCrLf & vbCrLf & ErrorMessage}
            End If

            Return localTestWebhookAlarmNotification(Name, CallDirectly)

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureTestWebhookAlarmNotification: Main Exception: " & ex.Message)
            Return {"Error", "Error Testing Alarm Notification Group"}
        End Try
    End Function
    ''' <summary>
    ''' Same direct-or-queued dispatch, queued under the "localTestWebhookAlarmNotification" label.
    ''' </summary>
    Friend Shared Function localTestWebhookAlarmNotification(ByVal Name As String, ByVal CallDirectly As Boolean) As String()
        Try
            If Name = "" Then
                Return {"Error", "Cannot Test Alarm Notification Group, Group Name is Blank"}
            End If

            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                Return localTestWebhookAlarmNotificationProcess(Name)
            End If

            Dim AlarmID As String = Guid.NewGuid.ToString

            SyncLock FENREVELAlarmLog.m_AlarmDBConfigQueue
                FENREVELAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localTestWebhookAlarmNotification", Name, AlarmID))
            End SyncLock

            ' The queued path returns whatever array the consumer stored for this AlarmID.
            Do
                Thread.Sleep(50)
            Loop Until FENREVELAlarmLog.m_AlarmDBConfigResponses.ContainsKey(AlarmID)

            Dim ResultsObject As ClassNameAndObject = FENREVELAlarmLog.m_AlarmDBConfigResponses(AlarmID)
            FENREVELAlarmLog.m_AlarmDBConfigResponses.Remove(AlarmID)
            Return ResultsObject.Value

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localTestWebhookAlarmNotification: Main Exception: " & ex.Message)
            Return New String() {"Error", "Error testing Alarm Notification Group"}
        End Try
    End Function
    ''' <summary>
    ''' Unlike the other channels, this returns TestWebhook's own array unchanged instead of a fixed
    ''' {"Success"}, so the caller receives whatever result it reports. Only an exception is mapped
    ''' to the generic error.
    ''' </summary>
    Friend Shared Function localTestWebhookAlarmNotificationProcess(ByVal Name As String) As String()
        Try
            Return AlarmNotifications.TestWebhook(Name)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localTestWebhookAlarmNotification: Main Exception: " & ex.Message)
            Return {"Error", "Error testing Alarm Notification Group"}
        End Try
    End Function
#End Region
#Region "Verify From Number"
    ''' <summary>
    ''' Checks the sending number for a group. It runs directly on the calling thread, with no
    ''' credential check, no blank-name check and no queueing. ServiceType and GroupName are passed
    ''' straight to VerifyFromNumber, and its array is returned as is.
    ''' </summary>
    Friend Shared Function localVerifyFromNumber(ByVal ServiceType As Integer, ByVal GroupName As String) As String()
        Dim ErrorDescription As String() = New String() {"Error", ""}
        Try
            Return AlarmNotifications.VerifyFromNumber(ServiceType, GroupName)
        Catch ex As Exception
            ' Exceptions from VerifyFromNumber become an error array whose message is specific to
            ' number verification.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localVerifyFromNumber: Main Exception: " & ex.Message)
            Return {"Error", "Error Verifying From Number for Alarm Notification Group"}
        End Try
    End Function
#End Region

End Class
