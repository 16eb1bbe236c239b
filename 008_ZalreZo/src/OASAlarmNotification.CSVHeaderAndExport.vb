' Builds the CSV export for alarm notification groups: one header row naming every exported
' column, and a secured entry point that returns the export rows as a string array. The secured
' function checks two permissions in a fixed order, then hands off to a private function. That
' function either produces the rows on the calling thread or queues a request into
' OASAlarmLog.m_AlarmDBConfigQueue and polls OASAlarmLog.m_AlarmDBConfigResponses until a reply
' with its own GUID key appears. Every failure path shown returns a two-element array with "Error"
' at index 0 and a readable message at index 1.
Imports System.Security.Cryptography
Imports Azure.Messaging.EventHubs
Imports ZalreZo.OASLogs
Imports OPCSystemsOASInterface
Imports ZalreZo.OASService
Imports SharpSnmpLib
Imports System.Text.Json
Imports NormeTra.UaBase
Imports System.IO
Imports CIPLibrary


Partial Class OASAlarmNotification

    ''' <summary>
    ''' Produces the header row by joining fixed column titles with the shared CSVDelimiter. It has
    ''' 211 titles and 210 delimiters, so a row split on the delimiter yields 211 fields, the last
    ''' one titled "Last Column". Any change to the number or order of titles changes every export
    ''' header. Anything that matches columns by position therefore has to change the same way. The
    ''' titles are not quoted or escaped, so they are written exactly as typed.
    ''' </summary>
    Friend Shared Function CSVAlarmNotificationHeaderString() As String
        ' The empty initial value is never read, because the next statement replaces it.
        Dim AlarmNotificationGroupItemReturnString As String = ""

        ' The titles are grouped by area: activation and filter flags, priority range, groups and
        ' nodes, then the EMail, SMS and Voice settings, the summary-tag settings, and finally the
        ' Webhook settings. No delimiter follows "Last Column", so the row does not end with an
        ' empty field.
        AlarmNotificationGroupItemReturnString = "Notification Group Name" & CSVDelimiter &
                                          "Notification Active" & CSVDelimiter &
                                          "Use Tag Value To Activate Notification" & CSVDelimiter &
                                          "Tag For Activate Notification" & CSVDelimiter &
                                          "Include Active Alarm" & CSVDelimiter &
                                          "Include Not Active Alarm" & CSVDelimiter &
                                          "Include Active Acked Alarm" & CSVDelimiter &
                                          "Include Not Active Acked Alarm" & CSVDelimiter &
                                          "Include System Alarm" & CSVDelimiter &
                                          "Include OPC Alarm" & CSVDelimiter &
                                          "Include Tag Client Alarm" & CSVDelimiter &
                                          "Include High High Alarm" & CSVDelimiter &
                                          "Include High Alarm" & CSVDelimiter &
                                          "Include Low Alarm" & CSVDelimiter &
                                          "Include Low Low Alarm" & CSVDelimiter &
                                          "Include Digital Alarm" & CSVDelimiter &
                                          "Include ROC Alarm" & CSVDelimiter &
                                          "Include Tag Events" & CSVDelimiter &
                                          "Include Operator Events" & CSVDelimiter &
                                          "Min Priority" & CSVDelimiter &
                                          "Max Priority" & CSVDelimiter &
                                          "Alarm Groups" & CSVDelimiter &
                                          "Network Nodes" & CSVDelimiter &
                                          "EMail Alarms" & CSVDelimiter &
                                          "EMail From Address" & CSVDelimiter &
                                          "EMail To Address" & CSVDelimiter &
                                          "Use Tag Value For EMail To Address" & CSVDelimiter &
                                          "Tag For EMail To Address" & CSVDelimiter &
                                          "EMail Resend" & CSVDelimiter &
                                          "EMail Resend Continuously" & CSVDelimiter &
                                          "EMail Resend To Address" & CSVDelimiter &
                                          "Use Tag Value For EMail Resend To Address" & CSVDelimiter &
                                          "Tag For EMail Resend To Address" & CSVDelimiter &
                                          "Resend Include Active Alarm" & CSVDelimiter &
                                          "Resend Include Not Active Alarm" & CSVDelimiter &
                                          "Resend Include Active Acked Alarm" & CSVDelimiter &
                                          "Resend Include Not Active Acked Alarm" & CSVDelimiter &
                                          "Resend Time Delay" & CSVDelimiter &
                                          "EMail CC Address" & CSVDelimiter &
                                          "EMail Outgoing Mail Server" & CSVDelimiter &
                                          "EMail Use Credentials" & CSVDelimiter &
                                          "EMail Username" & CSVDelimiter &
                                          "EMail Password" & CSVDelimiter &
                                          "EMail Outgoing Port Number" & CSVDelimiter &
                                          "Alternate Mail Connection" & CSVDelimiter &
                                          "EMail SSL" & CSVDelimiter &
                                          "EMail SSL3" & CSVDelimiter &
                                          "EMail TLS" & CSVDelimiter &
                                          "EMail TLS11" & CSVDelimiter &
                                          "EMail TLS12" & CSVDelimiter &
                                          "Email Subject" & CSVDelimiter &
                                          "EMail Subject From Alarm Message" & CSVDelimiter &
                                          "EMail Include Item Names" & CSVDelimiter &
                                          "EMail Include Alarm ID" & CSVDelimiter &
                                          "EMail Include Alarm Type" & CSVDelimiter &
                                          "EMail Include Alarm Group" & CSVDelimiter &
                                          "EMail Include Alarm Priority" & CSVDelimiter &
                                          "EMail Include Alarm Text" & CSVDelimiter &
                                          "EMail Include Alarm Active Status" & CSVDelimiter &
                                          "EMail Include Alarm Acknowledged Status" & CSVDelimiter &
                                          "EMail Include Time Delay" & CSVDelimiter &
                                          "EMail Include Alarm Value" & CSVDelimiter &
                                          "EMail Alarm Value Format" & CSVDelimiter &
                                          "EMail Include Cleared Value" & CSVDelimiter &
                                          "EMail Cleared Value Format" & CSVDelimiter &
                                          "EMail Include Alarm Limit" & CSVDelimiter &
                                          "EMail Alarm Limit Format" & CSVDelimiter &
                                          "EMail Include Document" & CSVDelimiter &
                                          "EMail Include Comment" & CSVDelimiter &
                                          "EMail Include Alarm Time" & CSVDelimiter &
                                          "EMail Include Cleared Time" & CSVDelimiter &
                                          "EMail Include Acknowledged Time" & CSVDelimiter &
                                          "EMail Date And Time Format" & CSVDelimiter &
                                          "EMail Date Offset" & CSVDelimiter &
                                          "EMail Disable Sending Multiple EMails" & CSVDelimiter &
                                          "EMail Disable Sending Time Period Minutes" & CSVDelimiter &
                                          "EMail Enable Acknowledge" & CSVDelimiter &
                                          "EMail Incoming Mail Server" & CSVDelimiter &
                                          "EMail Incoming Port Number" & CSVDelimiter &
                                          "EMail Incoming Username" & CSVDelimiter &
                                          "EMail Incoming Password" & CSVDelimiter &
                                          "EMail Required Response To Acknowledge" & CSVDelimiter &
                                          "EMail Acknowledge Security Username" & CSVDelimiter &
                                          "EMail Acknowledge Security Password" & CSVDelimiter &
                                          "SMS Alarms" & CSVDelimiter &
                                          "SMS Provider" & CSVDelimiter &
                                          "SMS From Number" & CSVDelimiter &
                                          "SMS To Number" & CSVDelimiter &
                                          "Use Tag Value For SMS To Number" & CSVDelimiter &
                                          "Tag For SMS To Number" & CSVDelimiter &
                                          "SMS Account Username" & CSVDelimiter &
                                          "SMS Account API Key" & CSVDelimiter &
                                          "SMS Account SID" & CSVDelimiter &
                                          "SMS Authentication Token" & CSVDelimiter &
                                          "SMS Resend" & CSVDelimiter &
                                          "SMS Resend Continuously" & CSVDelimiter &
                                          "SMS Resend To Number" & CSVDelimiter &
                                          "Use Tag Value For SMS Resend To Number" & CSVDelimiter &
                                          "Tag For SMS Resend To Number" & CSVDelimiter &
                                          "SMS Resend Include Active Alarm" & CSVDelimiter &
                                          "SMS Resend Include Not Active Alarm" & CSVDelimiter &
                                          "SMS Resend Include Active Acked Alarm" & CSVDelimiter &
                                          "SMS Resend Include Not Active Acked Alarm" & CSVDelimiter &
                                          "SMS Resend Time Delay" & CSVDelimiter &
                                          "SMS Include Alarm ID" & CSVDelimiter &
                                          "SMS Include Alarm Type" & CSVDelimiter &
                                          "SMS Include Alarm Group" & CSVDelimiter &
                                          "SMS Include Alarm Priority" & CSVDelimiter &
                                          "SMS Include Alarm Text" & CSVDelimiter &
                                          "SMS Include Alarm Active Status" & CSVDelimiter &
                                          "SMS Include Alarm Acknowledged Status" & CSVDelimiter &
                                          "SMS Include Time Delay" & CSVDelimiter &
                                          "SMS Include Alarm Value" & CSVDelimiter &
                                          "SMS Alarm Value Format" & CSVDelimiter &
                                          "SMS Include Cleared Value" & CSVDelimiter &
                                          "SMS Cleared Value Format" & CSVDelimiter &
                                          "SMS Include Alarm Time" & CSVDelimiter &
                                          "SMS Include Cleared Time" & CSVDelimiter &
                                          "SMS Include Acknowledged Time" & CSVDelimiter &
                                          "SMS Date And Time Format" & CSVDelimiter &
                                          "SMS Include Alarm Limit" & CSVDelimiter &
                                          "SMS Alarm Limit Format" & CSVDelimiter &
                                          "SMS Include Document" & CSVDelimiter &
                                          "SMS Include Comment" & CSVDelimiter &
                                          "SMS Disable Sending Multiple SMS" & CSVDelimiter &
                                          "SMS Disable Sending Time Period Minutes" & CSVDelimiter &
                                          "SMS Include Item Names" & CSVDelimiter &
                                          "SMS Date Offset" & CSVDelimiter &
                                          "Voice Alarms" & CSVDelimiter &
                                          "Voice Provider" & CSVDelimiter &
                                          "Voice From Number" & CSVDelimiter &
                                          "Voice To Number" & CSVDelimiter &
                                          "Use Tag Value For Voice To Number" & CSVDelimiter &
                                          "Tag For Voice To Number" & CSVDelimiter &
                                          "Voice Account Username" & CSVDelimiter &
                                          "Voice Account API Key" & CSVDelimiter &
                                          "Voice Language" & CSVDelimiter &
                                          "Voice Account SID" & CSVDelimiter &
                                          "Voice Authentication Token" & CSVDelimiter &
                                          "Voice Resend" & CSVDelimiter &
                                          "Voice Resend Continuously" & CSVDelimiter &
                                          "Voice Resend To Number" & CSVDelimiter &
                                          "Use Tag Value For Voice Resend To Number" & CSVDelimiter &
                                          "Tag For Voice Resend To Number" & CSVDelimiter &
                                          "Voice Resend Include Active Alarm" & CSVDelimiter &
                                          "Voice Resend Include Not Active Alarm" & CSVDelimiter &
                                          "Voice Resend Include Active Acked Alarm" & CSVDelimiter &
                                          "Voice Resend Include Not Active Acked Alarm" & CSVDelimiter &
                                          "Voice Resend Time Delay" & CSVDelimiter &
                                          "Voice Include Alarm ID" & CSVDelimiter &
                                          "Voice Include Alarm Type" & CSVDelimiter &
                                          "Voice Include Alarm Group" & CSVDelimiter &
                                          "Voice Include Alarm Priority" & CSVDelimiter &
                                          "Voice Include Alarm Text" & CSVDelimiter &
                                          "Voice Include Alarm Active Status" & CSVDelimiter &
                                          "Voice Include Alarm Acknowledged Status" & CSVDelimiter &
                                          "Voice Include Time Delay" & CSVDelimiter &
                                          "Voice Include Alarm Value" & CSVDelimiter &
                                          "Voice Alarm Value Format" & CSVDelimiter &
                                          "Voice Include Cleared Value" & CSVDelimiter &
                                          "Voice Cleared Value Format" & CSVDelimiter &
                                          "Voice Include Alarm Time" & CSVDelimiter &
                                          "Voice Include Cleared Time" & CSVDelimiter &
                                          "Voice Include Acknowledged Time" & CSVDelimiter &
                                          "Voice Date And Time Format" & CSVDelimiter &
                                          "Voice Include Alarm Limit" & CSVDelimiter &
                                          "Voice Alarm Limit Format" & CSVDelimiter &
                                          "Voice Include Document" & CSVDelimiter &
                                          "Voice Include Comment" & CSVDelimiter &
                                          "Voice Disable Sending Multiple Voice" & CSVDelimiter &
                                          "Voice Disable Sending Time Period Minutes" & CSVDelimiter &
                                          "Voice Include Item Names" & CSVDelimiter &
                                          "Voice Date Offset" & CSVDelimiter &
                                          "Enable Tag For Active Alarms" & CSVDelimiter &
                                          "Tag For Active Alarms" & CSVDelimiter &
                                          "Enable Tag For Active Not Acked Alarms" & CSVDelimiter &
                                          "Tag For Active Not Acked Alarms" & CSVDelimiter &
                                          "Enable Tag For Active Acked Alarms" & CSVDelimiter &
                                          "Tag For Active Acked Alarms" & CSVDelimiter &
                                          "Enable Tag For Not Active Not Acked Alarms" & CSVDelimiter &
                                          "Tag For Not Active Not Acked Alarms" & CSVDelimiter &
                                          "Enable Tag For Not Active Acked Alarms" & CSVDelimiter &
                                          "Tag For Not Active Acked Alarms" & CSVDelimiter &
                                          "Enable Tag For Active Alarms Count" & CSVDelimiter &
                                          "Tag For Active Alarms Count" & CSVDelimiter &
                                          "Enable Tag For Active Not Acked Alarms Count" & CSVDelimiter &
                                          "Tag For Active Not Acked Alarms Count" & CSVDelimiter &
                                          "Enable Tag For Active Acked Alarms Count" & CSVDelimiter &
                                          "Tag For Active Acked Alarms Count" & CSVDelimiter &
                                          "Enable Tag For Not Active Not Acked Alarms Count" & CSVDelimiter &
                                          "Tag For Not Active Not Acked Alarms Count" & CSVDelimiter &
                                          "Enable Tag For Not Active Acked Alarms Count" & CSVDelimiter &
                                          "Tag For Not Active Acked Alarms Count" & CSVDelimiter &
                                          "Enable Tag For Number Of Active Alarms In Period" & CSVDelimiter &
                                          "Tag For Number Of Active Alarms In Period" & CSVDelimiter &
                                          "Time Period For Number Of Active Alarms" & CSVDelimiter &
                                          "Store Number Of Active Alarms In Period" & CSVDelimiter &
                                          "Folder Path For Number Of Active Alarms In Period" & CSVDelimiter &
                                          "Enable Tag For Number Of Alarms Still Active More Than Period" & CSVDelimiter &
                                          "Tag For Number Of Alarms Still Active More Than Period" & CSVDelimiter &
                                          "Time Period For Number Of Alarms Still Active" & CSVDelimiter &
                                          "Webhook Alarms" & CSVDelimiter &
                                          "Webhook Title" & CSVDelimiter &
                                          "Webhook Disable Sending Multiple" & CSVDelimiter &
                                          "Webhook Disable Sending Time Period Minutes" & CSVDelimiter &
                                          "Webhook Resend" & CSVDelimiter &
                                          "Webhook Resend Continuously" & CSVDelimiter &
                                          "Webhook Resend Time Delay" & CSVDelimiter &
                                          "Webhook Enable Acknowledge" & CSVDelimiter &
                                          "Webhook Ack Base Url" & CSVDelimiter &
                                          "Last Column"

        ' Returns the header only. No data row is built here, and the text is the same on every
        ' call unless CSVDelimiter changes.
        Return AlarmNotificationGroupItemReturnString

    End Function

    ''' <summary>
    ''' Secured entry point for the export. Both permission checks must pass before any export work
    ''' starts. The first failing check decides which message is returned. CallDirectly is passed
    ''' through unchanged and controls whether the work runs on this thread or goes through the
    ''' alarm configuration queue.
    ''' </summary>
    Friend Shared Function SecureGetCSVAlarmNotificationStrings(ByVal SecUserName As String,
                                                                 ByVal SecPasswordEncrypted As String,
                                                                 ByVal CallDirectly As Boolean) As String()

        ' Declares indices 0 and 1, which is two elements in Visual Basic. This array is returned
        ' only on failure; on success the array from localGetCSVAlarmNotificationStrings is
        ' returned instead.
        Dim ReturnStrings(1) As String

        Try
            ' A single message variable serves both permission checks and is appended to whichever
            ' denial message is returned.
            Dim ServiceResponseMessage As String = ""
            ' The first check is against the permission name "GetAlarmNotificationGroupNames". If
            ' it fails, the second check is never made, so the caller sees only the group-names
            ' denial even when both would fail.
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmNotificationGroupNames", ServiceResponseMessage, False) = False Then
                'INVALID SECURITY ACCESS
                ReturnStrings(0) = "Error"
                ' The two vbCrLf pairs put a blank line between the fixed denial text and the
                ' service response text, keeping them apart when shown to a user.
                ReturnStrings(1) = "Invalid Security Access for Obtaining Alarm Notification Group Names" & vbCrLf & vbCrLf & ServiceResponseMessage
                Return ReturnStrings
            End If

            ' The second check uses the permission name "GetAlarmNotificationParameter". Exporting
            ' needs both rights, because the rows hold group names as well as their parameter
            ' values.
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmNotificationParameter", ServiceResponseMessage, False) = False Then
                'INVALID SECURITY ACCESS
                ReturnStrings(0) = "Error"
                ' Same "Error" and message layout as the first denial; only the wording tells the
                ' two cases apart.
                ReturnStrings(1) = "Invalid Security Access for Obtaining Alarm Notification Parameters" & vbCrLf & vbCrLf & ServiceResponseMessage
                Return ReturnStrings
            End If

            ' Only reached after both checks pass. The result of the private function is returned
            ' as is, including its own "Error" pair if it fails.
            Return localGetCSVAlarmNotificationStrings(CallDirectly)

        Catch ex As Exception
            ' The log text is written only when m_LogErrors is set. The exception message goes to
            ' the log, while the caller gets the generic text below.
            If m_LogErrors Then LogError("ModuleCommon: SecureGetCSVAlarmNotificationStrings: Main Exception: " & ex.Message)
            ' An exception during the checks or the export gives the same "Error" layout as a
            ' denial, so callers can handle every failure by testing index 0.
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error performing CSV Export for Alarm Notification Groups"
            Return ReturnStrings
        End Try


    End Function

    ''' <summary>
    ''' Picks how the export runs. The work runs on the current thread when CallDirectly is True or
    ''' the runtime reports it is stopped. Otherwise a request goes onto the shared alarm
    ''' configuration queue, and this call blocks until a reply with a matching key shows up in the
    ''' shared response dictionary.
    ''' </summary>
    Private Shared Function localGetCSVAlarmNotificationStrings(ByVal CallDirectly As Boolean) As String()
        ' Filled and returned only in the Catch block; both normal paths return arrays made
        ' elsewhere.
        Dim ReturnStrings(1) As String
        Try

            ' Or is not short-circuiting, so OASRuntime.m_Stopped is read even when CallDirectly
            ' is True. Either condition alone selects the direct path. For example, CallDirectly
            ' False with m_Stopped True still runs the export here.
            If CallDirectly Or OASRuntime.m_Stopped = True Then
                ' The direct path returns the processing function's array unchanged, with no queue
                ' and no waiting.
                Return localGetCSVAlarmNotificationStringsProcess()
            Else

                Dim AlarmDBConfigQueueItem As ClassNameAndObject
                Dim UniqueRecord As String
                Dim AlarmDBConfigResponse As ClassNameAndObject
                ' A fresh GUID string is the key for this one request. Concurrent exports
                ' therefore each wait for their own reply, and none takes another's.
                UniqueRecord = System.Guid.NewGuid().ToString()
                ' The queue object is its own lock, so every other enqueue or dequeue on it must
                ' lock the same object for access to stay serialized.
                SyncLock OASAlarmLog.m_AlarmDBConfigQueue
                    ' The request holds this function's name as its identifier, Nothing as its
                    ' value, and the GUID key. The key is how the reply is matched in
                    ' m_AlarmDBConfigResponses.
                    OASAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localGetCSVAlarmNotificationStrings", Nothing, UniqueRecord))
                End SyncLock
                ' Waits in 50 ms steps, so a reply is noticed up to about 50 ms after it arrives.
                ' The loop ends only when the key appears, and no time limit is applied.
                Do
                    System.Threading.Thread.Sleep(50)
                Loop Until OASAlarmLog.m_AlarmDBConfigResponses.ContainsKey(UniqueRecord) = True
                ' The reply is read by the same GUID key that ended the loop, so the entry is
                ' known to be present at this point.
                AlarmDBConfigResponse = OASAlarmLog.m_AlarmDBConfigResponses(UniqueRecord)
                ' Removing the entry once it is read keeps finished replies out of the shared
                ' dictionary. It also keeps the dictionary from growing by one entry per export.
                Call OASAlarmLog.m_AlarmDBConfigResponses.Remove(UniqueRecord)

                ' The reply's Value is returned as the String array result, so whatever fills the
                ' reply must store a String array there. Anything else fails the conversion, and
                ' the Catch block returns the generic "Error" pair instead.
                Return AlarmDBConfigResponse.Value
            End If

        Catch ex As Exception
            ' The log prefix names ModuleCommon while the method name is this function's, which
            ' helps tell it apart from the secured wrapper's log line.
            If m_LogErrors Then LogError("ModuleCommon: localGetCSVAlarmNotificationStrings: Main Exception: " & ex.Message)
            ' Any exception in either path, including a failed conversion of the queued reply,
            ' gives the same two-element "Error" result as the wrapper uses.
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error performing CSV Export for Alarm Notification Groups"
            Return ReturnStrings
        End Try

    End Function

End Class
