Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' Construction, state and shared helpers of BulkReadEngine: the connection settings, the limits
''' detected for the controller family, the cache of native tags (one handle per tag string), the
''' per-tag failure counters and the decoding of a read buffer into a typed value.
''' </summary>
Partial Public Class BulkReadEngine

    Private ReadOnly _config As PlcConnectionConfig
    ''' <summary>Limits of the detected controller family; set by ApplyDetectedLimits.</summary>
    Private _detectedLimits As BulkSizeLimits
    ''' <summary>Channel-wide semaphore handed in by the polling group; Nothing leaves bulk reads unserialised.</summary>
    Private _channelSemaphore As SemaphoreSlim
    Private _isConnectionHealthy As Boolean = True
    Private ReadOnly _tagCache As New ConcurrentDictionary(Of String, NativeTag)(StringComparer.Ordinal)
    Private ReadOnly _tagFailureCounts As New ConcurrentDictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _cipErrorTags As New ConcurrentBag(Of String)()
    ''' <summary>Longest wait for the first limits before a read goes on with the startup limits.</summary>
    Private Const LimitsWaitMs As Integer = 5000

    Shared ReadOnly _globalFailedBooleanArrays As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Shared Sub New()
        _globalBooleanReadAttempts = New ConcurrentDictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        _globalCircuitBreakerLock = New Object()
    End Sub

    Public Sub New(config As PlcConnectionConfig)
        _config = config
        _cipAnalyzer = New CipErrorAnalyzer()
        _performanceTracker = New CipPerformanceTracker()
        AddHandler _performanceTracker.PerformanceDegraded, Sub(efficiency, reason) RaiseEvent CipPerformanceDegraded(efficiency, reason)
        _cipMonitoringLock = New Object()
        _limitsReadyEvent = New ManualResetEventSlim(False)
        _detectedLimits = BulkSizeLimits.GetOptimizedLimits(ControlLogixFamily.Unknown)
        _maxBulkReadSize = 100
        _gapDetectionEnabled = True
        _maxGapThreshold = 5
        _minChunkSize = 3
    End Sub

    ''' <summary>
    ''' Takes the limits for the detected controller family and releases reads waiting for them.
    ''' </summary>
    Public Sub ApplyDetectedLimits(limits As BulkSizeLimits)
        If limits Is Nothing Then Return
        _detectedLimits = limits
        _limitsReadyEvent.Set()
        RaiseEvent Debug($"Applied limits: family={limits.ModelFamily} concurrency={limits.MaxConcurrency}")
    End Sub

    ''' <summary>Semaphore shared by all polling groups of one channel.</summary>
    Friend Sub SetChannelSemaphore(semaphore As SemaphoreSlim)
        _channelSemaphore = semaphore
    End Sub

    Private Sub WaitForLimitsReady()
        If Not _limitsReadyEvent.Wait(LimitsWaitMs) Then
            RaiseEvent Warning($"No detected limits after {LimitsWaitMs}ms - using startup limits")
        End If
    End Sub

    ''' <summary>Adds a stopwatch's elapsed milliseconds to a shared timing counter.</summary>
    Private Shared Sub AddMs(ByRef target As Long, sw As Stopwatch)
        Interlocked.Add(target, sw.ElapsedMilliseconds)
    End Sub

    ''' <summary>
    ''' First index inside the brackets of a tag name: "Arr[12]" and "Arr[12].ACC" give 12, "A[5,7]"
    ''' gives 5. A name without a readable index gives 0.
    ''' </summary>
    Private Shared Function GetArrayIndex(tagName As String) As Integer
        If String.IsNullOrEmpty(tagName) Then Return 0
        Dim open = tagName.IndexOf("["c)
        If open < 0 Then Return 0
        Dim close = tagName.IndexOfAny({"]"c, ","c}, open + 1)
        If close < 0 Then Return 0
        Dim index As Integer
        Return If(Integer.TryParse(tagName.Substring(open + 1, close - open - 1).Trim(), index) AndAlso index >= 0, index, 0)
    End Function

    ''' <summary>
    ''' One native tag per tag string, created on first use and kept until Dispose. A creation
    ''' failure throws and nothing is cached.
    ''' </summary>
    Private Function GetOrCreateCachedTag(tagString As String) As NativeTag
        Dim tag As NativeTag = Nothing
        If _tagCache.TryGetValue(tagString, tag) Then Return tag
        Dim created As New NativeTag(tagString, _config.ConnectionTimeout, True)
        Dim stored = _tagCache.GetOrAdd(tagString, created)
        ' Another read created the same tag at the same time: keep theirs, release ours.
        If stored IsNot created Then created.Dispose()
        Return stored
    End Function

    Private Sub DisposeTagCache()
        For Each kvp In _tagCache
            Try
                kvp.Value.Dispose()
            Catch
            End Try
        Next
        _tagCache.Clear()
    End Sub

    ''' <summary>Counts consecutive failures of a tag and returns the new count.</summary>
    Private Function TrackTagFailure(tagName As String, reason As String) As Integer
        Dim count = _tagFailureCounts.AddOrUpdate(tagName, 1, Function(k, c) c + 1)
        RaiseEvent Debug($"Tag {tagName} failure #{count}: {reason}")
        Return count
    End Function

    Private Sub ResetTagFailureCount(tagName As String)
        _tagFailureCounts.TryRemove(tagName, Nothing)
    End Sub

    ''' <summary>
    ''' Decodes the value of a tag from a read buffer at a byte offset, by the tag's data type.
    ''' BOOL elements above index 31 are read as a bit of their packed DINT.
    ''' </summary>
    Private Function GetValueFromTag(nativeTag As NativeTag, tag As TagRequest, offset As Integer) As Object
        Select Case tag.DataType
            Case PlcDataType.BOOL
                If IsArrayTag(tag.TagName) Then Return nativeTag.GetBOOL(offset, GetArrayIndex(tag.TagName), tag.TagName)
                Return nativeTag.GetBOOL(offset)
            Case PlcDataType.SINT
                Return LibPlcTagMethods.plc_tag_get_int8(nativeTag.Handle, offset)
            Case PlcDataType.INT
                Return nativeTag.GetInt16FromOffset(offset)
            Case PlcDataType.DINT
                Return nativeTag.GetDINT(offset)
            Case PlcDataType.LINT
                Return nativeTag.GetInt64FromOffset(offset)
            Case PlcDataType.USINT, PlcDataType.Byte_Type
                Return nativeTag.GetUInt8(offset)
            Case PlcDataType.UINT, PlcDataType.WORD
                Return nativeTag.GetUInt16(offset)
            Case PlcDataType.UDINT, PlcDataType.DWORD
                Return nativeTag.GetUInt32(offset)
            Case PlcDataType.ULINT, PlcDataType.LWORD
                Return nativeTag.GetUInt64(offset)
            Case PlcDataType.REAL
                Return nativeTag.GetREAL(offset)
            Case PlcDataType.LREAL
                Return nativeTag.GetDouble(offset)
            Case PlcDataType.STR
                Return If(_config.ProcessorType = ProcessorType.MICRO800, nativeTag.GetMicro800STRING(offset), nativeTag.GetSTRING(offset))
            Case Else
                Return nativeTag.GetDINT(offset)
        End Select
    End Function

End Class
