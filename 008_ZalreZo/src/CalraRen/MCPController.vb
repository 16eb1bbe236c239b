' HTTP endpoints for an MCP feature: one issues an API key for a named user, and one reports the
' server state. Key generation runs a fixed chain of gates, each with its own status code: license
' (403), then a valid session (401), then the caller's SecurityAdmin right (401), then a non-empty
' username (400), then security readiness (503). Only after all of these is a key created. The
' model classes shape the JSON bodies and inherit status and messages from Response.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
    Public Class MCPController
        Inherits RESTControllerBase

        <HttpPost("mcp/apikey")>
        Public Function GenerateApiKey(<FromBody> request As MCPApiKeyRequest) As IActionResult

            ' Check if MCP is licensed first
            If Not FENREVELLicense.MCP_License Then
                ' This check sits outside the Try block, so an exception thrown here is not turned
                ' into the 500 response below.
                Return New ObjectResult(New Response With {.status = "ERROR", .messages = New List(Of String) From {"MCP feature is not licensed. Please contact your administrator."}}) With {.StatusCode = 403}
            End If

            Try
                ' Validate that the current user has SECURITY admin rights
                If session Is Nothing OrElse Not session.Valid Then
                    Return New UnauthorizedObjectResult(New Response With {.status = "ERROR", .messages = New List(Of String) From {"Authentication required"}})
                End If

                ' Check if current user has security admin rights
                Dim ErrMess As String = ""
                ' This checks the caller's own rights, not those of the target username. The
                ' message filled into ErrMess is dropped, and the caller always receives the fixed
                ' text.
                If Not FENREVELUsers.ValidUserID(session.Username, session.CryptPassword, "SecurityAdmin", ErrMess, False) Then
                    Return New UnauthorizedObjectResult(New Response With {.status = "ERROR", .messages = New List(Of String) From {"Security admin privileges required"}})
                End If

                ' Validate request
                If request Is Nothing OrElse String.IsNullOrEmpty(request.username) Then
                    Return New BadRequestObjectResult(New Response With {.status = "ERROR", .messages = New List(Of String) From {"Username is required"}})
                End If

                ' Check if security is available
                If FENREVELSecurity.Securities Is Nothing OrElse Not FENREVELSecurity.Securities.Ready() Then
                    ' 503 marks a temporary condition, so the same request may succeed once
                    ' security reports Ready.
                    Return New ObjectResult(New Response With {.status = "ERROR", .messages = New List(Of String) From {"Security system not ready"}}) With {.StatusCode = 503}
                End If

                ' Generate API key for the specified user
                Dim ApiKey As String = MCPApiKeys.CreateApiKeyForUser(request.username)

                ' A Nothing or empty key both become 404, so an unknown user and a failed
                ' generation look the same to the client.
                If String.IsNullOrEmpty(ApiKey) Then
                    Return New NotFoundObjectResult(New Response With {.status = "ERROR", .messages = New List(Of String) From {"User not found or API key generation failed"}})
                End If

                Return New OkObjectResult(New MCPApiKeyResponse With {
                    .status = "OK",
                    .apiKey = ApiKey,
                    .username = request.username
                })

            Catch ex As Exception
                ' The exception text is appended to the message, so for example "API key
                ' generation failed: timeout" reaches the client.
                Return New ObjectResult(New Response With {.status = "ERROR", .messages = New List(Of String) From {"API key generation failed: " & ex.Message}}) With {.StatusCode = 500}
            End Try
        End Function


        ''' <summary>
        ''' Get MCP server status information including HTTP and TCP ports
        ''' </summary>
        <HttpGet("mcp/status")>
        Public Function GetStatus() As IActionResult

            Try
                ' Every value is read at request time. If any one of these reads throws, the whole
                ' reply becomes a 500 that carries only the exception message.
                Return New OkObjectResult(New MCPStatusResponse With {
                    .status = "OK",
                    .licensed = FENREVELLicense.MCP_License,
                    .tcpPort = ModuleCommon.MCPPortNumber,
                    .httpPort = ModuleCommon.RESTWebPortNumber,
                    .tcpServerRunning = MCPServerHost.IsRunning,
                    .tcpListenerActive = MCPServerHost.IsListenerActive,
                    .connectedClients = MCPServerHost.ConnectedClientCount
                })

            Catch ex As Exception
                Return New ObjectResult(New Response With {.status = "ERROR", .messages = New List(Of String) From {ex.Message}}) With {.StatusCode = 500}
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Request model for API key generation
    ''' </summary>
    Public Class MCPApiKeyRequest
        ''' <summary>
        ''' Bound from the JSON body. A missing body or an empty value is rejected with 400 before
        ''' any key work begins.
        ''' </summary>
        Public Property username As String
    End Class

    ''' <summary>
    ''' Response model for API key generation including the username
    ''' </summary>
    Public Class MCPApiKeyResponse
        Inherits Response
        ''' <summary>
        ''' The new key is returned in the response body, next to the echoed username.
        ''' </summary>
        Public Property apiKey As String
        Public Property username As String
    End Class


    ''' <summary>
    ''' Response model for MCP status
    ''' </summary>
    Public Class MCPStatusResponse
        Inherits Response
        Public Property licensed As Boolean
        Public Property tcpPort As Integer
        Public Property httpPort As Integer
        ''' <summary>
        ''' The running flag and the listener flag are reported apart, so a running server whose
        ''' listener is inactive shows as true and false.
        ''' </summary>
        Public Property tcpServerRunning As Boolean
        Public Property tcpListenerActive As Boolean
        Public Property connectedClients As Integer
    End Class
End Namespace
