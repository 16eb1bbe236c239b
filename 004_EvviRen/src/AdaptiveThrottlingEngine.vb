' Watches polling performance from a PollingGroupManager on a timer and slows individual polling
' groups when their cost-weighted efficiency stays below 95%. It eases those groups back toward
' their baseline rates once efficiency holds above target. Each tick builds a snapshot and
' per-group metrics, updates streak counters, and may roll back the latest change if throughput
' drops; it then either escalates one group or recovers one or more. Decision state is shared
' under _sync, and a compare-exchange flag stops ticks from overlapping. StartMonitoring must run
' for timed decisions, while PauseAdaptive, ResumeAdaptive and UpdateConnectionState gate the
' loop.
Imports System.Threading

Public Class AdaptiveThrottlingEngine
    Implements IDisposable

#Region "Fields"
    Private ReadOnly _pgm As PollingGroupManager
    ''' <summary>
    ''' Created by StartMonitoring and disposed by StopMonitoring; Nothing while not monitoring.
    ''' </summary>
    Private _timer As Timer
    Private _disposed As Boolean
    Private _isActive As Boolean = False
    Private _currentLevel As ThrottleLevel = ThrottleLevel.None
    ''' <summary>
    ''' Set when an escalation, recovery or full release is applied, and reported as LastAdjustment.
    ''' </summary>
    Private _lastDecision As Date = Date.UtcNow
    Private _isPaused As Boolean = False
    Private _pauseReason As String = ""
    ''' <summary>
    ''' While this is set, DecisionLoop returns early until UTC time passes
    ''' _resumeStabilizationUntil, and then clears the flag itself.
    ''' </summary>
    Private _inStabilization As Boolean = False
    Private _resumeStabilizationUntil As Date = Date.MinValue
    Private Const DEFAULT_STABILIZATION_SECONDS As Integer = 8

    ' Streak meters
    Private _lowEfficiencyStreak As Integer = 0
    ''' <summary>
    ''' Counts readings at or above 97%; only a reading below 95% resets it, so readings between 95%
    ''' and 97% leave it unchanged.
    ''' </summary>
    Private _recoveryStreak As Integer = 0
    ''' <summary>
    ''' Counts readings in the 95% to 97% band; it is reset by a reading below 95% or by a recovery
    ''' step.
    ''' </summary>
    Private _nearTargetStreak As Integer = 0
    ''' <summary>
    ''' Grows while readings stay at or above 96% and the newest and fifth-newest weighted readings
    ''' differ by less than 0.1 points.
    ''' </summary>
    Private _plateauStreak As Integer = 0

    ' Telemetry/state
    Private ReadOnly _originalGroupRates As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Keyed by group id; an entry is added on a group's first escalation and entries are removed
    ''' only all at once by ReleaseIfIdle.
    ''' </summary>
    Private ReadOnly _throttleStates As New Dictionary(Of Integer, GroupThrottleState)
    ''' <summary>
    ''' The three histories are bounded in DecisionLoop at 120, 60 and 30 entries, dropping the
    ''' oldest first.
    ''' </summary>
    Private ReadOnly _weightedHistory As New Queue(Of Double)
    Private ReadOnly _snapshots As New Queue(Of ThrottlePerformanceSnapshot)
    Private ReadOnly _throughputHistory As New Queue(Of Double)
    Private _lastGroupAnalyses As New List(Of ThrottlingGroupAnalysis)
    Private ReadOnly _cipErrors As New Queue(Of ThrottleCipErrorEvent)
    ''' <summary>
    ''' 0 or 1, changed only through Interlocked so that concurrent timer callbacks see a single
    ''' owner.
    ''' </summary>
    Private _decisionInProgress As Integer = 0
    Private ReadOnly _sync As New Object()
    ''' <summary>
    ''' Ids are assigned from 1 upward the first time a group is seen, and are never removed or
    ''' reused.
    ''' </summary>
    Private ReadOnly _groupIds As New Dictionary(Of PollingGroup, Integer)
    Private _nextGroupId As Integer = 0
    ''' <summary>
    ''' Holds one record per applied escalation, including manual ones; PerformRollback pops the
    ''' newest, and recovery pushes nothing.
    ''' </summary>
    Private ReadOnly _rollbackStack As New Stack(Of RollbackRecord)
    ''' <summary>
    ''' Throughput of the previous decision pass; 0 means there is nothing to compare against yet.
    ''' </summary>
    Private _lastThroughput As Double = 0.0

    ' Policy constants
    Private Const TARGET_EFF As Double = 95.0
    Private Const RECOVERY_MARGIN As Double = 2.0
    Private Const NEAR_TARGET_DELTA As Double = 1.0
    Private Const LOW_STREAK_TRIGGER As Integer = 3
    Private Const RECOVERY_STREAK_TRIGGER As Integer = 4
    Private Const RECOVERY_ALT_STREAK As Integer = 5
    Private Const PLATEAU_STREAK_TRIGGER As Integer = 4
    Private Const MAX_RATE_MS As Integer = 5000
    ''' <summary>
    ''' Escalation step bounds, as fractions of the current rate: 5% to 15% per change.
    ''' </summary>
    Private Const MIN_STEP_PCT As Double = 0.05
    Private Const MAX_STEP_PCT As Double = 0.15
    Private Const RECOVERY_STEP_PCT As Double = 0.1
    ''' <summary>
    ''' Groups with less than 2% of total cost are left out of the weighted efficiency and get zero
    ''' pressure.
    ''' </summary>
    Private Const COST_IGNORE_THRESHOLD As Double = 0.02
    Private Const MAX_ESCALATION_GROUPS As Integer = 1
    ''' <summary>
    ''' Read as 0.3 in the escalation step's base factor and in the +0.3 pressure boosts for
    ''' unhealthy connections and rates under 100 ms.
    ''' </summary>
    Private Const MAX_ESCALATION_COST_SHARE As Double = 0.3
    ''' <summary>
    ''' Read as 0.2 both for the recovery cost budget and for the pressure penalty on groups that
    ''' are already throttled.
    ''' </summary>
    Private Const MAX_RECOVERY_COST_SHARE As Double = 0.2
    ''' <summary>
    ''' A group whose throttle state changed less than 10 seconds ago counts as recently changed and
    ''' cannot be picked for escalation.
    ''' </summary>
    Private Const GROUP_COOLDOWN_SEC As Integer = 10
    Private Const GLOBAL_DECISION_INTERVAL_SEC As Integer = 10
    ''' <summary>
    ''' Together with MIN_THROUGHPUT, BuildSnapshot refuses to produce data below 20 tags or 200
    ''' tags per second.
    ''' </summary>
    Private Const MIN_TOTAL_TAGS As Integer = 20
    Private Const STARTUP_WARMUP_SECONDS As Double = 60.0
    Private _monitoringStartTime As Date = Date.MinValue
    Private Const MIN_THROUGHPUT As Integer = 200
    ''' <summary>
    ''' A relative drop of more than 2% between consecutive passes triggers a rollback.
    ''' </summary>
    Private Const REGRESSION_THRESHOLD As Double = 0.02
    ''' <summary>
    ''' Minimum value of cost share times inefficiency for a group to be slowed.
    ''' </summary>
    Private Const MIN_PREDICTED_GAIN As Double = 0.01
    ''' <summary>
    ''' Caps the slowed rate as a multiple of the baseline; None and Warning both use 1.5.
    ''' </summary>
    Private Const MAX_THROTTLE_RATIO_NORMAL As Double = 1.5
    Private Const MAX_THROTTLE_RATIO_CRITICAL As Double = 2.0
    Private Const MAX_THROTTLE_RATIO_EMERGENCY As Double = 2.5

    ''' <summary>
    ''' Only the three efficiency thresholds drive decisions; the rest are published through
    ''' CurrentThresholds.
    ''' </summary>
    Private ReadOnly _thresholds As New ThrottleThresholds With {
    .ResponseTime_Normal = 2.0,
    .ResponseTime_Warning = 5.0,
    .ResponseTime_Critical = 10.0,
    .ResponseTime_Emergency = 25.0,
    .SuccessRate_Normal = 99.5,
    .SuccessRate_Warning = TARGET_EFF,
    .SuccessRate_Critical = 90.0,
    .SuccessRate_Emergency = 80.0,
    .EfficiencyWarning = 85.0,
    .EfficiencyCritical = 70.0,
    .EfficiencyEmergency = 50.0,
    .CipErrors_Warning = 1,
    .CipErrors_Critical = 3,
    .CipErrors_Emergency = 10,
    .TagThroughput_Warning = 8000.0,
    .TagThroughput_Critical = 5000.0,
    .TagThroughput_Emergency = 2000.0
}

#End Region

#Region "Events"
    ''' <summary>
    ''' ThrottlingApplied, ThrottlingReleased and ThrottlingPaused are raised while _sync is held,
    ''' so their handlers run inside the lock.
    ''' </summary>
    Public Event ThrottlingApplied(level As ThrottleLevel, reason As String, affectedGroups As Integer, details As String)
    Public Event ThrottlingReleased(reason As String, restoredGroups As Integer, details As String)
    Public Event PerformanceImproved(metric As String, improvement As String, recommendation As String)
    Public Event ThrottlingRecommendation(recommendation As String, priority As String)
    Public Event ThrottlingPaused(reason As String, throttlesReleased As Boolean)
    Public Event ThrottlingResumed(stabilizationSeconds As Integer)
#End Region

#Region "ctor  Dispose"
    ''' <summary>
    ''' Only stores the manager; no decisions run until StartMonitoring or ForceMonitoringCheck.
    ''' </summary>
    Public Sub New(pgm As PollingGroupManager)
        If pgm Is Nothing Then Throw New ArgumentNullException(NameOf(pgm))
        _pgm = pgm
    End Sub

    ''' <summary>
    ''' Replaces any existing timer and restarts the warmup clock. The first tick comes one interval
    ''' later, and ticks before 60 seconds have elapsed return without deciding; for example, with
    ''' the default 10 s interval the first five ticks do nothing.
    ''' </summary>
    Public Sub StartMonitoring(Optional intervalSeconds As Integer = 10)
        If _disposed Then Return
        StopMonitoring()
        _monitoringStartTime = Date.UtcNow
        _timer = New Timer(AddressOf DecisionLoop, Nothing, TimeSpan.FromSeconds(intervalSeconds), TimeSpan.FromSeconds(intervalSeconds))
    End Sub

    ''' <summary>
    ''' Exceptions from disposing the timer are swallowed; Dispose also calls this method.
    ''' </summary>
    Public Sub StopMonitoring()
        Try
            _timer?.Dispose()
            _timer = Nothing
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing if disposed or already paused, so the first pause reason is kept. A blank
    ''' reason is stored as "Paused".
    ''' </summary>
    Public Sub PauseAdaptive(reason As String, Optional releaseThrottles As Boolean = True)
        SyncLock _sync
        If _disposed Then
            Return
        End If

        If _isPaused Then
            Return
        End If

        _isPaused = True
        _pauseReason = If(String.IsNullOrWhiteSpace(reason), "Paused", reason)

        Dim releasedThrottles As Boolean = False

        If releaseThrottles Then
            ' The release runs when the engine is active or any group still has throttle state,
            ' and it clears the state of every tracked group.
            If _isActive OrElse _throttleStates.Count > 0 Then
                ReleaseIfIdle("PauseAdaptive: " & _pauseReason)
                releasedThrottles = True
            End If
        End If

        RaiseEvent ThrottlingPaused(_pauseReason, releasedThrottles)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Does nothing unless paused. A positive value starts a stabilization window that blocks
    ''' decisions; zero or a negative value resumes at once.
    ''' </summary>
    Public Sub ResumeAdaptive(Optional stabilizationSeconds As Integer = DEFAULT_STABILIZATION_SECONDS)
        If _disposed Then
            Return
        End If

        If Not _isPaused Then
            Return
        End If

        _isPaused = False
        _pauseReason = ""
        _inStabilization = stabilizationSeconds > 0

        If _inStabilization Then
            _resumeStabilizationUntil = Date.UtcNow.AddSeconds(stabilizationSeconds)
            RaiseEvent ThrottlingResumed(stabilizationSeconds)
        Else
            _resumeStabilizationUntil = Date.MinValue
            RaiseEvent ThrottlingResumed(0)
        End If
    End Sub

    Public Sub UpdateConnectionState(isConnected As Boolean)
        If _disposed Then Return

        ' PauseAdaptive returns early if already paused, so a connection loss during another pause
        ' keeps the earlier reason.
        If Not isConnected Then
            PauseAdaptive("PLC connection lost")
        ElseIf _isPaused AndAlso _pauseReason.StartsWith("PLC connection", StringComparison.OrdinalIgnoreCase) Then
            ResumeAdaptive()
        End If
    End Sub
