Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' Monitors thread pool usage and background task thread utilization
''' </summary>
Public Class ThreadUsageMonitor : Implements IDisposable

    Public Event Info(message As String)
    Public Event Warning(message As String)
    Public Event [Error](message As String, ex As Exception)
    Public Event ThreadUtilizationChanged(stats As ThreadUsageStatistics)

    Private ReadOnly _pollingGroupManager As PollingGroupManager
    Private _monitoringTimer As Timer
    Private _disposed As Boolean = False

    ' Thread usage tracking
    Private _startTime As DateTime = DateTime.UtcNow
    Private _totalTasksStarted As Long = 0
    Private _totalTasksCompleted As Long = 0
    Private _peakActiveTasks As Integer = 0
    Private _threadUtilizationHistory As New ConcurrentQueue(Of Double)

    Public Sub New(pollingGroupManager As PollingGroupManager)
        _pollingGroupManager = pollingGroupManager
        RaiseEvent Info("ThreadUsageMonitor initialized")
    End Sub

    ''' <summary>
    ''' Start thread usage monitoring
    ''' </summary>
    Public Sub StartMonitoring()
        ' The first sample runs at once (due time 0) and then every 10000 ms on a thread pool
        ' thread. If one callback outlasts the period, callbacks can overlap.
        Try
            ' Start monitoring thread usage every 10 seconds
            _monitoringTimer = New Timer(AddressOf MonitorThreadUsage, Nothing, 0, 10000)
            RaiseEvent Info("Thread usage monitoring started")
        Catch ex As Exception
            RaiseEvent [Error]($"Failed to start thread monitoring: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stop thread usage monitoring
    ''' </summary>
    Public Sub StopMonitoring()
        Try
            ' Dispose stops further ticks, but a callback already running keeps going. That is why
            ' MonitorThreadUsage rechecks _disposed before each step.
            _monitoringTimer?.Dispose()
            ' Clearing the field makes a second StopMonitoring call harmless.
            _monitoringTimer = Nothing
            RaiseEvent Info("Thread usage monitoring stopped")
        Catch ex As Exception
            RaiseEvent [Error]($"Error stopping thread monitoring: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Monitor current thread pool usage with proper disposal checks
    ''' </summary>
    Private Sub MonitorThreadUsage(state As Object)
        Try
            ' Early exit if disposed
            If _disposed Then Return

            Dim currentStats As ThreadUsageStatistics = Nothing

            ' Safely calculate statistics
            Try
                ' The statistics are computed before this sample is enqueued, so
                ' AverageUtilization averages only the earlier samples.
                currentStats = CalculateThreadUsageStatistics()
            Catch ex As ObjectDisposedException
                ' Disposed during calculation - exit gracefully
                Return
            Catch ex As InvalidOperationException
                ' Collection modified during enumeration - skip this monitoring cycle
                Return
            Catch ex As Exception
                RaiseEvent [Error](
                $"Error calculating thread statistics: {ex.Message}", ex)
                Return
            End Try

            ' Safely update thread utilization history
            Try
                If Not _disposed Then
                    ' History holds the last 10 samples, about 100 seconds at the 10 second
                    ' period.
                    _threadUtilizationHistory.Enqueue(currentStats.ThreadPoolUtilization)

                    ' Keep only recent history (last 10 measurements)
                    While _threadUtilizationHistory.Count > 10
                        Dim dummy As Double
                        ' A failed dequeue means another callback emptied the queue, so leave
                        ' rather than spin.
                        If Not _threadUtilizationHistory.TryDequeue(dummy) Then
                            Exit While ' Queue is empty or being cleared
                        End If
                    End While
                End If
            Catch ex As Exception
                ' Don't let history management break monitoring
            End Try

            ' Safely raise event
            Try
                If Not _disposed Then
                    RaiseEvent ThreadUtilizationChanged(currentStats)
                End If
            Catch ex As Exception
                ' Don't let event raising break monitoring
            End Try

            ' Log warnings for high usage - with additional safety checks
            Try
                If Not _disposed AndAlso currentStats IsNot Nothing Then
                    ' Warning thresholds: more than 50 estimated tasks, more than 80 percent
                    ' worker utilization, and under 80 percent completion.
                    If currentStats.ActiveTasks > 50 Then
                        RaiseEvent Warning($"High active task count: {currentStats.ActiveTasks}")
                    End If

                    If currentStats.ThreadPoolUtilization > 80 Then
                        RaiseEvent Warning($"High ThreadPool utilization: {currentStats.ThreadPoolUtilization:F1}%")
                    End If

                    ' The completion warning waits until more than 10 tasks have been counted
                    ' through IncrementTaskStarted, so a few early starts cannot trigger it.
                    If currentStats.TaskCompletionRate < 80 AndAlso _totalTasksStarted > 10 Then
                        RaiseEvent Warning($"Low task completion rate: {currentStats.TaskCompletionRate:F1}%")
                    End If
                End If
            Catch ex As Exception
                ' Don't let warning logic break monitoring
            End Try

        Catch ex As ObjectDisposedException
            ' Timer callback during disposal - ignore gracefully
        Catch ex As Exception
            ' Log unexpected errors but don't let monitoring break
            Try
                ' A handler can throw here too. Letting an exception escape a timer callback would
                ' end the process, so the inner catch swallows it.
                RaiseEvent [Error]($"Unexpected error in thread monitoring: {ex.Message}", ex)
            Catch
                ' Even error logging failed - just ignore during disposal
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Calculate current thread usage statistics with proper validation
    ''' </summary>
    Private Function CalculateThreadUsageStatistics() As ThreadUsageStatistics
        Try
            ' Check if we're being disposed
            If _disposed Then
                ' After disposal the caller gets an all-zero statistics object.
                Return New ThreadUsageStatistics()
            End If

            ' Get thread pool information with error handling
            Dim availWorkerThreads As Integer
            Dim availCompletionThreads As Integer
            Dim maxWorkerThreads As Integer
            Dim maxCompletionThreads As Integer

            Try
                ThreadPool.GetAvailableThreads(availWorkerThreads, availCompletionThreads)
                ThreadPool.GetMaxThreads(maxWorkerThreads, maxCompletionThreads)
            Catch ex As Exception
                ' ThreadPool calls can fail in certain scenarios - return basic stats
                Return New ThreadUsageStatistics() With {
                .ActiveTasks = 0,
                .ThreadEfficiency = 0.0,
                .ThreadPoolUtilization = 0.0
            }
            End Try

            ' Busy threads are the maximum minus the available count. For example, a maximum of
            ' 200 with 150 available gives 50 busy, which is 25 percent utilization.
            Dim activeWorkerThreads = maxWorkerThreads - availWorkerThreads
            Dim activeCompletionThreads = maxCompletionThreads - availCompletionThreads

            ' Calculate running polling groups with error protection
            Dim runningPollingGroups As Integer = 0
            Dim activeTasks As Integer = 0

            Try
                If _pollingGroupManager IsNot Nothing AndAlso
               _pollingGroupManager.PollingGroups IsNot Nothing AndAlso
               Not _disposed Then

                    ' The values are copied to a list so the count below works on one fixed set.
                    ' If the collection changes during the copy, the catches reset both counts to
                    ' zero.
                    Dim pollingGroupsList As List(Of PollingGroup) = _pollingGroupManager.PollingGroups.Values.ToList()

                    runningPollingGroups = pollingGroupsList.Where(Function(pg) pg.IsRunning).Count()
                    ' The estimate is the running groups plus 30 percent of the busy worker
                    ' threads, and CInt rounds. With 4 groups and 10 busy workers: 4 + 3 = 7.
                    activeTasks = runningPollingGroups

                    ' Estimate actual work threads (some tasks may be waiting on network I/O)
                    activeTasks += CInt(activeWorkerThreads * 0.3)
                End If
            Catch ex As InvalidOperationException
                ' Collection state changed - use safe defaults
                runningPollingGroups = 0
                activeTasks = 0
            Catch ex As Exception
                ' Other error - use conservative estimates
                runningPollingGroups = 0
                activeTasks = 0
            End Try

            ' Update peak tracking
            Dim observedPeak As Integer = Volatile.Read(_peakActiveTasks)
            While activeTasks > observedPeak
                ' The peak is never reset, so it is the highest estimate since construction.
                ' GetCurrentThreadStatistics calls also update it.
                Dim previousPeak As Integer = Interlocked.CompareExchange(_peakActiveTasks, activeTasks, observedPeak)
                If previousPeak = observedPeak Then Exit While
                observedPeak = previousPeak
            End While

            ' Calculate task completion rate
            Dim totalStarted = _totalTasksStarted + runningPollingGroups
            ' Running groups count as started, and all but one of them count as completed. With 20
            ' started, 18 completed and 4 running: 21 / 24 = 87.5 percent.
            Dim totalCompleted = _totalTasksCompleted + Math.Max(0, runningPollingGroups - 1)
            ' With nothing started, the rate is 100.
            Dim completionRate = If(totalStarted > 0, (totalCompleted / totalStarted) * 100, 100)

            ' Calculate thread efficiency with improved logic
            Dim threadEfficiency As Double = 0
            If runningPollingGroups > 0 Then
                Try
                    ' Get success rates safely
                    Dim totalTags = 0
                    Dim goodTags = 0

                    ' This second copy may differ from the one used for runningPollingGroups.
                    Dim groupsList As List(Of PollingGroup) = _pollingGroupManager.PollingGroups.Values.ToList()

                    For Each pollingGroup In groupsList
                        If pollingGroup.IsRunning Then
                            totalTags += pollingGroup.TagCount
                            goodTags += pollingGroup.GoodTagCount
                        End If
                    Next

                    If totalTags > 0 Then
                        Dim successRate = (goodTags / totalTags) * 100

                        ' Calculate efficiency more intelligently:
                        ' Success rate is the primary factor
                        ' Consider thread capacity - not using all threads is good for efficiency
                        Dim expectedTypicalThreads = Math.Min(runningPollingGroups * 1.5, 15) ' Expect max 1.5 threads per group
                        ' Expected threads are 1.5 per running group, capped at 15. The ratio is
                        ' busy workers over expected, capped at 2. With 4 groups, expected is 6. A
                        ' 95 percent success rate with 9 busy workers gives 95. With 3 busy
                        ' workers it gives 47.5. With 12 busy workers it gives 95 × 0.8 = 76. The
                        ' result is then clamped to 10..100.
                        Dim threadUsageRatio = If(expectedTypicalThreads > 0, Math.Min(activeWorkerThreads / expectedTypicalThreads, 2.0), 1.0)

                        ' High efficiency = good success rate + not overwhelming thread pool
                        threadEfficiency = successRate * Math.Min(threadUsageRatio, 1.0)

                        ' Penalty for excessive thread usage
                        If threadUsageRatio > 1.5 Then
                            threadEfficiency *= 0.8
                        End If

                        ' Ensure realistic bounds
                        threadEfficiency = Math.Max(10.0, Math.Min(threadEfficiency, 100.0))
                    End If

                Catch ex As Exception
                    ' Any failure while reading tag counts gives a fixed 50.
                    threadEfficiency = 50.0
                End Try
            End If

            ' Fallback: if efficiency calculation failed, base it on completion rate
            If threadEfficiency = 0 AndAlso completionRate > 0 Then
                ' Efficiency is still 0 only when no group is running or the running groups have
                ' no tags. In that case the completion rate is used instead.
                threadEfficiency = Math.Min(completionRate, 100.0)
            End If


            ' Ensure efficiency is reasonable (0-100%)
            threadEfficiency = Math.Max(0.0, Math.Min(threadEfficiency, 100.0))

            ' Calculate average utilization from history with safe access
            Dim currentUtilization = If(maxWorkerThreads > 0, (activeWorkerThreads / maxWorkerThreads) * 100, 0)
            ' This uses the history from previous ticks only. A direct call never adds to it.
            Dim averageUtilization = currentUtilization ' Default fallback

            Try
                If _threadUtilizationHistory.Count > 0 Then
                    ' Averaging a snapshot keeps concurrent enqueues and dequeues out of the
                    ' calculation.
                    Dim history = _threadUtilizationHistory.ToArray() ' ToArray is thread-safe
                    If history.Length > 0 Then
                        averageUtilization = history.Average()
                    End If
                End If
            Catch ex As Exception
                ' Use current utilization as fallback
                averageUtilization = currentUtilization
            End Try

            ' Create statistics object
            Return New ThreadUsageStatistics() With {
            .ActiveTasks = activeTasks,
            .ActiveWorkerThreads = activeWorkerThreads,
            .ActiveCompletionThreads = activeCompletionThreads,
            .MaxWorkerThreads = maxWorkerThreads,
            .MaxCompletionThreads = maxCompletionThreads,
            .ThreadPoolUtilization = currentUtilization,
            .TaskCompletionRate = Math.Min(completionRate, 100.0),
            .ThreadEfficiency = threadEfficiency,
            .PeakActiveTasks = _peakActiveTasks,
            .UptimeHours = (DateTime.UtcNow - _startTime).TotalHours,
            .TotalTasksStarted = totalStarted,
            .TotalTasksCompleted = totalCompleted,
            .AverageUtilization = averageUtilization,
            .RunningPollingGroups = runningPollingGroups
        }

        Catch ex As Exception
            ' Critical error in statistics calculation - raise error and return safe defaults
            RaiseEvent [Error](
                $"Error calculating thread statistics: {ex.Message}", ex)

            ' Handlers of Error run on this thread before the default object is returned.
            Return New ThreadUsageStatistics()
        End Try
    End Function

    ''' <summary>
    ''' Get current thread usage statistics
    ''' </summary>
    Public Function GetCurrentThreadStatistics() As ThreadUsageStatistics
        ' Each call computes fresh values. It can raise the peak but never adds to the history.
        Return CalculateThreadUsageStatistics()
    End Function

    ''' <summary>
    ''' Get recommendations based on thread usage
    ''' </summary>
    Public Function GetThreadRecommendations() As List(Of String)
        Try
            Dim recommendations As New List(Of String)
            Dim stats = GetCurrentThreadStatistics()

            ' These thresholds, 90 and 75, are separate from the 80 percent warning in
            ' MonitorThreadUsage.
            If stats.ThreadPoolUtilization > 90 Then
                recommendations.Add("Critical: ThreadPool nearly exhausted - consider reducing concurrent operations")
            ElseIf stats.ThreadPoolUtilization > 75 Then
                recommendations.Add("High ThreadPool usage - monitor for potential bottlenecks")
            End If

            ' With no running groups, any estimated task meets this condition.
            If stats.ActiveTasks > stats.RunningPollingGroups * 3 Then
                recommendations.Add("Many background tasks active - check for task accumulation")
            End If

            ' This check has no minimum task count. A single running group with zero counters
            ' gives 0 / 1 = 0 percent and adds this recommendation.
            If stats.TaskCompletionRate < 90 Then
                recommendations.Add("Low task completion rate - investigate potential deadlocks or long-running operations")
            End If

            ' The lifetime peak is compared with the current maximum thread count.
            If stats.PeakActiveTasks > stats.MaxWorkerThreads Then
                recommendations.Add("Peak task count exceeded ThreadPool capacity - consider task throttling")
            End If

            ' The list is never empty, so callers can always show at least one line.
            If recommendations.Count = 0 Then
                recommendations.Add("Thread usage is within normal parameters")
            End If

            Return recommendations

        Catch ex As Exception
            ' On failure the error text is returned as the only recommendation, not thrown.
            Return New List(Of String) From {
            $"Error generating recommendations: {ex.Message}"
        }
        End Try
    End Function

    ''' <summary>
    ''' Increment task start count (call when a background task begins)
    ''' </summary>
    Public Sub IncrementTaskStarted()
        ' Interlocked keeps the count exact when many tasks start at once.
        Interlocked.Increment(_totalTasksStarted)
    End Sub

    ''' <summary>
    ''' Increment task completion count (call when a background task completes)
    ''' </summary>
    Public Sub IncrementTaskCompleted()
        Interlocked.Increment(_totalTasksCompleted)
    End Sub

    ''' <summary>
    ''' Dispose the thread monitor
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose runs only once. Monitoring is stopped before the flag is set.
        If Not _disposed Then
            StopMonitoring()
            _disposed = True
            RaiseEvent Info("ThreadUsageMonitor disposed")
        End If
    End Sub

End Class

''' <summary>
''' Thread usage statistics container
''' </summary>
Public Class ThreadUsageStatistics
    Public Property ActiveTasks As Integer
    Public Property ActiveWorkerThreads As Integer
    Public Property ActiveCompletionThreads As Integer
    Public Property MaxWorkerThreads As Integer
    Public Property MaxCompletionThreads As Integer
    Public Property ThreadPoolUtilization As Double
    Public Property TaskCompletionRate As Double
    Public Property ThreadEfficiency As Double
    Public Property PeakActiveTasks As Integer
    Public Property UptimeHours As Double
    Public Property TotalTasksStarted As Long
    Public Property TotalTasksCompleted As Long
    Public Property AverageUtilization As Double
    Public Property RunningPollingGroups As Integer
End Class
