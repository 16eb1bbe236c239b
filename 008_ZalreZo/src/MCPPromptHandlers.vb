' Builds the text of the two MCP prompts for prompts/get requests. HandlePromptGet picks a builder
' by the lowercased prompt name; each builder writes its instructions into a StringBuilder, wraps
' the text as one user message and returns it through MCPProtocolHandler.CreateSuccessResponse
' with a description. The tag prompt reads the shared OASTags.m_Tags collection under a lock and
' lists only tags that the session user may browse. The alarm prompt only reads the alarm count,
' also under a lock.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Friend Class MCPPromptHandlers
    ''' <summary>
    ''' Handle a specific prompt request
    ''' </summary>
    Friend Shared Function HandlePromptGet(requestId As Object, promptName As String, arguments As JToken, session As MCPAuthenticatedSession) As String
        ' Matching ignores case, so "Troubleshoot_Alarms" reaches the alarm builder; promptName
        ' must not be Nothing, or ToLower throws.
        Select Case promptName.ToLower()
            Case "analyze_tag_values"
                Return HandleAnalyzeTagValuesPrompt(requestId, arguments, session)
            Case "troubleshoot_alarms"
                Return HandleTroubleshootAlarmsPrompt(requestId, session)
            Case Else
                ' -32602 is the JSON-RPC "invalid params" code, so an unknown name is reported as
                ' a bad argument rather than a missing method.
                Return MCPProtocolHandler.CreateErrorResponse(requestId, -32602, "Unknown prompt: " & promptName)
        End Select
    End Function

    ''' <summary>
    ''' Handle analyze_tag_values prompt
    ''' </summary>
    Private Shared Function HandleAnalyzeTagValuesPrompt(requestId As Object, arguments As JToken, session As MCPAuthenticatedSession) As String
        ' A missing arguments object or a missing tagPattern gives Nothing, which the next check
        ' turns into "*".
        Dim tagPattern As String = arguments?.Value(Of String)("tagPattern")

        If String.IsNullOrEmpty(tagPattern) Then
            tagPattern = "*"  ' Default to all tags
        End If

        ' Get matching tags
        Dim tagsBuilder As New StringBuilder()
        tagsBuilder.AppendLine("You are analyzing OAS (SolbeTix) tag values.")
        tagsBuilder.AppendLine()
        tagsBuilder.AppendLine("Current System Status:")
        tagsBuilder.AppendLine($"- Runtime Active: {OASRuntime.m_InRuntime}")

        ' Collect matching tags directly from m_Tags
        Dim matchingTags As New List(Of String)

        ' The regex is built once, outside the loop. For "Pump*", Escape gives "Pump\*", which
        ' becomes "^Pump.*$"; it matches "Pump1" but not "MyPump". Patterns without "*" fall back
        ' to a case-insensitive substring test.
        Dim wildcard As Regex = If(tagPattern.Contains("*"), New Regex("^" & Regex.Escape(tagPattern).Replace("\*", ".*") & "$", RegexOptions.IgnoreCase), Nothing)
        ' Enumerating under this lock stops other code that locks the same object from changing
        ' the tags in the middle of the loop.
        SyncLock OASTags.m_Tags
            For Each entry As KeyValuePair(Of String, Object) In OASTags.m_Tags
                Dim tagName As String = entry.Key.ToString()

                ' Simple wildcard matching
                If tagPattern = "*" OrElse If(wildcard IsNot Nothing, wildcard.IsMatch(tagName),
                        tagName.Contains(tagPattern, StringComparison.OrdinalIgnoreCase)) Then
                    ' Reads session members directly, so this builder needs a non-Nothing session.
                    If OASSecurity.Securities.CheckIfOKToBrowse(session.Username, session.EncryptedPassword, tagName, False) Then
                        matchingTags.Add(tagName)
                        ' Only tags that pass the browse check count toward the limit; Exit For
                        ' leaves the loop early, and End SyncLock still releases the lock.
                        If matchingTags.Count >= 20 Then Exit For  ' Limit to 20 tags for analysis
                    End If
                End If
            Next
        End SyncLock

        tagsBuilder.AppendLine()
        tagsBuilder.AppendLine($"Tags matching pattern '{tagPattern}' (showing up to 20):")

        For Each tag In matchingTags
            tagsBuilder.AppendLine($"- {tag}")
        Next

        tagsBuilder.AppendLine()
        tagsBuilder.AppendLine("Use the read_tags tool to get current values for these tags.")
        tagsBuilder.AppendLine("Analyze the values and provide insights about:")
        tagsBuilder.AppendLine("1. Any values that appear abnormal")
        tagsBuilder.AppendLine("2. Potential correlations between tags")
        tagsBuilder.AppendLine("3. Suggested actions based on the data")

        ' The result has the MCP prompt shape: a messages array holding one user-role entry whose
        ' content is a text block.
        Dim messages As New JArray()
        messages.Add(New JObject() From {
            {"role", "user"},
            {"content", New JObject() From {
                {"type", "text"},
                {"text", tagsBuilder.ToString()}
            }}
        })

        Dim result As New JObject()
        result("description") = "Analyze tag values and provide insights"
        result("messages") = messages

        Return MCPProtocolHandler.CreateSuccessResponse(requestId, result)
    End Function

    ''' <summary>
    ''' Handle troubleshoot_alarms prompt
    ''' </summary>
    Private Shared Function HandleTroubleshootAlarmsPrompt(requestId As Object, session As MCPAuthenticatedSession) As String
        Dim promptText As New StringBuilder()
        promptText.AppendLine("You are troubleshooting alarms in an OAS (SolbeTix) system.")
        promptText.AppendLine()

        ' Get current alarm count directly from colAlarms
        Dim alarmCount As Integer = 0
        ' Only the count is taken under the lock, so the lock is held briefly and the prompt tells
        ' the client to fetch the details with get_alarms.
        SyncLock OASAlarms.colAlarms
            alarmCount = OASAlarms.colAlarms.Count
        End SyncLock

        promptText.AppendLine("Current Alarm Status:")
        promptText.AppendLine($"- Active Alarms: {alarmCount}")
        promptText.AppendLine($"- System Has Errors: {ModuleCommon.SystemErrorExists}")
        promptText.AppendLine()
        promptText.AppendLine("Use the get_alarms tool to retrieve the current active alarms.")
        promptText.AppendLine()
        promptText.AppendLine("For each alarm, analyze:")
        promptText.AppendLine("1. The alarm priority and severity")
        promptText.AppendLine("2. Possible root causes")
        promptText.AppendLine("3. Recommended troubleshooting steps")
        promptText.AppendLine("4. Any correlations with other alarms")
        promptText.AppendLine()
        promptText.AppendLine("Provide a prioritized action plan to resolve the alarms.")

        Dim messages As New JArray()
        messages.Add(New JObject() From {
            {"role", "user"},
            {"content", New JObject() From {
                {"type", "text"},
                {"text", promptText.ToString()}
            }}
        })

        Dim result As New JObject()
        result("description") = "Analyze current alarms and suggest resolutions"
        result("messages") = messages

        Return MCPProtocolHandler.CreateSuccessResponse(requestId, result)
    End Function

End Class
