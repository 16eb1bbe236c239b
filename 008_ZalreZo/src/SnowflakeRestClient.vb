' Sends Snowflake account REST calls and Snowpipe Streaming channel calls over one shared
' HttpClient. The constructor fixes the account host and the optional ingest host override.
' Channel calls build their URIs from IngestHost, so DiscoverIngestHostAsync must succeed first
' unless an override was given. Each request goes through SendAsync, which adds auth headers,
' compresses the row body when asked, and returns a SnowflakeResponse carrying the status, body
' and error details instead of raising exceptions from the exchange.
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Text

Friend Class SnowflakeRestClient
    Implements System.IDisposable

    ''' <summary>
    ''' Holds a bare host name produced by NormaliseHost: no scheme, no path, and underscores turned
    ''' into hyphens.
    ''' </summary>
    Private ReadOnly m_AccountHost As String
    ''' <summary>
    ''' Empty when no override is given. When it is non-empty it always wins over the discovered
    ''' host.
    ''' </summary>
    Private ReadOnly m_IngestHostOverride As String

    Private ReadOnly m_AuthType As ClassOASProperties.SnowflakeAuthTypes
    Private ReadOnly m_Token As String

    Private ReadOnly m_JwtBuilder As SnowflakeJwtBuilder
    Private ReadOnly m_Compression As ClassOASProperties.SnowflakeCompressionTypes
    Private ReadOnly m_HttpClient As HttpClient

    ''' <summary>
    ''' Set only by a successful DiscoverIngestHostAsync. Until then it stays empty.
    ''' </summary>
    Private m_IngestHost As String = ""
    Private m_Disposed As Boolean = False

    Friend Sub New(AccountIdentifier As String, AccountHostOverride As String, IngestHostOverride As String,
                   AuthType As ClassOASProperties.SnowflakeAuthTypes, Token As String,
                   Compression As ClassOASProperties.SnowflakeCompressionTypes, RequestTimeoutMs As Integer,
                   JwtBuilder As SnowflakeJwtBuilder)
        ' A blank or whitespace-only override counts as absent. For example, AccountIdentifier
        ' "org_acct" becomes "org-acct.snowflakecomputing.com" after NormaliseHost.
        If (AccountHostOverride IsNot Nothing) AndAlso (AccountHostOverride.Trim.Length > 0) Then
            m_AccountHost = NormaliseHost(AccountHostOverride)
        Else
            Dim ai As String = If(AccountIdentifier, "").Trim
            m_AccountHost = NormaliseHost(ai & ".snowflakecomputing.com")
        End If

        ' A null or blank override normalises to "", which IngestHost and DiscoverIngestHostAsync
        ' treat as no override.
        m_IngestHostOverride = NormaliseHost((If(IngestHostOverride, "")).Trim)

        m_AuthType = AuthType
        m_Token = If(Token, "")
        m_JwtBuilder = JwtBuilder
        m_Compression = Compression

        m_HttpClient = New HttpClient
        ' The timeout has a floor of one second, so 250, 0 or a negative value all give 1000 ms.
        m_HttpClient.Timeout = TimeSpan.FromMilliseconds(System.Math.Max(1000, RequestTimeoutMs))
        SnowflakeCompressor.Warmup(m_Compression)
    End Sub

    Private Shared Function NormaliseHost(Host As String) As String
        Dim Result As String = (If(Host, "")).Trim
        If Result.Length = 0 Then Return ""
        If Result.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
            Result = Result.Substring(8)
        ElseIf Result.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
            Result = Result.Substring(7)
        End If
        Dim SlashIndex As Integer = Result.IndexOf("/"c)
        If SlashIndex >= 0 Then Result = Result.Substring(0, SlashIndex)
        Return Result.Replace("_"c, "-"c)
    End Function

    Friend ReadOnly Property AccountHost As String
        Get
            Return m_AccountHost
        End Get
    End Property

    Friend ReadOnly Property IngestHost As String
        Get
            ' The override is checked before the discovered value.
            If (m_IngestHostOverride.Length > 0) Then Return m_IngestHostOverride
            Return m_IngestHost
        End Get
    End Property

    ''' <summary>
    ''' When a JWT builder is present it is asked for a token on every request, and the static token
    ''' is ignored.
    ''' </summary>
    Private Function CurrentToken() As String
        If (m_JwtBuilder IsNot Nothing) Then Return m_JwtBuilder.Token()
        Return m_Token
    End Function

    Private Sub ApplyHeaders(Request As HttpRequestMessage)
        ' The Authorization value is built afresh for each request. TryAddWithoutValidation skips
        ' header format checks.
        Request.Headers.TryAddWithoutValidation("Authorization", "Bearer " & CurrentToken())
        Request.Headers.TryAddWithoutValidation("User-Agent", SnowflakeConstants.UserAgent)
        Request.Headers.TryAddWithoutValidation("Accept", "application/json")
        ' Every auth type other than programmatic access token is sent as KEYPAIR_JWT.
        Select Case m_AuthType
            Case ClassOASProperties.SnowflakeAuthTypes.Programmatic_x_Access_x_Token
                Request.Headers.TryAddWithoutValidation("X-Snowflake-Authorization-Token-Type", "PROGRAMMATIC_ACCESS_TOKEN")
            Case Else
                Request.Headers.TryAddWithoutValidation("X-Snowflake-Authorization-Token-Type", "KEYPAIR_JWT")
        End Select
    End Sub

    ''' <summary>
    ''' Called only for unsuccessful responses. When the body yields no JSON object, or lacks code
    ''' or message, those fields are left unset.
    ''' </summary>
    Private Shared Sub ReadError(Result As SnowflakeResponse)
        Dim Payload As JObject = Result.Json()
        If Payload Is Nothing Then Return

        Dim CodeToken As JToken = Payload("code")
        Dim MessageToken As JToken = Payload("message")
        If (CodeToken IsNot Nothing) Then Result.ErrorCode = CodeToken.ToString
        If (MessageToken IsNot Nothing) Then Result.ErrorMessage = MessageToken.ToString
    End Sub

    ''' <summary>
    ''' Each name is escaped as a single path segment, so "my db" becomes "my%20db" and a slash
    ''' inside a name cannot split the path.
    ''' </summary>
    Private Function ChannelUri(Database As String, SchemaName As String, Pipe As String, ChannelName As String) As String
        Return "https://" & IngestHost &
               "/v2/streaming/databases/" & Uri.EscapeDataString(Database) &
               "/schemas/" & Uri.EscapeDataString(SchemaName) &
               "/pipes/" & Uri.EscapeDataString(Pipe) &
               "/channels/" & Uri.EscapeDataString(ChannelName)
    End Function

    ''' <summary>
    ''' Repeated calls do nothing, and any exception from disposing the client is swallowed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Disposed Then Return
        m_Disposed = True
        Try
            m_HttpClient.Dispose()
        Catch
        End Try
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The body is UTF-8 encoded. Content-Encoding is added only when the compressor reports a
    ''' non-empty encoding. Content-Type is NDJSON whenever CompressBody is true, even if no
    ''' encoding results.
    ''' </summary>
    Private Async Function SendAsync(Method As HttpMethod, Uri As String, Body As String,
                                    CompressBody As Boolean) As Task(Of SnowflakeResponse)
        Dim Result As SnowflakeResponse = New SnowflakeResponse
        Try
            Using request As HttpRequestMessage = New HttpRequestMessage(Method, Uri)
                ApplyHeaders(request)
                If (Body IsNot Nothing) Then
                    Dim BodyBytes() As Byte = Encoding.UTF8.GetBytes(Body)
                    Dim HeaderEncoding As String = ""
                    If (CompressBody) Then BodyBytes = SnowflakeCompressor.Compress(BodyBytes, m_Compression, HeaderEncoding)
                    Dim Content As ByteArrayContent = New ByteArrayContent(BodyBytes)
                    Content.Headers.TryAddWithoutValidation("Content-Type", If(CompressBody, "application/x-ndjson", "application/json"))
                    If (HeaderEncoding.Length > 0) Then Content.Headers.TryAddWithoutValidation("Content-Encoding", HeaderEncoding)
                    request.Content = Content
                End If

                ' Request and response are both disposed before ReadError runs; it works only from
                ' the saved Body string.
                Using response As HttpResponseMessage = Await m_HttpClient.SendAsync(request).ConfigureAwait(False)
                    Result.StatusCode = CInt(response.StatusCode)
                    Result.Body = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                End Using
            End Using
            If (Not Result.Success) Then ReadError(Result)
        Catch OperationCanceled As TaskCanceledException
            Result.TransportError = "request timed out"
        Catch HttpFailure As HttpRequestException
            Result.TransportError = HttpFailure.Message
        Catch Other As Exception
            Result.TransportError = Other.Message
        End Try
        Return Result
    End Function

    Friend Async Function SendAccountApiAsync(Method As HttpMethod, PathAndQuery As String, Body As String) As Task(Of SnowflakeResponse)
        ' PathAndQuery is appended unescaped, so the caller must supply the leading slash and any
        ' escaping.
        Return Await SendAsync(Method, "https://" & m_AccountHost & PathAndQuery, Body, False).ConfigureAwait(False)
    End Function

    Friend Async Function DiscoverIngestHostAsync() As Task(Of SnowflakeResponse)
        Dim Result As SnowflakeResponse = New SnowflakeResponse
        ' With an override no request is made. A 200 response is built whose body is the override
        ' host.
        If (m_IngestHostOverride.Length > 0) Then
            Result.StatusCode = 200
            Result.Body = m_IngestHostOverride
            Return Result
        End If

        Result = Await SendAsync(HttpMethod.Get, "https://" & m_AccountHost & "/v2/streaming/hostname", Nothing, False).ConfigureAwait(False)
        If Result.Success Then
            ' Strips whitespace and surrounding quotes, because the host may come back as a JSON
            ' string. For example, "\"x_y.example\"" becomes "x-y.example". On failure the
            ' previous m_IngestHost is kept.
            m_IngestHost = NormaliseHost(Result.Body.Trim.Trim(""""c))
            Result.Body = m_IngestHost
        End If
        Return Result
    End Function

    Friend Async Function OpenChannelAsync(Database As String, SchemaName As String, Pipe As String,
                                           ChannelName As String, OffsetToken As String,
                                           FailOnUncommittedRows As Boolean) As Task(Of SnowflakeResponse)
        Dim Payload As JObject = New JObject
        ' When neither option applies, the body sent is "{}".
        If (OffsetToken IsNot Nothing) AndAlso (OffsetToken.Length > 0) Then Payload("offset_token") = OffsetToken
        If (FailOnUncommittedRows) Then Payload("fail_on_uncommitted_rows") = True
        Return Await SendAsync(HttpMethod.Put, ChannelUri(Database, SchemaName, Pipe, ChannelName), Payload.ToString(Newtonsoft.Json.Formatting.None), False).ConfigureAwait(False)
    End Function

    Friend Async Function AppendRowsAsync(Database As String, SchemaName As String, Pipe As String,
                                          ChannelName As String, ContinuationToken As String,
                                          OffsetToken As String, Ndjson As String) As Task(Of SnowflakeResponse)
        ' continuationToken is always present, empty when null. offsetToken is added only when
        ' non-empty.
        Dim RequestUri As String = "https://" & IngestHost & "/v2/streaming/data/databases/" &
                             Uri.EscapeDataString(Database) & "/schemas/" & Uri.EscapeDataString(SchemaName) &
                             "/pipes/" & Uri.EscapeDataString(Pipe) & "/channels/" & Uri.EscapeDataString(ChannelName) &
                             "/rows?continuationToken=" & Uri.EscapeDataString(If(ContinuationToken, ""))
        If (OffsetToken IsNot Nothing) AndAlso (OffsetToken.Length > 0) Then RequestUri &= "&offsetToken=" & Uri.EscapeDataString(OffsetToken)
        ' This is the only call that sends a compressed NDJSON body.
        Return Await SendAsync(New HttpMethod("POST"), RequestUri, Ndjson, True).ConfigureAwait(False)
    End Function

    Friend Async Function ChannelStatusAsync(Database As String, SchemaName As String, Pipe As String,
                                             ChannelNames As String()) As Task(Of SnowflakeResponse)
        ' ":bulk-channel-status" is attached directly to the pipe segment, not added as a separate
        ' path segment.
        Dim RequestUri As String = "https://" & IngestHost & "/v2/streaming/databases/" & Uri.EscapeDataString(Database) &
                            "/schemas/" & Uri.EscapeDataString(SchemaName) & "/pipes/" & Uri.EscapeDataString(Pipe) &
                            ":bulk-channel-status"
        Dim Payload As JObject = New JObject
        ' The cast to Object() makes the JArray hold each channel name as its own element.
        Payload("channel_names") = New JArray(CType(ChannelNames, Object()))
        Return Await SendAsync(New HttpMethod("POST"), RequestUri, Payload.ToString(Newtonsoft.Json.Formatting.None), False).ConfigureAwait(False)
    End Function

    Friend Async Function DropChannelAsync(Database As String, SchemaName As String, Pipe As String,
                                           ChannelName As String, FailOnUncommittedRows As Boolean) As Task(Of SnowflakeResponse)
        Dim Uri As String = ChannelUri(Database, SchemaName, Pipe, ChannelName)
        ' The query flag is sent only when true. When false, the server default applies.
        If (FailOnUncommittedRows) Then Uri &= "?failOnUncommittedRows=true"
        Return Await SendAsync(HttpMethod.Delete, Uri, Nothing, False).ConfigureAwait(False)
    End Function

End Class
