' Reads packed BOOL arrays and SINT arrays with one native read per chunk or group. Each requested
' tag's element is decoded from the returned buffer into concurrent result and quality
' dictionaries shared by the caller. Both paths follow the same order: build a tag string, fetch a
' cached native tag, read it under a semaphore with the configured transaction timeout, then
' decode each tag. When a timing object is passed, read time and decode time are recorded
' separately. A failed read or a thrown exception marks every tag of that chunk or group Bad with
' a Nothing value. The file also declares the delegates and events for diagnostic reporting.
Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.Text.RegularExpressions

Partial Public Class BulkReadEngine
    Implements IDisposable

#Region "Events"
    Public Delegate Sub InfoEventHandler(message As String)
    Public Delegate Sub ErrorEventHandler(message As String, ex As Exception)
    Public Delegate Sub WarningEventHandler(message As String)
    Public Delegate Sub DebugEventHandler(message As String)
    ''' <summary>
    ''' The handler carries the group type, a reason and the number of tags involved.
    ''' </summary>
    Public Delegate Sub CipBulkReadFailureEventHandler(groupType As String, reason As String, tagCount As Integer)
    Public Delegate Sub CipPartialTransferDetectedEventHandler(tagName As String, expectedBytes As Integer, actualBytes As Integer)
    Public Delegate Sub CipPerformanceDegradedEventHandler(efficiency As Double, recommendation As String)
    Public Delegate Sub PersistentTagFailureEventHandler(tagName As String, reason As String, failureCount As Integer)
    Public Delegate Sub CipServiceErrorDetectedEventHandler(errorCode As Integer, description As String, groupType As String, tagCount As Integer)

    ' Enhanced diagnostic events for logging system integration

    ' CIP-specific events for bulk read optimization and persistent failure detection
    Public Event CipBulkReadFailure As CipBulkReadFailureEventHandler
    ''' <summary>
    ''' Only three of the declared delegate types back an event declared here.
    ''' </summary>
    Public Event CipPerformanceDegraded As CipPerformanceDegradedEventHandler
    Public Event PersistentTagFailure As PersistentTagFailureEventHandler
