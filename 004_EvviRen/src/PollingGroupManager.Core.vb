Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' Construction, state, events and statistics of PollingGroupManager. The manager owns the
''' polling groups of one channel (several per rate when a rate has more tags than one group
''' takes), the admission check, the bad-tag manager that retries failed tags, and the adaptive
''' throttling engine.
''' </summary>
Partial Public Class PollingGroupManager

    Public Event Info As InfoEventHandler
    Public Event Warning As WarningEventHandler
    Public Event [Error] As ErrorEventHandler
    Public Event Debug As DebugEventHandler
    Public Event BadTagDetected As BadTagDetectedEventHandler
    Public Event BadTagRecovered As BadTagRecoveredEventHandler
    Public Event BadTagStatistics As BadTagStatisticsEventHandler
    Public Event BulkAdmissionCompleted As BulkAdmissionCompletedEventHandler
    Public Event BulkAdmissionProgress As BulkAdmissionProgressEventHandler
    Public Event BulkAdmissionStarted As BulkAdmissionStartedEventHandler
    Public Event InvalidTagsDiscarded As InvalidTagsDiscardedEventHandler
    Public Event TagsRejected As TagsRejectedEventHandler

    Private ReadOnly _channel As PlcChannel
    ''' <summary>Groups by a key given at creation; several groups may share one rate.</summary>
    Private ReadOnly _pollingGroups As New ConcurrentDictionary(Of Integer, PollingGroup)()
    Private _nextGroupKey As Integer = 0
    Private ReadOnly _qualityTracker As New TagQualityTracker()
    Private ReadOnly _badTagManager As BadTagManager
    Private ReadOnly _tagAdmissionEngine As TagAdmissionEngine
    Private ReadOnly _adaptiveThrottling As AdaptiveThrottlingEngine
    ''' <summary>First request seen for each tag, used to put a recovered tag back at its rate.</summary>
    Private ReadOnly _originalTagInfo As New ConcurrentDictionary(Of String, TagRequest)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Tags taken out on purpose; they are never moved to bad-tag recovery.</summary>
    Private ReadOnly _deletedTags As New ConcurrentDictionary(Of String, DateTime)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Failed tags waiting to be moved to the bad-tag manager (name, rate, reason).</summary>
    Private ReadOnly _pendingBadTags As New BlockingCollection(Of Tuple(Of String, Integer, String))()
    Private ReadOnly _badTagMoveQueue As New ConcurrentQueue(Of Tuple(Of String, Integer, String))()
    Private _moveProcessorRunning As Integer = 0
    Private _connectionHealthy As Boolean = True
    Private ReadOnly _optimalTagsPerGroup As Integer = 100
    Private ReadOnly _groupStartupStaggerMs As Integer = 50
    Private _disposed As Boolean = False

    Public Sub New(channel As PlcChannel)
        _channel = channel
        Dim config = If(channel?.ConnectionConfig, New PlcConnectionConfig())
        _badTagManager = New BadTagManager(config)
        AddHandler _badTagManager.TagRecovered, AddressOf OnBadTagRecovered
        AddHandler _badTagManager.RecoveryStatistics, Sub(stats) RaiseEvent BadTagStatistics(stats)
        _tagAdmissionEngine = New TagAdmissionEngine(config)
        AddHandler _tagAdmissionEngine.Progress, Sub(p, t, phase, msg) RaiseEvent BulkAdmissionProgress(p, t, phase, msg)
        AddHandler _tagAdmissionEngine.Warning, Sub(msg) RaiseEvent Warning(msg)
        _adaptiveThrottling = New AdaptiveThrottlingEngine(Me)
        If channel IsNot Nothing Then
            AddHandler channel.ConnectionLost, Sub(reason, downtime) SetConnectionState(False)
            AddHandler channel.ConnectionRestored, Sub(downtime) SetConnectionState(True)
        End If
        _badTagManager.StartRecoveryPolling()
        _adaptiveThrottling.StartMonitoring()
        Task.Factory.StartNew(AddressOf ConsumePendingBadTags, TaskCreationOptions.LongRunning)
    End Sub

    ''' <summary>The polling groups by key.</summary>
    Public ReadOnly Property PollingGroups As IReadOnlyDictionary(Of Integer, PollingGroup)
        Get
            Return _pollingGroups
        End Get
    End Property

    ''' <summary>Tags held by the bad-tag manager for recovery.</summary>
    Public ReadOnly Property BadTagCount As Integer
        Get
            Return _badTagManager.BadTagCount
        End Get
    End Property

    Private Sub RaiseInfoEvent(message As String)
        RaiseEvent Info(message)
    End Sub

    Private Sub SetConnectionState(isConnected As Boolean)
        _connectionHealthy = isConnected
        _adaptiveThrottling.UpdateConnectionState(isConnected)
    End Sub

    ''' <summary>Current throughput and quality over all groups.</summary>
    Public Function GetPerformanceSnapshot() As PerformanceSnapshot
        Dim groups = _pollingGroups.Values.ToList()
        Dim total = groups.Sum(Function(g) g.TagCount)
        Dim good = groups.Sum(Function(g) g.GoodTagCount)
        Return New PerformanceSnapshot With {
            .Timestamp = DateTime.UtcNow,
            .CurrentTagsPerSecond = groups.Sum(Function(g) g.TagsPerSecond),
            .TotalTags = total,
            .GoodTags = good,
            .QualityRate = If(total = 0, 0.0, good / total * 100.0),
            .ActivePollingGroups = groups.Where(Function(g) g.IsRunning).Count(),
            .BadTagsInRecovery = _badTagManager.BadTagCount
        }
    End Function

    Public Function GetRecoveryStatistics() As RecoveryStatistics
        Return _badTagManager.GetRecoveryStatistics()
    End Function

    Public Function GetBadTags() As List(Of BadTagInfo)
        Return _badTagManager.GetBadTags()
    End Function

    ''' <summary>
    ''' Mean over the groups that have polled of their last whole-read and native-read times, in
    ''' milliseconds; 0 before any poll.
    ''' </summary>
    Public Function GetAverageResponseTimes() As (FullCycleMs As Double, NetworkMs As Double)
        Dim polled = _pollingGroups.Values.Where(Function(g) g.LastPollTime > DateTime.MinValue).ToList()
        If polled.Count = 0 Then Return (0.0, 0.0)
        Return (polled.Average(Function(g) g.GetLastResponseTime()), polled.Average(Function(g) g.LastNetworkResponseMs))
    End Function

    Public Function GetThrottlingStatus() As ThrottlingStatus
        Return _adaptiveThrottling.GetThrottlingStatus()
    End Function

    Public Sub PauseAdaptiveThrottling(reason As String, Optional releaseThrottles As Boolean = True)
        _adaptiveThrottling.PauseAdaptive(reason, releaseThrottles)
    End Sub

    Public Sub ResumeAdaptiveThrottling(stabilizationSeconds As Integer)
        _adaptiveThrottling.ResumeAdaptive(stabilizationSeconds)
    End Sub

    ''' <summary>
    ''' Orders tags by rate, then by array base name and index, so elements of one array sit
    ''' together and in order for bulk reads.
    ''' </summary>
    Private Function SortTagsForBulkReading(tagRequests As List(Of TagRequest)) As List(Of TagRequest)
        Return tagRequests.Where(Function(t) t IsNot Nothing).
            OrderBy(Function(t) t.PollingRate).
            ThenBy(Function(t) If(t.TagName.IndexOf("["c) >= 0, t.TagName.Substring(0, t.TagName.IndexOf("["c)), t.TagName), StringComparer.Ordinal).
            ThenBy(Function(t) IndexOf(t.TagName)).
            ThenBy(Function(t) t.TagName, StringComparer.Ordinal).ToList()
    End Function

    Private Shared Function IndexOf(tagName As String) As Integer
        Dim open = tagName.IndexOf("["c)
        If open < 0 Then Return -1
        Dim close = tagName.IndexOfAny({"]"c, ","c}, open + 1)
        Dim index As Integer
        If close > open AndAlso Integer.TryParse(tagName.Substring(open + 1, close - open - 1), index) Then Return index
        Return -1
    End Function

    ''' <summary>
    ''' A group of this rate with room for more tags, or a new one wired to this manager.
    ''' </summary>
    Private Function GetOrCreatePollingGroup(pollingRate As Integer) As PollingGroup
        Dim existing = _pollingGroups.Values.FirstOrDefault(Function(g) g.PollingRate = pollingRate AndAlso g.TagCount < _optimalTagsPerGroup)
        If existing IsNot Nothing Then Return existing

        Dim group As New PollingGroup(pollingRate, _channel)
        group.BulkReadEngine.ApplyDetectedLimits(BulkSizeLimits.GetOptimizedLimits(If(_channel?.ConnectionConfig?.DetectedFamily, ControlLogixFamily.Unknown)))
        AddHandler group.BulkReadEngine.PersistentTagFailure, AddressOf OnPersistentTagFailure
        AddHandler group.BulkReadEngine.CipServiceErrorDetected, Sub(code, description, groupType, count) _adaptiveThrottling.RecordCipError(description)
        AddHandler group.Warning, Sub(msg) RaiseEvent Warning(msg)
        AddHandler group.Error, Sub(msg, ex) RaiseEvent [Error](msg, ex)
        _pollingGroups(Interlocked.Increment(_nextGroupKey)) = group
        RaiseInfoEvent($"[Manager] Created polling group {pollingRate}ms")
        Return group
    End Function

    ''' <summary>Adds the tags through the admission path; True when any tag was admitted.</summary>
    Private Async Function DoActualTagAddition(tagRequests As List(Of TagRequest)) As Task(Of Boolean)
        RaiseEvent BulkAdmissionStarted(tagRequests.Count)
        Dim result = Await AddTags(tagRequests)
        Return result.Admissible.Count > 0
    End Function

    ''' <summary>
    ''' Data type of a tag known only by name: timer and counter values are DINT, their status
    ''' bits BOOL; anything else is taken as DINT.
    ''' </summary>
    Private Function InferDataTypeFromTagName(tagName As String) As PlcDataType
        Dim upper = If(tagName, "").ToUpperInvariant()
        For Each bit In {".DN", ".EN", ".TT", ".CU", ".CD", ".OV", ".UN"}
            If upper.EndsWith(bit) Then Return PlcDataType.BOOL
        Next
        Return PlcDataType.DINT
    End Function

    ''' <summary>
    ''' Runs on its own thread for the manager's life: moves queued failed tags to the bad-tag
    ''' manager, one processor at a time.
    ''' </summary>
    Private Sub ConsumePendingBadTags()
        Try
            For Each item In _pendingBadTags.GetConsumingEnumerable()
                _badTagMoveQueue.Enqueue(item)
                If Interlocked.CompareExchange(_moveProcessorRunning, 1, 0) = 0 Then
                    ProcessBadTagMoveQueue().GetAwaiter().GetResult()
                End If
            Next
        Catch ex As Exception
            RaiseEvent [Error]($"Bad tag queue stopped: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>Puts a tag the bad-tag manager found readable again back into polling.</summary>
    Private Async Sub OnBadTagRecovered(tagName As String)
        Try
            Dim request As TagRequest = Nothing
            If _disposed OrElse _deletedTags.ContainsKey(tagName) OrElse Not _originalTagInfo.TryGetValue(tagName, request) Then Return
            Dim group = GetOrCreatePollingGroup(request.PollingRate)
            If Await group.AddTag(request) Then
                If Not group.IsRunning Then Await group.StartPolling()
                RaiseEvent BadTagRecovered(tagName)
            End If
        Catch ex As Exception
            RaiseEvent [Error]($"Error restoring recovered tag {tagName}: {ex.Message}", ex)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        Try
            StopAllPolling().Wait(5000)
        Catch
        End Try
        _disposed = True
        _pendingBadTags.CompleteAdding()
        _adaptiveThrottling.Dispose()
        _badTagManager.Dispose()
        For Each group In _pollingGroups.Values
            group.BulkReadEngine.Dispose()
        Next
        _pollingGroups.Clear()
    End Sub

End Class
