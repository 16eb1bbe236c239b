Option Strict On
Option Explicit On

Imports System.Threading
Imports System.Threading.Tasks

Imports ZalreZo.oBIXCore

Namespace oBIXServer

  ''' <summary>An active oBIX watch, listing object hrefs for change notifications.</summary>
  Friend NotInheritable Class ObixServerWatch

    ''' <remarks>
    ''' An oBIX watch is a list of object hrefs with a lease. Each object can be added to or removed
    ''' from the list by means of an href, and the watch is kept alive by renewing its lease.
    ''' </remarks>
    Sub New(id As String, owner As String, version As ObixVersion, lease As TimeSpan,
            tags As ObixServerWatchTags, counters As ObixServerWatchCounters,
            Optional session As ObixServerWsContext = Nothing)
      ArgumentNullException.ThrowIfNull(counters)
      _Id = id
      _Owner = owner
      _Version = version
      Me.Lease = lease
      _Tags = tags
      _Counters = counters
      _Session = session
      If (tags IsNot Nothing) Then AddHandler tags.Changed, AddressOf MarkChanged
    End Sub

    ''' <summary>The watch's unique-ID, as string, used to find it in storage.</summary>
    Friend ReadOnly Property Id As String
    ''' <summary>The watch's owner, to which all its items and data belongs.</summary>
    Friend ReadOnly Property Owner As String
    ''' <summary>The oBIX version used for a pushed watch's updates.</summary>
    Friend ReadOnly Property Version As ObixVersion
    ''' <summary>The WebSocket used to push out a watch's updates, if pushed.</summary>
    Friend ReadOnly Property Session As ObixServerWsContext

#Region "Update pushing"

    ''' <summary>The pusher of updates into a pushed watch.</summary>
    ''' <remarks>
    ''' A watch that is pushed will send updates to its session's WebSocket upon changes, and on a
    ''' timer.
    ''' </remarks>
    Friend Property Pusher As ObixServerWatchPush
    ''' <summary>True if the watch is pushing updates to a WebSocket.</summary>
    ''' <remarks>Pushed watches never expire.</remarks>
    Friend ReadOnly Property Pushed As Boolean
      Get
        Return (Me.Session IsNot Nothing)
      End Get
    End Property

    ''' <summary>The lapse of time to wait before pushing on changes, to aggregate them.</summary>
    Friend Property BufferDelay As TimeSpan
      Get
        ' Interlocked keeps 64-bit reads and writes whole across threads, even on 32-bit
        ' platforms.
        Return TimeSpan.FromTicks(Interlocked.Read(m_BufferDelayTicks))
      End Get
      Set(value As TimeSpan)
        Interlocked.Exchange(m_BufferDelayTicks, value.Ticks)
      End Set
    End Property
    ''' <summary>The ticks of the watch's buffer delay.</summary>
    Private m_BufferDelayTicks As Long

    ''' <summary>The lapse of time for which a watch will live, unless renewed.</summary>
    Friend Property Lease As TimeSpan
      Get
        Return TimeSpan.FromTicks(Interlocked.Read(m_LeaseTicks))
      End Get
      Set(value As TimeSpan)
        Interlocked.Exchange(m_LeaseTicks, value.Ticks)
      End Set
    End Property
    ''' <summary>The ticks of the watch's lease.</summary>
    Private m_LeaseTicks As Long

    ''' <summary>The time of the day at which the watch will expire, if not renewed before.</summary>
    Friend ReadOnly Property Expires As TimeSpan
      Get
        Return TimeSpan.FromTicks(Interlocked.Read(m_ExpiresTicks))
      End Get
    End Property
    ''' <summary>Ticks of the time of the day at which the watch will expire</summary>
    Private m_ExpiresTicks As Long
    ''' <summary>Renews the watch's lease so that it expires after Lease, from now.</summary>
    Friend Sub Renew(now As TimeSpan)
      ' For example, now 10:00 with a 5-minute lease expires at 10:05. A time of day past midnight
      ' is not wrapped here.
      Interlocked.Exchange(m_ExpiresTicks, (now + Me.Lease).Ticks)
    End Sub
    ''' <summary>Tells if the watch has expired at the time of the day Now, or it has not.</summary>
    Friend Function ExpiredAt(now As TimeSpan) As Boolean
      ' Pushed watches never expire whatever Expires holds. Expires is zero until the first Renew,
      ' so an unrenewed pulled watch counts as expired at any time of day.
      Return (Not Me.Pushed AndAlso now >= Me.Expires)
    End Function

    ''' <summary>True after the watch has been disposed and may not be used anymore.</summary>
    Friend ReadOnly Property Disposed As Boolean
      Get
        Return Volatile.Read(m_Disposed) <> 0
      End Get
    End Property
    ''' <summary>Marks the watch as Disposed.</summary>
    ''' <remarks>True if this call marked it as disposed, false if it already was.</remarks>
    Friend Function MarkDisposed() As Boolean
      ' Only one caller ever gets True, so disposal work can run once.
      Return (Interlocked.Exchange(m_Disposed, 1) = 0)
    End Function
    ''' <summary>Zero if the watch is active, one if it has been disposed and may not be used.</summary>
    Private m_Disposed As Integer

    ''' <summary>The module that stores the watch's information.</summary>
    Friend ReadOnly Property Tags As ObixServerWatchTags
    ''' <summary>The module that keeps track of the watch's statistics.</summary>
    Friend ReadOnly Property Counters As ObixServerWatchCounters

