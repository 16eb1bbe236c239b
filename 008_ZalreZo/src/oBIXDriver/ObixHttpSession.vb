Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Authentication
Imports System.Threading
Imports ZalreZo.oBIXCore

Namespace oBIXDriver

    ''' <summary>The HTTP transport of one oBIX Interface.</summary>
    ''' <remarks>
    '''    Every request is resolved against the Lobby and is sent only to the Lobby server.
    '''    A request is attempted again while its failure may cure, up to the number of retries
    '''    of the settings. Redirects are followed only to the Lobby server, at most
    '''    <see cref="MaxRedirects"/> per attempt.
    ''' </remarks>
    Friend NotInheritable Class ObixHttpSession
        Implements IObixTransport, IDisposable

        ''' <summary>the most redirects that one attempt follows.</summary>
        Friend Const MaxRedirects As Integer = 5

        Private Const ReadChunk As Integer = 16384

#Region "Members for Session"

        Private ReadOnly m_Settings As ObixSessionSettings
        Private ReadOnly m_Log As ObixSessionLog
        Private ReadOnly m_Client As HttpClient
        Private ReadOnly m_Lobby As Uri
        Private ReadOnly m_Authorization As AuthenticationHeaderValue

#End Region

#Region "Constructors for Session"

        ''' <summary>opens a new oBIX session with the settings of an oBIX Interface.</summary>
        ''' <param name="settings"><see cref="ObixSessionSettings"/> with the Lobby uri, the credentials and the limits.</param>
        Friend Sub New(settings As ObixSessionSettings)
            Me.New(settings, Nothing, ObixSessionLog.Engine)
        End Sub

        ''' <param name="handler">the HTTP handler of the client; if nothing, a handler is created by <see cref="CreateHandler"/>.</param>
        ''' <param name="log">on which the transactions of the session are logged.</param>
        Friend Sub New(settings As ObixSessionSettings, handler As HttpMessageHandler, log As ObixSessionLog)
            ArgumentNullException.ThrowIfNull(settings, "settings")
            ArgumentNullException.ThrowIfNull(settings.LobbyUri, "settings.LobbyUri")
            m_Settings = settings
            m_Log = log
            CertificatePolicy = New ObixCertificatePolicy(settings, log)
            Encoding = settings.Encoding
            Version = settings.Version
            ' The Lobby is stored without user info, so server comparisons and log lines never
            ' carry it.
            m_Lobby = WithoutUserInfo(settings.LobbyUri)
            ' Without a user name, no Authorization header is sent.
            If Not String.IsNullOrEmpty(settings.UserName) Then
                ' Basic credentials are the UTF-8 bytes of "user:password" in Base64. For example,
                ' user "a" and password "b" give "YTpi".
                Dim userPassword = System.Text.Encoding.UTF8.GetBytes(settings.UserName & ":" & settings.Password)
                m_Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(userPassword))
            End If
            If handler Is Nothing Then
                ' The client owns a handler it creates here and disposes of it with itself.
                m_Client = New HttpClient(CreateHandler(settings, CertificatePolicy), True)
            Else
                ' A handler passed in stays owned by the caller and is not disposed of with the
                ' client.
                m_Client = New HttpClient(handler, False)
            End If
            ' The client must not time out on its own. The time-out of each attempt comes from the
            ' linked token source in AttemptAsync, so that it is reported as a Timeout failure
            ' with TimeoutMs in the message.
            m_Client.Timeout = System.Threading.Timeout.InfiniteTimeSpan
        End Sub

#End Region

