Imports System.Threading

''' <summary>
''' Moves eligible polling groups step by step toward one balanced rate R*. Each move is kept or
''' reverted based on measured system TPS, headroom, quality and CIP health.
''' </summary>
Public Class PollingOptimizationEngine
    Implements IDisposable

    Public Event Info(ByVal message As String)
    Public Event Warning(ByVal message As String)
    Public Event [Error](ByVal message As String, ByVal ex As Exception)
    Public Event Progress(ByVal report As OptimizationProgressReport)
    Public Event Started()
    Public Event Completed(ByVal succeeded As Boolean)

    Private ReadOnly _pgm As PollingGroupManager
    Private _disposed As Boolean

    ' Tunables and constants
    Private Const MinRateMs As Integer = 50
    Private Const MinAbsoluteStepMs As Integer = 25
    Private Const BalanceToleranceMs As Integer = 5
    Private Const ImproveThreshold As Double = 0.005
    Private Const MaxLossToAccept As Double = 0.002
    Private Const MinRatioGainToAccept As Double = 0.02
    Private Const RatioTarget As Double = 0.8
    Private Const RatioHard As Double = 0.9
    Private Const QualityFloor As Double = 97.0
    Private Const StabilitySamples As Integer = 5
    Private Const GroupRatioEpsilon As Double = 0.02
    Private Const GroupTpsEpsilonPct As Double = 0.01
    Private Const SystemMaxRatioTarget As Double = 0.85
    Private Const EfficiencyEpsilon As Double = 0.001
    Private Shared ReadOnly StabilityTimeout As TimeSpan = TimeSpan.FromSeconds(10)
    Private Const OptimizeAtOrAboveEfficiency As Double = 99.999 ' Start optimizing once RealEff >= 99.999%

    ' Baseline metrics per group
    Private ReadOnly _baseline As New Dictionary(Of PollingGroup, (tps As Double, eff As Double, ratio As Double, rate As Integer))
    Private ReadOnly _plateauCount As New Dictionary(Of PollingGroup, Integer)

    ' Group selection and scheduling helpers
    Private Function MaxGroupRatio(ByVal groups As IEnumerable(Of PollingGroup)) As Double
        Try
            Dim mx As Double = 0.0
            For Each pgL In groups
                Dim m = GetGroupMetrics(pgL)
                If m.ratio > mx Then mx = m.ratio
            Next
            Return mx
        Catch
            Return 0
        End Try
    End Function

    Private Function GetSystemTps(ByVal groups As IEnumerable(Of PollingGroup)) As Double
        Try
            Return groups.Sum(Function(pg) pg.TagsPerSecond)
        Catch
            Return 0
        End Try
    End Function

    Public Sub New(ByVal pgm As PollingGroupManager)
        If pgm Is Nothing Then Throw New ArgumentNullException(NameOf(pgm))
        _pgm = pgm
    End Sub

    Private Async Function SampleSystemTpsAvgAsync(ByVal groups As List(Of PollingGroup), ByVal durationMs As Integer, ByVal intervalMs As Integer, ByVal ct As CancellationToken) As Task(Of Double)
        Dim samples As New List(Of Double)()
        Dim endAt As DateTime = DateTime.UtcNow.AddMilliseconds(durationMs)
        ' The loop body runs at least once, so the average always has a sample. 1200 ms at 200
        ' ms intervals gives roughly six samples.
        Do
            ct.ThrowIfCancellationRequested()
            samples.Add(GetSystemTps(groups))
            Await Task.Delay(intervalMs, ct)
        Loop While DateTime.UtcNow < endAt
        If samples.Count = 0 Then Return GetSystemTps(groups)
        Return samples.Average()
    End Function

    Private Async Function EstimateSystemCapacityTpsAsync(ByVal groups As List(Of PollingGroup), ByVal ct As CancellationToken) As Task(Of (cap As Double, rMax As Double, baseline As Double))
        Dim baseline = Await SampleSystemTpsAvgAsync(groups, 1200, 200, ct)
        ' Estimate worst ratio from metrics
        Dim rMax As Double = MaxGroupRatio(groups)
        ' A lower worst ratio means more headroom. Example: rMax 0.4 gives 0.8/0.4 = 2.0 (the
        ' cap); rMax 1.6 gives 0.5. With no ratio data the surplus is 1.5.
        Dim surplus As Double = If(rMax > 0, Math.Min(2.0, RatioTarget / rMax), 1.5)
        ' The capacity always falls between 0.8x and 2x the measured baseline. Example: 1000
        ' TPS with rMax 1.6 gives max(0.8, 0.5) × 1000 = 800 TPS.
        Dim cap As Double = baseline * Math.Max(RatioTarget, surplus)
        Return (cap:=cap, rMax:=rMax, baseline:=baseline)
    End Function

    Private Async Function WaitForGroupAndSystemStabilityAsync(ByVal groups As List(Of PollingGroup), ByVal target As PollingGroup, ByVal ct As CancellationToken) As Task(Of Boolean)
        Dim ratioHistory As New Queue(Of Double)()
        Dim tpsHistory As New Queue(Of Double)()
        Dim startTime As DateTime = DateTime.UtcNow
        Dim cadenceMs As Integer
        If target Is Nothing Then
            ' Use system cadence: max of current polling rates × 5
            Dim maxCurrentPollingRate As Integer = 0
            Try
                ' Max throws on an empty list, and the catch then falls back to the 1500 ms
                ' floor.
                maxCurrentPollingRate = Math.Max(0, groups.Max(Function(pg) pg.PollingRate))
            Catch
                maxCurrentPollingRate = 0
            End Try
            ' Example: a slowest rate of 400 ms gives a 2000 ms minimum wait. The maximum wait
            ' below stays 15 s unless the cadence exceeds 7.5 s.
            cadenceMs = Math.Max(1500, maxCurrentPollingRate * 5)
        Else
            cadenceMs = Math.Max(1500, target.PollingRate * 5)
        End If
        Dim minStableTime = startTime.AddMilliseconds(cadenceMs)
        Dim maxStableTime = startTime.AddMilliseconds(Math.Max(cadenceMs * 2, 15000))

        Do
            ct.ThrowIfCancellationRequested()

            ' If target group exists, sample its metrics
            Dim currentGroupRatioTarget As Double = 0.0
            Dim currentGroupTps As Double = 0.0
            If target IsNot Nothing Then
                Dim metrics = GetGroupMetrics(target)
                currentGroupRatioTarget = metrics.Item2
                currentGroupTps = target.TagsPerSecond

                ' Update historical samples for the target group (up to 5)
                ratioHistory.Enqueue(currentGroupRatioTarget)
                tpsHistory.Enqueue(currentGroupTps)
                While ratioHistory.Count > StabilitySamples
                    ratioHistory.Dequeue()
                End While
                While tpsHistory.Count > StabilitySamples
                    tpsHistory.Dequeue()
                End While
            End If

            ' System-wide worst-case ratio across active groups
            Dim systemMaxRatio As Double = MaxGroupRatio(groups)
            ' The system-wide ratio gate of 0.85 applies even when a single group is being
            ' watched.
            Dim ratiosStable = systemMaxRatio <= SystemMaxRatioTarget
            Dim tpsStable = True

            ' If target group has enough samples, evaluate its stability further
            If target IsNot Nothing Then
                ' Enforce min cadence timeframe if target exists
                If DateTime.UtcNow < minStableTime Then tpsStable = False

                ' Samples are 200 ms apart, so five samples need at least about 800 ms. The
                ' cadence floor of 1500 ms usually governs.
                If ratioHistory.Count < 5 OrElse tpsHistory.Count < 5 Then
                    tpsStable = False
                Else
                    ' 1) Ratio stability: max - min <= epsilon
                    Dim maxR As Double = ratioHistory.Max()
                    Dim minR As Double = ratioHistory.Min()
                    Dim ratioSpreadOK As Boolean = (maxR - minR) <= GroupRatioEpsilon

                    ' 2) TPS stability: 5-sample range <= 1% of group's average TPS
                    Dim maxGroupTps As Double = tpsHistory.Max()
                    Dim minGroupTps As Double = tpsHistory.Min()
                    Dim avgGroupTps As Double = tpsHistory.Average()
                    ' Example: five samples ranging 98..100 TPS with an average of 99 give a
                    ' spread of about 2%. That exceeds 1%, so the group is not yet steady.
                    Dim tpsRangePct As Double = If(avgGroupTps > 0, ((maxGroupTps - minGroupTps) / avgGroupTps), 0.0)
                    Dim tpsSpreadOK As Boolean = tpsRangePct <= GroupTpsEpsilonPct

                    ' Group readiness uses ratio-hold-steady and target-specific TPS hold-steady
                    If Not (ratioSpreadOK AndAlso tpsSpreadOK) Then tpsStable = False
                End If
            End If

            If target Is Nothing Then
                ' Wait for system readiness (system ratios) post rate-change
                If (DateTime.UtcNow < minStableTime) OrElse Not ratiosStable Then
                    ' not ready yet
                Else
                    Return True
                End If
            Else
                ' Group readiness (ratio and TPS criteria) + overall system ratio condition
                If tpsStable AndAlso ratiosStable Then
                    Return True
                End If
            End If
            ' Otherwise, keep looping until stability or system timeout
            If DateTime.UtcNow >= maxStableTime Then
                RaiseEvent Warning("[Optimize] Stability timeout - proceeding with evaluation")
                ' Callers in this class ignore this result, so evaluation always proceeds
                ' after a timeout.
                Return False
            End If

            ' Poll at a modest interval
            Await Task.Delay(200, ct)
        Loop
    End Function

    Public Async Function RunAsync(ByVal ct As CancellationToken) As Task(Of Boolean)
        ' Dispose only sets this flag; a run already in progress is not stopped.
        If _disposed Then Throw New ObjectDisposedException(NameOf(PollingOptimizationEngine))
        RaiseEvent Started()

        ' Pause adaptive throttling while optimizing; we don't need extra throttling on top of this
        Try
            ' Every return inside the following Try, including the early exits, reaches the
            ' Finally that resumes throttling. This happens even when pausing failed.
            _pgm.PauseAdaptiveThrottling("Optimize Polling", True)
            RaiseEvent Info("[Optimize] Paused Adaptive Throttling")
        Catch ex As Exception
            RaiseEvent Warning($"[Optimize] Could not pause Adaptive Throttling: {ex.Message}")
        End Try

        Try
            ' STEP 1) SELECT GROUPS: active groups that are polling
            Dim groups As List(Of PollingGroup)
            Try
                ' Only running groups with tags take part. If enumeration throws, the list is
                ' empty and the run ends with a warning.
                groups = _pgm.PollingGroups.Values.Where(Function(g) g IsNot Nothing AndAlso g.IsRunning AndAlso g.TagCount > 0).ToList()
            Catch
                groups = New List(Of PollingGroup)()
            End Try

            If groups.Count = 0 Then
                RaiseEvent Warning("[Optimize] No active polling groups")
                Return False
            End If

            ' STEP 2) RATE ALL GROUPS STABLE: ensure ratios have steadied, or wait until the stability timeout.
            Await WaitForGroupAndSystemStabilityAsync(groups, Nothing, ct)

            ' STEP 3) CAPTURE BASELINES
            ' 3a) Identify eligible groups at 100% real efficiency
            Dim eligible As New List(Of PollingGroup)()

            ' 3b) Capture baselines for all groups
            For Each g In groups
                Dim baseMetrics = GetGroupMetrics(g)
                Dim tpsBase As Double = g.TagsPerSecond
                ' The baseline is overwritten for every group on each run; entries persist
                ' across runs of the same engine instance.
                _baseline(g) = (tps:=tpsBase, eff:=baseMetrics.Item1, ratio:=baseMetrics.Item2, rate:=g.PollingRate)

                If Not _plateauCount.ContainsKey(g) Then _plateauCount(g) = 0

                RaiseEvent Progress(New OptimizationProgressReport With {.Timestamp = DateTime.UtcNow, .GroupRateMs = g.PollingRate, .OldRateMs = g.PollingRate, .NewRateMs = g.PollingRate, .TagCount = g.TagCount, .Efficiency = baseMetrics.Item1, .Ratio = baseMetrics.Item2, .TagsPerSecond = g.TagsPerSecond,
                    .Message = $"[Optimize] Baseline captured (Eff={baseMetrics.Item1:F1}% Ratio={baseMetrics.Item2:F2} TPS={g.TagsPerSecond:F1})"})

                ' Selection criterion: only groups at or above 99.999% real efficiency
                Dim eff As Double = ComputeRealEfficiencyPercent(g)
                If eff >= OptimizeAtOrAboveEfficiency Then
                    eligible.Add(g)
                Else
                    RaiseEvent Info($"[Optimize] Skipping group at {g.PollingRate}ms (RealEff={eff:F1}% < 100%)")
                End If
            Next

            ' If nothing qualifies, end early
            If eligible.Count = 0 Then
                RaiseEvent Warning("[Optimize] No eligible groups at 100% efficiency to optimize")
                Return False
            End If

            ' STEP 4) CALCULATE CAPACITY AND CALCULATE AVERAGE TPS
            ' 4a) Estimate total system capacity (cap, worst ratio, baseline TPS) using all groups
            Dim est = Await EstimateSystemCapacityTpsAsync(groups, ct)
            Dim cap As Double = est.cap
            Dim rMax As Double = est.rMax
            Dim tnow As Double = est.baseline

            ' 4b) Capacity headroom for redeploy of the fixed load of all excluded groups
            Dim Lfixed As Double = groups.Except(eligible).Sum(Function(pg) pg.TagsPerSecond)
            Dim Neligible As Integer = eligible.Sum(Function(pg) pg.TagCount)
            ' Only 98% of the estimated capacity is budgeted. The TPS of non-eligible groups
            ' is subtracted first because their rates are never changed.
            Dim spare As Double = cap * 0.98 - Lfixed
            If spare <= 0 OrElse Neligible <= 0 Then
                RaiseEvent Warning("[Optimize] No capacity headroom to redeploy for eligible groups")
                Return False
            End If

            ' STEP 5) ESTIMATE BALANCED RATE R*
            Dim Rstar As Integer = CInt(Math.Ceiling(1000.0 * Neligible / spare))
            Rstar = Math.Max(MinRateMs, Rstar)
            ' Slowest groups are worked first, and larger groups go first on equal rates.
            Dim workingGroups = eligible.OrderByDescending(Function(g) g.PollingRate).ThenByDescending(Function(g) g.TagCount).ToList()

            RaiseEvent Info($"[Optimize] Capacity estimate: Cap≈{cap:F1} TPS, rMax={rMax:F2}, baseline={tnow:F1} TPS")
            RaiseEvent Info($"[Optimize] Fixed load={Lfixed:F1} TPS, Eligible tags={Neligible}, Balanced target rate R*={Rstar}ms")
            RaiseEvent Info($"[Optimize] Eligible order (slowest→fastest): {String.Join(", ", workingGroups.Select(Function(x) $"{x.PollingRate}ms"))}")

            ' Track groups that reach/meet the R* plateau so we stop re-examining them
            Dim plateauGroups As New HashSet(Of PollingGroup)()
            ' Groups rolled back or whose efficiency dropped keep their current rate
            Dim rejectedGroups As New HashSet(Of PollingGroup)()

            ' STEP 6) WORK EACH GROUP timing TOWARD R*; working slower group rates first.
            ' Only groups at RealEff >= 99.999% are moved; groups that drop below are finalized.
            ' Rounds repeat while any group made progress.
            Dim round As Integer = 0
            Do While True
                round += 1

                Dim roundMadeProgress As Boolean = False
                ' The filter has side effects: it finalizes and logs groups whose real
                ' efficiency fell. ToList runs it exactly once per round. A group dropped here
                ' never comes back in this run, because filtering starts from the previous
                ' round's list.
                workingGroups = workingGroups.Where(Function(g)
                                                        Dim stillEligible As Boolean = ComputeRealEfficiencyPercent(g) >= OptimizeAtOrAboveEfficiency
                                                        If Not stillEligible Then rejectedGroups.Add(g)
                                                        If Not stillEligible AndAlso Not plateauGroups.Contains(g) Then
                                                            plateauGroups.Add(g)
                                                            Dim effNow As Double = ComputeRealEfficiencyPercent(g)
                                                            RaiseEvent Info($"[Optimize] Finalize {g.PollingRate}ms (RealEff dropped to {effNow:F1}%)")
                                                        End If
                                                        Return stillEligible
                                                    End Function).OrderByDescending(Function(g) g.PollingRate).ThenByDescending(Function(g) g.TagCount).ToList()
                If workingGroups.Count = 0 Then Exit Do

                For Each g In workingGroups
                    ct.ThrowIfCancellationRequested()
                    ' Finalized groups stay in the list but are skipped. The outer loop ends
                    ' once a whole round accepts nothing.
                    If plateauGroups.Contains(g) Then Continue For

                    ' ALWAYS optimize from 100%... i.e. anything less than 100% is not a candidate.
                    Dim preEff As Double = ComputeRealEfficiencyPercent(g)
                    If preEff < OptimizeAtOrAboveEfficiency Then
                        plateauGroups.Add(g)
                        rejectedGroups.Add(g)
                        RaiseEvent Info($"[Optimize] Guard-skip {g.PollingRate}ms (RealEff={preEff:F1}% < 100%)")
                        Continue For
                    End If

                    ' Reliability guard: skip if group connection is unhealthy
                    If Not g.ConnectionHealthy Then
                        plateauGroups.Add(g)
                        Continue For
                    End If

                    ' Skip near floor
                    If g.PollingRate <= MinRateMs + 1 Then
                        plateauGroups.Add(g)
                        Continue For
                    End If

                    ' If already near or at R*, avoid further optimization
                    If Math.Abs(g.PollingRate - Rstar) <= BalanceToleranceMs Then
                        plateauGroups.Add(g)
                        Continue For
                    End If

                    ' Step size
                    Dim metrics = GetGroupMetrics(g)
                    Dim stepPct = ComputeOptimizationStepPct(metrics.ratio, _plateauCount(g))
                    Dim oldRate As Integer = g.PollingRate

                    ' Proportional step toward R* with 25ms min absolute movement
                    Dim newRate As Integer = If(oldRate > Rstar,
                        Math.Max(Rstar, Math.Max(MinRateMs, Math.Min(CInt(oldRate * (1.0 - stepPct)), oldRate - MinAbsoluteStepMs))),
                        Math.Min(Rstar, Math.Max(MinRateMs, Math.Max(CInt(oldRate * (1.0 + stepPct)), oldRate + MinAbsoluteStepMs))))

                    ' Example of the step above: at 500 ms with a 10% step and R* = 200,
                    ' min(450, 475) gives 450 ms. At 220 ms, 195 is clamped up to 200, so the
                    ' last step lands exactly on R*.
                    If newRate = oldRate Then
                        plateauGroups.Add(g)
                        Continue For
                    End If

                    ' Baseline before change
                    ' Sample system TPS for 600 milliseconds at 200 millisecond intervals
                    Dim spb As Double = Await SampleSystemTpsAvgAsync(groups, 600, 200, ct)

                    ' Apply the polling rate and let the system settle (using min-cadence and max-timeout logic)
                    g.UpdatePollingRateLive(newRate)
                    RaiseEvent Progress(New OptimizationProgressReport With {.Timestamp = DateTime.UtcNow, .GroupRateMs = oldRate, .OldRateMs = oldRate, .NewRateMs = newRate, .TagCount = g.TagCount, .Efficiency = metrics.eff, .Ratio = metrics.ratio, .TagsPerSecond = g.TagsPerSecond,
                        .Message = $"[Optimize] Move toward R*: {oldRate}ms → {newRate}ms (R*={Rstar}ms, step {stepPct * 100:F1}% | Δ{newRate - oldRate}ms)"})
                    Await WaitForGroupAndSystemStabilityAsync(groups, g, ct)

                    ' Post sample
                    Dim spa As Double = Await SampleSystemTpsAvgAsync(groups, 800, 200, ct)

                    ' Evaluate the group change on measured system TPS, headroom, quality and CIP health.
                    Dim postAvg As Double = spa
                    Dim groupRatio As Double = GetGroupMetrics(g).ratio
                    Dim headroomOK As Boolean = (MaxGroupRatio(groups) <= RatioHard)
                    ' Example: 2000 TPS before and 2012 after gives +0.6%, which clears the
                    ' 0.5% gain threshold. The loss path needs the after sample to stay above
                    ' 1996.
                    Dim sysImprove As Double = If(spb > 0, ((postAvg - spb) / spb), 0.0)
                    Dim qOK As Boolean = (g.QualitySuccessRate >= QualityFloor)
                    Dim cipOK As Boolean = True
                    Try
                        Dim st = g.BulkReadEngine?.GetRealTimeCipStats()
                        ' Any nonzero service error or bulk-read failure count rejects the
                        ' change. If the stats cannot be read, CIP counts as OK.
                        If st IsNot Nothing Then cipOK = (st.ServiceErrors = 0 AndAlso st.BulkReadFailures = 0)
                    Catch
                        cipOK = True
                    End Try
                    ' Accept when headroom, quality, and CIP are clean AND any real gain or tiny capacity-tradeoff
                    ' as long as the change moves the group closer to R*.
                    Dim movedTowardStar As Boolean = Math.Abs(newRate - Rstar) < Math.Abs(oldRate - Rstar)
                    ' AndAlso binds tighter than OrElse, so a system gain of at least 0.5%
                    ' accepts on its own. The small-loss path (loss under 0.2%) also needs the
                    ' move to be toward R* and the group ratio to be at most 0.8.
                    Dim tradeoffAllowed As Boolean = (sysImprove >= ImproveThreshold) OrElse (sysImprove > -MaxLossToAccept) AndAlso (movedTowardStar) AndAlso (groupRatio <= RatioTarget)

                    If headroomOK AndAlso cipOK AndAlso qOK AndAlso tradeoffAllowed Then
                        Dim newMetrics = GetGroupMetrics(g)
                        ' The baseline is updated only on acceptance, so rolled-back rates
                        ' never replace it.
                        _baseline(g) = (tps:=g.TagsPerSecond, eff:=newMetrics.Item1, ratio:=newMetrics.Item2, rate:=g.PollingRate)
                        roundMadeProgress = True
                        RaiseEvent Progress(New OptimizationProgressReport With {.Timestamp = DateTime.UtcNow, .GroupRateMs = g.PollingRate, .OldRateMs = oldRate, .NewRateMs = g.PollingRate, .TagCount = g.TagCount, .Efficiency = newMetrics.Item1, .Ratio = newMetrics.Item2, .TagsPerSecond = g.TagsPerSecond,
                            .Message = $"[Optimize] ACCEPT toward R*: sysΔTPS={sysImprove * 100:F2}% ratio={newMetrics.Item2:F2} (R*={Rstar}ms)"})
                    Else
                        ' Revert change
                        g.UpdatePollingRateLive(oldRate)
                        ' A rejected group is not retried in this run.
                        plateauGroups.Add(g)
                        rejectedGroups.Add(g)
                        Dim reason As String = $"sysΔTPS={sysImprove * 100:F2}%"
                        If Not headroomOK Then reason &= " headroom"
                        If Not qOK Then reason &= " quality"
                        If Not cipOK Then reason &= " CIP"
                        ' Old and new are swapped here so the report describes the revert
                        ' itself.
                        RaiseEvent Progress(New OptimizationProgressReport With {.Timestamp = DateTime.UtcNow, .GroupRateMs = oldRate, .OldRateMs = newRate, .NewRateMs = oldRate, .TagCount = g.TagCount, .Efficiency = metrics.eff, .Ratio = groupRatio, .TagsPerSecond = g.TagsPerSecond,
                            .Message = $"[Optimize] ROLLBACK (toward R* denied) – {reason}"})
                    End If
                Next

                ' Stop when no one made progress this round (they are as close as they can reasonably get)
                If Not roundMadeProgress Then Exit Do
            Loop

            ' STEP 7) RATE OPTIMIZED GROUPS TO ACHIEVE THE BALANCED AVERAGE TOWARD R*
            Dim equalized As Integer = 0
            For Each g In eligible
                If rejectedGroups.Contains(g) Then Continue For
                Dim currentRate As Integer = g.PollingRate
                If Math.Abs(currentRate - Rstar) > BalanceToleranceMs Then
                    Dim oldRate As Integer = currentRate
                    ' This moves the group to R* ± 5 ms on the side it came from, not onto R*
                    ' itself. Example: with R* = 200, a group at 320 goes to 205 and one at
                    ' 150 goes to 195. There is no throughput, quality or CIP check and no
                    ' rollback here. It skips groups that were rolled back or whose efficiency
                    ' dropped.
                    Dim newRate As Integer = If(currentRate > Rstar, Math.Max(Rstar, Rstar + BalanceToleranceMs), Math.Min(Rstar, Rstar - BalanceToleranceMs))
                    ' The 50 ms floor also applies when R* − 5 would fall below it.
                    newRate = Math.Max(MinRateMs, newRate)

                    g.UpdatePollingRateLive(newRate)
                    equalized += 1
                    RaiseEvent Progress(New OptimizationProgressReport With {.Timestamp = DateTime.UtcNow, .GroupRateMs = newRate, .OldRateMs = oldRate, .NewRateMs = newRate, .TagCount = g.TagCount, .Efficiency = GetGroupMetrics(g).Item1, .Ratio = GetGroupMetrics(g).Item2, .TagsPerSecond = g.TagsPerSecond,
                        .Message = $"[Optimize] Equalize to R*: {oldRate}ms → {newRate}ms (R*={Rstar}ms)"})
                End If
            Next

            ' If we equalized any, allow systems to render a stable state before wrapping up
            If equalized > 0 Then
                Await WaitForGroupAndSystemStabilityAsync(groups, Nothing, ct)
            End If

            RaiseEvent Info("[Optimize] Completed")
            RaiseEvent Completed(True)
            Return True
        Catch ex As OperationCanceledException
            RaiseEvent Warning($"[Optimize] Cancelled: {ex.Message}")
            RaiseEvent Completed(False)
            Return False
        Catch ex As Exception
            RaiseEvent [Error]($"[Optimize] Failed: {ex.Message}", ex)
            RaiseEvent Completed(False)
            Return False
        Finally
            Try
                _pgm.ResumeAdaptiveThrottling(8)
                RaiseEvent Info("[Optimize] Resumed Adaptive Throttling")
            Catch
            End Try
        End Try
    End Function

    Private Function GetGroupMetrics(ByVal g As PollingGroup) As (eff As Double, ratio As Double)
        Try
            ' Expected TPS is tags × 1000 / rate. Example: 100 tags at 250 ms gives 400 TPS.
            ' Efficiency is capped at 100%.
            Dim expectedTps As Double = If(g.PollingRate > 0, (g.TagCount * 1000.0 / g.PollingRate), 0.0)
            Dim actualTps As Double = g.TagsPerSecond
            Dim efficiency As Double = If(expectedTps > 0, Math.Min(100.0, (actualTps / expectedTps * 100.0)), 0.0)
            Dim lastResponseMs As Double = g.GetLastResponseTime()
            ' The ratio is response time over polling interval, clamped to 0..2. Example: a
            ' 200 ms response at 250 ms gives 0.8, which is RatioTarget.
            Dim ratio As Double = If(g.PollingRate > 0, Math.Max(0.0, Math.Min(2.0, lastResponseMs / g.PollingRate)), 0.0)
            Return (efficiency, ratio)
        Catch
            Return (0, 0)
        End Try
    End Function

    ''' <summary>
    ''' The step percentage grows with distance below the 0.8 ratio, and each plateau count adds
    ''' 3%, up to 9%. Example: ratio 0.3 with plateau 0 gives 0.05 + 0.5 × 0.4 = 0.25, clamped
    ''' to 20%. Any ratio at or above 0.8 gives 5%.
    ''' </summary>
    Private Function ComputeOptimizationStepPct(ByVal ratio As Double, ByVal plateau As Integer) As Double
        Dim effort = 0.05 + (Math.Max(0.0, RatioTarget - ratio)) * 0.4
        Dim boost = Math.Min(0.03 * Math.Max(0, plateau), 0.09)
        Dim final = effort + boost
        Return Math.Max(0.05, Math.Min(0.2, final)) ' 5%..20%
    End Function
    ''' <summary>
    ''' Unlike GetGroupMetrics, this value is not capped at 100. Groups reading faster than
    ''' expected also pass the 99.999% eligibility check.
    ''' </summary>
    Private Function ComputeRealEfficiencyPercent(ByVal g As PollingGroup) As Double
        Try
            Dim expectedTps As Double = If(g.PollingRate > 0 AndAlso g.TagCount > 0, (g.TagCount * 1000.0 / g.PollingRate), 0.0)
            Dim actualTps As Double = g.TagsPerSecond
            Return If(expectedTps > 0, (actualTps / expectedTps * 100.0), 0.0)
        Catch
            Return 0.0
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _disposed = True
    End Sub
End Class
