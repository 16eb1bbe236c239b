' Declares a narrow interface over a server WebSocket. It can receive into a byte segment, send a
' segment, close with an integer status and reason, or abort.
Imports System.Net.WebSockets
Imports System.Threading

Namespace oBIXServer

    Friend Interface IObixServerSocket
        Function ReceiveAsync(buffer As ArraySegment(Of Byte), ct As CancellationToken) As Task(Of WebSocketReceiveResult)
        Function SendAsync(message As ArraySegment(Of Byte), ct As CancellationToken) As Task
        Function CloseAsync(status As Integer, reason As String, ct As CancellationToken) As Task
        Sub Abort()
    End Interface

End Namespace
