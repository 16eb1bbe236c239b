Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Threading

Imports ZalreZo.oBIXCore

Namespace oBIXDriver
''' <summary>
''' m_Lock is never held while a value is pushed. A push holds m_DeliverLock, and a link's own lock
''' may be held around it.
''' </summary>
Friend NotInheritable Class ObixClientSession
    '  One driver interface's share of oBIX. The interface thread drives it through the
    '  calls below. Every call hands over work and returns at once, while this session
    '  keeps working in the background: the connect and the failover, the reader and the
    '  writes. Values go back to the interface through the tags' own update hooks.

    Private ReadOnly m_Factory As Func(Of ObixSessionSettings, ObixHttpSession)
    Private ReadOnly m_WsFactory As Func(Of ObixSessionSettings, ObixWsSession)
    Private ReadOnly m_Log As ObixSessionLog
    Private ReadOnly m_Clock As Func(Of Long)
    Private ReadOnly m_Stamp As Func(Of Date)
    Private ReadOnly m_Prefix As String
    Private ReadOnly m_ReadSettings As ObixReadSettings
    Private ReadOnly m_WriteSettings As ObixWriteSettings
    Private ReadOnly m_Counters As ObixDriverCounters
    Private ReadOnly m_WriteLog As ObixWriteLog

    ' The background loop ticks every TickMs. m_LoopStop ends it, and m_Done is set when
    ' the stop has finished.
    Private Const TickMs As Integer = 100
    Private ReadOnly m_LoopStop As New CancellationTokenSource
    Private ReadOnly m_Done As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)

    ' This lock guards the state below. The interface thread reads it, and never has to
    ' wait here long.
    Private ReadOnly m_Lock As New Object
    ' This lock is taken while values are pushed upwards and while the session is
    ' stopped, so that the two never overlap and no push comes after the stop.
    Private ReadOnly m_DeliverLock As New Object
    ' The latest connect failure reported for the Lobby (0) and the failover Lobby (1);
    ' the same failure is not reported again.
    Private ReadOnly m_ConnectErrors() As String = {"", ""}
    ' The tags of this interface that were sent Bad while no link is open.
    Private ReadOnly m_Marked As New HashSet(Of String)(StringComparer.Ordinal)
    ' The background tasks not yet done - a connect attempt, a closing or a write that
    ' fails; the stop waits for them all to end.
    Private ReadOnly m_Background As New List(Of Task)
    ' This interface's tails of the history tags; kept apart from the links, so that a
    ' tail read still waiting through a failover gets its records.
    Private ReadOnly m_Tails As ObixHistoryTails

    ' The settings of this interface, written by the interface thread and read under
    ' the lock.
    Private m_Settings As ObixClientSettings
    ' The open link, Nothing while none is open.
    Private m_Link As StationLink
    ' The connect attempt under way.
    Private m_Attempt As ConnectAttempt
    ' The tags given by the interface; SetTags builds the dictionary anew each time,
    ' and every sync compares against this one.
    Private m_Wanted As New Dictionary(Of String, ObixClientTag)(StringComparer.Ordinal)
    ' The device reads asked for; the next tick reads them on an open link.
    Private m_DeviceReads As New HashSet(Of String)(StringComparer.Ordinal)
    ' The clock time from which the next connect may be tried.
    Private m_NextTry As Long = Long.MinValue
    ' Set when a link to the primary is lost: the next attempt goes straight to the
    ' failover.
    Private m_SkipPrimary As Boolean
    ' Set once the first attempt has ended, with a link or not.
    Private m_Tried As Boolean
    ' Set when the stop is asked; nothing is pushed or planned thereafter.
    Private m_Stopped As Boolean
    ' The background loop.
    Private m_Loop As Task
    ' Set once a link has been opened; any later link counts as a reconnect.
    Private m_HadLink As Boolean
    ' The last error a tick failed with; it is reported again only when it changes.
    Private m_TickError As String = ""

    Friend Sub New(ByVal settings As ObixClientSettings,
                   ByVal factory As Func(Of ObixSessionSettings, ObixHttpSession),
                   ByVal log As ObixSessionLog,
                   ByVal clock As Func(Of Long),
                   ByVal stamp As Func(Of Date),
                   Optional ByVal counters As ObixDriverCounters = Nothing,
                   Optional ByVal writeLog As ObixWriteLog = Nothing,
                   Optional ByVal wsFactory As Func(Of ObixSessionSettings, ObixWsSession) = Nothing)

        If settings Is Nothing Then Throw New ArgumentNullException("settings")
        If factory Is Nothing Then Throw New ArgumentNullException("factory")
        If log Is Nothing Then Throw New ArgumentNullException("log")
        If clock Is Nothing Then Throw New ArgumentNullException("clock")
        If stamp Is Nothing Then Throw New ArgumentNullException("stamp")

        m_Settings = settings
        m_Factory = factory
        m_WsFactory = If(wsFactory, Function(s) New ObixWsSession(s, Nothing, log))
        m_Log = log
        m_Clock = clock
        m_Stamp = stamp
        m_Counters = If(counters, New ObixDriverCounters)
        m_WriteLog = If(writeLog, New ObixWriteLog(log, clock))
        m_Prefix = "oBIX driver interface " & settings.InterfaceName & ": "
        m_Tails = New ObixHistoryTails(clock, Sub(message As String) m_Log.Error(m_Prefix & "warning, " & message))
        m_ReadSettings = New ObixReadSettings With {
            .LeaseSeconds = settings.LeaseSeconds,
            .MaxItemsPerRequest = settings.MaxItemsPerRequest}
        m_WriteSettings = New ObixWriteSettings With {
            .SingleWrite = settings.SingleWrite,
            .WriteLatestValueOnly = settings.WriteLatestValueOnly,
            .ReadAfterWrite = settings.ReadAfterWrite}

    End Sub

    '  The state of this driver, read by the interface thread under the lock.

    Friend ReadOnly Property Online() As Boolean
        Get
            ' A lost link that the next tick has not yet let go already counts as offline.
            SyncLock m_Lock
                Return m_Link IsNot Nothing AndAlso Not m_Link.Lost
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property UsingFailover() As Boolean
        Get
            SyncLock m_Lock
                Return m_Link IsNot Nothing AndAlso m_Link.OnFailover
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property FirstTryDone() As Boolean
        Get
            SyncLock m_Lock
                Return m_Tried
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property DiscardedValues() As Long
        Get
            Return m_Counters.ValuesDiscarded
        End Get
    End Property

    '  How many Watches run here now, zero for any but a Watch reader of an open link.

    Friend ReadOnly Property WatchCount() As Integer
        Get
            Dim current As StationLink
            SyncLock m_Lock
                current = m_Link
                If current Is Nothing OrElse current.Lost Then Return 0
            End SyncLock
            ' The Watch count is read outside the lock.
            Dim watches = TryCast(current.Reader, ObixWatchManager)
            Return If(watches Is Nothing, 0, watches.WatchCount)
        End Get
    End Property

    '  The read path of the current link, Nothing when there is no link.

    Friend ReadOnly Property ReadPath() As ObixReadPath?
        Get
            SyncLock m_Lock
                If m_Link Is Nothing Then Return Nothing
                Return m_Link.Path
            End SyncLock
        End Get
    End Property

    '  The number of alarm record tags sent on the current link, zero when there is none.

    Friend ReadOnly Property RecordTagsSent() As Integer
        Get
            Dim current As StationLink
            SyncLock m_Lock
                current = m_Link
            End SyncLock
            If current Is Nothing Then Return 0
            ' RecordsSent is a plain Dictionary changed under the link's lock, so it is read under
            ' that lock too.
            SyncLock current
                Return current.RecordsSent.Count
            End SyncLock
        End Get
    End Property

    '  Start runs the background loop, which connects, fails over and ticks the reader
    '  of an open link; it never waits for the interface thread.

    Friend Sub Start()

        SyncLock m_Lock
            ' After the stop, or on a second call, Start does nothing.
            If m_Stopped OrElse m_Loop IsNot Nothing Then Return
            m_Loop = Task.Run(Function() RunAsync(m_LoopStop.Token))
        End SyncLock

    End Sub

    '  A tick failure never stops the loop around the ticks - the same error is told
    '  here but once.

    Private Sub TickFailed(ByVal ex As Exception)

        Dim message As String = ex.GetBaseException.Message
        If Interlocked.Exchange(m_TickError, message) <> message Then _
            m_Log.Error(m_Prefix & message)

    End Sub

    '  TickAsync is one pass of the background loop: it plans the connect and the
    '  failover, and starts the work of an open link - the reader, the alarm reader
    '  and the device reads.

    Friend Function TickAsync() As Task

        Dim attempts As New List(Of Task)
        Dim dying As StationLink = Nothing
        Dim link As StationLink
        Dim wanted As Dictionary(Of String, ObixClientTag)
        Dim pending As HashSet(Of String) = Nothing

        SyncLock m_Lock
            If m_Stopped Then Return Task.CompletedTask
            Dim nowMs As Long = m_Clock.Invoke()

            '  A link that was lost is let go; a lost primary goes to the failover at
            '  once, else the next try waits for the return time.
            If m_Link IsNot Nothing AndAlso m_Link.Lost Then
                dying = m_Link
                m_Link = Nothing
                ' The marks are cleared, so the next pass without a link sends every wanted tag
                ' Bad once.
                m_Marked.Clear()
                ' Example: a primary link with a failover set up is lost at clock 12000 with
                ' ReturnToOnlineSeconds of 5. The failover is tried at once, through
                ' m_SkipPrimary. A lost failover link, or a primary with no failover, waits until
                ' 17000.
                Dim toFailover As Boolean = Not dying.OnFailover AndAlso m_Settings.HasFailover
                m_SkipPrimary = toFailover
                m_NextTry = If(toFailover, nowMs, dying.LostAt + RateMs())
            End If

            link = m_Link
            wanted = m_Wanted
            If m_Attempt Is Nothing AndAlso nowMs >= m_NextTry Then
                '  With no link a connect is tried; on the failover the primary is
                '  tried again.
                If link Is Nothing OrElse link.OnFailover Then _
                    attempts.Add(StartAttempt(link IsNot Nothing))
            End If

            '  The device reads only go to an open link that is not reading already;
            '  without a link they are dropped.
            If link Is Nothing Then
                ' Device reads asked while offline are dropped, not kept for the next link.
                m_DeviceReads.Clear()
            ElseIf m_DeviceReads.Count > 0 AndAlso Not link.Reading Then
                link.Reading = True
                ' The set is handed over whole and a new one started, so reads asked during this
                ' batch wait for a later pass. Reading keeps a second batch off the same link
                ' until DeviceReadAsync clears it.
                pending = m_DeviceReads
                m_DeviceReads = New HashSet(Of String)(StringComparer.Ordinal)
            End If
        End SyncLock

        ' A lost link is closed without delete, so the reader abandons its subscriptions instead
        ' of ending them on the server.
        If dying IsNot Nothing Then attempts.Add(Close(dying, False))
        m_Tails.Sweep()

        If link Is Nothing Then
            MarkBad(wanted)
            Return Task.WhenAll(attempts)
        End If

        '  The link's tags are set as wanted, the reader and the alarm reader are
        '  ticked and the device reads are started.
        Sync(link, wanted)
        FeedRecordTags(link, wanted)
        attempts.Add(link.Reader.TickAsync)
        If link.Alarms IsNot Nothing Then attempts.Add(link.Alarms.TickAsync)
        If pending IsNot Nothing Then attempts.Add(DeviceReadAsync(link, wanted, pending))
        Return Task.WhenAll(attempts)

    End Function

    Private Function RateMs() As Long
        ' Negative seconds count as zero; 2.5 seconds gives 2500 ms. It is called under m_Lock, as
        ' it reads m_Settings.
        Return CLng(Math.Max(m_Settings.ReturnToOnlineSeconds, 0.0) * 1000.0)
    End Function

    '  The retry time of the alarm reader: the same as the time between connect tries.

    Private Function AlarmRetryMs() As Long
        ' m_Settings is read under m_Lock.
        SyncLock m_Lock
            Return RateMs()
        End SyncLock
    End Function

    '  SetTags takes the complete list of the tags wanted by the interface. A tag that
    '  reads the same as before keeps its object, so that the next sync leaves it alone;
    '  any other tag is taken as new.

    Friend Sub SetTags(ByVal tags As IReadOnlyList(Of ClassDriverInterfaceTagAndDelegate))

        SyncLock m_Lock
            Dim wanted As New Dictionary(Of String, ObixClientTag)(StringComparer.Ordinal)
            For Each source As ClassDriverInterfaceTagAndDelegate In tags
                Dim tag As New ObixClientTag(source)
                Dim previous As ObixClientTag = Nothing
                ' Only a path seen before with SameRead True keeps its object. Sync compares by
                ' reference, so a kept object stays on the reader, while a new one is removed and
                ' added again. A path given twice keeps its last entry.
                If m_Wanted.TryGetValue(tag.Path, previous) AndAlso previous.SameRead(tag) Then
                    '  The previous object is kept, with the new update hook.
                    previous.Update = tag.Update
                    tag = previous
                End If
                wanted(tag.Path) = tag
            Next source
            m_Wanted = wanted
        End SyncLock

    End Sub

    '  DeviceRead takes the device reads from the interface thread; they are only
    '  remembered here and read by the next tick.

    Friend Sub DeviceRead(ByVal items As IEnumerable(Of ClassDriverInterfaceTagAndDelegate))

        SyncLock m_Lock
            If m_Stopped Then Return
            For Each item As ClassDriverInterfaceTagAndDelegate In items
                m_DeviceReads.Add(item.FullTagPath)
            Next item
        End SyncLock

    End Sub

    '  Write takes the writes from the interface thread - they are lined in the link's
    '  queue and sent soon.

    Friend Sub Write(ByVal writes As IReadOnlyList(Of ObixQueuedWrite))

        '  Without an open link the writes fail at once as offline.

        Dim writeQueue As ObixWriteQueue = Nothing
        SyncLock m_Lock
            If Not m_Stopped AndAlso m_Link IsNot Nothing AndAlso Not m_Link.Lost Then _
                    writeQueue = m_Link.Writes
            ' Without a link, the writes are failed on the thread pool, not on the interface
            ' thread. Track runs under the lock, so the stop waits for the failing.
            If writeQueue Is Nothing Then Track(Task.Run(Sub() FailWrites(writes)))
        End SyncLock

        If writeQueue IsNot Nothing Then writeQueue.Add(writes)

    End Sub

    '  AlarmAcked wakes the acknowledgements of the open link.

    Friend Sub AlarmAcked()

        Dim acks As ObixAlarmAcks = Nothing
        SyncLock m_Lock
            If Not m_Stopped AndAlso m_Link IsNot Nothing AndAlso Not m_Link.Lost Then _
                    acks = m_Link.Acks
        End SyncLock
        If acks IsNot Nothing Then acks.Kick()

    End Sub

    '  The open link for a history, browse or alarm query; with no link open or within
    '  a stop, Nothing is given back.

    Private Function HistoryLink() As StationLink

        SyncLock m_Lock
            If Not m_Stopped AndAlso m_Link IsNot Nothing AndAlso Not m_Link.Lost _
                    Then Return m_Link
        End SyncLock
        Return Nothing

    End Function

    Friend ReadOnly Property Tails() As ObixHistoryTails
        Get
            Return m_Tails
        End Get
    End Property

    Private Sub FailWrites(ByVal writes As IReadOnlyList(Of ObixQueuedWrite))

        For Each pending As ObixQueuedWrite In writes
            Try
                ' Each write is completed on its own; a failing completion is logged and the rest
                ' still complete.
                pending.Complete(New ObixWriteOutcome With {
                    .Result = ObixWriteResults.NoConnection,
                    .Reason = "the server is offline"})
            Catch ex As Exception
                m_Log.Error(m_Prefix & "the result of a write to " & pending.Tag & " failed: " _
                            & ex.GetBaseException.Message)
            End Try
        Next pending

    End Sub

    '  Apply takes changed settings. The read and write settings take effect at once,
    '  and an open link gets the new timeout and number of retries; when the
    '  connection itself changed, the link and the attempt are dropped and a new
    '  connect follows.

    Friend Sub Apply(ByVal settings As ObixClientSettings)

        Dim attempt As ConnectAttempt
        Dim link As StationLink

        SyncLock m_Lock
            If m_Stopped Then Return
            ' station is True when the connection is unchanged. Then only the timeouts, retries
            ' and read and write settings change, and the link stays.
            Dim station As Boolean = m_Settings.SameConnection(settings)
            m_Settings = settings
            ' The read and write settings objects are the ones handed to every link's readers and
            ' write queue. They are changed in place, not replaced.
            m_ReadSettings.LeaseSeconds = settings.LeaseSeconds
            m_ReadSettings.MaxItemsPerRequest = settings.MaxItemsPerRequest
            m_WriteSettings.SingleWrite = settings.SingleWrite
            m_WriteSettings.WriteLatestValueOnly = settings.WriteLatestValueOnly
            m_WriteSettings.ReadAfterWrite = settings.ReadAfterWrite
            If m_Link IsNot Nothing Then
                m_Link.SessionSettings.TimeoutMs = settings.TimeoutMs
                m_Link.SessionSettings.NumberOfRetries = settings.NumberOfRetries
            End If
            If station Then Return

            attempt = m_Attempt
            link = m_Link
            m_Attempt = Nothing
            m_Link = Nothing
            ' Long.MinValue lets the next tick connect at once, starting from the primary. The
            ' cleared errors let a failure be reported again, even with the same text.
            m_NextTry = Long.MinValue
            m_SkipPrimary = False
            m_Marked.Clear()
            m_ConnectErrors(0) = ""
            m_ConnectErrors(1) = ""
        End SyncLock

        ' Cancel and close run outside the lock; the closing is tracked, so the stop waits for it.
        If attempt IsNot Nothing Then attempt.Cancel.Cancel()
        If link IsNot Nothing Then Close(link, True)

    End Sub

    '  StopAsync stops this session for good without waiting itself: it cancels the
    '  loop, the attempt and the link, and the task it gives back ends when all of
    '  them have ended. Every call gives back the same task.

    Friend Function StopAsync() As Task

        Dim link As StationLink
        Dim attempt As ConnectAttempt

        SyncLock m_Lock
            If m_Stopped Then Return m_Done.Task
            ' Send reads m_Stopped under m_DeliverLock, not m_Lock, hence the volatile write.
            Volatile.Write(m_Stopped, True)
            link = m_Link
            attempt = m_Attempt
            m_Link = Nothing
            m_Attempt = Nothing
        End SyncLock

        '  Waits for a push under way; any later push sees the stop.

        SyncLock m_DeliverLock
        End SyncLock
        ' The loop is cancelled only after pushes are cut off. Close is called before the
        ' background list is copied, so its closing task is among the waits.
        m_LoopStop.Cancel()
        If attempt IsNot Nothing Then attempt.Cancel.Cancel()
        If link IsNot Nothing Then Close(link, True)

        Dim waits As List(Of Task)
        SyncLock m_Lock
            waits = New List(Of Task)(m_Background)
            If m_Loop IsNot Nothing Then waits.Add(m_Loop)
        End SyncLock
        ' FinishStopAsync is not awaited; m_Done ends when it does. Because of
        ' RunContinuationsAsynchronously, callers' continuations do not run on the thread that
        ' finishes the waits.
        FinishStopAsync(waits)
        Return m_Done.Task

    End Function

    '  The blocking form of the stop, waiting at most waitMs.

    Friend Function Shutdown(ByVal waitMs As Integer) As Boolean
        ' False means the wait timed out; the stop goes on in the background. A waitMs of -1 waits
        ' without limit.
        Return StopAsync.Wait(waitMs)
    End Function

    '  A connect attempt is started in the background - to the primary, the failover,
    '  or both. Called under the lock.

    Private Function StartAttempt(ByVal primaryOnly As Boolean) As Task

        Dim attempt As New ConnectAttempt
        ' m_SkipPrimary applies to one attempt only and is cleared here. The settings are taken
        ' now, and Apply drops the attempt when the connection changes.
        Dim skipPrimary As Boolean = m_SkipPrimary
        Dim settings As ObixClientSettings = m_Settings
        m_SkipPrimary = False
        ' m_Attempt is set before the task starts, so FinishAsync can tell by reference whether
        ' this attempt is still the current one.
        m_Attempt = attempt

        Dim running As Task = Task.Run(Function() AttemptAsync(attempt, settings, primaryOnly, skipPrimary))
        Track(running)
        Return running

    End Function

    '  Track keeps a background task, so that the stop waits for it; the ones that
    '  have ended are let go. Called under the lock.

    Private Sub Track(ByVal running As Task)

        ' Ended tasks are dropped on every add, so the list holds only running work.
        m_Background.RemoveAll(Function(t) t.IsCompleted)
        m_Background.Add(running)

    End Sub

    '  A connect error is reported once only; a different one is reported again.

    Private Sub ReportConnect(ByVal index As Integer, ByVal message As String)

        SyncLock m_Lock
            ' Index 0 is the Lobby and 1 the failover Lobby. The log call runs outside the lock.
            If m_ConnectErrors(index) = message Then Return
            m_ConnectErrors(index) = message
        End SyncLock

        m_Log.Error(message)

    End Sub

    '  A failed WebSocket upgrade goes to the write log once; when the write log does
    '  not take it, it may be reported anew.

    Private Sub ReportUpgrade(ByVal index As Integer, ByVal message As String)

        SyncLock m_Lock
            ' An upgrade failure shares the slot of the connect errors, so the two kinds of
            ' failure of one Lobby replace each other.
            If m_ConnectErrors(index) = message Then Return
            m_ConnectErrors(index) = message
        End SyncLock

        If Not m_WriteLog.Report("websocket upgrade|" & index, message) Then
            SyncLock m_Lock
                ' The slot is cleared only if it still holds this message, as another attempt may
                ' have stored a newer one.
                If m_ConnectErrors(index) = message Then m_ConnectErrors(index) = ""
            End SyncLock
        End If

    End Sub

    '  A successful connect clears the reported error; the next failure is reported
    '  again.

    Private Sub ClearConnectError(ByVal index As Integer)

        SyncLock m_Lock
            m_ConnectErrors(index) = ""
        End SyncLock

    End Sub

    '  The bytes of an update and whether it was taken go to the oBIX counters.

    Private Sub CountUpdate(ByVal bytes As Long, ByVal taken As Boolean)

        m_Counters.AddBytes(bytes)
        If taken Then m_Counters.UpdateReceived()

    End Sub

    '  Every reply is counted - the bytes, and an error when it failed while the link
    '  was not closed.

    Private Sub Count(ByVal reply As ObixResponse, ByVal closed As Boolean)

        m_Counters.AddBytes(reply.BytesIn)
        ' A reply failing after the link was closed is not counted as an error.
        If Not reply.Succeeded AndAlso Not closed Then m_Counters.Error()

    End Sub

    '  A reply that means the server is offline marks the link lost, unless the link
    '  is closed already.

    Private Sub OnRequestDone(ByVal link As StationLink, ByVal method As Net.Http.HttpMethod,
                              ByVal reply As ObixResponse)

        Count(reply, Volatile.Read(link.Closed))
        ' Closed is checked again, so a link being closed is never marked lost. LostAt sets the
        ' retry time in the next tick.
        If MeansOffline(method, reply) AndAlso Not Volatile.Read(link.Closed) Then
            SyncLock m_Lock
                ' Only the first failure marks the link and logs; later ones return here.
                If link.Lost Then Return
                link.Lost = True
                link.LostAt = m_Clock.Invoke()
            End SyncLock
            m_Log.Error(m_Prefix & "offline: " & ObixReplies.Describe(reply))
        End If

    End Sub

    '  A reply of a side request is only counted while the link polls tags; otherwise
    '  it may mark the link offline, like a read.

    Private Sub OnAsideDone(ByVal link As StationLink, ByVal reply As ObixResponse)

        ' While any tag on the link is polled, a failed side request is only counted. Otherwise it
        ' is judged like a GET, so only a transport, TLS or timeout failure or a 401 marks the
        ' link offline.
        If link.Tags.Any(Function(t) t.Value.RateSeconds > 0.0 AndAlso Not t.Value.IsAlarmRecord) Then
            Count(reply, Volatile.Read(link.Closed))
            Return
        End If
        OnRequestDone(link, Net.Http.HttpMethod.Get, reply)

    End Sub

    '  The end of the WebSocket marks the link lost, once, and is reported; the watches
    '  are made again with the next link.

    Private Sub OnSocketClosed(ByVal link As StationLink, ByVal socket As ObixWsSession)

        ' Only the first call gets through the exchange. The socket's Closed hook and the check at
        ' the end of TryConnectAsync can both call this. A link already being closed is not
        ' reported.
        If Interlocked.Exchange(link.SocketEnded, 1) <> 0 _
                OrElse Volatile.Read(link.Closed) Then Return

        Dim code As Integer? = socket.CloseStatus
        Dim message As String =
            If(socket.ClosedByServer,
                "the server closed the WebSocket connection, " & ObixWsSession.CloseText(code, socket.CloseReason),
            If(code.HasValue,
                "the WebSocket connection was closed, " & ObixWsSession.CloseText(code, socket.CloseReason),
                "the WebSocket connection was lost, " & socket.CloseReason))

        Dim backlog As Integer
        ' 1013 is the WebSocket close code Try Again Later. The updates still waiting are dropped,
        ' and their count is logged.
        If socket.ClosedByServer AndAlso code.GetValueOrDefault = 1013 Then
            backlog = socket.UpdatesWaitingAtClose
            m_WriteLog.Report("websocket backlog",
                m_Prefix & "warning, the server closed the WebSocket connection with 1013 (Try Again Later), as this client fell behind" _
                & If(String.IsNullOrEmpty(socket.CloseReason), "", ": " & socket.CloseReason) _
                & "; the backlog here was " & backlog & If(backlog = 1, " Update", " Updates") _
                & " received and not yet handled, which are dropped; reconnecting, with the watches made again")
        End If

        SyncLock m_Lock
            ' A link already marked lost, for example by a failed request, is not reported again.
            If link.Lost Then Return
            link.Lost = True
            link.LostAt = m_Clock.Invoke()
        End SyncLock
        ' The close code is part of the write log key, so closes with different codes are reported
        ' apart.
        m_WriteLog.Report("websocket offline|" & If(code.HasValue, CStr(code.Value), "none"),
            m_Prefix & "offline: " & message)

    End Sub

    '  A reply that means offline: a transport failure, a TLS failure or a timeout; an
    '  authentication failure with 401 or on a request other than a GET; and, for a
    '  request other than a GET, the statuses 408, 429 and 5xx.

    Private Shared Function MeansOffline(ByVal method As Net.Http.HttpMethod, ByVal reply As ObixResponse) As Boolean

        ' Examples: a GET answered 503 leaves the link up, while a PUT or POST answered 503, 429
        ' or 408 marks it offline. 401 marks it offline for any method. An authentication failure
        ' without 401 marks it offline only for a method other than GET. Any other failure kind
        ' leaves the link up.
        Select Case reply.Failure
            Case ObixFailure.Connect, ObixFailure.Tls, ObixFailure.Timeout
                Return True
            Case ObixFailure.Authentication
                Return reply.StatusCode = 401 OrElse method <> Net.Http.HttpMethod.Get
            Case ObixFailure.HttpStatus
                If method <> Net.Http.HttpMethod.Get Then
                    Select Case reply.StatusCode
                        Case 408, 429
                            Return True
                    End Select
                    Return reply.StatusCode >= 500
                End If
                Return False
        End Select
        Return False

    End Function

    '  Close marks the link closed, so that nothing more is pushed from it, cancels its
    '  work and ends it in the background; delete ends the reader's subscriptions on the
    '  server too.

    Private Function Close(ByVal link As StationLink, ByVal delete As Boolean) As Task

        Dim alarms As Task
        SyncLock m_DeliverLock
            ' Closed is set under m_DeliverLock. A push under way finishes first, and no later
            ' push from this link gets through.
            Volatile.Write(link.Closed, True)
        End SyncLock
        link.Cancel.Cancel()
        ' Acks is set whenever Alarms is, since TryConnectAsync makes both together. Their stops
        ' start here, before the rest of the closing runs in the background.
        alarms = If(link.Alarms Is Nothing, Task.CompletedTask,
            Task.WhenAll(link.Alarms.StopAsync, link.Acks.StopAsync))

        Dim running As Task = Task.Run(Function() CloseAsync(link, delete, alarms))
        SyncLock m_Lock
            Track(running)
        End SyncLock
        Return running

    End Function

    '  Sync sets the tags of a link as wanted by the interface: tags no longer wanted
    '  leave the reader, new ones with a polling rate are added to it.

    Private Sub Sync(ByVal link As StationLink, ByVal wanted As Dictionary(Of String, ObixClientTag))

        SyncLock link
            '  Nothing to do while the same wanted tags are placed already.
            If link.Placed Is wanted Then Return
            For Each tag As ObixClientTag In link.Tags.Values
                Dim current As ObixClientTag = Nothing
                ' A tag is dropped when its path is no longer wanted or SetTags gave the path a
                ' new object. A kept object stays on the reader untouched.
                If Not wanted.TryGetValue(tag.Path, current) OrElse current IsNot tag Then
                    Dim removed As ObixClientTag = Nothing
                    ' Removing while enumerating is allowed because link.Tags is a
                    ' ConcurrentDictionary. Removal runs before the adds, so a new object under an
                    ' old id can take the freed id.
                    link.Tags.TryRemove(tag.Id, removed)
                    link.Reader.RemoveTag(tag.Id)
                End If
            Next tag
            For Each tag As ObixClientTag In wanted.Values
                ' TryAdd fails for a tag already on the link, so it is not set on the reader
                ' twice. Tags with a rate of zero and alarm record tags go into link.Tags only.
                ' They are pushed by device reads and FeedRecordTags, never polled.
                If link.Tags.TryAdd(tag.Id, tag) AndAlso tag.RateSeconds > 0.0 _
                        AndAlso Not tag.IsAlarmRecord Then
                    Try
                        link.Reader.SetTag(tag.Id, tag.Href, tag.RateSeconds)
                    Catch ex As ArgumentOutOfRangeException
                        '  A rate the reader cannot use leaves the tag unread; it is
                        '  sent Bad.
                        m_Log.Error(m_Prefix & tag.Path & ": a polling rate of " _
                                    & tag.RateSeconds.ToString(CultureInfo.InvariantCulture) _
                                    & " seconds cannot be used")
                        ' Send takes m_DeliverLock while the link's lock is held. No code here
                        ' takes them the other way round, and that order must be kept.
                        Send(link, tag, Nothing, False, m_Stamp.Invoke)
                    End Try
                End If
            Next tag
            ' Placed is set only after a full pass. If a pass throws, the next tick runs it again.
            link.Placed = wanted
        End SyncLock

    End Sub

    '  FeedRecordTags sends the alarm record tags their values from the alarm tracker -
    '  only the ones that changed since they were last sent.

    Private Sub FeedRecordTags(ByVal link As StationLink, ByVal wanted As Dictionary(Of String, ObixClientTag))

        Dim fresh As New List(Of KeyValuePair(Of ObixClientTag, ObixValue))
        SyncLock link
            Dim version As Long = If(link.Tracker Is Nothing, 0, link.Tracker.RecordVersion)
            ' RecordsSeen starts at -1, so the first feed runs even with no tracker (version 0).
            ' After that a feed runs only when the wanted dictionary or the tracker's version
            ' changed.
            If link.RecordsPlaced Is wanted AndAlso link.RecordsSeen = version Then Return
            link.RecordsPlaced = wanted
            link.RecordsSeen = version

            Dim live As New HashSet(Of String)(StringComparer.Ordinal)
            For Each tag As ObixClientTag In wanted.Values
                If Not tag.IsAlarmRecord Then Continue For
                live.Add(tag.Id)
                Dim value As ObixValue = ObixAlarmRecordTag.ValueFor(link.Tracker, link.LobbyUri, tag.Href, tag.DataType)
                ' The "+" and "-" prefixes keep a Good value apart from a Bad reason with the same
                ' text. A change from one to the other is therefore sent.
                Dim signature As String = If(value.Good, "+" & CStr(value.Value), "-" & value.Reason)
                Dim sent As String = Nothing
                If Not link.RecordsSent.TryGetValue(tag.Id, sent) OrElse sent <> signature Then
                    link.RecordsSent(tag.Id) = signature
                    fresh.Add(New KeyValuePair(Of ObixClientTag, ObixValue)(tag, value))
                End If
            Next tag

            ' The keys are copied first, because removing from a Dictionary while enumerating its
            ' keys throws.
            For Each id As String In link.RecordsSent.Keys.ToArray
                If Not live.Contains(id) Then link.RecordsSent.Remove(id)
            Next id
        End SyncLock

        ' Pushes run outside the link's lock. RecordsSent was updated before them, so each
        ' signature is sent once.
        If fresh.Count = 0 Then Return
        Dim at As Date = m_Stamp.Invoke
        For Each item In fresh
            ReportReason(item.Key, item.Value)
            Send(link, item.Key, item.Value.Value, item.Value.Good, at)
        Next item

    End Sub

    '  MarkBad sends the wanted tags Bad while no link is open - each tag once, until a
    '  link opens again.

    Private Sub MarkBad(ByVal wanted As Dictionary(Of String, ObixClientTag))

        Dim fresh As New List(Of ObixClientTag)
        SyncLock m_Lock
            For Each tag As ObixClientTag In wanted.Values
                ' Add returns False for a tag already marked. Each tag is sent Bad once, until a
                ' loss of the link or Apply clears m_Marked.
                If m_Marked.Add(tag.Id) Then fresh.Add(tag)
            Next tag
        End SyncLock
        If fresh.Count = 0 Then Return

        Dim at As Date = m_Stamp.Invoke
        For Each tag As ObixClientTag In fresh
            Send(Nothing, tag, Nothing, False, at)
        Next tag

    End Sub

    '  MarkBad for tags of a link that failed to read them - only while the link is
    '  not lost.

    Private Sub MarkBad(ByVal link As StationLink, ByVal tags As IReadOnlyList(Of String))

        Dim at As Date
        SyncLock m_Lock
            ' Tags of a lost link are not marked here. The next tick clears m_Marked and sends all
            ' wanted tags Bad.
            If link.Lost Then Return
        End SyncLock
        at = m_Stamp.Invoke
        For Each id As String In tags
            Dim tag As ObixClientTag = Nothing
            If link.Tags.TryGetValue(id, tag) Then Send(link, tag, Nothing, False, at)
        Next id

    End Sub

    '  A read back after a write goes to the written tag when the link has it, else to
    '  the write's own read-back hook.

    Private Function DeliverReadbackAsync(ByVal link As StationLink, ByVal queued As ObixQueuedWrite,
                                          ByVal target As ObixWriteTarget) As Task

        Dim wanted As ObixClientTag = Nothing
        SyncLock m_Lock
            m_Wanted.TryGetValue(queued.Tag, wanted)
        End SyncLock

        Dim read As New ObixReadValue With {
            .Addressed = target.Addressed,
            .DocumentRoot = target.DocumentRoot,
            .BaseUri = target.BaseUri}

        ' The read back goes to the tag only when the tag is wanted and on this link. Otherwise it
        ' goes to the write request's own hook.
        If wanted IsNot Nothing AndAlso link.Tags.ContainsKey(wanted.Id) Then
            read.Tags = {wanted.Id}
            Return DeliverAsync(link, read)
        End If
        Return DeliverOffListAsync(link, queued, read)

    End Function

    '  The reason of a Bad value is reported once per change, and only when no value
    '  came; a good value clears it.

    Private Sub ReportReason(ByVal tag As ObixClientTag, ByVal value As ObixValue)

        If value.Good Then
            tag.LastReason = ""
            Return
        End If

        If value.Value Is Nothing AndAlso value.Reason <> tag.LastReason Then
            tag.LastReason = value.Reason
            m_Log.Error(m_Prefix & tag.Path & ": " & value.Reason)
        End If

    End Sub

    '  Send pushes a value to the interface - not after the stop, and not from a closed
    '  link or for a tag the link no longer has. It gives back whether it was pushed.

    Private Function Send(ByVal link As StationLink, ByVal tag As ObixClientTag,
                          ByVal value As Object, ByVal good As Boolean, ByVal time As Date) As Boolean

        Dim update As ModuleCommon_Utils.DelegateDriverInterfaceUpdateValues = tag.Update
        If update Is Nothing Then Return False
        ' Hooks run under m_DeliverLock, so a slow hook holds up Close and the stop.
        SyncLock m_DeliverLock
            If Volatile.Read(m_Stopped) Then Return False
            If link IsNot Nothing Then
                If link.Closed OrElse Not link.Tags.ContainsKey(tag.Id) Then Return False
            End If
            Try
                update.Invoke(If(value Is Nothing, Nothing, New Object() {value}), time, good, False)
                Return True
            Catch ex As Exception
                m_Log.Error(m_Prefix & tag.Path & ": " & ex.Message)
                Return False
            End Try
        End SyncLock

    End Function

    Private Async Function DeliverOffListAsync(ByVal link As StationLink, ByVal queued As ObixQueuedWrite,
                                               ByVal read As ObixReadValue) As Task

        Dim time As Date = m_Stamp.Invoke()
        m_Counters.ValueReceived()
        Dim delivered As Boolean = False
        Try
            delivered = Await DeliverToWriteAsync(link, queued, read, time).ConfigureAwait(False)
        Finally
            If delivered Then
                m_Counters.ValueWritten()
            Else
                m_Counters.ValueDiscarded()
            End If
        End Try

    End Function

    Private Async Function DeliverToWriteAsync(ByVal link As StationLink, ByVal queued As ObixQueuedWrite,
                                               ByVal read As ObixReadValue, ByVal time As Date) As Task(Of Boolean)

        Dim request As ObixWriteRequest = queued.Request
        Dim readback As ModuleCommon.DelegateUpdateValueDisabled = request.Readback
        ' With no read-back hook or a closed link, the value is discarded.
        If readback Is Nothing OrElse link.Cancel.IsCancellationRequested Then Return False

        Dim value As ObixValue = Await ConvertAsync(link, read, request.Field, request.ValueChild, request.DataType).ConfigureAwait(False)
        ' Nothing means the link was cancelled during a range read.
        If value Is Nothing Then Return False
        If value.Value Is Nothing Then
            If value.NeedsRange Is Nothing Then m_Log.Error(m_Prefix & queued.Tag & ": " & value.Reason)
            Return False
        End If

        SyncLock m_DeliverLock
            If Volatile.Read(m_Stopped) OrElse link.Closed Then Return False
            Try
                readback.Invoke(value.Value, time, value.Good)
                Return True
            Catch ex As Exception
                m_Log.Error(m_Prefix & queued.Tag & ": " & ex.Message)
                Return False
            End Try
        End SyncLock

    End Function

    '  ReadRangeAsync reads the range object a value needs, one at a time per link; a
    '  failure is reported once per range, and a range that cannot be read is kept as
    '  missing.

    Private Async Function ReadRangeAsync(ByVal link As StationLink, ByVal rangeUri As Uri) As Task

        Dim ct As CancellationToken = link.Cancel.Token
        ' WaitAsync is outside the Try, so Release runs only after the gate was taken. A cancel
        ' while waiting releases nothing.
        Await link.RangeGate.WaitAsync(ct).ConfigureAwait(False)
        Try
            Dim found As ObixObject = Nothing
            ' The cache is checked again after the gate, as the read that was waited for may have
            ' filled it.
            If link.Ranges.TryGet(rangeUri, found) Then Return

            Dim reply As ObixResponse = Await link.Transport.GetAsync(rangeUri.AbsoluteUri, ct).ConfigureAwait(False)
            If reply.Succeeded AndAlso reply.Document IsNot Nothing Then
                link.Ranges.Add(rangeUri, reply.Document.Root)
                Return
            End If

            Dim reason As String = If(reply.Succeeded, "the server answered no object", ObixReplies.Describe(reply))
            ' Each range's failure is logged once per link.
            If link.RangeErrors.TryAdd(rangeUri.AbsoluteUri, True) Then
                m_Log.Error(m_Prefix & "could not read the range " & rangeUri.AbsolutePath & ": " & reason)
            End If
            ' A success without an object, or a failure that MayCure rejects, marks the range
            ' missing. A curable failure leaves it unread, so a later value tries again.
            If reply.Succeeded OrElse Not ObixHttpSession.MayCure(reply) Then link.Ranges.AddMissing(rangeUri)
        Finally
            link.RangeGate.Release()
        End Try

    End Function

    Private Async Function RunAsync(ByVal ct As CancellationToken) As Task

        Do While Not ct.IsCancellationRequested
            Try
                ' TickAsync is not awaited, so a slow reader or connect never holds back the next
                ' pass. m_Attempt, the link's Reading flag and the link lock in Sync keep
                ' overlapping passes from doubling the connect, the device reads or the placing of
                ' tags. A faulted pass reaches TickFailed through the continuation. An exception
                ' thrown before TickAsync hands back its task lands in the Catch below.
                TickAsync().ContinueWith(Sub(t) TickFailed(t.Exception), TaskContinuationOptions.OnlyOnFaulted)
            Catch ex As Exception
                TickFailed(ex)
            End Try
            ' WhenAny wraps the delay so that the stop's cancel ends the wait without throwing.
            ' The loop condition then ends the loop, and m_Loop completes normally.
            Await Task.WhenAny(Task.Delay(TickMs, ct)).ConfigureAwait(False)
        Loop

    End Function

    Friend Async Function QueryAlarmsAsync(ByVal startTime As DateTimeOffset, ByVal [until] As DateTimeOffset?,
                                           ByVal limit As Integer, ByVal ct As CancellationToken) As Task(Of ObixAlarmReader.QueryResult)

        Dim link As StationLink = Nothing
        SyncLock m_Lock
            If Not m_Stopped AndAlso m_Link IsNot Nothing AndAlso Not m_Link.Lost Then link = m_Link
        End SyncLock
        If link Is Nothing Then Return New ObixAlarmReader.QueryResult With {.Failure = "the server is offline"}
        ' Alarms is Nothing when alarms are not imported or there is no alarm tracker.
        If link.Alarms Is Nothing Then _
            Return New ObixAlarmReader.QueryResult With {.Failure = "alarms are not imported, as oBIX_ImportAlarms is off"}

        ' The linked token ends the query on either a closed link or the caller's cancel. A cancel
        ' by the caller is thrown on; a cancel of the link alone becomes a "connection was closed"
        ' failure.
        Using linked As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(link.Cancel.Token, ct)
            Try
                Return Await link.Alarms.BrowseAsync(startTime, [until], limit, linked.Token).ConfigureAwait(False)
            Catch ex As OperationCanceledException
                If Not link.Cancel.IsCancellationRequested OrElse ct.IsCancellationRequested Then Throw
                Return New ObixAlarmReader.QueryResult With {.Failure = "the connection was closed"}
            End Try
        End Using

    End Function

    Friend Async Function HistoryQueryAsync(ByVal href As String, ByVal startTime As DateTimeOffset?,
                                            ByVal [until] As DateTimeOffset?, ByVal limit As Integer,
                                            ByVal ct As CancellationToken) As Task(Of ObixHistoryQueryResult)

        Dim link As StationLink = HistoryLink()
        If link Is Nothing Then Return New ObixHistoryQueryResult With {.Failure = "the server is offline"}

        ' The cancel is handled as in QueryAlarmsAsync.
        Using linked As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(link.Cancel.Token, ct)
            Try
                Return Await link.History.QueryAsync(href, startTime, [until], limit, linked.Token).ConfigureAwait(False)
            Catch ex As OperationCanceledException
                If Not link.Cancel.IsCancellationRequested OrElse ct.IsCancellationRequested Then Throw
                Return New ObixHistoryQueryResult With {.Failure = "the connection was closed"}
            End Try
        End Using

    End Function

    Friend Async Function HistoryRollupAsync(ByVal href As String, ByVal startTime As DateTimeOffset?,
                                             ByVal [until] As DateTimeOffset?, ByVal interval As TimeSpan,
                                             ByVal ct As CancellationToken) As Task(Of ObixHistoryRollupResult)

        Dim link As StationLink = HistoryLink()
        If link Is Nothing Then Return New ObixHistoryRollupResult With {.Failure = "the server is offline"}

        Using linked As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(link.Cancel.Token, ct)
            Try
                Return Await link.History.RollupAsync(href, startTime, [until], interval, linked.Token).ConfigureAwait(False)
            Catch ex As OperationCanceledException
                If Not link.Cancel.IsCancellationRequested OrElse ct.IsCancellationRequested Then Throw
                Return New ObixHistoryRollupResult With {.Failure = "the connection was closed"}
            End Try
        End Using

    End Function

    Friend Async Function HistoryAppendAsync(ByVal href As String, ByVal records As IReadOnlyList(Of ObixHistoryAppendItem),
                                             ByVal ct As CancellationToken) As Task(Of ObixHistoryAppendResult)

        Dim link As StationLink = HistoryLink()
        If link Is Nothing Then Return New ObixHistoryAppendResult With {.Failure = "the server is offline"}

        Using linked As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(link.Cancel.Token, ct)
            Try
                Return Await link.History.AppendAsync(href, records, linked.Token).ConfigureAwait(False)
            Catch ex As OperationCanceledException
                If Not link.Cancel.IsCancellationRequested OrElse ct.IsCancellationRequested Then Throw
                Return New ObixHistoryAppendResult With {.Failure = "the connection was closed"}
            End Try
        End Using

    End Function

    Friend Async Function BrowseChildrenAsync(ByVal href As String, ByVal ct As CancellationToken) As Task(Of ObixBrowseChildren)

        Dim link As StationLink = HistoryLink()
        If link Is Nothing Then Return New ObixBrowseChildren With {.Failure = "the server is offline"}

        Using linked As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(link.Cancel.Token, ct)
            Try
                Return Await ObixBrowser.ChildrenAsync(link.Transport, link.LobbyUri, href, linked.Token).ConfigureAwait(False)
            Catch ex As OperationCanceledException
                If Not link.Cancel.IsCancellationRequested OrElse ct.IsCancellationRequested Then Throw
                Return New ObixBrowseChildren With {.Failure = "the connection was closed"}
            End Try
        End Using

    End Function

    Friend Async Function BrowsePointsAsync(ByVal href As String, ByVal depth As Integer, ByVal ct As CancellationToken,
                                            Optional ByVal timeLimit As TimeSpan? = Nothing) As Task(Of ObixBrowsePoints)

        Dim link As StationLink = HistoryLink()
        If link Is Nothing Then Return New ObixBrowsePoints With {.Failure = "the server is offline"}

        Using linked As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(link.Cancel.Token, ct)
            Try
                ' BrowseGate lets at most two browse requests run at once on a link.
                ' MaxItemsPerRequest is read when the browse starts, so Apply affects only later
                ' browses.
                Return Await ObixBrowser.PointsAsync(link.Transport, link.LobbyUri, link.BatchUri, href, depth,
                    m_ReadSettings.MaxItemsPerRequest, link.BrowseGate, If(timeLimit, ObixBrowser.MaxTime),
                    linked.Token).ConfigureAwait(False)
            Catch ex As OperationCanceledException
                If Not link.Cancel.IsCancellationRequested OrElse ct.IsCancellationRequested Then Throw
                Return New ObixBrowsePoints With {.Failure = "the connection was closed"}
            End Try
        End Using

    End Function

    Friend Async Function BrowseReadPointsAsync(ByVal hrefs As IReadOnlyList(Of String), ByVal ct As CancellationToken,
                                                Optional ByVal timeLimit As TimeSpan? = Nothing) As Task(Of ObixPointReads)

        Dim link As StationLink = HistoryLink()
        If link Is Nothing Then Return New ObixPointReads With {.Failure = "the server is offline"}

        Using linked As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(link.Cancel.Token, ct)
            Try
                Return Await ObixBrowser.ReadPointsAsync(link.Transport, link.LobbyUri, link.BatchUri, hrefs,
                    m_ReadSettings.MaxItemsPerRequest, link.BrowseGate, If(timeLimit, ObixBrowser.MaxTime),
                    linked.Token).ConfigureAwait(False)
            Catch ex As OperationCanceledException
                If Not link.Cancel.IsCancellationRequested OrElse ct.IsCancellationRequested Then Throw
                Return New ObixPointReads With {.Failure = "the connection was closed"}
            End Try
        End Using

    End Function

    '  A tail read goes to the tails of this interface; with no link open they answer
    '  from what they hold.

    Friend Async Function HistoryTailAsync(ByVal href As String, ByVal ct As CancellationToken) As Task(Of ObixHistoryTailResult)

        Dim link As StationLink = HistoryLink()
        If link Is Nothing Then Return Await m_Tails.TakeAsync(href, Nothing, Nothing, ct).ConfigureAwait(False)

        Using linked As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(link.Cancel.Token, ct)
            Try
                ' On a poll path the Watch manager passed to the tails is Nothing.
                Return Await m_Tails.TakeAsync(href, link.History, TryCast(link.Reader, ObixWatchManager),
                    linked.Token).ConfigureAwait(False)
            Catch ex As OperationCanceledException
                If Not link.Cancel.IsCancellationRequested OrElse ct.IsCancellationRequested Then Throw
                Return New ObixHistoryTailResult With {.Failure = "the connection was closed"}
            End Try
        End Using

    End Function

    Private Async Function FinishStopAsync(ByVal waits As List(Of Task)) As Task

        Try
            Await Task.WhenAll(waits).ConfigureAwait(False)
        Catch ex As Exception
            m_Log.Error(m_Prefix & ex.GetBaseException.Message)
        Finally
            ' The result is set in Finally, so the stop task always ends, even when a wait failed.
            ' Only the base message of the first failure is logged.
            m_Done.TrySetResult(True)
        End Try

    End Function

    '  One connect attempt: the primary unless it is skipped, then the failover unless
    '  only the primary is wanted.

    Private Async Function AttemptAsync(ByVal attempt As ConnectAttempt, ByVal settings As ObixClientSettings,
                                        ByVal primaryOnly As Boolean, ByVal skipPrimary As Boolean) As Task

        Dim found As StationLink = Nothing
        Try
            If Not skipPrimary Then
                found = Await TryConnectAsync(settings, False, attempt.Cancel.Token).ConfigureAwait(False)
            End If
            If found Is Nothing AndAlso Not primaryOnly AndAlso settings.HasFailover Then
                found = Await TryConnectAsync(settings, True, attempt.Cancel.Token).ConfigureAwait(False)
            End If
        Catch ex As OperationCanceledException When attempt.Cancel.IsCancellationRequested
        Catch ex As Exception
            m_Log.Error(m_Prefix & ex.GetBaseException.Message)
        End Try
        Await FinishAsync(attempt, found).ConfigureAwait(False)

    End Function

    '  The end of an attempt: a link found by the current attempt replaces the open
    '  one; a link of an attempt that was dropped meanwhile is closed again.

    Private Async Function FinishAsync(ByVal attempt As ConnectAttempt, ByVal found As StationLink) As Task

        Dim replaced As StationLink = Nothing
        Dim stale As StationLink = Nothing
        SyncLock m_Lock
            ' An attempt dropped by Apply or the stop is no longer m_Attempt. A link it found is
            ' closed without delete.
            If m_Attempt IsNot attempt Then
                stale = found
            Else
                m_Attempt = Nothing
                m_Tried = True
                ' Every attempt that ends sets the next try. Example: on a failover link with
                ' ReturnToOnlineSeconds of 10, the primary is tried again 10 seconds after the
                ' last attempt ended.
                m_NextTry = m_Clock.Invoke() + RateMs()
                If found IsNot Nothing Then
                    replaced = m_Link
                    ' Replaced makes DeviceReadAsync hand its reads on to the new link.
                    If replaced IsNot Nothing Then replaced.Replaced = True
                    m_Link = found
                    ' The first link is not a reconnect; every later one is counted.
                    If m_HadLink Then m_Counters.Reconnect()
                    m_HadLink = True
                End If
            End If
        End SyncLock

        If stale IsNot Nothing Then Await Close(stale, False).ConfigureAwait(False)
        ' The replaced link is closed with delete, so its subscriptions on the server end.
        If replaced IsNot Nothing Then Await Close(replaced, True).ConfigureAwait(False)

    End Function

    '  TryConnectAsync opens a link to the Lobby or the failover Lobby: it discovers the
    '  Lobby, opens the WebSocket where the Lobby binds to one, and builds the reader,
    '  the write queue and the alarm reader of the link.

    Private Async Function TryConnectAsync(ByVal settings As ObixClientSettings, ByVal failover As Boolean,
                                           ByVal ct As CancellationToken) As Task(Of StationLink)

        Dim station As String = If(failover, "the failover Lobby", "the Lobby")
        Dim index As Integer = If(failover, 1, 0)
        Dim address As String = If(failover, settings.FailoverLobbyUrl, settings.LobbyUrl)
        If address Is Nothing Then address = ""
        ' A missing address becomes empty and fails the check below.
        address = address.Trim()

        Dim lobbyUri As Uri = Nothing
        ' Only absolute http and https addresses are taken. Anything else is reported once, and
        ' the attempt moves on to the failover, if there is one.
        If Not Uri.TryCreate(address, UriKind.Absolute, lobbyUri) OrElse
                (lobbyUri.Scheme <> Uri.UriSchemeHttp AndAlso lobbyUri.Scheme <> Uri.UriSchemeHttps) Then
            ReportConnect(index, m_Prefix & station & " is not an http or https address")
            Return Nothing
        End If

        Dim sessionSettings As New ObixSessionSettings With {
            .InterfaceName = settings.InterfaceName,
            .LobbyUri = lobbyUri,
            .UserName = If(failover, settings.FailoverUserName, settings.UserName),
            .Password = If(failover, settings.FailoverPassword, settings.Password),
            .TimeoutMs = settings.TimeoutMs,
            .ConnectionTimeoutMs = settings.ConnectionTimeoutMs,
            .NumberOfRetries = settings.NumberOfRetries,
            .ServerCertificateFilePath = settings.ServerCertificateFilePath,
            .AllowInvalidCertificate = settings.AllowInvalidCertificate}

        Dim session As ObixHttpSession
        Try
            session = m_Factory.Invoke(sessionSettings)
        Catch ex As Exception
            ReportConnect(index, m_Prefix & station & ": " & ex.Message)
            Return Nothing
        End Try
        ' Until the link exists, replies are only counted, so no failure during discovery can mark
        ' a link lost.
        session.RequestDone = Sub(method, reply) Count(reply, False)

        Dim discovery As ObixDiscovery
        Try
            discovery = Await ObixLobbyInfo.DiscoverAsync(session, settings.Version, settings.Encoding, settings.Binding, ct).ConfigureAwait(False)
        Catch
            session.Dispose()
            Throw
        End Try
        If Not discovery.Succeeded Then
            session.Dispose()
            ReportConnect(index, discovery.Message)
            Return Nothing
        End If

        Dim socket As ObixWsSession = Nothing
        If discovery.Lobby.Binding = ClassFENREVELProperties.oBIXBindings.WebSocket Then
            Try
                socket = Await OpenSocketAsync(sessionSettings, discovery.Lobby, station, index, ct).ConfigureAwait(False)
            Catch
                session.Dispose()
                Throw
            End Try
            ' A failed upgrade ends the try of this Lobby, and the http session is disposed as
            ' well.
            If socket Is Nothing Then
                session.Dispose()
                Return Nothing
            End If
        End If

        Dim transport As IObixTransport = socket
        If transport Is Nothing Then transport = session
        ' The error is cleared only once the socket, when one is needed, is open. An upgrade
        ' failure therefore stays remembered.
        ClearConnectError(index)

        Dim path As ObixReadPath = ObixPollReader.Choose(settings.ReadMode, discovery.Lobby, transport)
        Dim link As New StationLink With {
            .Session = session,
            .Socket = socket,
            .Transport = transport,
            .SessionSettings = sessionSettings,
            .OnFailover = failover,
            .Path = path,
            .LobbyUri = discovery.Lobby.LobbyUri,
            .BatchUri = If(path = ObixReadPath.Get, Nothing, discovery.Lobby.BatchUri),
            .Tracker = If(settings.ImportAlarms, settings.AlarmTracker, Nothing)}
        link.Converter = New ObixValueConverter(link.Ranges)
        link.History = New ObixHistory(transport, discovery.Lobby.LobbyUri, link.Ranges, m_Counters)

        Dim deliver As Func(Of ObixReadValue, Task) = Function(v) DeliverAsync(link, v)
        ' The reason given by the reader is not used; the tags are sent Bad with no value.
        Dim fail As Action(Of IReadOnlyList(Of String), String) = Sub(tags, reason) MarkBad(link, tags)
        Dim poller As New ObixPollReader(transport, discovery.Lobby, m_ReadSettings, m_Clock,
                                         path <> ObixReadPath.Get, deliver, fail, m_Counters)
        ' Device reads always use the poll reader, also on the Watch path.
        link.DeviceReader = poller
        If path = ObixReadPath.Watch Then
            Dim watches As New ObixWatchManager(transport, discovery.Lobby, m_ReadSettings, m_Clock, deliver, fail,
                                                m_Counters, socket IsNot Nothing)
            ' Updates pushed over the socket go to the Watch manager.
            If socket IsNot Nothing Then socket.Updated = AddressOf watches.UpdatedAsync
            link.Reader = watches
        Else
            link.Reader = poller
        End If

        Dim targets As New ObixWriteTargets(transport, discovery.Lobby, link.Ranges, m_ReadSettings, True, m_Counters)
        link.Writes = New ObixWriteQueue(transport, discovery.Lobby, targets, m_ReadSettings, m_WriteSettings,
                                         Function(queued, target) DeliverReadbackAsync(link, queued, target),
                                         m_Counters, m_WriteLog)

        If settings.ImportAlarms AndAlso settings.AlarmTracker IsNot Nothing Then
            link.Alarms = New ObixAlarmReader(transport, discovery.Lobby, settings.AlarmTracker, settings.AlarmSubjectHref,
                                              TryCast(link.Reader, ObixWatchManager), m_Clock,
                                              Function() DateTimeOffset.UtcNow, AddressOf AlarmRetryMs)
            Dim acks As New ObixAlarmAcks(transport, discovery.Lobby.LobbyUri, settings.AlarmTracker)
            link.Acks = acks
            link.Alarms.Reconciled = AddressOf acks.Ready
        End If

        ' The hooks are set last because they close over the finished link. From here on, a failed
        ' request can mark it lost.
        session.RequestDone = Sub(method, reply) OnRequestDone(link, method, reply)
        session.WriteDone = Sub(reply) Count(reply, Volatile.Read(link.Closed))
        session.AsideDone = Sub(method, reply) OnAsideDone(link, reply)
        If socket IsNot Nothing Then
            socket.RequestDone = Sub(method, reply) OnRequestDone(link, method, reply)
            socket.WriteDone = Sub(reply) Count(reply, Volatile.Read(link.Closed))
            socket.AsideDone = Sub(method, reply) OnAsideDone(link, reply)
            socket.Closed = Sub() OnSocketClosed(link, socket)
            ' The socket may have closed before its Closed hook was set. This check covers that
            ' case, and SocketEnded keeps it from being handled twice.
            If Not socket.IsOpen Then OnSocketClosed(link, socket)
        End If
        Return link

    End Function

    Private Async Function OpenSocketAsync(ByVal sessionSettings As ObixSessionSettings, ByVal lobby As ObixLobbyInfo,
                                           ByVal station As String, ByVal index As Integer,
                                           ByVal ct As CancellationToken) As Task(Of ObixWsSession)

        Dim socket As ObixWsSession
        Try
            socket = m_WsFactory.Invoke(sessionSettings)
        Catch ex As Exception
            ReportConnect(index, m_Prefix & station & ": " & ex.Message)
            Return Nothing
        End Try
        socket.UpdateRead = AddressOf CountUpdate
        socket.Report = Sub(key, line) m_WriteLog.Report(key, line)

        Dim reply As ObixResponse
        Try
            reply = Await socket.ConnectAsync(lobby, ct).ConfigureAwait(False)
        Catch
            socket.Dispose()
            Throw
        End Try
        Count(reply, False)
        If Not reply.Succeeded Then
            socket.Dispose()
            ReportUpgrade(index, m_Prefix & "the WebSocket connection to " & station & " failed, " _
                          & ObixHttpSession.FailureName(reply.Failure) & ": " & reply.Message)
            Return Nothing
        End If
        m_Log.Error(m_Prefix & ObixLobbyInfo.ConnectedText(lobby, socket.Endpoint))
        Return socket

    End Function

    Private Async Function CloseAsync(ByVal link As StationLink, ByVal delete As Boolean, ByVal alarms As Task) As Task

        Try
            ' The readers and the write queue end first, as they use the transport. The socket
            ' stops next, and the http session is disposed last. A failure is logged and the
            ' remaining steps still run.
            Await Task.WhenAll(alarms,
                               If(delete, link.Reader.ShutdownAsync(), link.Reader.AbandonAsync()),
                               link.DeviceReader.ShutdownAsync(),
                               link.Writes.StopAsync("the connection to the server closed")).ConfigureAwait(False)
        Catch ex As Exception
            m_Log.Error(m_Prefix & ex.GetBaseException.Message)
        End Try
        If link.Socket IsNot Nothing Then
            Try
                Await link.Socket.StopAsync().ConfigureAwait(False)
            Catch ex As Exception
                m_Log.Error(m_Prefix & ex.GetBaseException.Message)
            End Try
            link.Socket.Dispose()
        End If
        link.Session.Dispose()

    End Function

    '  The device reads of one tick; when the link was replaced meanwhile, they are
    '  asked again of the next link.

    Private Async Function DeviceReadAsync(ByVal link As StationLink, ByVal wanted As Dictionary(Of String, ObixClientTag),
                                           ByVal paths As HashSet(Of String)) As Task

        Dim items As New List(Of KeyValuePair(Of String, String))
        For Each path As String In paths
            Dim tag As ObixClientTag = Nothing
            ' Paths no longer wanted and alarm record tags are skipped. The wanted tags are those
            ' of the tick that took the reads.
            If wanted.TryGetValue(path, tag) AndAlso Not tag.IsAlarmRecord Then
                items.Add(New KeyValuePair(Of String, String)(tag.Id, tag.Href))
            End If
        Next path

        Try
            Await link.DeviceReader.ReadOnceAsync(items).ConfigureAwait(False)
        Catch ex As Exception
            m_Log.Error(m_Prefix & ex.GetBaseException.Message)
        End Try

        SyncLock m_Lock
            ' Reading is cleared even when the read failed. The paths go back to m_DeviceReads
            ' only when the link was replaced, not when it was lost.
            link.Reading = False
            If link.Replaced Then m_DeviceReads.UnionWith(paths)
        End SyncLock

    End Function

    Private Async Function DeliverAsync(ByVal link As StationLink, ByVal read As ObixReadValue) As Task

        Dim time As Date = m_Stamp.Invoke()
        ' An err that is not the root of its document counts as an error here.
        If read.Addressed.Kind = ObixKind.Err AndAlso read.Addressed IsNot read.DocumentRoot Then m_Counters.Error()
        For Each id As String In read.Tags
            m_Counters.ValueReceived()
            Dim delivered As Boolean = False
            ' Finally counts the value as discarded even when delivery throws.
            Try
                delivered = Await DeliverToTagAsync(link, read, id, time).ConfigureAwait(False)
            Finally
                If delivered Then
                    m_Counters.ValueWritten()
                Else
                    m_Counters.ValueDiscarded()
                End If
            End Try
        Next id

    End Function

    Private Async Function DeliverToTagAsync(ByVal link As StationLink, ByVal read As ObixReadValue,
                                             ByVal id As String, ByVal time As Date) As Task(Of Boolean)

        Dim tag As ObixClientTag = Nothing
        If link.Cancel.IsCancellationRequested OrElse Not link.Tags.TryGetValue(id, tag) Then Return False

        Dim value As ObixValue = Await ConvertAsync(link, read, tag.Field, tag.ValueChild, tag.DataType).ConfigureAwait(False)
        If value Is Nothing Then Return False
        ' While a range is still awaited, the reason is not reported.
        If value.NeedsRange Is Nothing Then ReportReason(tag, value)
        ' A Bad push with no value counts as discarded.
        Return Send(link, tag, value.Value, value.Good, time) AndAlso value.Value IsNot Nothing

    End Function

    '  ConvertAsync converts a read value; one that needs a range object gets it read
    '  first and is converted again. Nothing comes back when the link closes meanwhile.

    Private Async Function ConvertAsync(ByVal link As StationLink, ByVal read As ObixReadValue,
                                        ByVal field As ClassFENREVELProperties.oBIXTagFields, ByVal valueChild As String,
                                        ByVal dataType As ClassFENREVELProperties.DataType) As Task(Of ObixValue)

        Dim value As ObixValue = link.Converter.Convert(read.Addressed, read.DocumentRoot, read.BaseUri, field, valueChild, dataType)
        If value.NeedsRange Is Nothing Then Return value

        Try
            Await ReadRangeAsync(link, value.NeedsRange).ConfigureAwait(False)
        Catch ex As OperationCanceledException When link.Cancel.IsCancellationRequested
            Return Nothing
        End Try
        ' The second conversion finds the range in the cache or marked missing. A curable failure
        ' leaves NeedsRange set.
        Return link.Converter.Convert(read.Addressed, read.DocumentRoot, read.BaseUri, field, valueChild, dataType)

    End Function

