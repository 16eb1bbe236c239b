Option Strict On
Option Explicit On

Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Net.Sockets

Partial Public Class BulkReadEngine
    Implements IDisposable

#Region "Private Bulk Execution Methods"

    ''' <summary>
    ''' BOOL array fallback handler - reads members individually
    ''' </summary>
    Private Async Function ReadBooleanArrayFallback(group As BulkGroup, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality)) As Task
        RaiseEvent Warning($"BOOL array fallback: {group.Tags.Count} tags individually")

        ' Use existing semaphore pattern with lower concurrency for boolean reads
        Dim semaphore = New SemaphoreSlim(Math.Min(10, group.Tags.Count), Math.Min(30, group.Tags.Count))
            ' All tasks start here and each one waits on the semaphore itself, so at most ten
            ' reads run at once. For example, 25 tags give an initial count of 10 and a maximum of
            ' 25. The group must hold at least one tag, because SemaphoreSlim requires a positive
            ' maximum.
            Dim fallbackTasks = group.Tags.Select(Function(tag) ReadSingleBooleanWithTimeout(tag, results, qualities, semaphore)).ToArray()

            Try
                Using fallbackCts As New CancellationTokenSource(TimeSpan.FromSeconds(10))  ' Shorter timeout
                    Dim finished = Await Task.WhenAny(Task.WhenAll(fallbackTasks), Task.Delay(Timeout.Infinite, fallbackCts.Token)).ConfigureAwait(False)
                    Await finished.ConfigureAwait(False)
                End Using
            Catch ex As OperationCanceledException
                RaiseEvent Warning("BOOL fallback timed out")
                ' Mark remaining tags as failed
                For Each tag In group.Tags
                    ' Only tags with no recorded value get a Bad entry, so reads that already
                    ' finished keep their results.
                    If Not results.ContainsKey(tag.TagName) Then
                        results.TryAdd(tag.TagName, Nothing)
                        qualities.TryAdd(tag.TagName, TagQuality.Bad)
                    End If
                Next
            End Try
            ' Reads still running after the timeout keep using the semaphore, so it is disposed
            ' only once every read has finished.
            Dim disposeWhenDone As Task = Task.WhenAll(fallbackTasks).ContinueWith(Sub(t) semaphore.Dispose(), TaskScheduler.Default)
    End Function

    ''' <summary>
    ''' Read single BOOL with optimized timeout (faster than general timeout)
    ''' </summary>
    Private Async Function ReadSingleBooleanWithTimeout(tag As TagRequest, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), semaphore As SemaphoreSlim) As Task
        Try
            ' Wait for semaphore with timeout
            Using timeoutCts As New CancellationTokenSource(TimeSpan.FromSeconds(3))  ' Faster timeout for booleans
                ' If no slot frees up within 3 seconds, the tag is marked Bad and the method
                ' returns before the Finally below. That way a slot that was never taken is never
                ' released.
                Await semaphore.WaitAsync(timeoutCts.Token)
            End Using
        Catch ex As Exception
            ' Add failed result
            results.TryAdd(tag.TagName, Nothing)
            qualities.TryAdd(tag.TagName, TagQuality.Bad)
            Return
        End Try

        ' The Finally releases exactly once for each slot acquired, even when building or reading
        ' the tag throws.
        Try
            Try
                ' Build the individual tag string and read it
                Dim individualTagString = TagStringBuilder.BuildIndividualTagString(_config, tag.TagName, tag.DataType)
                Dim individualTag = GetOrCreateCachedTag(individualTagString)
                Dim readSuccess = Await individualTag.ReadAsync(_config.TransactionTimeout)

                If readSuccess Then
                    ' Use existing extraction logic (index 0 for individual reads)
                    Dim value = GetValueFromTag(individualTag, tag, 0)
                    ' TryAdd keeps the first entry for a name, so a value already recorded for
                    ' this tag is not overwritten.
                    results.TryAdd(tag.TagName, value)
                    qualities.TryAdd(tag.TagName, TagQuality.Good)
                Else
                    results.TryAdd(tag.TagName, Nothing)
                    qualities.TryAdd(tag.TagName, TagQuality.Bad)
                End If

            Catch ex As Exception
                ' Add failed result
                results.TryAdd(tag.TagName, Nothing)
                qualities.TryAdd(tag.TagName, TagQuality.Bad)
            End Try
        Finally
            semaphore.Release()
        End Try
    End Function
    Private Async Function ExecuteBulkGroupWithSemaphore(group As BulkGroup, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), semaphore As SemaphoreSlim) As Task
        ' With a count of one, groups run strictly one after another, even though every task is
        ' created up front.
        Await semaphore.WaitAsync()
        Try
            Await ExecuteBulkGroupWithCipMonitoring(group, results, qualities)
        Finally
            semaphore.Release()
        End Try
    End Function
#End Region