#End Region

#Region "Public API (Manual, Reset, Status, Errors)"
    ''' <summary>
    ''' Returns the newest ten snapshots, newest first, and the latest weighted efficiency, or 0
    ''' before any has been computed. PauseReason is chosen in order: paused, then stabilizing, then
    ''' empty.
    ''' </summary>
    Public Function GetThrottlingStatus() As ThrottlingStatus
        SyncLock _sync
        Dim history = _snapshots.Reverse().Take(10).ToList()
        Dim weighted = If(_weightedHistory.Count > 0, _weightedHistory.Last(), 0.0)
        Dim remainingSeconds = 0

        If _inStabilization Then
            ' Clamped at 0 so that an expired window that DecisionLoop has not cleared yet reports
            ' no wait.
            remainingSeconds = CInt(Math.Max(0, (_resumeStabilizationUntil - Date.UtcNow).TotalSeconds))
        End If

        Return New ThrottlingStatus With {
        .IsActive = _isActive,
        .CurrentLevel = _currentLevel,
        .IntelligentStatusText = BuildStatusText(weighted),
        .LastAdjustment = _lastDecision,
        .AffectedGroups = _throttleStates.Count,
        .ThrottledGroupDetails = _throttleStates.Values.ToList(),
        .PerformanceHistory = history,
        .CurrentThresholds = _thresholds,
        .IsPerformanceCalculationPaused = _isPaused OrElse _inStabilization,
        .SystemStabilizationWaitSeconds = remainingSeconds,
        .PauseReason = If(_isPaused, _pauseReason, If(_inStabilization, "Stabilizing", "")),
        .WeightedEfficiency = weighted,
        .LowEfficiencyStreak = _lowEfficiencyStreak,
        .RecoveryStreak = _recoveryStreak,
        .GroupAnalyses = _lastGroupAnalyses
    }
        End SyncLock
    End Function

    ''' <summary>
    ''' Bypasses pause, warmup, streak and plateau checks, but still needs a usable snapshot.
    ''' PerformEscalation changes at most one group, and the returned text reports the invocation
    ''' whether or not a group changed.
    ''' </summary>
    Public Function ApplyManualThrottling(level As ThrottleLevel, reason As String) As String
        SyncLock _sync
        Dim snap = BuildSnapshot()
        If snap Is Nothing Then Return "Manual throttling aborted: insufficient data"
        PerformEscalation(level, snap, reason & " (manual)")
        Return $"Manual throttling invoked: {level}"
        End SyncLock
    End Function

    ''' <summary>
    ''' Clears histories, streaks, CIP errors, level and stabilization. Throttle states, baseline
    ''' rates, rollback records and group ids are kept. Zeroing _lastThroughput means the next pass
    ''' skips the regression comparison.
    ''' </summary>
    Public Sub ResetTelemetry()
        If _disposed Then Return
        SyncLock _sync
        Try
            _weightedHistory.Clear()
            _throughputHistory.Clear()
            _snapshots.Clear()
            _cipErrors.Clear()
            _lowEfficiencyStreak = 0
            _recoveryStreak = 0
            _nearTargetStreak = 0
            _plateauStreak = 0
            _isActive = False
            _currentLevel = ThrottleLevel.None
            _inStabilization = False
            _resumeStabilizationUntil = Date.MinValue
            _lastDecision = Date.UtcNow
            _lastThroughput = 0.0
            _lastGroupAnalyses = New List(Of ThrottlingGroupAnalysis)()
        Catch
        End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Entries are stamped when they are queued, so the queue is in time order and pruning can stop
    ''' at the first entry newer than five minutes. Pruning happens only here, so snapshot error
    ''' counts can include older entries until the next error arrives.
    ''' </summary>
    Public Sub RecordCipError(message As String)
        SyncLock _sync
        Dim cutoff = Date.UtcNow.AddMinutes(-5)
        _cipErrors.Enqueue(New ThrottleCipErrorEvent With {
        .ErrorTimestamp = Date.UtcNow,
        .ErrorMessage = message
    })

        While _cipErrors.Count > 0 AndAlso _cipErrors.Peek().ErrorTimestamp < cutoff
            _cipErrors.Dequeue()
        End While
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs one decision pass on the caller's thread with the same guards. The warmup applies only
    ''' once StartMonitoring has set the start time.
    ''' </summary>
    Public Sub ForceMonitoringCheck()
        DecisionLoop(Nothing)
    End Sub

    ''' <summary>
    ''' The list is replaced, not modified, on each decision pass that reaches group analysis.
    ''' </summary>
    Public Function GetGroupAnalyses() As List(Of ThrottlingGroupAnalysis)
        Return _lastGroupAnalyses
    End Function
#End Region

#Region "Decision Loop"
    ''' <summary>
    ''' Guards run in order: disposed or paused, then warmup, then stabilization, then the re-entry
    ''' flag.
    ''' </summary>
    Private Sub DecisionLoop(state As Object)
        If _disposed OrElse _pgm Is Nothing OrElse _isPaused Then Return

        ' Skipped when StartMonitoring never ran, because the start time is still MinValue.
        If _monitoringStartTime <> Date.MinValue AndAlso (Date.UtcNow - _monitoringStartTime).TotalSeconds < STARTUP_WARMUP_SECONDS Then
            Return
        End If

        If _inStabilization Then
            If Date.UtcNow < _resumeStabilizationUntil Then Return
            _inStabilization = False
        End If

        ' Sets the flag to 1 only if it was 0. If another pass already holds it, this call returns
        ' without waiting.
        If Interlocked.CompareExchange(_decisionInProgress, 1, 0) = 1 Then Return

        Try
            SyncLock _sync
            Dim snap = BuildSnapshot()
            ' With too little data nothing is recorded and the streaks stay as they are; the
            ' Finally block still clears the flag.
            If snap Is Nothing Then Return

            _snapshots.Enqueue(snap)
            If _snapshots.Count > 60 Then _snapshots.Dequeue()

            Dim groupMetrics = CollectGroupMetrics()
            If groupMetrics.Count = 0 Then Return

            _lastGroupAnalyses = MapGroupAnalyses(groupMetrics)

            Dim weightedEff = ComputeWeightedEfficiency(groupMetrics)
            _weightedHistory.Enqueue(weightedEff)
            If _weightedHistory.Count > 120 Then _weightedHistory.Dequeue()

            Dim currentThroughput = snap.TagsPerSecond
            _throughputHistory.Enqueue(currentThroughput)
            If _throughputHistory.Count > 30 Then _throughputHistory.Dequeue()
            ' For example, going from 1000 to 970 tags/s gives -0.03, which is below -0.02, so the
            ' latest escalation is undone; the pass then continues.
            If _lastThroughput > 0 Then
                Dim deltaReg = (currentThroughput - _lastThroughput) / _lastThroughput
                If deltaReg < -REGRESSION_THRESHOLD Then
                    PerformRollback($"Throughput regression {deltaReg * 100:F1}%")
                End If
            End If
            _lastThroughput = currentThroughput

            ' Must follow the enqueue above, because UpdatePlateau reads _weightedHistory
            ' including this reading.
            UpdateStreaks(weightedEff)
            UpdatePlateau(weightedEff)

            _cipErrors.Where(Function(e) (Date.UtcNow - e.ErrorTimestamp).TotalSeconds < STARTUP_WARMUP_SECONDS).Count()

            ' Escalation is tested first and ends the pass. Recovery is considered only when no
            ' escalation fired and a throttle is active.
            If ShouldEscalate(weightedEff, groupMetrics) Then
                Dim level = DetermineThrottleLevel(weightedEff)
                PerformEscalation(level, snap, $"WeightedEff {weightedEff:F1}% < {TARGET_EFF}%")
                Return
            End If

            If ShouldRecover(weightedEff) AndAlso _isActive Then
                PerformRecovery(weightedEff)
                Return
            End If
            End SyncLock

        Catch
        Finally
            ' Runs even when a Return or an exception leaves the lock early, so later ticks are
            ' never locked out.
            Interlocked.Exchange(_decisionInProgress, 0)
        End Try
    End Sub
#End Region

#Region "Snapshot + Metrics"
    ''' <summary>
    ''' Returns Nothing when the manager has no snapshot, fewer than 20 tags or under 200 tags/s;
    ''' every caller treats Nothing as "skip".
    ''' </summary>
    Private Function BuildSnapshot() As ThrottlePerformanceSnapshot
        Dim perf = _pgm.GetPerformanceSnapshot()
        If perf Is Nothing OrElse perf.TotalTags < MIN_TOTAL_TAGS OrElse perf.CurrentTagsPerSecond < MIN_THROUGHPUT Then
            Return Nothing
        End If

        Dim avgResp = 0.0
        ' Milliseconds per tag, so 500 tags/s gives 2.0.
        If perf.CurrentTagsPerSecond > 0 Then avgResp = 1000.0 / perf.CurrentTagsPerSecond

        Return New ThrottlePerformanceSnapshot With {
        .ThrottleTimestamp = Date.UtcNow,
        .TotalTags = perf.TotalTags,
        .GoodTags = perf.GoodTags,
        .SuccessRate = perf.QualityRate,
        .TagsPerSecond = perf.CurrentTagsPerSecond,
        .ActivePollingGroups = perf.ActivePollingGroups,
        .AverageResponseTime = avgResp,
        .CipErrorCount = _cipErrors.Count,
        .BadTagsInRecovery = perf.BadTagsInRecovery
    }
    End Function

    ''' <summary>
    ''' For example, 50 tags at 100 ms gives a theoretical 500 tags/s; an actual 400 gives 80%
    ''' efficiency and a cost of 0.5. Efficiency is capped at 100, and a group that throws is left
    ''' out.
    ''' </summary>
    Private Function CollectGroupMetrics() As List(Of GroupPressureInfo)
        Dim metrics As New List(Of GroupPressureInfo)
        Dim groups = _pgm.PollingGroups.Values.ToList()

        For Each group In groups
            Try
                If group.PollingRate <= 0 OrElse group.TagCount <= 0 Then Continue For
                Dim theoretical = group.TagCount * 1000.0 / group.PollingRate
                If theoretical <= 0 Then Continue For
                Dim actual = group.TagsPerSecond
                Dim efficiency = Math.Min(100, (actual / theoretical) * 100)
                Dim costMetric = group.TagCount / Math.Max(1, group.PollingRate)
                ' Stable key assigned to each group when first seen; FindGroup matches
                ' groups by the same key.
                Dim groupId As Integer = GetGroupId(group)
                Dim lastChange = If(_throttleStates.ContainsKey(groupId), _throttleStates(groupId).AppliedTime, Date.MinValue)
                metrics.Add(New GroupPressureInfo With {
                .GroupId = groupId,
                .PollingRate = group.PollingRate,
                .TagCount = group.TagCount,
                .Theoretical = theoretical,
                .Actual = actual,
                .Efficiency = efficiency,
                .CostMetric = costMetric,
                .IsThrottled = group.HasThrottleState,
                .HasRecentChange = (lastChange <> Date.MinValue AndAlso (Date.UtcNow - lastChange).TotalSeconds < GROUP_COOLDOWN_SEC),
                .OriginalRate = If(_originalGroupRates.ContainsKey(groupId), _originalGroupRates(groupId), group.PollingRate),
                .ConnectionHealthy = group.ConnectionHealthy
            })
            Catch ex As Exception
                ' Ignore the exception
            End Try
        Next

        ' For example, costs of 0.5 and 1.5 become shares of 0.25 and 0.75; when the total is 0,
        ' no share is assigned.
        Dim totalCost = metrics.Sum(Function(x) x.CostMetric)
        If totalCost > 0 Then
            For Each m In metrics
                m.CostShare = m.CostMetric / totalCost
            Next
        End If

        Return metrics
    End Function

    Private Function ComputeWeightedEfficiency(metrics As List(Of GroupPressureInfo)) As Double
        Dim significant = metrics.Where(Function(m) m.CostShare >= COST_IGNORE_THRESHOLD).ToList()
        If significant.Count = 0 Then
            ' When no group reaches 2% of cost, every group counts equally.
            Return metrics.Average(Function(m) m.Efficiency)
        End If
        ' Groups below the 2% cost threshold are dropped and the rest renormalized, e.g. shares
        ' 0.99 and 0.01 both at 100% give 100.
        Return significant.Sum(Function(m) m.Efficiency * m.CostShare) / significant.Sum(Function(m) m.CostShare)
    End Function

    ''' <summary>
    ''' Pressure is copied as collected; PerformEscalation works on its own metrics list, so it is
    ''' not filled here. Results are ordered by cost share, highest first, then by faster rate.
    ''' </summary>
    Private Function MapGroupAnalyses(metrics As List(Of GroupPressureInfo)) As List(Of ThrottlingGroupAnalysis)
        Dim list As New List(Of ThrottlingGroupAnalysis)
        For Each m In metrics
            list.Add(New ThrottlingGroupAnalysis With {
            .GroupId = m.GroupId,
            .PollingRateMs = m.PollingRate,
            .OriginalRateMs = m.OriginalRate,
            .CurrentRateMs = m.PollingRate,
            .TagCount = m.TagCount,
            .Efficiency = m.Efficiency,
            .CostShare = m.CostShare,
            .IsThrottled = m.IsThrottled,
            .Pressure = m.Pressure,
            .ConnectionHealthy = m.ConnectionHealthy
        })
        Next

        Return list.OrderByDescending(Function(a) a.CostShare).ThenBy(Function(a) a.PollingRateMs).ToList()
    End Function