#Region "oBIX Encoding"

        ''' <summary>the encoding in which the session encodes its requests.</summary>
        Friend Property Encoding As ObixEncoding

        ''' <summary>the oBIX version with which the session encodes its requests.</summary>
        Friend Property Version As ObixVersion

        ''' <summary>the certificate policy which validates the server certificates of the session.</summary>
        Friend ReadOnly Property CertificatePolicy As ObixCertificatePolicy

#End Region

        ''' <summary>the name of the oBIX Interface which this session connects.</summary>
        Friend ReadOnly Property InterfaceName As String Implements IObixTransport.InterfaceName
            Get
                Return m_Settings.InterfaceName
            End Get
        End Property

        ''' <summary>the number of milliseconds after which an attempt is given up when no answer arrives by then.</summary>
        Friend ReadOnly Property TimeoutMs As Integer Implements IObixTransport.TimeoutMs
            Get
                Return m_Settings.TimeoutMs
            End Get
        End Property

        ''' <summary>on which the transactions of this session are logged.</summary>
        Friend ReadOnly Property Log As ObixSessionLog Implements IObixTransport.Log
            Get
                Return m_Log
            End Get
        End Property

        ''' <summary>Creates the HTTP handler with which the session connects.</summary>
        ''' <param name="settings"><see cref="ObixSessionSettings"/> for the connection timeout.</param>
        ''' <param name="policy">the certificate policy which validates the server certificates.</param>
        ''' <remarks>the handler follows no redirect and sends no credentials of its own.</remarks>
        Friend Shared Function CreateHandler(settings As ObixSessionSettings, policy As ObixCertificatePolicy) As SocketsHttpHandler
            ' Redirects are followed by hand in AttemptAsync, so that every hop is checked against
            ' the Lobby server before the Authorization header is sent there again.
            Dim handler As New SocketsHttpHandler With {
                .AllowAutoRedirect = False,
                .ConnectTimeout = TimeSpan.FromMilliseconds(Math.Max(1, settings.ConnectionTimeoutMs)),
                .Credentials = Nothing,
                .PreAuthenticate = False}
            ' None lets the operating system choose the TLS versions.
            handler.SslOptions.EnabledSslProtocols = SslProtocols.None
            ' Every server certificate is decided by the policy, which also records the reason for
            ' a refusal.
            handler.SslOptions.RemoteCertificateValidationCallback = Function(sender, certificate, chain, errors) policy.Validate(certificate, chain, errors)
            Return handler
        End Function