#End Region

#Region "Watch items and updates"

    Friend ReadOnly Property Lock As New Object

    ''' <summary>
    ''' The maximum number of changes to a watch object that can be unpulled before oldest are lost.
    ''' </summary>
    Friend Property MaxBuffered As Integer = 1000


    ''' <summary>Looks for an item in the watch from its href.</summary>
    ''' <returns>The found item or, if not present in the watch, Nothing.</returns>
    Friend Function ItemOf(href As String) As ObixServerWatchItem
      Dim item As ObixServerWatchItem = Nothing
      ' A Nothing href returns Nothing, where the dictionary itself would throw.
      Return If(href IsNot Nothing AndAlso m_ByHref.TryGetValue(href, item), item, Nothing)
    End Function

    ''' <summary>The list of items watched in the watch.</summary>
    Friend ReadOnly Property Items As IReadOnlyList(Of ObixServerWatchItem)
      Get
        ' This is the live list, which AddItems and RemoveItems change under m_ChangeLock.
        Return m_Items
      End Get
    End Property
    Private ReadOnly m_Items As New List(Of ObixServerWatchItem)
    Private ReadOnly m_ByHref As New Dictionary(Of String, ObixServerWatchItem)(StringComparer.Ordinal)
    Private ReadOnly m_ChangeLock As New Object

    ''' <summary>Adds a list of items to the watch.</summary>
    Friend Sub AddItems(items As IEnumerable(Of ObixServerWatchItem))
      ArgumentNullException.ThrowIfNull(items)
      SyncLock (m_ChangeLock)
        For Each item In items
          ' A duplicate href throws, and items added before it in this call remain in the watch.
          m_ByHref.Add(item.Href, item)
          m_Items.Add(item)
          ' Distinct keeps an item listed once per name, so one changed name bumps that item's
          ' Changes only once.
          For Each name In item.Names.Distinct(StringComparer.Ordinal)
            Dim byname As List(Of ObixServerWatchItem) = Nothing
            If (Not m_ByName.TryGetValue(name, byname)) Then
              byname = New List(Of ObixServerWatchItem)
              m_ByName.Add(name, byname)
            End If
            byname.Add(item)
          Next
        Next
      End SyncLock
    End Sub
    ''' <summary>Removes a list of items from the watch.</summary>
    Friend Sub RemoveItems(hrefs As ISet(Of String))
      ArgumentNullException.ThrowIfNull(hrefs)
      Dim released As Long = 0
      SyncLock (m_ChangeLock)
        For Each href In hrefs
          Dim found As ObixServerWatchItem = Nothing
          If (m_ByHref.TryGetValue(href, found)) Then
            m_ByHref.Remove(href)
            ' Pending changes of removed items are not lost silently: they are counted as
            ' coalesced once outside the lock.
            released += found.Changes : Me.Unpend(found)
            For Each name In found.Names.Distinct(StringComparer.Ordinal)
              Dim byname As List(Of ObixServerWatchItem) = Nothing
              If (m_ByName.TryGetValue(name, byname)) Then
                byname.Remove(found)
                If (byname.Count = 0) Then m_ByName.Remove(name)
              End If
            Next
          End If
        Next
        ' Hrefs not in the watch are ignored here as in the loop above.
        m_Items.RemoveAll(Function(item) hrefs.Contains(item.Href))
      End SyncLock
      Me.AddCoalesced(released)
    End Sub
    Private ReadOnly m_ByName As New Dictionary(Of String, List(Of ObixServerWatchItem))(StringComparer.Ordinal)

    ''' <summary>Marks a list of tag names as changed.</summary>
    ''' <remarks>
    ''' This method updates items belonging to this watch, increasing their Changes, and signals
    ''' the pusher, if any.
    ''' </remarks>
    Friend Sub MarkChanged(names As IReadOnlyList(Of String))
      If (names Is Nothing) Then Return
      Dim total As Long = 0, count As Long = 0, dropped As Long = 0
      SyncLock (m_ChangeLock)
        ' Checked under the lock, so no change is pended once disposal is marked.
        If (Me.Disposed) Then Return
        For Each name In names
          Dim watching As List(Of ObixServerWatchItem) = Nothing
          If (name IsNot Nothing AndAlso m_ByName.TryGetValue(name, watching)) Then
            total += 1 '                     Count every name in the watch
            For Each item In watching
              dropped += Me.Pend(item, 1) '  Pend if absent, and increase
              count += 1 '                   Count every item changed
            Next
          End If
        Next
      End SyncLock
      ' Statistics and the pusher are signaled outside the lock to keep it short.
      Me.Counters.AddIn(total, count) '      Update statistics of these changes
      Me.Counters.AddDropped(dropped) '      Update statistics of these lost
      If (count > 0) Then Me.Pusher?.Changed() ' Try to push updates now
    End Sub
    ''' <summary>
    ''' Each item holds its own node here, so unpending it removes it in constant time.
    ''' </summary>
    Private ReadOnly m_Pending As New LinkedList(Of ObixServerWatchItem) ' Changes sorted from older

    ''' <summary>Tells whether the watch has any Location Feed inside.</summary>
    Friend ReadOnly Property HoldsFeeds As Boolean
      Get
        SyncLock (m_ChangeLock)
          Return m_Items.Any(Function(item) item.IsFeed)
        End SyncLock
      End Get
    End Property

    ''' <summary>Grabs all changes or all those with no data since the last call.</summary>
    ''' <remarks>Each pair holds an item and its number of changes pending.</remarks>
    Friend Function TakeChanges(all As Boolean) As IReadOnlyList(Of KeyValuePair(Of ObixServerWatchItem, Integer))
      Dim result As New List(Of KeyValuePair(Of ObixServerWatchItem, Integer))
      SyncLock (m_ChangeLock)
        For Each item In m_Items
          If (all OrElse item.Changes > 0) Then
            result.Add(New KeyValuePair(Of ObixServerWatchItem, Integer)(item, item.Changes))
            ' Unpend zeroes Changes, so the next call without all skips this item until it changes
            ' again. With all, items with no changes are returned with 0.
            Me.Unpend(item) ' Do not pend again what has just been grabbed
          End If
        Next
      End SyncLock
      Return result
    End Function

    ''' <summary>Marks an item to be sent again to the watch.</summary>
    Friend Sub MarkAgain(item As ObixServerWatchItem, changes As Integer)
      ArgumentNullException.ThrowIfNull(item)
      Dim count = Math.Max(1, changes)
      Dim dropped As Long
      SyncLock (m_ChangeLock) : dropped = Me.Pend(item, count) : End SyncLock
      ' The buffered statistic grows only by the forced minimum of one. For example, changes 0
      ' makes count 1 and adds 1, while changes 5 adds 0.
      Me.Counters.AddBuffered(count - Math.Max(0, changes))
      Me.Counters.AddDropped(dropped)
    End Sub

    Friend ReadOnly Property Coalesced As Long
      Get
        Return Interlocked.Read(m_Coalesced)
      End Get
    End Property
    Private m_Coalesced As Long

