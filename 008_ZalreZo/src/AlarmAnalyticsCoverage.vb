''' <summary>
''' Classifies each configured alarm as analyzable, degraded or excluded by checking it against the
''' logging groups that would record it, then tallies the outcome. Compute keeps only groups with
''' logging on and a DB or CSV target, runs EvaluateOne for every alarm against that list, and
''' counts the states along with the first reason of each alarm that is not analyzable. EvaluateOne
''' checks each group's type, alarm-group and priority filters. It returns at the first fully
''' matching DB group that logs onsets and has nothing degrading; otherwise it keeps the degraded
''' match with the fewest reasons, or failing that the closest miss.
''' </summary>
Friend Module AlarmAnalyticsCoverage
    ''' <summary>
    ''' A group that removes old data sooner than this many days gets a short-retention degrade
    ''' reason.
    ''' </summary>
    Private Const MinUsefulRetentionDays As Integer = 30

    Friend Class ConfiguredAlarm
        Public Property TagPath As String
        Public Property LimitType As String
        Public Property Group As String
        Public Property Priority As Integer
        Public Property EnabledByTag As Boolean
    End Class

    Friend Class GroupCoverage
        Public Property Name As String
        Public Property LoggingActive As Boolean
        Public Property LogToDB As Boolean
        Public Property LogToCSV As Boolean
        Public Property ActivateByTag As Boolean
        Public Property AlarmGroups As List(Of String)
        Public Property MinPriority As Integer
        Public Property MaxPriority As Integer
        Public Property IncludeActiveAlarm As Boolean
        Public Property IncludeNotActiveAlarm As Boolean
        Public Property LogOneRecordPerAlarm As Boolean
        Public Property RemoveOldData As Boolean
        Public Property RemoveOldDataDays As Integer
        Public Property IncludeByType As Dictionary(Of String, Boolean)
    End Class

    Friend Class AlarmCoverage
        Public Property TagPath As String
        Public Property LimitType As String
        Public Property Group As String
        Public Property Priority As Integer
        Public Property EnabledByTag As Boolean
        Public Property State As String
        Public Property Reasons As List(Of String)
        Public Property CoveredBy As String
    End Class

    Friend Class ReasonCount
        Public Property Reason As String
        Public Property Count As Integer
    End Class

    Friend Class CoverageResult
        Public Property Total As Integer
        Public Property Analyzable As Integer
        Public Property Degraded As Integer
        Public Property Excluded As Integer
        Public Property Reasons As List(Of ReasonCount)
        Public Property Alarms As List(Of AlarmCoverage)
    End Class

    Friend Function Compute(alarms As List(Of ConfiguredAlarm), groups As List(Of GroupCoverage)) As CoverageResult
        Dim res As New CoverageResult With {.Alarms = New List(Of AlarmCoverage), .Reasons = New List(Of ReasonCount)}
        ' A null input is treated as empty, so the result always carries lists, and a null alarm
        ' list gives a Total of 0.
        If alarms Is Nothing Then alarms = New List(Of ConfiguredAlarm)
        If groups Is Nothing Then groups = New List(Of GroupCoverage)
        ' Null entries and inactive groups are dropped here. If none survive, every alarm is
        ' excluded with "no active logging group".
        Dim usable As List(Of GroupCoverage) = groups.Where(Function(g) g IsNot Nothing AndAlso g.LoggingActive AndAlso (g.LogToDB OrElse g.LogToCSV)).ToList()
        Dim reasonCounts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        For Each a In alarms
            Dim ac = EvaluateOne(a, usable)
            res.Alarms.Add(ac)
            Select Case ac.State
                Case "analyzable" : res.Analyzable += 1
                Case "degraded" : res.Degraded += 1
                Case Else : res.Excluded += 1
            End Select
            ' Only the first reason is tallied. For example, a degraded alarm with reasons
            ' ["transitions collapsed…", "short retention (7d)"] counts once under "transitions
            ' collapsed…". An excluded alarm always has exactly one reason.
            If ac.State <> "analyzable" AndAlso ac.Reasons IsNot Nothing AndAlso ac.Reasons.Count > 0 Then
                Dim k = ac.Reasons(0)
                reasonCounts(k) = If(reasonCounts.ContainsKey(k), reasonCounts(k), 0) + 1
            End If
        Next
        res.Total = alarms.Count
        ' Reason totals are listed from most to least frequent.
        res.Reasons = reasonCounts.OrderByDescending(Function(kv) kv.Value).Select(Function(kv) New ReasonCount With {.Reason = kv.Key, .Count = kv.Value}).ToList()
        Return res
    End Function

    Private Function EvaluateOne(a As ConfiguredAlarm, usable As List(Of GroupCoverage)) As AlarmCoverage
        ' The alarm starts as excluded with an empty CoveredBy; only the analyzable and degraded
        ' outcomes fill in a group name.
        Dim ac As New AlarmCoverage With {.TagPath = a.TagPath, .LimitType = a.LimitType, .Group = a.Group, .Priority = a.Priority, .EnabledByTag = a.EnabledByTag, .State = "excluded", .Reasons = New List(Of String), .CoveredBy = ""}
        If usable.Count = 0 Then
            ac.Reasons.Add("no active logging group")
            Return ac
        End If
        Dim bestDegraded As List(Of String) = Nothing, bestDegradedGroup As String = ""
        ' The rank starts at -1 so the first group that misses always sets the reason.
        Dim bestMissRank As Integer = -1, bestMissReason As String = "not covered by any logging group"
        For Each g In usable
            Dim typeOk As Boolean = TypeIncluded(g, a.LimitType)
            Dim grpOk As Boolean = GroupMatches(g, a.Group)
            Dim priOk As Boolean = (a.Priority >= g.MinPriority AndAlso a.Priority <= g.MaxPriority)
            ' A group covers the alarm only when all three filters pass. The first clean DB group
            ' ends the search, so group order decides CoveredBy when several groups are clean.
            If typeOk AndAlso grpOk AndAlso priOk Then
                If g.LogToDB AndAlso g.IncludeActiveAlarm Then
                    Dim dr = DegradeReasons(g)
                    If dr.Count = 0 Then
                        ac.State = "analyzable" : ac.CoveredBy = g.Name : ac.Reasons = New List(Of String)
                        Return ac
                    Else
                        TrackDegraded(dr, g.Name, bestDegraded, bestDegradedGroup)
                    End If
                ElseIf g.LogToDB Then
                    Dim dr As New List(Of String) From {"onsets not logged (Include Active Alarm off)"}
                    dr.AddRange(DegradeReasons(g))
                    TrackDegraded(dr, g.Name, bestDegraded, bestDegradedGroup)
                Else
                    Dim dr As New List(Of String) From {"logged to CSV only (analytics can't query)"}
                    dr.AddRange(DegradeReasons(g))
                    TrackDegraded(dr, g.Name, bestDegraded, bestDegradedGroup)
                End If
            Else
                ' This counts the passed filters, at most 2 here. Because the comparison is
                ' strict, the earliest group with the highest count supplies the reason. For
                ' example, group A passes type only (1) and group B passes type and group (2), so
                ' the reason comes from B: "outside the priority filter".
                Dim m = (If(typeOk, 1, 0) + If(grpOk, 1, 0) + If(priOk, 1, 0))
                If m > bestMissRank Then
                    bestMissRank = m : bestMissReason = FirstMiss(typeOk, grpOk, priOk)
                End If
            End If
        Next
        ' Any degraded match outranks every miss, so an alarm is excluded only when no usable
        ' group matched.
        If bestDegraded IsNot Nothing Then
            ac.State = "degraded" : ac.CoveredBy = bestDegradedGroup : ac.Reasons = bestDegraded
        Else
            ac.State = "excluded" : ac.Reasons = New List(Of String) From {bestMissReason}
        End If
        Return ac
    End Function

    Private Sub TrackDegraded(dr As List(Of String), groupName As String, ByRef bestDegraded As List(Of String), ByRef bestDegradedGroup As String)
        ' The strict comparison keeps the first group among lists of equal length. For example, a
        ' 2-reason group followed by a 1-reason group picks the second group.
        If bestDegraded Is Nothing OrElse dr.Count < bestDegraded.Count Then bestDegraded = dr : bestDegradedGroup = groupName
    End Sub

    Private Function DegradeReasons(g As GroupCoverage) As List(Of String)
        Dim dr As New List(Of String)
        If g.LogOneRecordPerAlarm Then dr.Add("transitions collapsed (Log One Record Per Alarm)")
        If Not g.IncludeNotActiveAlarm Then dr.Add("no return-to-normal (durations/chattering unavailable)")
        If g.ActivateByTag Then dr.Add("logging toggled by a tag (possible gaps)")
        ' For example, removal after 7 days adds "short retention (7d)", while 30 days adds
        ' nothing.
        If g.RemoveOldData AndAlso g.RemoveOldDataDays < MinUsefulRetentionDays Then dr.Add("short retention (" & g.RemoveOldDataDays.ToString() & "d)")
        Return dr
    End Function

    Private Function FirstMiss(typeOk As Boolean, groupOk As Boolean, priOk As Boolean) As String
        ' The checks run in the order type, group, priority, which fixes the reported reason when
        ' several filters fail.
        If Not typeOk Then Return "alarm type not logged"
        If Not groupOk Then Return "alarm group not logged"
        If Not priOk Then Return "outside the priority filter"
        Return "not covered by any logging group"
    End Function

    Private Function TypeIncluded(g As GroupCoverage, limitType As String) As Boolean
        ' A missing type map, a blank limit type or an unlisted type all count as not logged. Key
        ' matching follows whatever comparer the caller gave the dictionary.
        If g.IncludeByType Is Nothing OrElse String.IsNullOrEmpty(limitType) Then Return False
        Dim inc As Boolean
        If g.IncludeByType.TryGetValue(limitType, inc) Then Return inc
        Return False
    End Function

    Private Function GroupMatches(g As GroupCoverage, alarmGroup As String) As Boolean
        ' A null or empty group list accepts every alarm group. Otherwise names are trimmed and
        ' compared ignoring case, so a null alarm group matches only blank entries.
        If g.AlarmGroups Is Nothing OrElse g.AlarmGroups.Count = 0 Then Return True
        Dim target As String = If(alarmGroup, "").Trim()
        Return g.AlarmGroups.Any(Function(x) String.Equals(If(x, "").Trim(), target, StringComparison.OrdinalIgnoreCase))
    End Function
End Module
