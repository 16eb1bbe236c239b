Imports System.Net.WebSockets
Imports System.Security.Authentication
Imports System.Threading

Namespace oBIXDriver

    ''' <summary>
    ''' The WebSocket the oBIX WebSocket session uses by default: a ClientWebSocket whose server
    ''' certificates the session's certificate policy decides, like the HTTP session's.
    ''' </summary>
    Friend NotInheritable Class ObixClientSocket
        Implements IObixSocket

        Private Const ReadChunk As Integer = 16384

        Private ReadOnly m_Policy As ObixCertificatePolicy
        Private ReadOnly m_Socket As New ClientWebSocket()

        ''' <param name="settings">the session's settings; the timeouts are kept by the session itself.</param>
        Friend Sub New(settings As ObixSessionSettings, policy As ObixCertificatePolicy)
            ArgumentNullException.ThrowIfNull(settings, NameOf(settings))
            ArgumentNullException.ThrowIfNull(policy, NameOf(policy))
            m_Policy = policy
        End Sub

        ''' <summary>Opens the connection. A refusal comes back as a failed ObixSocketOpen; a
        ''' cancellation is thrown.</summary>
        Public Async Function ConnectAsync(uri As Uri, authorization As String, ct As CancellationToken) As Task(Of ObixSocketOpen) Implements IObixSocket.ConnectAsync
            ' The status of a refused upgrade is kept so that a 404 can be told apart.
            m_Socket.Options.CollectHttpResponseDetails = True
            If Not String.IsNullOrEmpty(authorization) Then m_Socket.Options.SetRequestHeader("Authorization", authorization)
            m_Socket.Options.RemoteCertificateValidationCallback = Function(sender, certificate, chain, errors) m_Policy.Validate(certificate, chain, errors)
            m_Policy.ClearRefusal()
            Try
                Await m_Socket.ConnectAsync(uri, ct).ConfigureAwait(False)
                Return New ObixSocketOpen()
            Catch ex As WebSocketException When Not ct.IsCancellationRequested
                Dim status As Integer = CInt(m_Socket.HttpStatusCode)
                If status = 401 OrElse status = 403 Then
                    Return New ObixSocketOpen With {.Failure = ObixFailure.Authentication, .StatusCode = status, .Message = "HTTP " & status & ", the upgrade was refused"}
                End If
                If status <> 0 Then
                    Return New ObixSocketOpen With {.Failure = ObixFailure.HttpStatus, .StatusCode = status, .Message = "HTTP " & status & " instead of the WebSocket upgrade"}
                End If
                Dim handshake As Boolean = False
                Dim inner As Exception = ex.InnerException
                While inner IsNot Nothing
                    If TypeOf inner Is AuthenticationException Then handshake = True
                    inner = inner.InnerException
                End While
                If handshake Then
                    Return New ObixSocketOpen With {.Failure = ObixFailure.Tls, .Message = If(m_Policy.LastRefusal.Length > 0, m_Policy.LastRefusal, ex.GetBaseException().Message)}
                End If
                Return New ObixSocketOpen With {.Failure = ObixFailure.Connect, .NeverConnected = True, .Message = ex.GetBaseException().Message}
            End Try
        End Function

        Public Function SendAsync(text As String, ct As CancellationToken) As Task Implements IObixSocket.SendAsync
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
            Return m_Socket.SendAsync(New ArraySegment(Of Byte)(bytes), WebSocketMessageType.Text, True, ct)
        End Function

        ''' <summary>Reads the next whole message. One over <paramref name="maxBytes"/> is not read
        ''' further and comes back as TooLarge; the caller then closes the connection.</summary>
        Public Async Function ReceiveAsync(maxBytes As Long, ct As CancellationToken) As Task(Of ObixSocketMessage) Implements IObixSocket.ReceiveAsync
            Dim chunk(ReadChunk - 1) As Byte
            Using buffer As New IO.MemoryStream()
                Do
                    Dim result As WebSocketReceiveResult = Await m_Socket.ReceiveAsync(New ArraySegment(Of Byte)(chunk), ct).ConfigureAwait(False)
                    If result.MessageType = WebSocketMessageType.Close Then
                        Return New ObixSocketMessage With {
                            .Kind = ObixSocketMessageKind.Closed,
                            .CloseStatus = If(result.CloseStatus.HasValue, CType(CInt(result.CloseStatus.Value), Integer?), Nothing),
                            .CloseReason = result.CloseStatusDescription}
                    End If
                    buffer.Write(chunk, 0, result.Count)
                    If buffer.Length > maxBytes Then
                        Return New ObixSocketMessage With {.Kind = ObixSocketMessageKind.TooLarge, .Bytes = buffer.ToArray()}
                    End If
                    If result.EndOfMessage Then
                        Return New ObixSocketMessage With {
                            .Kind = If(result.MessageType = WebSocketMessageType.Binary, ObixSocketMessageKind.Binary, ObixSocketMessageKind.Text),
                            .Bytes = buffer.ToArray()}
                    End If
                Loop
            End Using
        End Function

        ''' <summary>Sends the close frame and waits for the server's, as far as the state allows.</summary>
        Public Async Function CloseAsync(code As Integer, reason As String, ct As CancellationToken) As Task Implements IObixSocket.CloseAsync
            Select Case m_Socket.State
                Case WebSocketState.Open
                    Await m_Socket.CloseAsync(CType(code, WebSocketCloseStatus), reason, ct).ConfigureAwait(False)
                Case WebSocketState.CloseReceived
                    ' The server closed first: only the answering close frame is left to send.
                    Await m_Socket.CloseOutputAsync(CType(code, WebSocketCloseStatus), reason, ct).ConfigureAwait(False)
            End Select
        End Function

        Public Sub Abort() Implements IObixSocket.Abort
            m_Socket.Abort()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Socket.Dispose()
        End Sub

    End Class

End Namespace