#End Region

#Region "Streak + Plateau Logic"
    ''' <summary>
    ''' Below 95% counts as low; 97% and above counts toward recovery; 95% to 97% counts as near
    ''' target. For example, 96.2 adds to the near-target streak. The 94% test always holds inside
    ''' the else branch.
    ''' </summary>
    Private Sub UpdateStreaks(weightedEff As Double)
        If weightedEff < TARGET_EFF Then
            _lowEfficiencyStreak += 1
            _recoveryStreak = 0
            _nearTargetStreak = 0
        Else
            _lowEfficiencyStreak = 0
            If weightedEff >= TARGET_EFF + RECOVERY_MARGIN Then
                _recoveryStreak += 1
            ElseIf weightedEff >= TARGET_EFF - NEAR_TARGET_DELTA Then
                _nearTargetStreak += 1
            End If
        End If
    End Sub

    Private Sub UpdatePlateau(weightedEff As Double)
        ' Needs five readings before the plateau can be judged.
        If _weightedHistory.Count < 5 Then Return

        If weightedEff < TARGET_EFF + 1.0 Then
            _plateauStreak = 0
        Else
            Dim recent = _weightedHistory.Reverse().Take(5).ToList()
            ' Compares the newest reading with the fifth-newest; for example, 97.00 and 97.05
            ' differ by 0.05, which is under 0.1, so the streak grows.
            If Math.Abs(recent.First() - recent.Last()) < RECOVERY_STEP_PCT Then
                _plateauStreak += 1
            Else
                _plateauStreak = 0
            End If
        End If
    End Sub
#End Region

#Region "Escalation / Recovery Decisions"
    ''' <summary>
    ''' Needs weighted efficiency below 95%, at least three low readings in a row, and at least one
    ''' group holding 2% or more of the cost below 90%.
    ''' </summary>
    Private Function ShouldEscalate(weightedEff As Double, groupMetrics As List(Of GroupPressureInfo)) As Boolean
        If _plateauStreak >= PLATEAU_STREAK_TRIGGER Then Return False
        Dim hasSignificantLowGroup = groupMetrics.Any(Function(m) m.CostShare >= COST_IGNORE_THRESHOLD AndAlso m.Efficiency < 90.0)
        Return weightedEff < TARGET_EFF AndAlso _lowEfficiencyStreak >= LOW_STREAK_TRIGGER AndAlso hasSignificantLowGroup
    End Function

    ''' <summary>
    ''' Readings below 95% reset the near-target streak to zero, so the second path also passes only
    ''' when the current reading is at least 95%.
    ''' </summary>
    Private Function ShouldRecover(weightedEff As Double) As Boolean
        Return (weightedEff >= TARGET_EFF + RECOVERY_MARGIN AndAlso _recoveryStreak >= RECOVERY_STREAK_TRIGGER) OrElse
               (_nearTargetStreak >= RECOVERY_ALT_STREAK AndAlso weightedEff >= TARGET_EFF - NEAR_TARGET_DELTA)
    End Function

    ''' <summary>
    ''' For example, 80 maps to Warning and 60 to Critical. A reading of 90 maps to None even though
    ''' escalation can still fire, and ApplySingleEscalation then uses the 1.5x cap.
    ''' </summary>
    Private Function DetermineThrottleLevel(weightedEff As Double) As ThrottleLevel
        If weightedEff >= _thresholds.EfficiencyWarning Then Return ThrottleLevel.None
        If weightedEff >= _thresholds.EfficiencyCritical Then Return ThrottleLevel.Warning
        If weightedEff >= _thresholds.EfficiencyEmergency Then Return ThrottleLevel.Critical
        Return ThrottleLevel.Emergency
    End Function
#End Region

#Region "Escalation Execution"
    ''' <summary>
    ''' Recollects metrics instead of using the caller's. Pressure is cost share times inefficiency
    ''' times (1 + boost); for example, share 0.5 at 60% efficiency, already throttled and polled
    ''' under 100 ms, gives 0.5 × 0.4 × 1.1 = 0.22.
    ''' </summary>
    Private Sub PerformEscalation(level As ThrottleLevel, snap As ThrottlePerformanceSnapshot, reason As String)
        Dim metrics = CollectGroupMetrics()
        If metrics.Count = 0 Then Return
        For Each info In metrics
            If info.CostShare < COST_IGNORE_THRESHOLD Then
                info.Pressure = 0
            Else

                If info.Efficiency >= 90 Then
                    info.Pressure = 0
                Else

                    Dim inefficiency As Double = (100.0 - info.Efficiency) / 100.0
                    Dim priorityBoost As Double = 0.0
                    ' Adjustments are -0.2 when already throttled, -0.8 when recently changed, and
                    ' +0.3 each for an unhealthy connection or a rate under 100 ms. Math.Max
                    ' floors the result at 0, for example when a group is throttled and recently
                    ' changed (-1.0).
                    If info.IsThrottled Then priorityBoost -= MAX_RECOVERY_COST_SHARE
                    If info.HasRecentChange Then priorityBoost -= 0.8
                    If Not info.ConnectionHealthy Then priorityBoost += MAX_ESCALATION_COST_SHARE
                    If info.PollingRate < 100 Then priorityBoost += MAX_ESCALATION_COST_SHARE
                    info.Pressure = Math.Max(0, info.CostShare * inefficiency * (1.0 + priorityBoost))
                End If
            End If
        Next

        ' Only one group, the one under the highest pressure, is changed per call.
        Dim target = metrics.Where(Function(m) m.Pressure > 0 AndAlso Not m.HasRecentChange).OrderByDescending(Function(m) m.Pressure).FirstOrDefault()
        If target Is Nothing Then Return

        Dim details As New List(Of String)
        ' State is updated and the event raised only when a rate actually changed; the affected
        ' count is always 1.
        If ApplySingleEscalation(target, level, details) Then
            _isActive = True
            _currentLevel = level
            _lastDecision = Date.UtcNow
            RaiseEvent ThrottlingApplied(level, reason, 1, String.Join("; ", details))
        End If
    End Sub

    ''' <summary>
    ''' Checks run in order: group found, efficiency under 90%, ratio cap, predicted gain. Each
    ''' rejection adds a reason to details.
    ''' </summary>
    Private Function ApplySingleEscalation(info As GroupPressureInfo, level As ThrottleLevel, details As List(Of String)) As Boolean
        Dim group = FindGroup(info.GroupId)
        If group Is Nothing Then Return False

        If info.Efficiency >= 90.0 Then
            details.Add($"Skip {info.PollingRate}ms (efficiency {info.Efficiency:F1}% already good)")
            Return False
        End If
        ' The baseline is recorded on a group's first escalation and kept afterwards, even across
        ' ReleaseIfIdle, so caps are always measured from that rate.
        If Not _originalGroupRates.ContainsKey(info.GroupId) Then _originalGroupRates(info.GroupId) = group.PollingRate
        Dim orig = _originalGroupRates(info.GroupId)
        Dim oldRate = group.PollingRate
        Dim ratioCap = If(level = ThrottleLevel.Emergency, MAX_THROTTLE_RATIO_EMERGENCY, If(level = ThrottleLevel.Critical, MAX_THROTTLE_RATIO_CRITICAL, MAX_THROTTLE_RATIO_NORMAL))

        ' For example, with a 200 ms baseline and the Critical 2.0 cap, the group is skipped once
        ' it is at 400 ms or slower.
        If oldRate >= orig * ratioCap Then
            details.Add($"Skip {oldRate}ms (cap {ratioCap}x)")
            Return False
        End If

        ' For example, share 0.04 at 80% efficiency gives 0.008, which is below 0.01, so the group
        ' is skipped.
        Dim predictedGain As Double = info.CostShare * ((100.0 - info.Efficiency) / 100.0)
        If predictedGain < MIN_PREDICTED_GAIN Then
            details.Add($"Skip {oldRate}ms (gain {predictedGain * 100:F2}% too small)")
            Return False
        End If

        Dim [step] As Double = ComputeEscalationStep(info.Efficiency)
        ' For example, 200 ms at 80% efficiency gets a step of 0.072, giving 214.4, which rounds
        ' to 214. The next two lines force at least +1 ms and limit growth to 20%, truncated
        ' through CInt.
        Dim newRate = CInt(Math.Min(MAX_RATE_MS, Math.Round(oldRate * (1.0 + [step]))))
        If newRate <= oldRate Then newRate = oldRate + 1
        If newRate > oldRate * 1.2 Then newRate = CInt(oldRate * 1.2)
        group.UpdatePollingRateLive(newRate)
        ' A first escalation creates the state with the baseline; later ones update the rate,
        ' level and time. Both paths mirror the change to the group through SetThrottleState.
        If Not _throttleStates.ContainsKey(info.GroupId) Then
            _throttleStates(info.GroupId) = New GroupThrottleState With {
            .OriginalRate = orig,
            .ThrottledRate = newRate,
            .ThrottleLevel = level,
            .AppliedTime = Date.UtcNow
        }
            group.SetThrottleState(orig, newRate)
        Else
            _throttleStates(info.GroupId).ThrottledRate = newRate
            _throttleStates(info.GroupId).ThrottleLevel = level
            _throttleStates(info.GroupId).AppliedTime = Date.UtcNow
            group.SetThrottleState(orig, newRate)
        End If
        _rollbackStack.Push(New RollbackRecord With {
        .GroupId = info.GroupId,
        .PreviousRate = oldRate,
        .NewRate = newRate,
        .AppliedAt = Date.UtcNow
    })
        ' Tag names are used only for the event text; a failure leaves the list empty.
        Dim tagList As String = ""
        Try
            Dim first3Tags = group.Tags.Take(3)
            Dim tagNames = first3Tags.Select(Function(t) t.TagName).ToList()
            tagList = String.Join(", ", tagNames)
        Catch
        End Try
        Dim more = If(group.TagCount > 3, $", +{group.TagCount - 3} more", "")

        details.Add($"GroupId={info.GroupId} {oldRate}ms→{newRate}ms Eff {info.Efficiency:F1}% Step {[step] * 100:F1}% Tags=[{tagList}{more}]")
        Return True
    End Function

    ''' <summary>
    ''' The step is inefficiency × 0.3, multiplied by 1.5 below 70%, by 1.2 from 70% to 85%, or by
    ''' 0.5 at 85% and above, then clamped to 5%–15%. Examples: 60% gives 0.18, clamped to 0.15; 80%
    ''' gives 0.072; 88% gives 0.018, raised to 0.05.
    ''' </summary>
    Private Function ComputeEscalationStep(groupEfficiency As Double) As Double
        Dim inefficiency = Math.Max(0, 100.0 - groupEfficiency) / 100.0
        Dim [step] = inefficiency * MAX_ESCALATION_COST_SHARE
        If groupEfficiency < 70.0 Then
            [step] *= MAX_THROTTLE_RATIO_NORMAL
        ElseIf groupEfficiency < 85.0 Then
            [step] *= 1.2
        End If

        If groupEfficiency >= 85.0 Then [step] *= 0.5
        Return Math.Min(Math.Max([step], MIN_STEP_PCT), MAX_STEP_PCT)
    End Function
#End Region

#Region "Recovery"
    Private Sub PerformRecovery(weightedEff As Double)
        Dim metrics = CollectGroupMetrics()
        If metrics.Count = 0 Then Return
        ' Candidates are throttled groups still slower than their baseline, most efficient first;
        ' OriginalRate comes from _originalGroupRates.
        Dim candidates = metrics.
        Where(Function(m) _throttleStates.ContainsKey(m.GroupId) AndAlso m.PollingRate > m.OriginalRate).
        OrderByDescending(Function(m) m.Efficiency).
        ToList()

        ' With nothing left above baseline, every throttle state is cleared.
        If candidates.Count = 0 Then
            ReleaseIfIdle("All throttled groups at baseline")
            Return
        End If
        Dim recoveredGroups As Integer = 0
        Dim cumulativeCost As Double = 0.0
        Dim details As New List(Of String)

        For Each m In candidates
            ' The budget is checked before each group, so the last one can go over it; for
            ' example, shares of 0.15 and then 0.1 are both recovered, for a total of 0.25.
            If cumulativeCost >= MAX_RECOVERY_COST_SHARE Then Exit For
            Dim group = FindGroup(m.GroupId)
            If group Is Nothing Then Continue For
            Dim currentRate = group.PollingRate
            Dim delta = currentRate - m.OriginalRate
            If delta <= 0 Then Continue For

            ' Closes 10% of the gap. For example, 300 ms against a 200 ms baseline gives a step of
            ' 10, so the new rate is 290. A gap of 5 gives CInt(0.5) = 0, which is raised to 1.
            ' The rate never goes below the baseline.
            Dim [step] = Math.Max(1, CInt(delta * RECOVERY_STEP_PCT))
            Dim newRate = Math.Max(m.OriginalRate, currentRate - [step])

            group.UpdatePollingRateLive(newRate)
            _throttleStates(m.GroupId).ThrottledRate = newRate
            _throttleStates(m.GroupId).AppliedTime = Date.UtcNow
            group.SetThrottleState(m.OriginalRate, newRate)
            details.Add($"Group {currentRate}ms→{newRate}ms (Orig {m.OriginalRate}ms Eff {m.Efficiency:F1}%)")
            recoveredGroups += 1
            cumulativeCost += m.CostShare
        Next

        ' If every tracked state is at or below its baseline after stepping, everything is
        ' released instead of reporting a partial recovery.
        If _throttleStates.Values.All(Function(s) s.ThrottledRate <= s.OriginalRate) Then
            ReleaseIfIdle("Recovered – all groups at original rates")
            Return
        End If

        ' Resets the plateau and near-target streaks but not the recovery streak, so consecutive
        ' readings of 97% or more can recover on every pass.
        If recoveredGroups > 0 Then
            _lastDecision = Date.UtcNow
            _plateauStreak = 0
            _nearTargetStreak = 0
            RaiseEvent ThrottlingReleased($"Recovery (WeightedEff {weightedEff:F1}%)", recoveredGroups, String.Join("; ", details))
        End If
    End Sub
#End Region

#Region "Rollback"
    ''' <summary>
    ''' Undoes the newest escalation by restoring its previous rate. The state entry and its
    ''' AppliedTime are kept. A record whose group is no longer found is still consumed.
    ''' </summary>
    Private Sub PerformRollback(reason As String)
        If _rollbackStack.Count = 0 Then Return
        Dim record = _rollbackStack.Pop()
        Dim group = FindGroup(record.GroupId)
        If group Is Nothing Then Return
        group.UpdatePollingRateLive(record.PreviousRate)
        If _throttleStates.ContainsKey(record.GroupId) Then
            _throttleStates(record.GroupId).ThrottledRate = record.PreviousRate
            group.SetThrottleState(_throttleStates(record.GroupId).OriginalRate, record.PreviousRate)
        End If
        RaiseEvent ThrottlingReleased($"Rollback: {reason}", 1, $"Group {record.NewRate}ms→{record.PreviousRate}ms")
    End Sub
#End Region

#Region "Releases"
    ''' <summary>
    ''' With no states, only the flags are reset and no event is raised. Otherwise each group's
    ''' throttle state is cleared through ClearThrottleState; rates are not set here through
    ''' UpdatePollingRateLive.
    ''' </summary>
    Private Sub ReleaseIfIdle(reason As String)
        If _throttleStates.Count = 0 Then
            _isActive = False
            _currentLevel = ThrottleLevel.None
            Return
        End If

        For Each kvp In _throttleStates.ToList()
            Dim group = FindGroup(kvp.Key)
            If group IsNot Nothing Then group.ClearThrottleState()
        Next

        _throttleStates.Clear()
        _isActive = False
        _currentLevel = ThrottleLevel.None
        _lastDecision = Date.UtcNow
        RaiseEvent ThrottlingReleased(reason, 0, "All throttle states cleared")
    End Sub

