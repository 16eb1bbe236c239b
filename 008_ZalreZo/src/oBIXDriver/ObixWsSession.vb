Imports System.Net
Imports System.Net.Http
Imports System.Net.WebSockets
Imports System.Runtime.CompilerServices
Imports System.Threading

Imports ZalreZo.oBIXCore

Namespace oBIXDriver
Partial Friend NotInheritable Class ObixWsSession

	Private _Lobby As ObixObject
	Private _Endpoint As Uri
	Private _CloseStatus As Integer?
	Private _CloseReason As String = ""
	Private _ClosedByServer As Boolean
	''' <summary>
	''' Only ShutAsync sets this, and OpenAsync clears it on a new connection.
	''' </summary>
	Private _UpdatesWaitingAtClose As Integer

	''' <summary>The interface's name, for every log line.</summary>
	Friend ReadOnly Property InterfaceName As String Implements IObixTransport.InterfaceName
		Get
			Return m_Settings.InterfaceName
		End Get
	End Property

	''' <summary>The time allowed for an answer, in milliseconds.</summary>
	Friend ReadOnly Property TimeoutMs As Integer Implements IObixTransport.TimeoutMs
		Get
			Return m_Settings.TimeoutMs
		End Get
	End Property

	''' <summary>The log the session writes to.</summary>
	Friend ReadOnly Property Log As ObixSessionLog Implements IObixTransport.Log
		Get
			Return m_Log
		End Get
	End Property

	''' <summary>
	''' Runs when a read, post, put or delete request completes.
	''' </summary>
	Friend Property RequestDone As Action(Of HttpMethod, ObixResponse)

	''' <summary>
	''' Runs when a Write completes.
	''' </summary>
	Friend Property WriteDone As Action(Of ObixResponse)

	''' <summary>
	''' Runs when an aside request completes.
	''' </summary>
	Friend Property AsideDone As Action(Of HttpMethod, ObixResponse)

	''' <summary>
	''' The driver's handler for incoming Updates.
	''' </summary>
	Friend Property Updated As Func(Of ObixObject, Task)

	''' <summary>
	''' Runs when the connection ends by itself.
	''' </summary>
	Friend Property Closed As Action

	''' <summary>
	''' Runs when the connection reads an Update, with its size in bytes and whether it was valid.
	''' </summary>
	Friend Property UpdateRead As Action(Of Long, Boolean)

	''' <summary>
	''' Records an error line under its key. When it is not set, the error goes to the session log.
	''' </summary>
	Friend Property Report As Action(Of String, String)

	''' <summary>
	''' The Lobby object the server sent when the connection opened.
	''' </summary>
	Friend ReadOnly Property Lobby As ObixObject
		Get
			Return _Lobby
		End Get
	End Property

	''' <summary>
	''' The WebSocket endpoint last connected to.
	''' </summary>
	Friend ReadOnly Property Endpoint As Uri
		Get
			Return _Endpoint
		End Get
	End Property

	''' <summary>
	''' True when the WebSocket endpoint is open.
	''' </summary>
	Friend ReadOnly Property IsOpen As Boolean
		Get
			' m_Link is cleared at the start of a shutdown, so this turns false before the
			' teardown has finished.
			Return Volatile.Read(m_Link) IsNot Nothing
		End Get
	End Property

	''' <summary>
	''' The code the connection closed with, or Nothing when the close had none.
	''' </summary>
	Friend ReadOnly Property CloseStatus As Integer?
		Get
			Return _CloseStatus
		End Get
	End Property

	''' <summary>
	''' The text of the closing frame.
	''' </summary>
	Friend ReadOnly Property CloseReason As String
		Get
			Return _CloseReason
		End Get
	End Property

	''' <summary>
	''' True when the server closed the connection.
	''' </summary>
	Friend ReadOnly Property ClosedByServer As Boolean
		Get
			Return _ClosedByServer
		End Get
	End Property

	''' <summary>
	''' How many Updates were still waiting in the channel when the connection ended.
	''' </summary>
	Friend ReadOnly Property UpdatesWaitingAtClose As Integer
		Get
			Return _UpdatesWaitingAtClose
		End Get
	End Property

	''' <summary>
	''' How many answers and Updates were dropped.
	''' </summary>
	Friend ReadOnly Property AnswersDropped As Integer
		Get
			Return Volatile.Read(m_AnswersDropped)
		End Get
	End Property

	''' <summary>
	''' How many Updates arrived in all.
	''' </summary>
	Friend ReadOnly Property UpdatesReceived As Integer
		Get
			Return Volatile.Read(m_UpdatesReceived)
		End Get
	End Property

	''' <summary>
	''' How many keepalive frames went out on a quiet connection.
	''' </summary>
	Friend ReadOnly Property KeepalivesSent As Integer
		Get
			Return Volatile.Read(m_KeepalivesSent)
		End Get
	End Property

	''' <summary>
	''' Stops the connection and ends every background task.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		' Dispose takes the link off the session first, so IsOpen is false at once and new
		' requests are refused while the rest of the teardown runs.
		Dim link As LiveLink = Interlocked.Exchange(m_Link, Nothing)
		' The Shut flag is shared with ShutAsync, so only one of them tears a given link down.
		' Dispose sends no close frame, records no close code and does not run Closed.
		If link Is Nothing OrElse Interlocked.Exchange(link.Shut, 1) <> 0 Then
			Exit Sub
		End If

		' Shut is already 1 here, so the background loops treat the cancellation and the abort as
		' an expected end and stay silent.
		link.Stopping.Cancel()
		link.Socket.Abort()
		' Completing the writer lets DeliverAsync leave its wait once the channel is empty.
		link.Updates.Writer.TryComplete()
		' Waiting requests get a Connect failure as their result, not an exception.
		FailPending("the WebSocket session was disposed")
		link.Socket.Dispose()
	End Sub

End Class
End Namespace
