Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices

Partial Public Class BulkReadEngine

#Region "Word Array Bulk Read"

    ''' <summary>
    ''' Word arrays are read exactly as UINT arrays, so any change to the UINT reader also changes
    ''' word results. Results and qualities are filled by that reader, not here.
    ''' </summary>
    Private Async Function ReadWordArrayBulk(group As BulkGroup, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        ' UINTs use the same array read mechanism as USINTs/INTs
        Await ReadUintArrayBulk(group, results, qualities, timing)
    End Function


    ''' <summary>
    ''' Splitting is left wholly to the UINT reader, so a word array splits at the same boundaries
    ''' as a UINT array.
    ''' </summary>
    Private Async Function ReadWordArrayInChunks(group As BulkGroup, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        ' UINTs use the same chunking mechanism as USINTs/INTs
        Await ReadUintArrayInChunks(group, results, qualities, timing)
    End Function


    ''' <summary>
    ''' Arguments pass through unchanged and this layer adds no range checks, so the UINT chunk
    ''' reader's own rules apply.
    ''' </summary>
    Private Async Function ReadWordArrayChunk(baseName As String, startIndex As Integer, elementCount As Integer, chunkTags As List(Of TagRequest), results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        ' UINTs use the same chunk read mechanism as USINTs/INTs
        Await ReadUintArrayChunk(baseName, startIndex, elementCount, chunkTags, results, qualities, timing)
    End Function

#End Region

#Region "Double Word Array Bulk Read"


    ''' <summary>
    ''' When timing is Nothing, it is passed on as Nothing.
    ''' </summary>
    Private Async Function ReadDwordArrayBulk(group As BulkGroup, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        ' UDINTs use the same array read mechanism as DINTs
        Await ReadUdintArrayBulk(group, results, qualities, timing)
    End Function


    Private Async Function ReadDwordArrayInChunks(group As BulkGroup, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        ' UDINTs use the same chunking mechanism as DINTs
        Await ReadUdintArrayInChunks(group, results, qualities, timing)
    End Function


    ''' <summary>
    ''' This must keep the UDINT chunk reader's parameter order, since both take the same arguments.
    ''' </summary>
    Private Async Function ReadDwordArrayChunk(baseName As String, startIndex As Integer, elementCount As Integer, chunkTags As List(Of TagRequest), results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        ' UDINTs use the same chunk read mechanism as DINTs
        Await ReadUdintArrayChunk(baseName, startIndex, elementCount, chunkTags, results, qualities, timing)
    End Function

#End Region

#Region "LINT/ULINT/LWORD Array Bulk Read"


    ''' <summary>
    ''' LWORD arrays go only through the ULINT reader, never the LINT one, so they are read as ULINT
    ''' arrays.
    ''' </summary>
    Private Async Function ReadLwordArrayBulk(group As BulkGroup, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        ' LWORDs use the same array read mechanism as LINTs/ULINTs
        Await ReadUlintArrayBulk(group, results, qualities, timing)
    End Function


    Private Async Function ReadLwordArrayInChunks(group As BulkGroup, results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        ' LWORDs use the same chunking mechanism as LINTs/ULINTs
        Await ReadUlintArrayInChunks(group, results, qualities, timing)
    End Function


    Private Async Function ReadLwordArrayChunk(baseName As String, startIndex As Integer, elementCount As Integer, chunkTags As List(Of TagRequest), results As ConcurrentDictionary(Of String, Object), qualities As ConcurrentDictionary(Of String, TagQuality), Optional timing As BulkReadTiming = Nothing) As Task
        ' LWORDs use the same chunk read mechanism as LINTs/ULINTs
        Await ReadUlintArrayChunk(baseName, startIndex, elementCount, chunkTags, results, qualities, timing)
    End Function

#End Region

End Class
