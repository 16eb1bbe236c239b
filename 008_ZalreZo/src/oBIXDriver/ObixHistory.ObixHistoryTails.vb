Imports System.Globalization
Imports System.Threading

Namespace oBIXDriver

    ''' <summary>One tail read answer. It holds the records gathered in time order and the items
    ''' lost to a buffer overflow since the last answer. It also holds the items skipped that only a
    ''' query re-walks, whether more remains after these records, the path the records came by, and
    ''' the failure when the server refused a tail read.</summary>
    Friend NotInheritable Class ObixHistoryTailResult

        Public Sub New()
        End Sub

        Public ReadOnly Property Records As New List(Of ObixHistoryRecord)

        Public Property Lost As Long

        Public Property Skipped As Integer

        Public Property More As Boolean

        Public Property Path As String = ""

        Public Property Failure As String

    End Class

    ''' <summary>The history tails of one interface, created lazily. A tail joins its history's feed
    ''' watch and buffers the feed answers. It reads by query when the feed is missing, refused or
    ''' has a gap. It ends once idle for <see cref="IdleMs"/>.</summary>
    Friend NotInheritable Class ObixHistoryTails

        Friend Sub New(ByVal clock As Func(Of Long), ByVal warn As Action(Of String))
            ArgumentNullException.ThrowIfNull(clock, NameOf(clock))
            ArgumentNullException.ThrowIfNull(warn, NameOf(warn))
            m_Clock = clock
            m_Warn = warn
        End Sub

        Private ReadOnly m_Clock As Func(Of Long)
        Private ReadOnly m_Warn As Action(Of String)
        Private ReadOnly m_Lock As New Object
        Private ReadOnly m_Tails As New Dictionary(Of String, Tail)(StringComparer.Ordinal)

        ''' <summary>The number of tails kept.</summary>
        Friend ReadOnly Property Count As Integer
            Get
                SyncLock m_Lock
                    Return m_Tails.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>The most tails one interface keeps. A read for a new tail past the maximum
        ''' fails.</summary>
        Friend Const MaxTails As Integer = 64

        ''' <summary>The milliseconds a tail lives after its last call. Past them an idle tail ends,
        ''' and the next read opens it again.</summary>
        Friend Const IdleMs As Long = 60000

        ''' <summary>The most records a tail buffers for one call, one entry per distinct timestamp.
        ''' Past it the oldest buffered entries drop and count as lost.</summary>
        Friend Const MaxBuffered As Integer = 10000

        Private NotInheritable Class Tail
            Implements IObixFeedReader

            Friend Sub New(ByVal href As String, ByVal warn As Action(Of String))
                Me.Href = href
                m_Warn = warn
            End Sub

            Friend ReadOnly Href As String
            Friend Busy As Integer
            Friend LastCall As Long

            Private ReadOnly m_Warn As Action(Of String)
            Private ReadOnly m_Gate As New SemaphoreSlim(1, 1)
            Private ReadOnly m_Lock As New Object
            Private ReadOnly m_Buffer As New SortedList(Of DateTimeOffset, ObixHistoryRecord)

            Private m_History As ObixHistory
            Private m_Watches As ObixWatchManager
            Private m_Ops As ObixHistoryTailOps
            Private m_Opened As Boolean
            Private m_Mark As Nullable(Of DateTimeOffset)
            Private m_Lost As Long
            Private m_Skipped As Integer
            Private m_FeedPlaced As Boolean
            Private m_Refused As Boolean
            Private m_AwaitFirst As Boolean
            Private m_CatchUp As Boolean
            Private m_Ended As Boolean

            ''' <summary>Whether the tail ever opened on a server connection.</summary>
            Friend ReadOnly Property Opened As Boolean
                Get
                    SyncLock m_Lock
                        Return m_Opened
                    End SyncLock
                End Get
            End Property

            ''' <summary>Ends the tail. It takes no further feed answers, and its feed watch is
            ''' removed.</summary>
            Friend Sub Finish()
                Dim wm As ObixWatchManager = Nothing
                Dim u As Uri = Nothing
                SyncLock m_Lock
                    ' After this, feed callbacks return without touching the buffer.
                    m_Ended = True
                    If m_FeedPlaced Then wm = m_Watches
                    u = m_Ops?.FeedUri
                    m_FeedPlaced = False
                    m_Buffer.Clear()
                End SyncLock
                ' The watch is removed outside the tail's lock.
                wm?.RemoveFeed(u, Me)
            End Sub

            ''' <summary>The timestamp the next feed or query drain picks up from. It is the newest
            ''' buffered entry, or the watermark on a drained buffer, else nothing.</summary>
            Private Function Newest() As Nullable(Of DateTimeOffset)
                If m_Buffer.Count > 0 Then Return m_Buffer.Keys(m_Buffer.Count - 1)
                Return m_Mark
            End Function

            ''' <summary>Takes records past the watermark into the buffer, one entry per distinct
            ''' timestamp. Past <see cref="MaxBuffered"/> the oldest entries drop off, move the
            ''' watermark beyond them, and count as lost.</summary>
            Private Sub Take(ByVal records As IEnumerable(Of ObixHistoryRecord))
                For Each rec In records
                    ' A record at or before the watermark was already answered and is dropped. For
                    ' a duplicate timestamp the first record seen stays. With the mark at 10:00,
                    ' rows at 09:59, 10:00 and 10:01 leave only 10:01.
                    If m_Mark.HasValue AndAlso rec.Timestamp <= m_Mark.Value Then Continue For
                    If Not m_Buffer.ContainsKey(rec.Timestamp) Then m_Buffer.Add(rec.Timestamp, rec)
                Next
                ' With 10003 entries the three oldest drop, Lost grows by 3, and the mark lands on
                ' the third dropped key. Later rows at those timestamps are then refused instead
                ' of coming back.
                Do While m_Buffer.Count > MaxBuffered
                    m_Mark = m_Buffer.Keys(0)
                    m_Buffer.RemoveAt(0)
                    m_Lost += 1
                Loop
            End Sub

            Private Sub IObixFeedReader_FeedAnswered(ByVal value As ObixReadValue) Implements IObixFeedReader.FeedAnswered
                SyncLock m_Lock
                    ' Answers that come in after Finish, a refusal or a connection change are
                    ' ignored.
                    If m_Ended OrElse Not m_FeedPlaced Then Return
                    Dim skipped As Integer
                    Take(m_History.ReadFeed(value, skipped)) 'the watermark guards the buffer against rows already answered
                    m_Skipped += skipped 'rows a query re-walks
                    If m_AwaitFirst Then 'the first answer after the feed was placed or lost drains the query once
                        m_AwaitFirst = False
                        m_CatchUp = True
                    End If
                End SyncLock
            End Sub

            Private Sub IObixFeedReader_FeedGap() Implements IObixFeedReader.FeedGap
                SyncLock m_Lock
                    If m_Ended OrElse Not m_FeedPlaced Then Return
                    m_CatchUp = True
                    m_AwaitFirst = True 'the next answer reports a missed span
                End SyncLock
            End Sub

            Private Sub IObixFeedReader_FeedRefused(ByVal reason As String) Implements IObixFeedReader.FeedRefused
                SyncLock m_Lock
                    If m_Ended OrElse Not m_FeedPlaced Then Return 'an ended tail does not revive; a feedless one catches up on its next query
                    ' Refused stays set until the server connection changes, so the feed is not
                    ' placed again on every call.
                    m_FeedPlaced = False
                    m_Refused = True
                End SyncLock
                m_Warn($"the feed of the history {Href} was refused, so its tail reads by query: {reason}")
            End Sub

            ''' <summary>Tails one interface call. On a new server connection the tail operations
            ''' are read again and the feed is placed anew. The query drains where the feed is
            ''' missing or has to catch up, and the buffered records answer the call.</summary>
            Friend Async Function TakeAsync(ByVal history As ObixHistory, ByVal watches As ObixWatchManager, ByVal ct As CancellationToken) As Task(Of ObixHistoryTailResult)
                ' The gate lets one call at a time through a tail. Feed callbacks take only
                ' m_Lock, so they may run while a call waits on the server.
                Await m_Gate.WaitAsync(ct).ConfigureAwait(False)
                Try
                    Dim hist As ObixHistory
                    SyncLock m_Lock
                        hist = m_History
                    End SyncLock
                    If history IsNot hist Then 'the server connection changed
                        Dim ops = Await history.TailOpsAsync(Href, ct).ConfigureAwait(False)
                        ' A failure here leaves the tail unopened and its state untouched. The
                        ' outer call then drops it.
                        If ops.Failure IsNot Nothing Then Return New ObixHistoryTailResult With {.Failure = ops.Failure}
                        Dim om As ObixWatchManager = Nothing
                        Dim oo As ObixHistoryTailOps = Nothing
                        SyncLock m_Lock
                            om = If(m_FeedPlaced, m_Watches, Nothing)
                            oo = m_Ops
                            m_History = history
                            m_Watches = watches
                            m_Ops = ops
                            m_FeedPlaced = False
                            m_Refused = False
                            m_AwaitFirst = False
                            m_CatchUp = True 'the link changed; the query covers what the old link missed
                            ' Only the first open anchors on the history's end. A reconnect keeps
                            ' the old mark, so the catch-up query resumes where the last answer
                            ' stopped.
                            If Not m_Opened Then m_Mark = ops.[End] 'a first read anchors on the history's end
                            m_Opened = True
                        End SyncLock
                        ' om is set only when a feed was placed, and that needs m_Ops, so oo is
                        ' never Nothing here.
                        om?.RemoveFeed(oo.FeedUri, Me) 'the old server's feed watch would otherwise stay until its timeout
                    End If
                    Dim fu As Uri = Nothing
                    Dim newest As Nullable(Of DateTimeOffset)
                    SyncLock m_Lock
                        If m_Watches IsNot Nothing AndAlso m_Ops.FeedUri IsNot Nothing AndAlso Not m_FeedPlaced AndAlso Not m_Refused Then fu = m_Ops.FeedUri
                        newest = Me.Newest()
                    End SyncLock
                    ' The feed filter starts from the newest buffered or answered timestamp.
                    ' Placing it sets AwaitFirst, so its first answer triggers one catch-up query.
                    If fu IsNot Nothing AndAlso m_Watches.SetFeed(fu, ObixHistory.FeedFilter(newest), Me) Then
                        SyncLock m_Lock
                            m_FeedPlaced = True
                            m_AwaitFirst = True
                        End SyncLock
                    End If
                    Dim qu As Uri = Nothing
                    SyncLock m_Lock
                        ' The query runs whenever no feed is placed, which covers refused and
                        ' feedless histories, and once more after each gap, reconnect or partial
                        ' read. Newest is read again because feed answers may have arrived since
                        ' the feed was placed.
                        If Not m_FeedPlaced OrElse m_CatchUp Then
                            qu = m_Ops.QueryUri
                            newest = Me.Newest()
                            m_CatchUp = False
                        End If
                    End SyncLock
                    Dim [partial] As Boolean
                    If qu IsNot Nothing Then
                        Dim rr As ObixHistoryQueryResult
                        ' A thrown query, including a cancellation, leaves CatchUp set, so the
                        ' same span is walked on the next call.
                        Try
                            rr = Await history.QueryAtAsync(qu, newest, Nothing, 5000, ct).ConfigureAwait(False)
                        Catch
                            SyncLock m_Lock
                                m_CatchUp = True 're-walk on the next read
                            End SyncLock
                            Throw
                        End Try
                        SyncLock m_Lock
                            If rr.Failure IsNot Nothing Then
                                m_CatchUp = True
                                Return New ObixHistoryTailResult With {.Failure = $"the history query failed, {rr.Failure}"}
                            Else
                                Take(rr.Records)
                                m_Skipped += rr.Skipped
                                If Not rr.Complete Then
                                    [partial] = True
                                    m_CatchUp = True 'the rest of the span on the next read
                                End If
                            End If
                        End SyncLock
                    End If
                    SyncLock m_Lock
                        ' Lost and Skipped count only since the last answer and are reset below.
                        Dim res As New ObixHistoryTailResult With {.Lost = m_Lost, .Skipped = m_Skipped, .More = [partial]}
                        res.Path = If(m_FeedPlaced, "feed", "query")
                        res.Records.AddRange(m_Buffer.Values)
                        ' The watermark moves to the newest record handed out, so feed or query
                        ' rows at or before it never repeat in a later answer.
                        If m_Buffer.Count > 0 Then m_Mark = m_Buffer.Keys(m_Buffer.Count - 1)
                        m_Buffer.Clear()
                        m_Lost = 0
                        m_Skipped = 0
                        Return res
                    End SyncLock
                Finally
                    m_Gate.Release()
                End Try
            End Function

        End Class

        ''' <summary>Tails one call on the named history. A first call opens the tail, and a tail
        ''' whose first read failed ends at once.</summary>
        Friend Async Function TakeAsync(ByVal href As String, ByVal history As ObixHistory, ByVal watches As ObixWatchManager, ByVal ct As CancellationToken) As Task(Of ObixHistoryTailResult)
            ArgumentNullException.ThrowIfNull(href, NameOf(href))
            ' Keys are trimmed and compared ordinally, so case matters but surrounding spaces do
            ' not.
            Dim h = href.Trim()
            Dim ta As Tail = Nothing
            SyncLock m_Lock
                Dim tailed = m_Tails.TryGetValue(h, ta)
                ' An existing tail's idle time restarts even when the server is offline, so
                ' offline calls keep it alive.
                If tailed Then ta.LastCall = m_Clock.Invoke()
                ' An offline call never creates a tail.
                If history Is Nothing Then Return New ObixHistoryTailResult With {.Failure = "the server is offline"}
                If Not tailed Then
                    If m_Tails.Count >= MaxTails Then Return New ObixHistoryTailResult With {.Failure = $"this interface has {MaxTails.ToString(CultureInfo.InvariantCulture)} history tails already; a tail ends {(IdleMs \ 1000).ToString(CultureInfo.InvariantCulture)} seconds after its last call"}
                    ta = New Tail(h, m_Warn)
                    m_Tails.Add(h, ta)
                End If
                ' Sweep skips any tail with Busy above zero.
                ta.Busy += 1 'a tail in use never ends underneath the call
                ta.LastCall = m_Clock.Invoke()
            End SyncLock
            Dim res As ObixHistoryTailResult = Nothing
            Try
                res = Await ta.TakeAsync(history, watches, ct).ConfigureAwait(False)
                Return res
            Finally
                SyncLock m_Lock
                    ta.Busy -= 1
                    ta.LastCall = m_Clock.Invoke()
                    If ta.Busy = 0 Then 'a tail that never opened on a connection ends here
                        ' res is Nothing when the inner call threw. A tail that failed before its
                        ' first open is dropped. An opened tail stays and is left to Sweep.
                        If (res Is Nothing OrElse res.Failure IsNot Nothing) AndAlso Not ta.Opened Then
                            Dim t As Tail = Nothing
                            ' Only this instance is removed, in case the key now maps to another
                            ' tail.
                            If m_Tails.TryGetValue(h, t) AndAlso t Is ta Then m_Tails.Remove(h)
                        End If
                    End If
                End SyncLock
            End Try
        End Function

        ''' <summary>Drops the tails idle past <see cref="IdleMs"/> as of now and ends them outside
        ''' the lock.</summary>
        Friend Sub Sweep()
            Dim now As Long
            Dim idle As List(Of Tail)
            SyncLock m_Lock
                If m_Tails.Count = 0 Then Return
                now = m_Clock.Invoke()
                ' The idle tails are listed first, because removing from the dictionary while
                ' enumerating it would throw. With LastCall at 1000 a tail is idle once the clock
                ' reaches 61000.
                idle = m_Tails.Values.Where(Function(t) t.Busy = 0 AndAlso now - t.LastCall >= IdleMs).ToList()
                For Each t In idle
                    m_Tails.Remove(t.Href)
                Next
            End SyncLock
            ' Finish removes feed watches and runs outside the lock.
            For Each t In idle
                t.Finish()
            Next
        End Sub

    End Class

End Namespace
