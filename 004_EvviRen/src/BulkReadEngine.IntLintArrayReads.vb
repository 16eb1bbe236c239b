' Reads integer array elements from a device in bulk through cached native tags, then decodes each
' requested element from its byte offset in the returned buffer. Every method writes into the same
' pair of concurrent dictionaries, keyed by tag name: one for values and one for qualities.
' LintArray groups whose index span fits within _maxBulkReadSize are read in one call; larger
' spans are split into chunks that run in waves capped by the detected concurrency. Each native
' read goes through ReadBulkTagWithSemaphore with the configured transaction timeout, and native
' and decode times are added to the optional timing object.
Option Strict On
Option Explicit On

Imports System.Collections.Concurrent

Partial Public Class BulkReadEngine

#Region "Sub-Batch IntArray/LintArray Bulk Helpers"

    ''' <summary>
    ''' Read a contiguous chunk of IntArray elements with byte[]-safe cached tags.
    ''' </summary>
    Private Async Function ReadIntArrayChunk(ByVal baseName As String, ByVal startIndex As Integer, ByVal elementCount As Integer, ByVal chunkTags As List(Of TagRequest), ByVal results As ConcurrentDictionary(Of String, Object), ByVal qualities As ConcurrentDictionary(Of String, TagQuality), Optional ByVal timing As BulkReadTiming = Nothing) As Task

        ' The tag string covers elementCount consecutive elements from startIndex, so one native
        ' read returns the whole chunk.
        Dim chunkTagName As String = TagStringBuilder.BuildIntArrayTagString(_config, baseName, startIndex, elementCount)
        Try
            Dim cached As NativeTag = GetOrCreateCachedTag(chunkTagName)

            Dim nativeSw As Stopwatch = Stopwatch.StartNew()
            Dim chunkOk As Boolean = Await ReadBulkTagWithSemaphore(cached, _config.TransactionTimeout)
            nativeSw.Stop()
            If timing IsNot Nothing Then AddMs(timing.NativeReadMs, nativeSw)

            If chunkOk Then
                Dim decodeSw As Stopwatch = Stopwatch.StartNew()
                For Each req In chunkTags
                    ' Int16 elements take 2 bytes each, so the offset comes from the position
                    ' relative to the chunk start. For example, index 7 with startIndex 5 gives (7
                    ' - 5) * 2 = 4.
                    Dim elementOffsetBytes As Integer = (GetArrayIndex(req.TagName) - startIndex) * 2
                    Dim value As Short = cached.GetInt16FromOffset(elementOffsetBytes)
                    ' TryAdd leaves any existing entry for this name in place, so a duplicate
                    ' request does not overwrite the first value.
                    results.TryAdd(req.TagName, CObj(value))
                    qualities.TryAdd(req.TagName, TagQuality.Good)
                Next
                decodeSw.Stop()
                If timing IsNot Nothing Then AddMs(timing.DecodeMs, decodeSw)
            Else
                ' When the read fails, each request in the chunk still gets an entry, with a
                ' Nothing value and Bad quality.
                For Each req In chunkTags
                    results.TryAdd(req.TagName, Nothing)
                    qualities.TryAdd(req.TagName, TagQuality.Bad)
                Next
            End If
        Catch ex As Exception
            ' An exception from creating or reading the tag is treated the same as a failed read
            ' and is not rethrown to the caller.
            For Each req In chunkTags
                results.TryAdd(req.TagName, Nothing)
                qualities.TryAdd(req.TagName, TagQuality.Bad)
            Next
        End Try

    End Function

    ''' <summary>
    ''' Read all elements of a LintArray in a single bulk call, or split into chunks
    ''' if the contiguous element range exceeds the bulk read size.
    ''' </summary>
    Private Async Function ReadLintArrayBulk(ByVal group As BulkGroup, ByVal results As ConcurrentDictionary(Of String, Object), ByVal qualities As ConcurrentDictionary(Of String, TagQuality), Optional ByVal timing As BulkReadTiming = Nothing) As Task

        ' The span is inclusive and counts gaps. For example, MinIndex 10 and MaxIndex 19 give 10
        ' elements, even if only two of them were requested.
        Dim totalElements As Integer = group.MaxIndex - group.MinIndex + 1
        If totalElements <= _maxBulkReadSize Then
            Dim tagName As String = TagStringBuilder.BuildLintArrayTagString(_config, group.BaseName, group.MinIndex, totalElements)
            Try
                Dim cached As NativeTag = GetOrCreateCachedTag(tagName)

                Dim nativeSw As Stopwatch = Stopwatch.StartNew()
                Dim ok As Boolean = Await ReadBulkTagWithSemaphore(cached, _config.TransactionTimeout)
                nativeSw.Stop()
                If timing IsNot Nothing Then AddMs(timing.NativeReadMs, nativeSw)

                If ok Then
                    Dim decodeSw As Stopwatch = Stopwatch.StartNew()
                    For Each req In group.Tags
                        ' Int64 elements take 8 bytes each. For example, index 12 with MinIndex 10
                        ' decodes at byte offset 16.
                        Dim elementOffsetBytes As Integer = (GetArrayIndex(req.TagName) - group.MinIndex) * 8
                        Dim value As Long = cached.GetInt64FromOffset(elementOffsetBytes)
                        results.TryAdd(req.TagName, CObj(value))
                        qualities.TryAdd(req.TagName, TagQuality.Good)
                    Next
                    decodeSw.Stop()
                    If timing IsNot Nothing Then AddMs(timing.DecodeMs, decodeSw)
                Else
                    For Each req In group.Tags
                        results.TryAdd(req.TagName, Nothing)
                        qualities.TryAdd(req.TagName, TagQuality.Bad)
                    Next
                End If
            Catch ex As Exception
                For Each req In group.Tags
                    results.TryAdd(req.TagName, Nothing)
                    qualities.TryAdd(req.TagName, TagQuality.Bad)
                Next
            End Try
        Else
            ' A span larger than the bulk limit is handed to the chunked path instead, which
            ' splits it by index range.
            Await ReadLintArrayInChunks(group, results, qualities, timing)
        End If

    End Function

    ''' <summary>
    ''' Split a large contiguous LintArray element range into chunks, respecting the library's
    ''' bulk read size limit. Dispatches parallel chunk reads via ReadLintArrayChunk.
    ''' </summary>
    Private Async Function ReadLintArrayInChunks(ByVal group As BulkGroup, ByVal results As ConcurrentDictionary(Of String, Object), ByVal qualities As ConcurrentDictionary(Of String, TagQuality), Optional ByVal timing As BulkReadTiming = Nothing) As Task

        Dim maxElements As Integer = _maxBulkReadSize
        ' Math.Max keeps parallelism at 1 or more, so the list capacity is valid and a wave is
        ' flushed after at least one task.
        Dim parallelism As Integer = Math.Max(1, _detectedLimits.MaxConcurrency)

        Dim runningTasks As New List(Of Task)(parallelism)

        ' Chunks advance by the bulk limit. For example, indices 0 to 249 with a limit of 100 give
        ' chunks 0-99, 100-199 and 200-249.
        For currentStart As Integer = group.MinIndex To group.MaxIndex Step maxElements

            ' The last chunk is clipped to MaxIndex so no read goes past the group's range.
            Dim chunkEnd As Integer = Math.Min(currentStart + maxElements - 1, group.MaxIndex)
            ' Only requests whose index falls inside this chunk are decoded from it; GetArrayIndex
            ' is evaluated for every tag in every chunk.
            Dim chunkTags As List(Of TagRequest) = group.Tags.Where(Function(t) GetArrayIndex(t.TagName) >= currentStart AndAlso GetArrayIndex(t.TagName) <= chunkEnd).ToList()

            ' A chunk with no requested elements is skipped, so no native read is issued for it.
            If chunkTags.Count > 0 Then
                runningTasks.Add(ReadLintArrayChunk(group.BaseName, currentStart, chunkEnd - currentStart + 1, chunkTags, results, qualities, timing))

                ' Once parallelism tasks are pending, the whole wave is awaited before more are
                ' started, which limits the reads outstanding from this call.
                If runningTasks.Count >= parallelism Then
                    Await Task.WhenAll(runningTasks)
                    runningTasks.Clear()
                End If
            End If

        Next

        ' Awaits the final, partly filled wave so the method finishes only after every chunk has
        ' written its results.
        If runningTasks.Count > 0 Then
            Await Task.WhenAll(runningTasks)
        End If

    End Function

    ''' <summary>
    ''' Read a contiguous chunk of LintArray elements with byte[]-safe cached tags (8 bytes per element).
    ''' </summary>
    Private Async Function ReadLintArrayChunk(ByVal baseName As String, ByVal startIndex As Integer, ByVal elementCount As Integer, ByVal chunkTags As List(Of TagRequest), ByVal results As ConcurrentDictionary(Of String, Object), ByVal qualities As ConcurrentDictionary(Of String, TagQuality), Optional ByVal timing As BulkReadTiming = Nothing) As Task

        ' Mirrors the IntArray chunk reader, but with LintArray tag strings and 8-byte elements.
        Dim chunkTagName As String = TagStringBuilder.BuildLintArrayTagString(_config, baseName, startIndex, elementCount)
        Try
            Dim cached As NativeTag = GetOrCreateCachedTag(chunkTagName)

            Dim nativeSw As Stopwatch = Stopwatch.StartNew()
            Dim chunkOk As Boolean = Await ReadBulkTagWithSemaphore(cached, _config.TransactionTimeout)
            nativeSw.Stop()
            If timing IsNot Nothing Then AddMs(timing.NativeReadMs, nativeSw)

            If chunkOk Then
                Dim decodeSw As Stopwatch = Stopwatch.StartNew()
                For Each req In chunkTags
                    ' For example, index 105 in a chunk starting at 100 decodes at byte offset
                    ' (105 - 100) * 8 = 40.
                    Dim elementOffsetBytes As Integer = (GetArrayIndex(req.TagName) - startIndex) * 8
                    Dim value As Long = cached.GetInt64FromOffset(elementOffsetBytes)
                    results.TryAdd(req.TagName, CObj(value))
                    qualities.TryAdd(req.TagName, TagQuality.Good)
                Next
                decodeSw.Stop()
                If timing IsNot Nothing Then AddMs(timing.DecodeMs, decodeSw)
            Else
                For Each req In chunkTags
                    results.TryAdd(req.TagName, Nothing)
                    qualities.TryAdd(req.TagName, TagQuality.Bad)
                Next
            End If
        Catch ex As Exception
            For Each req In chunkTags
                results.TryAdd(req.TagName, Nothing)
                qualities.TryAdd(req.TagName, TagQuality.Bad)
            Next
        End Try

    End Function

#End Region

End Class
