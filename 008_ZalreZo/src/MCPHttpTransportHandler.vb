Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Turns one JSON-RPC POST body into one response string. A return of Nothing means no body should
''' be sent, which is how notifications are handled.
''' </summary>
Friend Class MCPHttpTransportHandler

    ''' <summary>
    ''' Writes a timestamped debug message to the OAS Engine console
    ''' </summary>
    Private Shared Sub McpLog(message As String)
        Console.WriteLine($"[{DateTime.Now:HH:mm:ss.fff}] {message}")
    End Sub

    ''' <summary>
    ''' Authenticate a request using the API key from Authorization header or query parameter
    ''' Returns the authenticated session or Nothing if authentication failed
    ''' </summary>
    Public Shared Function AuthenticateRequest(apiKey As String) As MCPAuthenticatedSession
        ' A missing key returns Nothing before any logging, so requests without a key are not
        ' recorded as failed attempts.
        If String.IsNullOrEmpty(apiKey) Then
            Return Nothing
        End If

        ' Validate API key format (must start with "oasmcp_")
        If Not apiKey.StartsWith("oasmcp_") Then
            If OASLogs.m_LogTransactionsMCP Then
                OASLogs.LogTransaction("MCP Auth: Invalid API key format - must start with 'oasmcp_'")
            End If
            Return Nothing
        End If

        ' Check if security system is ready
        If OASSecurity.Securities Is Nothing OrElse Not OASSecurity.Securities.Ready() Then
            ' While security is missing or not ready, every key is rejected, including valid ones.
            ' This case is logged as an error, not as a transaction.
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("MCP Auth: Security system not ready")
            End If
            Return Nothing
        End If

        ' Validate the API key (returns username and encrypted password)
        Dim username As String = ""
        Dim encryptedPassword As String = ""
        ' username and encryptedPassword are ByRef outputs. The session below is built from them
        ' only when this returns True.
        Dim isValid As Boolean = MCPApiKeys.ValidateApiKey(apiKey, username, encryptedPassword)

        ' This is logged before the validity check, so rejected keys also appear in the
        ' transaction log.
        If OASLogs.m_LogTransactionsMCP Then
            OASLogs.LogTransaction($"MCP Auth: API Key validation - User: {username}, Valid: {isValid}")
        End If

        If Not isValid Then
            Return Nothing
        End If

        ' Get user's security group
        Dim securityGroup As String = OASSecurity.Securities.GetGroupFromUser(username)

        ' Create authenticated session
        Dim session As New MCPAuthenticatedSession With {
            .ClientId = Guid.NewGuid().ToString(),  ' Generate unique client ID for HTTP sessions
            .Username = username,
            .EncryptedPassword = encryptedPassword,  ' Use encrypted password from validation
            .SecurityGroup = securityGroup,
            .AuthenticatedAt = DateTime.UtcNow,
            .LastActivity = DateTime.UtcNow
        }

        If OASLogs.m_LogTransactionsMCP Then
            OASLogs.LogTransaction($"MCP Auth: Success - User: {username}, Group: {securityGroup}")
        End If

        Return session
    End Function

    ''' <summary>
    ''' Process a POST request containing MCP message
    ''' </summary>
    Public Shared Function ProcessMessage(authSession As MCPAuthenticatedSession, messageJson As String) As String
        ' Check if MCP is licensed before processing
        If Not OASLicense.MCP_License Then
            ' The licence check comes before parsing. An unlicensed server answers even malformed
            ' bodies with -32001 and a null id.
            Return MCPProtocolHandler.CreateErrorResponse(Nothing, -32001, "MCP feature is not licensed. Please contact your administrator.")
        End If

        Try
            ' Parse JSON-RPC message
            Dim message As JObject = JObject.Parse(messageJson)
            ' This is Nothing when "method" is absent. No Case matches Nothing, so it falls to
            ' Case Else and the reply is "Method not found: ".
            Dim method As String = message.Value(Of String)("method")
            ' The raw token is kept unconverted, so numeric and string ids reach the response
            ' builders unchanged.
            Dim id As Object = message("id")
            Dim params As JToken = message("params")

            ' Debug log the request
            McpLog($"[MCP-HTTP] << {method} (id={If(id, "null")}, user={If(authSession?.Username, "anonymous")})")

            ' Log request if transaction logging is enabled
            If OASLogs.m_LogTransactionsMCP Then
                OASLogs.LogTransaction($"MCP Request: {method} (User: {If(authSession?.Username, "anonymous")})")
            End If

            ' Every branch of the Select sets this except the notification case, which returns
            ' early.
            Dim response As String = Nothing

            ' Handle different methods
            Select Case method
                Case "initialize"
                    ' Initialize doesn't require auth session yet
                    response = MCPProtocolHandler.HandleInitialize(id, params)

                ' Both the bare name and the "notifications/" form are accepted.
                Case "initialized", "notifications/initialized"
                    ' This is a notification (no id), don't send response
                    ' The client sends this after initialization is complete
                    McpLog($"[MCP-HTTP] >> (no response for notification)")
                    Return Nothing

                ' authSession can be Nothing here, so this method also accepts a key in params.
                Case "authenticate"
                    ' Handle authentication - can be done either:
                    ' 1. Via Authorization header (already authenticated)
                    ' 2. Via apiKey parameter in the authenticate call
                    If authSession IsNot Nothing Then
                        ' Already authenticated via header
                        Dim authResult As New JObject()
                        authResult("authenticated") = True
                        authResult("username") = authSession.Username
                        authResult("securityGroup") = authSession.SecurityGroup
                        response = MCPProtocolHandler.CreateSuccessResponse(id, authResult)
                    Else
                        ' Try to authenticate with apiKey in params
                        Dim apiKey As String = params?.Value(Of String)("apiKey")
                        If Not String.IsNullOrEmpty(apiKey) Then
                            ' The key from params goes through the same prefix, readiness and
                            ' validation checks as a header key. Only this reply uses the new
                            ' session.
                            Dim newSession = AuthenticateRequest(apiKey)
                            If newSession IsNot Nothing Then
                                Dim authResult As New JObject()
                                authResult("authenticated") = True
                                authResult("username") = newSession.Username
                                authResult("securityGroup") = newSession.SecurityGroup
                                response = MCPProtocolHandler.CreateSuccessResponse(id, authResult)
                            End If
                        End If
                        ' An empty key and a rejected key give the same -32001 reply, so the
                        ' client cannot tell which check failed.
                        If response Is Nothing Then
                            response = MCPProtocolHandler.CreateErrorResponse(id, -32001, "Invalid credentials")
                        End If
                    End If

                ' The list, call, read and get handlers all receive authSession, which may be
                ' Nothing.
                Case "tools/list"
                    response = MCPProtocolHandler.HandleToolsList(id, authSession)

                Case "tools/call"
                    ' Get the tool name for debug logging
                    Dim toolName As String = params?("name")?.ToString()
                    McpLog($"[MCP-HTTP] .. tools/call: {toolName}, calling handler...")

                    response = MCPProtocolHandler.HandleToolsCall(id, params, authSession)

                    McpLog($"[MCP-HTTP] .. tools/call: Handler returned")

                Case "resources/list"
                    response = MCPProtocolHandler.HandleResourcesList(id, authSession)

                Case "resources/read"
                    response = MCPProtocolHandler.HandleResourcesRead(id, params, authSession)

                Case "prompts/list"
                    response = MCPProtocolHandler.HandlePromptsList(id, authSession)

                Case "prompts/get"
                    response = MCPProtocolHandler.HandlePromptsGet(id, params, authSession)

                Case "ping"
                    response = MCPProtocolHandler.HandlePing(id)

                Case Else
                    response = MCPProtocolHandler.CreateErrorResponse(id, -32601, "Method not found: " & method)
            End Select

            ' Debug log the response
            If response IsNot Nothing Then
                ' Only the console line is shortened. A 250-character response logs its first 100
                ' characters plus "...", and the full text is still returned.
                Dim responsePreview As String = If(response.Length > 100, response.Substring(0, 100) & "...", response)
                McpLog($"[MCP-HTTP] >> {responsePreview}")
            End If

            Return response

        Catch ex As Exception
            McpLog($"[MCP-HTTP] !! Internal error: {ex.Message}")
            ' The id may not have been parsed, so this error always carries a null id.
            Return MCPProtocolHandler.CreateErrorResponse(Nothing, -32603, "Internal error: " & ex.Message)
        End Try

    End Function

End Class
