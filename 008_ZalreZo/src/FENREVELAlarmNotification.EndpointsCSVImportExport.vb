' Exports the webhook endpoints stored on each notification group as CSV rows, and imports such
' rows back into the groups. On export, each group's WebhookEndpoints JSON array is flattened into
' one row per endpoint. On import, rows are regrouped by group name and each group's array is
' written back through the parameter setter. The Secure functions check permissions first. The
' local wrappers then either run the Process function inline or queue it for another thread and
' poll for its answer under a GUID key. Every function returns a string array whose element 0 is
' "Success" or "Error".
Option Strict Off
Option Explicit On

Imports Newtonsoft.Json.Linq

Partial Class OASAlarmNotification

    ''' <summary>
    ''' Maps generic webhook Format enum to a stable text label for CSV export
    ''' </summary>
    Private Shared Function WebhookFormatToName(v As Integer) As String
        ' Any value other than 1, 2 or 3, including 0 and negatives, is labelled Slack. On import
        ' WebhookFormatFromName turns "Slack" into 0 through its Case Else, so 0 survives the
        ' round trip.
        Select Case v
            Case 1 : Return "TeamsConnector"
            Case 2 : Return "TeamsWorkflow"
            Case 3 : Return "Generic"
            Case Else : Return "Slack"
        End Select
    End Function

    ''' <summary>
    ''' Maps a label or numeric text from CSV back to generic Format enum value
    ''' </summary>
    Private Shared Function WebhookFormatFromName(s As String) As Integer
        ' Matching is trimmed and case-insensitive, so " Teams " gives 1. Unrecognised text such
        ' as "slack", "" or "4" yields 0. Callers pass "" rather than Nothing, because Trim on
        ' Nothing throws.
        Dim lower As String = s.Trim().ToLowerInvariant()
        Select Case lower
            Case "teamsconnector", "teams", "1" : Return 1
            Case "teamsworkflow", "2" : Return 2
            Case "generic", "3" : Return 3
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Splits one CSV/Excel row into fields, honoring double-quoted cells so embedded commas (e.g. in URLs) do not break alignment.
    ''' Does not support multi-line quoted fields.
    ''' </summary>
    Private Shared Function SplitCsvEndpointFields(line As String) As String()
        Dim parts As New List(Of String)()
        Dim cur As New Text.StringBuilder()
        ' This is a two-state scanner. Outside quotes, delimiters end a field; inside quotes,
        ' every character except the quote is copied literally.
        Dim inQuotes As Boolean = False
        For i As Integer = 0 To line.Length - 1
            Dim ch As Char = line.Chars(i)
            If inQuotes Then
                If ch = """"c Then
                    ' A doubled quote inside a quoted cell is an escaped quote, so "a""b" becomes
                    ' a"b. Advancing i skips the second quote so it does not close the cell.
                    If i + 1 < line.Length AndAlso line.Chars(i + 1) = """"c Then
                        cur.Append(""""c)
                        i += 1
                    Else
                        ' A closing quote only leaves quoted mode. Text after it is appended to
                        ' the same field until the next delimiter, and the quote characters
                        ' themselves are never kept.
                        inQuotes = False
                    End If
                Else
                    cur.Append(ch)
                End If
            Else
                ' A quote outside quoted mode opens quoting wherever it appears, not only at the
                ' start of a field.
                If ch = """"c Then
                    inQuotes = True
                ElseIf ch.ToString() = CSVDelimiter Then
                    parts.Add(cur.ToString())
                    cur.Clear()
                Else
                    cur.Append(ch)
                End If
            End If
        Next
        ' The last field is added after the loop. An empty line therefore yields one empty field,
        ' and with a comma delimiter "a,b," yields {"a","b",""}. An unclosed quote simply runs to
        ' the end of the line.
        parts.Add(cur.ToString())
        Return parts.ToArray()
    End Function

    ''' <summary>
    ''' Returns CSV header string for alarm notification endpoints
    ''' </summary>
    Friend Shared Function CSVAlarmNotificationEndpointsHeaderString() As String
        ' The import side finds columns by these exact trimmed names, so column order in an
        ' imported file may differ. "Last Column" is a trailing sentinel that also ends every
        ' exported row.
        Return "Notification Group Name" & CSVDelimiter &
               "Endpoint Label" & CSVDelimiter &
               "Endpoint URL" & CSVDelimiter &
               "Endpoint Format" & CSVDelimiter &
               "Endpoint Enabled" & CSVDelimiter &
               "Last Column"
    End Function

    ''' <summary>
    ''' CSV Export of webhook endpoints for all configured notification groups (security controlled)
    ''' </summary>
    Friend Shared Function SecureGetCSVAlarmNotificationEndpointsStrings(SecUserName As String, SecPasswordEncrypted As String, CallDirectly As Boolean) As String()
        Dim ErrorMessage As String
        ' The two-element array carries "Error" and a message when a check or call fails.
        Dim ReturnStrings(1) As String
        Try
            ErrorMessage = ""
            ' Both read permissions must pass. The first one that fails returns at once, with
            ' ErrorMessage appended to the text.
            If Not ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmNotificationGroupNames", ErrorMessage, False) Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Obtaining Alarm Notification Group Names" & vbCrLf & vbCrLf & ErrorMessage
                Return ReturnStrings
            End If
            If Not ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmNotificationParameter", ErrorMessage, False) Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Obtaining Alarm Notification Parameters" & vbCrLf & vbCrLf & ErrorMessage
                Return ReturnStrings
            End If
            ' Success results come straight from the local function, so their shape is "Success"
            ' followed by the data rows.
            Return localGetCSVAlarmNotificationEndpointsStrings(CallDirectly)
        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: SecureGetCSVAlarmNotificationEndpointsStrings: Main Exception: " & ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error performing CSV Export for Alarm Notification Endpoints"
            Return ReturnStrings
        End Try
    End Function

    ''' <summary>
    ''' CSV Export of webhook endpoints for all notification groups (direct / queued to runtime thread)
    ''' </summary>
    Private Shared Function localGetCSVAlarmNotificationEndpointsStrings(CallDirectly As Boolean) As String()
        Dim ReturnStrings(1) As String
        Try
            ' The work runs inline when the caller asks for it or when m_Stopped is set. Otherwise
            ' it is handed to whatever drains m_AlarmDBConfigQueue.
            If CallDirectly Or m_Stopped Then
                Return localGetCSVAlarmNotificationEndpointsStringsProcess()
            End If
            ' The GUID keys the response, so each waiting caller collects only its own result from
            ' the shared response dictionary.
            Dim requestID As String = Guid.NewGuid.ToString()
            SyncLock m_AlarmDBConfigQueue
                m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localGetCSVAlarmNotificationEndpointsStrings", Nothing, requestID))
            End SyncLock
            ' There is no time limit: the caller blocks, checking every 50 ms, until a response
            ' under requestID appears.
            Do
                System.Threading.Thread.Sleep(50)
            Loop While m_AlarmDBConfigResponses.ContainsKey(requestID) = False
            Dim NewResponse As ClassNameAndObject = m_AlarmDBConfigResponses(requestID)
            ' The entry is removed once read, so answered requests do not stay in
            ' m_AlarmDBConfigResponses.
            m_AlarmDBConfigResponses.Remove(requestID)
            ' With Option Strict Off, Value is converted to String() at run time.
            Return NewResponse.Value
        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: localGetCSVAlarmNotificationEndpointsStrings: Main Exception: " & ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error performing CSV Export for Alarm Notification Endpoints"
            Return ReturnStrings
        End Try
    End Function

    ''' <summary>
    ''' CSV Export of webhook endpoints for all notification groups (process)
    ''' </summary>
    Friend Shared Function localGetCSVAlarmNotificationEndpointsStringsProcess() As String()
        Dim ReturnStrings(1) As String
        Try
            Dim StringList As New List(Of String)
            ' Index 0 holds the status and data rows start at index 1. No header row is included,
            ' since the header text comes from CSVAlarmNotificationEndpointsHeaderString.
            StringList.Add("Success")
            ' Snapshot the groups, then release the lock before the per-row work
            Dim sortedGroups As New SortedList()
            SyncLock AlarmNotifications.colNotifications
                For Each kvp As KeyValuePair(Of String, Object) In AlarmNotifications.colNotifications
                    sortedGroups.Add(kvp.Key, kvp.Value)
                Next
            End SyncLock
            ' The SortedList orders the snapshot by key, so exported rows appear grouped in key
            ' order.
            For I As Integer = 0 To sortedGroups.Count - 1
                Dim AlarmNotification As ClassAlarmNotification = sortedGroups.GetByIndex(I)
                If AlarmNotification Is Nothing Then Continue For
                Dim ep As String = AlarmNotification.WebhookEndpoints
                ' Groups with blank or unparsable endpoint JSON produce no rows and are skipped
                ' silently.
                If String.IsNullOrWhiteSpace(ep) Then Continue For
                Dim jArr As JArray
                Try
                    jArr = JArray.Parse(ep)
                Catch
                    Continue For
                End Try
                For Each jt As JToken In jArr
                    ' Missing keys fall back to an empty label and URL, Format 0 (exported as
                    ' Slack) and Enabled True.
                    Dim label As String = If(jt("Label") Is Nothing, "", jt("Label").ToString())
                    Dim url As String = If(jt("Url") Is Nothing, "", jt("Url").ToString())
                    Dim endpointFormat As Integer = 0
                    If jt("Format") IsNot Nothing Then Integer.TryParse(jt("Format").ToString(), endpointFormat)
                    Dim enabled As Boolean = True
                    ' TryParse overwrites its output on failure. An unparsable Format therefore
                    ' becomes 0, and an Enabled value other than true or false text becomes False
                    ' rather than keeping the default True.
                    If jt("Enabled") IsNot Nothing Then Boolean.TryParse(jt("Enabled").ToString(), enabled)
                    Dim NewString As String = ""
                    ' Only the text cells pass through FullConvertForExcel. The 1/0 flag and the
                    ' "Last Column" sentinel are written as they are.
                    NewString &= FullConvertForExcel(AlarmNotification.Name)
                    NewString &= CSVDelimiter
                    NewString &= FullConvertForExcel(label)
                    NewString &= CSVDelimiter
                    NewString &= FullConvertForExcel(url)
                    NewString &= CSVDelimiter
                    NewString &= FullConvertForExcel(WebhookFormatToName(endpointFormat))
                    NewString &= CSVDelimiter
                    ' The 1/0 flag is what the import reads back as enabled or disabled.
                    If enabled Then
                        NewString &= "1"
                    Else
                        NewString &= "0"
                    End If
                    NewString &= CSVDelimiter
                    NewString &= "Last Column"
                    StringList.Add(NewString)
                Next
            Next
            Return StringList.ToArray()
        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: localGetCSVAlarmNotificationEndpointsStringsProcess: Main Exception: " & ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error performing CSV Export for Alarm Notification Endpoints"
            Return ReturnStrings
        End Try
    End Function

    ''' <summary>
    ''' CSV Import of webhook endpoints per notification group (security controlled)
    ''' </summary>
    Friend Shared Function SecureCSVImportAlarmNotificationEndpoints(SecUserName As String, SecPasswordEncrypted As String, EndpointStrings() As String, CallDirectly As Boolean) As String()
        Dim ErrorMessage As String
        Dim ReturnStrings(1) As String
        Try
            ErrorMessage = ""
            ' Import needs only the set permission, not the two read permissions that export
            ' checks.
            If Not ValidUserID(SecUserName, SecPasswordEncrypted, "SetAlarmNotificationParameter", ErrorMessage, False) Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Setting Alarm Notification Parameters" & vbCrLf & vbCrLf & ErrorMessage
                Return ReturnStrings
            End If
            Return localCSVImportAlarmNotificationEndpoints(EndpointStrings, CallDirectly)
        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: SecureCSVImportAlarmNotificationEndpoints: Main Exception: " & ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error performing CSV Import for Alarm Notification Endpoints"
            Return ReturnStrings
        End Try
    End Function

    ''' <summary>
    ''' CSV Import of webhook endpoints per notification group (direct / queued to runtime thread)
    ''' </summary>
    Private Shared Function localCSVImportAlarmNotificationEndpoints(EndpointStrings() As String, CallDirectly As Boolean) As String()
        Dim ReturnStrings(1) As String
        Try
            If CallDirectly Or m_Stopped Then
                Return localCSVImportAlarmNotificationEndpointsProcess(EndpointStrings)
            End If
            Dim requestID As String = Guid.NewGuid.ToString()
            SyncLock m_AlarmDBConfigQueue
                m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localCSVImportAlarmNotificationEndpoints", EndpointStrings, requestID))
            End SyncLock
            Do
                System.Threading.Thread.Sleep(50)
            Loop While m_AlarmDBConfigResponses.ContainsKey(requestID) = False
            Dim NewResponse As ClassNameAndObject = m_AlarmDBConfigResponses(requestID)
            m_AlarmDBConfigResponses.Remove(requestID)
            Return NewResponse.Value
        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: localCSVImportAlarmNotificationEndpoints: Main Exception: " & ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error performing CSV Import for Alarm Notification Endpoints"
            Return ReturnStrings
        End Try
    End Function

    ''' <summary>
    ''' CSV Import of webhook endpoints per notification group (process)
    ''' </summary>
    Friend Shared Function localCSVImportAlarmNotificationEndpointsProcess(EndpointStrings() As String) As String()
        Dim ReturnStrings(1) As String
        Try
            ' Row 0 must be the header, and data rows start at index 1.
            If EndpointStrings Is Nothing OrElse EndpointStrings.Length < 1 Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "No Alarm Notification Endpoint rows to import"
                Return ReturnStrings
            End If
            Dim arrHeader As String() = SplitCsvEndpointFields(EndpointStrings(0))
            Dim colGroupName As Integer = -1
            Dim colLabel As Integer = -1
            Dim colUrl As Integer = -1
            Dim colFormat As Integer = -1
            Dim colEnabled As Integer = -1
            ' Header cells are matched by exact, case-sensitive trimmed text. Unknown headers are
            ' ignored, and if a name repeats, its last position wins.
            For I As Integer = 0 To arrHeader.Length - 1
                Select Case arrHeader(I).Trim()
                    Case "Notification Group Name" : colGroupName = I
                    Case "Endpoint Label" : colLabel = I
                    Case "Endpoint URL" : colUrl = I
                    Case "Endpoint Format" : colFormat = I
                    Case "Endpoint Enabled" : colEnabled = I
                End Select
            Next
            ' Only the group name and URL columns are required. A missing label column gives "", a
            ' missing format column gives 0 and a missing enabled column means enabled.
            If colGroupName < 0 OrElse colUrl < 0 Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Alarm Notification Endpoints CSV is missing required columns (Notification Group Name, Endpoint URL)"
                Return ReturnStrings
            End If
            ' The dictionary compares keys case-sensitively, so "Pump" and "pump" become separate
            ' groups. groupOrder keeps groups in order of first appearance for the write phase.
            Dim groupEndpointMap As New Dictionary(Of String, JArray)()
            Dim groupOrder As New List(Of String)()
            For XX As Integer = 1 To EndpointStrings.Length - 1
                Dim rowStr As String = EndpointStrings(XX)
                If String.IsNullOrWhiteSpace(rowStr) Then Continue For
                Dim arrRow As String() = SplitCsvEndpointFields(rowStr)
                ' A row too short to reach the group column is dropped. A row whose group cell
                ' holds the "Last Column" sentinel is also skipped.
                If colGroupName >= arrRow.Length Then Continue For
                Dim groupName As String = arrRow(colGroupName).Trim()
                If groupName = "" OrElse groupName = "Last Column" Then Continue For
                ' A row with no URL, or one too short to reach the URL column, adds no endpoint.
                Dim url As String = If(colUrl < arrRow.Length, arrRow(colUrl).Trim(), "")
                If url = "" Then Continue For
                Dim endpointObj As New JObject()
                ' The label is stored untrimmed, unlike the group name and URL.
                endpointObj("Label") = If(colLabel >= 0 AndAlso colLabel < arrRow.Length, arrRow(colLabel), "")
                endpointObj("Url") = url
                endpointObj("Format") = WebhookFormatFromName(If(colFormat >= 0 AndAlso colFormat < arrRow.Length, arrRow(colFormat), ""))
                ' A blank cell or missing column counts as enabled. Otherwise only "1", "true" or
                ' "yes", in any case, enable the endpoint: "Yes" becomes True, while "Y", "0" or
                ' "no" become False.
                Dim enabledStr As String = If(colEnabled >= 0 AndAlso colEnabled < arrRow.Length, arrRow(colEnabled).Trim().ToLowerInvariant(), "1")
                endpointObj("Enabled") = (enabledStr = "1" OrElse enabledStr = "true" OrElse enabledStr = "yes" OrElse enabledStr = "")
                If Not groupEndpointMap.ContainsKey(groupName) Then
                    groupEndpointMap(groupName) = New JArray()
                    groupOrder.Add(groupName)
                End If
                ' Every row for a group is appended in file order, and duplicate URLs are kept as
                ' separate endpoints.
                groupEndpointMap(groupName).Add(endpointObj)
            Next
            Dim successCount As Integer = 0
            Dim skippedGroups As New List(Of String)()
            For Each alarmNotificationName As String In groupOrder
                ' Each group's array is sent as its complete new WebhookEndpoints value, so only
                ' the endpoints present in the CSV are written. Groups that do not appear in the
                ' file are not touched.
                Dim endpointsJson As String = groupEndpointMap(alarmNotificationName).ToString(Newtonsoft.Json.Formatting.None)
                Dim result As String() = localSetAlarmNotification_Parameter_ValuesProcess(New String() {"WebhookEndpoints"}, New Object() {endpointsJson}, alarmNotificationName, 1)
                ' Any result whose first element is not "Success", including Nothing or an empty
                ' array, puts the group in the skipped list.
                If result IsNot Nothing AndAlso result.Length > 0 AndAlso result(0) = "Success" Then
                    successCount += 1
                Else
                    skippedGroups.Add(alarmNotificationName)
                End If
            Next
            ' The overall status is Success even if every group was skipped. A file with only a
            ' header reports "0 Alarm Notification Group(s) had webhook endpoints imported
            ' successfully".
            ReturnStrings(0) = "Success"
            Dim msg As String = successCount.ToString() & " Alarm Notification Group(s) had webhook endpoints imported successfully"
            ' Every non-successful group is listed under this "group not found" wording, whatever
            ' the setter's actual result was.
            If skippedGroups.Count > 0 Then msg &= ". Skipped (group not found): " & String.Join(", ", skippedGroups)
            ReturnStrings(1) = msg
            Return ReturnStrings
        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: localCSVImportAlarmNotificationEndpointsProcess: Main Exception: " & ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error performing CSV Import for Alarm Notification Endpoints"
            Return ReturnStrings
        End Try
    End Function

End Class
