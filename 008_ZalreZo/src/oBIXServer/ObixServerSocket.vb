Option Explicit On
Option Strict On

Imports System.Net.WebSockets
Imports System.Threading

Namespace oBIXServer
    ''' <summary>A real WebSocket behind the <see cref="IObixServerSocket"/> seam.
    ''' It passes every call through, except that it does not close a socket that is
    ''' already past Open or CloseReceived.</summary>
    Friend NotInheritable Class ObixServerSocket
        Implements IObixServerSocket
        Private ReadOnly m_Socket As WebSocket
        ''' <summary>Wraps an upgraded WebSocket.</summary>
        Friend Sub New(socket As WebSocket)
            If socket Is Nothing Then Throw New ArgumentNullException(NameOf(socket))
            m_Socket = socket
        End Sub
        ''' <summary>Reads the next frame into buffer.</summary>
        Public Function ReceiveAsync(buffer As ArraySegment(Of Byte),
                                     ct As CancellationToken) As Task(Of WebSocketReceiveResult) _
                               Implements IObixServerSocket.ReceiveAsync
            ' One call may return only part of a message; the caller reassembles frames.
            Return m_Socket.ReceiveAsync(buffer, ct)
        End Function
        ''' <summary>Sends one complete text message.</summary>
        Public Function SendAsync(message As ArraySegment(Of Byte), ct As CancellationToken) As Task _
               Implements IObixServerSocket.SendAsync
            ' endOfMessage is always True, so each answer leaves as one whole text message.
            Return m_Socket.SendAsync(message, WebSocketMessageType.Text, True, ct)
        End Function
        ''' <summary>Starts a close from this side, unless the socket is already
        ''' past Open or CloseReceived.</summary>
        Public Function CloseAsync(status As Integer, reason As String,
                                   ct As CancellationToken) As Task _
                               Implements IObixServerSocket.CloseAsync
            ' CloseOutputAsync is only valid in Open or CloseReceived, so a socket that is already
            ' closing, closed or aborted gets a no-op instead of an exception.
            If m_Socket.State <> WebSocketState.Open AndAlso
               m_Socket.State <> WebSocketState.CloseReceived Then Return Task.CompletedTask
            ' This sends our close frame without waiting for the peer's. Any integer is cast
            ' through, so 1008 goes out as PolicyViolation.
            Return m_Socket.CloseOutputAsync(CType(status, WebSocketCloseStatus),
                                             reason, ct)
        End Function
        ''' <summary>Drops the connection with no close bytes.</summary>
        Public Sub Abort() Implements IObixServerSocket.Abort
            m_Socket.Abort()
        End Sub
    End Class
End Namespace
