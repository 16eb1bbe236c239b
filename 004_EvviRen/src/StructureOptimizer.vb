Imports System.Text.RegularExpressions
Imports System.Runtime.CompilerServices

''' <summary>
''' Turns tag read requests into bulk read groups in a fixed order. processedTags is shared
''' across the steps so later steps skip tag names claimed earlier, and whatever is left becomes
''' an individual read.
''' </summary>
Public Class StructureOptimizer


    Public Event Info(ByVal message As String)
    Public Event Debug(ByVal message As String)
    ''' <summary>
    ''' Error is a Visual Basic keyword, hence the brackets.
    ''' </summary>
    Public Event [Error](ByVal message As String, ex As Exception)


    ' Pre-compiled regex patterns for performance
    Private ReadOnly _timerElementPattern As New Regex("^(.+?)\[(\d+)\]\.(PRE|ACC|EN|TT|DN)$", RegexOptions.Compiled)
    Private ReadOnly _counterElementPattern As New Regex("^(.+?)\[(\d+)\]\.(PRE|ACC|CU|CD|DN|OV|UN)$", RegexOptions.Compiled)
    Private ReadOnly _arrayElementPattern As New Regex("^(.+?)\[(\d+)\]$", RegexOptions.Compiled)

    ' Configuration constants
    Private Const OPTIMAL_TIMER_CHUNK_SIZE As Integer = 50
    ''' <summary>
    ''' Counts distinct indices for timers and counters. It is also multiplied by 10 for the
    ''' sparse-array override in GroupArraysByDataType.
    ''' </summary>
    Private Const MIN_STRUCTURE_GROUP_SIZE As Integer = 2        ' Lower threshold for structure grouping
    Private Const MAX_ARRAY_CHUNK_SIZE As Integer = 200
    Private Const MIN_ARRAY_GROUP_SIZE As Integer = 2            ' Allow to catch small contiguous ranges
    ''' <summary>
    ''' Counted in missing indices between two requested neighbours, or in missing DINTs for
    ''' BOOL arrays.
    ''' </summary>
    Private Const MAX_GAP_SIZE As Integer = 5                    ' Maximum gap we'll try to bulk through
    ''' <summary>
    ''' Ratio of requested elements to elements read. 0.6 allows at most 4 unrequested elements
    ''' in every 10 read.
    ''' </summary>
    Private Const MIN_BULK_EFFICIENCY As Double = 0.6            ' Minimum efficiency threshold


    ''' <summary>
    ''' Analyze the tag requests and create bulk read groups for optimal performance
    ''' </summary>
    Public Function AnalyzeTagsForStructureOpportunities(tags As List(Of TagRequest)) As List(Of BulkReadGroup)
        Try
            Dim bulkGroups As New List(Of BulkReadGroup)
            Dim processedTags As New HashSet(Of String)

            RaiseEvent Info($"Analyzing {tags.Count} tags for structure optimization opportunities")

            ' 1. Group Timer structures (largest performance gain)
            bulkGroups.AddRange(GroupTimerStructures(tags, processedTags))

            ' 2. Group Counter structures (second largest gain)
            bulkGroups.AddRange(GroupCounterStructures(tags, processedTags))

            ' 3. Group contiguous DINT arrays (large performance and network load gains)
            bulkGroups.AddRange(GroupDintArrays(tags, processedTags))

            ' 4. Group REAL arrays (large performance and network load gains)
            bulkGroups.AddRange(GroupRealArrays(tags, processedTags))

            ' 5. Group BOOL arrays
            bulkGroups.AddRange(GroupBoolArrays(tags, processedTags))

            ' 6. Group INT arrays (smaller performance gain, but still significant network load reduction)
            bulkGroups.AddRange(GroupIntAndSintArrays(tags, processedTags))

            ' 7. Create individual groups for remaining unprocessed tags
            bulkGroups.AddRange(CreateIndividualGroups(tags, processedTags))

            RaiseEvent Info($"Created {bulkGroups.Count} bulk read groups from {tags.Count} tags")

            ' Log optimization summary
            LogOptimizationSummary(bulkGroups)

            ' An empty request list passes through every step and comes back as an empty list.
            Return bulkGroups

        Catch ex As Exception
            ' GetLineNumber reports the line of this call, not the line where the exception
            ' was thrown. The fallback discards any groups already built and reads every tag
            ' on its own. If tags is Nothing, tags.Count throws; the fallback then raises a
            ' second Error and returns an empty list.
            RaiseEvent [Error]($"Exception in {NameOf(AnalyzeTagsForStructureOpportunities)}, Line: {GetLineNumber()}, Function: {NameOf(AnalyzeTagsForStructureOpportunities)}, Message: {ex.Message}", ex)
            ' Fallback: Return individual groups for all tags
            Return CreateIndividualGroups(tags, New HashSet(Of String))
        End Try
    End Function

    ''' <summary>
    ''' Group Timer tags into Timer structure bulk reads
    ''' </summary>
    Private Function GroupTimerStructures(tags As List(Of TagRequest), processedTags As HashSet(Of String)) As List(Of BulkReadGroup)
        Try
            Dim timerGroups As New List(Of BulkReadGroup)
            Dim timerArrays As New Dictionary(Of String, Dictionary(Of Integer, List(Of TagRequest)))

            ' Parse timer tags and group by array name and index
            ' ONLU process tags that match the [index].element format (structure grouping)
            For Each tag In tags
                If tag.DataType = PlcDataType.TIMER Then
                    ' The lazy "(.+?)" is anchored at both ends, so it takes the last "[n]."
                    ' before the member. For a nested name, everything before that index
                    ' becomes the array name.
                    Dim match = _timerElementPattern.Match(tag.TagName)
                    If match.Success Then
                        Dim arrayName = match.Groups(1).Value
                        ' "\d+" can match more digits than an Integer holds. Integer.Parse
                        ' then throws before any tag is marked, the catch returns no groups,
                        ' and every timer tag ends as an individual read.
                        Dim index = Integer.Parse(match.Groups(2).Value)

                        If Not timerArrays.ContainsKey(arrayName) Then
                            timerArrays(arrayName) = New Dictionary(Of Integer, List(Of TagRequest))
                        End If

                        If Not timerArrays(arrayName).ContainsKey(index) Then
                            timerArrays(arrayName)(index) = New List(Of TagRequest)
                        End If

                        timerArrays(arrayName)(index).Add(tag)
                    Else
                        ' Timer tags without an indexed member are not grouped here and end as
                        ' individual reads.
                        RaiseEvent Debug($"Timer tag '{tag.TagName}' did not match pattern")
                    End If
                End If
            Next

            ' Create bulk read groups for Timer structures
            For Each arrayEntry In timerArrays
                Dim arrayName = arrayEntry.Key
                Dim indexGroups = arrayEntry.Value

                ' Only process if we have Timer structures to optimize
                If indexGroups.Count >= MIN_STRUCTURE_GROUP_SIZE Then
                    ' MIN_STRUCTURE_GROUP_SIZE counts distinct indices, not tags. Many members
                    ' of a single timer do not qualify.
                    Dim sortedIndices = indexGroups.Keys.OrderBy(Function(i) i).ToList()
                    Dim timerGroup As BulkReadGroup = CreateTimerBulkReadGroup(arrayName, sortedIndices, indexGroups)

                    ' Nothing comes back when CreateTimerBulkReadGroup fails. The timer tags
                    ' of that array are then left unprocessed.
                    If timerGroup IsNot Nothing Then
                        timerGroups.Add(timerGroup)

                        ' Mark the tags in this group as processed
                        For Each kvp In indexGroups
                            For Each tagReq In kvp.Value
                                ' Only tags inside the chosen range are marked. The rest stay
                                ' unprocessed, so CreateIndividualGroups picks them up.
                                If timerGroup.TagRequests.Contains(tagReq) Then
                                    processedTags.Add(tagReq.TagName)
                                End If
                            Next
                        Next

                        RaiseEvent Info($"Created timer structure group: {arrayName}[{sortedIndices.First()}..{sortedIndices.Last()}] with {timerGroup.TagRequests.Count} requests")
                    End If
                End If
            Next

            Return timerGroups

        Catch ex As Exception
            RaiseEvent [Error]($"Exception in {NameOf(GroupTimerStructures)}: {ex.Message}", ex)
            Return New List(Of BulkReadGroup)
        End Try
    End Function

    ''' <summary>
    ''' Create a bulk read group optimized for Timer structures
    ''' </summary>
    Private Function CreateTimerBulkReadGroup(arrayName As String, indices As List(Of Integer), indexGroups As Dictionary(Of Integer, List(Of TagRequest))) As BulkReadGroup
        Try
            ' Find contiguous ranges for efficient timer structure reading
            Dim ranges = FindContiguousRanges(indices)

            ' Use the largest contiguous range, limited by optimal timer chunk size
            Dim bestRange = ranges.OrderByDescending(Function(r) r.Count).First()
            ' Only one group is built per array: the longest run of adjacent indices, capped
            ' at 50 from its first index. Ties go to the lowest run because OrderByDescending
            ' keeps the input order. With indices 3..5 and 10..70 the group is 10..59, and
            ' 3..5 and 60..70 are left for individual reads.
            Dim chunkSize = Math.Min(bestRange.Count, OPTIMAL_TIMER_CHUNK_SIZE)
            Dim startIndex = bestRange.First()

            Dim timerBulkGroup As New BulkReadGroup(BulkReadType.TimerStructure, arrayName, startIndex, chunkSize)

            ' Add timer tags that fall within the chunk range
            For i As Integer = startIndex To startIndex + chunkSize - 1
                If indexGroups.ContainsKey(i) Then
                    For Each tagReq In indexGroups(i)
                        timerBulkGroup.AddTagRequest(tagReq)
                    Next
                End If
            Next

            ' The large performance gain is that for each timer structure, up to 24 individual reads of a timer become 3 to 5 reads, depending on how control logic has used them in existing code.
            ' The increase in actual data (mostly imformation passengers with each tag read) is tiny compared to the massive decrease in network load.
            Return timerBulkGroup

        Catch ex As Exception
            RaiseEvent [Error]($"Exception creating timer bulk group for {arrayName}: {ex.Message}", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Group Counter tags into Counter structure bulk reads
    ''' </summary>
    Private Function GroupCounterStructures(tags As List(Of TagRequest), processedTags As HashSet(Of String)) As List(Of BulkReadGroup)
        Try
            Dim counterGroups As New List(Of BulkReadGroup)
            Dim counterArrays As New Dictionary(Of String, Dictionary(Of Integer, List(Of TagRequest)))

            ' Parse counter tags and group by array name and index
            ' ONLU process tags that match the [index].element format (structure grouping)
            For Each tag In tags
                If tag.DataType = PlcDataType.COUNTER Then
                    Dim match = _counterElementPattern.Match(tag.TagName)
                    If match.Success Then
                        Dim arrayName = match.Groups(1).Value
                        Dim index = Integer.Parse(match.Groups(2).Value)

                        If Not counterArrays.ContainsKey(arrayName) Then
                            counterArrays(arrayName) = New Dictionary(Of Integer, List(Of TagRequest))
                        End If

                        If Not counterArrays(arrayName).ContainsKey(index) Then
                            counterArrays(arrayName)(index) = New List(Of TagRequest)
                        End If

                        counterArrays(arrayName)(index).Add(tag)
                    End If
                End If
            Next

            ' Create bulk read groups for Counter structures
            For Each arrayEntry In counterArrays
                Dim arrayName = arrayEntry.Key
                Dim indexGroups = arrayEntry.Value

                ' Only process if we have Counter structures to optimize
                If indexGroups.Count >= MIN_STRUCTURE_GROUP_SIZE Then
                    Dim sortedIndices = indexGroups.Keys.OrderBy(Function(i) i).ToList()
                    Dim ranges = FindContiguousRanges(sortedIndices)
                    Dim bestRange = ranges.OrderByDescending(Function(r) r.Count).First()
                    ' Counters share the timer chunk cap of 50 and the same single-best-range
                    ' rule.
                    Dim chunkSize = Math.Min(bestRange.Count, OPTIMAL_TIMER_CHUNK_SIZE)
                    Dim startIndex = bestRange.First()

                    Dim counterBulkGroup As New BulkReadGroup(BulkReadType.CounterStructure, arrayName, startIndex, chunkSize)

                    ' Add Counter tags that fall within the chunk range
                    For i As Integer = startIndex To startIndex + chunkSize - 1
                        If indexGroups.ContainsKey(i) Then
                            For Each tagReq In indexGroups(i)
                                counterBulkGroup.AddTagRequest(tagReq)
                                ' Tags are marked while they are added, so no separate marking
                                ' pass is needed. Counter tags that fail the pattern are
                                ' skipped without an event and end as individual reads.
                                processedTags.Add(tagReq.TagName)
                            Next
                        End If
                    Next

                    ' The large performance gain is that for each Counter structure, up to 24 individual reads of a Counter become 3 to 5 reads, depending on how control logic has used them in existing code.
                    ' The increase in actual data (mostly imformation passengers with each tag read) is tiny compared to the massive decrease in network load.
                    counterGroups.Add(counterBulkGroup)
                    RaiseEvent Info($"Created counter structure group: {arrayName}[{startIndex}..{startIndex + chunkSize - 1}] with {counterBulkGroup.TagRequests.Count} requests")
                End If
            Next

            Return counterGroups

        Catch ex As Exception
            RaiseEvent [Error]($"Exception in {NameOf(GroupCounterStructures)}: {ex.Message}", ex)
            Return New List(Of BulkReadGroup)
        End Try
    End Function

    ''' <summary>
    ''' Group contiguous DINT array tags into bulk read groups
    ''' </summary>
    Private Function GroupDintArrays(tags As List(Of TagRequest), processedTags As HashSet(Of String)) As List(Of BulkReadGroup)
        Return GroupArraysByDataType(tags, processedTags, {PlcDataType.DINT, PlcDataType.DINT_ARRAY}, BulkReadType.DintArray)
    End Function

    ''' <summary>
    ''' Group contiguous REAL array tags into bulk read groups
    ''' </summary>
    Private Function GroupRealArrays(tags As List(Of TagRequest), processedTags As HashSet(Of String)) As List(Of BulkReadGroup)
        Return GroupArraysByDataType(tags, processedTags, {PlcDataType.REAL, PlcDataType.REAL_ARRAY}, BulkReadType.RealArray)
    End Function

    ''' <summary>
    ''' Group BOOL array tags into bulk read groups using SMART INFRASTRUCTURE OPTIMIZATION
    ''' Treats the BOOL array space itself as infrastructure and reads it in whole DINT ranges
    ''' </summary>
    Private Function GroupBoolArrays(tags As List(Of TagRequest), processedTags As HashSet(Of String)) As List(Of BulkReadGroup)
        Dim boolGroups As New List(Of BulkReadGroup)
        Try
            Dim boolArrays As New Dictionary(Of String, List(Of TagRequest))

            ' Parse BOOL array tags
            For Each tag In tags
                If Not processedTags.Contains(tag.TagName) AndAlso (tag.DataType = PlcDataType.BOOL OrElse tag.DataType = PlcDataType.BOOL_ARRAY) Then
                    Dim match = _arrayElementPattern.Match(tag.TagName)
                    If match.Success Then
                        Dim arrayName = match.Groups(1).Value
                        If Not boolArrays.ContainsKey(arrayName) Then
                            boolArrays(arrayName) = New List(Of TagRequest)
                        End If
                        boolArrays(arrayName).Add(tag)
                    End If
                End If
            Next

            ' Group BOOL arrays by optimal DINT boundaries
            For Each arrayEntry In boolArrays
                Dim arrayName = arrayEntry.Key
                Dim arrayTags = arrayEntry.Value


                RaiseEvent Info($"Processing BOOL array: {arrayName} with {arrayTags.Count} tags")

                ' Only process if we have BOOL array tags to optimize
                If arrayTags.Count >= MIN_ARRAY_GROUP_SIZE Then
                    ' Extract all indices
                    Dim indices As New List(Of Integer)
                    For Each tagReq In arrayTags
                        Dim match = _arrayElementPattern.Match(tagReq.TagName)
                        If match.Success Then
                            indices.Add(Integer.Parse(match.Groups(2).Value))
                        End If
                    Next
                    indices.Sort()

                    ' Group by DINT boundaries (every 32 bits) to optimize for 32-bit reads
                    Dim dintGroups As New Dictionary(Of Integer, List(Of Integer))
                    For Each index In indices
                        ' "\" is integer division, so bits 5, 40 and 70 fall in DINTs 0, 1 and
                        ' 2. Bits 0 and 200 fall in DINTs 0 and 6, whose gap of 5 joins them,
                        ' so one read covers 7 DINTs = 224 bits.
                        Dim dintIndex = index \ 32  ' Integer division gives us the DINT group
                        If Not dintGroups.ContainsKey(dintIndex) Then
                            dintGroups(dintIndex) = New List(Of Integer)
                        End If
                        dintGroups(dintIndex).Add(index)
                    Next

                    ' Create bulk reads that cover complete DINT ranges where beneficial
                    Dim sortedDintGroups = dintGroups.Keys.OrderBy(Function(k) k).ToList()
                    ' Gap tolerance here is measured in DINTs, not bits. BOOL ranges get no
                    ' efficiency filter and no 200-element chunking, unlike the numeric
                    ' arrays.
                    Dim contiguousDintRanges = FindSmartContiguousRanges(sortedDintGroups)

                    For Each dintRange In contiguousDintRanges.Where(Function(r) r.Count >= 1)
                        ' Calculate bit boundaries for this DINT range
                        Dim startDint = dintRange.MinIndex
                        Dim endDint = dintRange.MaxIndex
                        ' Offsets are in bits and aligned to 32. DINTs 1..2 give
                        ' startBitOffset 32 and totalBits 64, covering bits 32..95.
                        Dim startBitOffset = startDint * 32
                        Dim totalBits = (endDint - startDint + 1) * 32

                        ' Create a bulk read for this contiguous DINT range
                        Dim bulkGroup As New BulkReadGroup(BulkReadType.BoolArray, arrayName, startBitOffset, totalBits)
                        Dim addedCount = 0

                        ' Add all BOOL tags that fall within this bit range
                        For Each tagReq In arrayTags
                            Dim match = _arrayElementPattern.Match(tagReq.TagName)
                            If match.Success Then
                                Dim bitIndex = Integer.Parse(match.Groups(2).Value)
                                ' The upper bound is exclusive because totalBits is a count.
                                If bitIndex >= startBitOffset AndAlso bitIndex < startBitOffset + totalBits Then
                                    bulkGroup.AddTagRequest(tagReq)
                                    processedTags.Add(tagReq.TagName)
                                    addedCount += 1
                                End If
                            End If
                        Next

                        If addedCount > 0 Then
                            boolGroups.Add(bulkGroup)
                            RaiseEvent Info($"Created BOOL array group: {arrayName}[{startBitOffset}..{startBitOffset + totalBits - 1}] with {addedCount} bits in {dintRange.Count} DINTs")
                        End If
                    Next
                End If
            Next

            Return boolGroups

        Catch ex As Exception
            RaiseEvent [Error]($"Exception in {NameOf(GroupBoolArrays)}: {ex.Message}", ex)
            Return boolGroups
        End Try
    End Function


    ''' <summary>
    ''' Group INT and SINT array tags into bulk read groups
    ''' </summary>
    Private Function GroupIntAndSintArrays(tags As List(Of TagRequest), processedTags As HashSet(Of String)) As List(Of BulkReadGroup)
        ' These types produce DintArray groups, so the summary counts them under DINT.
        Return GroupArraysByDataType(tags, processedTags, {PlcDataType.INT, PlcDataType.SINT, PlcDataType.LINT}, BulkReadType.DintArray)
    End Function

    ''' <summary>
    ''' Generic array grouping function for DINT and INT arrays
    ''' </summary>
    Private Function GroupArraysByDataType(tags As List(Of TagRequest), processedTags As HashSet(Of String),
                                         dataTypes As PlcDataType(), bulkType As BulkReadType) As List(Of BulkReadGroup)
        Dim arrayGroups As New List(Of BulkReadGroup)
        Try
            Dim arrays As New Dictionary(Of String, List(Of TagRequest))

            ' Parse array tags of specified data types (after Timers and Counters)
            For Each tag In tags
                ' Tags claimed by the timer, counter or earlier array steps are skipped. This
                ' is why the step order in AnalyzeTagsForStructureOpportunities matters.
                If Not processedTags.Contains(tag.TagName) AndAlso dataTypes.Contains(tag.DataType) Then
                    ' Only names ending in a single "[n]" match. Scalar tags and names with a
                    ' member after the index fall through to individual reads.
                    Dim match = _arrayElementPattern.Match(tag.TagName)
                    If match.Success Then
                        Dim arrayName = match.Groups(1).Value
                        If Not arrays.ContainsKey(arrayName) Then
                            arrays(arrayName) = New List(Of TagRequest)
                        End If
                        arrays(arrayName).Add(tag)
                    End If
                End If
            Next

            ' Create bulk groups for each array
            For Each arrayEntry In arrays
                Dim arrayName = arrayEntry.Key
                Dim arrayTags = arrayEntry.Value
                RaiseEvent Info($"Processing array: {arrayName} with {arrayTags.Count} tags of types: {String.Join(",", dataTypes.Select(Function(d) d.ToString()))}")

                ' Only process if we have arrays to optimize
                If arrayTags.Count >= MIN_ARRAY_GROUP_SIZE Then
                    ' Extract all indices
                    Dim indices As New List(Of Integer)
                    For Each tagReq In arrayTags
                        Dim match = _arrayElementPattern.Match(tagReq.TagName)
                        If match.Success Then
                            indices.Add(Integer.Parse(match.Groups(2).Value))
                        End If
                    Next

                    indices.Sort()

                    ' Group contiguous ranges with gap tolerance
                    Dim contiguousGroups = FindSmartContiguousRanges(indices)

                    ' A range holding one requested element is never bulk read, and that tag
                    ' stays unprocessed.
                    For Each rangeGroup In contiguousGroups.Where(Function(r) r.Count >= 2)
                        Dim rangeStart = rangeGroup.MinIndex
                        Dim rangeEnd = rangeGroup.MaxIndex
                        Dim totalCount = rangeEnd - rangeStart + 1
                        ' "/" on two Integers gives a Double in Visual Basic, so this ratio is
                        ' not truncated. Efficiency is requested elements over the span read.
                        ' Indices 10, 11, 14 and 15 span 10..15, so 4 / 6 = 0.67 passes.
                        ' Indices 10 and 16 span 7, so 2 / 7 = 0.29 fails and both stay for
                        ' individual reads. The If below also accepts any range of 20 or more
                        ' requested elements (MIN_STRUCTURE_GROUP_SIZE * 10) whatever its
                        ' efficiency, so changing that constant moves this cutoff too.
                        Dim efficiency = rangeGroup.Count / totalCount

                        ' Only create bulk read if efficiency meets threshold OR we're reading a substantial array.
                        ' This prevents creating total inefficient and large reads of sparse arrays.  Requested elements less than the size of the 
                        ' contiguous read of the hole array are classified as individual tag reads.
                        If efficiency >= MIN_BULK_EFFICIENCY OrElse rangeGroup.Count >= MIN_STRUCTURE_GROUP_SIZE * 10 Then
                            ' Split large ranges into chunks of 200 or less
                            While rangeStart <= rangeEnd
                                ' Chunks are cut from the remaining span, not from the
                                ' remaining tags. A span of 450 starting at 100 gives reads
                                ' 100..299, 300..499 and 500..549. totalCount shrinks by each
                                ' chunk, so the last chunk covers only what is left.
                                Dim currentChunkSize = Math.Min(totalCount, MAX_ARRAY_CHUNK_SIZE)
                                Dim chunkEnd = Math.Min(rangeStart + currentChunkSize - 1, rangeEnd)


                                ' Create bulk read group for this specific range/chunk
                                Dim bulkGroup As New BulkReadGroup(bulkType, arrayName, rangeStart, currentChunkSize)
                                Dim addedCount = 0

                                ' Add only the tags in THIS specific chunk range
                                For Each tagReq In arrayTags
                                    Dim match = _arrayElementPattern.Match(tagReq.TagName)
                                    If match.Success Then
                                        Dim index = Integer.Parse(match.Groups(2).Value)
                                        If index >= rangeStart AndAlso index <= chunkEnd Then
                                            bulkGroup.AddTagRequest(tagReq)
                                            processedTags.Add(tagReq.TagName)
                                            addedCount += 1
                                        End If
                                    End If
                                Next

                                ' Only add this group if it actually contains tags
                                If addedCount > 0 Then
                                    arrayGroups.Add(bulkGroup)
                                    RaiseEvent Info($"Created {bulkType} array group: {arrayName}[{rangeStart}..{chunkEnd}] with {addedCount}/{currentChunkSize} requests (efficiency: {addedCount / currentChunkSize * 100:F1}%)")
                                End If

                                ' Move to the next chunk (if descriptive array is greater than 200 elements)
                                rangeStart += currentChunkSize
                                totalCount -= currentChunkSize

                            End While
                        End If
                    Next
                End If
            Next

            Return arrayGroups

        Catch ex As Exception
            RaiseEvent [Error]($"Exception in {NameOf(GroupArraysByDataType)} for {String.Join(",", dataTypes.Select(Function(d) d.ToString()))}: {ex.Message}", ex)
            Return arrayGroups
        End Try
    End Function

    ''' <summary>
    ''' Create individual bulk read groups for tags that don't match optimization patterns
    ''' </summary>
    Private Function CreateIndividualGroups(tags As List(Of TagRequest), processedTags As HashSet(Of String)) As List(Of BulkReadGroup)
        Try
            Dim individualGroups As New List(Of BulkReadGroup)

            For Each tag In tags
                ' processedTags holds names, so a request is skipped here when any request
                ' with the same name was claimed earlier. An unclaimed name gets one group per
                ' request.
                If Not processedTags.Contains(tag.TagName) Then
                    ' Individual groups use the whole tag name as the array name, with start 0
                    ' and count 1.
                    Dim individualGroup As New BulkReadGroup(BulkReadType.Individual, tag.TagName, 0, 1)
                    individualGroup.AddTagRequest(tag)
                    individualGroups.Add(individualGroup)
                    RaiseEvent Debug($"Created individual group for tag: {tag.TagName}")
                End If
            Next

            Return individualGroups

        Catch ex As Exception
            RaiseEvent [Error]($"Exception in {NameOf(CreateIndividualGroups)}: {ex.Message}", ex)
            Return New List(Of BulkReadGroup)
        End Try
    End Function


    ''' <summary>
    ''' Finds contiguous ranges with smart gap tolerance
    ''' Allows gaps up to 5 elements for maximum infrastructure optimization
    ''' </summary>
    Private Function FindSmartContiguousRanges(indices As List(Of Integer)) As List(Of SmartRange)
        Dim ranges As New List(Of SmartRange)
        ' Empty input yields no ranges, and therefore no groups.
        If indices.Count = 0 Then Return ranges

        Dim currentRange As New SmartRange With {.MinIndex = indices(0), .MaxIndex = indices(0), .Count = 1, .ActualIndices = New List(Of Integer) From {indices(0)}}

        For i As Integer = 1 To indices.Count - 1
            ' gap is the number of missing indices between neighbours. 3 and 9 give 5 and stay
            ' in one range, while 3 and 10 give 6 and split. Input must be sorted ascending. A
            ' repeated index gives -1, still extends the range and adds to Count.
            Dim gap = indices(i) - indices(i - 1) - 1

            If gap <= MAX_GAP_SIZE Then
                ' Small gap - extend the range
                currentRange.MaxIndex = indices(i)
                currentRange.Count += 1
                currentRange.ActualIndices.Add(indices(i))
            Else
                ' Large gap - start new range
                ranges.Add(currentRange)
                currentRange = New SmartRange With {.MinIndex = indices(i), .MaxIndex = indices(i), .Count = 1, .ActualIndices = New List(Of Integer) From {indices(i)}}
            End If
        Next

        ranges.Add(currentRange)
        Return ranges
    End Function

    ''' <summary>
    ''' Find contiguous ranges in a list of indices
    ''' Used by structure grouping
    ''' </summary>
    Private Function FindContiguousRanges(indices As List(Of Integer)) As List(Of List(Of Integer))
        Dim ranges As New List(Of List(Of Integer))
        ' Callers take First() of the result, so they must pass at least one index. Both
        ' structure steps pass MIN_STRUCTURE_GROUP_SIZE or more.
        If indices.Count = 0 Then Return ranges

        Dim currentRange As New List(Of Integer)
        currentRange.Add(indices(0))

        For i As Integer = 1 To indices.Count - 1
            ' Only strictly adjacent indices join. Input must be sorted and distinct, which
            ' the sorted dictionary keys from the callers satisfy.
            If indices(i) = indices(i - 1) + 1 Then
                ' Contiguous - add to current range
                currentRange.Add(indices(i))
            Else
                ' Gap found - start new range
                ranges.Add(currentRange)
                currentRange = New List(Of Integer)
                currentRange.Add(indices(i))
            End If
        Next

        ' Add the last range
        ranges.Add(currentRange)
        Return ranges
    End Function

    ''' <summary>
    ''' Log optimization summary for monitoring and debugging
    ''' </summary>
    Private Sub LogOptimizationSummary(bulkGroups As List(Of BulkReadGroup))
        Try
            Dim timerGroups = bulkGroups.Where(Function(g) g.GroupType = BulkReadType.TimerStructure).Count()
            Dim counterGroups = bulkGroups.Where(Function(g) g.GroupType = BulkReadType.CounterStructure).Count()
            ' Also includes INT, SINT and LINT groups, which are typed DintArray.
            Dim dintGroups = bulkGroups.Where(Function(g) g.GroupType = BulkReadType.DintArray).Count()
            Dim realGroups = bulkGroups.Where(Function(g) g.GroupType = BulkReadType.RealArray).Count()
            Dim boolGroups = bulkGroups.Where(Function(g) g.GroupType = BulkReadType.BoolArray).Count()
            Dim individualGroups = bulkGroups.Where(Function(g) g.GroupType = BulkReadType.Individual).Count()
            Dim totalRequests = bulkGroups.Sum(Function(g) g.TagRequests.Count)
            ' IsHighPerformance is evaluated by BulkReadGroup itself.
            Dim highPerfGroups = bulkGroups.Where(Function(g) g.IsHighPerformance).Count()

            RaiseEvent Info($"Optimization Summary: {totalRequests} requests → {bulkGroups.Count} groups " &
                           $"(Timers: {timerGroups}, Counters: {counterGroups}, DINT: {dintGroups}, REAL: {realGroups}, BOOL: {boolGroups}, Individual: {individualGroups})")

            RaiseEvent Info($"High-performance groups (25+ elements): {highPerfGroups}")

        Catch ex As Exception
            RaiseEvent [Error]($"Exception logging optimization summary: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Get the caller line number.  This is (very) helpful in debugging.
    ''' </summary>
    ''' <param name="lineNumber">Line number.</param>
    Private Function GetLineNumber(<System.Runtime.CompilerServices.CallerLineNumber> Optional ByVal lineNumber As Integer = 0) As Integer
        ' CallerLineNumber makes the compiler pass the caller's line, so this returns the line
        ' of the call site.
        Return lineNumber
    End Function

    Private Class SmartRange
        Public Property MinIndex As Integer
        Public Property MaxIndex As Integer
        ''' <summary>
        ''' Count is the number of requested indices absorbed, not the span MaxIndex - MinIndex
        ''' + 1. Efficiency depends on the difference between the two.
        ''' </summary>
        Public Property Count As Integer
        Public Property ActualIndices As List(Of Integer)
    End Class

End Class
