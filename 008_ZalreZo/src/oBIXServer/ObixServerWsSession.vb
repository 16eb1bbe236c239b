Option Explicit On
Option Strict On

Namespace oBIXServer
    ''' <summary>The outcome of a WebSocket handshake on the lobby.</summary>
    Friend NotInheritable Class ObixServerWsUpgrade
        ''' <summary>Why the handshake was refused.</summary>
        Friend Property Refusal As ObixServerResponse

        ''' <summary>The serialized Lobby the socket sends first - moot when a
        ''' Refusal says the socket was never upgraded.</summary>
        Friend Property Lobby As Byte()

        ''' <summary>The session's context - moot when a Refusal says the socket
        ''' was never upgraded.</summary>
        Friend Property Context As ObixServerWsContext

        ''' <summary>The user the authentication granted.</summary>
        Friend Property User As ObixServerUser

    End Class

    ''' <summary>Tracks every live WebSocket session and drops them at shutdown.</summary>
    Friend NotInheritable Class ObixServerWsSessions
        Private ReadOnly m_Diagnostics As ObixServerDiagnostics
        Private ReadOnly m_Lock As New Object()
        Private ReadOnly m_Sessions As New HashSet(Of ObixServerWsSession)()

        ''' <summary>The process-wide registry the listener hands each live
        ''' socket into.</summary>
        Friend Shared ReadOnly Property Live As New ObixServerWsSessions(ObixServerDiagnostics.Live)

        ''' <summary>Creates a registry counting into diagnostics.</summary>
        Friend Sub New(diagnostics As ObixServerDiagnostics)
            If diagnostics Is Nothing Then Throw New ArgumentNullException(NameOf(diagnostics))
            m_Diagnostics = diagnostics
        End Sub

        ''' <summary>The live session count.</summary>
        Friend ReadOnly Property Count As Integer
            Get
                SyncLock m_Lock
                    Return m_Sessions.Count
                End SyncLock
            End Get
        End Property

        '''<summary>Tracks a session - the live count rising once.</summary>
        Friend Sub Add(session As ObixServerWsSession)
            SyncLock m_Lock
                ' HashSet.Add returns False for a session already tracked, so adding it twice
                ' raises the count once.
                If m_Sessions.Add(session) Then m_Diagnostics.SessionOpened()
            End SyncLock
        End Sub

        '''<summary>Drops a session that ended - the live count falling once, and
        '''only for a session still in the registry.</summary>
        Friend Sub Remove(session As ObixServerWsSession)
            SyncLock m_Lock
                ' Removing a session that is not tracked, or removing it twice, leaves the count
                ' alone.
                If m_Sessions.Remove(session) Then m_Diagnostics.SessionClosed()
            End SyncLock
        End Sub

        '''<summary>Drops every live session at shutdown - it asks each socket for
        '''a close, waits up to wait for the sessions to end, and aborts the
        '''connections that outlived it.</summary>
        Friend Sub CloseAll(status As Integer, reason As String, wait As TimeSpan)
            Dim snapshot As List(Of ObixServerWsSession)
            SyncLock m_Lock
                ' The copy is taken under the lock so that closing and waiting run outside it.
                ' Sessions that end meanwhile can remove themselves without blocking.
                snapshot = m_Sessions.ToList()
            End SyncLock
            ' With no live sessions, shutdown returns at once.
            If snapshot.Count = 0 Then Return
            ' The closes are started without waiting on them; the wait below covers
            ' all sessions at once, so shutdown pays for one budget, not one per
            ' socket.
            snapshot.Select(Function(s) s.CloseAsync(status, reason)).ToArray()
            Try
                ' WaitAll with a timeout returns False when time runs out. It throws only once
                ' every task has finished and one of them faulted or was cancelled.
                Task.WaitAll(snapshot.Select(Function(s) s.Ended).ToArray(), wait)
            Catch ex As AggregateException
                ' A session that ended with a fault has ended all the same.
            End Try
            For Each s As ObixServerWsSession In snapshot
                ' A session still running past the deadline gets its connection cut.
                If Not s.Ended.IsCompleted Then s.Abort()
            Next
        End Sub

    End Class
End Namespace
