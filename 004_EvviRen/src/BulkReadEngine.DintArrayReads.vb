' Reads DINT and REAL array groups from the controller in bulk and turns one native array read
' into per-tag values. Each bulk function computes the span from MinIndex to MaxIndex. If the span
' fits in _maxBulkReadSize, it builds one array tag string, fetches the cached tag, awaits
' ReadBulkTagWithSemaphore and decodes each requested element by byte offset; otherwise it hands
' off to a chunked reader. DINT chunking splits the span into fixed-size chunks and runs them as
' batches of concurrent ReadDintArrayChunk tasks. All paths write into the shared concurrent
' results and qualities dictionaries, and when a timing object is given they add native-read and
' decode milliseconds to it.
Option Strict On
Option Explicit On
Imports System.Collections.Concurrent
Imports System.Threading.Tasks

Partial Public Class BulkReadEngine

#Region "ReadDintArrayBulk"

    Private Async Function ReadDintArrayBulk(group As BulkGroup, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        ' The span counts every index between the lowest and highest requested, gaps included:
        ' MinIndex 10 and MaxIndex 14 give 5 elements even if only 10 and 14 were asked for.
        Dim elementCount = group.MaxIndex - group.MinIndex + 1

        ' PLC-5/SLC-500: Limit to MaxBulkReadSize per packet
        If elementCount <= _maxBulkReadSize Then
            ' Single packet - simple case
            Dim tagString = TagStringBuilder.BuildDintArrayTagString(_config, group.BaseName, group.MinIndex, elementCount)
            Try
                Dim tag = GetOrCreateCachedTag(tagString)

                Dim sw = Stopwatch.StartNew()
                Dim readOk = Await ReadBulkTagWithSemaphore(tag, _config.TransactionTimeout)
                sw.Stop()
                If timing IsNot Nothing Then AddMs(timing.NativeReadMs, sw)

                If readOk Then
                    Dim swDecode As Stopwatch = Stopwatch.StartNew()
                    For Each req In group.Tags
                        Dim index = GetArrayIndex(req.TagName)
                        ' The byte offset is relative to the first element read, not to element 0:
                        ' index 12 with MinIndex 10 gives (12-10)*4 = 8.
                        Dim offset = (index - group.MinIndex) * 4 ' DINT = 4 bytes
                        Dim value = tag.GetDINT(offset)
                        ' TryAdd keeps the first value stored under a name, so a duplicate tag
                        ' name in the group, or an entry already written, is left unchanged.
                        results.TryAdd(req.TagName, value)
                        qualities.TryAdd(req.TagName, TagQuality.Good)
                    Next
                    swDecode.Stop()
                    If timing IsNot Nothing Then AddMs(timing.DecodeMs, swDecode)
                Else
                    ' A failed read marks every tag in the group Bad with a Nothing value; no
                    ' partial decode is attempted.
                    For Each req In group.Tags
                        results.TryAdd(req.TagName, Nothing)
                        qualities.TryAdd(req.TagName, TagQuality.Bad)
                    Next
                End If
            Catch ex As Exception
                ' Any exception from tag lookup, read or decode lands here. Because TryAdd does
                ' not overwrite, tags already stored as Good before the throw stay Good and only
                ' the rest become Bad.
                For Each req In group.Tags
                    results.TryAdd(req.TagName, Nothing)
                    qualities.TryAdd(req.TagName, TagQuality.Bad)
                Next
            End Try
        Else
            ' Chunked reads for large arrays
            Await ReadDintArrayInChunks(group, results, qualities, timing)
        End If
    End Function

#End Region

#Region "ReadDintArrayInChunks"

    Private Async Function ReadDintArrayInChunks(group As BulkGroup, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        Dim maxPerChunk = _maxBulkReadSize
        ' A MaxConcurrency of zero or less still yields batches of one task.
        Dim parallelism = Math.Max(1, _detectedLimits.MaxConcurrency)
        Dim parallelTasks As New List(Of Task)(parallelism)

        ' Chunks are aligned to MinIndex: MinIndex 0, MaxIndex 249 and a limit of 100 give chunks
        ' 0-99, 100-199 and 200-249, the last with chunkCount 50.
        For chunkStart = group.MinIndex To group.MaxIndex Step maxPerChunk
            Dim chunkEnd = Math.Min(chunkStart + maxPerChunk - 1, group.MaxIndex)
            Dim chunkCount = chunkEnd - chunkStart + 1

            ' Each chunk rescans the whole tag list to pick out the requested indices inside its
            ' own range.
            Dim chunkTags = group.Tags.Where(
                Function(t)
                    Dim idx = GetArrayIndex(t.TagName)
                    Return idx >= chunkStart AndAlso idx <= chunkEnd
                End Function).ToList()

            ' A chunk with no requested tags issues no read at all.
            If chunkTags.Count > 0 Then
                parallelTasks.Add(ReadDintArrayChunk(group.BaseName, chunkStart, chunkCount, chunkTags, results, qualities, timing))
                ' Once a batch reaches the parallelism limit, the loop waits for the whole batch
                ' before starting more, so at most that many chunk reads from this call are in
                ' flight.
                If parallelTasks.Count >= parallelism Then
                    Await Task.WhenAll(parallelTasks)
                    parallelTasks.Clear()
                End If
            End If
        Next
        ' Waits for the final partial batch, so the function completes only after every chunk has
        ' written its results.
        If parallelTasks.Count > 0 Then Await Task.WhenAll(parallelTasks)
    End Function

    ''' <summary>
    ''' Performs the same read-and-decode steps as the single-packet DINT path, but offsets come
    ''' from this chunk's startIndex and only chunkTags are written.
    ''' </summary>
    Private Async Function ReadDintArrayChunk(baseName As String, startIndex As Integer, elementCount As Integer, chunkTags As List(Of TagRequest), results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        Dim tagString = TagStringBuilder.BuildDintArrayTagString(_config, baseName, startIndex, elementCount)
        Try
            Dim tag = GetOrCreateCachedTag(tagString)

            Dim sw = Stopwatch.StartNew()
            Dim readOk = Await ReadBulkTagWithSemaphore(tag, _config.TransactionTimeout)
            sw.Stop()
            If timing IsNot Nothing Then AddMs(timing.NativeReadMs, sw)

            If readOk Then
                Dim swDecode As Stopwatch = Stopwatch.StartNew()
                For Each req In chunkTags
                    Dim index = GetArrayIndex(req.TagName)
                    ' Index 150 in a chunk starting at 100 gives offset (150-100)*4 = 200.
                    Dim offset = (index - startIndex) * 4
                    Dim value = tag.GetDINT(offset)
                    results.TryAdd(req.TagName, value)
                    qualities.TryAdd(req.TagName, TagQuality.Good)
                Next
                swDecode.Stop()
                If timing IsNot Nothing Then AddMs(timing.DecodeMs, swDecode)
            Else
                For Each req In chunkTags
                    results.TryAdd(req.TagName, Nothing)
                    qualities.TryAdd(req.TagName, TagQuality.Bad)
                Next
            End If
        Catch ex As Exception
            ' Only this chunk's tags are marked Bad, so a failure in one chunk leaves the other
            ' chunks' results intact.
            For Each req In chunkTags
                results.TryAdd(req.TagName, Nothing)
                qualities.TryAdd(req.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

#End Region

#Region "ReadRealArrayBulk"

    ''' <summary>
    ''' Mirrors ReadDintArrayBulk but decodes with GetREAL; the 4-byte stride, span and chunking
    ''' threshold are the same.
    ''' </summary>
    Private Async Function ReadRealArrayBulk(group As BulkGroup, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        Dim elementCount = group.MaxIndex - group.MinIndex + 1

        ' PLC-5/SLC-500: Limit to MaxBulkReadSize per packet
        If elementCount <= _maxBulkReadSize Then
            ' Single packet - simple case
            Dim tagString = TagStringBuilder.BuildRealArrayTagString(_config, group.BaseName, group.MinIndex, elementCount)
            Try
                Dim tag = GetOrCreateCachedTag(tagString)

                Dim sw = Stopwatch.StartNew()
                Dim readOk = Await ReadBulkTagWithSemaphore(tag, _config.TransactionTimeout)
                sw.Stop()
                If timing IsNot Nothing Then AddMs(timing.NativeReadMs, sw)

                If readOk Then
                    Dim swDecode As Stopwatch = Stopwatch.StartNew()
                    For Each req In group.Tags
                        Dim index = GetArrayIndex(req.TagName)
                        Dim offset = (index - group.MinIndex) * 4 ' REAL = 4 bytes
                        Dim value = tag.GetREAL(offset)
                        results.TryAdd(req.TagName, value)
                        qualities.TryAdd(req.TagName, TagQuality.Good)
                    Next
                    swDecode.Stop()
                    If timing IsNot Nothing Then AddMs(timing.DecodeMs, swDecode)
                Else
                    For Each req In group.Tags
                        results.TryAdd(req.TagName, Nothing)
                        qualities.TryAdd(req.TagName, TagQuality.Bad)
                    Next
                End If
            Catch ex As Exception
                ' As in the DINT path, any tag not yet written when the exception occurred is
                ' recorded as Nothing with Bad quality.
                For Each req In group.Tags
                    results.TryAdd(req.TagName, Nothing)
                    qualities.TryAdd(req.TagName, TagQuality.Bad)
                Next
            End Try
        Else
            ' Chunked reads for large arrays
            Await ReadRealArrayInChunks(group, results, qualities, timing)
        End If
    End Function

#End Region
End Class ' End partial class BulkReadEngine