#Region "Requests on the Session"

        ''' <summary>Sends a GET request on the session.</summary>
        ''' <param name="href">the href of the object, resolved against the Lobby.</param>
        Friend Function GetAsync(href As String, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse)
            Return SendAsync(HttpMethod.Get, href, Nothing, ct)
        End Function

        Private Function IObixTransport_GetAsync(href As String, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse) Implements IObixTransport.GetAsync
            Return GetAsync(href, ct)
        End Function

        ''' <summary>Sends a POST request on the session.</summary>
        ''' <param name="href">the href of the object, resolved against the Lobby.</param>
        Friend Function PostAsync(href As String, body As ObixObject, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse)
            ' This goes through the read path, so a POST sent here is retried under MayCure and
            ' reported to RequestDone. Only WriteAsync applies WriteMayRepeat. A body of nothing
            ' sends no content at all.
            Return SendAsync(HttpMethod.Post, href, body, ct)
        End Function

        Private Function IObixTransport_PostAsync(href As String, body As ObixObject, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse) Implements IObixTransport.PostAsync
            Return PostAsync(href, body, ct)
        End Function

        ''' <summary>Sends a PUT request on the session.</summary>
        ''' <param name="href">the href of the object, resolved against the Lobby.</param>
        Friend Function PutAsync(href As String, body As ObixObject, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse)
            Return SendAsync(HttpMethod.Put, href, body, ct)
        End Function

        Private Function IObixTransport_PutAsync(href As String, body As ObixObject, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse) Implements IObixTransport.PutAsync
            Return PutAsync(href, body, ct)
        End Function

        ''' <summary>Sends a DELETE request on the session.</summary>
        ''' <param name="href">the href of the object, resolved against the Lobby.</param>
        Friend Function DeleteAsync(href As String, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse)
            Return SendAsync(HttpMethod.Delete, href, Nothing, ct)
        End Function

        Private Function IObixTransport_DeleteAsync(href As String, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse) Implements IObixTransport.DeleteAsync
            Return DeleteAsync(href, ct)
        End Function

        ''' <summary>called with the final answer of every request that is neither a write nor an aside.</summary>
        Friend Property RequestDone As Action(Of HttpMethod, ObixResponse)

        ''' <summary>called with the final answer of every write.</summary>
        Friend Property WriteDone As Action(Of ObixResponse)

        ''' <summary>called with the final answer of every aside.</summary>
        Friend Property AsideDone As Action(Of HttpMethod, ObixResponse)


        ''' <summary>Sends a write on the session.</summary>
        ''' <param name="method">the HTTP method of the write.</param>
        ''' <param name="href">the href of the object, resolved against the Lobby.</param>
        ''' <remarks>the final answer is delivered to <see cref="WriteDone"/>; a write is attempted again only as <see cref="WriteMayRepeat"/> allows.</remarks>
        Friend Function WriteAsync(method As HttpMethod, href As String, body As ObixObject, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse)
            Return SendAsync(method, href, body, RequestKind.Write, ct)
        End Function

        Private Function IObixTransport_WriteAsync(method As HttpMethod, href As String, body As ObixObject, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse) Implements IObixTransport.WriteAsync
            Return WriteAsync(method, href, body, ct)
        End Function

        ''' <summary>Sends an aside on the session.</summary>
        ''' <remarks>the final answer is delivered to <see cref="AsideDone"/>.</remarks>
        Friend Function AsideAsync(method As HttpMethod, href As String, body As ObixObject, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse)
            Return SendAsync(method, href, body, RequestKind.Aside, ct)
        End Function

        Private Function IObixTransport_AsideAsync(method As HttpMethod, href As String, body As ObixObject, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse) Implements IObixTransport.AsideAsync
            Return AsideAsync(method, href, body, ct)
        End Function

        ''' <summary>Sends a read request on the session.</summary>
        Friend Function SendAsync(method As HttpMethod, href As String, body As ObixObject, ct As CancellationToken) As Task(Of ObixResponse)
            Return SendAsync(method, href, body, RequestKind.Read, ct)
        End Function

        ''' <summary>The codec with which the body of the answer is read.</summary>
        ''' <param name="contentType">the Content-Type header of the answer.</param>
        ''' <param name="requested">the codec of the request.</param>
        ''' <returns>the JSON or XML codec by the media type; else <paramref name="requested"/>.</returns>
        Private Shared Function CodecFor(contentType As MediaTypeHeaderValue, requested As IObixCodec) As IObixCodec
            Dim media As String = If(contentType Is Nothing, Nothing, contentType.MediaType)
            If media Is Nothing Then Return requested
            ' JSON is tested first, so a media type that names both is read as JSON. A missing or
            ' unknown type falls back to the codec of the request.
            If media.IndexOf("json", StringComparison.OrdinalIgnoreCase) >= 0 Then Return ObixCodecs.[For](ObixEncoding.Json)
            If media.IndexOf("xml", StringComparison.OrdinalIgnoreCase) >= 0 Then Return ObixCodecs.[For](ObixEncoding.Xml)
            Return requested
        End Function

        ''' <summary>Tells whether a failed request is attempted again.</summary>
        ''' <param name="r">the failed answer.</param>
        ''' <returns>true for a connection, TLS, time-out or decode failure, and for HTTP status 408, 429 and 5xx.</returns>
        Friend Shared Function MayCure(r As ObixResponse) As Boolean
            Select Case r.Failure
                Case ObixFailure.Connect, ObixFailure.Tls, ObixFailure.Timeout, ObixFailure.Decode
                    Return True
                Case ObixFailure.HttpStatus
                    ' Any status of 500 or above counts, and so do decode failures. Refused,
                    ' Authentication, Err and other HTTP statuses end the request at once.
                    Return r.StatusCode = 408 OrElse r.StatusCode = 429 OrElse r.StatusCode >= 500
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>Tells whether a failed write is sent again.</summary>
        ''' <param name="r">the failed answer.</param>
        ''' <returns>true when the server cannot have received the write (no connection, TLS failure), and for HTTP status 408, 429 and 503.</returns>
        Friend Shared Function WriteMayRepeat(r As ObixResponse) As Boolean
            Select Case r.Failure
                Case ObixFailure.Connect
                    ' Timeout, Decode and Connect failures after a connection was made are not
                    ' repeated, because the server may already have applied the write. Among the
                    ' 5xx statuses, only 503 is repeated.
                    Return r.NeverConnected
                Case ObixFailure.Tls
                    Return True
                Case ObixFailure.HttpStatus
                    Return r.StatusCode = 408 OrElse r.StatusCode = 429 OrElse r.StatusCode = 503
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>Tells whether the uri of the request is an HTTP or HTTPS uri on the Lobby server.</summary>
        ''' <param name="uri">the resolved, credential-stripped uri of the request.</param>
        ''' <returns>false to refuse the request without sending it.</returns>
        Private Function OnLobbyServer(uri As Uri) As Boolean
            Return (uri.Scheme = Uri.UriSchemeHttp OrElse uri.Scheme = Uri.UriSchemeHttps) AndAlso ObixHrefs.SameServer(uri, m_Lobby)
        End Function

        ''' <summary>the uri stripped of any user info.</summary>
        ''' <param name="uri">the uri which may carry a user name and password.</param>
        ''' <returns><paramref name="uri"/> without user name and password.</returns>
        Private Shared Function WithoutUserInfo(uri As Uri) As Uri
            ' UserInfo is read only on absolute uris, because a relative Uri throws on it.
            ' Relative uris are returned unchanged.
            If Not uri.IsAbsoluteUri OrElse uri.UserInfo.Length = 0 Then Return uri
            Return New UriBuilder(uri) With {.UserName = "", .Password = ""}.Uri
        End Function

        ''' <summary>Constructs the answer of a request that is not sent or a redirect that is not followed.</summary>
        ''' <param name="uri">the uri, nothing if none could be determined.</param>
        ''' <param name="message">the message of the failure.</param>
        Private Shared Function Refused(uri As Uri, message As String, Optional status As Integer = 0) As ObixResponse
            Return New ObixResponse With {.Failure = ObixFailure.Refused, .Uri = uri, .StatusCode = status, .Message = message}
        End Function

        ''' <summary>labels <paramref name="answer"/> with its failure.</summary>
        ''' <param name="answer">the answer.</param>
        ''' <param name="failure">the kind of the failure.</param>
        ''' <param name="message">the message of the failure.</param>
        Private Shared Function Fail(answer As ObixResponse, failure As ObixFailure, message As String) As ObixResponse
            answer.Failure = failure
            answer.Message = message
            Return answer
        End Function

        ''' <summary>the HTTP status of <paramref name="response"/>, for a message.</summary>
        Private Shared Function StatusText(response As HttpResponseMessage) As String
            ' For example, a 404 with a reason phrase reads "HTTP 404 Not Found".
            Return "HTTP " & CInt(response.StatusCode) & If(String.IsNullOrEmpty(response.ReasonPhrase), "", " " & response.ReasonPhrase)
        End Function

        ''' <summary>the contracts and display text of the Err object <paramref name="err"/>, for a message.</summary>
        Private Shared Function ErrText(err As ObixObject) As String
            ' An Err without contracts is shown as obix:Err.
            Dim contract As String = If(err.Is.Count = 0, "obix:Err", String.Join(" ", err.Is))
            Return "err " & contract & If(String.IsNullOrEmpty(err.Display), "", ": " & err.Display)
        End Function

        ''' <summary>the message of <paramref name="ex"/> and of its inner exception, for a message.</summary>
        Private Shared Function Describe(ex As Exception) As String
            If ex.InnerException Is Nothing Then Return ex.Message
            ' Only the first inner exception is added.
            Return ex.Message & " " & ex.InnerException.Message
        End Function


        ''' <summary>writes a line on an answered attempt to the transaction log.</summary>
        Private Sub LogAnswer(method As HttpMethod, uri As Uri, watch As Stopwatch, attempt As Integer, tries As Integer, r As ObixResponse)
            ' Nothing is formatted while the transaction log is off.
            If Not m_Log.TransactionsOn Then Return
            Dim record = Prefix(method, uri) & " " & CStr(r.StatusCode) & " " & CStr(watch.ElapsedMilliseconds) & " ms " & CStr(r.BytesIn) & " bytes" & AttemptText(attempt, tries)
            If r.Failure <> ObixFailure.None Then record &= ", " & FailureName(r.Failure) & ": " & r.Message
            m_Log.Transaction(record)
        End Sub

        ''' <summary>writes a line on an attempt that got no answer to the transaction log.</summary>
        ''' <returns><paramref name="r"/>.</returns>
        Private Function LogFailure(method As HttpMethod, uri As Uri, watch As Stopwatch, attempt As Integer, tries As Integer, r As ObixResponse) As ObixResponse
            If m_Log.TransactionsOn Then
                m_Log.Transaction(Prefix(method, uri) & " failed, " & FailureName(r.Failure) & " after " & CStr(watch.ElapsedMilliseconds) & " ms" & AttemptText(attempt, tries) & ": " & r.Message)
            End If
            Return r
        End Function

        ''' <summary>the start of a line of the transaction log: interface name, method and uri.</summary>
        Private Function Prefix(method As HttpMethod, uri As Uri) As String
            Return "oBIX driver interface " & m_Settings.InterfaceName & ": " & method.Method & " " & uri.AbsoluteUri
        End Function

        ''' <summary>the attempt number for a line of the transaction log; empty for the first attempt.</summary>
        Private Shared Function AttemptText(attempt As Integer, tries As Integer) As String
            ' For example, the second of 4 attempts adds " (attempt 2 of 4)".
            If attempt = 1 Then Return ""
            Return " (attempt " & CStr(attempt) & " of " & CStr(tries) & ")"
        End Function

        ''' <summary>The failure kind in words.</summary>
        ''' <param name="failure"><see cref="ObixFailure"/>.</param>
        ''' <returns><paramref name="failure"/> as word.</returns>
        Friend Shared Function FailureName(failure As ObixFailure) As String
            Select Case failure
                Case ObixFailure.Tls : Return "TLS"
                Case ObixFailure.HttpStatus : Return "HTTP status"
                ' Other kinds use the lower-cased enum name, for example "timeout".
                Case Else : Return failure.ToString.ToLowerInvariant
            End Select
        End Function

