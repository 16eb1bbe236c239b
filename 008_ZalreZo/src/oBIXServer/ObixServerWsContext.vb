Imports ZalreZo.oBIXCore

Namespace oBIXServer
    '  The state of one client of the WebSocket sub-protocol, carried across
    '  the answers it produces for that client.

    '  The scheme and authority of the connection, which seed an href of an
    '  object that carries none of its own, and say whether the client is
    '  secure. The authorization read with the handshake is held here, with
    '  the format of the reply, the authentication, the diagnostics, and the
    '  way a message is pushed to the client.
    '
    Friend NotInheritable Class ObixServerWsContext
        ''' <summary>
        ''' These defaults seed hrefs where the host sets no scheme or authority.
        ''' </summary>
        Friend Property Scheme As String = "ws"
        Friend Property Authority As String = "localhost"
        Friend Property Authorization As String
        Friend Property Encoding As ObixEncoding = ObixEncoding.Xml
        Friend Property Auth As ObixServerAuth

        '  The tally and the trace of this client.
        Friend Property Diagnostics As ObixServerDiagnostics = ObixServerDiagnostics.Live

        '  The scheme of the matching address of the HTTP sub-protocol: https
        '  for a secure connection, http otherwise.
        '
        Friend ReadOnly Property HttpScheme() As String
            Get
                ' A Nothing scheme counts as empty, and the match ignores case: "WSS" maps to
                ' https, while "ws", an empty scheme or any other maps to http.
                Select Case (If(Scheme, "")).ToLowerInvariant()
                    Case "wss", "https" : Return "https"
                    Case Else : Return "http"
                End Select
            End Get
        End Property

        '  Pushes a message over the connection, and returns whether it went.
        '  The host sets it for a connection that is accepted, and nothing for
        '  an answer that is read from no connection.
        '
        Friend Property Push As Func(Of Byte(), Task(Of Boolean))

        '  The lobby of the service, as a matching address of the HTTP
        '  sub-protocol, an absolute address where the authority is given.
        '
        Friend Function LobbyUri() As Uri
            Dim lobby As Uri = Nothing
            If Uri.TryCreate(HttpScheme & "://" & Authority & "/obix/", UriKind.Absolute, lobby) = False Then
                lobby = New Uri(HttpScheme & "://localhost/obix/")
            End If
            Return lobby
        End Function
    End Class

    '  What answering one message of the WebSocket sub-protocol produces for
    '  a connection. A message is sent in reply, or the connection is closed
    '  with a close status and reason. The watch that is made, deleted, or
    '  expired for the connection is held in Root.
    '
    Friend NotInheritable Class ObixServerWsAnswer
        Friend Property Message As Byte()
        Friend Property CloseStatus As Int32?
        Friend Property CloseReason As String

        '  The correlation id of the request, echoed in the answer.
        Friend Property Rid As Int32?

        '  The watch of the answer of an operation.
        '
        Friend Property Root As ObixObject
    End Class
End Namespace
