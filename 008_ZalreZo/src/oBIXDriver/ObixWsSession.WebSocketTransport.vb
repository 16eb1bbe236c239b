' Runs oBIX requests over one WebSocket connection. ConnectAsync turns the Lobby's ws endpoint
' into a ws or wss address and opens it through OpenAsync, and FirstMessageAsync waits for the
' Lobby the server must send first; only then is a LiveLink published and its three loops started.
' Every request from the IObixTransport methods goes through SendAsync and AttemptAsync, which
' wrap it in a Read, Write or Invoke envelope with a fresh rid, park a TaskCompletionSource in
' m_Pending and send under the link's send lock. ReceiveAsync decodes each incoming message
' through Read and Dispatch, which completes the waiting request by rid or queues an Update for
' DeliverAsync, while KeepaliveAsync sends empty frames on a quiet link. Each way the link ends in
' this class goes through ShutAsync, which does its work once per link, clears m_Link, stops the
' loops and fails every request still waiting.
Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.Net
Imports System.Net.Http
Imports System.Net.WebSockets
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading
Imports System.Threading.Channels

Imports ZalreZo.oBIXCore

Namespace oBIXDriver
Partial Friend NotInheritable Class ObixWsSession
Implements IDisposable, IObixTransport

	''' <summary>
	''' A close code: normal closure.
	''' </summary>
	Friend Const CloseNormal = 1000

	''' <summary>
	''' A close code: a protocol error.
	''' </summary>
	Friend Const CloseProtocolError = 1002

	''' <summary>
	''' A close code: the data could not be worked for, such as a binary frame.
	''' </summary>
	Friend Const CloseUnsupportedData = 1003

	''' <summary>
	''' A close code: the data could not be worked for, such as a message that isn't valid text.
	''' </summary>
	Friend Const CloseInvalidPayload = 1007

	''' <summary>
	''' A close code: a message too big.
	''' </summary>
	Friend Const CloseTooBig = 1009

	''' <summary>
	''' A close code: the server is too busy now.
	''' </summary>
	Friend Const CloseTryAgainLater = 1013

	Private ReadOnly m_Settings As ObixSessionSettings
	Private ReadOnly m_Log As ObixSessionLog

	''' <summary>
	''' Makes one new socket per open attempt; OpenAsync calls it for each candidate address and
	''' disposes that socket when the open fails.
	''' </summary>
	Private ReadOnly m_SocketFactory As Func(Of IObixSocket)
	''' <summary>
	''' The Lobby address with any user name and password taken out; SendAsync resolves every href
	''' against it, and both SendAsync and FirstEndpoint refuse targets that ObixHrefs.SameServer
	''' does not match with it.
	''' </summary>
	Private ReadOnly m_Lobby As Uri
	''' <summary>
	''' The Basic authorization value built from the user name and password, or Nothing when no user
	''' name is set; every socket ConnectAsync is given it.
	''' </summary>
	Private ReadOnly m_Authorization As String

	''' <summary>
	''' Requests waiting for their answer, keyed by rid. AttemptAsync adds an entry before sending,
	''' and only the path whose TryRemove succeeds (Dispatch, a timeout, a send error or
	''' FailPending) completes or reports it, so a request is answered at most once.
	''' </summary>
	Private ReadOnly m_Pending As New ConcurrentDictionary(Of Integer, TaskCompletionSource(Of ObixResponse))

	''' <summary>
	''' The live WebSocket link, or Nothing when the session is closed.
	''' </summary>
	Private m_Link As LiveLink

	''' <summary>
	''' 1 while a ConnectAsync is opening the socket. It stops a second open while the first one runs.
	''' </summary>
	Private m_Connecting As Integer
	''' <summary>
	''' The last rid handed out; AttemptAsync takes the next one with Interlocked.Increment, so each
	''' attempt, retries included, gets its own rid starting at 1.
	''' </summary>
	Private m_NextRid As Integer

	''' <summary>
	''' When the session last read or wrote something, as Environment.TickCount64. The keepalive loop reads it and sends a keepalive only after a quiet interval.
	''' </summary>
	Private m_LastTraffic As Long
	''' <summary>
	''' Counts both answers Dispatch cannot match and Updates it rejects as not valid, since both go
	''' through Drop.
	''' </summary>
	Private m_AnswersDropped As Integer
	Private m_UpdatesReceived As Integer
	Private m_KeepalivesSent As Integer

	''' <summary>
	''' How many Updates are in the channel now, so the shutdown log knows when there were Updates cut off.
	''' </summary>
	Private m_UpdatesWaiting As Integer

	''' <summary>
	''' Creates a session to the settings's Lobby. It does not connect.
	''' </summary>
	Friend Sub New(settings As ObixSessionSettings)

		' Passing Nothing for the factory makes the session build ObixClientSocket instances.
		Me.New(settings, Nothing, ObixSessionLog.Engine)

	End Sub

	''' <summary>
	''' Creates a session over the sockets the factory makes, or the default client sockets when it is Nothing.
	''' </summary>
	Friend Sub New(settings As ObixSessionSettings, socketFactory As Func(Of IObixSocket), log As ObixSessionLog)

		ArgumentNullException.ThrowIfNull(settings, NameOf(settings))
		ArgumentNullException.ThrowIfNull(settings.LobbyUri, "settings.LobbyUri")

		m_Settings = settings
		m_Log = log
		CertificatePolicy = New ObixCertificatePolicy(settings, log)
		Encoding = settings.Encoding
		Version = settings.Version

		' Stripping the user info means URIs resolved against this address and written to log
		' lines carry no user name or password; the credentials travel only in the header built
		' below.
		m_Lobby = WithoutUserInfo(settings.LobbyUri)

		If Not String.IsNullOrEmpty(settings.UserName) Then
			' For example user name "ops" and password "pw" give the bytes of "ops:pw" and the
			' value "Basic b3BzOnB3"; a Nothing password joins as an empty string.
			Dim creds As Byte() = System.Text.Encoding.UTF8.GetBytes(settings.UserName & ":" & settings.Password)
			m_Authorization = "Basic " & Convert.ToBase64String(creds)
		End If

		' The lambda reads m_Settings and CertificatePolicy when it is called, and both are
		' already set above.
		m_SocketFactory = If(socketFactory,
			Function()
				Return New ObixClientSocket(m_Settings, CertificatePolicy)
			End Function)

	End Sub

	''' <summary>
	''' The document and message encoding. Connecting to a Lobby sets it.
	''' </summary>
	Friend Property Encoding As ObixEncoding

	''' <summary>
	''' The oBIX version. Connecting to a Lobby sets it.
	''' </summary>
	Friend Property Version As ObixVersion

	''' <summary>
	''' The certificate check policy that the session's sockets use.
	''' </summary>
	Friend ReadOnly Property CertificatePolicy As ObixCertificatePolicy

	''' <summary>
	''' When the connection has been quiet this long, an empty keepalive frame is sent, so a stateful firewall does not drop the idle connection. The default is 30 seconds.
	''' </summary>
	Friend Property KeepaliveInterval As TimeSpan = DefaultKeepaliveInterval

	''' <summary>
	''' The default for the KeepaliveInterval property.
	''' </summary>
	Friend Shared ReadOnly DefaultKeepaliveInterval As TimeSpan = TimeSpan.FromSeconds(30)

	''' <summary>
	''' A UTF-8 decoder that throws on bytes that are not valid UTF-8.
	''' </summary>
	Private Shared ReadOnly StrictUtf8 As New UTF8Encoding(False, True)

	''' <summary>
	''' Finds the WebSocket endpoint the Lobby names, or the Lobby's own address when it names none.
	''' </summary>
	Private Function FirstEndpoint(info As ObixLobbyInfo, ByRef refusal As String) As Uri
		' The ws child's Val wins over its Href. When both are empty, or there is no ws child or
		' no Lobby object, the Lobby's own address is used with http turned into ws.
		Dim ws As ObixObject = info.LobbyObject?.Child("ws")
		Dim href As String = If(ws Is Nothing, Nothing, If(String.IsNullOrEmpty(ws.Val), ws.Href, ws.Val))
		If String.IsNullOrEmpty(href) Then
			Return AsWebSocket(WithoutUserInfo(info.LobbyUri))
		End If

		' A relative href resolves against the Lobby's base URI when there is one, otherwise
		' against the Lobby address itself.
		Dim target As Uri = ObixHrefs.Resolve(If(info.BaseUri, info.LobbyUri), href)
		If target Is Nothing Then
			refusal = "the Lobby's ws endpoint '" & href & "' is not a URI; not connected"
			Return Nothing
		End If

		target = AsWebSocket(WithoutUserInfo(target))
		' AsWebSocket rewrites only http and https, so a target with any other scheme, such as
		' ftp, is still refused here.
		If target.Scheme <> Uri.UriSchemeWs AndAlso target.Scheme <> Uri.UriSchemeWss Then
			refusal = "the Lobby's ws endpoint " & target.AbsoluteUri & " is not a ws or wss URI; not connected"
			Return Nothing
		ElseIf Not ObixHrefs.SameServer(target, m_Lobby) Then
			refusal = "the Lobby's ws endpoint " & target.AbsoluteUri & " is on another server than the Lobby; not connected"
			Return Nothing
		Else
			Return target
		End If
	End Function

	Private Shared Function AsWebSocket(address As Uri) As Uri
		Dim scheme As String
		If address.Scheme = Uri.UriSchemeHttp Then
			scheme = Uri.UriSchemeWs
		ElseIf address.Scheme = Uri.UriSchemeHttps Then
			scheme = Uri.UriSchemeWss
		Else
			Return address
		End If
		Dim builder As New UriBuilder(address) With {.Scheme = scheme, .Port = address.Port, .Fragment = ""}
		Return builder.Uri
	End Function

	Private Function WithEncoding(address As Uri) As Uri
		Dim builder As New UriBuilder(address) With {.Fragment = ""}
		Dim parts As String() = builder.Query.TrimStart("?"c).Split("&"c, StringSplitOptions.None)
		Dim kept As IEnumerable(Of String) = parts.Where(Function(p) p.Length > 0 AndAlso Not p.StartsWith("encoding=", StringComparison.OrdinalIgnoreCase))
		builder.Query = String.Join("&", kept.Concat({"encoding=" & If(Encoding = ObixEncoding.Json, "json", "xml")}))
		Return builder.Uri
	End Function

	''' <summary>
	''' A set Ended means the connection must end, with Code as the close code to send, and a set
	''' Document means a decoded message. With neither set, the message was blank and callers skip
	''' it. A Closed message leaves Code at 0.
	''' </summary>
	Private Shared Function Read(link As LiveLink, message As ObixSocketMessage, limits As ObixReadLimits) As Received
		Select Case message.Kind
			Case ObixSocketMessageKind.Closed
				Return New Received With {.Ended = "closed by the server"}
			Case ObixSocketMessageKind.TooLarge
				Return New Received With {.Code = CloseTooBig, .Ended = "a message over the limit of " & limits.MaxBytes & " bytes"}
			Case ObixSocketMessageKind.Binary
				Return New Received With {.Code = CloseUnsupportedData, .Ended = "a binary message; oBIX messages are text"}
			Case Else
				Dim text As String
				Try
					' The strict decoder makes bad UTF-8 throw instead of turning into replacement
					' characters, so it maps to the invalid-payload close.
					text = StrictUtf8.GetString(message.Bytes)
				Catch ex As DecoderFallbackException
					Return New Received With {.Code = CloseInvalidPayload, .Ended = "a message that is not UTF-8"}
				End Try
				' Empty text, which is what KeepaliveAsync sends, and whitespace-only text carry
				' no document and are skipped.
				If String.IsNullOrWhiteSpace(text) Then
					Return New Received
				End If
				Try
					Return New Received With {.Document = link.Codec.Decode(text, limits)}
				Catch ex As ObixFormatException
					' A format error of the TooLarge category closes with the too-big code; any
					' other format error closes as an invalid payload.
					Dim code As Integer = If(ex.Category = ObixFormatError.TooLarge, CloseTooBig, CloseInvalidPayload)
					Return New Received With {.Code = code, .Ended = "a message that could not be decoded: " & ex.Message}
				End Try
		End Select
	End Function

	''' <summary>
	''' GET, POST, PUT and DELETE all count as RequestKind.Read, so they retry under MayCure and
	''' report through RequestDone.
	''' </summary>
	Friend Function GetAsync(href As String, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse) Implements IObixTransport.GetAsync
		Return SendAsync(HttpMethod.Get, href, Nothing, RequestKind.Read, ct)
	End Function

	Friend Function PostAsync(href As String, body As ObixObject, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse) Implements IObixTransport.PostAsync
		Return SendAsync(HttpMethod.Post, href, body, RequestKind.Read, ct)
	End Function

	Friend Function PutAsync(href As String, body As ObixObject, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse) Implements IObixTransport.PutAsync
		Return SendAsync(HttpMethod.Put, href, body, RequestKind.Read, ct)
	End Function

	''' <summary>
	''' DELETE has no WebSocket envelope, so SendAsync answers it with a Refused response and sends
	''' nothing.
	''' </summary>
	Friend Function DeleteAsync(href As String, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse) Implements IObixTransport.DeleteAsync
		Return SendAsync(HttpMethod.Delete, href, Nothing, RequestKind.Read, ct)
	End Function

	''' <summary>
	''' Writes repeat only while ObixHttpSession.WriteMayRepeat allows, and they report through
	''' WriteDone. The method picks the envelope, so a PUT becomes a Write and a POST an Invoke.
	''' </summary>
	Friend Function WriteAsync(method As HttpMethod, href As String, body As ObixObject, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse) Implements IObixTransport.WriteAsync
		Return SendAsync(method, href, body, RequestKind.Write, ct)
	End Function

	''' <summary>
	''' Aside requests use the read retry rule but report through AsideDone instead of RequestDone.
	''' </summary>
	Friend Function AsideAsync(method As HttpMethod, href As String, body As ObixObject, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse) Implements IObixTransport.AsideAsync
		Return SendAsync(method, href, body, RequestKind.Aside, ct)
	End Function

	''' <summary>
	''' Hands an answer to its waiting request and queues an Update for delivery.
	''' </summary>
	Private Sub Dispatch(link As LiveLink, document As ObixDocument, bytes As Long)
		Dim message As ObixWsMessage = ObixWsMessage.Parse(document.Root)
		' A Nothing kind makes both comparisons below Nothing, which If treats as False, so an
		' unrecognised envelope falls to the last branch and is only noted.
		Dim kind As ObixWsMessageKind? = message.Kind
		If kind = ObixWsMessageKind.Response Then
			' Without a rid the answer cannot be matched to a request, so the request it was meant
			' for ends by its own timeout.
			If Not message.Rid.HasValue Then
				Drop("an answer with no rid: " & message.Problem)
				Return
			End If
			Dim waiting As TaskCompletionSource(Of ObixResponse) = Nothing
			' An answer arriving after its attempt timed out, was cancelled or was retried finds
			' no entry, since those paths remove the rid first, and it is dropped.
			If Not m_Pending.TryRemove(message.Rid.Value, waiting) Then
				Drop("an answer to rid " & message.Rid.Value & ", which is not waiting")
				Return
			End If
			' An answer with a rid but a bad body still completes its request, as a Decode
			' failure, so the caller does not wait out the timeout.
			Dim response As New ObixResponse With {.BytesIn = bytes}
			If Not message.IsValid Then
				response.Failure = ObixFailure.Decode
				response.Message = message.Problem
			Else
				response.Document = New ObixDocument(message.Body, document.Version, document.Encoding)
				' An Err body is still a delivered document: the response keeps it and also
				' carries the Err failure with its contract and display text.
				If message.Body.Kind = ObixKind.Err Then
					response.Failure = ObixFailure.Err
					response.Message = ErrText(message.Body)
				End If
			End If
			waiting.TrySetResult(response)
		ElseIf kind = ObixWsMessageKind.Update Then
			' UpdateRead sees every Update, valid or not, before the validity check.
			UpdateRead?.Invoke(bytes, message.IsValid)
			If Not message.IsValid Then
				Drop("an Update that is not valid: " & message.Problem)
				Return
			End If
			Interlocked.Increment(m_UpdatesReceived)
			' The channel is unbounded, so TryWrite fails only after ShutAsync or Dispose has
			' completed the writer; the waiting count rises only for Updates actually queued.
			If link.Updates.Writer.TryWrite(message.Body) Then
				Interlocked.Increment(m_UpdatesWaiting)
			End If
		Else
			Note(Prefix() & "WebSocket message ignored, " & If(message.Kind.HasValue, "a " & message.Kind.Value.ToString() & " from the server", message.Problem))
		End If
	End Sub

	Private Sub Drop(why As String)
		Interlocked.Increment(m_AnswersDropped)
		Note(Prefix() & "WebSocket answer dropped, " & why)
	End Sub

	''' <summary>
	''' Records how the connection ended for CloseStatus, CloseReason and ClosedByServer; a Nothing
	''' reason becomes an empty string.
	''' </summary>
	Private Sub KeepClose(code As Integer?, reason As String, byServer As Boolean)
		_CloseStatus = code
		_CloseReason = If(reason, "")
		_ClosedByServer = byServer
	End Sub

	Private Sub FailPending(message As String)
		' Keys is a snapshot, and each entry is completed only when TryRemove wins, so a request
		' that Dispatch or a timeout already took is left alone. Waiters get a Connect failure as
		' a result, not an exception.
		For Each rid As Integer In m_Pending.Keys
			Dim waiting As TaskCompletionSource(Of ObixResponse) = Nothing
			If m_Pending.TryRemove(rid, waiting) Then
				waiting.TrySetResult(New ObixResponse With {.Failure = ObixFailure.Connect, .Message = message})
			End If
		Next
	End Sub

	Private Sub Touch()
		' TickCount64 counts milliseconds in 64 bits, so the idle arithmetic in KeepaliveAsync is
		' a plain subtraction.
		Volatile.Write(m_LastTraffic, Environment.TickCount64)
	End Sub

	Private Function Prefix() As String
		Return "oBIX driver interface " & m_Settings.InterfaceName & ": "
	End Function

	''' <summary>
	''' For example code 1000 with reason "stop" gives "code 1000, stop", and no code with no reason
	''' gives "no close code".
	''' </summary>
	Friend Shared Function CloseText(code As Integer?, reason As String) As String
		Dim text As String = If(code.HasValue, "code " & code.Value, "no close code")
		If Not String.IsNullOrEmpty(reason) Then
			Return text & ", " & reason
		End If
		Return text
	End Function

	Private Shared Function WithoutUserInfo(address As Uri) As Uri
		' Reading UserInfo on a relative Uri throws, so relative addresses are returned before it
		' is touched.
		If Not address.IsAbsoluteUri OrElse address.UserInfo.Length = 0 Then
			Return address
		End If
		Dim builder As New UriBuilder(address) With {.UserName = "", .Password = ""}
		Return builder.Uri
	End Function

	Private Shared Function Refused(address As Uri, message As String) As ObixResponse
		Return New ObixResponse With {.Failure = ObixFailure.Refused, .Uri = address, .Message = message}
	End Function

	Private Shared Function ErrText(err As ObixObject) As String
		' For example an Err with no contracts and Display "denied" gives "err obix:Err: denied";
		' with contracts, they are joined by spaces.
		Dim contract As String = If(err.[Is].Count = 0, "obix:Err", String.Join(" ", err.[Is]))
		Return "err " & contract & If(String.IsNullOrEmpty(err.Display), "", ": " & err.Display)
	End Function

	''' <summary>
	''' Adds the message of the first inner exception only, one level deep.
	''' </summary>
	Private Shared Function Describe(ex As Exception) As String
		If ex.InnerException IsNot Nothing Then
			Return ex.Message & " " & ex.InnerException.Message
		End If
		Return ex.Message
	End Function

	Private Sub Note(text As String)
		' Transaction lines are written only when transaction logging is on, each passed through
		' CleanLine first.
		If m_Log.TransactionsOn Then
			m_Log.Transaction(ObixWriteLog.CleanLine(text))
		End If
	End Sub

	Private Sub ErrorLine(key As String, text As String)
		Dim line As String = ObixWriteLog.CleanLine(text)
		' The handler is read once into a local, so the Nothing check and the call see the same
		' value.
		Dim handler As Action(Of String, String) = Report
		If handler Is Nothing Then
			m_Log.[Error](line)
			Return
		End If
		handler.Invoke(key, line)
	End Sub

	Private Sub LogConnect(address As Uri, watch As Stopwatch, r As ObixResponse)
		If m_Log.TransactionsOn Then
			Dim line As String = Prefix() & "WebSocket connect " & address.AbsoluteUri & " " & r.StatusCode & " " & watch.ElapsedMilliseconds & " ms"
			If r.Failure <> ObixFailure.None Then
				line = line & ", " & ObixHttpSession.FailureName(r.Failure) & ": " & r.Message
			End If
			Note(line)
		End If
	End Sub

	''' <summary>
	''' Also used for failed responses that Dispatch or FailPending delivered, adding their failure
	''' name and message.
	''' </summary>
	Private Sub LogAnswer(envelope As ObixWsMessageKind, target As Uri, rid As Integer, watch As Stopwatch, attempt As Integer, tries As Integer, r As ObixResponse)
		If m_Log.TransactionsOn Then
			Dim line As String = Prefix(envelope, target, rid) & " " & watch.ElapsedMilliseconds & " ms " & r.BytesIn & " bytes" & AttemptText(attempt, tries)
			If r.Failure <> ObixFailure.None Then
				line = line & ", " & ObixHttpSession.FailureName(r.Failure) & ": " & r.Message
			End If
			Note(line)
		End If
	End Sub

	''' <summary>
	''' Returns its argument so failure paths can log and return in one statement.
	''' </summary>
	Private Function LogFailure(envelope As ObixWsMessageKind, target As Uri, rid As Integer, watch As Stopwatch, attempt As Integer, tries As Integer, r As ObixResponse) As ObixResponse
		If m_Log.TransactionsOn Then
			Note(Prefix(envelope, target, rid) & " failed, " & ObixHttpSession.FailureName(r.Failure) & " after " & watch.ElapsedMilliseconds & " ms" & AttemptText(attempt, tries) & ": " & r.Message)
		End If
		Return r
	End Function

	Private Function Prefix(envelope As ObixWsMessageKind, target As Uri, rid As Integer) As String
		Return Prefix() & "WebSocket " & envelope.ToString() & " " & target.AbsoluteUri & " rid " & rid
	End Function

	''' <summary>
	''' A first attempt adds nothing; attempt 2 of 3 adds " (attempt 2 of 3)".
	''' </summary>
	Private Shared Function AttemptText(attempt As Integer, tries As Integer) As String
		If attempt <> 1 Then
			Return " (attempt " & attempt & " of " & tries & ")"
		End If
		Return ""
	End Function

	''' <summary>
	''' One open WebSocket connection with its background work.
	''' </summary>
	Private NotInheritable Class LiveLink
		Public Socket As IObixSocket
		Public Endpoint As Uri
		Public Codec As IObixCodec
		''' <summary>
		''' Cancelled by ShutAsync or Dispose to stop the receive, keepalive and deliver loops and
		''' any send in progress.
		''' </summary>
		Public ReadOnly Stopping As New CancellationTokenSource()
		''' <summary>
		''' Lets one frame be written at a time: requests, keepalives and ShutAsync's close frame
		''' all take it.
		''' </summary>
		Public ReadOnly SendLock As New SemaphoreSlim(1, 1)
		''' <summary>
		''' ReceiveAsync, through Dispatch, is its one writer and DeliverAsync its one reader,
		''' matching the single-reader and single-writer options.
		''' </summary>
		Public ReadOnly Updates As Channel(Of ObixObject) = Channel.CreateUnbounded(Of ObixObject)(New UnboundedChannelOptions With {.SingleReader = True, .SingleWriter = True})
		''' <summary>
		''' Empty until OpenAsync starts the three loops; StopAsync waits on whatever it holds.
		''' </summary>
		Public Tasks As Task() = Array.Empty(Of Task)()
		''' <summary>
		''' 0 while the link runs and 1 once ShutAsync or Dispose claims it; Interlocked.Exchange on
		''' it makes the shut work run once.
		''' </summary>
		Public Shut As Integer
	End Class

	''' <summary>
	''' Opens the WebSocket endpoint the Lobby names, trying the server's root when the first gives 404.
	''' </summary>
	Friend Async Function ConnectAsync(lobby As ObixLobbyInfo, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse)
		ArgumentNullException.ThrowIfNull(lobby, NameOf(lobby))
		' The flag is taken before the IsOpen check, so two callers cannot both see a closed
		' session and open two links. It is released in the Finally, or right here when the
		' session is already open.
		If Interlocked.CompareExchange(m_Connecting, 1, 0) <> 0 Then
			Return Refused(Nothing, "the WebSocket session is already opening")
		End If
		If IsOpen Then
			Interlocked.Exchange(m_Connecting, 0)
			Return Refused(Nothing, "the WebSocket session is already open")
		End If
		Try
			' Encoding and Version come from the Lobby before any address is built, because
			' WithEncoding and the codec choice in OpenAsync read them.
			Encoding = lobby.Encoding
			Version = lobby.Version
			Dim refusal As String = Nothing
			Dim first As Uri = FirstEndpoint(lobby, refusal)
			If first Is Nothing Then
				Return Refused(Nothing, refusal)
			End If
			Dim candidates As New List(Of Uri) From {WithEncoding(first)}
			Dim root As Uri = WithEncoding(New Uri(first, "/"))
			If root <> candidates(0) Then
				candidates.Add(root)
			End If
			Dim response As ObixResponse = Nothing
			For i As Integer = 0 To candidates.Count - 1
				response = Await OpenAsync(candidates(i), ct).ConfigureAwait(False)
				response.Attempts = i + 1
				' Only an HTTP 404 moves on to the root; success or any other failure ends the
				' loop, and Attempts records how many addresses were tried.
				If response.Failure <> ObixFailure.HttpStatus OrElse response.StatusCode <> 404 Then
					Exit For
				End If
			Next
			Return response
		Finally
			Interlocked.Exchange(m_Connecting, 0)
		End Try
	End Function

	Private Async Function OpenAsync(address As Uri, ct As CancellationToken) As Task(Of ObixResponse)
		' A fresh socket for every address; it is disposed here on every failure and becomes the
		' link's socket on success.
		Dim client As IObixSocket = m_SocketFactory.Invoke()
		Dim watch As Stopwatch = Stopwatch.StartNew()
		Dim opened As ObixSocketOpen
		Using timeout As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(ct)
			' Math.Max turns a ConnectionTimeoutMs of 0 or less into 1 ms, so it can never mean an
			' infinite wait or make CancelAfter throw.
			timeout.CancelAfter(Math.Max(1, m_Settings.ConnectionTimeoutMs))
			Try
				opened = Await client.ConnectAsync(address, m_Authorization, timeout.Token).ConfigureAwait(False)
			Catch ex As Exception When ct.IsCancellationRequested
				client.Dispose()
				Throw
			Catch ex As OperationCanceledException When timeout.IsCancellationRequested
				opened = New ObixSocketOpen With {.Failure = ObixFailure.Timeout, .Message = "no WebSocket upgrade within " & m_Settings.ConnectionTimeoutMs & " ms"}
			End Try
		End Using

		If Not opened.Succeeded Then
			client.Dispose()
			Dim failed As New ObixResponse With {.Failure = opened.Failure, .StatusCode = opened.StatusCode, .NeverConnected = opened.NeverConnected, .Uri = address, .Message = opened.Message}
			LogConnect(address, watch, failed)
			Return failed
		End If

		Dim newLink As New LiveLink With {.Socket = client, .Endpoint = address, .Codec = ObixCodecs.[For](Encoding)}
		' Endpoint is set as soon as the upgrade succeeds, even if the Lobby then fails to arrive.
		_Endpoint = address
		Dim response As ObixResponse = Await FirstMessageAsync(newLink, ct).ConfigureAwait(False)
		response.Uri = address
		' 101 is the HTTP status of a WebSocket upgrade, and it is set on every response past this
		' point, failed or not.
		response.StatusCode = 101
		LogConnect(address, watch, response)
		If Not response.Succeeded Then
			client.Dispose()
			Return response
		End If

		' The close details and counters of an earlier link are reset only after the Lobby
		' arrives, just before the new link is published.
		_Lobby = response.Document.Root
		_CloseStatus = Nothing
		_CloseReason = ""
		_ClosedByServer = False
		_UpdatesWaitingAtClose = 0
		Volatile.Write(m_UpdatesWaiting, 0)
		' Touching before publishing makes KeepaliveAsync measure idle time from this open, not
		' from an older link's traffic.
		Touch()
		' Requests and IsOpen see the link from here, and the loops started next use only the link
		' passed to them.
		Volatile.Write(m_Link, newLink)
		' ReceiveAsync starts with Task.Yield, so its loop runs off this call; KeepaliveAsync and
		' DeliverAsync return at their first wait.
		newLink.Tasks = {ReceiveAsync(newLink), KeepaliveAsync(newLink), DeliverAsync(newLink)}
		Return response
	End Function

	''' <summary>
	''' Waits for the Lobby the server sends first on a new connection.
	''' </summary>
	Private Async Function FirstMessageAsync(link As LiveLink, ct As CancellationToken) As Task(Of ObixResponse)
		' Without ReadLimits in the settings, ObixReadLimits.Default applies.
		Dim limits As ObixReadLimits = If(m_Settings.ReadLimits, ObixReadLimits.Default)
		Using timeout As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(ct)
			timeout.CancelAfter(Math.Max(1, m_Settings.TimeoutMs))
			' Loops only past blank messages; a decoded document or an end always returns.
			Do
				Dim message As ObixSocketMessage
				Try
					message = Await link.Socket.ReceiveAsync(limits.MaxBytes, timeout.Token).ConfigureAwait(False)
				Catch ex As Exception When ct.IsCancellationRequested
					link.Socket.Dispose()
					Throw
				Catch ex As OperationCanceledException When timeout.IsCancellationRequested
					' On timeout the socket is aborted without a close frame, and OpenAsync then
					' disposes it.
					link.Socket.Abort()
					Return New ObixResponse With {.Failure = ObixFailure.Timeout, .Message = "no Lobby within " & m_Settings.TimeoutMs & " ms of the upgrade"}
				Catch ex As Exception
					' Any other receive error counts as a connection lost before the Lobby.
					Return New ObixResponse With {.Failure = ObixFailure.Connect, .Message = "the connection was lost before the Lobby: " & Describe(ex)}
				End Try

				Dim incoming As Received = Read(link, message, limits)
				If incoming.Ended IsNot Nothing Then
					' A server close is recorded as the server's and gets no close frame back;
					' every other end sends Read's close code first.
					If message.Kind = ObixSocketMessageKind.Closed Then
						KeepClose(message.CloseStatus, message.CloseReason, True)
						Return New ObixResponse With {.Failure = ObixFailure.Connect, .Message = "the server closed the connection before the Lobby, " & CloseText(message.CloseStatus, message.CloseReason)}
					End If
					Await CloseSocketAsync(link, incoming.Code, incoming.Ended).ConfigureAwait(False)
					Return New ObixResponse With {.Failure = ObixFailure.Decode, .BytesIn = message.Bytes.Length, .Message = incoming.Ended}
				End If

				If incoming.Document IsNot Nothing Then
					Dim first As ObixWsMessage = ObixWsMessage.Parse(incoming.Document.Root)
					' The first document must be a Lobby envelope; its body becomes the response
					' document and then the session's Lobby.
					If first.Kind = ObixWsMessageKind.Lobby Then
						Return New ObixResponse With {.Document = New ObixDocument(first.Body, incoming.Document.Version, incoming.Document.Encoding), .BytesIn = message.Bytes.Length}
					End If
					Dim problem As String = "the first message is not a Lobby: " & If(Not first.IsValid, first.Problem, "it is a " & first.Kind.ToString())
					Await CloseSocketAsync(link, CloseProtocolError, problem).ConfigureAwait(False)
					Return New ObixResponse With {.Failure = ObixFailure.Decode, .BytesIn = message.Bytes.Length, .Message = problem}
				End If
			Loop
		End Using
	End Function

	''' <summary>
	''' Records the close as the session's own, then sends the close frame within TimeoutMs. Any
	''' error is ignored because every caller disposes the socket next.
	''' </summary>
	Private Async Function CloseSocketAsync(link As LiveLink, code As Integer, reason As String) As Task
		KeepClose(code, reason, False)
		Try
			Await link.Socket.CloseAsync(code, reason, CancellationToken.None).WaitAsync(TimeSpan.FromMilliseconds(Math.Max(1, m_Settings.TimeoutMs))).ConfigureAwait(False)
		Catch ex As Exception
		End Try
	End Function

	''' <summary>
	''' Sends a request in its WebSocket envelope, with retries as the settings allow.
	''' </summary>
	Private Async Function SendAsync(method As HttpMethod, href As String, body As ObixObject, kind As RequestKind, ct As CancellationToken) As Task(Of ObixResponse)
		Dim envelope As ObixWsMessageKind
		' Only GET, PUT and POST have an envelope, becoming Read, Write and Invoke; for example a
		' POST to an operation's href becomes an Invoke carrying body.
		Select Case method.Method
			Case HttpMethod.Get.Method
				envelope = ObixWsMessageKind.Read
			Case HttpMethod.Put.Method
				envelope = ObixWsMessageKind.Write
			Case HttpMethod.Post.Method
				envelope = ObixWsMessageKind.Invoke
			Case Else
				Return Refused(Nothing, method.Method & " has no WebSocket envelope; not sent")
		End Select

		If envelope = ObixWsMessageKind.Write AndAlso body Is Nothing Then
			Return Refused(Nothing, "a Write needs a value; not sent")
		End If

		' Hrefs resolve against the Lobby address, so a relative href such as "/obix/about/"
		' targets the Lobby's server.
		Dim target As Uri = ObixHrefs.Resolve(m_Lobby, href)
		If target Is Nothing Then
			Return Refused(Nothing, "the href is not a URI; not sent")
		End If
		target = WithoutUserInfo(target)
		If Not ObixHrefs.SameServer(target, m_Lobby) Then
			Return Refused(target, "the href " & target.AbsoluteUri & " is on another server than the Lobby; not sent")
		End If

		' The link is read once, so all attempts of this request use the same link even if the
		' session reconnects meanwhile.
		Dim link As LiveLink = Volatile.Read(m_Link)
		If link Is Nothing Then
			Return New ObixResponse With {.Failure = ObixFailure.Connect, .NeverConnected = True, .Uri = target, .Message = "the WebSocket session is not open; not sent"}
		End If

		Dim isWrite As Boolean = kind = RequestKind.Write
		' For example NumberOfRetries 2 gives 3 tries, and a negative setting gives 1.
		Dim tries As Integer = 1 + Math.Max(0, m_Settings.NumberOfRetries)
		Dim response As ObixResponse = Nothing
		For attempt As Integer = 1 To tries
			response = Await AttemptAsync(link, method, envelope, target, body, attempt, tries, ct).ConfigureAwait(False)
			response.Attempts = attempt
			' The loop also stops once the link is shut, because a later attempt on it could not
			' be sent.
			If Not If(isWrite, ObixHttpSession.WriteMayRepeat(response), ObixHttpSession.MayCure(response)) OrElse Volatile.Read(link.Shut) <> 0 Then
				Exit For
			End If
		Next

		' The completion callback runs once per request with the last attempt's response, not once
		' per attempt.
		Select Case kind
			Case RequestKind.Write
				WriteDone?.Invoke(response)
			Case RequestKind.Aside
				AsideDone?.Invoke(method, response)
			Case Else
				RequestDone?.Invoke(method, response)
		End Select
		Return response
	End Function

	Private Async Function AttemptAsync(link As LiveLink, method As HttpMethod, envelope As ObixWsMessageKind, target As Uri, body As ObixObject, attempt As Integer, tries As Integer, ct As CancellationToken) As Task(Of ObixResponse)
		' A fresh rid per attempt means a late answer to an earlier attempt finds no entry and is
		' dropped instead of being taken as this attempt's answer.
		Dim rid As Integer = Interlocked.Increment(m_NextRid)
		Dim path As String = target.PathAndQuery
		Dim request As ObixObject
		Select Case envelope
			Case ObixWsMessageKind.Read
				request = ObixWsMessage.Read(rid, path)
			Case ObixWsMessageKind.Write
				request = ObixWsMessage.Write(rid, path, body)
			Case Else
				request = ObixWsMessage.Invoke(rid, path, body)
		End Select
		Dim text As String = link.Codec.Encode(request, Version)
		' RunContinuationsAsynchronously keeps the thread that completes the waiter, such as the
		' receive loop, from running this method's continuation inline.
		Dim waiting As New TaskCompletionSource(Of ObixResponse)(TaskCreationOptions.RunContinuationsAsynchronously)
		' The waiter is registered before the send, so an answer that arrives before SendTextAsync
		' returns still finds it.
		m_Pending(rid) = waiting
		Dim watch As Stopwatch = Stopwatch.StartNew()
		' Checked after registering because FailPending may already have run; removing the entry
		' here reports the request as not sent instead of leaving it to wait.
		If Volatile.Read(link.Shut) <> 0 Then
			Dim removed As TaskCompletionSource(Of ObixResponse) = Nothing
			If m_Pending.TryRemove(rid, removed) Then
				Return LogFailure(envelope, target, rid, watch, attempt, tries, New ObixResponse With {.Failure = ObixFailure.Connect, .NeverConnected = True, .Uri = target, .Message = "the WebSocket connection closed; not sent"})
			End If
		End If

		Using timeout As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(ct)
			timeout.CancelAfter(Math.Max(1, m_Settings.TimeoutMs))
			Dim response As ObixResponse = Nothing
			Dim sendError As String = Nothing
			Try
				' The send and the answer share one TimeoutMs budget, and WaitAsync bounds the
				' send as well, including its wait for the send lock.
				Await SendTextAsync(link, text, timeout.Token).WaitAsync(timeout.Token).ConfigureAwait(False)
				response = Await waiting.Task.WaitAsync(timeout.Token).ConfigureAwait(False)
			Catch ex As Exception When ct.IsCancellationRequested
				Dim removed As TaskCompletionSource(Of ObixResponse) = Nothing
				m_Pending.TryRemove(rid, removed)
				Throw
			Catch ex As OperationCanceledException When timeout.IsCancellationRequested
				Dim removed As TaskCompletionSource(Of ObixResponse) = Nothing
				If m_Pending.TryRemove(rid, removed) Then
					Return LogFailure(envelope, target, rid, watch, attempt, tries, New ObixResponse With {.Failure = ObixFailure.Timeout, .Uri = target, .Message = "no answer within " & m_Settings.TimeoutMs & " ms"})
				End If
			Catch ex As Exception
				' Any other error means the send failed, and the whole link is then treated as
				' lost.
				Dim removed As TaskCompletionSource(Of ObixResponse) = Nothing
				m_Pending.TryRemove(rid, removed)
				sendError = Describe(ex)
			End Try

			If sendError IsNot Nothing Then
				' Only a link not yet shut is shut here; ShutAsync also ignores repeated calls
				' itself.
				If Volatile.Read(link.Shut) = 0 Then
					Await ShutAsync(link, Nothing, sendError, Ending.Lost, Prefix() & "the WebSocket connection to " & link.Endpoint.AbsoluteUri & " was lost, the send failed: " & sendError).ConfigureAwait(False)
				End If
				Return LogFailure(envelope, target, rid, watch, attempt, tries, New ObixResponse With {.Failure = ObixFailure.Connect, .Uri = target, .Message = "the send failed: " & sendError})
			End If

			If response Is Nothing Then
				' Reached when a timeout raced a completed waiter; the task is already done, so
				' this does not block.
				response = Await waiting.Task.ConfigureAwait(False)
			End If
			response.Uri = target
			LogAnswer(envelope, target, rid, watch, attempt, tries, response)
			Return response
		End Using
	End Function

	''' <summary>
	''' The lock wait honours the caller's token, but the frame itself is sent under the link's
	''' Stopping token, so a started send is cut only when the link stops. Touch runs only after a
	''' send succeeds.
	''' </summary>
	Private Async Function SendTextAsync(link As LiveLink, text As String, ct As CancellationToken) As Task
		Await link.SendLock.WaitAsync(ct).ConfigureAwait(False)
		Try
			Await link.Socket.SendAsync(text, link.Stopping.Token).ConfigureAwait(False)
			Touch()
		Finally
			link.SendLock.Release()
		End Try
	End Function

	''' <summary>
	''' Reads messages until the connection ends and hands each one on.
	''' </summary>
	Private Async Function ReceiveAsync(link As LiveLink) As Task
		' Yielding first returns the task to OpenAsync before the first receive.
		Await Task.Yield()
		Dim limits As ObixReadLimits = If(m_Settings.ReadLimits, ObixReadLimits.Default)
		Dim lostError As String = Nothing
		Try
			Do
				Dim message As ObixSocketMessage = Await link.Socket.ReceiveAsync(limits.MaxBytes, link.Stopping.Token).ConfigureAwait(False)
				' Every incoming frame, blank or not, counts as traffic and puts off the next
				' keepalive.
				Touch()
				Dim incoming As Received = Read(link, message, limits)
				If incoming.Ended IsNot Nothing Then
					If message.Kind = ObixSocketMessageKind.Closed Then
						' Marked ByServer, and ShutAsync still sends a close frame back with the
						' server's code, or CloseNormal when the server gave none, since only Lost
						' skips it.
						Await ShutAsync(link, message.CloseStatus, message.CloseReason, Ending.ByServer, Prefix() & "the WebSocket connection to " & link.Endpoint.AbsoluteUri & " was closed by the server, " & CloseText(message.CloseStatus, message.CloseReason)).ConfigureAwait(False)
					Else
						' A message Read rejects closes with the code Read chose and ends the link
						' as Ending.Fault.
						Await ShutAsync(link, incoming.Code, incoming.Ended, Ending.Fault, Prefix() & "closing the WebSocket connection to " & link.Endpoint.AbsoluteUri & ", " & CloseText(incoming.Code, incoming.Ended)).ConfigureAwait(False)
					End If
					Return
				End If
				If incoming.Document IsNot Nothing Then
					Dispatch(link, incoming.Document, message.Bytes.Length)
				End If
			Loop
		Catch ex As Exception When Volatile.Read(link.Shut) <> 0
		Catch ex As Exception
			lostError = Describe(ex)
		End Try
		If lostError IsNot Nothing Then
			Await ShutAsync(link, Nothing, lostError, Ending.Lost, Prefix() & "the WebSocket connection to " & link.Endpoint.AbsoluteUri & " was lost: " & lostError).ConfigureAwait(False)
		End If
	End Function

	''' <summary>
	''' Sends an empty frame whenever the connection has been quiet for the keepalive interval.
	''' </summary>
	Private Async Function KeepaliveAsync(link As LiveLink) As Task
		Dim failure As String = Nothing
		Try
			Do
				' For example with a 30 s interval and 12 s since the last traffic, it sleeps 18 s
				' and checks again, because traffic during the sleep moves m_LastTraffic.
				Dim idle As Long = Environment.TickCount64 - Volatile.Read(m_LastTraffic)
				' KeepaliveInterval is read on each pass, so a change applies from the next pass.
				Dim interval As TimeSpan = KeepaliveInterval
				Dim remaining As Long = CLng(interval.TotalMilliseconds) - idle
				If remaining > 0 Then
					Await Task.Delay(TimeSpan.FromMilliseconds(remaining), link.Stopping.Token).ConfigureAwait(False)
				Else
					' The empty frame takes the send lock like any request and touches the traffic
					' time, so the next pass sleeps a full interval.
					Await SendTextAsync(link, "", link.Stopping.Token).ConfigureAwait(False)
					Interlocked.Increment(m_KeepalivesSent)
					Note(Prefix() & "WebSocket keepalive to " & link.Endpoint.AbsoluteUri)
				End If
			Loop
		Catch ex As Exception When Volatile.Read(link.Shut) <> 0
		Catch ex As Exception
			failure = Describe(ex)
		End Try
		If failure IsNot Nothing Then
			Await ShutAsync(link, Nothing, failure, Ending.Lost, Prefix() & "the WebSocket connection to " & link.Endpoint.AbsoluteUri & " was lost, the keepalive failed: " & failure).ConfigureAwait(False)
		End If
	End Function

	''' <summary>
	''' Hands the queued Updates to the driver, one at a time.
	''' </summary>
	Private Async Function DeliverAsync(link As LiveLink) As Task
		Dim reader As ChannelReader(Of ObixObject) = link.Updates.Reader
		Try
			' WaitToReadAsync returns False once the writer is completed and the queue is empty;
			' cancelling Stopping ends the wait with an exception caught below.
			While Await reader.WaitToReadAsync(link.Stopping.Token).ConfigureAwait(False)
				Dim update As ObixObject = Nothing
				While reader.TryRead(update)
					' Updates still queued when the link stops are not handed on; ShutAsync has
					' already counted them in UpdatesWaitingAtClose.
					If link.Stopping.IsCancellationRequested Then
						Return
					End If
					' The count falls as each Update is taken, before its handler runs.
					Interlocked.Decrement(m_UpdatesWaiting)
					Try
						' Each handler call is awaited before the next Update is read, so Updates
						' reach the driver one at a time in arrival order; a handler exception is
						' logged and the loop goes on.
						Dim handler As Func(Of ObixObject, Task) = Updated
						If handler IsNot Nothing Then
							Await handler.Invoke(update).ConfigureAwait(False)
						End If
					Catch ex As Exception
						ErrorLine("websocket update", Prefix() & "an Update could not be handled, " & ex.Message)
					End Try
				End While
			End While
		Catch ex As OperationCanceledException
		End Try
	End Function

	''' <summary>
	''' Closes the connection normally and waits for its background tasks.
	''' </summary>
	Friend Async Function StopAsync() As Task
		' Only the current link is stopped, and with none open this returns at once.
		Dim link As LiveLink = Volatile.Read(m_Link)
		If link Is Nothing Then
			Return
		End If
		' A normal close with no error line; Ending.Stopped also keeps the Closed callback from
		' running.
		Await ShutAsync(link, CloseNormal, "stop", Ending.Stopped, Nothing).ConfigureAwait(False)
		Try
			' Task faults are ignored here; the loops report their own ends through ShutAsync.
			Await Task.WhenAll(link.Tasks).ConfigureAwait(False)
		Catch ex As Exception
		End Try
	End Function

	''' <summary>
	''' Ends the connection once: sends the close frame unless the link is lost, then stops the background work and fails the waiting requests.
	''' </summary>
	Private Async Function ShutAsync(link As LiveLink, code As Integer?, reason As String, how As Ending, errorText As String) As Task
		' The first caller to set Shut does all the work; later calls from the other loops,
		' AttemptAsync or StopAsync return at once.
		If Interlocked.Exchange(link.Shut, 1) <> 0 Then
			Return
		End If
		' m_Link is cleared only if it still holds this link, so a newer link opened since is left
		' in place.
		Interlocked.CompareExchange(m_Link, Nothing, link)
		KeepClose(code, reason, how = Ending.ByServer)
		' Read before the writer completes, and floored at 0.
		_UpdatesWaitingAtClose = Math.Max(0, Volatile.Read(m_UpdatesWaiting))
		If how <> Ending.Lost Then
			Dim timeout As TimeSpan = TimeSpan.FromMilliseconds(Math.Max(1, m_Settings.TimeoutMs))
			Try
				' The close frame waits for the send lock so it never interleaves with another
				' frame. If the lock or the close takes longer than TimeoutMs, the close is
				' skipped, and errors are ignored.
				If Await link.SendLock.WaitAsync(timeout).ConfigureAwait(False) Then
					Try
						Await link.Socket.CloseAsync(code.GetValueOrDefault(CloseNormal), reason, CancellationToken.None).WaitAsync(timeout).ConfigureAwait(False)
					Finally
						link.SendLock.Release()
					End Try
				End If
			Catch ex As Exception
			End Try
		End If

		' After the close attempt, the loops are cancelled, the socket is aborted and the Update
		' queue is completed so DeliverAsync can finish; waiting requests then fail with the close
		' text.
		link.Stopping.Cancel()
		link.Socket.Abort()
		link.Updates.Writer.TryComplete()
		FailPending("the WebSocket connection closed, " & CloseText(code, reason))
		If errorText IsNot Nothing Then
			' The error key carries the close code or "none", for example "websocket end|1009".
			ErrorLine("websocket end|" & If(code.HasValue, CStr(code.Value), "none"), errorText)
		End If
		Note(Prefix() & "WebSocket connection to " & link.Endpoint.AbsoluteUri & " ended, " & CloseText(code, reason))
		link.Socket.Dispose()
		' Closed runs for every end but StopAsync's, and a handler exception is logged rather than
		' thrown into the loop that shut the link.
		If how <> Ending.Stopped Then
			Try
				Closed?.Invoke()
			Catch ex As Exception
				ErrorLine("websocket closed", Prefix() & "the end of the WebSocket connection could not be handled, " & ex.Message)
			End Try
		End If
	End Function

	''' <summary>
	''' Lost skips the close frame, ByServer sets ClosedByServer, and Stopped skips the Closed
	''' callback.
	''' </summary>
	Private Enum Ending As Integer
		Stopped = 0
		Fault = 1
		ByServer = 2
		Lost = 3
	End Enum

	Private Structure Received
		Public Document As ObixDocument
		''' <summary>
		''' Stays 0 unless the message must end the connection with a close frame.
		''' </summary>
		Public Code As Integer
		Public Ended As String
	End Structure

	''' <summary>
	''' Picks the retry rule and the completion callback in SendAsync.
	''' </summary>
	Private Enum RequestKind As Integer
		Read = 0
		Write = 1
		Aside = 2
	End Enum
End Class
End Namespace