#End Region

        Private Enum RequestKind
            Read
            Write
            Aside
        End Enum

#Region "Functions on the Transaction Level"

        ''' <summary>disposes the HTTP client of the session.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' A handler passed to the constructor is not disposed of here.
            m_Client.Dispose()
        End Sub

#End Region

#Region "Functions on the Request Level"

        ''' <summary>sends a request on the session.</summary>
        ''' <param name="method">the HTTP method of the request.</param>
        ''' <param name="href">the href of the object, resolved against the Lobby.</param>
        ''' <param name="body">the object of the request; if nothing, the request has no body (a write has an empty one).</param>
        ''' <param name="kind">the kind of the request; chooses the retry rule and the observer of the answer.</param>
        ''' <returns>the answer of the last attempt.</returns>
        Private Async Function SendAsync(method As HttpMethod, href As String, body As ObixObject, kind As RequestKind, ct As CancellationToken) As Task(Of ObixResponse)
            Dim isWrite As Boolean
            Dim uri As Uri
            Dim codec As IObixCodec
            Dim text As String
            Dim tries As Integer
            Dim answer As ObixResponse
            Dim attempt As Integer

            isWrite = (kind = RequestKind.Write)
            ' Resolve gives nothing for an href that is not a URI.
            uri = ObixHrefs.Resolve(m_Lobby, href)
            If uri Is Nothing Then Return Refused(Nothing, "the href is not a URI; not sent")
            ' User info in an href is dropped, so it is neither sent nor logged. Only
            ' m_Authorization carries credentials.
            uri = WithoutUserInfo(uri)
            ' Only http and https on the Lobby server are allowed, so the Authorization header
            ' never leaves it.
            If Not OnLobbyServer(uri) Then Return Refused(uri, "the href " & uri.AbsoluteUri & " is on another server than the Lobby; not sent")

            codec = ObixCodecs.[For](Encoding)
            ' a write without an object is sent with an empty body
            text = If(body Is Nothing, If(isWrite, "", Nothing), codec.Encode(body, Version))
            ' the first attempt and the retries of the settings
            tries = 1 + Math.Max(0, m_Settings.NumberOfRetries)
            answer = Nothing
            For attempt = 1 To tries
                answer = Await AttemptAsync(method, uri, codec, text, attempt, tries, ct).ConfigureAwait(False)
                ' The answer records how many attempts it took.
                answer.Attempts = attempt
                ' another attempt only while the failure may cure
                If Not If(isWrite, WriteMayRepeat(answer), MayCure(answer)) Then Exit For
            Next

            ' the final answer goes to the observer of its kind
            Select Case kind
                ' Requests refused before sending, and requests cancelled by the caller, return or
                ' throw before this point, so no observer sees them.
                Case RequestKind.Write : WriteDone?.Invoke(answer)
                Case RequestKind.Aside : AsideDone?.Invoke(method, answer)
                Case Else : RequestDone?.Invoke(method, answer)
            End Select
            Return answer

        End Function

        ''' <summary>one attempt of a request, following redirects on the Lobby server.</summary>
        ''' <returns>the answer of the attempt; a time-out, connection or TLS failure when no answer arrived.</returns>
        Private Async Function AttemptAsync(method As HttpMethod, target As Uri, codec As IObixCodec, text As String, attempt As Integer, tries As Integer, ct As CancellationToken) As Task(Of ObixResponse)
            Dim watch As Stopwatch
            Dim uri As Uri
            Dim hop As ValueTuple(Of ObixResponse, Uri)
            Dim followed As Integer
            Dim timeout As CancellationTokenSource
            Try
                ' A refusal left over from an earlier attempt must not be reported for a failure
                ' of this one.
                CertificatePolicy.ClearRefusal()
                ' the attempt is cancelled by ct or by its time-out
                timeout = CancellationTokenSource.CreateLinkedTokenSource(ct)
                ' A time-out of zero or below is raised to 1 ms. CancelAfter would cancel at once
                ' for 0 and throw for most negative values.
                timeout.CancelAfter(Math.Max(1, m_Settings.TimeoutMs))
                uri = target
                followed = 0
                Do
                    watch = Stopwatch.StartNew()
                    Try
                        hop = Await HopAsync(method, uri, codec, text, timeout.Token).ConfigureAwait(False)
                    Catch ex As Exception When ct.IsCancellationRequested
                        ' the caller cancelled the request
                        Throw
                    Catch ex As Exception When timeout.IsCancellationRequested
                        ' no answer within the time-out
                        Return LogFailure(method, uri, watch, attempt, tries, New ObixResponse() With {.Failure = ObixFailure.Timeout, .Uri = uri, .Message = "no answer within " & CStr(m_Settings.TimeoutMs) & " ms"})
                    Catch ex As OperationCanceledException
                        ' A cancellation that came from neither ct nor the time-out is reported as
                        ' never connected, so WriteMayRepeat lets a write be sent again.
                        Return LogFailure(method, uri, watch, attempt, tries, New ObixResponse() With {.Failure = ObixFailure.Connect, .NeverConnected = True, .Uri = uri, .Message = ex.Message})
                    Catch ex As HttpRequestException
                        ' connection or TLS failure
                        Dim handshake As Boolean = (ex.HttpRequestError = HttpRequestError.SecureConnectionError OrElse TypeOf ex.InnerException Is AuthenticationException)
                        Dim message As String = Describe(ex)
                        ' a certificate refused by the policy is reported with the reason of the refusal
                        If handshake AndAlso CertificatePolicy.LastRefusal.Length > 0 Then message = CertificatePolicy.LastRefusal
                        ' the server cannot have received the request when no connection was made
                        Dim neverConnected As Boolean = (ex.HttpRequestError = HttpRequestError.ConnectionError OrElse ex.HttpRequestError = HttpRequestError.NameResolutionError)
                        Return LogFailure(method, uri, watch, attempt, tries,
                                           New ObixResponse() With {.Failure = If(handshake, ObixFailure.Tls, ObixFailure.Connect), .NeverConnected = neverConnected, .Uri = uri, .Message = message})
                    Catch ex As IOException
                        ' connection lost while reading the answer
                        Return LogFailure(method, uri, watch, attempt, tries, New ObixResponse() With {.Failure = ObixFailure.Connect, .Uri = uri, .Message = Describe(ex)})
                    End Try

                    ' Each hop is logged, redirects included, before it is acted on.
                    LogAnswer(method, uri, watch, attempt, tries, hop.Item1)

                    If hop.Item2 Is Nothing Then Return hop.Item1

                    ' the answer is a redirect
                    Dim target2 As Uri = WithoutUserInfo(hop.Item2)
                    ' a redirect to another server is not followed
                    If Not OnLobbyServer(target2) Then
                        ' A Refused answer is never retried, because neither MayCure nor
                        ' WriteMayRepeat accepts it.
                        Return Refused(target2, "the redirect from " & uri.AbsoluteUri & " to " & target2.AbsoluteUri & " is to another server; not followed", hop.Item1.StatusCode)
                    End If
                    ' followed counts the redirects already taken. With MaxRedirects 5, the sixth
                    ' redirect is refused, so one attempt sends at most 6 requests.
                    If followed = MaxRedirects Then
                        Return Refused(uri, "more than " & CStr(MaxRedirects) & " redirects from " & target.AbsoluteUri & "; not followed", hop.Item1.StatusCode)
                    End If
                    followed += 1
                    uri = target2
                Loop
            Finally
                ' timeout is nothing when ClearRefusal throws before the source is created.
                timeout?.Dispose()
            End Try
        End Function

        ''' <summary>sends one request and reads its answer.</summary>
        ''' <param name="method">the HTTP method of the request.</param>
        ''' <param name="uri">the uri of the request.</param>
        ''' <param name="text">the encoded body of the request; if nothing, the request has no body.</param>
        ''' <returns>the answer, and the uri to which it redirects; nothing when it does not redirect.</returns>
        Private Async Function HopAsync(method As HttpMethod, uri As Uri, codec As IObixCodec, text As String, token As CancellationToken) As Task(Of ValueTuple(Of ObixResponse, Uri))
            Dim answer As ObixResponse
            Dim message As HttpRequestMessage
            Dim response As HttpResponseMessage
            Dim status As Integer
            Dim location As Uri
            Dim limits As ObixReadLimits
            Dim raw() As Byte
            Dim reading As IObixCodec

            ' A new message is built for every hop, because an HttpRequestMessage can be sent only
            ' once. The body is rebuilt from text, so 307 and 308 resend it.
            message = New HttpRequestMessage(method, uri)
            Try
                message.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue(codec.MediaType))
                If m_Authorization IsNot Nothing Then message.Headers.Authorization = m_Authorization
                If text IsNot Nothing Then
                    ' An empty write body is sent as zero bytes with no Content-Type. A text of
                    ' nothing sends no content.
                    message.Content = If(text.Length = 0, New ByteArrayContent(Array.Empty(Of Byte)()), New StringContent(text, System.Text.Encoding.UTF8, codec.MediaType))
                End If
                ' returns as soon as the headers are read; the body is read with a limit
                response = Await m_Client.SendAsync(message, HttpCompletionOption.ResponseHeadersRead, token).ConfigureAwait(False)
                Try
                    status = CInt(response.StatusCode)
                    answer = New ObixResponse() With {.StatusCode = status, .Uri = uri}
                    Select Case status
                        Case 301, 302, 303, 307, 308
                            ' HTTP redirect
                            location = response.Headers.Location
                            If location Is Nothing Then Return (Fail(answer, ObixFailure.HttpStatus, StatusText(response) & " with no Location"), Nothing)
                            ' Only 301, 302 and 303 are below 307. A redirect of a non-GET with
                            ' these statuses becomes an HTTP status failure, which MayCure does
                            ' not retry.
                            If status < 307 AndAlso method <> HttpMethod.Get Then
                                ' these redirects may change the method; only a GET follows them
                                Return (Fail(answer, ObixFailure.HttpStatus, StatusText(response) & ", not followed for a " & method.Method), Nothing)
                            End If
                            ' A relative Location is resolved against the uri of this hop, not
                            ' against the Lobby.
                            Return (answer, If(location.IsAbsoluteUri, location, New Uri(uri, location)))
                        ' Credentials are not sent again on 401 or 403, and the failure is not
                        ' retried.
                        Case 401, 403
                            Return (Fail(answer, ObixFailure.Authentication, StatusText(response)), Nothing)
                    End Select
                    ' every other status outside 2xx is an HTTP failure
                    If status < 200 OrElse status > 299 Then Return (Fail(answer, ObixFailure.HttpStatus, StatusText(response)), Nothing)

                    ' Settings without read limits use the default limits.
                    limits = If(m_Settings.ReadLimits, ObixReadLimits.Default)

                    Try
                        ' A declared Content-Length is checked before any byte is read.
                        ' ReadBodyAsync still enforces the limit when the length is missing or
                        ' wrong.
                        limits.CheckLength(response.Content.Headers.ContentLength)
                        raw = Await ReadBodyAsync(response.Content, limits, token).ConfigureAwait(False)
                        answer.BytesIn = raw.Length
                        ' an empty body has nothing to decode
                        If raw.Length = 0 Then Return (answer, Nothing)
                        ' decode by the media type of the answer
                        reading = CodecFor(response.Content.Headers.ContentType, codec)
                        ' The decoder gets a read-only view of the bytes it was given.
                        answer.Document = reading.Decode(New MemoryStream(raw, writable:=False), limits)
                    Catch ex As ObixFormatException
                        ' A partly decoded document is not handed back.
                        answer.Document = Nothing
                        Return (Fail(answer, ObixFailure.Decode, ex.Message), Nothing)
                    End Try
                    ' An Err object from the server is a failure of its own kind and is not
                    ' retried. Fail changes answer in place.
                    If answer.Document.Root.Kind = ObixKind.Err Then
                        Fail(answer, ObixFailure.Err, ErrText(answer.Document.Root))
                    End If
                    Return (answer, Nothing)
                Finally
                    response.Dispose()
                End Try
            Finally
                message.Dispose()
            End Try
        End Function

        ''' <summary>reads the body, at most <paramref name="limits"/>.MaxBytes.</summary>
        ''' <returns>the body.</returns>
        ''' <remarks>a body longer than MaxBytes stops the reading with the exception of <paramref name="limits"/>.</remarks>
        Private Shared Async Function ReadBodyAsync(content As HttpContent, limits As ObixReadLimits, token As CancellationToken) As Task(Of Byte())
            Dim data() As Byte
            Dim raw() As Byte
            Dim portion As Integer
            Dim part As Integer
            Using source = Await content.ReadAsStreamAsync(token).ConfigureAwait(False)
                Using buffer = New MemoryStream()
                    data = New Byte(ReadChunk - 1) {}
                    Do
                        ' one byte more than the limit tells that the limit is exceeded
                        portion = CInt(Math.Min(CLng(ReadChunk), limits.MaxBytes - buffer.Length + 1))
                        part = Await source.ReadAsync(data, 0, portion, token).ConfigureAwait(False)
                        If part = 0 Then
                            raw = buffer.ToArray()
                            Return raw
                        End If
                        buffer.Write(data, 0, part)
                        ' The read stops as soon as the buffer passes MaxBytes, so at most
                        ' MaxBytes + 1 bytes are ever held.
                        If buffer.Length > limits.MaxBytes Then Throw limits.TooLarge()
                    Loop
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
