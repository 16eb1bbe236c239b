Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Threading.Tasks

Partial Public Class BulkReadEngine
    Implements IDisposable

#Region "UINT Array Bulk Read"

    Private Async Function ReadUintArrayInChunks(ByVal group As BulkGroup,
                                                  ByVal results As ConcurrentDictionary(Of String, Object),
                                                  ByVal qualities As ConcurrentDictionary(Of String, TagQuality),
                                                  Optional ByVal timing As BulkReadTiming = Nothing) As Task
        ' ============================================================
        ' ControlLogix UINT Array Chunk Path (Design Section 4.3 / 16):
        ' When the group exceeds _maxBulkReadSize, it is split into
        ' smaller chunks. Each chunk is executed concurrently, bounded
        ' by the detected concurrency limit. This mirrors the DINT array
        ' chunking pattern but with element size = 2 bytes (UINT).
        ' ============================================================
        Dim chunkSize = _maxBulkReadSize
        ' The floor of 1 keeps the list capacity non-negative and makes each batch hold at
        ' least one task, even if the detected limit is zero or negative.
        Dim maxConcurrent = Math.Max(1, _detectedLimits.MaxConcurrency)
        Dim allTasks As New List(Of Task)(maxConcurrent)

        ' Example: MinIndex 0, MaxIndex 249 and chunkSize 100 give chunks 0-99, 100-199 and
        ' 200-249. The last chunk requests only 50 elements.
        For startIdx = group.MinIndex To group.MaxIndex Step chunkSize
            Dim endIdx = Math.Min(startIdx + chunkSize - 1, group.MaxIndex)
            ' Each chunk receives only the tags whose index falls in its range, so concurrent
            ' chunks of one group write disjoint keys into the shared dictionaries.
            Dim chunkTags = group.Tags.Where(Function(t) GetArrayIndex(t.TagName) >= startIdx AndAlso GetArrayIndex(t.TagName) <= endIdx).ToList()
            ' A range with no requested tags, such as a gap in a sparse group, is not read at
            ' all.
            If chunkTags.Count = 0 Then Continue For

            ' An Async function runs until its first Await when called, so the chunk read is
            ' already under way here. WhenAll only limits how many are in flight.
            allTasks.Add(ReadUintArrayChunk(group.BaseName, startIdx, endIdx - startIdx + 1, chunkTags, results, qualities, timing))

            ' Chunks run in batches of maxConcurrent. The next batch starts only after every
            ' task in the current one finishes, so one slow chunk holds back the rest.
            If allTasks.Count >= maxConcurrent Then
                Await Task.WhenAll(allTasks)
                allTasks.Clear()
            End If
        Next

        ' This waits for the final batch, which can be smaller than maxConcurrent.
        If allTasks.Count > 0 Then
            Await Task.WhenAll(allTasks)
        End If
    End Function

    ''' <summary>Reads a single chunk of a UINT array with known start index and count.</summary>
    Private Async Function ReadUintArrayChunk(ByVal baseName As String,
                                               ByVal startIndex As Integer,
                                               ByVal elementCount As Integer,
                                               ByVal chunkTags As List(Of TagRequest),
                                               ByVal results As ConcurrentDictionary(Of String, Object),
                                               ByVal qualities As ConcurrentDictionary(Of String, TagQuality),
                                               Optional ByVal timing As BulkReadTiming = Nothing) As Task
        ' ============================================================
        ' ControlLogix UINT Array Chunk Read:
        ' Builds a program-scoped array tag name for the requested
        ' element sub-range and reads it as one bulk tag (2 bytes
        ' per element). Each element value is decoded as an unsigned
        ' 16-bit value at its offset in the returned data.
        '
        ' Unlike DINT arrays, UINT arrays do not require UDT layout
        ' detection (the values map 1:1 with the response data buffer).
        ' ============================================================
        Dim tagPath = TagStringBuilder.BuildUintArrayTagString(_config, baseName, startIndex, elementCount)

        Try
            ' Tag lookup is inside the Try, so a failure here also marks the whole chunk Bad
            ' instead of escaping.
            Dim tag = GetOrCreateCachedTag(tagPath)

            Dim swNative = Stopwatch.StartNew()
            Dim readOk = Await ReadBulkTagWithSemaphore(tag, _config.TransactionTimeout)
            swNative.Stop()

            ' Each concurrent chunk records its own stopwatch into the shared timing object.
            If timing IsNot Nothing Then
                AddMs(timing.NativeReadMs, swNative)
            End If

            If readOk Then
                ' Decode all requested elements from the returned buffer
                Dim swDecode = Stopwatch.StartNew()
                For Each tagReq In chunkTags
                    Dim idx = GetArrayIndex(tagReq.TagName)
                    ' The offset is relative to the chunk start, not to index 0. Example:
                    ' startIndex 100 and element 103 give offset (103 - 100) * 2 = 6.
                    Dim bufferOffset = (idx - startIndex) * 2
                    Dim value = tag.GetUInt16(bufferOffset)
                    ' TryAdd keeps the first entry for a name. A duplicate tag name in the
                    ' list, or a name already present in results, does not overwrite the
                    ' stored value.
                    results.TryAdd(tagReq.TagName, value)
                    qualities.TryAdd(tagReq.TagName, TagQuality.Good)
                Next
                swDecode.Stop()

                If timing IsNot Nothing Then
                    AddMs(timing.DecodeMs, swDecode)
                End If
            Else
                ' On a failed read, every requested tag still gets an entry, with a Nothing
                ' value and Bad quality, so callers never find a tag missing.
                For Each tagReq In chunkTags
                    results.TryAdd(tagReq.TagName, Nothing)
                    qualities.TryAdd(tagReq.TagName, TagQuality.Bad)
                Next
            End If
        Catch ex As Exception
            ' TryAdd keeps entries already written, so if the exception comes partway through
            ' decoding, tags already stored as Good stay Good. Only the rest are marked Bad.
            For Each tagReq In chunkTags
                results.TryAdd(tagReq.TagName, Nothing)
                qualities.TryAdd(tagReq.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

#End Region

#Region "UDINT Array Bulk Read"

    Private Async Function ReadUdintArrayBulk(ByVal group As BulkGroup,
                                               ByVal results As ConcurrentDictionary(Of String, Object),
                                               ByVal qualities As ConcurrentDictionary(Of String, TagQuality),
                                               Optional ByVal timing As BulkReadTiming = Nothing) As Task
        ' ============================================================
        ' ControlLogix UDINT Array Bulk Read Path (Design Section 4.3):
        ' Reads multiple consecutive array elements in one bulk
        ' request using the program-scoped array tag name
        ' (e.g., "Program:MainProgram.diArray1[0]"). Each element is
        ' decoded as an unsigned 32-bit value at its 4-byte offset in
        ' the returned data.
        '
        ' We acquire the transaction semaphore for the entire group read,
        ' decode all requested tags from the buffer, and do not trigger
        ' UDT layout detection for the group itself because the tag name
        ' already identifies the array element uniquely.
        ' ============================================================
        Dim requiredCount = group.MaxIndex - group.MinIndex + 1

        ' The decision depends on the index span, not on how many tags were requested. A
        ' sparse group with few tags can still be chunked.
        If requiredCount > _maxBulkReadSize Then
            Await ReadUdintArrayInChunks(group, results, qualities, timing)
            Return
        End If

        Dim tagPath = TagStringBuilder.BuildUdintArrayTagString(_config, group.BaseName, group.MinIndex, requiredCount)

        Try
            Dim tag = GetOrCreateCachedTag(tagPath)

            Dim swNative = Stopwatch.StartNew()
            Dim readOk = Await ReadBulkTagWithSemaphore(tag, _config.TransactionTimeout)
            swNative.Stop()

            If timing IsNot Nothing Then
                AddMs(timing.NativeReadMs, swNative)
            End If

            If readOk Then
                ' Decode all requested elements from the returned buffer
                Dim swDecode = Stopwatch.StartNew()
                For Each tagReq In group.Tags
                    Dim idx = GetArrayIndex(tagReq.TagName)
                    ' Offsets are 4 bytes per element from the group minimum. Example:
                    ' MinIndex 10 and element 13 give offset 12.
                    Dim bufferOffset = (idx - group.MinIndex) * 4
                    Dim value = tag.GetUInt32(bufferOffset)
                    results.TryAdd(tagReq.TagName, value)
                    qualities.TryAdd(tagReq.TagName, TagQuality.Good)
                Next
                swDecode.Stop()

                If timing IsNot Nothing Then
                    AddMs(timing.DecodeMs, swDecode)
                End If
            Else
                ' On a failed read, every tag in the group gets a Nothing value with Bad
                ' quality.
                For Each tagReq In group.Tags
                    results.TryAdd(tagReq.TagName, Nothing)
                    qualities.TryAdd(tagReq.TagName, TagQuality.Bad)
                Next
            End If
        Catch ex As Exception
            ' Tags already stored as Good before the exception keep their entries.
            For Each tagReq In group.Tags
                results.TryAdd(tagReq.TagName, Nothing)
                qualities.TryAdd(tagReq.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

    Private Async Function ReadUdintArrayInChunks(ByVal group As BulkGroup,
                                                   ByVal results As ConcurrentDictionary(Of String, Object),
                                                   ByVal qualities As ConcurrentDictionary(Of String, TagQuality),
                                                   Optional ByVal timing As BulkReadTiming = Nothing) As Task
        ' ============================================================
        ' ControlLogix UDINT Array Chunk Path (Design Section 4.3 / 16):
        ' When the group exceeds _maxBulkReadSize, it is split into
        ' smaller chunks. Each chunk is executed concurrently, bounded
        ' by the detected concurrency limit. This mirrors the DINT array
        ' chunking pattern but with element size = 4 bytes (UDINT).
        ' ============================================================
        Dim chunkSize = _maxBulkReadSize
        ' The floor of 1 keeps the capacity valid and allows at least one task per batch.
        Dim maxConcurrent = Math.Max(1, _detectedLimits.MaxConcurrency)
        Dim allTasks As New List(Of Task)(maxConcurrent)

        For startIdx = group.MinIndex To group.MaxIndex Step chunkSize
            Dim endIdx = Math.Min(startIdx + chunkSize - 1, group.MaxIndex)
            ' Each chunk receives only its own tags, so concurrent chunks write disjoint keys.
            Dim chunkTags = group.Tags.Where(Function(t) GetArrayIndex(t.TagName) >= startIdx AndAlso GetArrayIndex(t.TagName) <= endIdx).ToList()
            If chunkTags.Count = 0 Then Continue For

            allTasks.Add(ReadUdintArrayChunk(group.BaseName, startIdx, endIdx - startIdx + 1, chunkTags, results, qualities, timing))

            ' Batches run one after another. A batch waits for its slowest chunk before the
            ' next begins.
            If allTasks.Count >= maxConcurrent Then
                Await Task.WhenAll(allTasks)
                allTasks.Clear()
            End If
        Next

        If allTasks.Count > 0 Then
            Await Task.WhenAll(allTasks)
        End If
    End Function

    ''' <summary>Reads a single chunk of a UDINT array with known start index and count.</summary>
    Private Async Function ReadUdintArrayChunk(ByVal baseName As String,
                                                ByVal startIndex As Integer,
                                                ByVal elementCount As Integer,
                                                ByVal chunkTags As List(Of TagRequest),
                                                ByVal results As ConcurrentDictionary(Of String, Object),
                                                ByVal qualities As ConcurrentDictionary(Of String, TagQuality),
                                                Optional ByVal timing As BulkReadTiming = Nothing) As Task
        ' ============================================================
        ' ControlLogix UDINT Array Chunk Read:
        ' Builds a program-scoped array tag name for the requested
        ' element sub-range and reads it as one bulk tag (4 bytes
        ' per element). Each element value is decoded as an unsigned
        ' 32-bit value (UInteger), preserving the full range
        ' 0..4294967295 without sign extension.
        ' ============================================================
        Dim tagPath = TagStringBuilder.BuildUdintArrayTagString(_config, baseName, startIndex, elementCount)

        Try
            Dim tag = GetOrCreateCachedTag(tagPath)

            Dim swNative = Stopwatch.StartNew()
            Dim readOk = Await ReadBulkTagWithSemaphore(tag, _config.TransactionTimeout)
            swNative.Stop()

            If timing IsNot Nothing Then
                AddMs(timing.NativeReadMs, swNative)
            End If

            If readOk Then
                ' Decode all requested elements from the returned buffer
                Dim swDecode = Stopwatch.StartNew()
                For Each tagReq In chunkTags
                    Dim idx = GetArrayIndex(tagReq.TagName)
                    ' Example: startIndex 200 and element 205 give offset (205 - 200) * 4 =
                    ' 20.
                    Dim bufferOffset = (idx - startIndex) * 4
                    Dim value = tag.GetUInt32(bufferOffset)
                    results.TryAdd(tagReq.TagName, value)
                    qualities.TryAdd(tagReq.TagName, TagQuality.Good)
                Next
                swDecode.Stop()

                If timing IsNot Nothing Then
                    AddMs(timing.DecodeMs, swDecode)
                End If
            Else
                ' On a failed read, every tag in the chunk still gets a Bad entry.
                For Each tagReq In chunkTags
                    results.TryAdd(tagReq.TagName, Nothing)
                    qualities.TryAdd(tagReq.TagName, TagQuality.Bad)
                Next
            End If
        Catch ex As Exception
            ' Entries already written as Good are kept. Only the remaining tags become Bad.
            For Each tagReq In chunkTags
                results.TryAdd(tagReq.TagName, Nothing)
                qualities.TryAdd(tagReq.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

#End Region

End Class
