' Keeps one rate's tag list and its latest qualities, and polls that list on a background loop.
' AddTag, RemoveTag, the properties and PollOnce all share _tagsLock, which guards both _tags and
' _qualities. StartPolling runs PollLoop on the thread pool with a fresh cancellation token. Each
' cycle PollLoop calls PollOnce, which copies the tag list, reads it through the engine, swaps in
' a new quality map and then raises events. SetPollSemaphore passes a shared semaphore to the
' engine, and SetThrottleState and ClearThrottleState save and restore the polling rate around a
' throttle.
Imports System.Threading

''' <summary>
''' The tags polled at one rate on one channel. A background loop reads them all through its own
''' BulkReadEngine once per polling period and raises the batch, the quality changes and a quality
''' summary. Each poll reports to the channel whether the controller answered.
''' </summary>
Public Class PollingGroup
    Implements IPollingGroup

    Public Event TagValuesBatchUpdated As IPollingGroup.TagValuesBatchUpdatedEventHandler Implements IPollingGroup.TagValuesBatchUpdated
    Public Event TagQualityChanged As IPollingGroup.TagQualityChangedEventHandler Implements IPollingGroup.TagQualityChanged
    Public Event BatchQualitySummary As IPollingGroup.BatchQualitySummaryEventHandler Implements IPollingGroup.BatchQualitySummary
    Public Event Info As IPollingGroup.InfoEventHandler Implements IPollingGroup.Info
    Public Event Debug As IPollingGroup.DebugEventHandler Implements IPollingGroup.Debug
    Public Event Warning As IPollingGroup.WarningEventHandler Implements IPollingGroup.Warning
    Public Event [Error] As IPollingGroup.ErrorEventHandler Implements IPollingGroup.Error

    Private ReadOnly _channel As PlcChannel
    Private ReadOnly _engine As BulkReadEngine
    Private ReadOnly _tags As New List(Of TagRequest)()
    Private ReadOnly _tagsLock As New Object()
    ''' <summary>
    ''' Replaced as a whole on each poll rather than edited in place, so it only holds tags from the
    ''' last poll; a tag added since then counts in TotalTags but in no quality count.
    ''' </summary>
    Private _qualities As New Dictionary(Of String, TagQuality)(StringComparer.OrdinalIgnoreCase)
    Private _pollingRate As Integer
    ''' <summary>
    ''' Only meaningful while _hasThrottleState is True.
    ''' </summary>
    Private _originalRate As Integer
    Private _hasThrottleState As Boolean
    Private _cts As CancellationTokenSource
    Private _pollTask As Task
    Private _pollSemaphore As SemaphoreSlim
    ''' <summary>
    ''' Stays MinValue until the first poll that has at least one tag finishes.
    ''' </summary>
    Private _lastPollTime As DateTime = DateTime.MinValue
    Private _lastResponseMs As Double
    Private _lastNetworkMs As Double
    Private _tagsPerSecond As Double
    ''' <summary>
    ''' Starts True, so the group counts as healthy before its first poll.
    ''' </summary>
    Private _connectionHealthy As Boolean = True

    Public Property InfoEventsEnabled As Boolean = True

    Public Sub New(pollingRate As Integer, channel As PlcChannel)
        _pollingRate = pollingRate
        _channel = channel
        ' The channel may be Nothing; the engine then gets a default config, TestConnection
        ' returns False and no health is reported.
        _engine = New BulkReadEngine(If(channel?.ConnectionConfig, New PlcConnectionConfig()))
        AddHandler _engine.Warning, Sub(m) RaiseEvent Warning(m)
        AddHandler _engine.Error, Sub(m, ex) RaiseEvent [Error](m, ex)
        AddHandler _engine.Debug, Sub(m) RaiseEvent Debug(m)
        ' Info goes through RaiseInfo, so turning off InfoEventsEnabled also silences the engine's
        ' info messages, while warnings, errors and debug messages are always forwarded.
        AddHandler _engine.Info, Sub(m) RaiseInfo(m)
    End Sub

    Public ReadOnly Property BulkReadEngine As BulkReadEngine
        Get
            Return _engine
        End Get
    End Property

    Public ReadOnly Property PollingRate As Integer Implements IPollingGroup.PollingRate
        Get
            Return _pollingRate
        End Get
    End Property

    Public ReadOnly Property TagCount As Integer Implements IPollingGroup.TagCount
        Get
            SyncLock _tagsLock
                Return _tags.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>A copy of the group's tag requests.</summary>
    Public ReadOnly Property Tags As List(Of TagRequest)
        Get
            SyncLock _tagsLock
                ' A new list lets callers and PollOnce loop over it without holding the lock,
                ' though the TagRequest objects in it are the same ones the group holds.
                Return _tags.ToList()
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property LastPollTime As DateTime Implements IPollingGroup.LastPollTime
        Get
            Return _lastPollTime
        End Get
    End Property

    Public ReadOnly Property TagsPerSecond As Double Implements IPollingGroup.TagsPerSecond
        Get
            Return _tagsPerSecond
        End Get
    End Property

    Public ReadOnly Property IsRunning As Boolean Implements IPollingGroup.IsRunning
        Get
            ' False before the first start and once the loop has exited.
            Return _pollTask IsNot Nothing AndAlso Not _pollTask.IsCompleted
        End Get
    End Property

    ''' <summary>False while the last poll got no Good value back.</summary>
    Public ReadOnly Property ConnectionHealthy As Boolean
        Get
            Return _connectionHealthy
        End Get
    End Property

    Public ReadOnly Property GoodTagCount As Integer Implements IPollingGroup.GoodTagCount
        Get
            Return CountQuality(TagQuality.Good)
        End Get
    End Property

    Public ReadOnly Property QuarantinedTagCount As Integer Implements IPollingGroup.QuarantinedTagCount
        Get
            Return CountQuality(TagQuality.Bad)
        End Get
    End Property

    Public ReadOnly Property QualitySuccessRate As Double Implements IPollingGroup.QualitySuccessRate
        Get
            Return GetQualityStatistics().SuccessRate
        End Get
    End Property

    Public ReadOnly Property HasThrottleState As Boolean
        Get
            Return _hasThrottleState
        End Get
    End Property

    Private Function CountQuality(quality As TagQuality) As Integer
        SyncLock _tagsLock
            Return _qualities.Values.Where(Function(q) q = quality).Count()
        End SyncLock
    End Function

    Public Function GetQualityStatistics() As QualityStatistics Implements IPollingGroup.GetQualityStatistics
        SyncLock _tagsLock
            Return New QualityStatistics With {
                .Timestamp = DateTime.UtcNow,
                .TotalTags = _tags.Count,
                .GoodQualityTags = _qualities.Values.Where(Function(q) q = TagQuality.Good).Count(),
                .BadQualityTags = _qualities.Values.Where(Function(q) q = TagQuality.Bad).Count(),
                .UncertainQualityTags = _qualities.Values.Where(Function(q) q = TagQuality.Uncertain).Count(),
                .QuarantinedTags = 0
            }
        End SyncLock
    End Function

    Public Function GetTagsByQuality(quality As TagQuality) As List(Of String) Implements IPollingGroup.GetTagsByQuality
        SyncLock _tagsLock
            Return _qualities.Where(Function(kvp) kvp.Value = quality).Select(Function(kvp) kvp.Key).ToList()
        End SyncLock
    End Function

    ''' <summary>Response time of the last poll in milliseconds.</summary>
    Public Function GetLastResponseTime() As Double
        Return _lastResponseMs
    End Function

    ''' <summary>Native-read time of the last poll in milliseconds.</summary>
    Friend ReadOnly Property LastNetworkResponseMs As Double
        Get
            Return _lastNetworkMs
        End Get
    End Property

    ''' <summary>The stored request for a tag of this group, or Nothing.</summary>
    Public Function GetTagInfo(tagName As String) As TagRequest
        SyncLock _tagsLock
            Return _tags.FirstOrDefault(Function(t) String.Equals(t.TagName, tagName, StringComparison.OrdinalIgnoreCase))
        End SyncLock
    End Function

    ''' <summary>Adds a tag; False when the group already holds a tag of that name.</summary>
    Public Function AddTag(tagRequest As TagRequest) As Task(Of Boolean) Implements IPollingGroup.AddTag
        If tagRequest Is Nothing OrElse String.IsNullOrWhiteSpace(tagRequest.TagName) Then Return Task.FromResult(False)
        SyncLock _tagsLock
            ' The duplicate test ignores case, matching the comparer of _qualities.
            If _tags.Any(Function(t) String.Equals(t.TagName, tagRequest.TagName, StringComparison.OrdinalIgnoreCase)) Then Return Task.FromResult(False)
            _tags.Add(tagRequest)
        End SyncLock
        RaiseInfo($"Added {tagRequest.TagName} to group {_pollingRate}ms")
        Return Task.FromResult(True)
    End Function

    Public Function RemoveTag(tagName As String) As Task(Of Boolean) Implements IPollingGroup.RemoveTag
        SyncLock _tagsLock
            ' RemoveAll drops every entry whose name differs only in case, and the dictionary's
            ' comparer makes the quality removal case-insensitive too.
            Dim removed = _tags.RemoveAll(Function(t) String.Equals(t.TagName, tagName, StringComparison.OrdinalIgnoreCase)) > 0
            _qualities.Remove(tagName)
            Return Task.FromResult(removed)
        End SyncLock
    End Function

    Public Sub ClearAllTags()
        SyncLock _tagsLock
            _tags.Clear()
            _qualities.Clear()
        End SyncLock
    End Sub

    Public Sub SetPollSemaphore(semaphore As SemaphoreSlim)
        _pollSemaphore = semaphore
        _engine.SetChannelSemaphore(semaphore)
    End Sub

    ''' <summary>Changes the polling period; the next cycle waits the new period.</summary>
    Public Sub UpdatePollingRateLive(newRate As Integer)
        ' Zero or negative rates are ignored; PollLoop reads _pollingRate on every cycle, so the
        ' change takes effect on the next wait.
        If newRate > 0 Then _pollingRate = newRate
    End Sub

    ''' <summary>Records the rate to go back to when throttling ends.</summary>
    Public Sub SetThrottleState(originalRate As Integer, throttledRate As Integer)
        ' Only the rate to restore is recorded; this call does not change the current polling
        ' period.
        _originalRate = originalRate
        _hasThrottleState = True
    End Sub

    ''' <summary>Ends throttling and restores the rate recorded by SetThrottleState.</summary>
    Public Sub ClearThrottleState()
        ' A second call without a new SetThrottleState does nothing, and a recorded rate of zero
        ' or less leaves the rate unchanged.
        If _hasThrottleState Then
            _hasThrottleState = False
            UpdatePollingRateLive(_originalRate)
        End If
    End Sub

    Public Function StartPolling() As Task Implements IPollingGroup.StartPolling
        ' A second call while the loop runs starts nothing; each start gets a new token source, so
        ' a token cancelled by StopPolling is never reused.
        If Not IsRunning Then
            _cts = New CancellationTokenSource()
            Dim token = _cts.Token
            ' The loop runs on the thread pool and the returned task completes at once, not when
            ' polling ends.
            _pollTask = Task.Run(Function() PollLoop(token))
            RaiseInfo($"Polling started for group {_pollingRate}ms")
        End If
        Return Task.CompletedTask
    End Function

    Public Async Function StopPolling() As Task Implements IPollingGroup.StopPolling
        Dim running = _pollTask
        If running Is Nothing Then Return
        ' The token only reaches the delay, so a poll in progress runs to completion before the
        ' awaited task ends.
        _cts?.Cancel()
        Try
            Await running.ConfigureAwait(False)
        Catch ex As OperationCanceledException
        End Try
        _pollTask = Nothing
        RaiseInfo($"Polling stopped for group {_pollingRate}ms")
    End Function

    Public Function TestConnection() As Task(Of Boolean) Implements IPollingGroup.TestConnection
        If _channel Is Nothing Then Return Task.FromResult(False)
        Return _channel.TestConnection()
    End Function

    Private Async Function PollLoop(token As CancellationToken) As Task
        While Not token.IsCancellationRequested
            Dim cycle = Stopwatch.StartNew()
            Try
                Await PollOnce().ConfigureAwait(False)
            Catch ex As Exception
                RaiseEvent [Error]($"Poll of group {_pollingRate}ms failed: {ex.Message}", ex)
            End Try
            ' For example, at 500 ms with a 120 ms poll the wait is 380 ms; a 700 ms poll gives
            ' -200, clamped to 1 ms, so late cycles run back to back without catching up.
            Dim wait = _pollingRate - CInt(cycle.ElapsedMilliseconds)
            Try
                ' A cancel during the delay exits here; one made during the poll is caught by the
                ' While test.
                Await Task.Delay(Math.Max(1, wait), token).ConfigureAwait(False)
            Catch ex As OperationCanceledException
                Exit While
            End Try
        End While
    End Function

    ''' <summary>One read of every tag of the group, then the events for it.</summary>
    Private Async Function PollOnce() As Task
        ' The copy lets the read run without holding the lock, so AddTag and RemoveTag are not
        ' blocked during it.
        Dim snapshot = Tags
        ' An empty group does no read, raises no events and leaves its statistics and health as
        ' they were.
        If snapshot.Count = 0 Then Return

        ' An exception here reaches PollLoop, which raises Error and keeps polling; the statistics
        ' and qualities stay as they were.
        Dim batch = Await _engine.ExecuteBulkReadsWithQuality(snapshot).ConfigureAwait(False)
        batch.PollingGroup = _pollingRate
        _lastPollTime = DateTime.UtcNow
        _lastResponseMs = batch.ResponseTimeMs
        _lastNetworkMs = batch.NetworkResponseTimeMs
        ' For example, 200 tags at 1000 ms with a 250 ms response give 200 tags/s; a 2000 ms
        ' response gives 100.
        _tagsPerSecond = snapshot.Count * 1000.0 / Math.Max(_pollingRate, batch.ResponseTimeMs)

        Dim changes As New List(Of KeyValuePair(Of String, TagQuality))
        SyncLock _tagsLock
            Dim current As New Dictionary(Of String, TagQuality)(StringComparer.OrdinalIgnoreCase)
            For Each tag In snapshot
                ' Tags removed while the read ran are left out.
                If Not _tags.Contains(tag) Then Continue For
                Dim quality As TagQuality = TagQuality.Bad
                batch.TagQualities.TryGetValue(tag.TagName, quality)
                current(tag.TagName) = quality
                If tag.LastQuality <> quality Then changes.Add(New KeyValuePair(Of String, TagQuality)(tag.TagName, quality))
                tag.UpdateQuality(quality)
            Next
            ' Tags that were not in this poll's snapshot drop out of the quality counts until the
            ' next poll.
            _qualities = current
        End SyncLock

        ' A Good value proves the controller answered; a poll where every tag failed counts as no answer.
        _connectionHealthy = batch.GoodTagCount > 0
        ' Health is reported after every poll, whether or not it changed.
        _channel?.ReportConnectionHealth(_connectionHealthy, $"PollingGroup {_pollingRate}ms")

        ' The changes were collected under the lock but are raised after it, so handlers run
        ' without holding _tagsLock; the quality changes come first, then the batch and then the
        ' summary.
        For Each change In changes
            RaiseEvent TagQualityChanged(change.Key, change.Value)
        Next
        RaiseEvent TagValuesBatchUpdated(batch)
        RaiseEvent BatchQualitySummary(New BatchQualitySummaryEventArgs(batch))
    End Function

    Private Sub RaiseInfo(message As String)
        If InfoEventsEnabled Then RaiseEvent Info(message)
    End Sub

End Class