#Region "Data Retrieval"

    ''' <summary>
    ''' Execute a bulk read that returns both values and quality flags in a single batch.
    ''' </summary>
    Public Async Function ExecuteBulkReadsWithQuality(allTags As List(Of TagRequest)) As Task(Of TagValueBatch)
        Dim overallTimer = Stopwatch.StartNew()

        ' A disposed engine or null or empty input returns an empty batch without touching the
        ' connection.
        If _disposed OrElse allTags Is Nothing OrElse allTags.Count = 0 Then
            overallTimer.Stop()
            Return New TagValueBatch(0)
        End If

        ' Every requested tag is reported Bad with no values, so callers still get a quality per
        ' tag. Duplicate TagName values make ToDictionary throw, outside the Try.
        If Not _isConnectionHealthy Then
            RaiseEvent Warning("BulkReadEngine: Skipping bulk read - connection unhealthy")
            overallTimer.Stop()
            Return New TagValueBatch(0) With {
            .TagValues = New Dictionary(Of String, Object)(),
            .TagQualities = allTags.ToDictionary(Function(t) t.TagName, Function(t) TagQuality.Bad),
            .ResponseTimeMs = overallTimer.Elapsed.TotalMilliseconds
        }
        End If

        ' The wait runs on a pool thread, so the caller's thread is not blocked until limits are
        ' ready.
        If Not _limitsReadyEvent.IsSet Then
            Await Task.Run(AddressOf WaitForLimitsReady).ConfigureAwait(False)
        End If

        Dim startTime = DateTime.UtcNow
        Dim timing As New BulkReadTiming()

        Dim groupSw As New Stopwatch()
        Try
            ' Use established bulk group creation logic
            Dim bulkGroups = CreateOptimizedBulkGroups(allTags)
            RaiseEvent Debug($"Bulk groups: {bulkGroups.Count}")

            Dim results As New ConcurrentDictionary(Of String, Object)
            Dim qualities As New ConcurrentDictionary(Of String, TagQuality)

            groupSw.Start()

            ' Execute bulk groups one at a time through the semaphore
            Using netSemaphore As New SemaphoreSlim(1, 1)
                Dim groupTasks = bulkGroups.Select(Function(group) ExecuteBulkGroupWithSemaphoreTimed(group, results, qualities, netSemaphore, timing)).ToArray()
                Await Task.WhenAll(groupTasks)
            End Using

            groupSw.Stop()

            overallTimer.Stop()

            ' Snapshot volatile accumulators
            Dim netMs As Long = Interlocked.Read(timing.NativeReadMs)
            Dim decodeMs As Long = Interlocked.Read(timing.DecodeMs)

            ' Compute true processing time: CPU work outside of network wire and decode
            ' This includes batch-creation, transaction management, result aggregation
            Dim overallMs As Double = overallTimer.Elapsed.TotalMilliseconds
            Dim groupMs As Double = groupSw.Elapsed.TotalMilliseconds
            ' Time outside network and decode is floored at zero. For example, 120 − 80 − 15 = 25
            ' ms.
            Dim otherMs As Double = Math.Max(0, overallMs - netMs - decodeMs)

            Dim batch = New TagValueBatch(0)

            ' Populate values and quality
            batch.TagValues = results.ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value)
            batch.TagQualities = qualities.ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value)
            batch.Timestamp = DateTime.UtcNow

            ' ResponseTimeMs: overall time; NetworkResponseTimeMs: native read time
            batch.ResponseTimeMs = overallMs
            batch.NetworkResponseTimeMs = netMs

            ' If the overall clock reads zero or less but values arrived, the group-phase time is
            ' reported instead.
            If batch.ResponseTimeMs <= 0 AndAlso results.Count > 0 Then
                batch.ResponseTimeMs = groupMs
                RaiseEvent Warning("Full timing anomaly – fell back to net phase time.")
            End If

            ' Record performance for monitoring using established metrics
            Dim durationMs As Double = (DateTime.UtcNow - startTime).TotalMilliseconds
            _performanceTracker.RecordSuccessfulOperation(allTags.Count, results.Count, durationMs)

            Return batch

        Catch ex As Exception
            ' Results gathered before the exception are not copied into the returned batch.
            groupSw.Stop()
            overallTimer.Stop()
            Dim durationMs As Double = (DateTime.UtcNow - startTime).TotalMilliseconds
            ' Use established CIP error analysis
            AnalyzeCipError(ex, allTags.Count, durationMs)
            _performanceTracker.RecordFailedOperation(allTags.Count, ex.GetType().Name, durationMs)
            RaiseEvent [Error]($"Bulk read failed: {ex.Message}", ex)

            ' Return empty batch
            Return New TagValueBatch(0) With {
                .ResponseTimeMs = overallTimer.Elapsed.TotalMilliseconds
            }
        End Try
    End Function


#End Region

End Class
