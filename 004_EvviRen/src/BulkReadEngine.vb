Option Strict On
Option Explicit On

Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Text

Partial Public Class BulkReadEngine
    Implements IDisposable

#Region "Events"

    Public Event Info As InfoEventHandler
    Public Event Warning As WarningEventHandler
    Public Event [Error] As ErrorEventHandler
    Public Event Debug As DebugEventHandler
    ''' <summary>Critical CIP protocol error detected (e.g., 0x52 service error)</summary>
    Public Event CipServiceErrorDetected As CipServiceErrorDetectedEventHandler

    ''' <summary>CIP partial transfer detected indicating fragmentation</summary>
    Public Event CipPartialTransferDetected As CipPartialTransferDetectedEventHandler

#End Region

    'CIP monitoring and analysis components
    Private _cipAnalyzer As CipErrorAnalyzer
    Private _performanceTracker As CipPerformanceTracker
    Private ReadOnly _cipMonitoringLock As Object
    Private _cipErrorReportTimer As Timer
    Private ReadOnly _limitsReadyEvent As ManualResetEventSlim
    ''' <summary>
    ''' Set through SetBulkReadSizeLimit, which only accepts values from 10 to 500.
    ''' </summary>
    Private _maxBulkReadSize As Integer
    Private _disposed As Boolean
    Private _gapDetectionEnabled As Boolean
    ''' <summary>
    ''' Largest number of missing indices tolerated between neighbouring requested elements
    ''' before a chunk is split.
    ''' </summary>
    Private _maxGapThreshold As Integer
    ''' <summary>
    ''' Chunks with fewer tags than this are not emitted as bulk groups.
    ''' </summary>
    Private _minChunkSize As Integer

    ''' <summary>
    ''' Set configuration options for bulk read size limit (resolved from DriverOptions.BulkReadSizeLimit)
    ''' This preserves user-configured limits while still allowing CIP analysis
    ''' </summary>
    Public Sub SetBulkReadSizeLimit(maxSize As Integer)
        ' The range is inclusive, so 10 and 500 are accepted. Out-of-range values such as 600
        ' or 0 leave the previous limit unchanged and raise a warning.
        If maxSize >= 10 AndAlso maxSize <= 500 Then
            _maxBulkReadSize = maxSize
            RaiseEvent Info($"Bulk read size limit set to {_maxBulkReadSize} elements")
        Else
            RaiseEvent Warning($"Invalid bulk read size {maxSize}. Must be between 10 and 500. Keeping current: {_maxBulkReadSize}")
        End If
    End Sub

    ''' <summary>
    ''' Get the current maximum bulk read size limit
    ''' Used by diagnostic methods to report the actual limit being used
    ''' </summary>
    Public ReadOnly Property MaxBulkReadSize As Integer
        Get
            Return _maxBulkReadSize
        End Get
    End Property

    ''' <summary>
    ''' Get real-time CIP protocol monitoring statistics
    ''' Provides insight into protocol health and optimization opportunities
    ''' </summary>
    Public Function GetRealTimeCipStats() As CipRealTimeStats
        ' Any failure raises Error and returns a default stats object instead of throwing to
        ' the caller.
        Try
            Return New CipRealTimeStats With {
            .ServiceErrors = _cipAnalyzer.ServiceErrorCount,
            .PartialTransfers = _cipAnalyzer.PartialTransferCount,
            .BulkReadFailures = _cipAnalyzer.BulkReadFailureCount,
            .CommunicationEfficiency = _performanceTracker.CurrentEfficiency,
            .LastErrorTime = _cipAnalyzer.LastErrorTime,
            .ProblematicBooleanArrays = _cipAnalyzer.GetProblematicBooleanArrays(),
            .RecommendedMaxSizes = _cipAnalyzer.GetRecommendedMaxSizes()
        }
        Catch ex As Exception
            RaiseEvent [Error]($"Error getting real-time CIP stats: {ex.Message}", ex)
            Return New CipRealTimeStats()
        End Try
    End Function



