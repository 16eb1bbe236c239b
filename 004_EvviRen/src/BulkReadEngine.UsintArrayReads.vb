' Reads groups of indexed tags that share one USINT or UINT array by issuing a single native read
' over the span from MinIndex to MaxIndex, then decoding each requested element by its byte offset
' into the shared results and qualities dictionaries. When the span is larger than
' _maxBulkReadSize, the work goes to a chunked path; for USINT that path reads fixed-size slices
' in batches bounded by the detected concurrency limit. A read that returns false or throws marks
' every tag it covered Bad with a Nothing value. The optional timing object accumulates native
' read and decode milliseconds.
Imports System.Collections.Concurrent
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.RegularExpressions

Partial Public Class BulkReadEngine
    Implements IDisposable

    '$$--------------------------------------------------------------$$
    '$                      PACKED ARRAY READERS                     $
    '$$--------------------------------------------------------------$$

#Region "Bulk Array Reading"

    ''' <summary>
    ''' Reads the whole USINT span of a group in one request when it fits, otherwise delegates to
    ''' ReadUsintArrayInChunks; every tag in group.Tags ends up with some entry in both dictionaries
    ''' unless that key was already present.
    ''' </summary>
    Private Async Function ReadUsintArrayBulk(group As BulkGroup,
                                                      results As ConcurrentDictionary(Of String, Object),
                                                      qualities As ConcurrentDictionary(Of String, TagQuality),
                                                      Optional timing As BulkReadTiming = Nothing) As Task

        ' Chunk if group exceeds max bulk read size
        Dim totalElements As Integer = group.MaxIndex - group.MinIndex + 1

        ' For example, MinIndex 10 and MaxIndex 209 give 200 elements, so with a limit of 100 the
        ' chunked path handles the group instead.
        If totalElements > _maxBulkReadSize Then
            Await ReadUsintArrayInChunks(group, results, qualities, timing).ConfigureAwait(False)
            Return
        End If

        ' Build whole-array tag string for USINT
        Dim arrayTagName As String = TagStringBuilder.BuildUsintArrayTagString(_config, group.BaseName, group.MinIndex, totalElements)

        Try
            ' The native tag is looked up by its built array string, so repeated reads of the same
            ' span reuse one cached tag.
            Dim cachedTag As NativeTag = GetOrCreateCachedTag(arrayTagName)
            Dim sw As Stopwatch = Stopwatch.StartNew

            ' The read goes through the shared semaphore with the configured transaction timeout,
            ' and a false result sends every tag in the group to the Bad branch below.
            Dim ok As Boolean = Await ReadBulkTagWithSemaphore(cachedTag, _config.TransactionTimeout).ConfigureAwait(False)
            sw.Stop()
            If timing IsNot Nothing Then AddMs(timing.NativeReadMs, sw)

            If ok Then
                Dim sw2 As Stopwatch = Stopwatch.StartNew
                For Each req In group.Tags
                    Dim arrayIdx As Integer = GetArrayIndex(req.TagName)
                    ' USINT elements are one byte each, so the offset is the index relative to the
                    ' start of the read; index 13 with MinIndex 10 reads byte 3.
                    Dim byteOffset As Integer = (arrayIdx - group.MinIndex) * 1
                    Dim val As Byte = cachedTag.GetUInt8(byteOffset)
                    ' TryAdd keeps any entry already stored under this name, so a duplicate tag
                    ' name in the group keeps its first value and quality.
                    results.TryAdd(req.TagName, val)
                    qualities.TryAdd(req.TagName, TagQuality.Good)
                Next
                sw2.Stop()
                If timing IsNot Nothing Then AddMs(timing.DecodeMs, sw2)
            Else
                ' Bulk failed — mark tags as bad
                For Each req In group.Tags
                    ' Failed tags still get a results entry, with Nothing as the value, so callers
                    ' find a key for every requested tag.
                    results.TryAdd(req.TagName, Nothing)
                    qualities.TryAdd(req.TagName, TagQuality.Bad)
                Next
            End If
        Catch
            ' Bulk failed — mark tags as bad
            For Each req In group.Tags
                ' The catch takes any exception, including one from creating the cached tag, and
                ' reports it only as Bad quality.
                results.TryAdd(req.TagName, Nothing)
                qualities.TryAdd(req.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

    ''' <summary>
    ''' Splits the group's index range into slices of at most _maxBulkReadSize elements and reads
    ''' each slice through ReadUsintArrayChunk, writing into the same dictionaries.
    ''' </summary>
    Private Async Function ReadUsintArrayInChunks(group As BulkGroup,
                                                        results As ConcurrentDictionary(Of String, Object),
                                                        qualities As ConcurrentDictionary(Of String, TagQuality),
                                                        Optional timing As BulkReadTiming = Nothing) As Task

        Dim maxPerRead As Integer = _maxBulkReadSize

        ' Bound in-flight dispatch to the detected concurrency limit so we don't
        ' enqueue far more chunks than the engine can actually process at once.
        Dim chunkConcurrency As Integer = Math.Max(1, _detectedLimits.MaxConcurrency)
        ' Math.Max keeps the batch size at least 1 even if the detected limit is zero or negative.
        Dim chunkTasks As New List(Of Task)(chunkConcurrency)

        ' With MinIndex 0, MaxIndex 249 and 100 per read, slices start at 0, 100 and 200.
        For baseIdx As Integer = group.MinIndex To group.MaxIndex Step maxPerRead
            Dim maxEndLimit As Integer = baseIdx + maxPerRead - 1
            ' The last slice is clamped to MaxIndex, so the example's final slice covers 200 to
            ' 249, which is 50 elements.
            Dim chunkEnd As Integer = Math.Min(maxEndLimit, group.MaxIndex)
            Dim chunkElementCount As Integer = chunkEnd - baseIdx + 1

            ' Build list of tags that fall within this chunk
            Dim chunkTags As List(Of TagRequest) = group.Tags.
                Where(Function(t) GetArrayIndex(t.TagName) >= baseIdx AndAlso
                                  GetArrayIndex(t.TagName) <= chunkEnd).ToList

            ' Slices with no requested tags inside them are skipped, so gaps in the requested
            ' indices cost no read.
            If chunkTags.Count > 0 Then
                chunkTasks.Add(ReadUsintArrayChunk(group.BaseName, baseIdx, chunkElementCount, chunkTags, results, qualities, timing))

                ' Once a full batch is in flight, the loop waits for all of it before starting
                ' more, so one slow slice delays the next batch.
                If chunkTasks.Count >= chunkConcurrency Then
                    Await Task.WhenAll(chunkTasks).ConfigureAwait(False)
                    chunkTasks.Clear()
                End If
            End If
        Next

        ' Waits for the final partial batch that did not fill chunkConcurrency.
        If chunkTasks.Count > 0 Then
            Await Task.WhenAll(chunkTasks).ConfigureAwait(False)
        End If
    End Function

    ''' <summary>
    ''' Reads one slice starting at startIndex and decodes only the tags that the caller filtered
    ''' into this slice, with the same Good and Bad handling as the single-read path.
    ''' </summary>
    Private Async Function ReadUsintArrayChunk(baseName As String,
                                                       startIndex As Integer,
                                                       elementCount As Integer,
                                                       chunkTags As List(Of TagRequest),
                                                       results As ConcurrentDictionary(Of String, Object),
                                                       qualities As ConcurrentDictionary(Of String, TagQuality),
                                                       Optional timing As BulkReadTiming = Nothing) As Task

        ' Build whole-array tag string — chunked read
        Dim arrayTagName As String = TagStringBuilder.BuildUsintArrayTagString(_config, baseName, startIndex, elementCount)

        Try
            Dim cachedTag As NativeTag = GetOrCreateCachedTag(arrayTagName)
            Dim sw As Stopwatch = Stopwatch.StartNew
            Dim ok As Boolean = Await ReadBulkTagWithSemaphore(cachedTag, _config.TransactionTimeout).ConfigureAwait(False)
            sw.Stop()
            If timing IsNot Nothing Then AddMs(timing.NativeReadMs, sw)

            If ok Then
                Dim sw2 As Stopwatch = Stopwatch.StartNew
                For Each req In chunkTags
                    Dim arrayIdx As Integer = GetArrayIndex(req.TagName)
                    ' Offsets are relative to the slice start, not the group start; index 105 in a
                    ' slice starting at 100 reads byte 5.
                    Dim byteOffset As Integer = (arrayIdx - startIndex) * 1
                    Dim val As Byte = cachedTag.GetUInt8(byteOffset)
                    results.TryAdd(req.TagName, val)
                    qualities.TryAdd(req.TagName, TagQuality.Good)
                Next
                sw2.Stop()
                If timing IsNot Nothing Then AddMs(timing.DecodeMs, sw2)
            Else
                For Each req In chunkTags
                    results.TryAdd(req.TagName, Nothing)
                    qualities.TryAdd(req.TagName, TagQuality.Bad)
                Next
            End If
        Catch
            For Each req In chunkTags
                results.TryAdd(req.TagName, Nothing)
                qualities.TryAdd(req.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the USINT reader but for two-byte UINT elements, handing oversize spans to
    ''' ReadUintArrayInChunks.
    ''' </summary>
    Private Async Function ReadUintArrayBulk(group As BulkGroup,
                                                      results As ConcurrentDictionary(Of String, Object),
                                                      qualities As ConcurrentDictionary(Of String, TagQuality),
                                                      Optional timing As BulkReadTiming = Nothing) As Task

        ' Chunk if group exceeds max bulk read size
        Dim totalElements As Integer = group.MaxIndex - group.MinIndex + 1

        If totalElements > _maxBulkReadSize Then
            Await ReadUintArrayInChunks(group, results, qualities, timing).ConfigureAwait(False)
            Return
        End If

        ' Build whole-array tag string for UINT
        Dim arrayTagName As String = TagStringBuilder.BuildUintArrayTagString(_config, group.BaseName, group.MinIndex, totalElements)

        Try
            Dim cachedTag As NativeTag = GetOrCreateCachedTag(arrayTagName)
            Dim sw As Stopwatch = Stopwatch.StartNew

            Dim ok As Boolean = Await ReadBulkTagWithSemaphore(cachedTag, _config.TransactionTimeout).ConfigureAwait(False)
            sw.Stop()
            If timing IsNot Nothing Then AddMs(timing.NativeReadMs, sw)

            If ok Then
                Dim sw2 As Stopwatch = Stopwatch.StartNew
                For Each req In group.Tags
                    Dim arrayIdx As Integer = GetArrayIndex(req.TagName)
                    ' Each UINT takes two bytes, so index 13 with MinIndex 10 reads from byte
                    ' offset 6.
                    Dim byteOffset As Integer = (arrayIdx - group.MinIndex) * 2
                    ' The value is stored as UShort, so consumers receive an unsigned 16-bit
                    ' number, not a Byte.
                    Dim val As UShort = cachedTag.GetUInt16(byteOffset)
                    results.TryAdd(req.TagName, val)
                    qualities.TryAdd(req.TagName, TagQuality.Good)
                Next
                sw2.Stop()
                If timing IsNot Nothing Then AddMs(timing.DecodeMs, sw2)
            Else
                ' Bulk failed — mark tags as bad
                For Each req In group.Tags
                    results.TryAdd(req.TagName, Nothing)
                    qualities.TryAdd(req.TagName, TagQuality.Bad)
                Next
            End If
        Catch
            ' Bulk failed — mark tags as bad
            For Each req In group.Tags
                results.TryAdd(req.TagName, Nothing)
                qualities.TryAdd(req.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

#End Region

End Class