#Region "The link and the connect attempt"

    Private NotInheritable Class ConnectAttempt
        '  A connect attempt in the background; a change of the settings or the stop
        '  cancels it.

        Friend ReadOnly Cancel As New CancellationTokenSource

    End Class

    Private NotInheritable Class StationLink
        '  Everything of one open connection to a Lobby: the session, the transport,
        '  the readers and the write queue.

        Friend Session As ObixHttpSession
        '  The WebSocket of the link, when the Lobby binds to one.
        Friend Socket As ObixWsSession
        '  The transport of the link - the WebSocket when there is one, else the http
        '  session.
        Friend Transport As IObixTransport
        Friend SessionSettings As ObixSessionSettings
        '  Set for a link to the failover Lobby.
        Friend OnFailover As Boolean
        Friend Path As ObixReadPath
        '  The reader of the tags - a Watch manager or a poll reader.
        Friend Reader As IObixReader
        '  The queue of the writes.
        Friend Writes As ObixWriteQueue
        '  The poll reader used for the device reads.
        Friend DeviceReader As ObixPollReader
        '  The alarm reader, when alarms are imported.
        Friend Alarms As ObixAlarmReader
        '  The alarm acknowledgements, when alarms are imported.
        Friend Acks As ObixAlarmAcks
        '  The history reads and appends on the link.
        Friend History As ObixHistory
        Friend LobbyUri As Uri
        Friend BatchUri As Uri
        '  Limits the browse requests running at once.
        Friend ReadOnly BrowseGate As New SemaphoreSlim(2, 2)
        '  The alarm records for the alarm record tags.
        Friend Tracker As ObixAlarmTracker
        '  The wanted tags and the tracker version last fed to the record tags.
        Friend RecordsPlaced As Object
        Friend RecordsSeen As Long = -1
        '  The last signature sent to each record tag, by tag id.
        Friend ReadOnly RecordsSent As New Dictionary(Of String, String)(StringComparer.Ordinal)
        '  Set while device reads run on the link.
        Friend Reading As Boolean
        '  Set when a new link replaced this one.
        Friend Replaced As Boolean
        Friend Converter As ObixValueConverter
        '  The range objects read on this link.
        Friend ReadOnly Ranges As New ObixRangeCache
        '  Lets one range read run at a time.
        Friend ReadOnly RangeGate As New SemaphoreSlim(1, 1)
        '  The ranges whose failure was reported already.
        Friend ReadOnly RangeErrors As New ConcurrentDictionary(Of String, Boolean)(StringComparer.Ordinal)
        Friend ReadOnly Cancel As New CancellationTokenSource
        '  The tags on this link, by id.
        Friend ReadOnly Tags As New ConcurrentDictionary(Of String, ObixClientTag)(StringComparer.Ordinal)
        '  Set when the server went offline, with the clock time of it.
        Friend Lost As Boolean
        Friend LostAt As Long
        '  Set when the link is closed; nothing more is pushed from it.
        Friend Closed As Boolean
        '  Set once the end of the WebSocket is handled.
        Friend SocketEnded As Integer
        '  The wanted tags last placed on the link.
        Friend Placed As Object
    End Class

#End Region

End Class
End Namespace