#Region "CIP Error Pattern Analysis"

    ''' <summary>
    ''' Analyze CIP errors and record them for pattern analysis
    ''' This replaces the legacy CIP error handling with comprehensive monitoring
    ''' </summary>
    ''' <param name="ex">The exception to analyze</param>
    ''' <param name="tagCount">Number of tags in the failed operation</param>
    ''' <param name="operationTimeMs">Operation duration in milliseconds</param>
    Private Sub AnalyzeCipError(ex As Exception, tagCount As Integer, operationTimeMs As Double)
        ' Recording and the pattern check run under one lock, so concurrent callers of this
        ' method are handled one at a time.
        SyncLock _cipMonitoringLock
            ' Classification goes by case-sensitive substrings of the message, and the first
            ' match wins. A message holding both "0x52" and "timeout" is recorded only as a
            ' service error. Exceptions thrown while recording are swallowed, so analysis
            ' never interrupts the caller.
            Try
                ' Primary focus: CIP 0x52 service errors
                If ex.Message.Contains("0x52") OrElse ex.Message.Contains("service error") Then
                    RaiseEvent CipServiceErrorDetected(&H52, ex.Message, "BULK_OPERATION", tagCount)
                    _cipAnalyzer.RecordCriticalServiceError(tagCount, operationTimeMs)
                    RaiseEvent Warning($"CIP SERVICE ERROR 0x52 detected - {ex.Message}")

                    ' Log specific analysis for large request sizes
                    If tagCount > 200 Then
                        ' Strictly above 200, so a failing request of exactly 200 tags gets no
                        ' chunking hint.
                        RaiseEvent Warning($"CIP ANALYSIS: 0x52 error with {tagCount} tags suggests request too large - recommend chunking")
                    End If
                ElseIf ex.Message.Contains("partial") OrElse ex.Message.Contains("fragment") Then
                    ' The second argument is tagCount times four, e.g. 50 tags give 200. The
                    ' third argument is always 0.
                    RaiseEvent CipPartialTransferDetected("BULK_OPERATION", tagCount * 4, 0)
                    _cipAnalyzer.RecordPartialTransferError(tagCount, operationTimeMs)
                ElseIf ex.Message.Contains("timeout") Then
                    _cipAnalyzer.RecordTimeoutError(tagCount, operationTimeMs)
                    RaiseEvent Warning($"CIP ANALYSIS: Timeout with {tagCount} tags - network or PLC overload")
                Else
                    ' Generic CIP error recording
                    _cipAnalyzer.RecordGenericError(ex.Message, tagCount)
                End If

                ' Check for critical error patterns that need immediate action
                CheckForCriticalCipPatterns()

            Catch analysisEx As Exception
                ' Don't let analysis errors disrupt normal operation
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Enhanced group-specific error analysis with CIP monitoring
    ''' </summary>
    ''' <param name="ex">Exception from group operation</param>
    ''' <param name="group">The group that failed</param>
    ''' <param name="groupTimeMs">Group operation time</param>
    Private Sub AnalyzeGroupCipError(ex As Exception, group As BulkGroup, groupTimeMs As Double)
        ' Failures here are swallowed so analysis never surfaces to the caller.
        Try
            ' Record group-specific failure
            _cipAnalyzer.RecordGroupFailure(group.GroupType, group.Tags.Count, groupTimeMs, ex.Message)

            ' Special analysis for different array types
            Select Case group.GroupType
                ' These strings must match the values produced by DetermineGroupType and the
                ' "INDIVIDUAL" group built in CreateOptimizedBulkGroups. Any other type is
                ' only recorded.
                Case "BOOLS"
                    If ex.Message.Contains("0x52") Then
                        RaiseEvent Warning($"CIP ANALYSIS: Boolean array {group.BaseName} causing 0x52 errors - consider disabling bulk reads")
                        _cipAnalyzer.MarkBooleanArrayProblematic(group.BaseName)
                    End If
                Case "DINTS", "REALS"
                    ' Both conditions are needed. A 0x52 error on 150 or fewer elements is
                    ' recorded but raises no warning.
                    If group.Tags.Count > 150 AndAlso ex.Message.Contains("0x52") Then
                        RaiseEvent Warning($"CIP ANALYSIS: Large {group.GroupType} array ({group.Tags.Count}) causing 0x52 - split recommended")
                    End If
                Case "INDIVIDUAL"
                    If group.Tags.Count > 50 Then
                        RaiseEvent Warning($"CIP ANALYSIS: Large individual group ({group.Tags.Count}) may need chunking")
                    End If
            End Select

        Catch analysisEx As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Check for critical CIP error patterns requiring immediate action
    ''' </summary>
    Private Sub CheckForCriticalCipPatterns()
        Try
            ' Reached from AnalyzeCipError while _cipMonitoringLock is held. Pattern types not
            ' listed below are ignored, and any exception is swallowed.
            Dim patterns = _cipAnalyzer.AnalyzeErrorPatterns()
            For Each pattern In patterns
                Select Case pattern.PatternType
                    Case "FREQUENT_SERVICE_ERRORS"
                        RaiseEvent Warning($"CRITICAL CIP PATTERN: Frequent 0x52 service errors ({pattern.Count} in last {pattern.TimeSpanMinutes} minutes)")
                    Case "BOOLEAN_ARRAY_FAILURES"
                        RaiseEvent Warning($"CRITICAL CIP PATTERN: Boolean arrays consistently failing - disable bulk?")
                    Case "LARGE_REQUEST_FAILURES"
                        RaiseEvent Warning($"CRITICAL CIP PATTERN: Large requests failing - reduce bulk sizes")
                    Case "PARTIAL_TRANSFER_SPIKE"
                        RaiseEvent Warning($"CRITICAL CIP PATTERN: Partial transfer spike - fragmentation issues")
                End Select
            Next
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Optimized Bulk Group Creation"

    ''' <summary>
    ''' Create optimized bulk groups using best-practice pattern-based categorization
    ''' All logic centralized in TagPatternAnalyzer for consistency and performance
    ''' Now includes intelligent gap detection for sparse arrays
    ''' </summary>
    Private Function CreateOptimizedBulkGroups(allTags As List(Of TagRequest)) As List(Of BulkGroup)
        Dim groups As New List(Of BulkGroup)

        Try
            ' UDT REMOVAL: Bypass all UDT grouping logic to prevent READ FIC failures
            Dim bypassUdtGrouping As Boolean = True

            Dim udtResult As UdtGroupingResult = TagPatternAnalyzer.GroupByUdtBase(allTags)
            ' Case-insensitive, so names differing only in letter case count as the same tag.
            ' With the bypass set, this stays empty and remainingTags holds every tag.
            Dim udtTagsUsed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            If Not bypassUdtGrouping AndAlso udtResult.UdtStructureGroups.Count > 0 Then
                RaiseEvent Info($"📊 UDT Analysis: {udtResult.UdtStructureGroups.Count} structure groups")

                For Each udtGroup In udtResult.UdtStructureGroups
                    Dim structureGroup As New BulkGroup With {
                        .GroupType = "UDT_STRUCTURE",
                        .BaseName = udtGroup.Key,
                        .Tags = udtGroup.Value,
                        .MinIndex = 0,
                        .MaxIndex = 0
                    }
                    groups.Add(structureGroup)

                    ' Mark all UDT member tags as processed
                    For Each udtTag In udtGroup.Value
                        udtTagsUsed.Add(udtTag.TagName)
                    Next
                Next
            End If

            ' Exclude tags already covered by UDT structure groups
            Dim remainingTags As List(Of TagRequest) = allTags.Where(Function(t) Not udtTagsUsed.Contains(t.TagName)).ToList()

            ' Group array tags by base array name
            ' UNFILTERED: groups are not limited by size here; downstream logic handles size limits
            Dim arrayGroups As Dictionary(Of String, List(Of TagRequest)) = GroupTagsByArrayPatternUnfiltered(remainingTags)

            ' Create bulk groups for arrays with intelligent gap detection
            Dim arrayTagsUsed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' Arrays with fewer than 3 requested elements get no bulk group here. They are
            ' collected further down and read individually.
            For Each kvp In arrayGroups.Where(Function(g) g.Value.Count >= 3) ' Minimum threshold for efficiency
                ' Apply gap detection for intelligent splitting
                Dim arrayGroups_split As List(Of BulkGroup)
                If _gapDetectionEnabled Then
                    arrayGroups_split = SplitArrayGroupByGaps(kvp.Value, kvp.Key)
                Else
                    ' Without gap detection the array becomes one group spanning its lowest to
                    ' highest requested index.
                    arrayGroups_split = CreateSingleBulkGroup(kvp.Value, kvp.Key)
                End If

                groups.AddRange(arrayGroups_split)

                ' Mark the tags placed in bulk groups as processed
                For Each tag In arrayGroups_split.SelectMany(Function(g) g.Tags)
                    arrayTagsUsed.Add(tag.TagName)
                Next
            Next

            ' Add individual groups for remaining tags
            Dim individualTags As New List(Of TagRequest)

            ' With the bypass set, this always takes the Else branch. Every tag lacking either
            ' bracket goes to the INDIVIDUAL group.
            If Not bypassUdtGrouping AndAlso udtResult.UdtStructureGroups.Count > 0 Then
                ' UDT groups were created: the remaining individual/atomic tags are read individually
                individualTags.AddRange(udtResult.IndividualTags)
            Else
                ' No UDT groups: all non-array tags are read individually
                individualTags.AddRange(remainingTags.Where(Function(t) Not IsArrayTag(t.TagName)))
            End If

            ' Array groups too small for a bulk read are routed to individual reads
            Dim nonContiguousArrayTags As List(Of TagRequest) = arrayGroups _
                .Where(Function(kvp) kvp.Value.Count < 3) _
                .SelectMany(Function(kvp) kvp.Value) _
                .Where(Function(t) Not udtTagsUsed.Contains(t.TagName)) _
                .ToList()

            If nonContiguousArrayTags.Count > 0 Then
                individualTags.AddRange(nonContiguousArrayTags)
                RaiseEvent Info($"🔧 Routing {nonContiguousArrayTags.Count} non-contiguous array tags to INDIVIDUAL reads")
            End If

            ' Array tags left out of every bulk chunk are routed to individual reads
            individualTags.AddRange(arrayGroups _
                .Where(Function(kvp) kvp.Value.Count >= 3) _
                .SelectMany(Function(kvp) kvp.Value) _
                .Where(Function(t) Not arrayTagsUsed.Contains(t.TagName)))

            ' All leftover tags share one INDIVIDUAL group. It is added only when non-empty,
            ' so an empty tag list yields an empty group list.
            If individualTags.Count > 0 Then
                groups.Add(New BulkGroup With {
                    .GroupType = "INDIVIDUAL",
                    .BaseName = "Individual",
                    .Tags = individualTags,
                    .MinIndex = 0,
                    .MaxIndex = 0
                })
            End If

        Catch ex As Exception
            ' The fallback replaces any groups already built, so a failure part way through
            ' never mixes partial bulk groups with the fallback.
            RaiseEvent [Error]($"Error creating bulk groups: {ex.Message}", ex)
            ' Fallback: all tags as individual groups
            groups = {
                New BulkGroup With {
                    .GroupType = "INDIVIDUAL",
                    .BaseName = "Individual",
                    .Tags = allTags,
                    .MinIndex = 0,
                    .MaxIndex = 0
                }
            }.ToList()
        End Try

        Return groups
    End Function

    ''' <summary>
    ''' Split an array bulk group based on gap detection to avoid wasteful reads
    ''' </summary>
    ''' <param name="tags">Array tags to analyze for gaps</param>
    ''' <param name="baseName">Base name of the array (e.g., "Program.Array")</param>
    ''' <returns>List of BulkGroup objects, split by detected gaps</returns>
    Private Function SplitArrayGroupByGaps(tags As List(Of TagRequest), baseName As String) As List(Of BulkGroup)
        Dim splitGroups As New List(Of BulkGroup)

        Try
            ' Sort tags by their array indices
            Dim sortedTags = tags.OrderBy(Function(t) GetArrayIndex(t.TagName)).ToList()

            Dim currentGroup As New List(Of TagRequest)
            ' -1 means no tag has been seen yet. The check below relies on array indices being
            ' zero or greater.
            Dim previousIndex As Integer = -1
            Dim chunkCount As Integer = 0
            Dim gapCount As Integer = 0

            For Each tag In sortedTags
                Dim currentIndex As Integer = GetArrayIndex(tag.TagName)

                ' Check for gap between consecutive indices
                If previousIndex >= 0 Then
                    ' Number of indices missing between neighbours. For example, previous [3]
                    ' and current [10] give 10 - 3 - 1 = 6. Adjacent indices give 0 and a
                    ' repeated index gives -1, so neither ever causes a split.
                    Dim gapSize As Integer = currentIndex - previousIndex - 1

                    ' The split is strict. With a threshold of 5, a gap of 5 stays in one
                    ' chunk, and only a gap of 6 or more starts a new one.
                    If gapSize > _maxGapThreshold Then
                        ' Gap detected - finish current group if it meets minimum size
                        If currentGroup.Count >= _minChunkSize Then
                            ' The list is handed to the group as it is. A new list is started
                            ' afterwards instead of clearing this one, so the group keeps its
                            ' tags.
                            splitGroups.Add(CreateBulkGroupFromTags(currentGroup, baseName))
                            chunkCount += 1
                            RaiseEvent Debug($"Gap detection: Split at gap={gapSize} between [{previousIndex}] and [{currentIndex}] in {baseName}")
                        Else
                            RaiseEvent Debug($"Gap detection: Chunk too small ({currentGroup.Count}), routing to individual reads")
                        End If

                        ' Start new group
                        currentGroup = New List(Of TagRequest)
                        ' Counts every split point, including those whose chunk was too small
                        ' to become a group.
                        gapCount += 1
                    End If
                End If

                ' Add tag to current group
                currentGroup.Add(tag)
                previousIndex = currentIndex
            Next

            ' Add final group if it meets minimum size
            If currentGroup.Count >= _minChunkSize Then
                splitGroups.Add(CreateBulkGroupFromTags(currentGroup, baseName))
                chunkCount += 1
            End If

            ' Log results if gaps were found
            If gapCount > 0 Then
                ' Since sortedTags is ordered, these are its last and first indices.
                Dim totalIndices As Integer = sortedTags.Max(Function(t) GetArrayIndex(t.TagName)) - sortedTags.Min(Function(t) GetArrayIndex(t.TagName)) + 1
                Dim individualTagCount As Integer = sortedTags.Count
                ' Span of indices minus the number of requested tags. For example, requested
                ' [0],[1],[2],[8],[9] span 10 indices for 5 tags, giving 5. It is computed
                ' over the whole sorted array, not over the chunks actually created.
                Dim unnecessaryReads As Integer = totalIndices - individualTagCount

                RaiseEvent Info($"🎯 Gap detection on {baseName}: {gapCount} gaps found, created {chunkCount} chunks, saved {unnecessaryReads} unnecessary reads")
            End If

        Catch ex As Exception
            RaiseEvent [Error]($"Error in gap detection for {baseName}: {ex.Message}", ex)
            ' Fallback to original unsplit group
            Return CreateSingleBulkGroup(tags, baseName)
        End Try

        ' Return split groups, or original if no splits were created
        Return If(splitGroups.Count > 0, splitGroups, CreateSingleBulkGroup(tags, baseName))
    End Function

    ''' <summary>
    ''' Create a single bulk group from tags (fallback for non-gap scenarios)
    ''' </summary>
    Private Function CreateSingleBulkGroup(tags As List(Of TagRequest), baseName As String) As List(Of BulkGroup)
        ' tags.First() throws on an empty list; the caller passes arrays with at least three
        ' tags. The group type comes from the first tag only, and MinIndex/MaxIndex span all
        ' requested indices, gaps included.
        Dim singleGroup As New BulkGroup With {
            .GroupType = DetermineGroupType(tags.First()),
            .BaseName = baseName,
            .Tags = tags,
            .MinIndex = tags.Min(Function(t) GetArrayIndex(t.TagName)),
            .MaxIndex = tags.Max(Function(t) GetArrayIndex(t.TagName))
        }

        Return New List(Of BulkGroup) From {singleGroup}
    End Function

    ''' <summary>
    ''' Create a bulk group from a list of tags
    ''' </summary>
    Private Function CreateBulkGroupFromTags(tags As List(Of TagRequest), baseName As String) As BulkGroup
        ' Callers in SplitArrayGroupByGaps only pass lists holding at least one tag, because a
        ' chunk is closed only after a tag has been added to it.
        Return New BulkGroup With {
            .GroupType = DetermineGroupType(tags.First()),
            .BaseName = baseName,
            .Tags = tags,
            .MinIndex = tags.Min(Function(t) GetArrayIndex(t.TagName)),
            .MaxIndex = tags.Max(Function(t) GetArrayIndex(t.TagName))
        }
    End Function

    ''' <summary>
    ''' Group array tags by their base array name
    ''' UNFILTERED: Pass ALL tags allowing Step 3 routing logic to examine suppressed groups
    ''' Adaptive sizing only affects chunk size limits, not group membership
    ''' </summary>
    Private Function GroupTagsByArrayPatternUnfiltered(allTags As List(Of TagRequest)) As Dictionary(Of String, List(Of TagRequest))
        Dim groups As New Dictionary(Of String, List(Of TagRequest))

        ' Process ALL array tags - let downstream logic handle size limits
        For Each tag In allTags
            ' The dictionary uses the default case-sensitive comparer, so "Arr[1]" and
            ' "arr[2]" form two separate groups.
            If IsArrayTag(tag.TagName) Then
                Dim baseName As String = GetArrayBaseName(tag.TagName)
                If Not groups.ContainsKey(baseName) Then
                    groups(baseName) = New List(Of TagRequest)()
                End If
                groups(baseName).Add(tag)
            End If
        Next

        Return groups
    End Function

    ''' <summary>
    ''' Provide UDT grouping analysis for debugging and future implementation
    ''' Currently returns informational data only
    ''' </summary>
    Private Function AnalyzeUdtGroupingOpportunities(allTags As List(Of TagRequest)) As String
        Try
            Dim udtResult = TagPatternAnalyzer.GroupByUdtBase(allTags)

            If udtResult.UdtStructureGroups.Count = 0 Then
                Return "No UDT grouping opportunities detected"
            End If

            Dim analysis As New StringBuilder()
            analysis.AppendLine("📊 UDT GROUPING ANALYSIS:")
            analysis.AppendLine($"  • Potential UDT structure reads: {udtResult.UdtStructureGroups.Count}")
            analysis.AppendLine($"  • Individual/atomic tags: {udtResult.IndividualTags.Count}")
            analysis.AppendLine()

            analysis.AppendLine("🔍 UDT Structure Candidates:")
            For Each kvp In udtResult.UdtStructureGroups
                Dim baseName = kvp.Key
                Dim tagCount = kvp.Value.Count
                ' At most five names are listed per structure.
                Dim sampleTags = kvp.Value.Select(Function(t) t.TagName).Take(5).ToList()

                analysis.AppendLine($"  • {baseName}: {tagCount} members")
                analysis.AppendLine($"    Sample tags: {String.Join(", ", sampleTags)}")

                ' Show potential efficiency gain
                Dim currentReads = tagCount
                Dim withUdtRead = 1
                ' VB "/" divides in floating point, so 10 members give (10 - 1) / 10 * 100 =
                ' 90 rather than truncating to 0.
                Dim savings = ((currentReads - withUdtRead) / currentReads) * 100
                analysis.AppendLine($"    💡 Potential savings: {currentReads} reads → {withUdtRead} read ({savings:F0}% reduction)")
            Next

            Return analysis.ToString()
        Catch ex As Exception
            Return $"UDT analysis error: {ex.Message}"
        End Try
    End Function

    ''' <summary>Check if a tag name represents an array element</summary>
    Private Function IsArrayTag(tagName As String) As Boolean
        ' The brackets may appear anywhere, so a member of an array element such as "A[2].B"
        ' counts as an array tag.
        Return Not String.IsNullOrWhiteSpace(tagName) AndAlso tagName.Contains("[") AndAlso tagName.Contains("]")
    End Function

    ''' <summary>Get the base name of an array tag (e.g., "MyArray[5]" -> "MyArray")</summary>
    Private Function GetArrayBaseName(tagName As String) As String
        If String.IsNullOrWhiteSpace(tagName) Then Return ""

        If tagName.Contains("[") Then
            Dim bracketIndex As Integer = tagName.IndexOf("[", StringComparison.Ordinal)
            ' Text before the first '[', so "Line.Station[4].Count" and "Line.Station[5]" both
            ' give "Line.Station".
            Return tagName.Substring(0, bracketIndex)
        End If

        Return tagName
    End Function

    ''' <summary>Determine the bulk group type based on tag characteristics</summary>
    Private Function DetermineGroupType(sampleTag As TagRequest) As String
        ' Determine group type from data type (simplified logic)
        ' All tags follow direct array paths

        If sampleTag.TagName.Contains(".ACC") OrElse sampleTag.TagName.Contains(".PRE") Then
            ' Name suffixes take precedence over DataType. Any tag containing ".ACC" or ".PRE"
            ' (case-sensitive) is grouped as TIMERS whatever its declared type.
            Return "TIMERS"  ' Special case for timer sub-elements
        Else
            Select Case sampleTag.DataType
                Case PlcDataType.DINT : Return "DINTS"
                Case PlcDataType.REAL : Return "REALS"
                Case PlcDataType.BOOL : Return "BOOLS"
                Case PlcDataType.INT : Return "INTS"
                Case PlcDataType.SINT : Return "SINTS"
                Case PlcDataType.LINT : Return "LINTS"
                Case PlcDataType.LREAL : Return "LREALS"
                Case PlcDataType.USINT : Return "USINTS"
                Case PlcDataType.UINT : Return "UINTS"
                Case PlcDataType.UDINT : Return "UDINTS"
                Case PlcDataType.ULINT : Return "ULINTS"
                Case PlcDataType.Byte_Type : Return "BYTES"
                Case PlcDataType.WORD : Return "WORDS"
                Case PlcDataType.DWORD : Return "DWORDS"
                Case PlcDataType.LWORD : Return "LWORDS"
                Case PlcDataType.TIMER : Return "TIMERS"
                Case PlcDataType.COUNTER : Return "COUNTERS"
                Case PlcDataType.CONTROL : Return "CONTROLS"
                Case PlcDataType.PID : Return "PIDS"
                Case PlcDataType.MESSAGE : Return "MESSAGES"
                Case PlcDataType.ALARM_DIGITAL : Return "ALARM_DIGITALS"
                Case PlcDataType.ALARM_ANALOG : Return "ALARM_ANALOGS"
                Case PlcDataType.STR : Return "OTHER" ' STRING data type handled as OTHER group
                Case Else : Return "OTHER" ' Handle any unspecified data types
            End Select
        End If
    End Function

#End Region

#Region "IDisposable"

    ''' <summary>
    ''' The timer is disposed first so no further report callbacks are scheduled while the cache
    ''' and event are released. The timer may be Nothing, hence the null-conditional call.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Cleanup CIP monitoring timer
        _cipErrorReportTimer?.Dispose()

        ' Cleanup tag cache
        DisposeTagCache()

        ' Cleanup the synchronization event
        _limitsReadyEvent.Dispose()

        _disposed = True
    End Sub

#End Region

End Class
