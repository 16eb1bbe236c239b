Imports System.Net.WebSockets
Imports System.Threading
Imports Microsoft.AspNetCore.Http
Imports ZalreZo.oBIXCore

Namespace oBIXServer

    ''' <summary>
    ''' One live oBIX Server WebSocket session.
    ''' The receive loop reads and answers each inbound message, and each Push for the session's Watches is queued and sent one at a time.
    ''' </summary>
    Friend NotInheritable Class ObixServerWsSession
        ''' <summary>The Close status for a normal closure.</summary>
        Friend Const CloseNormal As Integer = 1000

        ''' <summary>The Close status for an endpoint going away.</summary>
        Friend Const CloseGoingAway As Integer = 1001

        ''' <summary>The Close status sent when the client sends a message this host will not serve.</summary>
        Friend Const CloseUnsupportedData As Integer = 1003

        ''' <summary>The Close message sent when the Server stops. Within the 123 bytes a Close frame's reason allows.</summary>
        Friend Const StoppingText As String = "The oBIX server is stopping."

        ''' <summary>The Close message sent when a client sends a binary frame. Within the 123 bytes a Close frame's reason allows.</summary>
        Friend Const BinaryText As String = "Binary messages are not served; send text."

        ''' <summary>The refusal text when the encoding parameter is not a media type this server reads.</summary>
        Friend Const UnsupportedEncodingText As String = "The encoding is not served. Use ?encoding=xml or ?encoding=json."

        ''' <summary>The Updates that may wait to be sent before the session is closed with 1013.</summary>
        Friend Const MaxPushBacklog As Integer = 64

        ''' <summary>The chunk a session reads a message in.</summary>
        Private Const ReceiveChunk As Integer = 16384

        ''' <summary>The largest message a session's receive end assembles before it closes the connection with 1009.</summary>
        Private Const MaxMessageSize As Long = 4 * 1024 * 1024

        Private ReadOnly m_Socket As IObixServerSocket

        Private ReadOnly m_Context As ObixServerWsContext

        Private ReadOnly m_Engine As ObixServerEngine

        Private ReadOnly m_Sessions As ObixServerWsSessions

        Private ReadOnly m_User As ObixServerUser

        Private ReadOnly m_Recheck As TimeSpan

        Private ReadOnly m_MaxBacklog As Integer

        Private ReadOnly m_CloseWait As TimeSpan

        Private ReadOnly m_Send As New SemaphoreSlim(1, 1)

        Private ReadOnly m_Updates As New Queue(Of (Frame As Byte(), Done As TaskCompletionSource(Of Boolean)))

        Private m_Backlog As Integer     ' Pushes queued or being sent

        Private m_Pumping As Boolean     ' a pump task runs

        Private ReadOnly m_Drain As New CancellationTokenSource()

        Private ReadOnly m_Ended As New TaskCompletionSource(TaskCreationOptions.RunContinuationsAsynchronously)

        Private m_Closing As Integer     ' zero while open

        Private m_SentStatus As Integer?

        Private m_SentReason As String

        Private m_ReceivedStatus As Integer?

        Private m_Timer As Timer

        ''' <summary>How long a session waits for the client's Close after sending its own before its receive end is cancelled.</summary>
        Friend Shared ReadOnly CloseWait As TimeSpan = TimeSpan.FromSeconds(5)

        ''' <summary>How often a session's credentials are checked again; a session whose credentials no longer work is closed with 1008.</summary>
        Friend Shared ReadOnly RecheckPeriod As TimeSpan = TimeSpan.FromSeconds(30)

        Friend Sub New(socket As IObixServerSocket, context As ObixServerWsContext, engine As ObixServerEngine, sessions As ObixServerWsSessions, user As ObixServerUser, Optional recheckEvery As TimeSpan? = Nothing, Optional maxBacklog As Integer = MaxPushBacklog, Optional closeWaitTime As TimeSpan? = Nothing)
            ArgumentNullException.ThrowIfNull(socket, NameOf(socket))
            ArgumentNullException.ThrowIfNull(context, NameOf(context))
            ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
            ArgumentNullException.ThrowIfNull(sessions, NameOf(sessions))

            m_Socket = socket
            m_Context = context
            ' An Auth is always present, so CheckCredentialsAsync can call it.
            If m_Context.Auth Is Nothing Then
                m_Context.Auth = New ObixServerAuth()
            End If
            ' Pushes for this context's Watches are routed to this session.
            m_Context.Push = AddressOf PushAsync
            m_Engine = engine
            m_Sessions = sessions
            m_User = user
            m_Recheck = If(recheckEvery, RecheckPeriod)
            ' At least 1, so every Push has room for one Update in flight.
            m_MaxBacklog = Math.Max(1, maxBacklog)
            m_CloseWait = If(closeWaitTime, CloseWait)
        End Sub

        ''' <summary>Completes when the session has ended.</summary>
        Friend ReadOnly Property Ended As Task
            Get
                Return m_Ended.Task
            End Get
        End Property

        ''' <summary>The Close code this host sent; Nothing while none was sent.</summary>
        Friend ReadOnly Property SentStatus As Integer?
            Get
                Return m_SentStatus
            End Get
        End Property

        ''' <summary>The Close reason this host sent.</summary>
        Friend ReadOnly Property SentReason As String
            Get
                Return m_SentReason
            End Get
        End Property

        ''' <summary>The Close code the client sent, once it has.</summary>
        Friend ReadOnly Property ReceivedStatus As Integer?
            Get
                Return m_ReceivedStatus
            End Get
        End Property

        Private ReadOnly Property Closing As Boolean
            Get
                Return Volatile.Read(m_Closing) <> 0
            End Get
        End Property

        Friend Function PushAsync(message As Byte()) As Task(Of Boolean)
            ArgumentNullException.ThrowIfNull(message, NameOf(message))
            Dim mine As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            Dim overflow As List(Of TaskCompletionSource(Of Boolean)) = Nothing
            Dim position As Integer
            Dim startPump As Boolean
            SyncLock m_Updates
                ' Once closing, a Push is never queued and reports False at once.
                If Closing Then
                    Return Task.FromResult(False)
                End If
                m_Backlog += 1
                position = m_Backlog
                ' m_Backlog counts queued Pushes plus the one being sent, so a slow socket fills
                ' it even while the queue is short.
                If position > m_MaxBacklog Then
                    ' When this Push would exceed the limit, every queued Update is dropped with
                    ' it, and the backlog keeps only the one the pump is sending. With a limit of
                    ' 64, 63 queued plus 1 in flight makes 64; the next Push makes 65, drops the
                    ' 63 queued and itself, and leaves 65 - 64 = 1.
                    overflow = m_Updates.Select(Function(update) update.Done).ToList()
                    m_Updates.Clear()
                    m_Backlog -= overflow.Count + 1
                    overflow.Add(mine)
                Else
                    m_Updates.Enqueue((message, mine))
                    ' m_Pumping is set and cleared under the same lock as the queue. A Push that
                    ' arrives as the pump finds the queue empty either gets dequeued by it or
                    ' starts a new pump, and two pumps never run at once.
                    If Not m_Pumping Then
                        m_Pumping = True
                        startPump = True
                    End If
                End If
            End SyncLock
            ' The position reported includes this Push, even when it overflows.
            m_Context.Diagnostics.Backlog(position)
            If overflow IsNot Nothing Then
                ' Not awaited: FallBehindAsync catches and logs its own failures, and the pusher
                ' must not wait for a close handshake.
                FallBehindAsync(position)
                ' Waiters are completed outside the lock, so their continuations never run while
                ' m_Updates is held.
                For Each waiter As TaskCompletionSource(Of Boolean) In overflow
                    waiter.TrySetResult(False)
                Next
            ElseIf startPump Then
                ' The pump runs apart, so the caller gets its task back without waiting for the
                ' socket.
                Task.Run(AddressOf PumpAsync)
            End If
            Return mine.Task
        End Function

        ''' <summary>
        ''' Completes every queued waiter with False. An Update already taken by the pump is left to
        ''' the pump, which releases its own backlog slot.
        ''' </summary>
        Private Sub LetGoUpdates()
            Dim dropped As List(Of TaskCompletionSource(Of Boolean))
            SyncLock m_Updates
                dropped = m_Updates.Select(Function(update) update.Done).ToList()
                m_Updates.Clear()
                m_Backlog -= dropped.Count
            End SyncLock
            For Each waiter As TaskCompletionSource(Of Boolean) In dropped
                waiter.TrySetResult(False)
            Next
        End Sub

        ''' <summary>Aborts the socket at once, without a closing handshake.</summary>
        Friend Sub Abort()
            m_Socket.Abort()
        End Sub

        ''' <summary>
        ''' Runs on a timer thread and blocks on the check. Every exception is caught, because one
        ''' escaping a Timer callback would end the process.
        ''' </summary>
        Private Sub Recheck(state As Object)
            Try
                CheckCredentialsAsync().GetAwaiter().GetResult()
            Catch ex As Exception
                m_Engine.LogError("A WebSocket session's credentials could not be checked: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' For example ": the client sent 1000; the server sent 1000" when both sides closed, or ",
        ''' dropped" when neither Close was recorded.
        ''' </summary>
        Private Function EndText() As String
            Dim details As New List(Of String)()
            If m_ReceivedStatus.HasValue Then
                details.Add("the client sent " & m_ReceivedStatus.Value.ToString())
            End If
            If m_SentStatus.HasValue Then
                details.Add("the server sent " & m_SentStatus.Value.ToString() & If(String.IsNullOrEmpty(m_SentReason), "", " " & m_SentReason))
            End If
            Return If(details.Count = 0, ", dropped", ": " & String.Join("; ", details))
        End Function

        ''' <summary>Writes text to the Transaction log when transaction logging is on.</summary>
        Private Sub Log(text As String)
            If m_Engine.LogTransactions Then
                m_Engine.LogTransaction(text)
            End If
        End Sub

        ''' <summary>True when an upgrade request's target is empty, the root or the /obix base; false for every other route.</summary>
        Friend Shared Function IsUpgradePath(path As String) As Boolean
            ' "/" must match exactly; only the /obix forms ignore case.
            Return String.IsNullOrEmpty(path) OrElse path = "/" OrElse
                   String.Equals(path, "/obix", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(path, "/obix/", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The Encoding an upgrade request's encoding parameter names; a missing parameter serves XML, and nothing but XML or JSON is served. Nothing means the parameter is not served.</summary>
        Friend Shared Function EncodingOf(value As String) As ObixEncoding?
            ' Nothing and blanks count as a missing parameter and serve XML. Matching is exact
            ' apart from case and surrounding spaces, so "application/json; charset=utf-8" is not
            ' served.
            Dim name As String = If(value, "").Trim()
            If name.Length = 0 Then
                Return ObixEncoding.Xml
            End If
            For Each language As String In {"xml", "text/xml", "application/xml"}
                If String.Equals(name, language, StringComparison.OrdinalIgnoreCase) Then
                    Return ObixEncoding.Xml
                End If
            Next
            For Each language As String In {"json", "application/json"}
                If String.Equals(name, language, StringComparison.OrdinalIgnoreCase) Then
                    Return ObixEncoding.Json
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>Checks an upgrade request: an encoding that is not served gets a 406 refusal; otherwise the lobby is served with the request's credentials, and any answer but a good 200 is the refusal. A missing authority is localhost.</summary>
        Friend Shared Function Prepare(https As Boolean, authority As String, rawTarget As String, encodingValue As String, authorization As String, engine As ObixServerEngine, auth As ObixServerAuth, diagnostics As ObixServerDiagnostics) As ObixServerWsUpgrade
            ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
            ArgumentNullException.ThrowIfNull(diagnostics, NameOf(diagnostics))

            Dim scheme As String = If(https, "https", "http")
            Dim host As String = If(String.IsNullOrEmpty(authority), "localhost", authority)

            Dim encoding As ObixEncoding? = EncodingOf(encodingValue)
            If Not encoding.HasValue Then
                Dim request As New ObixServerRequest() With {.Method = "GET", .Scheme = scheme, .Authority = host, .RawTarget = rawTarget}
                ' The refusal is written as XML, since the requested encoding is not one this
                ' server writes.
                Dim refusal As ObixServerResponse = ObixServerHandler.ErrAnswer(406, "obix:UnsupportedErr", UnsupportedEncodingText, ObixVersion.V1_1, ObixEncoding.Xml)
                refusal.Encode()
                diagnostics.Answered(request, refusal, engine.Now.LocalDateTime)
                If engine.LogTransactions Then
                    engine.LogTransaction("WebSocket upgrade at " & ObixServerDiagnostics.RequestName(request))
                    engine.LogTransaction(ObixServerDiagnostics.AnswerLine(request, refusal))
                End If
                Return New ObixServerWsUpgrade() With {.Refusal = refusal}
            End If

            ' The Lobby is fetched through the same handler as an HTTP GET, with the session's
            ' Accept and Authorization, so the same credentials and Lobby rules apply.
            Dim probe As New ObixServerRequest() With {.Method = "GET", .Scheme = scheme, .Authority = host, .RawTarget = ObixServerHandler.PrefixOf(ObixVersion.V1_1), .Accept = ObixCodecs.[For](encoding.Value).MediaType, .Authorization = authorization}
            Dim answer As ObixServerResponse = ObixServerHandler.Serve(probe, engine, auth, diagnostics)
            ' The handler's own answer becomes the refusal and goes back over HTTP, unchanged.
            If answer.Status <> 200 OrElse answer.Err IsNot Nothing OrElse answer.Root Is Nothing Then Return New ObixServerWsUpgrade() With {.Refusal = answer}

            ' Authorization is kept on the context so the periodic recheck can test the same
            ' credentials again.
            Return New ObixServerWsUpgrade() With {.Lobby = answer.Body, .User = probe.User, .Context = New ObixServerWsContext() With {.Scheme = If(https, "wss", "ws"), .Authority = host, .Authorization = authorization, .Encoding = encoding.Value, .Auth = auth, .Diagnostics = diagnostics}}
        End Function

        ''' <summary>Serves the session: adds it to the live sessions, sends the Lobby, and receives till the socket closes; then Push ceases, the session's Watches are closed, and it leaves the live sessions.</summary>
        Friend Async Function RunAsync(lobby As Byte(), ct As CancellationToken) As Task
            ArgumentNullException.ThrowIfNull(lobby, NameOf(lobby))

            m_Sessions.Add(Me)
            Try
                Log("WebSocket session opened on " & m_Context.Scheme & "://" & m_Context.Authority & " as " & ObixServerDiagnostics.UserText(m_User) & ", " & If(m_Context.Encoding = ObixEncoding.Json, "JSON", "XML"))
                If m_Engine.LogTransactions Then
                    m_Engine.LogTransaction("WebSocket Lobby, " & ObixServerDiagnostics.BodyText(lobby))
                End If
                ' When the Lobby cannot be sent, no timer starts and no receive begins; the
                ' Finally block still cleans up.
                If Not Await SendAsync(lobby).ConfigureAwait(False) Then
                    Return
                End If
                ' A zero or negative period turns rechecks off. The first check comes one period
                ' after the Lobby.
                If m_Recheck > TimeSpan.Zero Then
                    m_Timer = New Timer(AddressOf Recheck, Nothing, m_Recheck, m_Recheck)
                End If
                ' Receiving stops when the request aborts or when m_Drain fires after the close
                ' wait.
                Using received = CancellationTokenSource.CreateLinkedTokenSource(ct, m_Drain.Token)
                    Await ReceiveLoopAsync(received.Token).ConfigureAwait(False)
                End Using
            Catch ex As Exception When TypeOf ex Is OperationCanceledException OrElse
                TypeOf ex Is WebSocketException OrElse TypeOf ex Is IO.IOException
                ' A cancellation after this host's own Close is the expected end of the close
                ' wait, so only ends with no Close are reported.
                If Not Closing Then
                    m_Context.Diagnostics.Failed("A WebSocket session ended without a close: " & ex.Message, m_Engine.Now.LocalDateTime)
                End If
                m_Socket.Abort()
            Catch ex As Exception
                m_Context.Diagnostics.Failed("A WebSocket session failed: " & ex.Message, m_Engine.Now.LocalDateTime)
                m_Socket.Abort()
            Finally
                ' The timer is disposed first so no recheck runs during teardown. Ended completes
                ' last, so anyone awaiting it sees the Watches closed and the session gone from
                ' the live sessions.
                m_Timer?.Dispose()
                LetGoUpdates()
                Try
                    m_Engine.Watches.CloseSession(m_Context, m_Engine)
                Catch ex As Exception
                    m_Engine.LogError("A WebSocket session's watches could not be closed: " & ex.Message)
                End Try
                m_Sessions.Remove(Me)
                Log("WebSocket session closed" & EndText())
                m_Ended.TrySetResult()
            End Try
        End Function

        Private Async Function ReceiveLoopAsync(ct As CancellationToken) As Task
            Dim chunk(ReceiveChunk - 1) As Byte
            Dim assembly As New IO.MemoryStream()
            Dim midMessage As Boolean = False
            Do
                Dim received As WebSocketReceiveResult = Await m_Socket.ReceiveAsync(New ArraySegment(Of Byte)(chunk), ct).ConfigureAwait(False)

                If received.MessageType = WebSocketMessageType.Close Then
                    ' CloseStatus is Nothing when the client's Close carried no code; 1000 is
                    ' echoed then. When this host already closed, CloseAsync returns at once.
                    m_ReceivedStatus = received.CloseStatus
                    Await CloseAsync(If(m_ReceivedStatus, CloseNormal), "").ConfigureAwait(False)
                    Return
                End If
                ' After this host's Close, later data frames are read and discarded until the
                ' client's Close arrives or the drain cancels.
                If Closing Then
                    Continue Do
                End If
                ' Tested only at a message's start; later fragments of a message already begun are
                ' not tested again.
                If Not midMessage AndAlso received.MessageType = WebSocketMessageType.Binary Then
                    Await CloseAsync(CloseUnsupportedData, BinaryText).ConfigureAwait(False)
                    Continue Do
                End If

                ' Checked before writing. 4 * 1024 * 1024 = 4,194,304 bytes, which is 256 full
                ' chunks of 16384; any byte past that closes with 1009.
                If assembly.Length + received.Count > MaxMessageSize Then
                    Await CloseAsync(1009, $"The message is over the limit of {MaxMessageSize} bytes.").ConfigureAwait(False)
                    assembly.SetLength(0)
                    Continue Do
                End If

                assembly.Write(chunk, 0, received.Count)
                midMessage = Not received.EndOfMessage
                If midMessage Then
                    Continue Do
                End If

                Dim text As Byte() = assembly.ToArray()
                assembly.SetLength(0)

                ' An answer may carry a message, a close, or both; the message goes out before the
                ' Close.
                Dim answer As ObixServerWsAnswer = ObixServerWsMessages.Answer(text, m_Context, m_Engine)
                If answer.Message IsNot Nothing Then
                    Await SendAsync(answer.Message).ConfigureAwait(False)
                End If
                If answer.CloseStatus IsNot Nothing Then
                    Await CloseAsync(answer.CloseStatus.Value, answer.CloseReason).ConfigureAwait(False)
                End If
            Loop
        End Function

        ''' <summary>Sends one message, one at a time. False when the session is closing or the socket could not take it.</summary>
        Friend Async Function SendAsync(message As Byte()) As Task(Of Boolean)
            ArgumentNullException.ThrowIfNull(message, NameOf(message))
            ' m_Send also guards CloseAsync, so one send or close runs at a time. Closing is
            ' tested after the wait, so no message follows this host's Close frame.
            Await m_Send.WaitAsync().ConfigureAwait(False)
            Try
                Try
                    If Closing Then
                        Return False
                    End If
                    ' Sends are not cut by the session token; a failed send aborts the socket
                    ' instead.
                    Await m_Socket.SendAsync(New ArraySegment(Of Byte)(message), CancellationToken.None).ConfigureAwait(False)
                    Return True
                Catch ex As Exception When TypeOf ex Is WebSocketException OrElse TypeOf ex Is IO.IOException OrElse
                    TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is OperationCanceledException
                    m_Context.Diagnostics.Failed("A WebSocket message could not be sent: " & ex.Message, m_Engine.Now.LocalDateTime)
                    Log("WebSocket message could not be sent: " & ex.Message)
                    m_Socket.Abort()
                    Return False
                End Try
            Finally
                m_Send.Release()
            End Try
        End Function

        ''' <summary>Closes the socket at most once; when the client has not closed yet, the receive end is cancelled after the close wait. Push ceases.</summary>
        Friend Async Function CloseAsync(status As Integer, reason As String) As Task
            ' Closing is set before the semaphore wait, so Pushes and sends already waiting are
            ' refused from this moment.
            If Interlocked.CompareExchange(m_Closing, 1, 0) <> 0 Then
                Return
            End If

            Dim text As String = ObixServerWsMessages.CloseReasonOf(reason)
            ' Recorded before the socket call, so EndText reports the intended close even when the
            ' socket aborts.
            m_SentStatus = status
            m_SentReason = text
            Await m_Send.WaitAsync().ConfigureAwait(False)
            Try
                Try
                    Await m_Socket.CloseAsync(status, text, CancellationToken.None).ConfigureAwait(False)
                Catch ex As Exception When TypeOf ex Is WebSocketException OrElse TypeOf ex Is IO.IOException OrElse
                    TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is OperationCanceledException
                    m_Socket.Abort()
                End Try
            Finally
                m_Send.Release()
            End Try
            ' The client gets m_CloseWait to answer. After that, m_Drain cancels the receive, and
            ' RunAsync treats this as a normal end because Closing is set.
            If m_ReceivedStatus Is Nothing AndAlso Not m_Ended.Task.IsCompleted Then
                m_Drain.CancelAfter(m_CloseWait)
            End If
        End Function

        Private Async Function PumpAsync() As Task
            While True
                Dim update As (Frame As Byte(), Done As TaskCompletionSource(Of Boolean))
                SyncLock m_Updates
                    If m_Updates.Count = 0 Then
                        m_Pumping = False
                        Return
                    End If
                    update = m_Updates.Dequeue()
                End SyncLock
                Dim sent As Boolean = False
                Try
                    sent = Await SendAsync(update.Frame).ConfigureAwait(False)
                Finally
                    SyncLock m_Updates
                        m_Backlog -= 1
                    End SyncLock
                    update.Done.TrySetResult(sent)
                End Try
            End While
        End Function

        Private Async Function FallBehindAsync(backlog As Integer) As Task
            Try
                m_Context.Diagnostics.Failed($"A WebSocket session fell {backlog} Updates behind; it is closed with 1013.", m_Engine.Now.LocalDateTime)
                Dim closeTask = CloseAsync(1013, "The client fell too far behind the server's Updates.")
                ' CloseAsync can wait on m_Send behind a stalled send; after the close wait, the
                ' socket is aborted instead.
                If Await Task.WhenAny(closeTask, Task.Delay(m_CloseWait)).ConfigureAwait(False) IsNot closeTask Then
                    m_Socket.Abort()
                End If
            Catch ex As Exception
                m_Engine.LogError("A WebSocket session too far behind could not be closed: " & ex.Message)
                m_Socket.Abort()
            End Try
        End Function

        ''' <summary>True when the credentials the session opened on still work; else the session is closed with 1008.</summary>
        Friend Async Function CheckCredentialsAsync() As Task(Of Boolean)
            If Closing Then Return False
            ' A result of Nothing means the stored Authorization no longer authenticates.
            If m_Context.Auth.Authenticate(m_Context.Authorization, m_Engine.AllowAnonymous, m_Engine) IsNot Nothing Then Return True
            m_Context.Diagnostics.Failed("A WebSocket session's credentials no longer work; it is closed with 1008.", m_Engine.Now.LocalDateTime)
            Await CloseAsync(1008, "Valid Fabrikam credentials are required.").ConfigureAwait(False)
            Return False
        End Function

        ''' <summary>Serves a WebSocket upgrade request for the Live engine: a refused upgrade gets its answer over HTTP, an accepted one runs a session.</summary>
        Friend Shared Async Function UpgradeAsync(ctx As HttpContext) As Task
            Dim request As HttpRequest = ctx.Request
            Dim engine As ObixServerEngine = ObixServerEngine.Live
            Dim upgrade As ObixServerWsUpgrade = Prepare(request.IsHttps, If(request.Host.HasValue, request.Host.Value, "localhost"), request.Path.ToUriComponent() & request.QueryString.ToUriComponent(), request.Query("encoding").ToString(), request.Headers.Authorization.ToString(), engine, ObixServerAuth.Live, ObixServerDiagnostics.Live)
            If upgrade.Refusal IsNot Nothing Then
                Await ObixServerHandler.WriteAsync(ctx, "GET", "WebSocket upgrade", upgrade.Refusal).ConfigureAwait(False)
                Return
            End If

            ' Accepted only after Prepare succeeds, so a refusal can still be answered over HTTP.
            Dim accepted As WebSocket = Await ctx.WebSockets.AcceptWebSocketAsync().ConfigureAwait(False)
            Using socket As WebSocket = accepted
                ' Nothing selects the shared RecheckPeriod and CloseWait defaults.
                Dim session As New ObixServerWsSession(New ObixServerSocket(socket), upgrade.Context, engine, ObixServerWsSessions.Live, upgrade.User, Nothing, MaxPushBacklog, Nothing)
                Await session.RunAsync(upgrade.Lobby, ctx.RequestAborted).ConfigureAwait(False)
            End Using
        End Function

    End Class

End Namespace
