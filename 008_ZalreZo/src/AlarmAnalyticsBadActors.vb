Option Strict On
Option Explicit On

'---------------------------------------------------------------------------
' AlarmAnalyticsBadActors.vb
'
' Aggregator for the BadActors report card.
'
' Ranks alarms by total onset count and computes:
'   - count                : total onsets
'   - percentOfTotal       : this alarm's share of all onsets in window
'   - avgTimeInAlarmSec    : mean ClearedDateTime - AlarmDateTime
'   - maxPerMinute         : max onsets in any single minute
'   - chattering           : maxPerMinute >= 3
'
' The caller pre-fetches the full row set in window.
'
' Cap awareness is propagated from the caller: when the row set is at the
' cap, the percentages are computed against the rows actually fetched, and
' a "capped" flag is emitted so the UI can warn the user.
'---------------------------------------------------------------------------
Module AlarmAnalyticsBadActors

	' Threshold for "chattering" — alarm fires this many times per minute or
	' more often at peak.
	Private Const ChatterOnsetsPerMinute As Integer = 3

	Friend Function Compute(ByVal rows As List(Of Dictionary(Of String, Object)), ByVal fromTime As Date, ByVal toTime As Date, ByVal topN As Integer, ByVal capped As Boolean) As Object
		' A zero or negative topN falls back to 10.
		If topN <= 0 Then topN = 10

		Dim agg As New Dictionary(Of String, ActorAgg)
		Dim totalOnsets As Integer = 0
		Dim latestDate As Date = fromTime

		If rows IsNot Nothing Then
			For Each r In rows
				Dim aid As String = GetStr(r, "AlarmID")
				' A row without an AlarmID is skipped entirely. It adds nothing to the totals
				' or to the latest alarm time.
				If aid = "" Then Continue For

				Dim a As ActorAgg = Nothing
				If Not agg.TryGetValue(aid, a) Then
					a = New ActorAgg()
					agg(aid) = a
				End If

				' The last non-empty Priority, AlarmGroup and AlarmType seen for an alarm win.
				If r.ContainsKey("Priority") AndAlso r("Priority") IsNot Nothing Then a.Priority = r("Priority")
				Dim g As String = GetStr(r, "AlarmGroup")
				If g <> "" Then a.Group = g
				Dim t As String = GetStr(r, "AlarmType")
				If t <> "" Then a.AlarmType = t

				Dim ad As Date
				Dim hasAd As Boolean = GetDate(r, "AlarmDateTime", ad)
				If hasAd AndAlso ad > latestDate Then latestDate = ad

				' Onset = Active=True and Acked=False.
				If GetBool(r, "Active") AndAlso Not GetBool(r, "Acked") Then
					' The total counts every onset, but only onsets with an AlarmDateTime
					' enter the per-alarm count. Per-alarm percentages can therefore sum to
					' less than 100.
					If hasAd Then a.OnsetTimes.Add(ad)
					totalOnsets += 1
				End If

				' Duration: clear time - alarm time (seconds).
				Dim cd As Date
				If GetDate(r, "ClearedDateTime", cd) Then
					If hasAd Then
						' Durations come from every row that has both dates, not only onset
						' rows. A clear earlier than the alarm is dropped.
						Dim durSec = (cd - ad).TotalSeconds
						If durSec >= 0 Then a.Durations.Add(durSec)
					End If
				End If
			Next
		End If

		' Window upper bound: when capped (and onsets were found), the latest
		' alarm time seen; otherwise toTime.
		Dim provenThrough As Date = latestDate
		' When capped with onsets, analyzedTo is the latest AlarmDateTime of any dated row,
		' not only onset rows. It stays at fromTime if no row had a date.
		If Not capped OrElse totalOnsets = 0 Then provenThrough = toTime

		' Build alarm objects
		Dim allActors = agg.Select(Function(kv) BuildActor(kv.Key, kv.Value, totalOnsets))

		' Sort by count desc, take top N
		Dim topActors As List(Of ActorRow) = allActors _
			.OrderByDescending(Function(a) a.count) _
			.Take(topN) _
			.ToList()

		' Share of total (denominator = total onsets across ALL alarms in window)
		Dim shareOfTotal As Double = 0.0
		If totalOnsets > 0 Then
			Dim topSum As Integer = topActors.Sum(Function(a) a.count)
			shareOfTotal = CDbl(topSum) / CDbl(totalOnsets) * 100.0
		End If

		Return New With {
			.totalAnnunciations = totalOnsets,
			.distinctAlarms = agg.Count,
			.topSharePercent = Math.Round(shareOfTotal, 1),
			.window = New With {
				.from = fromTime.ToString("yyyy-MM-dd HH:mm:ss"),
				.[to] = toTime.ToString("yyyy-MM-dd HH:mm:ss"),
				.analyzedTo = provenThrough.ToString("yyyy-MM-dd HH:mm:ss"),
				.capped = capped
			},
			.actors = topActors.Select(Function(a) New With {
				.alarmId = a.alarmId,
				.alarmType = a.alarmType,
				.group = a.group,
				.priority = a.priority,
				.count = a.count,
				.percentOfTotal = a.percentOfTotal,
				.avgTimeInAlarmSec = a.avgTimeInAlarmSec,
				.maxPerMinute = a.maxPerMinute,
				.chattering = a.chattering
			}).ToList()
		}
	End Function

	Private Function BuildActor(ByVal aid As String, ByVal agg As ActorAgg, ByVal totalOnsets As Integer) As ActorRow
		Dim row As New ActorRow()
		row.alarmId = aid
		row.alarmType = agg.AlarmType
		row.group = If(agg.Group, "(none)")
		row.priority = agg.Priority
		row.count = agg.OnsetTimes.Count
		' Rounded to 2 places. For example, 7 of 40 onsets gives 17.5.
		row.percentOfTotal = If(totalOnsets > 0, Math.Round(CDbl(row.count) / CDbl(totalOnsets) * 100.0, 2), 0.0)
		' The average is boxed as Object so that an alarm with no usable duration reports
		' Nothing rather than 0.
		row.avgTimeInAlarmSec = If(agg.Durations.Count > 0, CType(Math.Round(agg.Durations.Average(), 2), Object), Nothing)
		row.maxPerMinute = MaxOnsetsPerMinute(agg.OnsetTimes)
		row.chattering = (row.maxPerMinute >= ChatterOnsetsPerMinute)
		Return row
	End Function

	' Largest number of onsets that fall into any single 1-minute bucket.
	Private Function MaxOnsetsPerMinute(ByVal times As List(Of Date)) As Integer
		If times Is Nothing OrElse times.Count = 0 Then Return 0
		Dim buckets As New Dictionary(Of Long, Integer)
		Dim best As Integer = 0
		For Each t In times
			' Integer division puts onsets in fixed calendar minutes, not a sliding 60-second
			' window. Onsets at 12:00:58, 12:00:59 and 12:01:00 give 2, not 3, so chattering
			' can be missed across a minute edge.
			Dim key As Long = t.Ticks \ TimeSpan.TicksPerMinute
			Dim n As Integer
			If buckets.ContainsKey(key) Then
				n = buckets(key) + 1
			Else
				n = 1
			End If
			buckets(key) = n
			If n > best Then best = n
		Next
		Return best
	End Function

	Private Function GetBool(ByVal r As Dictionary(Of String, Object), ByVal key As String) As Boolean
		Dim v As Object = Nothing
		' Only a real Boolean counts. A string such as "True" reads as False.
		If r.TryGetValue(key, v) AndAlso TypeOf v Is Boolean Then Return CBool(v)
		Return False
	End Function

	Private Function GetDate(ByVal r As Dictionary(Of String, Object), ByVal key As String, ByRef result As Date) As Boolean
		Dim v As Object = Nothing
		If r.TryGetValue(key, v) AndAlso TypeOf v Is Date Then
			result = CDate(v)
			Return True
		End If
		Return False
	End Function

	Private Function GetStr(ByVal r As Dictionary(Of String, Object), ByVal key As String) As String
		Dim v As Object = Nothing
		If r.TryGetValue(key, v) AndAlso v IsNot Nothing Then
			Return v.ToString().Trim()
		End If
		Return ""
	End Function

	Private Class ActorAgg
		Public OnsetTimes As New List(Of Date)
		Public Durations As New List(Of Double)
		Public Priority As Object = Nothing
		Public Group As String = Nothing
		Public AlarmType As String = Nothing
	End Class

	Private Class ActorRow
		Public alarmId As String
		Public alarmType As String
		Public group As String
		Public priority As Object
		Public count As Integer
		Public percentOfTotal As Double
		Public avgTimeInAlarmSec As Object
		Public maxPerMinute As Integer
		Public chattering As Boolean
	End Class

End Module
