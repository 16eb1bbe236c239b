' Reads ULINT array tags in bulk. When the requested index span fits the bulk limit, one native
' read covers the whole span and each tag's value is pulled from its 8-byte slot. Larger spans are
' split into chunks that are read concurrently in limited batches. Requested tags get a Good
' quality with the decoded value, or Bad with Nothing when the read fails or throws. The BYTE
' array methods hand their work to the USINT methods unchanged, and the optional timing
' accumulators collect native read and decode time.
Imports System.Collections.Concurrent

Partial Public Class BulkReadEngine

    ' =========================================================================
    '  ULINT ARRAY BULK PATH
    '  -------------------------------------------------------------------------
    '  One native read returns a contiguous range of ULINT elements; each
    '  requested tag is decoded from its 8-byte offset within that range.
    ' =========================================================================

    Private Async Function ReadUlintArrayBulk(
            group As BulkGroup,
            results As ConcurrentDictionary(Of String, Object),
            qualities As ConcurrentDictionary(Of String, TagQuality),
            Optional timing As BulkReadTiming = Nothing) As Task

        ' The span counts every element between the lowest and highest requested index, including
        ' unrequested gaps, so indexes 10 and 1009 give 1000 elements and go to the chunked path
        ' if that exceeds the limit.
        If group.MaxIndex - group.MinIndex + 1 > _maxBulkReadSize Then
            Await ReadUlintArrayInChunks(group, results, qualities, timing)
            Return
        End If

        ' The tag string starts at MinIndex, so byte 0 of the native buffer holds element
        ' MinIndex; the decode offsets below depend on this.
        Dim tagName = TagStringBuilder.BuildUlintArrayTagString(
            _config, group.BaseName, group.MinIndex, group.MaxIndex - group.MinIndex + 1)
        Try
            Dim nativeTag = GetOrCreateCachedTag(tagName)
            Dim tRead = Stopwatch.StartNew()
            ' A False result means the read did not succeed, and every tag in the group is then
            ' marked Bad rather than decoded.
            Dim nativeResult = Await ReadBulkTagWithSemaphore(nativeTag, _config.TransactionTimeout)
            tRead.Stop()
            If timing IsNot Nothing Then
                AddMs(timing.NativeReadMs, tRead)
            End If

            If nativeResult Then

                ' Decode tags one-at-a-time to bound peak memory.
                Dim tDecode = Stopwatch.StartNew()
                For Each tr In group.Tags
                    ' Index relative to the start of the read, times 8 bytes per ULINT: with
                    ' MinIndex 10, tag index 13 gives elemIdx 3 and byteOffset 24.
                    Dim elemIdx = GetArrayIndex(tr.TagName) - group.MinIndex
                    Dim byteOffset = elemIdx * 8
                    Dim val As ULong = nativeTag.GetUInt64(byteOffset)
                    ' TryAdd keeps the first entry for a name, so a duplicate tag name does not
                    ' overwrite an earlier value.
                    results.TryAdd(tr.TagName, val)
                    qualities.TryAdd(tr.TagName, TagQuality.Good)
                Next
                tDecode.Stop()
                If timing IsNot Nothing Then
                    AddMs(timing.DecodeMs, tDecode)
                End If

            Else
                For Each tr In group.Tags
                    results.TryAdd(tr.TagName, Nothing)
                    qualities.TryAdd(tr.TagName, TagQuality.Bad)
                Next
            End If

        Catch
            ' Any exception from tag creation, the read or decoding lands here; since TryAdd never
            ' overwrites, tags already stored as Good before the failure keep their value and only
            ' the rest become Bad.
            For Each tr In group.Tags
                results.TryAdd(tr.TagName, Nothing)
                qualities.TryAdd(tr.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

    Private Async Function ReadUlintArrayInChunks(
            group As BulkGroup,
            results As ConcurrentDictionary(Of String, Object),
            qualities As ConcurrentDictionary(Of String, TagQuality),
            Optional timing As BulkReadTiming = Nothing) As Task

        Dim maxElements = _maxBulkReadSize
        ' Clamped to at least 1 so the batch size below is never zero.
        Dim maxConcurrency = Math.Max(1, _detectedLimits.MaxConcurrency)
        Dim tasks As New List(Of Task)(maxConcurrency)

        ' With MinIndex 0, MaxIndex 2499 and a limit of 1000, the chunks are 0-999, 1000-1999 and
        ' 2000-2499, the last one holding 500 elements.
        For chunkStart = group.MinIndex To group.MaxIndex Step maxElements
            Dim chunkEnd = Math.Min(chunkStart + maxElements - 1, group.MaxIndex)
            Dim chunkCount = chunkEnd - chunkStart + 1

            ' The tag list is filtered again for each chunk, so the work grows with chunks times
            ' tags.
            Dim chunkTags = group.Tags.Where(Function(t) GetArrayIndex(t.TagName) >= chunkStart AndAlso
                                                          GetArrayIndex(t.TagName) <= chunkEnd).ToList()

            ' Chunks holding no requested index are skipped without a native read.
            If chunkTags.Count > 0 Then
                tasks.Add(ReadUlintArrayChunk(group.BaseName, chunkStart, chunkCount, chunkTags, results, qualities, timing))

                ' Reads run in batches of maxConcurrency; the whole batch must finish before the
                ' next chunk task is started.
                If tasks.Count >= maxConcurrency Then
                    Await Task.WhenAll(tasks)
                    tasks.Clear()
                End If
            End If
        Next

        ' Waits for the final partial batch.
        If tasks.Count > 0 Then
            Await Task.WhenAll(tasks)
        End If
    End Function

    Private Async Function ReadUlintArrayChunk(
            baseName As String,
            startIndex As Integer,
            elementCount As Integer,
            chunkTags As List(Of TagRequest),
            results As ConcurrentDictionary(Of String, Object),
            qualities As ConcurrentDictionary(Of String, TagQuality),
            Optional timing As BulkReadTiming = Nothing) As Task

        ' This tag string starts at the chunk's own startIndex, so offsets below are relative to
        ' the chunk, not to the group.
        Dim tagName = TagStringBuilder.BuildUlintArrayTagString(_config, baseName, startIndex, elementCount)
        Try
            Dim nativeTag = GetOrCreateCachedTag(tagName)
            Dim tRead = Stopwatch.StartNew()
            Dim nativeResult = Await ReadBulkTagWithSemaphore(nativeTag, _config.TransactionTimeout)
            tRead.Stop()
            If timing IsNot Nothing Then
                AddMs(timing.NativeReadMs, tRead)
            End If


            If nativeResult Then

                Dim tDecode = Stopwatch.StartNew()
                For Each tr In chunkTags
                    ' With startIndex 1000, a tag at index 1003 reads bytes 24 to 31 of this
                    ' chunk's buffer.
                    Dim elemIdx = GetArrayIndex(tr.TagName) - startIndex
                    Dim byteOffset = elemIdx * 8
                    Dim val As ULong = nativeTag.GetUInt64(byteOffset)
                    results.TryAdd(tr.TagName, val)
                    qualities.TryAdd(tr.TagName, TagQuality.Good)
                Next
                tDecode.Stop()
                If timing IsNot Nothing Then
                    AddMs(timing.DecodeMs, tDecode)
                End If
            Else
                For Each tr In chunkTags
                    results.TryAdd(tr.TagName, Nothing)
                    qualities.TryAdd(tr.TagName, TagQuality.Bad)
                Next
            End If

        Catch
            For Each tr In chunkTags
                results.TryAdd(tr.TagName, Nothing)
                qualities.TryAdd(tr.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

    Private Async Function ReadByteArrayBulk(
            group As BulkGroup,
            results As ConcurrentDictionary(Of String, Object),
            qualities As ConcurrentDictionary(Of String, TagQuality),
            Optional timing As BulkReadTiming = Nothing) As Task

        ' BYTE array reads are delegated entirely to the USINT bulk path, so their values and
        ' qualities are whatever that path produces.
        Await ReadUsintArrayBulk(group, results, qualities, timing)
    End Function

    Private Async Function ReadByteArrayInChunks(
            group As BulkGroup,
            results As ConcurrentDictionary(Of String, Object),
            qualities As ConcurrentDictionary(Of String, TagQuality),
            Optional timing As BulkReadTiming = Nothing) As Task

        Await ReadUsintArrayInChunks(group, results, qualities, timing)
    End Function

    Private Async Function ReadByteArrayChunk(
            baseName As String,
            startIndex As Integer,
            elementCount As Integer,
            chunkTags As List(Of TagRequest),
            results As ConcurrentDictionary(Of String, Object),
            qualities As ConcurrentDictionary(Of String, TagQuality),
            Optional timing As BulkReadTiming = Nothing) As Task

        Await ReadUsintArrayChunk(baseName, startIndex, elementCount, chunkTags, results, qualities, timing)
    End Function

End Class
