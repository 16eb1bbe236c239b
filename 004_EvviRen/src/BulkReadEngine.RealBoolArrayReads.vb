' Reads REAL and BOOL array elements from the controller with one bulk read per index range
' instead of one per tag, then decodes each requested element from the returned buffer by byte
' offset. REAL groups are split into chunks of _maxBulkReadSize elements. BOOL groups are read as
' packed DINT words, and groups whose span exceeds that size are handed to chunked reads. Chunk
' reads start in batches of up to the detected concurrency limit, and each batch is awaited before
' the next one starts.
Imports System.Collections.Concurrent

Partial Public Class BulkReadEngine

#Region "Array REAL Bulk Read"

    ''' <summary>
    ''' Read REAL array group in bulk chunks (up to MaxBulkReadSize elements per chunk).
    ''' Uses pipelining when multiple chunks available.
    ''' </summary>
    Private Async Function ReadRealArrayInChunks(
            group As BulkGroup,
            results As ConcurrentDictionary(Of String, Object),
            qualities As ConcurrentDictionary(Of String, TagQuality),
            Optional timing As BulkReadTiming = Nothing) As Task

        Dim maxChunk As Integer = _maxBulkReadSize
        ' Math.Max keeps the batch size and the List capacity at one or more; a negative capacity
        ' would make the List constructor throw.
        Dim maxConcurrent As Integer = Math.Max(1, _detectedLimits.MaxConcurrency)

        Dim pendingTasks As New List(Of Task)(maxConcurrent)

        ' Example: MinIndex 10, MaxIndex 250 and maxChunk 100 give chunks 10–109, 110–209 and
        ' 210–250, because the last chunkEnd is clamped to MaxIndex.
        For chunkStart As Integer = group.MinIndex To group.MaxIndex Step maxChunk
            Dim chunkEnd As Integer = Math.Min(chunkStart + maxChunk - 1, group.MaxIndex)
            Dim chunkTags As List(Of TagRequest) = group.Tags.
                Where(Function(t) GetArrayIndex(t.TagName) >= chunkStart AndAlso GetArrayIndex(t.TagName) <= chunkEnd).
                ToList()

            ' In a sparse group a whole chunk can contain no requested tag, and skipping it avoids
            ' a read that nobody needs.
            If chunkTags.Count <= 0 Then
                Continue For
            End If

            ' The chunk reads the full range chunkStart..chunkEnd, so chunk 10–109 reads 100
            ' elements even if only two tags fall inside it.
            pendingTasks.Add(ReadRealArrayChunk(group.BaseName, chunkStart, chunkEnd - chunkStart + 1, chunkTags, results, qualities, timing))

            ' This caps how many reads are in flight at once. One slow chunk holds back the start
            ' of the whole next batch.
            If pendingTasks.Count >= maxConcurrent Then
                Await Task.WhenAll(pendingTasks)
                pendingTasks.Clear()
            End If
        Next

        ' Awaits the final partial batch, which the loop leaves pending when the chunk count is
        ' not a multiple of maxConcurrent.
        If pendingTasks.Count > 0 Then
            Await Task.WhenAll(pendingTasks)
        End If
    End Function

    ''' <summary>
    ''' Read a single REAL array chunk and extract individual tag values
    ''' </summary>
    Private Async Function ReadRealArrayChunk(
            baseName As String,
            startIndex As Integer,
            elementCount As Integer,
            chunkTags As List(Of TagRequest),
            results As ConcurrentDictionary(Of String, Object),
            qualities As ConcurrentDictionary(Of String, TagQuality),
            Optional timing As BulkReadTiming = Nothing) As Task

        ' The read range starts at startIndex, so element startIndex sits at byte 0 of the
        ' returned buffer, and the offsets below are relative to it.
        Dim arrayTagName As String = TagStringBuilder.BuildRealArrayTagString(_config, baseName, startIndex, elementCount)

        Try
            Dim cachedTag = GetOrCreateCachedTag(arrayTagName)
            Dim swNative = Stopwatch.StartNew()
            Dim readSuccess = Await ReadBulkTagWithSemaphore(cachedTag, _config.TransactionTimeout)
            swNative.Stop()
            ' With concurrent chunks these durations are summed across overlapping reads, so the
            ' total can exceed the wall-clock time.
            If timing IsNot Nothing Then AddMs(timing.NativeReadMs, swNative)

            If readSuccess Then
                Dim swDecode = Stopwatch.StartNew()
                For Each tag In chunkTags
                    ' Example: startIndex 110 and tag index 115 give byte offset (115-110)*4 = 20.
                    Dim byteOffset = (GetArrayIndex(tag.TagName) - startIndex) * 4 ' REAL = 4 bytes
                    Dim value = cachedTag.GetREAL(byteOffset)
                    ' TryAdd never overwrites, so if the same tag name is requested twice or was
                    ' filled earlier, the first value stays.
                    results.TryAdd(tag.TagName, value)
                    qualities.TryAdd(tag.TagName, TagQuality.Good)
                Next
                swDecode.Stop()
                If timing IsNot Nothing Then AddMs(timing.DecodeMs, swDecode)
            Else
                ' Assign null values for failed read
                For Each tag In chunkTags
                    results.TryAdd(tag.TagName, Nothing)
                    qualities.TryAdd(tag.TagName, TagQuality.Bad)
                Next
            End If
        Catch
            ' Any exception in building, caching or reading the chunk marks every tag in the chunk
            ' Bad. This path raises no Warning, unlike the BOOL read.
            For Each tag In chunkTags
                results.TryAdd(tag.TagName, Nothing)
                qualities.TryAdd(tag.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

#End Region

#Region "Array BOOL Bulk Read"

    ''' <summary>
    ''' Read a contiguous BOOL array group using bulk DINT reads (32 BOOLs per DINT).
    ''' Much faster than individual reads for consecutive arrays.
    ''' For groups spanning > MaxBulkReadSize BOOLs, chunks into multiple reads.
    ''' </summary>
    Private Async Function ReadBoolArrayBulk(
            group As BulkGroup,
            results As ConcurrentDictionary(Of String, Object),
            qualities As ConcurrentDictionary(Of String, TagQuality),
            Optional timing As BulkReadTiming = Nothing) As Task

        Try
            ' The span comes from the actual tag indices. An empty Tags list makes Min throw, and
            ' the outer Catch reports that through Warning.
            Dim minBoolIndex As Integer = group.Tags.Min(Function(t) GetArrayIndex(t.TagName))
            Dim totalBools As Integer = group.Tags.Max(Function(t) GetArrayIndex(t.TagName)) - minBoolIndex + 1

            ' Calculate aligned DINT start
            Dim startDintIndex As Integer = minBoolIndex \ 32

            ' Large BOOL span: chunk into multiple DINT reads
            If totalBools > _maxBulkReadSize Then
                ' The span check runs before any read, so large groups never issue the single-read
                ' request below.
                Await ReadBoolArrayInChunks(group, results, qualities, timing)
                Return
            End If

            ' Read the DINT array using bulk transaction
            Dim dintTagName As String = TagStringBuilder.BuildBoolArrayTagString(_config, group.BaseName, minBoolIndex, totalBools)
            ' Decoding below assumes the buffer's first DINT is word minBoolIndex \ 32, which is
            ' the word that holds the lowest requested BOOL.
            Dim cachedTag = GetOrCreateCachedTag(dintTagName)

            Dim swNative = Stopwatch.StartNew()
            Dim readSuccess = Await ReadBulkTagWithSemaphore(cachedTag, _config.TransactionTimeout)
            swNative.Stop()
            If timing IsNot Nothing Then AddMs(timing.NativeReadMs, swNative)

            If readSuccess Then
                Dim swDecode = Stopwatch.StartNew()
                ' Extract individual BOOLs from DINTs
                For Each tag In group.Tags
                    Dim tagIndex = GetArrayIndex(tag.TagName)
                    ' The per-tag Try marks only the failing tag Bad, for example when an offset
                    ' falls outside the buffer, and the other tags still decode.
                    Try
                        ' Example: minBoolIndex 40 gives startDintIndex 1. Tag 75 is then in word
                        ' 75\32 - 1 = 1, at bit 11 and byte offset 4.
                        Dim dintIndex = (tagIndex \ 32) - startDintIndex
                        Dim bitNum = tagIndex Mod 32
                        Dim byteOffset = dintIndex * 4 ' DINT = 4 bytes

                        Dim dintVal = cachedTag.GetDINT(byteOffset)

                        ' Special handling for bit 31 (sign bit)
                        Dim boolVal As Boolean
                        ' Bit 31 is the sign bit of the signed DINT, so a negative value means it
                        ' is set. The other bits are tested with a single-bit mask.
                        If bitNum = 31 Then
                            boolVal = (dintVal < 0)
                        Else
                            boolVal = (dintVal And (1 << bitNum)) <> 0
                        End If

                        results.TryAdd(tag.TagName, boolVal)
                        qualities.TryAdd(tag.TagName, TagQuality.Good)
                    Catch
                        results.TryAdd(tag.TagName, Nothing)
                        qualities.TryAdd(tag.TagName, TagQuality.Bad)
                    End Try
                Next
                swDecode.Stop()
                If timing IsNot Nothing Then AddMs(timing.DecodeMs, swDecode)
            Else
                ' Assign null values for failed read
                For Each tag In group.Tags
                    results.TryAdd(tag.TagName, Nothing)
                    qualities.TryAdd(tag.TagName, TagQuality.Bad)
                Next
            End If
        Catch ex As Exception
            ' Any failure outside the per-tag decode, including the chunked fallback throwing,
            ' marks the whole group Bad after raising Warning.
            RaiseEvent Warning($"BOOL bulk read exception: {ex.Message}")
            For Each tag In group.Tags
                results.TryAdd(tag.TagName, Nothing)
                qualities.TryAdd(tag.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

    ''' <summary>
    ''' Read a large BOOL array group in DINT-aligned chunks.
    ''' Used when total BOOL span exceeds MaxBulkReadSize.
    ''' Uses pipelining when multiple chunks available.
    ''' </summary>
    Private Async Function ReadBoolArrayInChunks(
            group As BulkGroup,
            results As ConcurrentDictionary(Of String, Object),
            qualities As ConcurrentDictionary(Of String, TagQuality),
            Optional timing As BulkReadTiming = Nothing) As Task

        Dim maxChunk As Integer = _maxBulkReadSize
        Dim maxConcurrent As Integer = Math.Max(1, _detectedLimits.MaxConcurrency)

        Dim pendingTasks As New List(Of Task)(maxConcurrent)

        ' Chunks step through BOOL indices from group.MinIndex, maxChunk indices at a time, and
        ' each chunk filters the full tag list again.
        For chunkStart As Integer = group.MinIndex To group.MaxIndex Step maxChunk
            Dim chunkEnd As Integer = Math.Min(chunkStart + maxChunk - 1, group.MaxIndex)
            Dim chunkTags As List(Of TagRequest) = group.Tags.
                Where(Function(t) GetArrayIndex(t.TagName) >= chunkStart AndAlso GetArrayIndex(t.TagName) <= chunkEnd).
                ToList()

            If chunkTags.Count <= 0 Then
                Continue For
            End If

            ' Each chunk's read is narrowed to the lowest and highest requested index inside it,
            ' so unrequested BOOLs at either end of the chunk are not read.
            Dim chunkMinIndex As Integer = chunkTags.Min(Function(t) GetArrayIndex(t.TagName))
            Dim chunkMaxIndex As Integer = chunkTags.Max(Function(t) GetArrayIndex(t.TagName))

            pendingTasks.Add(ReadBoolArrayChunk(group.BaseName, chunkMinIndex, chunkMaxIndex - chunkMinIndex + 1, chunkTags, results, qualities, timing))

            ' Uses the same batching as the REAL path: wait for a full batch of maxConcurrent
            ' reads before starting more.
            If pendingTasks.Count >= maxConcurrent Then
                Await Task.WhenAll(pendingTasks)
                pendingTasks.Clear()
            End If
        Next

        ' Awaits the last partial batch so every chunk has written its results before the method
        ' returns.
        If pendingTasks.Count > 0 Then
            Await Task.WhenAll(pendingTasks)
        End If
    End Function

#End Region
End Class