#End Region

    Private Async Function ReadBoolArrayChunk(baseName As String, startIndex As Integer, elementCount As Integer, chunkTags As List(Of TagRequest), results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        ' BOOLs are packed 32 to a DINT, so this is the DINT that holds startIndex and serves as
        ' the base for all offsets; for example, startIndex 40 gives DINT 1.
        Dim startDint As Integer = startIndex \ 32
        Dim tagString As String = TagStringBuilder.BuildBoolArrayTagString(_config, baseName, startIndex, elementCount)
        Try
            Dim nativeTag As NativeTag = GetOrCreateCachedTag(tagString)
            Dim readWatch As Stopwatch = Stopwatch.StartNew()
            Dim success As Boolean = Await ReadBulkTagWithSemaphore(nativeTag, _config.TransactionTimeout)
            readWatch.Stop()
            If timing IsNot Nothing Then
                ' Only the native read is timed here; decode time goes into DecodeMs below.
                AddMs(timing.NativeReadMs, readWatch)
            End If
            If success Then
                Dim decodeWatch As Stopwatch = Stopwatch.StartNew()
                For Each tag As TagRequest In chunkTags
                    Dim index As Integer = GetArrayIndex(tag.TagName)
                    Try
                        ' Worked example: startIndex 40 and tag index 70 give 70\32 - 1 = 1, so
                        ' byteOffset is 4 and bitIndex is 70 Mod 32 = 6.
                        Dim dintOffset As Integer = index \ 32 - startDint
                        Dim bitIndex As Integer = index Mod 32
                        Dim byteOffset As Integer = dintOffset * 4
                        Dim dintValue As Integer = nativeTag.GetDINT(byteOffset)
                        Dim value As Boolean
                        ' Bit 31 is the sign bit of the signed DINT, so it is set exactly when the
                        ' value is negative.
                        If bitIndex = 31 Then
                            value = dintValue < 0
                        Else
                            value = (dintValue And (1 << bitIndex)) <> 0
                        End If
                        ' TryAdd keeps any entry already present for this tag name, so the first
                        ' result written for a name wins.
                        results.TryAdd(tag.TagName, value)
                        qualities.TryAdd(tag.TagName, TagQuality.Good)
                    Catch ex As Exception
                        ' A failure while decoding one tag marks only that tag Bad, and the loop
                        ' continues with the rest of the chunk.
                        results.TryAdd(tag.TagName, Nothing)
                        qualities.TryAdd(tag.TagName, TagQuality.Bad)
                    End Try
                Next
                decodeWatch.Stop()
                If timing IsNot Nothing Then
                    AddMs(timing.DecodeMs, decodeWatch)
                End If
            Else
                ' The native read reported failure, so no buffer is decoded and every tag in the
                ' chunk is marked Bad.
                For Each tag As TagRequest In chunkTags
                    results.TryAdd(tag.TagName, Nothing)
                    qualities.TryAdd(tag.TagName, TagQuality.Bad)
                Next
            End If
        Catch ex As Exception
            ' Covers exceptions from building or caching the tag and from the read itself; every
            ' chunk tag is marked Bad.
            For Each tag As TagRequest In chunkTags
                results.TryAdd(tag.TagName, Nothing)
                qualities.TryAdd(tag.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

    Private Async Function ReadSintArrayBulk(group As BulkGroup, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        ' The span is inclusive: MinIndex 5 and MaxIndex 9 give 5 elements. Spans larger than
        ' _maxBulkReadSize are handed to the chunked reader, and this method then returns.
        Dim elementCount As Integer = group.MaxIndex - group.MinIndex + 1
        If elementCount > _maxBulkReadSize Then
            Await ReadSintArrayInChunks(group, results, qualities, timing)
            Return
        End If
        Dim tagString As String = TagStringBuilder.BuildSintArrayTagString(_config, group.BaseName, group.MinIndex, elementCount)
        Try
            Dim nativeTag As NativeTag = GetOrCreateCachedTag(tagString)
            Dim readWatch As Stopwatch = Stopwatch.StartNew()
            Dim success As Boolean = Await ReadBulkTagWithSemaphore(nativeTag, _config.TransactionTimeout)
            readWatch.Stop()
            If timing IsNot Nothing Then
                AddMs(timing.NativeReadMs, readWatch)
            End If
            If success Then
                Dim decodeWatch As Stopwatch = Stopwatch.StartNew()
                For Each tag As TagRequest In group.Tags
                    ' Each SINT occupies one byte, so the offset is the index relative to
                    ' MinIndex; index 7 with MinIndex 5 reads byte 2. The value is read unsigned
                    ' and stored as a Byte.
                    Dim offset As Integer = (GetArrayIndex(tag.TagName) - group.MinIndex) * 1
                    ' A one-byte read stays inside the buffer, also at its last byte.
                    Dim value As Byte = nativeTag.GetUInt8(offset)
                    results.TryAdd(tag.TagName, value)
                    qualities.TryAdd(tag.TagName, TagQuality.Good)
                Next
                decodeWatch.Stop()
                If timing IsNot Nothing Then
                    AddMs(timing.DecodeMs, decodeWatch)
                End If
            Else
                ' A failed group read leaves every tag in the group Bad with no value.
                For Each tag As TagRequest In group.Tags
                    results.TryAdd(tag.TagName, Nothing)
                    qualities.TryAdd(tag.TagName, TagQuality.Bad)
                Next
            End If
        Catch ex As Exception
            ' Exceptions anywhere in the single-read path mark the whole group Bad.
            For Each tag As TagRequest In group.Tags
                results.TryAdd(tag.TagName, Nothing)
                qualities.TryAdd(tag.TagName, TagQuality.Bad)
            Next
        End Try
    End Function

End Class
