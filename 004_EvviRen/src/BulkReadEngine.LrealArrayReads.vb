' Reads requested elements of LREAL and INT arrays by fetching the whole index span
' MinIndex..MaxIndex of a group as one bulk tag and decoding each requested element at its byte
' offset (8 bytes per LREAL, 2 per INT). LREAL groups wider than _maxBulkReadSize are split into
' chunks, which are started in batches no larger than the detected concurrency limit and decoded
' independently. Every path writes into the shared results and qualities dictionaries with TryAdd,
' so the first entry for a tag name is kept. When a timing object is passed, read and decode times
' are added to it.
Imports System.Collections.Concurrent

Partial Public Class BulkReadEngine
    Implements IDisposable

    ' Helper method for LREAL array bulk read
    Private Async Function ReadLrealArrayBulk(group As BulkGroup, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        ' The span is inclusive and covers unrequested gaps; for example, MinIndex 10 and MaxIndex
        ' 19 read 10 elements even if only two tags ask for them.
        Dim arraySize = group.MaxIndex - group.MinIndex + 1

        ' If array is larger than the max bulk read size, do chunked parallel reads
        If arraySize > _maxBulkReadSize Then
            ' The Return keeps the single-read path below from also running after the chunks
            ' finish.
            Await ReadLrealArrayInChunks(group, results, qualities, timing)
            Return
        End If

        ' Otherwise, do a single read
        Dim arrayTagName = TagStringBuilder.BuildLrealArrayTagString(_config, group.BaseName, group.MinIndex, arraySize)

        Try
            ' The tag handle is looked up by its tag string, so a later read of the same range can
            ' reuse it.
            Dim arrayTag = GetOrCreateCachedTag(arrayTagName)

            ' Read the entire array
            Dim readSw = Stopwatch.StartNew()
            Dim success = Await ReadBulkTagWithSemaphore(arrayTag, _config.TransactionTimeout)
            readSw.Stop()
            If timing IsNot Nothing Then AddMs(timing.NativeReadMs, readSw)

            If success Then
                ' Decode all tags from the array buffer
                Dim decodeSw = Stopwatch.StartNew()
                For Each tagReq In group.Tags
                    Dim idx = GetArrayIndex(tagReq.TagName)
                    ' Calculate byte offset: (index - baseIndex) * 8 bytes per LREAL
                    Dim byteOffset = (idx - group.MinIndex) * 8
                    Dim value = arrayTag.GetDouble(byteOffset)
                    ' TryAdd never overwrites, so a name that already has a value keeps the
                    ' earlier one.
                    results.TryAdd(tagReq.TagName, value)
                    qualities.TryAdd(tagReq.TagName, TagQuality.Good)
                Next
                decodeSw.Stop()
                If timing IsNot Nothing Then AddMs(timing.DecodeMs, decodeSw)
            Else
                ' Bulk read failed
                For Each tagReq In group.Tags
                    ' A failed read marks every tag in the group Bad with a Nothing value, and
                    ' none of them is decoded.
                    results.TryAdd(tagReq.TagName, Nothing)
                    qualities.TryAdd(tagReq.TagName, TagQuality.Bad)
                Next
            End If
        Catch
            ' Tags already stored as Good before the exception keep that value, because TryAdd
            ' leaves existing entries alone. Only the rest become Bad.
            For Each tagReq In group.Tags
                results.TryAdd(tagReq.TagName, Nothing)
                qualities.TryAdd(tagReq.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

    ' Reads an LREAL array in parallel chunks to improve throughput
    Private Async Function ReadLrealArrayInChunks(group As BulkGroup, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        Dim chunkSize = _maxBulkReadSize
        ' Clamped to at least 1, so a zero or negative detected limit still starts and awaits the
        ' chunks one at a time.
        Dim maxParallel = Math.Max(1, _detectedLimits.MaxConcurrency)
        Dim readTasks As New List(Of Task)(maxParallel)

        ' For example, MinIndex 0, MaxIndex 249 and chunkSize 100 give chunks 0–99, 100–199 and
        ' 200–249, with the last one cut off by Math.Min.
        For chunkStart = group.MinIndex To group.MaxIndex Step chunkSize
            Dim chunkEnd = Math.Min(chunkStart + chunkSize - 1, group.MaxIndex)
            ' ToList runs the filter at once while chunkStart and chunkEnd hold this pass's
            ' values. The whole tag list is scanned again for each chunk.
            Dim chunkTags = group.Tags.Where(Function(t)
                                                 Dim idx = GetArrayIndex(t.TagName)
                                                 Return idx >= chunkStart AndAlso idx <= chunkEnd
                                             End Function).ToList()

            ' A chunk with no requested tags starts no read at all.
            If chunkTags.Count > 0 Then
                readTasks.Add(ReadLrealArrayChunk(group.BaseName, chunkStart, chunkEnd - chunkStart + 1,
                                                  chunkTags, results, qualities, timing))

                ' If we hit the parallel limit, wait for them to complete
                If readTasks.Count >= maxParallel Then
                    ' The whole batch must finish before the next chunk starts, so one slow chunk
                    ' holds up all later ones.
                    Await Task.WhenAll(readTasks)
                    readTasks.Clear()
                End If
            End If
        Next

        ' Wait for any remaining tasks
        If readTasks.Count > 0 Then
            Await Task.WhenAll(readTasks)
        End If
    End Function

    ' Reads a single chunk of an LREAL array
    Private Async Function ReadLrealArrayChunk(baseName As String, startIndex As Integer, elementCount As Integer,
                                       chunkTags As List(Of TagRequest),
                                       results As ConcurrentDictionary(Of String, Object),
                                       qualities As ConcurrentDictionary(Of String, TagQuality),
                                       Optional timing As BulkReadTiming = Nothing) As Task
        ' The tag string names only this subrange, starting at startIndex with elementCount
        ' elements, not the whole array.
        Dim arrayTagName = TagStringBuilder.BuildLrealArrayTagString(_config, baseName, startIndex, elementCount)

        Try
            Dim arrayTag = GetOrCreateCachedTag(arrayTagName)

            ' Read this chunk of the array
            Dim readSw = Stopwatch.StartNew()
            Dim success = Await ReadBulkTagWithSemaphore(arrayTag, _config.TransactionTimeout)
            readSw.Stop()
            If timing IsNot Nothing Then AddMs(timing.NativeReadMs, readSw)

            If success Then
                ' Decode all tags from this chunk
                Dim decodeSw = Stopwatch.StartNew()
                For Each tagReq In chunkTags
                    Dim idx = GetArrayIndex(tagReq.TagName)
                    ' Calculate byte offset: (index - startIndex) * 8 bytes per LREAL
                    Dim byteOffset = (idx - startIndex) * 8
                    Dim value = arrayTag.GetDouble(byteOffset)
                    results.TryAdd(tagReq.TagName, value)
                    qualities.TryAdd(tagReq.TagName, TagQuality.Good)
                Next
                decodeSw.Stop()
                If timing IsNot Nothing Then AddMs(timing.DecodeMs, decodeSw)
            Else
                ' A failed read here marks only this chunk's tags Bad, and other chunks keep their
                ' own results.
                For Each tagReq In chunkTags
                    results.TryAdd(tagReq.TagName, Nothing)
                    qualities.TryAdd(tagReq.TagName, TagQuality.Bad)
                Next
            End If
        Catch
            ' An exception is kept inside this chunk, so the Task.WhenAll in the caller does not
            ' see it for this chunk.
            For Each tagReq In chunkTags
                results.TryAdd(tagReq.TagName, Nothing)
                qualities.TryAdd(tagReq.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

    ' Helper method for INT array bulk read
    Private Async Function ReadIntArrayBulk(group As BulkGroup, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        ' This is the same inclusive span as in the LREAL path. Too wide a span goes to the INT
        ' chunked path instead.
        Dim arraySize = group.MaxIndex - group.MinIndex + 1

        ' If array is larger than the max bulk read size, do chunked parallel reads
        If arraySize > _maxBulkReadSize Then
            Await ReadIntArrayInChunks(group, results, qualities, timing)
            Return
        End If

        ' Otherwise, do a single read
        Dim arrayTagName = TagStringBuilder.BuildIntArrayTagString(_config, group.BaseName, group.MinIndex, arraySize)

        Try
            Dim arrayTag = GetOrCreateCachedTag(arrayTagName)

            ' Read the entire array
            Dim readSw = Stopwatch.StartNew()
            Dim success = Await ReadBulkTagWithSemaphore(arrayTag, _config.TransactionTimeout)
            readSw.Stop()
            If timing IsNot Nothing Then AddMs(timing.NativeReadMs, readSw)

            If success Then
                ' Decode all tags from the array buffer
                Dim decodeSw = Stopwatch.StartNew()
                For Each tagReq In group.Tags
                    Dim idx = GetArrayIndex(tagReq.TagName)
                    ' Calculate byte offset: (index - baseIndex) * 2 bytes per INT
                    Dim byteOffset = (idx - group.MinIndex) * 2
                    Dim value = arrayTag.GetInt16FromOffset(byteOffset)
                    results.TryAdd(tagReq.TagName, value)
                    qualities.TryAdd(tagReq.TagName, TagQuality.Good)
                Next
                decodeSw.Stop()
                If timing IsNot Nothing Then AddMs(timing.DecodeMs, decodeSw)
            Else
                ' Bulk read failed
                For Each tagReq In group.Tags
                    results.TryAdd(tagReq.TagName, Nothing)
                    qualities.TryAdd(tagReq.TagName, TagQuality.Bad)
                Next
            End If
        Catch
            ' As in the LREAL path, tags decoded before an exception keep their Good entries.
            For Each tagReq In group.Tags
                results.TryAdd(tagReq.TagName, Nothing)
                qualities.TryAdd(tagReq.TagName, TagQuality.Bad)
            Next
        End Try
    End Function
End Class
