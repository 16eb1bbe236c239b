' Runs the MCP TCP server: one plaintext listener, one TLS listener, or both, each on its own
' background thread, accepting connections and giving every client a dedicated handler thread. A
' client's bytes are decoded as UTF-8, split into whole JSON objects by brace matching, and
' dispatched on the JSON-RPC "method" field to MCPProtocolHandler or to the local authenticate
' handler. Each reply goes back on the same stream followed by a line feed. The threads share the
' running flag, the cancellation token and the client table. StartMCPServer must run before any
' loop does work, and StopMCPServer clears the flag so that every loop exits within its next
' polling interval.
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json.Linq

''' <summary>
''' MCP Server Host - TCP listener for MCP clients
''' Handles incoming connections, authentication, and message routing
''' </summary>
Friend Class MCPServerHost

    ''' <summary>
    ''' Created and started by ListenerLoop on its own thread, then read here by StopMCPServer and
    ''' IsListenerActive.
    ''' </summary>
    Private Shared _listener As TcpListener
    ''' <summary>
    ''' A new source is made on each start; the accept loops check its token together with
    ''' _isRunning.
    ''' </summary>
    Private Shared _cancellationTokenSource As CancellationTokenSource
    Private Shared _listenerThread As Thread
    ''' <summary>
    ''' Set by SecureListenerLoop so that StopMCPServer can stop the TLS listener from another
    ''' thread.
    ''' </summary>
    Private Shared _secureListener As TcpListener
    Private Shared _secureListenerThread As Thread
    ''' <summary>
    ''' Every loop in the class tests this flag, so clearing it is what ends accept loops and client
    ''' loops.
    ''' </summary>
    Private Shared _isRunning As Boolean = False

    ' MCP-only logger: writes to console so it appears in manual (non-service) runs.
    Private Shared Sub McpLog(message As String)
        ' Prefixes a local time stamp to the millisecond, for example "[14:03:07.250] message".
        Console.WriteLine($"[{DateTime.Now:HH:mm:ss.fff}] {message}")
    End Sub

    ' Connected clients tracking
    Private Shared ReadOnly _connectedClients As New Hashtable

    ''' <summary>
    ''' Start the MCP Server
    ''' </summary>
    Friend Shared Sub StartMCPServer()
        ' A second call while running does nothing, which keeps a port from being bound twice.
        If _isRunning Then Return

        Try

            If m_LogTransactionsMCP Then LogTransaction("MCP Server: Starting on port " & MCPPortNumber.ToString)

            ' The token is created before any thread starts, because both loops read it in their
            ' first loop condition.
            _cancellationTokenSource = New CancellationTokenSource()
            _isRunning = True

            ' The plaintext listener starts only when it is not disabled, so a server may have
            ' only the TLS listener.
            If Not OASNetwork.PlaintextMcpDisabled() Then
                _listenerThread = New Thread(AddressOf ListenerLoop)
                _listenerThread.IsBackground = True
                _listenerThread.Name = "MCPServerListener"
                _listenerThread.Start()
                If m_LogTransactionsMCP Then LogTransaction("MCP Server: Plaintext listener started on port " & MCPPortNumber.ToString)
            End If

            If OASNetwork.SecureMcpEnabled Then
                _secureListenerThread = New Thread(AddressOf SecureListenerLoop)
                _secureListenerThread.IsBackground = True
                _secureListenerThread.Name = "MCPServerSecureListener"
                _secureListenerThread.Start()
                If m_LogTransactionsMCP Then LogTransaction("MCP Server: Secure (TLS) listener started on port " & SecureMcpPort.ToString)
            End If


        Catch ex As Exception
            ' The flag is reset so that a later StartMCPServer call is not skipped by the guard at
            ' the top.
            _isRunning = False
            LogSystemErrorWithStack(0, True, "Service", "MCP Server", "Error", 1, "MCP Server could not start: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
        End Try
    End Sub

    ''' <summary>
    ''' Stop the MCP Server
    ''' </summary>
    Friend Shared Sub StopMCPServer()
        If Not _isRunning Then Return

        Try

            If m_LogTransactionsMCP Then LogTransaction("MCP Server: Stopping...")

            ' The flag is cleared before the token is cancelled and the listeners are stopped, so
            ' every loop sees shutdown on its next check.
            _isRunning = False
            _cancellationTokenSource?.Cancel()

            ' Disconnect all clients
            SyncLock _connectedClients.SyncRoot
                ' Each disconnect has its own Try, so one client that throws does not stop the
                ' others from being disconnected.
                For Each client As MCPClientConnection In _connectedClients.Values
                    Try
                        client.Disconnect()
                    Catch
                    End Try
                Next
                ' HandleClient later checks Contains before removing, so this clear does not
                ' conflict with its cleanup.
                _connectedClients.Clear()
            End SyncLock

            ' Stop listener
            _listener?.Stop()

            ' Wait for listener thread to complete
            _listenerThread?.Join(TimeSpan.FromSeconds(5))

            ' Stop secure listener
            _secureListener?.Stop()
            ' Each join waits at most 5 seconds; a loop that is polling notices the cleared flag
            ' within about 100 ms.
            _secureListenerThread?.Join(TimeSpan.FromSeconds(5))

            ' Clearing the fields makes IsListenerActive report False and lets the next start
            ' publish new listeners.
            _listener = Nothing
            _secureListener = Nothing

            If m_LogTransactionsMCP Then LogTransaction("MCP Server: Stopped")

        Catch ex As Exception
            LogError("MCP Server: Error stopping server - " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Restart the MCP Server (for configuration changes)
    ''' </summary>
    Friend Shared Sub RestartMCPServer()
        ' Stop runs first so the running guard in StartMCPServer lets the new start go ahead.
        Try
            StopMCPServer()
            StartMCPServer()
        Catch ex As Exception
            LogError("MCP Server: Restart failed - " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Main listener loop - accepts incoming connections
    ''' </summary>
    Private Shared Sub ListenerLoop()
        Dim listener As TcpListener = Nothing
        Try
            ' Binds on every local IPv4 interface at the configured MCP port.
            listener = New TcpListener(IPAddress.Any, MCPPortNumber)
            ' Published to the shared field before Start so that StopMCPServer can stop it from
            ' another thread.
            _listener = listener
            listener.Start()

            ' Pending is polled with a 100 ms sleep instead of a blocking accept, so the loop
            ' tests the flag and token regularly.
            While _isRunning AndAlso Not _cancellationTokenSource.Token.IsCancellationRequested
                Try
                    If _listener.Pending() Then
                        Dim client = _listener.AcceptTcpClient()
                        StartClient(client, Nothing)
                    Else
                        Thread.Sleep(100)
                    End If
                Catch ex As SocketException When ex.SocketErrorCode = SocketError.Interrupted
                    Exit While
                End Try
            End While
        Catch ex As Exception
            ' Errors are logged only while the server should be running; errors raised during
            ' shutdown are not logged.
            If _isRunning Then
                LogError("MCP Server: Listener error - " & ex.Message)
            End If
        Finally
            ' The local reference is stopped only once shutdown has begun; StopMCPServer also
            ' stops the listener through the shared field.
            If Not _isRunning Then
                Try : listener?.Stop() : Catch : End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Secure listener loop — accepts TLS connections. The TLS handshake for each
    ''' connection is done on a worker thread before the authenticated stream is
    ''' passed to StartClient, so accepting further connections is never blocked.
    ''' </summary>
    Private Shared Sub SecureListenerLoop()
        Dim listener As TcpListener = Nothing
        Try
            ' Same polling design as ListenerLoop, but bound to the secure port.
            listener = New TcpListener(IPAddress.Any, SecureMcpPort)
            _secureListener = listener
            listener.Start()

            While _isRunning AndAlso Not _cancellationTokenSource.Token.IsCancellationRequested
                Try
                    If _secureListener.Pending() Then
                        ' tcpClient is declared inside the loop, so each worker lambda captures
                        ' its own connection.
                        Dim tcpClient = _secureListener.AcceptTcpClient()
                        ' Handoff: do the (potentially slow) handshake on a worker so
                        ' accept of the next connection isn't blocked.
                        Dim worker As New Thread(Sub() SecureHandshakeAndStart(tcpClient))
                        ' Background threads do not keep the process alive, so a stuck handshake
                        ' cannot block process exit.
                        worker.IsBackground = True
                        worker.Name = "MCPSecureHandshake"
                        worker.Start()
                    Else
                        Thread.Sleep(100)
                    End If
                Catch ex As SocketException When ex.SocketErrorCode = SocketError.Interrupted
                    Exit While
                End Try
            End While
        Catch ex As Exception
            If _isRunning Then
                LogError("MCP Server: Secure listener error - " & ex.Message)
            End If
        Finally
            If Not _isRunning Then
                Try : listener?.Stop() : Catch : End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Perform the TLS handshake using the node TLS cert, then hand the stream off
    ''' to StartClient. Runs on a worker thread.
    ''' </summary>
    Private Shared Sub SecureHandshakeAndStart(client As TcpClient)
        Dim ssl As SslStream = Nothing
        Try
            ' With no node certificate there is nothing to present in a handshake, so the
            ' connection is closed at once.
            Dim serverCert As X509Certificate2 = ZalreZo.CalraRen.RESTAPI.GetNodeServerCert()
            If serverCert Is Nothing Then
                LogError("MCP Server: Secure connection rejected - no node certificate available.")
                Try : client.Close() : Catch : End Try
                Return
            End If

            ' leaveInnerStreamOpen is False, so disposing the SslStream also closes the network
            ' stream under it.
            ssl = New SslStream(client.GetStream(), False)
            ' Server-side handshake with no client certificate required and no revocation check.
            ssl.AuthenticateAsServer(serverCert, False, False)
            ' The client is registered only after a successful handshake, so a failed one never
            ' reaches _connectedClients.
            StartClient(client, ssl)
        Catch ex As Exception
            If m_LogTransactionsMCP Then
                LogTransaction("MCP Server: Secure handshake failed - " & ex.Message)
            End If
            ' On failure the partly built SslStream and the TCP client are both released here,
            ' because no connection object owns them yet.
            Try : ssl?.Dispose() : Catch : End Try
            Try : client.Close() : Catch : End Try
        End Try
    End Sub

    ''' <summary>
    ''' Start handling a new client connection
    ''' </summary>
    Private Shared Sub StartClient(client As TcpClient, secureStream As System.IO.Stream)
        ' A GUID string such as "3f2a9c1e-..." is 36 characters long; its first 8 characters serve
        ' as the short id in thread names and logs.
        Dim clientId As String = Guid.NewGuid().ToString()
        Dim clientConnection As New MCPClientConnection(client, clientId)

        If secureStream IsNot Nothing Then
            ' For TLS the authenticated stream is attached, so the connection's Stream returns it
            ' instead of the raw socket stream.
            clientConnection.AttachSecureStream(secureStream)
        End If

        ' Register client
        SyncLock _connectedClients.SyncRoot
            ' The client is registered under the lock before its thread starts, so StopMCPServer
            ' can always find it and disconnect it.
            _connectedClients.Add(clientId, clientConnection)
        End SyncLock

        ' Start client handler thread
        Dim clientThread As New Thread(Sub() HandleClient(clientConnection))
        clientThread.IsBackground = True
        clientThread.Name = "MCPClient_" & clientId.Substring(0, 8)
        clientThread.Start()

        If m_LogTransactionsMCP Then LogTransaction("MCP Server: Client connected - " & clientId & If(secureStream IsNot Nothing, " (TLS)", ""))
    End Sub

    ''' <summary>
    ''' Handle messages from a connected client
    ''' </summary>
    Private Shared Sub HandleClient(client As MCPClientConnection)
        ' A VB array bound is the last index, so this buffer holds 8193 bytes.
        Dim buffer(8192) As Byte
        Dim messageBuffer As New StringBuilder()
        ' The decoder keeps state between reads, so a multi-byte UTF-8 character split across two
        ' reads is still decoded correctly.
        Dim utf8Decoder As Decoder = Encoding.UTF8.GetDecoder()
        ' Sized by GetMaxCharCount, so one full read always fits in the char buffer.
        Dim charBuffer(Encoding.UTF8.GetMaxCharCount(buffer.Length)) As Char

        Try
            Dim stream As IO.Stream = client.Stream
            If stream Is Nothing Then Exit Sub

            ' The loop ends when the client disconnects or the server stops.
            While client.IsConnected AndAlso _isRunning
                Try
                    ' DataAvailable is polled with a 10 ms sleep, so Read is entered only when
                    ' bytes are waiting.
                    If client.DataAvailable Then
                        Dim bytesRead = stream.Read(buffer, 0, buffer.Length)
                        ' A zero-byte read means the remote side closed the connection.
                        If bytesRead > 0 Then
                            Dim charCount = utf8Decoder.GetChars(buffer, 0, bytesRead, charBuffer, 0)
                            messageBuffer.Append(charBuffer, 0, charCount)

                            ' Process complete messages (newline-delimited JSON)
                            Dim completeMessages = ExtractCompleteMessages(messageBuffer)

                            For Each message In completeMessages
                                ' Process the message and get response
                                Dim response = ProcessMCPMessage(client, message)

                                ' Notifications give Nothing, and nothing is written back for
                                ' them.
                                If Not String.IsNullOrEmpty(response) Then
                                    ' Each reply is UTF-8 and ends with a line feed, which gives
                                    ' the client newline-delimited output.
                                    Dim responseBytes = Encoding.UTF8.GetBytes(response & vbLf)
                                    stream.Write(responseBytes, 0, responseBytes.Length)
                                    stream.Flush()
                                End If
                            Next
                        Else
                            Exit While ' Connection closed
                        End If
                    Else
                        Thread.Sleep(10)
                    End If
                Catch ex As Exception When TypeOf ex Is IO.IOException OrElse
                                       TypeOf ex Is ObjectDisposedException
                    Exit While
                End Try
            End While
        Catch ex As Exception
            If m_LogTransactionsMCP Then LogTransaction("MCP Server: Client error - " & ex.Message)
        Finally
            ' Cleanup
            SyncLock _connectedClients.SyncRoot
                ' StopMCPServer may already have cleared the table, which is why Contains is
                ' checked before Remove.
                If _connectedClients.Contains(client.ClientId) Then
                    _connectedClients.Remove(client.ClientId)
                End If
            End SyncLock

            ' Called on every exit path, even when StopMCPServer already disconnected this client.
            client.Disconnect()
            If m_LogTransactionsMCP Then LogTransaction("MCP Server: Client disconnected - " & client.ClientId)
        End Try
    End Sub

    ''' <summary>
    ''' Extract complete JSON messages from buffer
    ''' </summary>
    Private Shared Function ExtractCompleteMessages(buffer As StringBuilder) As List(Of String)
        ' The whole buffer is scanned from the start on each call; no parse state is kept between
        ' calls.
        Dim messages As New List(Of String)
        Dim content = buffer.ToString()

        ' Simple approach: look for complete JSON objects (starting with { and ending with })
        ' For newline-delimited JSON, each line is a complete message

        Dim braceCount As Integer = 0
        ' braceCount counts { depth outside strings, and messageStart marks where the current
        ' top-level object began.
        Dim messageStart As Integer = 0
        Dim inString As Boolean = False
        Dim escapeNext As Boolean = False

        For i = 0 To content.Length - 1
            Dim c = content(i)

            If escapeNext Then
                escapeNext = False
                Continue For
            End If

            ' A backslash makes the next character skip all checks, so an escaped quote does not
            ' toggle inString.
            If c = "\"c Then
                escapeNext = True
                Continue For
            End If

            If c = """"c Then
                inString = Not inString
                Continue For
            End If

            ' Braces inside strings are ignored. With {"a":"}"}{"b":1 the } at index 6 is inside a
            ' string, depth returns to 0 at index 8, and the 9-character object is taken.
            If inString Then Continue For

            If c = "{"c Then
                If braceCount = 0 Then messageStart = i
                braceCount += 1
            ElseIf c = "}"c Then
                braceCount -= 1
                ' Depth back to zero closes a top-level object, so several objects in one read
                ' each become a separate message.
                If braceCount = 0 Then
                    ' Complete message found
                    Dim message = content.Substring(messageStart, i - messageStart + 1)
                    messages.Add(message)
                End If
            End If
        Next

        ' Remove processed messages from buffer
        If messages.Count > 0 Then
            ' Everything up to the end of the last complete object is removed, including text
            ' between objects. In the example above, LastIndexOf gives 0 and 0 + 9 = 9, so {"b":1
            ' remains.
            Dim lastMessage = messages(messages.Count - 1)
            Dim lastEndIndex = content.LastIndexOf(lastMessage) + lastMessage.Length
            buffer.Remove(0, lastEndIndex)
        End If

        Return messages
    End Function

    ''' <summary>
    ''' Process incoming MCP message and generate response
    ''' </summary>
    Private Shared Function ProcessMCPMessage(client As MCPClientConnection, message As String) As String

        ' License check -- if the license was revoked after boot, fail every request.
        If Not MCP_License Then
            Try
                ' The id is read from the message so the error can be matched to its request; if
                ' the message does not parse, the id is null.
                Dim rid As Object = Newtonsoft.Json.Linq.JObject.Parse(message)("id")
                Return MCPProtocolHandler.CreateErrorResponse(rid, -32001, "MCP feature is not licensed. Please contact your administrator.")
            Catch
                Return MCPProtocolHandler.CreateErrorResponse(Nothing, -32001, "MCP feature is not licensed. Please contact your administrator.")
            End Try
        End If

        Try
            ' Invalid JSON, or JSON that is not an object, raises a JsonException here and becomes
            ' error -32700 below.
            Dim request As JObject = Newtonsoft.Json.Linq.JObject.Parse(message)
            ' A missing method gives Nothing, which falls through to the Case Else error.
            Dim requestMethod As String = request.Value(Of String)("method")
            Dim requestId As Object = request("id")
            Dim requestParams As JToken = request("params")

            ' If(requestId, "null") shows the text null in the log when the request has no id.
            McpLog($"[MCP-TCP] << {requestMethod} (id={If(requestId, "null")}, client={client.ClientId.Substring(0, 8)}, auth={client.IsAuthenticated})")

            If m_LogTransactionsMCP Then LogTransaction("MCP Server: Processing method - " & requestMethod & " (Client: " & client.ClientId.Substring(0, 8) & ", Authenticated: " & client.IsAuthenticated.ToString & ")")

            Dim response As String = Nothing

            ' Handlers that need a session get it from the connection; the session may be Nothing,
            ' and the handler receives it either way.
            Select Case requestMethod
                Case "initialize"
                    response = MCPProtocolHandler.HandleInitialize(requestId, requestParams)

                ' Both notification names return Nothing, so HandleClient sends nothing.
                Case "initialized", "notifications/initialized"
                    McpLog("[MCP-TCP] >> (no response for notification)")
                    Return Nothing

                Case "authenticate"
                    response = HandleAuthenticate(client, requestId, requestParams)

                Case "tools/list"
                    Dim session = client.GetAuthenticatedSession()
                    If session Is Nothing Then McpLog("[MCP-TCP] !! tools/list - No authenticated session")
                    response = MCPProtocolHandler.HandleToolsList(requestId, session)

                Case "tools/call"
                    ' A tool call without params is still passed on, with a null tool name in the
                    ' log.
                    Dim toolName = If(requestParams IsNot Nothing, requestParams("name")?.ToString(), Nothing)
                    McpLog($"[MCP-TCP] .. tools/call: {toolName}")
                    Dim session = client.GetAuthenticatedSession()
                    If session Is Nothing Then
                        McpLog("[MCP-TCP] !! tools/call - No authenticated session")
                    Else
                        McpLog($"[MCP-TCP] .. tools/call: User={session.Username}, calling handler...")
                    End If
                    response = MCPProtocolHandler.HandleToolsCall(requestId, requestParams, session)
                    McpLog("[MCP-TCP] .. tools/call: Handler returned")

                Case "resources/list"
                    Dim session = client.GetAuthenticatedSession()
                    response = MCPProtocolHandler.HandleResourcesList(requestId, session)

                Case "resources/read"
                    Dim session = client.GetAuthenticatedSession()
                    response = MCPProtocolHandler.HandleResourcesRead(requestId, requestParams, session)

                Case "prompts/list"
                    Dim session = client.GetAuthenticatedSession()
                    response = MCPProtocolHandler.HandlePromptsList(requestId, session)

                Case "prompts/get"
                    Dim session = client.GetAuthenticatedSession()
                    response = MCPProtocolHandler.HandlePromptsGet(requestId, requestParams, session)

                Case "ping"
                    response = MCPProtocolHandler.HandlePing(requestId)

                Case Else
                    ' -32601 is the JSON-RPC code for an unknown method.
                    response = MCPProtocolHandler.CreateErrorResponse(requestId, -32601, "Method not found: " & requestMethod)

            End Select

            If response IsNot Nothing Then
                ' The log shows at most the first 100 characters of a reply, followed by "..."
                ' when it is longer.
                Dim respPreview = If(response.Length > 100, response.Substring(0, 100) & "...", response)
                McpLog($"[MCP-TCP] >> {respPreview}")
            End If
            Return response

        Catch ex As Newtonsoft.Json.JsonException
            McpLog($"[MCP-TCP] !! Parse error: {ex.Message}")
            Return MCPProtocolHandler.CreateErrorResponse(Nothing, -32700, "Parse error: " & ex.Message)

        Catch ex As Exception
            McpLog($"[MCP-TCP] !! Internal error: {ex.Message}")
            Return MCPProtocolHandler.CreateErrorResponse(Nothing, -32603, "Internal error: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Handle authentication request
    ''' </summary>
    Private Shared Function HandleAuthenticate(client As MCPClientConnection, requestId As Object, params As JToken) As String
        Try
            ' An API key takes precedence; username and password are used only when the key is
            ' missing or empty.
            Dim apiKey As String = If(params IsNot Nothing, params.Value(Of String)("apiKey"), Nothing)

            ' Support username/password as alternative to API key
            If String.IsNullOrEmpty(apiKey) Then
                Dim username = If(params IsNot Nothing, params.Value(Of String)("username"), Nothing)
                Dim password = If(params IsNot Nothing, params.Value(Of String)("password"), Nothing)
                ' Both must be non-empty. For example, username "ops" and password "pw" become the
                ' credential "ops:pw".
                If Not String.IsNullOrEmpty(username) AndAlso Not String.IsNullOrEmpty(password) Then
                    ' Will be validated as username:password
                    apiKey = username & ":" & password
                End If
            End If

            ' -32602 is the JSON-RPC invalid-params code.
            If String.IsNullOrEmpty(apiKey) Then
                Return MCPProtocolHandler.CreateErrorResponse(requestId, -32602, "API key or username/password required")
            End If

            ' Authenticate
            client.SetApiKey(apiKey)

            ' The credential is validated when the session is requested; Nothing means it was
            ' rejected.
            Dim authSession = client.GetAuthenticatedSession()
            If authSession Is Nothing Then
                ' The key is cleared so that later requests on this connection do not keep using
                ' the rejected credential.
                client.SetApiKey(Nothing) ' Clear invalid credentials
                Return MCPProtocolHandler.CreateErrorResponse(requestId, -32001, "Invalid credentials")
            End If

            If m_LogTransactionsMCP Then LogTransaction("MCP Server: User authenticated - " & authSession.Username & " (Group: " & authSession.SecurityGroup & ")")

            ' On success the reply reports the user, the security group and this connection's
            ' GUID.
            Dim result As New JObject
            result("authenticated") = True
            result("username") = authSession.Username
            result("securityGroup") = authSession.SecurityGroup
            result("connectionId") = client.ClientId

            Return MCPProtocolHandler.CreateSuccessResponse(requestId, result)

        Catch ex As Exception
            ' Any failure during authentication becomes -32603, keeping the request id.
            Return MCPProtocolHandler.CreateErrorResponse(requestId, -32603, "Authentication error: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Check if server is running
    ''' </summary>
    Friend Shared ReadOnly Property IsRunning As Boolean
        Get
            Return _isRunning
        End Get
    End Property

    ''' <summary>
    ''' Check if listener is active
    ''' </summary>
    Friend Shared ReadOnly Property IsListenerActive As Boolean
        Get
            Try
                ' Only the plaintext listener is checked; any exception while reading its socket
                ' counts as inactive.
                Return _listener IsNot Nothing AndAlso _listener.Server IsNot Nothing AndAlso _listener.Server.IsBound
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Get count of connected clients
    ''' </summary>
    Friend Shared ReadOnly Property ConnectedClientCount As Integer
        Get
            ' Read under the same lock as every add and remove, so the count is taken while the
            ' table is not changing.
            SyncLock _connectedClients.SyncRoot
                Return _connectedClients.Count
            End SyncLock
        End Get
    End Property

End Class
