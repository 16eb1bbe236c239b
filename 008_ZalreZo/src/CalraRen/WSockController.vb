' Serves a WebSocket endpoint keyed by a session token. A request that is not a WebSocket upgrade
' gets 400, and a token with no valid session gets 401. An accepted socket is registered in its
' session, and the request stays open until receiving ends.
Imports Microsoft.AspNetCore.Mvc
Imports Microsoft.AspNetCore.Authorization

Namespace CalraRen
Public Class WSockController
	Inherits ControllerBase


	<HttpGet("/ZALTAREN/v2/ws/{token}")>
	Public Async Function GetWS(<FromRoute()> token As String) As Task
		If HttpContext.WebSockets.IsWebSocketRequest = False Then
			HttpContext.Response.StatusCode = 400
			Exit Function
		End If

		' The literal token "public" marks its session valid and gives it a default app id.
		Dim _public As Boolean = token = "public"

		Dim sess As WebRESTSession = WebRESTSession.GetSession(token, WebRESTSessionType.REST, _public, False)
		If _public AndAlso sess IsNot Nothing Then
			sess.Valid = True
			If String.IsNullOrEmpty(sess.AppId) Then
				' if this is public assume oas-uiengine app
				sess.AppId = "oas-uiengine"
			End If
		End If

		If sess Is Nothing OrElse sess.Valid = False Then
			HttpContext.Response.StatusCode = 401
			Exit Function
		End If



		Dim ows As New OASWebSocket(token)

		SyncLock sess.webSocketsLock
			' Registered under a fresh GUID key while holding the session's lock, before the
			' handshake completes.
			sess.webSockets.Add(Guid.NewGuid.ToString, ows)
		End SyncLock

		ows.sock = Await HttpContext.WebSockets.AcceptWebSocketAsync()
		' Awaiting Receive keeps the HTTP request alive for the socket's lifetime.
		Await ows.Receive
	End Function
End Class
End Namespace