#End Region

#Region "Status Text"
    ''' <summary>
    ''' Precedence is paused, then stabilizing, then the active level name, then the efficiency
    ''' bands: 97% and above is OPTIMAL, 95% STABLE, 85% MONITORING.
    ''' </summary>
    Private Function BuildStatusText(weightedEff As Double) As String
        If _isPaused Then Return "PAUSED"
        If _inStabilization Then Return "STABILIZING"
        If _isActive Then Return _currentLevel.ToString().ToUpper()
        If weightedEff >= 97.0 Then Return "OPTIMAL"
        If weightedEff >= TARGET_EFF Then Return "STABLE"
        If weightedEff >= _thresholds.EfficiencyWarning Then Return "MONITORING"
        Return "DEGRADED"
    End Function
#End Region

    Private Function FindGroup(groupId As Integer) As PollingGroup
        ' Returns the group holding the given key, or Nothing.
        Return _pgm.PollingGroups.Values.FirstOrDefault(Function(g) GetGroupId(g) = groupId)
    End Function

    ''' <summary>
    ''' Keyed by PollingGroup using its equality, so a group keeps its id for as long as it matches
    ''' the stored key.
    ''' </summary>
    Private Function GetGroupId(group As PollingGroup) As Integer
        Dim id As Integer
        If Not _groupIds.TryGetValue(group, id) Then
            _nextGroupId += 1
            id = _nextGroupId
            _groupIds(group) = id
        End If
        Return id
    End Function

#Region "ntoverhead"
    ''' <summary>
    ''' One applied escalation: the group, its rate before the change and the rate it was set to.
    ''' </summary>
    Private Class RollbackRecord
        Public Property GroupId As Integer
        Public Property PreviousRate As Integer
        Public Property NewRate As Integer
        Public Property AppliedAt As Date
    End Class

    ''' <summary>
    ''' Sets the flag first so that later calls such as StartMonitoring, PauseAdaptive and
    ''' DecisionLoop return early; a second call does nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        StopMonitoring()
    End Sub

    Public Function GetSpikeDetectionDiagnostics() As SpikeDetectionDiagnostics
        ' Minimal stub implementation to satisfy callers expecting diagnostics output
        Return New SpikeDetectionDiagnostics()
    End Function
#End Region

End Class
