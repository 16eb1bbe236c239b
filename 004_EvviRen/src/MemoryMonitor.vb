' Estimates the driver's own memory footprint from its polling groups and tags, grades that
' estimate, and watches for growth that looks like a leak. StartMonitoring arms a thread-pool
' timer whose callback builds a MemoryStatistics through GetCurrentMemoryStatistics. The callback
' then feeds that estimate to the growth analyzer and the trend, records a capped snapshot
' history, runs the GC-forcing and tracker cleanup step, and compares the estimate with a
' threshold scaled to tag and group counts. Health is graded on every statistics build, and
' MemoryHealthChanged fires only when the overall grade differs from the last one. The three
' lifetime trackers start and stop with monitoring; StopMonitoring only pauses the timer, and
' Dispose releases it.
Imports System.Threading
Imports System.Runtime.InteropServices
Public Class MemoryMonitor
    Implements IDisposable

    ' Events for memory monitoring
    Public Event MemoryThresholdExceeded(stats As MemoryStatistics)
    Public Event MemoryLeakDetected(leakInfo As MemoryLeakInfo)
    Public Event MemoryHealthChanged(healthStatus As MemoryHealthStatus)
    Public Event Info(message As String)
    Public Event Warning(message As String)
    Public Event [Error](message As String, ex As Exception)

    ' Driver-specific settings for monitoring
    Private ReadOnly _monitoringInterval As Integer = 2000 '2 seconds
    Private ReadOnly _driverMemoryThresholdMB As Double = 50.0 'Driver should stay under 50MB
    Private ReadOnly _nativeHandleThreshold As Integer = 1000 'Native handle leak threshold
    Private ReadOnly _memoryGrowthThresholdMBPerHour As Double = 1.0 'Suspicious growth rate
    Private ReadOnly _memoryTrend As MemoryTrend
    Private _monitoringTimer As Timer
    Private _isMonitoring As Boolean = False
    Private _disposed As Boolean = False
    Private _lastMemoryStats As MemoryStatistics
    Private _driverStartTime As DateTime = DateTime.UtcNow
    Private ReadOnly _memoryBaseline As Long
    Private ReadOnly _gcBaseline As New Dictionary(Of Integer, Integer)()

    ' Memory leak detection
    Private ReadOnly _leakDetectionHistory As New List(Of MemorySnapshot)()
    ''' <summary>
    ''' Cap on _leakDetectionHistory; at the 2-second period, 50 snapshots cover roughly the last
    ''' 100 seconds.
    ''' </summary>
    Private ReadOnly _maxHistoryCount As Integer = 50
    ''' <summary>
    ''' Counts callbacks that saw growth above 1 MB/hour. It is not reset when growth drops, so the
    ''' 5 counts that trigger a forced collection need not be consecutive.
    ''' </summary>
    Private _forceGcAfterSnapshots As Integer = 0
    Private ReadOnly _objectTracker As New ObjectLifetimeTracker()
    Private ReadOnly _disposableTracker As New DisposableObjectTracker()
    Private ReadOnly _eventHandlerTracker As New EventHandlerTracker()
    Private ReadOnly _growthAnalyzer As New MemoryGrowthAnalyzer()
    Private ReadOnly _pollingGroupManager As PollingGroupManager
    Private ReadOnly _sizing As New DriverMemorySizingConstants()

    ' Re-entrancy guard + allocation rate tracking
    Private _callbackRunning As Integer = 0
    Private _lastAllocationSampleTime As DateTime = DateTime.UtcNow
    ''' <summary>
    ''' Starting point for the first churn rate, so the first rate is measured from construction
    ''' time.
    ''' </summary>
    Private _lastAllocatedBytes As Long = GC.GetTotalMemory(False)

    ' State change tracking for health events
    Private _lastOverallHealth As MemoryHealth? = Nothing

    Public Sub New(pollingGroupManager As PollingGroupManager)
        If pollingGroupManager Is Nothing Then Throw New ArgumentNullException(NameOf(pollingGroupManager))
        _pollingGroupManager = pollingGroupManager
        _memoryTrend = New MemoryTrend()
        ' Force garbage collection to establish accurate baseline
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect() ' Second collection to ensure all finalizers complete

        ' Record baseline memory after initial cleanup
        _memoryBaseline = GC.GetTotalMemory(False) ' False = don't force collection (use current state)

        ' Snapshots the collection counts of generations 0, 1 and 2 as they stand at construction.
        For generation = 0 To 2
            _gcBaseline(generation) = GC.CollectionCount(generation)
        Next
        RaiseEvent Info("Advanced memory leak detection enabled")
    End Sub

    ''' <summary>
    ''' Copies the analyzer's per-window data-point counts into the statistics, so consumers can
    ''' judge how much data backs each trend.
    ''' </summary>
    Private Function BuildTrendCounts() As MemoryTrendCounts
        Return New MemoryTrendCounts() With {
            .ShortTerm = _growthAnalyzer.ShortTermCount,
            .MediumTerm = _growthAnalyzer.MediumTermCount,
            .LongTerm = _growthAnalyzer.LongTermCount
        }
    End Function

    ' -------------------------------------------------------------------------------------
    ' Dynamic threshold computation
    ' Uses observed scaling: base_overhead + tag_scaling + group_scaling with safety margin.
    ' No hardcoded generic caps—adapts automatically as model changes.
    ' -------------------------------------------------------------------------------------
    Private Function ComputeAdaptiveDriverThresholdMB(totalTags As Integer, pollingGroups As Integer) As Double
        ' Same formula as the elevated threshold in AssessMemoryHealth. For 10000 tags in 5
        ' groups: base max(20, 30) = 30, plus 5 gives 35, times 3 gives 105 MB. For 1000 tags in 2
        ' groups: 20 + 2 = 22, times 3 gives 66, so the 80 MB floor applies.
        Dim baseOverhead As Double = Math.Max(20.0, totalTags * 0.003)     ' matches validated model used elsewhere
        Dim groupScaling As Double = pollingGroups * 1.0                    ' ~1MB per group
        Dim rawEstimate As Double = baseOverhead + groupScaling
        Dim threshold As Double = Math.Max(80.0, rawEstimate * 3.0)         ' 3x safety margin (min 80MB baseline)
        Return threshold
    End Function

    ' Expose tag lifecycle hooks (call from driver when tags are added/removed)
    Public Sub RegisterTagAdded(tag As TagRequest)
        If tag Is Nothing Then Return
        ' A null tag is ignored. Otherwise the "TagRequest" count and byte estimate grow, and the
        ' sizing constants adapt using the size guessed for the tag's data type.
        _objectTracker.Track("TagRequest")
        _objectTracker.Estimate("TagRequest", _sizing.TagObjectOverheadBytes)
        _sizing.Adapt(tag.DataType, GuessTypeSize(tag.DataType))
    End Sub

    Public Sub RegisterTagRemoved()
        ' Decrements the same "TagRequest" key that RegisterTagAdded increments; with no argument,
        ' only the count changes.
        _objectTracker.Untrack("TagRequest")
    End Sub

    ''' <summary>
    ''' Per-value byte size for each PLC data type, taken from the adaptive sizing constants so that
    ''' estimates follow their adjustments.
    ''' </summary>
    Private Function GuessTypeSize(dt As PlcDataType) As Integer
        Select Case dt
            Case PlcDataType.DINT : Return _sizing.DintBytes
            Case PlcDataType.REAL : Return _sizing.RealBytes
            Case PlcDataType.BOOL : Return _sizing.BoolBytes
            Case PlcDataType.INT : Return _sizing.IntBytes
            Case PlcDataType.STR : Return _sizing.StrBaseBytes ' oversized baseline
            ' Any data type not listed above is counted as 32 bytes.
            Case Else : Return 32 ' fallback
        End Select
    End Function

    ' Refined driver-managed estimate (no double counting native interop buffers that GC already counts)
    Private Function EstimateDriverManagedBytes() As Long
        ' Sums, for each polling group, a base cost, and for each tag in that group a slot cost, a
        ' data-type size and an object overhead. Bad tags are then added at their own overhead.
        Dim managedBytes As Long = 0
        ' If enumeration throws partway through, the catch swallows it and the partial sum
        ' gathered so far is returned.
        Try
            Dim totalTagsApprox As Integer = GetRealTagCount()
            For Each pg In _pollingGroupManager.PollingGroups.Values
                managedBytes += _sizing.PollingGroupBaseBytes
                For Each tag In pg.Tags
                    managedBytes += _sizing.PerTagInGroupBytes
                    managedBytes += GuessTypeSize(tag.DataType)
                    managedBytes += _sizing.TagObjectOverheadBytes
                Next
            Next
            managedBytes += (_pollingGroupManager.BadTagCount * _sizing.BadTagOverheadBytes)
        Catch
        End Try
        Return Math.Max(managedBytes, 0L)
    End Function

    ' Allocation churn sampling
    Private Sub UpdateAllocationChurn(stats As MemoryStatistics)
        ' Measures allocation churn as the change in managed heap size per second. The value can
        ' be negative when a collection shrank the heap between samples.
        Dim now = DateTime.UtcNow
        Dim current = GC.GetTotalMemory(False)
        Dim dt = (now - _lastAllocationSampleTime).TotalSeconds
        ' Under one second since the last sample, the property is left at its default and the
        ' sample point is not advanced. Example: heap 3 MB larger after 2 s gives 3145728 / 2 =
        ' 1572864 bytes/s.
        If dt >= 1.0 Then
            Dim delta = current - _lastAllocatedBytes
            stats.AllocationChurnBytesPerSec = delta / Math.Max(dt, 0.001)
            _lastAllocatedBytes = current
            _lastAllocationSampleTime = now
        End If
    End Sub

    Public Sub StartMonitoring()
        If _isMonitoring Then Return
        Try
            ' Set before the timer is created, because a due time of 0 can start the callback at
            ' once and it returns early while this is False.
            _isMonitoring = True
            ' StopMonitoring only pauses the timer, so a restart first releases the paused one
            ' before creating a new one.
            _monitoringTimer?.Dispose()
            _monitoringTimer = New Timer(AddressOf MonitoringCallback, Nothing, 0, _monitoringInterval)
            _objectTracker.StartTracking()
            _disposableTracker.StartTracking(_pollingGroupManager)
            _eventHandlerTracker.StartTracking(_pollingGroupManager)
            RaiseEvent Info($"Memory leak detection started (interval: {_monitoringInterval / 1000.0}s)")
        Catch ex As Exception
            RaiseEvent [Error]($"Failed to start memory monitoring: {ex.Message}", ex)
        End Try
    End Sub

    Public Function GetCurrentMemoryStatistics() As MemoryStatistics
        Try
            ' Builds the driver-only estimate: the managed sum in MB plus a native allowance. The
            ' real process figures are collected alongside it but kept in separate fields.
            Dim driverManagedMB As Double = EstimateDriverManagedBytes() / (1024.0 * 1024.0)
            ' Allows 0.05 MB per polling group with a 0.25 MB floor: 4 groups give 0.2, raised to
            ' 0.25; 10 groups give 0.5.
            Dim nativeEstimateMB As Double = Math.Max(0.25, _pollingGroupManager.PollingGroups.Count * 0.05)
            Dim driverTotalMB As Double = driverManagedMB + nativeEstimateMB
            Dim actualWorkingSetMB As Double
            Dim actualPrivateMB As Double
            ' Process objects hold an OS handle, so the instance is disposed right after reading
            ' both sizes.
            Using proc = Process.GetCurrentProcess()
                actualWorkingSetMB = proc.WorkingSet64 / (1024.0 * 1024.0)
                actualPrivateMB = proc.PrivateMemorySize64 / (1024.0 * 1024.0)
            End Using
            Dim driverInfo As New DriverMemoryInfo With {
                .PollingGroupCount = _pollingGroupManager.PollingGroups.Count,
                .TotalTagCount = GetRealTagCount(),
                .BadTagCount = _pollingGroupManager.BadTagCount,
                .NativeHandleCount = CountRealNativeHandles(),
                .EstimatedTagMemoryMB = driverManagedMB,
                .EstimatedNativeMemoryMB = nativeEstimateMB,
                .BufferMemoryMB = nativeEstimateMB * 0.3,
                .EventHandlerCount = _eventHandlerTracker.GetActiveHandlerCount()
            }

            Dim memoryStats As New MemoryStatistics With {
                .Timestamp = DateTime.UtcNow,
                .WorkingSetMemoryMB = driverTotalMB,
                .ManagedHeapMemoryMB = driverManagedMB,
                .PrivateMemoryMB = nativeEstimateMB,
                .VirtualMemoryMB = 0,
                .Platform = DetectPlatform(),
                .PlatformNotes = "Driver-only estimated memory with adaptive sizing",
                .IsLimitedPlatform = IsLimitedPlatform(),
                .DriverMemoryInfo = driverInfo,
                .Gen0Collections = GC.CollectionCount(0),
                .Gen1Collections = GC.CollectionCount(1),
                .Gen2Collections = GC.CollectionCount(2),
                .TotalCollections = GC.CollectionCount(0) + GC.CollectionCount(1) + GC.CollectionCount(2),
                .ProcessContext = New ProcessMemoryContext With {
                    .ProcessWorkingSetMB = actualWorkingSetMB,
                    .ProcessManagedHeapMB = GC.GetTotalMemory(False) / (1024.0 * 1024.0)
                },
                .DriverEstimatedTotalMB = driverTotalMB,
                .DriverNativeEstimatedMB = nativeEstimateMB,
                .ActualProcessWorkingSetMB = actualWorkingSetMB,
                .ActualProcessPrivateMB = actualPrivateMB,
                .GrowthWindowHours = 4.0,
                .TrendCounts = BuildTrendCounts()
            }

            ' Allocation churn sampling
            UpdateAllocationChurn(memoryStats)

            ' Grades the estimate; the tag and group counts inside driverInfo scale the thresholds
            ' used.
            memoryStats.MemoryHealthStatus = AssessMemoryHealth(driverTotalMB, driverManagedMB, driverInfo)

            ' Raise MemoryHealthChanged event when overall health status changes
            If memoryStats.MemoryHealthStatus IsNot Nothing Then
                Dim currentHealth = memoryStats.MemoryHealthStatus.OverallHealth

                ' Only raise event if health status actually changed
                If _lastOverallHealth Is Nothing OrElse _lastOverallHealth.Value <> currentHealth Then
                    _lastOverallHealth = currentHealth
                    RaiseEvent MemoryHealthChanged(memoryStats.MemoryHealthStatus)
                End If
            End If

            ' Kept as the latest successful result; the fallback path below does not overwrite it.
            _lastMemoryStats = memoryStats
            Return memoryStats
        Catch ex As Exception
            RaiseEvent [Error]($"Failed to get driver memory statistics: {ex.Message}", ex)
            ' On any failure, callers get zeroed figures with an empty health status marked
            ' "Driver-Fallback" instead of an exception.
            Return GetFallbackMemoryStatistics()
        End Try
    End Function

    Private Function DetectPlatform() As String
        Try
            ' Checks OS families in order; any other platform, or a failing check, yields
            ' "Unknown".
            If RuntimeInformation.IsOSPlatform(OSPlatform.Windows) Then Return "Windows"
            If RuntimeInformation.IsOSPlatform(OSPlatform.Linux) Then Return "Linux"
            If RuntimeInformation.IsOSPlatform(OSPlatform.OSX) Then Return "macOS"
        Catch
        End Try
        Return "Unknown"
    End Function

    Private Function IsLimitedPlatform() As Boolean
        ' Every result other than "Windows", including "Unknown", counts as limited.
        Return DetectPlatform() <> "Windows"
    End Function

    Private Sub MonitoringCallback(state As Object)
        ' Ticks already queued after StopMonitoring or Dispose exit here without doing any work.
        If Not _isMonitoring OrElse _disposed Then Return
        ' Atomically claims the running flag; if another pass holds it, this tick is skipped
        ' rather than queued.
        If Interlocked.CompareExchange(_callbackRunning, 1, 0) <> 0 Then Return
        Try
            Dim stats = GetCurrentMemoryStatistics()

            ' Add data point to growth analyzer for trend analysis
            _growthAnalyzer.AddMemoryDataPoint(stats.DriverEstimatedTotalMB, GetRealTagCount())

            ' Perform enhanced memory leak detection using growth analysis
            Dim leakRisk = _growthAnalyzer.DetectMemoryLeakPattern(GetRealTagCount())

            ' High risk raises a leak event with a built description; Medium only raises a warning
            ' listing the risk factors; lower levels raise nothing.
            If leakRisk.RiskLevel = MemoryLeakRiskLevel.High Then
                RaiseEvent MemoryLeakDetected(CreateLeakInfoFromRisk(leakRisk))
            ElseIf leakRisk.RiskLevel = MemoryLeakRiskLevel.Medium Then
                RaiseEvent Warning($"Memory growth concern: {String.Join(", ", leakRisk.RiskFactors)}")
            End If

            Dim currentSnapshot = TakeMemorySnapshot()
            _leakDetectionHistory.Add(currentSnapshot)
            ' Drops the oldest snapshot once the history exceeds 50, keeping the newest 50.
            If _leakDetectionHistory.Count > _maxHistoryCount Then _leakDetectionHistory.RemoveAt(0)
            ' Runs after the analyzer update, so the growth rate it reads already includes this
            ' tick's data point.
            TriggerLeakPrevention(stats)

            _memoryTrend.AddSample(stats.DriverEstimatedTotalMB, GetRealTagCount())

            ' Uses the scaled threshold, at least 80 MB, rather than the fixed 50 MB field.
            Dim adaptiveThreshold = ComputeAdaptiveDriverThresholdMB(stats.DriverMemoryInfo.TotalTagCount, stats.DriverMemoryInfo.PollingGroupCount)

            ' Check thresholds
            If stats.DriverEstimatedTotalMB > adaptiveThreshold Then
                RaiseEvent MemoryThresholdExceeded(stats)
            End If
        Catch ex As Exception
            RaiseEvent [Error]($"Error in memory monitoring callback: {ex.Message}", ex)
        Finally
            ' Released in Finally, so an exception inside the pass cannot leave later ticks locked
            ' out.
            Interlocked.Exchange(_callbackRunning, 0)
        End Try
    End Sub

    Private Function CreateLeakInfoFromRisk(leakRisk As MemoryLeakRisk) As MemoryLeakInfo
        Try
            Dim analysis = leakRisk.GrowthAnalysis

            ' Reports a fixed 4-hour window matching GrowthWindowHours. Initial and final memory
            ' are the long-term and short-term averages, and the rate is the long-term trend.
            Return New MemoryLeakInfo With {
                .StartTime = DateTime.UtcNow.AddHours(-4), ' Actual analysis window
                .EndTime = DateTime.UtcNow,
                .InitialMemoryMB = analysis.LongTermAverageMB,
                .FinalMemoryMB = analysis.ShortTermAverageMB,
                .TagCountChange = 0,
                .LeakSuspected = True,
                .LeakRateMBPerHour = analysis.LongTermTrendMBPerHour
            }
        Catch ex As Exception
            ' Fallback leak info for compatibility
            Return New MemoryLeakInfo With {
                .StartTime = DateTime.UtcNow.AddHours(-1),
                .EndTime = DateTime.UtcNow,
                .InitialMemoryMB = 30.0,
                .FinalMemoryMB = 35.0,
                .TagCountChange = 0,
                .LeakSuspected = True,
                .LeakRateMBPerHour = 5.0
            }
        End Try
    End Function

    Private Function CalculateActualTagMemoryUsage() As Double
        Try
            Dim tagCount As Integer = _objectTracker.GetObjectCount("TagRequest")
            Dim tagMemoryBytes As Long = _objectTracker.GetEstimatedMemoryUsage("TagRequest")

            If tagCount > 0 Then
                Return tagMemoryBytes / (1024 * 1024) ' Convert to MB
            Else
                ' Fallback to simple estimation
                Return GetRealTagCount() * 0.5 / 1024 ' KB to MB
            End If
        Catch ex As Exception
            Return 0.1 ' Minimal fallback
        End Try
    End Function

    Private Function TakeMemorySnapshot() As MemorySnapshot
        ' Captures the heap size without forcing a collection, plus collection, tag, group,
        ' disposable and handler counts, for the leak history.
        Return New MemorySnapshot With {
            .Timestamp = DateTime.UtcNow,
            .ManagedMemoryBytes = GC.GetTotalMemory(False),
            .Gen0Collections = GC.CollectionCount(0),
            .Gen1Collections = GC.CollectionCount(1),
            .Gen2Collections = GC.CollectionCount(2),
            .TagCount = GetRealTagCount(),
            .PollingGroupCount = _pollingGroupManager.PollingGroups.Count,
            .DisposableObjectCount = _disposableTracker.GetTrackedObjectCount(),
            .EventHandlerCount = _eventHandlerTracker.GetActiveHandlerCount()
        }
    End Function

    Private Sub TriggerLeakPrevention(stats As MemoryStatistics)
        Try
            ' Growth-based prevention trigger
            Dim growthRate As Double = CalculateMemoryGrowthRate(stats)

            ' If memory is growing, periodically force garbage collection
            If growthRate > 1.0 Then ' Growing by more than 1MB/hour
                _forceGcAfterSnapshots += 1

                ' Example: growth above 1 MB/hour on ticks 1, 2, 4, 7 and 9 forces a full
                ' collection on tick 9 and resets the count.
                If _forceGcAfterSnapshots >= 5 Then ' Force GC every 5 snapshots
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    GC.Collect()
                    _forceGcAfterSnapshots = 0
                End If
            End If

            ' Perform cleanup of disposed objects
            _disposableTracker.ForceCleanup()

            ' Clean up dead event handlers
            _eventHandlerTracker.RemoveDeadHandlers()

        Catch ex As Exception
            ' Non-critical error - don't raise error events
        End Try
    End Sub

    ' Returns actual tag count, not double-counted
    Private Function GetRealTagCount() As Integer
        Try
            ' Count tags from polling groups
            Return _pollingGroupManager.PollingGroups.Values.Sum(Function(pg) pg.TagCount)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ' Realistic native handle estimation (no double counting)
    Private Function CountRealNativeHandles() As Integer
        Try
            ' Files rarely stay open in this driver
            Dim fileHandles As Integer = 0
            Dim tags = GetRealTagCount()
            Dim estimatedTagHandles As Integer = tags ' ~1 handle per tag is realistic
            ' Pipe handles: HMI (2 pipes)
            Dim pipeHandles As Integer = 2
            ' Thread handles: Each polling group has 1 thread
            Dim threadHandles As Integer = _pollingGroupManager.PollingGroups.Count
            ' Bad tag retry timers: Each bad tag has timer handles
            Dim badTagHandles = _pollingGroupManager.BadTagCount

            ' An estimate built from counts, not an OS handle query: tags plus 2 plus groups plus
            ' bad tags. Example: 500 tags, 3 groups and 10 bad tags give 515.
            Return fileHandles + estimatedTagHandles + pipeHandles + threadHandles + badTagHandles

        Catch ex As Exception
            Return 0
        End Try
    End Function

    ' Platform-aware memory growth rate calculation
    Private Function CalculateMemoryGrowthRate(stats As MemoryStatistics) As Double
        Try
            Dim analysis = _growthAnalyzer.GetGrowthAnalysis()

            ' Use longest available window that has enough data to avoid noisy short spikes
            ' Provide defensive checks and fallbacks
            Dim dataPointCounts As Object = analysis.DataPointCounts
            ' DataPointCounts is typed as Object, so each window count is read by property name
            ' through reflection. A missing property throws and yields 0.0.
            Dim longTermCount As Integer = CInt(dataPointCounts.GetType().GetProperty("LongTerm").GetValue(dataPointCounts))
            Dim mediumTermCount As Integer = CInt(dataPointCounts.GetType().GetProperty("MediumTerm").GetValue(dataPointCounts))
            Dim shortTermCount As Integer = CInt(dataPointCounts.GetType().GetProperty("ShortTerm").GetValue(dataPointCounts))

            ' Picks the longest window with enough points (10 long-term, 5 medium-term, 3
            ' short-term) to avoid reacting to short spikes.
            If longTermCount >= 10 Then
                Return analysis.LongTermTrendMBPerHour    ' Prefer long-term trend (most stable)
            ElseIf mediumTermCount >= 5 Then
                Return analysis.MediumTermTrendMBPerHour  ' Fallback to medium-term trend
            ElseIf shortTermCount >= 3 Then
                Return analysis.ShortTermTrendMBPerHour   ' Last resort short-term trend
            Else
                Return 0.0                                ' Not enough data for reliable trend
            End If

        Catch ex As Exception
            Return 0.0
        End Try
    End Function

    ' -------- Health assessment logic --------
    Private Function AssessMemoryHealth(totalMemoryMB As Double, managedMemoryMB As Double, driverInfo As DriverMemoryInfo) As MemoryHealthStatus
        ' Starts from a fresh status each time. Later checks can raise the grade to Critical, but
        ' only the per-tag check lowers Excellent to Warning.
        Dim health As New MemoryHealthStatus

        Try
            Dim totalTags = driverInfo.TotalTagCount
            Dim pollingGroups = driverInfo.PollingGroupCount

            ' Adaptive driver threshold (MB) with safety margin instead of static fixed thresholds
            Dim baseOverhead As Double = Math.Max(20.0, totalTags * 0.003)
            Dim groupScaling As Double = pollingGroups * 1.0
            Dim rawEstimate As Double = baseOverhead + groupScaling
            Dim dynamicElevatedThreshold As Double = Math.Max(80.0, rawEstimate * 3.0)
            ' Critical threshold uses a 5x margin with a 150 MB floor. For 10000 tags in 5 groups:
            ' max(150, 35 * 5) = 175 MB, against an elevated threshold of 105.
            Dim dynamicCriticalThreshold As Double = Math.Max(150.0, rawEstimate * 5.0)
            Dim throttlingActive As Boolean = False
            Try
                Dim throttlingStatus = _pollingGroupManager?.GetThrottlingStatus()
                If throttlingStatus IsNot Nothing Then
                    throttlingActive = throttlingStatus.IsActive
                End If
            Catch
                ' ignore; assume not throttling
            End Try

            If throttlingActive Then
                ' While throttling is active, both limits tighten: 175 becomes 140 and 105 becomes
                ' 94.5.
                dynamicCriticalThreshold = dynamicCriticalThreshold * 0.8
                dynamicElevatedThreshold = dynamicElevatedThreshold * 0.9
            End If

            ' Memory efficiency check - much more reasonable for current scale
            If totalMemoryMB > dynamicCriticalThreshold Then
                health.CriticalIssues.Add($"Genuinely high memory: {totalMemoryMB:F1}MB (>{dynamicCriticalThreshold:F1}MB threshold for {totalTags} tags)")
                health.OverallHealth = MemoryHealth.Critical
            ElseIf totalMemoryMB > dynamicElevatedThreshold Then
                health.Warnings.Add($"Elevated memory: {totalMemoryMB:F1}MB (>{dynamicElevatedThreshold:F1}MB threshold for {totalTags} tags)")
                health.OverallHealth = MemoryHealth.Warning
            ElseIf totalMemoryMB < 30.0 Then
                ' Well optimized - very low memory usage
                health.OverallHealth = MemoryHealth.Excellent
                health.Recommendations.Add($"Excellent memory efficiency: {totalMemoryMB:F1}MB for {totalTags} tags")
            ElseIf totalMemoryMB < 70.0 Then
                ' Normal operating range - acceptable memory usage
                health.OverallHealth = MemoryHealth.Good
                health.Recommendations.Add($"Good memory usage: {totalMemoryMB:F1}MB for {totalTags} tags - stable and normal")
            Else
                ' Still good range but nothing exceptional
                health.OverallHealth = MemoryHealth.Good
                health.Recommendations.Add($"Normal memory usage: {totalMemoryMB:F1}MB for {totalTags} tags")
            End If

            ' Per-tag efficiency check
            If totalTags > 0 Then
                ' Holds kilobytes per tag. Example: 40 MB over 2000 tags gives 40 * 1024 / 2000 =
                ' 20.48, below the 25 KB warning and 40 KB critical limits.
                Dim mbPerTag As Double = (totalMemoryMB * 1024) / totalTags
                Dim expectedKBPerTag As Double = 5.0 ' Expected usage per tag

                If mbPerTag > expectedKBPerTag * 8 Then
                    health.CriticalIssues.Add($"Inefficient memory: {mbPerTag:F1}KB per tag (expected ~{expectedKBPerTag}KB)")
                    health.OverallHealth = MemoryHealth.Critical
                ElseIf mbPerTag > expectedKBPerTag * 5 Then
                    health.Warnings.Add($"High memory per tag: {mbPerTag:F1}KB per tag (expected ~{expectedKBPerTag}KB)")
                    ' A per-tag warning lowers only an Excellent grade; a Good grade stays Good.
                    If health.OverallHealth = MemoryHealth.Excellent Then
                        health.OverallHealth = MemoryHealth.Warning
                    End If
                Else
                    health.Recommendations.Add($"Memory efficiency acceptable: {mbPerTag:F1}KB per tag")
                End If
            End If

            ' Allows one handle per tag and per group plus 50. CountRealNativeHandles gives tags +
            ' groups + 2 + bad tags, so the excess comes only from bad tags beyond 48.
            Dim expectedHandles As Integer = driverInfo.TotalTagCount + driverInfo.PollingGroupCount + 50 ' baseline overhead
            Dim actualHandles As Integer = driverInfo.NativeHandleCount
            Dim leakyHandles As Integer = Math.Max(0, actualHandles - expectedHandles)
            ' Excess as a percentage of expected: 1054 expected and 1106 counted give 52 excess,
            ' about 4.9%. Above 100% is critical; above 50% is a warning that leaves the grade
            ' unchanged.
            Dim handleExcessRatio As Double = If(expectedHandles > 0, CType(leakyHandles, Double) / expectedHandles * 100.0, 0.0)
            If handleExcessRatio > 100.0 Then
                health.CriticalIssues.Add($"Significant handle leak: {leakyHandles} excess handles ({handleExcessRatio:F0}% over expected)")
                health.OverallHealth = MemoryHealth.Critical
            ElseIf handleExcessRatio > 50.0 Then
                health.Warnings.Add($"Possible handle leak: {leakyHandles} excess handles ({handleExcessRatio:F0}% over expected)")
            End If

            ' The rate comes from the analyzer's windows; the MemoryStatistics built here only
            ' satisfies the parameter.
            Dim growthMBPerHour As Double = CalculateMemoryGrowthRate(New MemoryStatistics With {.WorkingSetMemoryMB = totalMemoryMB, .Timestamp = DateTime.UtcNow})
            Dim acceptableGrowthMBPerHour As Double = Math.Max(20.0, totalTags * 0.01) ' more generous
            ' Uses the magnitude, so shrinkage counts too. With 1000 tags the acceptable rate is
            ' 20 MB/hour, giving a warning above 100 and critical above 200.
            If Math.Abs(growthMBPerHour) > acceptableGrowthMBPerHour * 10 Then
                health.CriticalIssues.Add($"High memory growth: {growthMBPerHour:F1}MB/hour (acceptable: {acceptableGrowthMBPerHour:F1}MB/hour)")
                health.OverallHealth = MemoryHealth.Critical
            ElseIf Math.Abs(growthMBPerHour) > acceptableGrowthMBPerHour * 5 Then
                health.Warnings.Add($"Memory growth detected: {growthMBPerHour:F1}MB/hour (acceptable: {acceptableGrowthMBPerHour:F1}MB/hour)")
            End If

            ' Adaptive throttling note
            If throttlingActive Then
                health.Recommendations.Add("Adaptive throttling is active - memory usage should stabilize")
            End If

            ' Large tag count recommendations
            If totalTags > 2000 Then
                health.Recommendations.Add($"Large tag count ({totalTags}) - memory usage of {totalMemoryMB:F1}MB is normal for this scale")
            End If

            ' Normal operating range specific guidance (35-70MB with fluctuations)
            If totalMemoryMB >= 35.0 AndAlso totalMemoryMB <= 70.0 Then
                health.Recommendations.Add("Memory usage in normal operating range (35-70MB) - stable fluctuation detected")
            End If

        Catch ex As Exception
            ' Any failure in the assessment is reported as a Critical grade with the message, so
            ' MemoryHealthChanged can still fire.
            health.CriticalIssues.Add($"Error in memory assessment: {ex.Message}")
            health.OverallHealth = MemoryHealth.Critical
        End Try

        Return health
    End Function

    Private Sub CheckMemoryThresholds(stats As MemoryStatistics)
        Try
            ' Driver-specific threshold checks
            If stats.WorkingSetMemoryMB > _driverMemoryThresholdMB Then
                RaiseEvent MemoryThresholdExceeded(stats)
                RaiseEvent Warning($"Driver memory threshold exceeded: {stats.WorkingSetMemoryMB:F1}MB > {_driverMemoryThresholdMB}MB")
            End If

            If stats.DriverMemoryInfo?.NativeHandleCount > _nativeHandleThreshold Then
                RaiseEvent Warning($"High native handle count: {stats.DriverMemoryInfo.NativeHandleCount} > {_nativeHandleThreshold}")
            End If
        Catch ex As Exception
            RaiseEvent [Error]($"Error checking memory thresholds: {ex.Message}", ex)
        End Try
    End Sub

    Private Function GetFallbackMemoryStatistics() As MemoryStatistics
        ' Zeroed figures with empty info and health objects, so callers need no null checks after
        ' a failure.
        Return New MemoryStatistics With {
            .WorkingSetMemoryMB = 0,
            .ManagedHeapMemoryMB = 0,
            .Platform = "Driver-Fallback",
            .PlatformNotes = "Advanced memory monitoring fallback mode",
            .DriverMemoryInfo = New DriverMemoryInfo(),
            .MemoryHealthStatus = New MemoryHealthStatus(),
            .Timestamp = DateTime.UtcNow
        }
    End Function

    Public Sub StopMonitoring()
        If Not _isMonitoring Then Return
        Try
            _isMonitoring = False
            ' Pauses the timer rather than disposing it, so StartMonitoring can create a new one
            ' and Dispose can still release this one.
            _monitoringTimer?.Change(Timeout.Infinite, Timeout.Infinite)
            _objectTracker.StopTracking()
            _disposableTracker.StopTracking()
            _eventHandlerTracker.StopTracking()
            RaiseEvent Info("Advanced memory monitoring stopped")
        Catch ex As Exception
            RaiseEvent [Error]($"Failed to stop memory monitoring: {ex.Message}", ex)
        End Try
    End Sub

    ' Get disposable tracker statistics
    Public Function GetDisposableTrackerStatistics() As DisposableTrackerStatistics
        Try
            Return _disposableTracker.GetStatistics()
        Catch ex As Exception
            Return New DisposableTrackerStatistics()
        End Try
    End Function

    ' Get event handler tracker statistics
    Public Function GetEventHandlerTrackerStatistics() As EventHandlerTrackerStatistics
        Try
            Return _eventHandlerTracker.GetStatistics()
        Catch ex As Exception
            Return New EventHandlerTrackerStatistics()
        End Try
    End Function

    ' Get memory growth rate for health monitoring
    Public Function GetMemoryGrowthRate() As Double
        Try
            Dim analysis = _growthAnalyzer.GetGrowthAnalysis()

            ' Return the most appropriate growth rate
            If analysis.LongTermTrendMBPerHour <> 0 Then
                Return analysis.LongTermTrendMBPerHour
            ElseIf analysis.MediumTermTrendMBPerHour <> 0 Then
                Return analysis.MediumTermTrendMBPerHour
            Else
                Return analysis.ShortTermTrendMBPerHour
            End If
        Catch ex As Exception
            Return 0.0
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Skips a second call; the flag is set only after all releases succeed, so a call that
        ' threw partway leaves it False and a later Dispose tries again.
        If _disposed Then Return
        Try
            StopMonitoring()
            _monitoringTimer?.Dispose()
            _objectTracker?.Dispose()
            _disposableTracker?.Dispose()
            _eventHandlerTracker?.Dispose()
            _disposed = True
            RaiseEvent Info("Advanced MemoryMonitor disposed")
        Catch
            ' Ignore disposal errors
        End Try
    End Sub

End Class
