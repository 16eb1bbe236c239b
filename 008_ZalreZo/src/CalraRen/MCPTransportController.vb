Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Mvc
Imports System.IO
Imports System.Text

Namespace CalraRen

    ''' <summary>
    ''' MCP Streamable HTTP Transport Controller
    ''' Implements the MCP Streamable HTTP Transport specification.
    ''' 
    ''' Per-request authentication via API keys:
    ''' - Header: X-MCP-API-Key: oasmcp_xxxxx
    ''' - Or: Authorization: Bearer oasmcp_xxxxx
    ''' 
    ''' Endpoints:
    ''' - POST /mcp - JSON-RPC requests/notifications
    ''' - GET /mcp - SSE stream with heartbeat (or capability info)
    ''' 
    ''' SECURITY MODEL:
    ''' Each HTTP request is treated as a separate "connection". Authentication happens
    ''' per-request based on the API key provided. This eliminates session-hijacking risks
    ''' from Mcp-Session-Id headers since Session IDs are no longer used for authentication.
    ''' </summary>
    <Route("/mcp")>
    Public Class MCPTransportController
        Inherits Controller

        ''' <summary>
        ''' Extract API key from request headers
        ''' </summary>
        Private Function ExtractApiKey() As String
            ' Try X-MCP-API-Key header first
            Dim apiKey = Request.Headers("X-MCP-API-Key").FirstOrDefault()
            ' The X-MCP-API-Key header wins when both headers are present; Authorization is read
            ' only if it is missing or empty.
            If String.IsNullOrEmpty(apiKey) Then
                ' Try Authorization header with Bearer prefix
                Dim authHeader = Request.Headers("Authorization").FirstOrDefault()
                ' The "Bearer " scheme is matched case-insensitively, so "bearer oasmcp_abc" is
                ' accepted too.
                If Not String.IsNullOrEmpty(authHeader) AndAlso authHeader.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then
                    ' Substring(7) drops "Bearer " including its space, and Trim removes extra
                    ' padding, e.g. "Bearer  oasmcp_abc " gives "oasmcp_abc".
                    apiKey = authHeader.Substring(7).Trim()
                End If
            End If
            ' This is Nothing or empty when no key was sent, and it is passed to
            ' AuthenticateRequest as is.
            Return apiKey
        End Function

        ''' <summary>
        ''' POST /mcp - Handle JSON-RPC messages (requests, responses, notifications)
        ''' 
        ''' Per-request authentication: Each request must include a valid API key.
        ''' </summary>
        <HttpPost("")>
        Public Async Function StreamableHTTP() As Task(Of IActionResult)
            ' License gate check
            If Not FENREVELLicense.MCP_License Then
                ' The body is never read here, and Content sends HTTP 200, so the missing license
                ' shows only in the JSON-RPC error code.
                Dim errorResponse = MCPProtocolHandler.CreateErrorResponse(Nothing, -32001, "MCP feature is not licensed. Please contact your administrator.")
                Return Content(errorResponse, "application/json", Encoding.UTF8)
            End If

            Dim requestStartTime = DateTime.UtcNow
            ' This stays 0 if reading the body throws before LogRequest runs, so the catch logs
            ' against id 0.
            Dim requestId As Integer = 0

            Try
                ' Read request body
                Dim body As String
                ' The body is read once into a string, and disposing the reader also closes
                ' Request.Body.
                Using reader As New StreamReader(Request.Body, Encoding.UTF8)
                    body = Await reader.ReadToEndAsync()
                End Using

                ' Log the incoming request
                requestId = MCPDebugLogger.LogRequest(Request, body)

                ' Authenticate this request using the API key from the headers
                Dim session = MCPHttpTransportHandler.AuthenticateRequest(ExtractApiKey())

                ' Authentication has already run at this point, and a whitespace-only body counts
                ' as empty; -32600 goes out with HTTP 400.
                If String.IsNullOrWhiteSpace(body) Then
                    Dim errorResponse = MCPProtocolHandler.CreateErrorResponse(Nothing, -32600, "Empty request body")
                    MCPDebugLogger.LogResponse(requestId, 400, errorResponse, DateTime.UtcNow - requestStartTime)
                    Return New ContentResult With {.Content = errorResponse, .ContentType = "application/json; charset=utf-8", .StatusCode = 400}
                End If

                ' Process the message (per-request session)
                Dim responseJson = MCPHttpTransportHandler.ProcessMessage(session, body)

                ' A null or empty result means there is nothing to answer, as for a notification,
                ' so the reply is 202 with no body.
                If String.IsNullOrEmpty(responseJson) Then
                    ' Notification - return 202 Accepted with no body
                    MCPDebugLogger.LogResponse(requestId, 202, "(notification - no response body)", DateTime.UtcNow - requestStartTime)
                    Return StatusCode(202)
                End If

                ' Log and return JSON-RPC response
                MCPDebugLogger.LogResponse(requestId, 200, responseJson, DateTime.UtcNow - requestStartTime)
                Return Content(responseJson, "application/json", Encoding.UTF8)

            Catch ex As Exception
                ' Failures from reading, logging, authenticating and processing all end here.
                MCPDebugLogger.LogError(requestId, ex)

                ' The service error log gets an entry only when m_LogErrors is set; the debug log
                ' always does.
                If FENREVELLogs.m_LogErrors Then
                    FENREVELLogs.LogError("MCP Streamable HTTP Error: " & ex.Message)
                End If

                ' The id is Nothing because the request id is not known here, and Content sends
                ' HTTP 200 while the debug log records 500.
                Dim errorResponse = MCPProtocolHandler.CreateErrorResponse(Nothing, -32603, ex.Message)
                MCPDebugLogger.LogResponse(requestId, 500, errorResponse, DateTime.UtcNow - requestStartTime)
                Return Content(errorResponse, "application/json", Encoding.UTF8)
            End Try
        End Function

        ''' <summary>
        ''' GET /mcp - Establish SSE stream OR return capability info.
        ''' 
        ''' If Accept: text/event-stream is provided, establishes an SSE stream with heartbeats.
        ''' Otherwise, returns a simple capability response.
        ''' 
        ''' This endpoint helps with Copilot connection testing.
        ''' </summary>
        <HttpGet("")>
        Public Async Function StreamableHTTPGet() As Task
            ' License gate check - for GET we need to write headers first
            If Not FENREVELLicense.MCP_License Then
                ' This action writes the response itself, so status and content type must be set
                ' before the first write sends the headers.
                Response.StatusCode = 403
                Response.ContentType = "application/json"
                Dim errorResponse = MCPProtocolHandler.CreateErrorResponse(Nothing, -32001, "MCP feature is not licensed. Please contact your administrator.")
                Await Response.WriteAsync(errorResponse)
                Return
            End If

            Dim requestStartTime = DateTime.UtcNow
            ' A GET has no body, so a fixed text is logged in its place.
            Dim requestId = MCPDebugLogger.LogRequest(Request, "(GET SSE stream request)")

            ' Check if client wants SSE stream
            Dim acceptHeader = Request.Headers("Accept").FirstOrDefault()
            ' Only the first Accept value is checked, using a case-sensitive substring test, so
            ' "application/json, text/event-stream" also opens a stream.
            If acceptHeader IsNot Nothing AndAlso acceptHeader.Contains("text/event-stream") Then
                ' Establish SSE stream with heartbeat
                MCPDebugLogger.Log($"[SSE] #{requestId} Starting SSE stream, will send heartbeats")

                Response.StatusCode = 200
                Response.ContentType = "text/event-stream"
                ' These headers stop intermediaries from caching or closing the long-lived stream.
                Response.Headers("Cache-Control") = "no-cache"
                Response.Headers("Connection") = "keep-alive"
                Response.Headers("X-Accel-Buffering") = "no" ' Disable nginx buffering

                ' Get cancellation token that fires when client disconnects
                Dim cancellationToken = HttpContext.RequestAborted

                ' Connection stays open for heartbeats - this is the SSE stream
                Try
                    ' Send initial event
                    Dim initialEvent = $"event: open{vbLf}data: connected{vbLf}{vbLf}"
                    ' Each SSE line ends in LF and a blank line ends the event; flushing at once
                    ' sends the headers and the open event without waiting for the first delay.
                    Await Response.Body.WriteAsync(Encoding.UTF8.GetBytes(initialEvent), cancellationToken)
                    Await Response.Body.FlushAsync(cancellationToken)

                    ' The loop ends only when the client disconnects or a write or delay throws.
                    While Not cancellationToken.IsCancellationRequested
                        ' Send heartbeat every 30 seconds
                        Dim heartbeatEvent = $": heartbeat {DateTime.UtcNow:O}{vbLf}{vbLf}"
                        ' A line starting with ":" is an SSE comment that clients ignore; it keeps
                        ' an idle connection from timing out.
                        Await Response.Body.WriteAsync(Encoding.UTF8.GetBytes(heartbeatEvent), cancellationToken)
                        Await Response.Body.FlushAsync(cancellationToken)

                        ' Wait 30 seconds or until cancelled
                        Await Task.Delay(30000, cancellationToken)
                    End While
                Catch ex As OperationCanceledException
                    ' Client disconnected - this is expected
                    MCPDebugLogger.Log($"[SSE] #{requestId} Client disconnected after {(DateTime.UtcNow - requestStartTime).TotalSeconds:F1}s")
                Catch ex As Exception
                    ' The response has already started, so the only option left is to log the
                    ' error.
                    MCPDebugLogger.Log($"[SSE] #{requestId} Error: {ex.Message}")
                End Try

                ' A stream request never receives the capability document.
                Return
            End If

            ' No SSE header - return capability info
            MCPDebugLogger.Log($"[GET] #{requestId} Regular GET request, returning capabilities")

            ' No API key is read on this path, so every caller gets the same fixed document.
            Dim capabilitiesJson = Newtonsoft.Json.JsonConvert.SerializeObject(New With {
                .jsonrpc = "2.0",
                .result = New With {
                    .protocolVersion = "2024-11-05",
                    .serverInfo = New With {
                        .name = "FENREVELEngine-MCP",
                        .version = "1.0.0"
                    },
                    .capabilities = New With {
                        .tools = New With {.listChanged = True},
                        .resources = New With {.subscribe = False, .listChanged = True},
                        .prompts = New With {.listChanged = True}
                    },
                    .authentication = New With {
                        .stateless = True,
                        .required = True,
                        .format = "oasmcp_xxxxx",
                        .note = "Each request must include API key in Authorization header"
                    }
                }
            })

            MCPDebugLogger.LogResponse(requestId, 200, capabilitiesJson, DateTime.UtcNow - requestStartTime)

            ' Status and content type are set before the first write, for the same reason as the
            ' license branch above.
            Response.StatusCode = 200
            Response.ContentType = "application/json"
            Await Response.WriteAsync(capabilitiesJson)
        End Function

    End Class

End Namespace
