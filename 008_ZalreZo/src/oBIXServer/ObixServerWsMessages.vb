Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text
Imports ZalreZo.oBIXCore

Namespace oBIXServer
    ''' <summary>Answers one client WebSocket message with zero or one oBIX
    ''' message, or with a close.</summary>
    Friend NotInheritable Class ObixServerWsMessages
        ''' <summary>RFC 6455 close code for a message whose data the server
        ''' cannot accept.</summary>
        Friend Const CloseInvalidData As Integer = 1007

        ''' <summary>RFC 6455 close code for a message that breaks this server's
        ''' protocol - a client sending an obix:Response, an obix:Update or a
        ''' Lobby, or refused credentials.</summary>
        Friend Const ClosePolicy As Integer = 1008

        ''' <summary>RFC 6455 close code for a message too big to process.</summary>
        Friend Const CloseTooBig As Integer = 1009

        ''' <summary>RFC 6455 close code for a request the server cannot serve now.</summary>
        Friend Const CloseTryAgainLater As Integer = 1013

        ''' <summary>The most bytes a close reason may carry per RFC 6455 - 125
        ''' bytes of control-frame data, two of them going to the close code.</summary>
        Friend Const MaxCloseReasonBytes As Integer = 123

        ''' <summary>The close reason for a request without valid credentials.</summary>
        Friend Const CredentialsText As String = "Valid FENREVEL credentials are required."

        ''' <summary>The close reason for a client that fell too far behind the
        ''' server's Updates.</summary>
        Friend Const TooFarBehindText As String =
                  "The client fell too far behind the server's Updates."

        ''' <summary>The display text for a request the engine could not serve.</summary>
        Friend Const NotServedText As String = "The server could not answer the request."

        Private Sub New()
        End Sub

        '''<summary>Answers one client WebSocket message with zero or one oBIX
        '''message, already framed and ready to queue, or with a close; records
        '''closes in the diagnostics and logs the exchange when the engine logs
        '''transactions.</summary>
        '''<param name="message">The reassembled message - its encoded text.</param>
        '''<param name="context">The conversation state the handshake left.</param>
        '''<param name="engine">The engine owning the live state.</param>
        Friend Shared Function Answer(message As Byte(),
                                      context As ObixServerWsContext,
                                      engine As ObixServerEngine) As ObixServerWsAnswer
            If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))
            If engine Is Nothing Then Throw New ArgumentNullException(NameOf(engine))
            ' An empty or missing message gets an empty answer: no reply, no close, no log line.
            If message Is Nothing OrElse message.Length = 0 Then Return New ObixServerWsAnswer()
            Dim logging = engine.LogTransactions
            Dim logged As ObixServerRequest = Nothing
            Dim reply = Serve(message, context, engine, logged)
            Dim now = engine.Now.LocalDateTime
            ' Every close, whatever its cause, is recorded here as a failure, which is why the 401
            ' path in Serve skips Answered.
            If reply.CloseStatus.HasValue Then
                context.Diagnostics.Failed("A WebSocket message closed its session with " _
                                           & reply.CloseStatus.Value.ToString() & ": " _
                                           & reply.CloseReason, now)
            End If
            If logging Then
                ' logged stays Nothing when the message failed before a request was built (decode
                ' error, refused kind, bad envelope), so no user is named.
                Dim user = If(logged Is Nothing OrElse Not logged.Handled, "",
                              " as " & ObixServerDiagnostics.UserText(logged.User))
                engine.LogTransaction("WebSocket message" & user _
                                      & ", " & ObixServerDiagnostics.BodyText(message))
                If reply.Message IsNot Nothing Then _
                   engine.LogTransaction("WebSocket answer, " _
                                         & ObixServerDiagnostics.BodyText(reply.Message))
                If reply.CloseStatus.HasValue Then _
                   engine.LogTransaction("WebSocket close " & reply.CloseStatus.Value.ToString() _
                                         & ": " & reply.CloseReason)
            End If
            Return reply
        End Function

        '''<summary>Decodes the message, parses its envelope, serves it and frames
        '''the answer with its rid. The request out-param is the inner request, kept
        '''so the caller can log the user it was handled as.</summary>
        Private Shared Function Serve(message As Byte(),
                                      context As ObixServerWsContext,
                                      engine As ObixServerEngine,
                                      ByRef request As ObixServerRequest) _
                               As ObixServerWsAnswer
            Dim codec = ObixCodecs.[For](context.Encoding)
            Dim document As ObixDocument
            Try
                Using buffer As New MemoryStream(message, writable:=False)
                    ' The 64 and 4194304 here are repeated in the close reasons below, so change
                    ' them together.
                    document = codec.Decode(buffer, New ObixReadLimits(64, 4194304L))
                End Using
            Catch ex As ObixFormatException
                ' A message that could not be decoded closes the session; the
                ' category goes into the close reason.
                If ex.Category = ObixFormatError.TooLarge Then _
                   Return Close(CloseTooBig,
                                $"The message is over the limit of {4194304L} bytes.")
                Return Close(CloseInvalidData, RefusedText(ex.Category))
            End Try
            Dim wire = ObixWsMessage.Parse(document.Root)
            Dim kind = If(wire.Kind, ObixWsMessageKind.Read)
            ' A client sends only requests; a client Response, Update or Lobby is a
            ' protocol breach.
            If wire.Kind.HasValue AndAlso
               (kind = ObixWsMessageKind.Update OrElse kind = ObixWsMessageKind.Response OrElse
                kind = ObixWsMessageKind.Lobby) Then _
               Return Close(ClosePolicy, "A client may not send " & KindText(kind) & ".")
            If Not wire.IsValid Then
                ' Without a rid there is nothing to answer, so the session closes;
                ' with one, the client gets an obix:Err naming the problem.
                Dim note = "The envelope could not be served: " & wire.Problem & "."
                If Not wire.Rid.HasValue Then Return Close(ClosePolicy, note)
                context.Diagnostics.Failed("WebSocket envelope " _
                                           & wire.Rid.Value.ToString() & ": " & note,
                                           engine.Now.LocalDateTime)
                ' No response is passed, so no poll counters are charged for this error.
                Return Plain(wire.Rid.Value, note, context, Nothing)
            End If
            Dim rid = wire.Rid.Value
            ' The message addresses an object by href; the lobby supplies the
            ' scheme and authority of the request.
            request = New ObixServerRequest() With {
                .Method = MethodOf(kind),
                .Scheme = context.HttpScheme,
                .RawTarget = wire.Href,
                .Accept = codec.MediaType,
                .Authorization = context.Authorization,
                .Envelope = True,
                .Session = context,
                .Decoded = wire.Body}
            Dim lobby = context.LobbyUri()
            Dim resolved As Uri = Nothing
            ' The authority is set before the href check so that the BadUriErr path's Answered
            ' record carries it too.
            request.Authority = lobby.Authority
            If ObixHrefs.CheckInRoot(lobby, lobby, HttpHref(wire.Href), resolved) _
               <> ObixHrefCheck.Ok Then
                ' Not an object under this lobby - answer an obix:BadUriErr and keep
                ' the href away from the engine.
                Dim none = ObixServerHandler.ErrAnswer(200, "obix:BadUriErr",
                                                       "No object has this href.",
                                                       ObixVersion.V1_1, context.Encoding)
                context.Diagnostics.Answered(request, none, engine.Now.LocalDateTime)
                Return Wrap(rid, none.Root, context, Nothing)
            End If
            ' The engine receives only the resolved path and query. The scheme and authority come
            ' from the lobby.
            request.RawTarget = resolved.PathAndQuery
            ' A failure in the engine answers an obix:Err instead of closing the
            ' session.
            Dim response As ObixServerResponse
            Try
                response = ObixServerHandler.Handle(request, engine, context.Auth)
                request.Handled = True
            Catch ex As Exception
                ' The request counts as handled so the log line names the user it
                ' was made as.
                request.Handled = True
                Dim failure = "WebSocket " & ObixServerDiagnostics.RequestName(request) _
                              & " could not be answered: " & ex.Message
                context.Diagnostics.Failed(failure, engine.Now.LocalDateTime)
                If engine.LogTransactions Then engine.LogTransaction(failure)
                Return Plain(rid, NotServedText, context, Nothing)
            End Try
            ' Refused credentials close the session.
            If response.Status = 401 Then Return Close(ClosePolicy, CredentialsText)
            context.Diagnostics.Answered(request, response, engine.Now.LocalDateTime)
            ' An answer without a body goes out as an obix:Err.
            If response.Root Is Nothing Then _
               Return Plain(rid, NotServedText, context, response)
            Return Wrap(rid, response.Root, context, response)
        End Function

        ''' <summary>The href of a client's WebSocket message as an HTTP address,
        ''' so the oBIX link checks can resolve it against the lobby.</summary>
        Private Shared Function HttpHref(href As String) As String
            If href.StartsWith("ws://", StringComparison.OrdinalIgnoreCase) Then _
               Return "http://" & href.Substring(5)
            If href.StartsWith("wss://", StringComparison.OrdinalIgnoreCase) Then _
               Return "https://" & href.Substring(6)
            Return href
        End Function

        ''' <summary>The HTTP method a client WebSocket message's kind implies.</summary>
        Private Shared Function MethodOf(kind As ObixWsMessageKind) As String
            Select Case kind
                Case ObixWsMessageKind.Write : Return "PUT"
                Case ObixWsMessageKind.Invoke : Return "POST"
                ' Read and any other kind map to GET.
                Case Else : Return "GET"
            End Select
        End Function

        ''' <summary>The name a refused message kind goes by in a close reason.</summary>
        Private Shared Function KindText(kind As ObixWsMessageKind) As String
            Select Case kind
                Case ObixWsMessageKind.Response : Return "an obix:Response"
                Case ObixWsMessageKind.Update : Return "an obix:Update"
                ' This is only reached for a refused kind, so Case Else stands for Lobby.
                Case Else : Return "a Lobby"
            End Select
        End Function

        ''' <summary>An answer whose body is an obix:Err carrying the display text -
        ''' used where there is no body to send.</summary>
        Private Shared Function Plain(rid As Integer, display As String,
                                      context As ObixServerWsContext,
                                      response As ObixServerResponse) As ObixServerWsAnswer
            Dim body = New ObixObjectBuilder(ObixKind.Err) With {.Display = display}
            Return Wrap(rid, body.Build(), context, response)
        End Function

        ''' <summary>Frames a body as a Response envelope with the rid, encoded in
        ''' the session's encoding, and counts the bytes for the response's poll
        ''' counters.</summary>
        Private Shared Function Wrap(rid As Integer, body As ObixObject,
                                     context As ObixServerWsContext,
                                     response As ObixServerResponse) _
                               As ObixServerWsAnswer
            Dim frame = ObixWsMessage.Response(rid, body)
            Dim bytes As Byte()
            Using buffer As New MemoryStream()
                ObixCodecs.[For](context.Encoding).Encode(frame, ObixVersion.V1_1, buffer)
                bytes = buffer.ToArray()
            End Using
            ' The counters see the framed, encoded size, envelope included.
            If response IsNot Nothing Then response.PollCounters?.Answered(bytes.Length)
            Return New ObixServerWsAnswer() With {.Message = bytes, .Rid = rid, .Root = frame}
        End Function

        ''' <summary>Closes a session with the given code, its reason trimmed to
        ''' fit a close frame.</summary>
        Private Shared Function Close(status As Integer, reason As String) _
                               As ObixServerWsAnswer
            Return New ObixServerWsAnswer() With {
                .CloseStatus = status, .CloseReason = CloseReasonOf(reason)}
        End Function

        ''' <summary>Trims a close reason to fit RFC 6455's control-frame limit,
        ''' marking the cut with "...".</summary>
        Friend Shared Function CloseReasonOf(reason As String) As String
            ' A missing reason becomes an empty one, so the close frame carries only its code.
            If reason Is Nothing Then Return ""
            ' A reason that fits goes out whole.
            If Encoding.UTF8.GetByteCount(reason) <= MaxCloseReasonBytes _
               Then Return reason
            ' Cut back until the text takes at most 120 bytes, leaving room for
            ' the "...", and never split a surrogate pair.
            Dim cut As Integer = Math.Min(reason.Length, MaxCloseReasonBytes)
            Do While cut > 0 AndAlso Encoding.UTF8.GetByteCount(
                                         reason.Substring(0, cut)) > 120
                cut -= 1
                ' After a step back, a low surrogate at the cut means its high surrogate would be
                ' left dangling at the end, so the cut steps back over the pair.
                If cut > 0 AndAlso Char.IsLowSurrogate(reason(cut)) Then cut -= 1
            Loop
            Return reason.Substring(0, cut) & "..."
        End Function

        ''' <summary>The close reason for a message the codec refused.</summary>
        Private Shared Function RefusedText(category As ObixFormatError) As String
            Select Case category
                Case ObixFormatError.Dtd
                    Return "The message has a DTD, which is refused."
                Case ObixFormatError.Depth
                    Return $"The message nests objects more than {64} deep."
                Case ObixFormatError.[Namespace]
                    Return "The message is not in an oBIX namespace."
                Case ObixFormatError.Kind
                    Return "The message is not an oBIX object."
                Case Else : Return "The message is not a well-formed oBIX document."
            End Select
        End Function

    End Class
End Namespace
