' Declares the interfaces the oBIX driver works through. They cover an alarm sink that accepts
' posted alarms, and a feed reader told of answered values, gaps and refusals. They also cover a
' socket that connects with an authorization string, sends and receives text and closes or aborts.
' Last is an HTTP transport offering GET, POST, PUT and DELETE plus method-chosen writes, along
' with its name, timeout and session log. The socket and transport calls return tasks and take
' cancellation tokens, so callers await each exchange and can cancel it.
Imports System.Net.Http
Imports System.Threading
Imports System.Threading.Tasks
Imports ZalreZo.oBIXCore

Namespace oBIXDriver

    Friend Interface IObixAlarmSink
        Sub Post(alarm As ObixAlarmPost)
    End Interface

    Friend Interface IObixFeedReader
        Sub FeedAnswered(value As ObixReadValue)
        Sub FeedGap()
        Sub FeedRefused(reason As String)
    End Interface

    ''' <summary>
    ''' Because the socket inherits IDisposable, whoever holds it must dispose it; Abort is the
    ''' synchronous counterpart to CloseAsync.
    ''' </summary>
    Friend Interface IObixSocket
        Inherits IDisposable

        Function ConnectAsync(uri As Uri, authorization As String, ct As CancellationToken) As Task(Of ObixSocketOpen)
        Function SendAsync(text As String, ct As CancellationToken) As Task
        Function ReceiveAsync(maxBytes As Long, ct As CancellationToken) As Task(Of ObixSocketMessage)
        Function CloseAsync(code As Integer, reason As String, ct As CancellationToken) As Task
        Sub Abort()
    End Interface

    Friend Interface IObixTransport
        ''' <summary>
        ''' The cancellation tokens are Optional with a default of Nothing, which is a token that is
        ''' never cancelled, so a call made without one cannot be cancelled.
        ''' </summary>
        Function GetAsync(href As String, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse)
        Function PostAsync(href As String, body As ObixObject, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse)
        Function PutAsync(href As String, body As ObixObject, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse)
        Function DeleteAsync(href As String, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse)
        ''' <summary>
        ''' WriteAsync and AsideAsync take the HTTP method as a parameter, unlike the fixed-verb
        ''' calls above.
        ''' </summary>
        Function WriteAsync(method As HttpMethod, href As String, body As ObixObject, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse)
        Function AsideAsync(method As HttpMethod, href As String, body As ObixObject, Optional ct As CancellationToken = Nothing) As Task(Of ObixResponse)
        ReadOnly Property InterfaceName As String
        ReadOnly Property TimeoutMs As Integer
        ReadOnly Property Log As ObixSessionLog
    End Interface

End Namespace
