Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.IO
Imports System.Collections.Concurrent

Module Program
    ' ========================================================================
    ' FENREVEL MCP Bridge - Connects OpenCode CLI to FENREVEL MCP Server
    ' ========================================================================
    ' 
    ' USAGE:
    '   fenrevel-mcp-bridge --apikey oasmcp_xxxxx [--host localhost] [--port 58730] [--debug]
    '
    ' OPENCODE CONFIG (opencode.json):
    '   {
    '     "mcp": {
    '       "fenrevel": {
    '         "type": "local",
    '         "command": ["fenrevel-mcp-bridge", "--apikey", "oasmcp_xxxxx"]
    '       }
    '     }
    '   }
    '
    ' FEATURES:
    '   - Connects to FENREVEL MCP Server via TCP
    '   - Authenticates using API key (uses proper "authenticate" method)
    '   - Passes JSON-RPC messages bidirectionally
    '   - Automatic reconnection with increasing delay between attempts
    '   - Re-authenticates automatically on reconnect
    ' ========================================================================

    ' TCP connection to FENREVEL MCP Server
    Private _client As TcpClient
    Private _stream As NetworkStream
    Private _cts As New CancellationTokenSource()

    ' Request ID used for authentication (negative number unlikely to collide)
    Private Const AUTH_REQUEST_ID As Integer = -99999

    ' Configuration
    Private _host As String = "localhost"
    Private _port As Integer = 58730
    Private _apiKey As String = ""

    ' State tracking
    Private _connected As Boolean = False
    Private _authenticated As Boolean = False
    Private _pendingAuth As Boolean = False  ' Waiting for auth response from Reader
    Private _maxReconnectAttempts As Integer = 5
    Private _reconnectDelayMs As Integer = 1000

    ' Lock for connection operations
    Private _connectLock As New Object()

    ' Debug logging
    Private _debug As Boolean = False

    ' Message queue for pending responses
    Private ReadOnly _pendingMessages As New ConcurrentQueue(Of String)()

    Sub Main(args As String())
        ' Parse arguments
        For i As Integer = 0 To args.Length - 1
            ' The value after a flag is not skipped by the loop, so it is also tested as a flag on
            ' the next pass. A repeated flag overrides the earlier one.
            If args(i) = "--host" AndAlso i + 1 < args.Length Then
                _host = args(i + 1)
            ElseIf args(i) = "--port" AndAlso i + 1 < args.Length Then
                ' If the value is not a valid integer, TryParse sets _port to 0 instead of leaving
                ' the default 58730.
                Integer.TryParse(args(i + 1), _port)
            ElseIf args(i) = "--apikey" AndAlso i + 1 < args.Length Then
                _apiKey = args(i + 1)
            ElseIf args(i) = "--debug" Then
                _debug = True
            End If
        Next

        ' Validate API key is provided
        If String.IsNullOrEmpty(_apiKey) Then
            Console.Error.WriteLine("Error: --apikey is required")
            Console.Error.WriteLine("Usage: fenrevel-mcp-bridge --apikey oasmcp_xxxxx [--host localhost] [--port 58730] [--debug]")
            Environment.Exit(1)
        End If

        ' Validate API key format
        If Not _apiKey.StartsWith("oasmcp_") Then
            Console.Error.WriteLine("Error: API key must be in format oasmcp_xxxxx")
            Console.Error.WriteLine("Generate an API key using the FENREVEL MCP API key endpoint")
            Environment.Exit(1)
        End If

        DebugLog($"FENREVEL MCP Bridge starting - Host: {_host}, Port: {_port}")

        ' Start two concurrent tasks:
        ' 1. Reader: stdin -> server
        ' 2. Server reader: server -> stdout
        Try
            Dim readerTask = Task.Run(AddressOf ReadStdinAndSendToServer)
            Dim readerServerTask = Task.Run(AddressOf ReadServerAndWriteToStdout)

            ' Wait for the stdin reader to finish
            readerTask.Wait()
        Catch ex As Exception
            DebugLog($"Bridge error: {ex.Message}")
        Finally
            ' Cancelling stops the server reader and any pending delays. Main does not wait for
            ' the server reader task before closing the stream.
            _cts.Cancel()
            _stream?.Close()
            _client?.Close()
        End Try
    End Sub

    Private Sub DebugLog(message As String)
        If _debug Then
            ' Logs go to stderr because stdout carries only JSON-RPC lines for the client.
            Console.Error.WriteLine($"[FENREVEL-MCP-Bridge] {DateTime.Now:HH:mm:ss.fff} {message}")
        End If
    End Sub

    ''' <summary>
    ''' Mark the connection as failed, forcing a reconnect on the next attempt.
    ''' </summary>
    Private Sub MarkConnectionFailed()
        SyncLock _connectLock
            _connected = False
            _authenticated = False
            _pendingAuth = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' Check if a JSON-RPC response indicates authentication/session is lost.
    ''' When this happens, we should mark connection as failed to trigger reconnect.
    ''' </summary>
    Private Function IsAuthenticationError(response As String) As Boolean
        ' This is a plain substring match on the raw line rather than on a parsed error object.
        ' Any forwarded error reply (one with no result) containing one of these strings forces
        ' a reconnect on the next request.
        Return response.Contains("""error"":") AndAlso Not response.Contains("""result"":") AndAlso (
               response.Contains("""code"":-32002") OrElse
               response.Contains("""code"":-32001") OrElse
               response.Contains("Authentication required") OrElse
               response.Contains("Invalid credentials") OrElse
               response.Contains("Not authenticated"))
    End Function

    ''' <summary>
    ''' Extract the JSON-RPC request ID from a request message.
    ''' Returns Nothing if the ID cannot be extracted.
    ''' </summary>
    Private Function ExtractRequestId(message As String) As String
        Try
            ' Look for "id": followed by a number or string
            ' Handles: "id": 123, "id":123, "id": "abc-123", "id":"abc-123"
            Dim idIndex As Integer = FindTopLevelIdIndex(message)
            If idIndex < 0 Then Return Nothing

            ' Skip whitespace after colon
            Dim valueStart As Integer = idIndex + 5
            While valueStart < message.Length AndAlso Char.IsWhiteSpace(message(valueStart))
                valueStart += 1
            End While

            If valueStart >= message.Length Then Return Nothing

            ' Check if it's a quoted string
            If message(valueStart) = """"c Then
                ' String ID: find closing quote
                Dim endQuote As Integer = message.IndexOf(""""c, valueStart + 1)
                If endQuote > valueStart Then
                    ' The quotes are kept so the caller can paste the id straight into reply JSON.
                    ' For example, "id":"abc" returns "abc" with its quotes.
                    Return message.Substring(valueStart, endQuote - valueStart + 1) ' Include quotes
                End If
            Else
                ' Numeric ID: find end (comma, }, or whitespace)
                Dim valueEnd As Integer = valueStart
                ' Only digits and '-' are taken. For example, "id":42, returns 42. A value such as
                ' null or true yields an empty span and Nothing.
                While valueEnd < message.Length AndAlso (Char.IsDigit(message(valueEnd)) OrElse message(valueEnd) = "-"c)
                    valueEnd += 1
                End While
                If valueEnd > valueStart Then
                    Return message.Substring(valueStart, valueEnd - valueStart)
                End If
            End If
        Catch
            ' If parsing fails, return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Find the index of the "id": key of the outermost object, skipping keys inside
    ''' nested objects, arrays and string values. Returns -1 if there is none.
    ''' </summary>
    Private Function FindTopLevelIdIndex(message As String) As Integer
        Dim depth As Integer = 0
        Dim inString As Boolean = False
        Dim i As Integer = 0
        While i < message.Length
            Dim c As Char = message(i)
            If inString Then
                If c = "\"c Then
                    i += 1
                ElseIf c = """"c Then
                    inString = False
                End If
            ElseIf c = """"c Then
                If depth = 1 AndAlso String.CompareOrdinal(message, i, """id"":", 0, 5) = 0 Then Return i
                inString = True
            ElseIf c = "{"c OrElse c = "["c Then
                depth += 1
            ElseIf c = "}"c OrElse c = "]"c Then
                depth -= 1
            End If
            i += 1
        End While
        Return -1
    End Function

    ''' <summary>
    ''' Ensure we're connected and authenticated. Returns True if ready to send/receive.
    ''' This does NOT send the original request - just ensures the connection is ready.
    ''' </summary>
    Private Async Function EnsureConnectedAndAuthenticatedAsync() As Task(Of Boolean)
        ' Quick check if already connected and authenticated
        SyncLock _connectLock
            ' Fast path for the common case, so connected sends never reach the retry loop.
            If _connected AndAlso _authenticated Then
                Return True
            End If
        End SyncLock

        ' Need to connect - try multiple times with increasing delay
        For attempt As Integer = 1 To _maxReconnectAttempts
            ' Checked again under the lock because another caller may have connected during the
            ' previous delay.
            SyncLock _connectLock
                ' Check if another thread connected while we were waiting
                If _connected AndAlso _authenticated Then
                    Return True
                End If

                ' Clean up existing connection
                Try
                    ' Closing here can make the server reader's in-flight read throw
                    ' ObjectDisposedException, which it treats as a reconnect.
                    _stream?.Close()
                    _client?.Close()
                Catch
                    ' ignore
                End Try

                _connected = False
                _authenticated = False
                _pendingAuth = False
            End SyncLock

            Try
                ' Try to connect (outside lock)
                DebugLog($"Connection attempt {attempt}/{_maxReconnectAttempts} to {_host}:{_port}...")

                ' The connect runs outside the lock because VB does not allow Await inside
                ' SyncLock.
                Dim client = New TcpClient()
                Try
                    Await client.ConnectAsync(_host, _port)
                Catch
                    client.Close()
                    Throw
                End Try

                SyncLock _connectLock
                    _client = client
                    _stream = _client.GetStream()
                    ' Setting _connected releases the server reader's wait loop so it can receive
                    ' the auth reply. _authenticated can only be set by that reply.
                    _connected = True
                End SyncLock

                DebugLog("TCP connected, sending authentication...")

                ' Send authentication and WAIT for response (not fire-and-forget)
                ' The Reader task will process the response and set _authenticated flag
                Dim authSuccess = Await SendAuthenticationAndWaitAsync()

                If authSuccess Then
                    DebugLog("Connection and authentication successful")
                    Return True
                Else
                    DebugLog("Authentication failed, will retry...")
                    MarkConnectionFailed()
                End If

            Catch ex As Exception
                DebugLog($"Connection attempt {attempt} failed: {ex.Message}")
                MarkConnectionFailed()
            End Try

            ' Wait before retrying (except on last attempt)
            If attempt < _maxReconnectAttempts Then
                ' The delay grows linearly: 1000, 2000, 3000, then 4000 ms, with no wait after
                ' attempt 5. Each attempt can also spend up to 10 s waiting for authentication. On
                ' cancellation, Task.Delay throws OperationCanceledException to the caller.
                Dim delay = _reconnectDelayMs * attempt
                DebugLog($"Waiting {delay}ms before retry...")
                Await Task.Delay(delay, _cts.Token)
            End If
        Next

        DebugLog("All reconnection attempts failed")
        Return False
    End Function

    ''' <summary>
    ''' Send authentication message and wait for the response via the Reader task.
    ''' Returns True if authentication succeeds, False otherwise.
    ''' </summary>
    Private Async Function SendAuthenticationAndWaitAsync() As Task(Of Boolean)
        Try
            ' Mark that we're waiting for auth response
            _pendingAuth = True
            _authenticated = False

            ' Send the authentication request with the API key
            Dim escapedKey = _apiKey.Replace("\", "\\").Replace("""", "\""")
            ' The id must match the literal the server reader filters on, "id":-99999, so that the
            ' reply is consumed and not forwarded.
            Dim authMsg = $"{{""jsonrpc"":""2.0"",""id"":{AUTH_REQUEST_ID},""method"":""authenticate"",""params"":{{""apiKey"":""{escapedKey}""}}}}"

            DebugLog("Sending authentication request...")
            Dim bytes = Encoding.UTF8.GetBytes(authMsg & vbLf)
            Await _stream.WriteAsync(bytes, 0, bytes.Length, _cts.Token)
            Await _stream.FlushAsync(_cts.Token)

            ' Wait for the Reader to process the auth response (timeout 10 seconds)
            Dim timeout = DateTime.UtcNow.AddSeconds(10)
            ' Polls every 50 ms for up to 10 s and exits as soon as the reader clears
            ' _pendingAuth.
            While _pendingAuth AndAlso DateTime.UtcNow < timeout AndAlso Not _cts.Token.IsCancellationRequested
                Await Task.Delay(50, _cts.Token)
            End While

            ' Check result
            If _authenticated Then
                DebugLog("Authentication confirmed by reader")
                Return True
            Else
                DebugLog("Authentication timed out or was rejected")
                Return False
            End If

        Catch ex As Exception
            DebugLog($"Authentication error: {ex.Message}")
            _pendingAuth = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Task 1: Read from stdin and send to server
    ''' </summary>
    Private Async Function ReadStdinAndSendToServer() As Task
        Try
            ' Use explicit UTF8 encoding
            Using reader As New StreamReader(Console.OpenStandardInput(), Encoding.UTF8)

                While Not _cts.Token.IsCancellationRequested
                    ' No token is passed here, so cancellation is only noticed between lines.
                    Dim line = Await reader.ReadLineAsync()

                    ' EOF ends the loop. Main then cancels everything and closes the server
                    ' connection.
                    If line Is Nothing Then
                        DebugLog("Stdin closed (EOF)")
                        Exit While
                    End If

                    DebugLog($"<< stdin: {If(line.Length > 100, line.Substring(0, 100) & "...", line)}")

                    ' Ensure we're connected and authenticated
                    ' This handles: connection, authentication, and reconnection if needed
                    Dim connected = Await EnsureConnectedAndAuthenticatedAsync()

                    If Not connected Then
                        DebugLog("Cannot connect to server after retries")
                        ' Send error response for requests with an ID
                        If line.Contains("""id""") AndAlso Not line.Contains("""id"":null") Then
                            Dim requestId = ExtractRequestId(line)
                            Console.WriteLine($"{{""jsonrpc"":""2.0"",""id"":{If(requestId, "null")},""error"":{{""code"":-32003,""message"":""FENREVEL MCP Server unavailable - connection failed after {_maxReconnectAttempts} attempts""}}}}")
                            Console.Out.Flush()
                        End If
                        Continue While
                    End If

                    ' Check for cancellation before blocking on send
                    If _cts.Token.IsCancellationRequested Then Exit While

                    ' Send the message to server
                    ' TrySendMessageAsync checks _connected before trying to send
                    Dim sendSucceeded = Await TrySendMessageAsync(line)

                    ' A failed send is retried at most once, after one reconnect cycle.
                    If Not sendSucceeded Then
                        ' Send failed - connection may have dropped
                        ' Mark as disconnected so next command will reconnect
                        DebugLog("Send failed, attempting reconnection...")
                        MarkConnectionFailed()

                        ' Try to reconnect immediately and retry the send
                        connected = Await EnsureConnectedAndAuthenticatedAsync()
                        If connected Then
                            sendSucceeded = Await TrySendMessageAsync(line)
                        End If

                        ' If still not sent, send error response
                        If Not sendSucceeded Then
                            If line.Contains("""id""") AndAlso Not line.Contains("""id"":null") Then
                                Dim requestId = ExtractRequestId(line)
                                Console.WriteLine($"{{""jsonrpc"":""2.0"",""id"":{If(requestId, "null")},""error"":{{""code"":-32003,""message"":""FENREVEL MCP Server unavailable - send failed""}}}}")
                                Console.Out.Flush()
                            End If
                        End If
                    End If
                End While

            End Using

        Catch ex As OperationCanceledException
            DebugLog("Stdin reader cancelled")
        Catch ex As Exception
            DebugLog($"Stdin reader error: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Try to send a message to the server. Does NOT auto-queue if disconnected.
    ''' The caller is responsible for handling connection/reconnection.
    ''' Returns True if sent successfully, False otherwise.
    ''' </summary>
    Private Async Function TrySendMessageAsync(line As String) As Task(Of Boolean)
        Try
            ' This reads _connected without the lock. A stale true is caught by the write
            ' throwing, which returns False.
            If Not _connected OrElse _stream Is Nothing Then
                Return False
            End If

            Dim bytes = Encoding.UTF8.GetBytes(line & vbLf)
            Await _stream.WriteAsync(bytes, 0, bytes.Length, _cts.Token)
            Await _stream.FlushAsync(_cts.Token)
            Return True

        Catch ex As Exception
            DebugLog($"Send failed: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Task 2: Read from server and write to stdout
    ''' </summary>
    Private Async Function ReadServerAndWriteToStdout() As Task
        Try
            ' VB array bounds are upper indices, so this holds 8193 bytes. ReadAsync uses
            ' buffer.Length.
            Dim buffer(8192) As Byte
            Dim sb As New StringBuilder()
            Dim utf8Decoder As Decoder = Encoding.UTF8.GetDecoder()
            Dim charBuffer(Encoding.UTF8.GetMaxCharCount(buffer.Length)) As Char

            While Not _cts.Token.IsCancellationRequested
                ' First, flush any pending queued messages
                Dim pending As String = Nothing
                While _pendingMessages.TryDequeue(pending)
                    DebugLog($">> stdout (from queue): {If(pending.Length > 100, pending.Substring(0, 100) & "...", pending)}")
                    Console.WriteLine(pending)
                    Console.Out.Flush()
                End While

                ' Wait for connection if not connected (check after flushing - processed responses are fine)
                While Not _connected AndAlso Not _cts.Token.IsCancellationRequested
                    Await Task.Delay(50, _cts.Token)
                End While

                If _cts.Token.IsCancellationRequested Then Exit While

                Try
                    ' A local copy is taken each pass so that a reconnect replacing _stream takes
                    ' effect on the next iteration.
                    Dim stream = _stream
                    If stream Is Nothing OrElse Not _connected Then
                        Await Task.Delay(50, _cts.Token)
                        Continue While
                    End If

                    ' Polling DataAvailable instead of blocking in ReadAsync keeps this loop from
                    ' waiting on a stream that a reconnect has already replaced.
                    ' A socket that polls readable with no data has been closed by the peer, so
                    ' ReadAsync below returns 0 and the close is handled.
                    Dim socket = _client?.Client
                    If Not stream.DataAvailable AndAlso (socket Is Nothing OrElse Not socket.Poll(0, SelectMode.SelectRead)) Then
                        Await Task.Delay(10, _cts.Token)
                        Continue While
                    End If

                    ' Read from server
                    Dim bytesRead As Integer = Await stream.ReadAsync(buffer, 0, buffer.Length, _cts.Token)

                    ' Zero bytes means the server closed its side.
                    If bytesRead = 0 Then
                        ' Connection closed by server
                        DebugLog("Server disconnected (0 bytes read)")
                        MarkConnectionFailed()
                        ' The partial line belongs to the dead connection and must not be prefixed
                        ' to data from the next one.
                        sb.Clear()
                        utf8Decoder.Reset()
                        Continue While
                    End If

                    Dim charCount = utf8Decoder.GetChars(buffer, 0, bytesRead, charBuffer, 0)
                    sb.Append(charBuffer, 0, charCount)

                    ' Process complete lines
                    Dim data = sb.ToString()
                    ' Only text up to the last newline is processed. For example, with "a\nb\nc",
                    ' a and b are handled and "c" stays in sb for the next read.
                    Dim lastNewline = data.LastIndexOf(vbLf)
                    If lastNewline >= 0 Then
                        Dim completeData = data.Substring(0, lastNewline + 1)
                        sb.Remove(0, lastNewline + 1)

                        ' Blank lines are dropped and never written to stdout.
                        Dim lines = completeData.Split(New Char() {vbLf(0)}, StringSplitOptions.RemoveEmptyEntries)
                        For Each responseLine In lines
                            ' Check if this is the authentication response
                            If responseLine.Contains($"""id"":{AUTH_REQUEST_ID}") Then
                                ' This is our authentication response - handle it here
                                ' A reply with neither "authenticated":true nor "error" still
                                ' clears _pendingAuth. _authenticated then stays False, so the
                                ' attempt fails without waiting for the timeout.
                                If responseLine.Contains("""authenticated"":true") Then
                                    _authenticated = True
                                    DebugLog("Authentication confirmed (via reader)")
                                ElseIf responseLine.Contains("""error""") Then
                                    _authenticated = False
                                    DebugLog($"Authentication rejected (via reader): {responseLine}")
                                End If
                                Volatile.Write(_pendingAuth, False)
                                ' Don't forward auth response to stdout/OpenCode
                            Else
                                ' Check for authentication errors to trigger reconnect
                                If IsAuthenticationError(responseLine) Then
                                    DebugLog("Received authentication error - will re-authenticate on next request")
                                    MarkConnectionFailed()
                                End If

                                ' Write response to stdout for OpenCode
                                DebugLog($">> stdout: {If(responseLine.Length > 100, responseLine.Substring(0, 100) & "...", responseLine)}")
                                Console.WriteLine(responseLine)
                                Console.Out.Flush()
                            End If
                        Next
                    End If

                Catch ex As ObjectDisposedException
                    DebugLog("Reader: Stream disposed, will reconnect")
                    sb.Clear()
                    utf8Decoder.Reset()
                Catch ex As IOException
                    DebugLog($"Reader: IO error: {ex.Message}")
                    MarkConnectionFailed()
                    sb.Clear()
                    utf8Decoder.Reset()
                Catch ex As Exception
                    DebugLog($"Reader error: {ex.Message}")
                    MarkConnectionFailed()
                    sb.Clear()
                    utf8Decoder.Reset()
                End Try
            End While

        Catch ex As OperationCanceledException
            DebugLog("Server reader cancelled")
        Catch ex As Exception
            DebugLog($"Server reader error: {ex.Message}")
        End Try
    End Function

End Module
