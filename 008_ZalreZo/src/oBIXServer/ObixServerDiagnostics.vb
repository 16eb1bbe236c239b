Option Strict Off
Option Explicit On

Imports Newtonsoft.Json.Linq
Imports System.Globalization
Imports System.Text
Imports System.Threading

Namespace oBIXServer

	' The oBIX server's live numbers: requests answered, failures, live sessions and the
	' deepest backlog seen, together with the last error and the port and certificate state
	' last settled by Started. Counters are kept with Interlocked, the rest under a lock.
	Friend NotInheritable Class ObixServerDiagnostics

		Friend Const MaxLoggedBodyChars As Integer = 1000

		''' <summary>
		''' The one shared instance the server reports through.
		''' </summary>
		Private Shared _Live As ObixServerDiagnostics = New ObixServerDiagnostics()

		Private m_Requests As Long
		Private m_Errors As Long
		Private m_Sessions As Long
		Private m_MaxBacklog As Long
		Private ReadOnly m_Lock As New Object
		Private m_LastError As String = ""
		Private m_LastErrorTime As Date?

		' the format of the last error's time stamp on the status page.
		Private Const TimeFormat As String = "yyyy-MM-dd HH:mm:ss"

		' the ports and the certificate last set by Started.
		Private m_Ports As IReadOnlyList(Of ObixServerPortState) = Array.Empty(Of ObixServerPortState)()
		Private m_Cert As ObixServerCertState

		Friend Shared ReadOnly Property Live() As ObixServerDiagnostics
			Get
				Return _Live
			End Get
		End Property

		Friend ReadOnly Property Requests() As Long
			Get
				' Interlocked.Read keeps the 64-bit read whole on 32-bit processes.
				Return Interlocked.Read(m_Requests)
			End Get
		End Property

		Friend ReadOnly Property Sessions() As Long
			Get
				Return Interlocked.Read(m_Sessions)
			End Get
		End Property

		Friend Sub SessionOpened()
			Interlocked.Increment(m_Sessions)
		End Sub

		Friend Sub SessionClosed()
			' Not floored at zero, so every SessionClosed must pair with one SessionOpened.
			Interlocked.Decrement(m_Sessions)
		End Sub

		Friend ReadOnly Property MaxBacklog() As Long
			Get
				Return Interlocked.Read(m_MaxBacklog)
			End Get
		End Property

		' keeps the deepest queue seen.
		Friend Sub Backlog(ByVal level As Long)
			' Lock-free maximum. Retry only while level is still deeper than the value last seen.
			' Another thread may raise it meanwhile: with 5 stored, level 8 and another thread
			' writing 10, CompareExchange returns 10 and the loop ends.
			Dim deepest As Long = Interlocked.Read(m_MaxBacklog)
			While level > deepest
				Dim sawInstead As Long = Interlocked.CompareExchange(m_MaxBacklog, level, deepest)
				' The swap took only if the slot still held what was read.
				If sawInstead = deepest Then Exit While
				deepest = sawInstead
			End While
		End Sub

		Friend ReadOnly Property Errors() As Long
			Get
				Return Interlocked.Read(m_Errors)
			End Get
		End Property

		Friend ReadOnly Property LastError() As String
			Get
				SyncLock m_Lock
					Return m_LastError
				End SyncLock
			End Get
		End Property

		Friend ReadOnly Property LastErrorTime() As Date?
			Get
				SyncLock m_Lock
					Return m_LastErrorTime
				End SyncLock
			End Get
		End Property

		' counts a finished request; one answered with an error also counts as an error and
		' becomes the last error.
		Friend Sub Answered(ByVal request As ObixServerRequest, ByVal response As ObixServerResponse, ByVal time As Date)
			Interlocked.Increment(m_Requests)
			' A missing response counts as a request but never as an error.
			If response IsNot Nothing AndAlso response.Err IsNot Nothing Then
				Interlocked.Increment(m_Errors)
				Remember(ErrText(request, response), time)
			End If
		End Sub

		' a failure outside a request's answer; it counts as an error and becomes the last error.
		Friend Sub Failed(ByVal text As String, ByVal time As Date)
			Interlocked.Increment(m_Errors)
			Remember(text, time)
		End Sub

		' a problem to read off the status page that does not count as an error.
		Friend Sub Problem(ByVal text As String, ByVal time As Date)
			Remember(text, time)
		End Sub

		Private Sub Remember(ByVal text As String, ByVal time As Date)
			SyncLock m_Lock
				' Nothing becomes "" so the status page always gets a string.
				m_LastError = If(text, "")
				m_LastErrorTime = time
			End SyncLock
		End Sub

		' sets the settled port and certificate state; Stopped clears it again.
		Friend Sub Started(ByVal ports As IReadOnlyList(Of ObixServerPortState), ByVal cert As ObixServerCertState)
			SyncLock m_Lock
				m_Ports = If(ports, Array.Empty(Of ObixServerPortState)())
				m_Cert = cert
			End SyncLock
		End Sub

		Friend Sub Stopped()
			' Nothing leaves an empty port list and no certificate, so the status page shows the
			' planned ports again.
			Started(Nothing, Nothing)
		End Sub

		' adds the counters to a flat diagnostics dictionary.
		Friend Sub AddDiagnostics(ByVal d As Dictionary(Of String, Long))
			d("obixServer_requests") = Requests
			d("obixServer_errors") = Errors
			d("obixServer_sessions") = Sessions
			d("obixServer_maxBacklog") = MaxBacklog
		End Sub

		' the one-line reason: the error's is names, the status, the request and the error's
		' display text.
		Friend Shared Function ErrText(ByVal request As ObixServerRequest, ByVal response As ObixServerResponse) As String
			' Needs response.Err set, as Answered checks. With no is names the headline is "err".
			Dim headline As String = If(response.Err.Is.Count > 0, String.Join(" ", response.Err.Is), "err")
			Dim text As New StringBuilder()
			text.Append(headline).Append(" (").Append(response.Status.ToString()).Append(") to ").Append(RequestName(request))
			If Not String.IsNullOrEmpty(response.Err.Display) Then text.Append(": ").Append(response.Err.Display)
			Return text.ToString()
		End Function

		' the status readback: the settings, the ports and whether each listens, the certificate
		' in use, the counters, the watches and the last error. A port state not yet settled
		' shows the planned ports, not listening.
		Friend Function StatusBody( _
		  ByVal enabled As Boolean, _
		  ByVal httpPort As Integer, _
		  ByVal httpsPort As Integer, _
		  ByVal licensed As Boolean, _
		  ByVal running As Boolean, _
		  Optional ByVal watches As IReadOnlyList(Of KeyValuePair(Of String, Integer)) = Nothing _
		) As JObject

			Dim ports As IReadOnlyList(Of ObixServerPortState)
			Dim cert As ObixServerCertState
			Dim errorText As String
			Dim errorTime As Date?
			' Ports, certificate and last error are copied together so they match one Started and
			' one Remember. The counters are read later, outside the lock.
			SyncLock m_Lock
				ports = m_Ports
				cert = m_Cert
				errorText = m_LastError
				errorTime = m_LastErrorTime
			End SyncLock
			' not yet settled; show the planned ports, not listening.
			If ports.Count = 0 Then
				Dim seed As New List(Of ObixServerPortState)
				For Each listener As ObixServerListener In ObixServerHost.ListenPlan(enabled, httpPort, httpsPort)
					seed.Add(New ObixServerPortState(listener.Port, listener.Https, False, ""))
				Next
				ports = seed
				' A certificate is shown only next to settled ports.
				cert = Nothing
			End If

			Dim portReadback As New JArray()
			For Each port As ObixServerPortState In ports
				portReadback.Add(New JObject From { _
				  {"port", port.Port}, _
				  {"https", port.Https}, _
				  {"listening", port.Listening}, _
				  {"problem", port.Problem}})
			Next

			' the certificate in use, or null when none is settled.
			Dim certReadback As JToken = JValue.CreateNull()
			If cert IsNot Nothing Then
				certReadback = New JObject From { _
				  {"source", If(cert.FromFile, "file", "node")}, _
				  {"subject", cert.Subject}, _
				  {"thumbprint", cert.Thumbprint}, _
				  {"notAfter", If(cert.NotAfter.HasValue, cert.NotAfter.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), "")}, _
				  {"problem", cert.Problem}}
			End If

			' the watches, each a name and a count.
			Dim watchReadback As New JArray
			If watches IsNot Nothing Then
				For Each watch As KeyValuePair(Of String, Integer) In watches
					watchReadback.Add(New JObject From { _
					  {"user", watch.Key}, _
					  {"count", watch.Value}})
				Next
			End If

			Return New JObject From { _
			  {"enabled", enabled}, _
			  {"licensed", licensed}, _
			  {"running", running}, _
			  {"httpPort", httpPort}, _
			  {"httpsPort", httpsPort}, _
			  {"ports", portReadback}, _
			  {"certificate", certReadback}, _
			  {"requests", Requests}, _
			  {"errors", Errors}, _
			  {"watches", watchReadback}, _
			  {"lastError", errorText}, _
			  {"lastErrorTime", If(errorTime.HasValue, errorTime.Value.ToString(TimeFormat, CultureInfo.InvariantCulture), "")}}
		End Function

		' the one-line summary of a request for the log: the request, the user, the Accept
		' header and whatever body it brought, cut the same way an answer is.
		Friend Shared Function RequestLine(ByVal request As ObixServerRequest, ByVal body() As Byte) As String
			Dim text As New StringBuilder()
			text.Append(RequestName(request)).Append(" as ").Append(UserText(request.User))
			If Not String.IsNullOrEmpty(request.Accept) Then text.Append(", Accept ").Append(request.Accept)
			If body IsNot Nothing AndAlso body.Length > 0 Then
				If Not String.IsNullOrEmpty(request.ContentType) Then text.Append(", ").Append(request.ContentType)
				text.Append(", ").Append(BodyText(body))
			End If
			Return text.ToString()
		End Function

		' the one-line summary of an answer: the status, the request, the content type and
		' the body (only its size for a HEAD request).
		Friend Shared Function AnswerLine(ByVal request As ObixServerRequest, ByVal response As ObixServerResponse) As String
			Dim text As New StringBuilder()
			text.Append(response.Status.ToString()).Append(" to ").Append(RequestName(request))
			If Not String.IsNullOrEmpty(response.ContentType) Then text.Append(", ").Append(response.ContentType)
			If response.Body.Length > 0 Then
				' A HEAD answer's body is never sent, so only its size is logged.
				If String.Equals(request.Method, "HEAD", StringComparison.OrdinalIgnoreCase) Then
					text.Append(", ").Append(response.Body.Length.ToString()).Append(" bytes, not sent")
				Else
					text.Append(", ").Append(BodyText(response.Body))
				End If
			End If
			Return text.ToString()
		End Function

		' the request's method and its target, with any credentials dropped from the target.
		Friend Shared Function RequestName(ByVal request As ObixServerRequest) As String
			' A missing method leaves a leading space before the target.
			Return If(request.Method, "").ToUpperInvariant() & " " & LoggedTarget(request.RawTarget)
		End Function

		' an absolute target drops whatever user:password@ sits in its authority; a path or a
		' target without a scheme is kept as sent.
		Friend Shared Function LoggedTarget(ByVal rawTarget As String) As String
			If String.IsNullOrEmpty(rawTarget) Then Return ""
			Dim schemeAt As Integer = rawTarget.IndexOf("://", StringComparison.Ordinal)
			If rawTarget.StartsWith("/"c) OrElse schemeAt < 0 Then Return rawTarget
			Dim hostStart As Integer = schemeAt + 3
			' The authority ends at the first "/", "?" or "#", so an "@" in the path or query is
			' never taken.
			Dim hostEnd As Integer = rawTarget.IndexOfAny(New Char() {"/"c, "?"c, "#"c}, hostStart)
			If hostEnd < 0 Then hostEnd = rawTarget.Length
			Dim credEnd As Integer = rawTarget.LastIndexOf("@"c, hostEnd - 1, hostEnd - hostStart)
			If credEnd < 0 Then Return rawTarget
			Return rawTarget.Substring(0, hostStart) & rawTarget.Substring(credEnd + 1)
		End Function

		Friend Shared Function UserText(ByVal user As ObixServerUser) As String
			' Nothing means the credentials were refused; an empty name is the anonymous user.
			If user Is Nothing Then Return "refused credentials"
			If String.IsNullOrEmpty(user.Name) Then Return "anonymous"
			Return user.Name
		End Function

		' the byte count and the text, on one line and cut to MaxLoggedBodyChars.
		Friend Shared Function BodyText(ByVal body() As Byte) As String
			' Decoded as UTF-8 whatever the content type. CRLF is replaced first so it becomes one
			' space, not two.
			Dim text As String = Encoding.UTF8.GetString(body).Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
			' Counts bytes, while the cut below counts characters after decoding.
			Dim describe As String = body.Length.ToString() & If(body.Length = 1, " byte", " bytes")
			If text.Length <= MaxLoggedBodyChars Then Return describe & ": " & text
			' A 1500-character text keeps its first 1000 characters followed by "...".
			Return describe & ", cut: " & text.Substring(0, MaxLoggedBodyChars) & "..."
		End Function

		' the bytes left in a stream from where it stands: a MemoryStream gives its rest, a
		' stream that cannot seek gives Nothing, any other is read and put back where it was.
		Friend Shared Function BodyBytes(ByVal body As IO.Stream) As Byte()
			If body Is Nothing Then Return Nothing
			Dim kept As IO.MemoryStream = TryCast(body, IO.MemoryStream)
			If kept IsNot Nothing Then
				' ToArray returns the whole buffer whatever the position, so the bytes already
				' read are skipped below.
				Dim bytes() As Byte = kept.ToArray()
				Dim taken As Integer = CInt(kept.Position)
				' At the start the whole array is the rest, so no second copy is made.
				If taken = 0 Then Return bytes
				Return bytes.Skip(taken).ToArray()
			End If
			' Reading a stream that cannot seek would use up its bytes for the real reader.
			If Not body.CanSeek Then Return Nothing
			Dim settled As Long = body.Position
			Using copy As New IO.MemoryStream()
				body.CopyTo(copy)
				' Put back so the caller's later read sees the same bytes.
				body.Position = settled
				Return copy.ToArray()
			End Using
		End Function

	End Class

End Namespace
