' Condenses a list of alarm rows, each a string-keyed dictionary, into one anonymous summary
' object. The summary holds counts, alarm rates, flood statistics, priority and group rankings,
' and an optional distribution across configured bands. Compute filters and tallies rows through
' the tolerant Get helpers, assigns each counted row a band via ClassifyBand, and buckets alarm
' times into ten-minute bins measured from fromTime. It then grades the results with Assess and
' BandRating. Nothing is kept between calls; every value comes from the arguments.
Option Explicit On
Option Strict On

Module AlarmAnalyticsSummary

    ''' <summary>
    ''' A bin is flooded only when its count exceeds this value, so exactly 10 in one bin is not a
    ''' flood. The same value serves as the peak target.
    ''' </summary>
    Private Const FloodThresholdPer10Min As Integer = 10   ' > this many activations in a 10-min bin = a flood window

    ''' <summary>Aggregate an alarm population into the analytics summary.
    '''   Pure function over rows/objects only (no DB, no globals) so it is unit-testable and
    '''   reusable. Only rows that are active, not acknowledged and carry an alarm time are counted.
    '''   bandMap may be Nothing for a priority-only split. If capped=True the rate metrics use
    '''   the span from fromTime to the last counted activation (not the full window).</summary>
    Friend Function Compute(rows As System.Collections.Generic.List(Of System.Collections.Generic.Dictionary(Of String, Object)),
                            fromTime As Date, toTime As Date, topGroups As Integer,
                            capped As Boolean, bandMap As AlarmAnalyticsConfig) As Object

        ' Zero or a negative value falls back to the ten busiest groups.
        If topGroups <= 0 Then topGroups = 10

        ' Tolerant extraction by string key.
        Dim times As New System.Collections.Generic.List(Of Date)
        Dim byPri As New System.Collections.Generic.Dictionary(Of Long, Integer)
        Dim byGroup As New System.Collections.Generic.Dictionary(Of String, Integer)
        Dim byBand As New System.Collections.Generic.Dictionary(Of String, Integer)

        If rows IsNot Nothing Then
            For Each r As System.Collections.Generic.Dictionary(Of String, Object) In rows
                Dim t As Date
                ' Only values already typed as Boolean and Date count. A row whose Active is the
                ' string 'True', or whose time is text, is skipped and adds nothing to any tally.
                If GetBool(r, "Active") AndAlso Not GetBool(r, "Acked") AndAlso GetDate(r, "AlarmDateTime", t) Then
                    times.Add(t)
                    ' A row with no usable Priority tallies under 0, and a row with a blank or
                    ' missing group tallies under '(none)'. These values also drive band matching.
                    Dim pri As Long = GetLong(r, "Priority")
                    byPri(pri) = If(byPri.ContainsKey(pri), byPri(pri) + 1, 1)
                    Dim grp As String = GetStr(r, "AlarmGroup")
                    byGroup(grp) = If(byGroup.ContainsKey(grp), byGroup(grp) + 1, 1)
                    Dim band As String = ClassifyBand(bandMap, pri, grp)
                    byBand(band) = If(byBand.ContainsKey(band), byBand(band) + 1, 1)
                End If
            Next
        End If

        Dim total As Integer = times.Count
        Dim spanTo As Date = toTime
        ' With capped set, the span ends at the last counted time in input order, not necessarily
        ' the latest time. It equals the latest time only when rows arrive sorted by time.
        If capped AndAlso times.Count > 0 Then spanTo = times(times.Count - 1)

        ' Rates are zero when the span is empty.
        Dim spanMin As Double = Math.Max((spanTo - fromTime).TotalMinutes, 0.0)
        Dim spanDays As Double = spanMin / 1440.0
        ' Worked example: 30 counted alarms over a 60-minute span give 30 / 6 = 5 per ten minutes
        ' and 30 / (60/1440) = 720 per day. A toTime before fromTime clamps the span to 0, which
        ' makes both rates 0.
        Dim activationsPer10Min As Double = If(spanMin > 0, total / (spanMin / 10.0), 0.0)
        Dim activationsPerDay As Double = If(spanDays > 0, total / spanDays, 0.0)

        ' Ten-minute bins measured in elapsed minutes from fromTime; there is always at least one bin.
        Dim binMinutes As Integer = CInt(Math.Max(Math.Ceiling(spanMin / 10.0), 1.0))

        ' binMinutes holds the number of ten-minute bins, not minutes: 60 minutes gives 6, 61
        ' gives 7 and an empty span gives 1. Each time goes to bin floor(minutes since fromTime /
        ' 10), so an alarm 25 minutes in lands in bin 2. Only occupied bins get an entry.
        Dim binCounts As New System.Collections.Generic.Dictionary(Of Long, Integer)
        For Each tm As Date In times
            Dim lowest As Long = CLng(Math.Floor(((tm - fromTime).TotalMinutes) / 10.0))
            binCounts(lowest) = If(binCounts.ContainsKey(lowest), binCounts(lowest) + 1, 1)
        Next
        ' The peak is the largest bin count, or 0 when there are no alarms. Flood counting sees
        ' only occupied bins.
        Dim peakBin As Integer = 0
        Dim floodedBins As Integer = 0
        For Each kv As System.Collections.Generic.KeyValuePair(Of Long, Integer) In binCounts
            If kv.Value > peakBin Then peakBin = kv.Value
            If kv.Value > FloodThresholdPer10Min Then floodedBins += 1
        Next
        ' The flooded share is taken against all bins, empty ones included. For example, 1 flooded
        ' bin in a 60-minute span is 1/6, about 16.67%.
        Dim floodedBinsPct As Double = If(binMinutes > 0, (CDbl(floodedBins) / CDbl(binMinutes)) * 100.0, 0.0)

        ' Priorities are listed by count, highest first, with no cap. Groups below get the same
        ' ordering and are then cut to topGroups.
        Dim byPriority As Object = (From kv In byPri Order By kv.Value Descending
                                    Select New With {.priority = kv.Key, .count = kv.Value}).ToList()
        Dim byGroupList As Object = (From kv In byGroup Order By kv.Value Descending Take topGroups
                                     Select New With {.[group] = kv.Key, .count = kv.Value}).ToList()

        Dim bandBreakdown As New System.Collections.Generic.List(Of Object)
        ' Band rows follow the configured band order and appear even with a zero count, so every
        ' target is shown. Without a band config the list stays empty.
        If bandMap IsNot Nothing AndAlso bandMap.Bands IsNot Nothing Then
            For Each B As AlarmAnalyticsBand In bandMap.Bands
                If B Is Nothing Then Continue For
                Dim cnt As Integer = If(byBand.ContainsKey(B.Name), byBand(B.Name), 0)
                Dim actualPct As Double = If(total > 0, (CDbl(cnt) / CDbl(total)) * 100.0, 0.0)
                ' Deviation is actual minus target in percentage points. For example, 30% against
                ' a 20% target gives +10 and a 'watch' rating.
                Dim dev As Double = actualPct - B.TargetPercent
                bandBreakdown.Add(New With {.band = B.Name, .count = cnt, .percent = Math.Round(actualPct, 2),
                    .targetPercent = B.TargetPercent, .deviation = Math.Round(dev, 1), .rating = BandRating(dev)})
            Next
            ' Rows matching no band were tallied under this name by ClassifyBand. They get a row
            ' only when some exist, with zero target and zero deviation.
            Dim unb As String = If(bandMap.UnmatchedBandName, "Unclassified")
            Dim uCnt As Integer = If(byBand.ContainsKey(unb), byBand(unb), 0)
            If uCnt > 0 Then
                Dim uPct As Double = If(total > 0, (CDbl(uCnt) / CDbl(total)) * 100.0, 0.0)
                bandBreakdown.Add(New With {.band = unb, .count = uCnt, .percent = Math.Round(uPct, 2),
                    .targetPercent = 0.0, .deviation = 0.0, .rating = "unclassified"})
            End If
        End If

        ' totalWindows reports the bin count. The targets block grades the average rate as good up
        ' to 1 and watch up to 2 per ten minutes, and the flood share as good up to 1% and watch
        ' up to 5%.
        Return New With {
            .annunciations = total,
            .window = New With {
                .[from] = fromTime.ToString("yyyy-MM-dd HH:mm:ss"),
                .[to] = toTime.ToString("yyyy-MM-dd HH:mm:ss"),
                .analyzedTo = spanTo.ToString("yyyy-MM-dd HH:mm:ss"),
                .capped = capped,
                .analyzedMinutes = Math.Round(spanMin, 1),
                .analyzedDays = Math.Round(spanDays, 2)},
            .rate = New With {
                .avgPer10Min = Math.Round(activationsPer10Min, 3),
                .avgPerDay = Math.Round(activationsPerDay, 1),
                .peakPer10Min = peakBin,
                .floodPercent = Math.Round(floodedBinsPct, 2),
                .floodWindows = floodedBins,
                .totalWindows = binMinutes},
            .targets = New With {
                .avgPer10Min = New With {.target = 1, .manageable = 2, .rating = Assess(activationsPer10Min, 1.0, 2.0)},
                .peakPer10Min = New With {.target = FloodThresholdPer10Min, .rating = If(peakBin <= FloodThresholdPer10Min, "good", "high")},
                .floodPercent = New With {.target = 1, .rating = Assess(floodedBinsPct, 1.0, 5.0)}},
            .priorityCounts = byPriority,
            .topGroups = byGroupList,
            .bandDistribution = bandBreakdown}
    End Function

    ''' <summary>
    ''' Thresholds are inclusive. With good 1 and watch 2, a value of 1.0 is good, 1.5 is watch and
    ''' 2.1 is high.
    ''' </summary>
    Private Function Assess(ByVal v As Double, ByVal good As Double, ByVal watch As Double) As String
        If v <= good Then Return "good"
        If v <= watch Then Return "watch"
        Return "high"
    End Function

    ''' <summary>
    ''' Returns the first band in list order that matches, so overlapping bands resolve to the
    ''' earlier one. MatchBy defaults to priority, and any mode other than 'group' uses the
    ''' inclusive MinPriority to MaxPriority range. Group mode compares trimmed names ignoring case.
    ''' </summary>
    Private Function ClassifyBand(ByVal cfg As AlarmAnalyticsConfig, ByVal priority As Long, ByVal group As String) As String
        ' Without a band list every row lands in 'Unclassified'. Compute does not report it in
        ' that case, because it builds the breakdown only when bands exist.
        If cfg Is Nothing OrElse cfg.Bands Is Nothing Then Return "Unclassified"
        Dim mode As String = (If(cfg.MatchBy, "priority")).Trim().ToLowerInvariant()
        For Each B As AlarmAnalyticsBand In cfg.Bands
            If B Is Nothing Then Continue For
            If mode = "group" Then
                If B.Groups IsNot Nothing Then
                    For Each g As String In B.Groups
                        If String.Equals((If(g, "")).Trim(), (If(group, "")).Trim(), StringComparison.OrdinalIgnoreCase) Then Return B.Name
                    Next
                End If
            Else
                If priority >= B.MinPriority AndAlso priority <= B.MaxPriority Then Return B.Name
            End If
        Next
        ' A null UnmatchedBandName falls back to 'Unclassified', the same fallback Compute uses
        ' when looking up that count.
        Return If(cfg.UnmatchedBandName, "Unclassified")
    End Function

    ''' <summary>
    ''' The rating is symmetric around the target, whether actual is over or under. Within 5 points
    ''' is good, within 15 is watch, and anything beyond is off.
    ''' </summary>
    Private Function BandRating(ByVal deviation As Double) As String
        Dim absDev As Double = Math.Abs(deviation)
        If absDev <= 5.0 Then Return "good"
        If absDev <= 15.0 Then Return "watch"
        Return "off"
    End Function

    ' ---------------- tolerant value extraction ----------------
    Private Function GetBool(ByVal r As System.Collections.Generic.Dictionary(Of String, Object), ByVal key As String) As Boolean
        Dim v As Object = Nothing
        If r.TryGetValue(key, v) AndAlso TypeOf v Is Boolean Then Return CBool(v)
        Return False
    End Function

    Private Function GetDate(ByVal r As System.Collections.Generic.Dictionary(Of String, Object), ByVal key As String, ByRef result As Date) As Boolean
        Dim v As Object = Nothing
        If r.TryGetValue(key, v) AndAlso TypeOf v Is Date Then
            result = CDate(v)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Convert.ToInt64 accepts numeric types and numeric strings. Anything that throws, and a
    ''' missing or null value, gives 0.
    ''' </summary>
    Private Function GetLong(ByVal r As System.Collections.Generic.Dictionary(Of String, Object), ByVal key As String) As Long
        Dim v As Object = Nothing
        If r.TryGetValue(key, v) AndAlso v IsNot Nothing Then
            Try
                Return Convert.ToInt64(v)
            Catch

            End Try
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Non-null values are turned into strings and trimmed. Blank results share the '(none)'
    ''' bucket.
    ''' </summary>
    Private Function GetStr(ByVal r As System.Collections.Generic.Dictionary(Of String, Object), ByVal key As String) As String
        Dim v As Object = Nothing
        If r.TryGetValue(key, v) AndAlso v IsNot Nothing Then
            Dim s As String = v.ToString().Trim()
            If s <> "" Then Return s
        End If
        Return "(none)"
    End Function

End Module
