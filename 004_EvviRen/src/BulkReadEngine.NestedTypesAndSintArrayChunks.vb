' Reads one array tag per group in bounded chunks: a group's index range is split into slices of
' at most _maxBulkReadSize elements, and the group's tags are read slice by slice. Chunk reads run
' in waves no larger than the detected concurrency limit, and each wave is awaited before the next
' starts. Each SINT chunk reads its buffer once and decodes one byte per requested tag. Results
' and qualities go into shared concurrent dictionaries, and optional timing totals build up across
' chunks. The nested types carry group data, timing totals, retry settings and per-type success
' statistics.
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Public Class BulkReadEngine
    Implements IDisposable

#Region "Events"
#End Region

#Region "Fields - Thread Safety"
#End Region

#Region "Cache Cleanup and Circuit Breaker"
    Shared ReadOnly _globalBooleanReadAttempts As Concurrent.ConcurrentDictionary(Of String, Integer)
    Shared ReadOnly _globalCircuitBreakerLock As Object
#End Region

#Region "BulkGroup Class"
    ''' <summary>
    ''' Holds one array's requests; MinIndex and MaxIndex set the index range the chunk loops walk.
    ''' </summary>
    Private Class BulkGroup
        Public Property GroupType As String
        Public Property BaseName As String
        Public Property Tags As List(Of TagRequest)
        Public Property MinIndex As Integer
        Public Property MaxIndex As Integer
    End Class

    ''' <summary>
    ''' Timing totals that all chunks of a read add into through AddMs; these are plain fields, not
    ''' properties, so they can be passed ByRef.
    ''' </summary>
    Private Class BulkReadTiming
        Public NativeReadMs As Long
        Public DecodeMs As Long
        Public GroupsCompleted As Integer
    End Class
#End Region

#Region "Bulk Read Configuration"

    Public Class RetryConfiguration
        Public Property MaxRetries As Integer = 3
        Public Property BaseDelayMs As Integer = 100
        Public Property MaxDelayMs As Integer = 2000
        Public Property FallbackChunkSize As Integer = 10
    End Class
#End Region

#Region "Connection Health Monitoring"

    ''' <summary>
    ''' Keeps per-group-type counts in separate dictionaries. A type that is never recorded reads as
    ''' zero.
    ''' </summary>
    Public Class ConnectionHealthMonitor
        ' Thread-safe statistics using ConcurrentDictionary
        Private ReadOnly _attempts As New Concurrent.ConcurrentDictionary(Of String, Integer)()
        Private ReadOnly _successes As New Concurrent.ConcurrentDictionary(Of String, Integer)()
        Private ReadOnly _failures As New Concurrent.ConcurrentDictionary(Of String, Integer)()

        Public Sub RecordAttempt(groupType As String)
            ' AddOrUpdate stores 1 on the first call for a key and adds one on later calls, so
            ' concurrent callers do not lose counts.
            _attempts.AddOrUpdate(groupType, 1, Function(k, v) v + 1)
        End Sub

        Public Sub RecordSuccess(groupType As String)
            _successes.AddOrUpdate(groupType, 1, Function(k, v) v + 1)
        End Sub

        Public Sub RecordFailure(groupType As String, ex As Exception)
            _failures.AddOrUpdate(groupType, 1, Function(k, v) v + 1)
        End Sub

        Public Function GetSuccessRate(groupType As String) As Double
            Dim attempts = _attempts.GetValueOrDefault(groupType, 0)
            ' With no attempts recorded the rate is 100, so a group type that is new is not
            ' treated as failing.
            If attempts = 0 Then Return 100.0

            Dim successes = _successes.GetValueOrDefault(groupType, 0)
            ' VB's / operator divides as Double, so 2 successes out of 3 attempts give about
            ' 66.67, not 0.
            Return (successes / attempts) * 100.0
        End Function
    End Class
#End Region

#Region "SINT Array Bulk Read"

    ''' <summary>
    ''' Read SINT[] array in chunks, respecting array bounds
    ''' </summary>
    Private Async Function ReadSintArrayInChunks(group As BulkGroup,
                                                     results As Concurrent.ConcurrentDictionary(Of String, Object),
                                                     qualities As Concurrent.ConcurrentDictionary(Of String, TagQuality),
                                                     Optional timing As BulkReadTiming = Nothing) As Task

        ' The concurrency limit is at least 1, so the wave size is never zero even when no limit
        ' was detected.
        Dim maxArraySize As Integer = _maxBulkReadSize
        Dim maxConcurrency As Integer = Math.Max(1, _detectedLimits.MaxConcurrency)
        Dim parallelChunks As New List(Of Task)(maxConcurrency)

        ' With MinIndex 0, MaxIndex 250 and a chunk size of 100, the chunks are 0-99, 100-199 and
        ' 200-250; Math.Min clips the last one to 51 elements.
        For currentChunkStart = group.MinIndex To group.MaxIndex Step maxArraySize
            Dim currentChunkEnd = Math.Min(currentChunkStart + maxArraySize - 1, group.MaxIndex)

            ' Each chunk scans every tag in the group and keeps those whose index falls inside it.
            Dim chunkTags = group.Tags.Where(
            Function(t) GetArrayIndex(t.TagName) >= currentChunkStart AndAlso
                            GetArrayIndex(t.TagName) <= currentChunkEnd
        ).ToList()

            ' A range with no requested tags is skipped, so gaps in sparse arrays cost no read.
            If chunkTags.Count > 0 Then
                parallelChunks.Add(ReadSintArrayChunk(
                    group.BaseName, currentChunkStart,
                    currentChunkEnd - currentChunkStart + 1,
                    chunkTags, results, qualities, timing))

                ' With a limit of 2, the first two chunks above are awaited together before the
                ' third one starts.
                If parallelChunks.Count >= maxConcurrency Then
                    Await Task.WhenAll(parallelChunks)
                    parallelChunks.Clear()
                End If
            End If
        Next

        ' Waits for the last wave, which can be smaller than the limit.
        If parallelChunks.Count > 0 Then
            Await Task.WhenAll(parallelChunks)
        End If
    End Function

    ''' <summary>
    ''' Read a chunk of SINT[] array
    ''' </summary>
    Private Async Function ReadSintArrayChunk(baseName As String,
                                                  startIndex As Integer,
                                                  elementCount As Integer,
                                                  chunkTags As List(Of TagRequest),
                                                  results As Concurrent.ConcurrentDictionary(Of String, Object),
                                                  qualities As Concurrent.ConcurrentDictionary(Of String, TagQuality),
                                                  Optional timing As BulkReadTiming = Nothing) As Task

        ' The tag string covers the whole chunk, startIndex through startIndex + elementCount - 1,
        ' so one native read serves every tag in it.
        Dim tagString As String = TagStringBuilder.BuildSintArrayTagString(
        _config, baseName, startIndex, elementCount)

        Try
            ' The tag handle comes from a cache keyed by this string, so repeated reads of the
            ' same chunk reuse it.
            Dim readTag As NativeTag = GetOrCreateCachedTag(tagString)
            Dim readSw As Stopwatch = Stopwatch.StartNew()
            Dim readSuccess As Boolean = Await ReadBulkTagWithSemaphore(readTag, _config.TransactionTimeout)
            readSw.Stop()
            If timing IsNot Nothing Then AddMs(timing.NativeReadMs, readSw)

            If readSuccess Then
                Dim decodeSw As Stopwatch = Stopwatch.StartNew()
                For Each chunkTag In chunkTags
                    ' SINT elements are one byte each, so a tag's byte offset is its index minus
                    ' the chunk start; index 105 in a chunk that starts at 100 reads byte 5.
                    Dim elementIndex = (GetArrayIndex(chunkTag.TagName) - startIndex) * 1
                    ' A one-byte read stays inside the buffer, also at its last byte. Values come
                    ' out as 0-255, and a stored -1 reads as 255.
                    Dim value As Byte = readTag.GetUInt8(elementIndex)
                    ' TryAdd keeps the first value stored for a name, so a tag already present in
                    ' results is not overwritten.
                    results.TryAdd(chunkTag.TagName, value)
                    qualities.TryAdd(chunkTag.TagName, TagQuality.Good)
                Next
                decodeSw.Stop()
                If timing IsNot Nothing Then AddMs(timing.DecodeMs, decodeSw)
            Else
                ' A failed read marks every tag in the chunk Bad with a Nothing value, so each
                ' requested tag still gets an entry.
                For Each chunkTag In chunkTags
                    results.TryAdd(chunkTag.TagName, Nothing)
                    qualities.TryAdd(chunkTag.TagName, TagQuality.Bad)
                Next
            End If

        Catch
            ' Any exception, including one from creating or reading the tag, gives the same Bad
            ' result for the whole chunk instead of being passed to the caller.
            For Each chunkTag In chunkTags
                results.TryAdd(chunkTag.TagName, Nothing)
                qualities.TryAdd(chunkTag.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

#End Region

#Region "INT Array Bulk Read"

    ''' <summary>
    ''' Read INT[] array in chunks, respecting array bounds
    ''' </summary>
    Private Async Function ReadIntArrayInChunks(group As BulkGroup,
                                                    results As Concurrent.ConcurrentDictionary(Of String, Object),
                                                    qualities As Concurrent.ConcurrentDictionary(Of String, TagQuality),
                                                    Optional timing As BulkReadTiming = Nothing) As Task

        Dim maxArraySize As Integer = _maxBulkReadSize
        Dim maxConcurrency As Integer = Math.Max(1, _detectedLimits.MaxConcurrency)
        Dim parallelChunks As New List(Of Task)(maxConcurrency)

        ' Uses the same chunking and wave scheme as the SINT path, but each chunk is handed to
        ' ReadIntArrayChunk.
        For currentChunkStart = group.MinIndex To group.MaxIndex Step maxArraySize
            Dim currentChunkEnd = Math.Min(currentChunkStart + maxArraySize - 1, group.MaxIndex)

            Dim chunkTags = group.Tags.Where(
            Function(t) GetArrayIndex(t.TagName) >= currentChunkStart AndAlso
                            GetArrayIndex(t.TagName) <= currentChunkEnd
        ).ToList()

            If chunkTags.Count > 0 Then
                parallelChunks.Add(ReadIntArrayChunk(
                    group.BaseName, currentChunkStart,
                    currentChunkEnd - currentChunkStart + 1,
                    chunkTags, results, qualities, timing))

                If parallelChunks.Count >= maxConcurrency Then
                    Await Task.WhenAll(parallelChunks)
                    parallelChunks.Clear()
                End If
            End If
        Next

        ' Awaits the last partial wave, so the method finishes only when every chunk task has
        ' completed.
        If parallelChunks.Count > 0 Then
            Await Task.WhenAll(parallelChunks)
        End If
    End Function

#End Region

End Class
