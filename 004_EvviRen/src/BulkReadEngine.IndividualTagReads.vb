Option Explicit On
Option Strict On

Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Text.RegularExpressions
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices

Partial Public Class BulkReadEngine
    Implements IDisposable

    Private Async Function ReadIndividualTags(group As BulkGroup, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality)) As Task
        Dim tagCount As Integer = group.Tags.Count
        Dim intelligentConcurrency As Integer = _detectedLimits.MaxConcurrency
        ' Both initial and maximum count are capped at the tag count, so no more slots exist
        ' than there are tags to read.
        Dim semaphore As New SemaphoreSlim(Math.Min(intelligentConcurrency, tagCount), Math.Min(intelligentConcurrency, tagCount))

            ' Every read starts at once here; the semaphore, not this line, limits how many
            ' talk to the controller at the same time.
            Dim tasks = group.Tags.Select(Function(tag) ReadSingleTag(tag, results, qualities, semaphore)).ToArray()

            ' TagUnpacker PATTERN: Catch and log timeout exception to fast-track bad tags
            ' This prevents waiting for full InterTagSpacing on failed reads
            Try
                ' TagUnpacker PATTERN: Use generous timeout and handle gracefully
                Dim groupTimeout As Integer = Math.Max(1000, _config.TransactionTimeout * 2)
                Dim allTasks = Task.WhenAll(tasks)
                ' The delay does not cancel the reads, so tasks still running after the
                ' timeout keep going and may still write results.
                Dim timeoutTask = Task.Delay(groupTimeout)

                Dim completedTask = Await Task.WhenAny(allTasks, timeoutTask).ConfigureAwait(False)

                ' WhenAny returns the finished task itself, so comparing references tells the
                ' timeout apart from completion.
                If completedTask IsNot allTasks Then
                    ' TIMEOUT: Some tags didn't respond - mark the ones without a result as bad
                    RaiseEvent Warning($"Individual tags group timed out after {groupTimeout}ms - processed {results.Count}/{tagCount}")
                    For Each tag In group.Tags
                        If Not results.ContainsKey(tag.TagName) Then
                            ' TryAdd keeps whichever entry arrives first, so a read finishing
                            ' after this point does not replace the Bad marker with a value.
                            results.TryAdd(tag.TagName, Nothing)
                            qualities.TryAdd(tag.TagName, TagQuality.Bad)
                        End If
                    Next
                Else
                    ' Wait for the original task to complete all its logic
                    Await allTasks.ConfigureAwait(False)
                End If
            Catch ex As Exception
                ' TAGUNPACKER PATTERN: Mark tags as bad on any failure
                ' This fast-tracks failure detection and prevents waiting for full InterTagSpacing
                RaiseEvent Warning($"Individual tags group failed: {ex.Message}")
                ' Mark tags in group without a result as bad - they failed to read in time
                For Each tag In group.Tags
                    If Not results.ContainsKey(tag.TagName) Then
                        results.TryAdd(tag.TagName, Nothing)
                        qualities.TryAdd(tag.TagName, TagQuality.Bad)
                    End If
                Next
            End Try
        ' Reads still running after a timeout keep using the semaphore, so it is disposed only once every read has finished.
        Dim disposeWhenDone As Task = Task.WhenAll(tasks).ContinueWith(Sub(t) semaphore.Dispose(), TaskScheduler.Default)
    End Function

    Private Async Function ReadSingleTag(tag As TagRequest, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), semaphore As SemaphoreSlim) As Task
        ' TagUnpacker PATTERN: Use reasonable timeout for semaphore to prevent infinite blocking
        ' If this tag can't get a semaphore slot in 2 seconds, semaphore is saturated
        ' Fast-fail to mark tag as bad and allow other tags to proceed
        Try
            ' WaitAsync throws once this token fires, so a tag waits at most 2 seconds for a
            ' slot.
            Using semaphoreTimeoutCts = New CancellationTokenSource(TimeSpan.FromSeconds(2))
                Await semaphore.WaitAsync(semaphoreTimeoutCts.Token)
            End Using
        Catch
            ' Semaphore wait timed out - mark tag as bad and return (don't retry)
            ' This indicates the semaphore is saturated with other tags
            results.TryAdd(tag.TagName, Nothing)
            qualities.TryAdd(tag.TagName, TagQuality.Bad)
            ' Returning here skips the Finally below, so a slot that was never acquired is
            ' never released.
            Return
        End Try

        ' Everything after acquisition sits in this Try, so the Finally releases each acquired
        ' slot exactly once whichever Catch runs.
        Try
            Dim tagString As String = TagStringBuilder.BuildIndividualTagString(_config, tag.TagName, tag.DataType)
            ' Use GetOrCreateCachedTag() to reuse NativeTags
            ' This reduces CPU/memory
            Dim nativeTag As NativeTag = GetOrCreateCachedTag(tagString)
            ' TagUnpacker PATTERN: Use shorter timeout for individual BOOL tags from array fallback
            ' This uses 1500ms instead of the configured transaction timeout
            ' Reduces slow InterTagSpacing waterfall effect
            Dim boolTimeoutMs = If(tag.DataType = PlcDataType.BOOL AndAlso IsArrayTag(tag.TagName),
                                   1500,
                                   _config.TransactionTimeout)
            ' Elements of a BOOL array get 1500 ms; all other tags use the configured
            ' transaction timeout.
            If Await nativeTag.ReadAsync(boolTimeoutMs) Then
                Dim typedValue As Object = GetValueFromTag(nativeTag, tag, 0)
                results.TryAdd(tag.TagName, typedValue)
                qualities.TryAdd(tag.TagName, TagQuality.Good)

                ' CRITICAL FIX: Reset failure counter on success
                ResetTagFailureCount(tag.TagName)
            Else
                RaiseEvent Warning($"🔴 CIP READ FAILURE on tag {tag.TagName} - ReadAsync returned false")

                ' CIP ANALYSIS: Record generic error
                _cipAnalyzer.RecordGenericError("ReadAsync returned false", 1)
                ' This path neither resets nor tracks the failure counter.
                results.TryAdd(tag.TagName, Nothing)
                qualities.TryAdd(tag.TagName, TagQuality.Bad)
            End If
        Catch ex As InvalidOperationException
            ' CIP SERVICE ERROR (e.g., 0x52 when PLC in PROGRAM mode)
            ' Don't add to retry list - continue reading other tags
            _cipErrorTags.Add(tag.TagName)

            ' CIP ANALYSIS: Record error
            _cipAnalyzer.RecordCriticalServiceError(1, 0)

            ' COMPREHENSIVE FAILURE TRACKING
            Dim failureCount As Integer = TrackTagFailure(tag.TagName, "CIP Service Error")

            ' CRITICAL ALERT after 3 consecutive failures - raise event for watchdog
            If failureCount >= 3 Then
                ' Fires on every failure once the returned count reaches 3, not only on the
                ' third.
                RaiseEvent PersistentTagFailure(tag.TagName, $"CIP Service Error: {ex.Message}", failureCount)
            End If

            ' The event below passes 82, which is 0x52 in decimal.
            results.TryAdd(tag.TagName, Nothing)
            qualities.TryAdd(tag.TagName, TagQuality.Bad)

            ' HALT ADAPTATION: Trigger on CIP 0x52 errors
            RaiseEvent CipServiceErrorDetected(82, $"InvalidOperationException on {tag.TagName}: {ex.Message}", "INDIVIDUAL", 1)
        Catch ex As TimeoutException
            ' TIMEOUT: CIP request timed out - may be network congestion
            RaiseEvent Warning($"⏱️ CIP TIMEOUT ERROR on tag {tag.TagName}: {ex.Message}")

            ' CIP ANALYSIS: Record timeout error
            _cipAnalyzer.RecordTimeoutError(1, 0)

            results.TryAdd(tag.TagName, Nothing)
            ' Catch blocks are tried in order, so the message filter below only sees
            ' exceptions that are neither InvalidOperationException nor TimeoutException.
            qualities.TryAdd(tag.TagName, TagQuality.Bad)
        Catch ex As Exception When ex.Message.Contains("0x52") OrElse ex.Message.Contains("service")
            ' EXPLICIT CIP SERVICE ERROR (0x52, 0x04, etc.)
            RaiseEvent Warning($"🚨 EXPLICIT CIP 0x52 ERROR on tag {tag.TagName}: {ex.Message}")

            ' CIP ANALYSIS: Record error (0x52 = service not supported)
            _cipAnalyzer.RecordCriticalServiceError(1, 0)

            ' HALT ADAPTATION: Trigger on CIP 0x52 errors
            RaiseEvent CipServiceErrorDetected(82, ex.Message, "INDIVIDUAL", 1)

            ' The filter above uses String.Contains, which is case-sensitive, so "Service"
            ' would fall through to the generic handler.
            results.TryAdd(tag.TagName, Nothing)
            qualities.TryAdd(tag.TagName, TagQuality.Bad)
        Catch ex As Exception
            ' OTHER EXCEPTIONS
            RaiseEvent Warning($"❌ GENERIC ERROR on tag {tag.TagName}: {ex.Message}")

            ' CIP ANALYSIS: Record generic error
            _cipAnalyzer.RecordGenericError(ex.Message, 1)
            results.TryAdd(tag.TagName, Nothing)
            qualities.TryAdd(tag.TagName, TagQuality.Bad)
        Finally
            semaphore.Release()
        End Try
    End Function

    ''' <summary>
    ''' The attempt counter is keyed by range string, but disabling is keyed by BaseName, so one
    ''' disabled range blocks bulk reads for every range of that array.
    ''' </summary>
    Private Async Function ReadBoolArrayBulkWithCipMonitoring(group As BulkGroup, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality)) As Task
        ' Build array range string used as circuit breaker key (e.g., "BoolArray[0-31]")
        Dim arrayTagString As String = $"{group.BaseName}[{group.Tags.Min(Function(t) GetArrayIndex(t.TagName))}-{group.Tags.Max(Function(t) GetArrayIndex(t.TagName))}]"

        Dim shouldForceIndividual = False
        Dim currentAttempts As Integer = 0

        ' Check global circuit breaker state with synchronization (thread-safe for concurrent polling groups)
        SyncLock _globalCircuitBreakerLock
            If _globalFailedBooleanArrays.Contains(group.BaseName) Then
                RaiseEvent Warning($"CIRCUIT BREAKER: Boolean array {group.BaseName} permanently disabled")
                shouldForceIndividual = True
            Else
                ' Track global failure count for escalated responses
                currentAttempts = _globalBooleanReadAttempts.GetOrAdd(arrayTagString, 0) + 1
                _globalBooleanReadAttempts(arrayTagString) = currentAttempts
                If currentAttempts > 10 Then
                    RaiseEvent Warning($"CIRCUIT BREAKER: Boolean array {arrayTagString} attempts {currentAttempts}")
                End If
            End If
        End SyncLock

        If shouldForceIndividual Then
            ' Disabled arrays skip the counter entirely, and exceptions from this fallback are
            ' not caught in this method.
            Await ReadBooleanArrayFallback(group, results, qualities)
            Return
        End If

        ' Attempt bulk read (fast path), fallback to individual reads on failure
        Dim shouldFallbackToIndividual As Boolean = False
        Try
            Await ReadBoolArrayBulk(group, results, qualities, Nothing)

            ' SUCCESS: Reset circuit breaker counter with synchronization
            SyncLock _globalCircuitBreakerLock
                ' The counter resets only on a successful bulk read, so attempts count
                ' consecutive non-successes.
                _globalBooleanReadAttempts.TryRemove(arrayTagString, Nothing)
            End SyncLock

        Catch ex As Exception
            shouldFallbackToIndividual = True
            RaiseEvent Warning($"Boolean bulk read failed for {arrayTagString}: {ex.Message}")

            SyncLock _globalCircuitBreakerLock
                ' Permanently disable after 5 failures
                If currentAttempts > 5 Then
                    _globalFailedBooleanArrays.Add(group.BaseName)
                    RaiseEvent [Error](
                    $"CIRCUIT BREAKER: Permanently disabling {group.BaseName} after {currentAttempts} failures", ex)
                End If
            End SyncLock
        End Try

        ' The fallback runs only after a bulk read threw.
        If Not shouldFallbackToIndividual Then Exit Function

        Try
            Await ReadBooleanArrayFallback(group, results, qualities)
        Catch fallbackEx As Exception
            RaiseEvent [Error]($"Both bulk read and fallback failed for {arrayTagString}: {fallbackEx.Message}", fallbackEx)

            ' Mark all tags as bad quality
            For Each tagReq In group.Tags
                ' TryAdd leaves in place any entries the fallback had already written before
                ' it failed.
                results.TryAdd(tagReq.TagName, Nothing)
                qualities.TryAdd(tagReq.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

End Class
