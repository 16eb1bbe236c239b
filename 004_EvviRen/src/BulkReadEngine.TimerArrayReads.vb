Imports System.Collections.Concurrent

Partial Public Class BulkReadEngine
    Implements IDisposable

    ' ========== SNAP7-STYLE TIMER ARRAY BULK READ ==========
    ' Timer UDT is inherently a structure (ACC and PRE at fixed offsets within 12-byte structure).
    ' Driver requests ACC or PRE per timer (user chooses member in tag name).
    ' CLX performs contiguous array reads which return all structure data (12 bytes per timer).
    ' The driver decodes and extracts only the requested member (ACC or PRE).

    Private Async Function ReadBulkTagWithSemaphore(bulkTag As NativeTag, timeoutMs As Integer) As Task(Of Boolean)
        ' CRITICAL: Acquire channel semaphore to prevent concurrent access to shared read buffers!
        ' Multiple bulk reads run in parallel via Task.WhenAll - without semaphore, they can overlap on the channel.
        If _channelSemaphore IsNot Nothing Then
            ' With no semaphore configured, reads are not serialised at all. The wait has no
            ' timeout or cancellation.
            Await _channelSemaphore.WaitAsync().ConfigureAwait(False)
        End If

        ' WaitAsync sits outside the Try, so Release runs only after the semaphore was actually
        ' taken, including when ReadAsync throws or returns False.
        Try
            Return Await bulkTag.ReadAsync(timeoutMs).ConfigureAwait(False)
        Finally
            If _channelSemaphore IsNot Nothing Then
                _channelSemaphore.Release()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads consecutive timer array using bulk tag with timer index range.
    ''' Stores the requested ACC/PRE values and qualities for each tag.
    ''' Uses BuildTimerStructureTagString to create bulk read.
    ''' </summary>
    Private Async Function ReadTimerArrayBulk(group As BulkGroup,
                                               results As ConcurrentDictionary(Of String, Object),
                                               qualities As ConcurrentDictionary(Of String, TagQuality),
                                               Optional timing As BulkReadTiming = Nothing) As Task
        ' Check if total span exceeds limit - if so, split into chunks
        Dim totalSpan As Integer = group.MaxIndex - group.MinIndex + 1

        ' Span counts every index between the ends, not just requested tags, e.g. MinIndex 10 and
        ' MaxIndex 109 give 100 elements.
        If totalSpan > _maxBulkReadSize Then
            ' Split oversized timer group into chunks at read time (NOT changing group boundaries)
            Await ReadTimerArrayInChunks(group, results, qualities, timing)
            Return
        End If

        ' TOTAL SPAN fits limit - do single bulk read
        Dim arrayTagName As String = TagStringBuilder.BuildTimerStructureTagString(_config, group.BaseName, group.MinIndex, totalSpan)

        ' BuildTimerStructureTagString runs before this Try, so an exception from it reaches the
        ' caller instead of marking the group Bad.
        Try
            ' Use cached tag instance so PLC handle persists for lifetime of group
            Dim bulkTag As NativeTag = GetOrCreateCachedTag(arrayTagName)

            ' Read entire total span as structure in ONE call (cached tag)
            ' CRITICAL: Acquire semaphore to prevent concurrent access to shared read buffers
            Dim nativeReadSw = Stopwatch.StartNew()
            ' The stopwatch is already running while waiting for the semaphore, so NativeReadMs
            ' includes queueing behind other reads.
            Dim success As Boolean = Await ReadBulkTagWithSemaphore(bulkTag, _config.TransactionTimeout)
            nativeReadSw.Stop()
            If timing IsNot Nothing Then AddMs(timing.NativeReadMs, nativeReadSw)

            If success Then
                ' Structure read succeeded - populate ALL tags with their individual ACC/PRE values
                ' bulkTag holds the buffer with the entire structure - extract each tag's member
                ' CRITICAL: Copy values from buffer immediately (not captured references)
                Dim decodeSw = Stopwatch.StartNew()
                ' Every index in the span is read, but only requested tags are stored. For
                ' example, MinIndex 10 and index 13 give offset (13 - 10) * 12 = 36.
                For Each tagReq In group.Tags
                    ' Extract array indices for both requested tag and TOTAL SPAN base
                    ' Since we read the entire total span as one bulk read, use TOTAL SPAN min as base
                    Dim tagArrayIdx As Integer = GetArrayIndex(tagReq.TagName)

                    ' Calculate element offset for this timer within the total span structure
                    ' Use TOTAL SPAN base (group.MinIndex), not tag's sub-group base
                    Dim structOffset As Integer = (tagArrayIdx - group.MinIndex) * 12

                    ' Extract the member this driver tag requests (ACC or PRE) from the structure
                    ' Copy value immediately to avoid reference issues with pooled buffers
                    Dim value As Object = Nothing
                    ' .ACC is tested first. A name containing neither member is still stored, with
                    ' Nothing as its value and Good quality.
                    If tagReq.TagName.Contains(".ACC") Then
                        value = bulkTag.GetTimerACC(structOffset)  ' Copies the value, doesn't capture reference
                    ElseIf tagReq.TagName.Contains(".PRE") Then
                        value = bulkTag.GetTimerPRE(structOffset)  ' Copies the value, doesn't capture reference
                    End If

                    ' Store the extracted value (safe copy)
                    results.TryAdd(tagReq.TagName, value)
                    ' TryAdd keeps the first entry per name, so a duplicate tag or an entry
                    ' already present is not overwritten.
                    qualities.TryAdd(tagReq.TagName, TagQuality.Good)
                Next
                decodeSw.Stop()
                If timing IsNot Nothing Then AddMs(timing.DecodeMs, decodeSw)
            Else
                ' Read failed (structure read failed) - mark all as bad
                For Each tagReq In group.Tags
                    results.TryAdd(tagReq.TagName, Nothing)
                    qualities.TryAdd(tagReq.TagName, TagQuality.Bad)
                Next
                Throw New InvalidOperationException("Timer array bulk read failed: " & arrayTagName)
            End If

        Catch ex As Exception
            ' If decoding fails partway through, tags already stored keep Good, because TryAdd
            ' will not replace them with Bad.
            For Each tagReq In group.Tags
                results.TryAdd(tagReq.TagName, Nothing)
                qualities.TryAdd(tagReq.TagName, TagQuality.Bad)
            Next
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads oversized timer arrays in chunks and populates results.
    ''' Called when a timer group's index range exceeds the maximum bulk read size.
    ''' Also uses concurrency-limited parallel chunks.
    ''' </summary>
    Private Async Function ReadTimerArrayInChunks(group As BulkGroup,
                                                   results As ConcurrentDictionary(Of String, Object),
                                                   qualities As ConcurrentDictionary(Of String, TagQuality),
                                                   Optional timing As BulkReadTiming = Nothing) As Task
        ' Must be at least 1, since it is the loop Step and a zero step never advances.
        Dim maxBulkReadSize As Integer = _maxBulkReadSize
        ' Clamped to at least 1 so the throttle below still works when the detected limit is zero
        ' or negative.
        Dim maxConcurrency = Math.Max(1, _detectedLimits.MaxConcurrency)

        ' Collect timer chunks for parallel execution
        Dim timerChunks As New List(Of Task)(maxConcurrency)

        ' Read timer array in chunks at the maximum bulk read size boundary
        ' NOTE: These chunk boundaries do NOT change the group's internal boundaries
        ' They're just for read operations to avoid exceeding CLX packet limits
        For chunkStart = group.MinIndex To group.MaxIndex Step maxBulkReadSize
            ' For example, MinIndex 10, MaxIndex 109 and size 40 give chunks 10-49, 50-89 and
            ' 90-109, the last holding only 20 elements.
            Dim chunkEnd = Math.Min(chunkStart + maxBulkReadSize - 1, group.MaxIndex)

            ' Extract only tags in this chunk's range
            Dim chunkTags = group.Tags.Where(Function(t)
                                                ' A tag whose index lies outside MinIndex..MaxIndex
                                                ' matches no chunk and gets no entry in results or
                                                ' qualities.
                                                Dim idx = GetArrayIndex(t.TagName)
                                                Return idx >= chunkStart AndAlso idx <= chunkEnd
                                            End Function).ToList()

            ' Chunks with no requested tags send no request to the controller.
            If chunkTags.Count > 0 Then
                ' Read this chunk in parallel with others up to maxConcurrency limit
                timerChunks.Add(ReadTimerArrayChunk(group.BaseName, chunkStart, chunkEnd - chunkStart + 1, chunkTags, results, qualities, timing))

                ' Throttle: When we reach maxConcurrency tasks, wait for them all to complete before adding more
                If timerChunks.Count >= maxConcurrency Then
                    ' Each batch waits for its slowest chunk. When the semaphore is set, the
                    ' native reads inside a batch still run one at a time.
                    Await Task.WhenAll(timerChunks)
                    ' The list is reused for the next batch only after all its tasks have
                    ' finished.
                    timerChunks.Clear()
                End If
            End If
        Next

        ' Wait for remaining timer chunks
        If timerChunks.Count > 0 Then
            ' ReadTimerArrayChunk catches its own read errors, so this normally completes even
            ' when chunks fail.
            Await Task.WhenAll(timerChunks)
        End If
    End Function

    ''' <summary>
    ''' Reads a single chunk of a timer array (used when splitting oversized timer groups).
    ''' Similar to ReadTimerArrayBulk but reads a specific chunk range.
    ''' </summary>
    Private Async Function ReadTimerArrayChunk(baseName As String,
                                                startIndex As Integer,
                                                elementCount As Integer,
                                                chunkTags As List(Of TagRequest),
                                                results As ConcurrentDictionary(Of String, Object),
                                                qualities As ConcurrentDictionary(Of String, TagQuality),
                                                Optional timing As BulkReadTiming = Nothing) As Task
        ' Each distinct start and count gives its own tag name and therefore its own cached tag.
        Dim arrayTagName As String = TagStringBuilder.BuildTimerStructureTagString(_config, baseName, startIndex, elementCount)

        ' As in ReadTimerArrayBulk, a failure building the name escapes this Try and surfaces
        ' through Task.WhenAll.
        Try
            ' Use cached tag instance so PLC handle persists for lifetime of group
            Dim bulkTag As NativeTag = GetOrCreateCachedTag(arrayTagName)

            ' Read chunk range as structure in ONE call (cached tag)
            ' CRITICAL: Acquire semaphore to prevent concurrent access to shared read buffers
            Dim nativeReadSw = Stopwatch.StartNew()
            Dim success As Boolean = Await ReadBulkTagWithSemaphore(bulkTag, _config.TransactionTimeout)
            nativeReadSw.Stop()
            If timing IsNot Nothing Then AddMs(timing.NativeReadMs, nativeReadSw)

            If success Then
                ' Chunk read succeeded - populate chunk tags with their individual ACC/PRE values
                ' bulkTag holds the buffer with the entire chunk structure - extract each tag's member
                ' CRITICAL: Copy values from buffer immediately (not captured references)
                Dim decodeSw = Stopwatch.StartNew()
                For Each tagReq In chunkTags
                    ' Calculate element offset within this chunk
                    Dim tagArrayIdx As Integer = GetArrayIndex(tagReq.TagName)
                    ' The offset is relative to the chunk start, not the group. For example, index
                    ' 95 in the chunk starting at 90 gives 5 * 12 = 60.
                    Dim structOffset As Integer = (tagArrayIdx - startIndex) * 12

                    ' Extract the member this driver tag requests (ACC or PRE) from the structure
                    ' Copy value immediately to avoid reference issues with pooled buffers
                    Dim value As Object = Nothing
                    If tagReq.TagName.Contains(".ACC") Then
                        value = bulkTag.GetTimerACC(structOffset)  ' Copies the value, doesn't capture reference
                    ElseIf tagReq.TagName.Contains(".PRE") Then
                        value = bulkTag.GetTimerPRE(structOffset)  ' Copies the value, doesn't capture reference
                    End If

                    ' Store the extracted value (safe copy)
                    results.TryAdd(tagReq.TagName, value)
                    qualities.TryAdd(tagReq.TagName, TagQuality.Good)
                Next
                decodeSw.Stop()
                If timing IsNot Nothing Then AddMs(timing.DecodeMs, decodeSw)
            Else
                ' Read failed (chunk read failed) - mark chunk tags as bad
                For Each tagReq In chunkTags
                    results.TryAdd(tagReq.TagName, Nothing)
                    qualities.TryAdd(tagReq.TagName, TagQuality.Bad)
                Next
            End If

        Catch ex As Exception
            For Each tagReq In chunkTags
                results.TryAdd(tagReq.TagName, Nothing)
                qualities.TryAdd(tagReq.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

End Class