#Region "Pending Items"

    ''' <summary>Adds an item as change-pending, dropping the oldest one of a full pushed watch.</summary>
    Private Function Pend(item As ObixServerWatchItem, count As Integer) As Long
      Dim dropped As Long = 0
      ' An item already pending keeps its place in the queue and only its Changes grow, so the
      ' queue stays ordered by each item's first unpulled change.
      If (item.PendingNode Is Nothing) Then
        ' Only pushed watches are capped: pulled watches keep every pending item. The Count > 0
        ' test keeps First from being Nothing when MaxBuffered is zero or negative. With
        ' MaxBuffered 1000 and 1000 items pending, a newly changed item evicts the oldest, and
        ' that item's Changes are reported as dropped.
        If (Me.Pushed AndAlso m_Pending.Count > 0 AndAlso m_Pending.Count >= Me.MaxBuffered) Then
          Dim oldest = m_Pending.First.Value
          dropped = oldest.Changes : Me.Unpend(oldest)
        End If
        item.PendingNode = m_Pending.AddLast(item)
      End If
      item.Changes += count
      Return dropped
    End Function

    ''' <summary>Removes an item as a change-pending.</summary>
    Private Sub Unpend(item As ObixServerWatchItem)
      item.Changes = 0
      If (item.PendingNode IsNot Nothing) Then
        m_Pending.Remove(item.PendingNode)
        item.PendingNode = Nothing
      End If
    End Sub

    ''' <summary>Releases all pending changes of the watch, counting them as coalesced.</summary>
    Friend Sub LetGoPending()
      Dim released As Long = 0
      SyncLock (m_ChangeLock)
        For Each item In m_Items
          released += item.Changes : Me.Unpend(item)
        Next
      End SyncLock
      Me.AddCoalesced(released)
    End Sub

    ''' <summary>Adds some coalesced changes.</summary>
    ''' <param name="count">The number of coalesced changes.</param>
    Friend Sub AddCoalesced(count As Long)
      If (count > 0) Then
        Interlocked.Add(m_Coalesced, count)
        Me.Counters.AddCoalesced(count)
      End If
    End Sub

#End Region

#End Region

  End Class

#Region "Auxiliary structures"

  ''' <summary>A daemon responsible for feeding and pushing out watch updates of a pushed watch.</summary>
  Friend NotInheritable Class ObixServerWatchPush
    Sub New(watch As ObixServerWatch, engine As ObixServerEngine)
      ArgumentNullException.ThrowIfNull(watch)
      ArgumentNullException.ThrowIfNull(engine)
      m_Watch = watch : m_Engine = engine
      ' Due time and period of -1 create the timer disabled, until Changed arms it.
      m_Delay = New Threading.Timer(AddressOf DelayPassed, Nothing, -1, -1)
      m_Feeds = New Threading.Timer(AddressOf FeedsDue, Nothing, FeedPeriod, FeedPeriod)
    End Sub
    Private ReadOnly m_Watch As ObixServerWatch
    Private ReadOnly m_Engine As ObixServerEngine

    ''' <summary>The period at which feeds are fed.</summary>
    Friend Shared ReadOnly FeedPeriod As TimeSpan = TimeSpan.FromSeconds(1)

    ''' <summary>Sets the watch to be pushed a bit after having been signaled for changes.</summary>
    Friend Sub Changed()
      ' Only the first change after a push arms the delay timer. Later changes within BufferDelay
      ' join the same push instead of restarting the delay.
      If (Not Me.Stopped AndAlso Interlocked.CompareExchange(m_Due, 1, 0) = 0) Then
        ' Stop may dispose the timer between the Stopped check and this call.
        Try : m_Delay.Change(m_Watch.BufferDelay, Timeout.InfiniteTimeSpan)
        Catch ex As ObjectDisposedException : End Try
      End If
    End Sub
    Private m_Due As Integer


    Private Sub DelayPassed(state As Object)
      ' m_Due is cleared before pushing, so changes that arrive while the update is being built
      ' arm another push rather than being left unsent.
      Interlocked.Exchange(m_Due, 0) : Me.PushAsync(False)
    End Sub
    Private Sub FeedsDue(state As Object)
      ' The feed timer fires every FeedPeriod whatever happens. m_Reading skips ticks while a feed
      ' push is still running, and the continuation clears it even if the push faulted.
      If (Interlocked.CompareExchange(m_Reading, 1, 0) = 0) Then
        Me.PushAsync(True).ContinueWith(
          Sub(t) Interlocked.Exchange(m_Reading, 0), TaskScheduler.Default)
      End If
    End Sub
    ''' <remarks>One reading at the time. Defer a next try while the last period's reading ends.</remarks>
    Private m_Reading As Integer

    Friend Sub [Stop]()
      If (Interlocked.Exchange(m_Stopped, 1) = 0) Then
        ' The exchange makes a second Stop do nothing.
        m_Delay.Dispose() : m_Feeds.Dispose()
      End If
    End Sub
    Private ReadOnly Property Stopped As Boolean
      Get
        Return Volatile.Read(m_Stopped) <> 0
      End Get
    End Property
    Private m_Stopped As Integer

    Private ReadOnly m_Delay As Threading.Timer, m_Feeds As Threading.Timer
    Private ReadOnly m_Sending As New SemaphoreSlim(1, 1)

    Friend Async Function PushAsync(feeds As Boolean) As Task
      Dim doc As Byte() = Nothing, items As Long = 0
      Dim sending As Task(Of Boolean) = Nothing
      ' Updates are built and handed to push one at a time, so sends start in build order. The
      ' turn is released before awaiting the send, so the next update can be built while this one
      ' is sent.
      Await m_Sending.WaitAsync().ConfigureAwait(False)
      Try
        Try
          '   If stopped, cancel
          If (Me.Stopped) Then Return
          '   If this is a feed push yet there are no feeds, cancel
          If (feeds AndAlso Not m_Watch.HoldsFeeds) Then Return
          '   Build the Update document, if nothing, cancel
          Dim session = m_Watch.Session
          Dim push = session.Push
          ' Without a push delegate the session cannot send, so nothing is built.
          If (push Is Nothing) Then Return
          ' A session with no Auth is authenticated by a new ObixServerAuth, and anonymity is
          ' allowed only as the engine allows it.
          Dim user = (If(session.Auth, New ObixServerAuth)).Authenticate(
                      session.Authorization, m_Engine.AllowAnonymous, m_Engine)
          If (user Is Nothing) Then Return
          doc = ObixServerWatches.UpdateOf(m_Watch, user, feeds, m_Engine, items)
          If (doc Is Nothing) Then Return
          If (m_Engine.LogTransactions) Then m_Engine.LogTransaction(
                                             "WebSocket Update, " & ObixServerDiagnostics.BodyText(doc))
          '   Send it asynchronously
          sending = push(doc)
        Catch ex As Exception
          m_Engine.LogError("A pushed watch's Update could not be sent: " & ex.Message)
        End Try
      Finally
        '   Release the turn
        m_Sending.Release()
      End Try
      If (doc Is Nothing) Then m_Watch.Counters.AddSent(items) : Return
      '   Finish sending
      Dim sent As Boolean = False
      Try
        ' sending is Nothing when push threw after the document was built, so those items count as
        ' dropped.
        If (sending IsNot Nothing) Then sent = Await sending.ConfigureAwait(False)
      Catch ex As Exception
        m_Engine.LogError("A pushed watch's Update could not be sent: " & ex.Message)
      End Try
      If (sent) Then m_Watch.Counters.AddSent(items) : m_Watch.Counters.Answered(doc.Length)
      ' Items of an update that was not sent are counted as dropped, since they were already taken
      ' from the watch.
      If (Not sent) Then m_Watch.Counters.AddDropped(items)
    End Function

  End Class

#End Region

End Namespace
