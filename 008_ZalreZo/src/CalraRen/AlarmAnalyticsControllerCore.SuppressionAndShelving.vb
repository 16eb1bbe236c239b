' Builds the suppression inventory and runs timed shelving for individual alarm conditions. The
' inventory reads every tag and passes each of its six limit conditions through InspectCondition,
' which keeps only conditions with designed suppression or a documented disable, then merges in
' the current shelves; summary counts cover all rows while the alarm list is capped. Shelving
' validates the request, looks the condition up with FindConditionParam and writes the
' date-disable properties on the tag through WriteTagProps. Only then does it record the shelf in
' the shared dictionary, persist it and bump the suppression epoch. Expired shelves are reaped
' before each listing, using the caller's session for the tag writes.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.OASAlarmLog

Namespace CalraRen
Partial Public Class AlarmAnalyticsControllerCore

#Region "REST entity (AlarmAnalyticsController)"

    Public Shared Function GetSuppressionInventory(ByVal session As WebRESTSession) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        Return New OkObjectResult(BuildSuppressionSnapshot(session))
    End Function

    ''' <summary>
    ''' Does not reap expired shelves itself; callers run ReapExpiredShelves first. End times are
    ''' held in UTC and shown here as local wall-clock text.
    ''' </summary>
    Friend Shared Function BuildShelvesSnapshot() As Object
        Dim items As New List(Of Object)
        For Each e As ShelfEntry In ActiveShelves().Values
            If e IsNot Nothing Then
                items.Add(New With {.alarmId = e.Tag & "." & e.Limit, .tag = e.Tag, .limit = e.Limit, .by = e.ByUser,
                                    .reason = e.Reason, .[until] = e.EndUtc.ToLocalTime().ToString("yyyy-MM-dd HH:mm")})
            End If
        Next
        Return New With {.status = "ok", .shelves = items}
    End Function

    Public Shared Function GetShelves(ByVal session As WebRESTSession) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        ' Reaping first means a shelf whose end time has passed, and whose clearing write
        ' succeeds, no longer appears in the list.
        ReapExpiredShelves(session)
        Return New OkObjectResult(BuildShelvesSnapshot())
    End Function

    Friend Shared Function BuildSuppressionSnapshot(ByVal session As WebRESTSession) As Object
        Dim rows As New List(Of SuppressionRow)
        ' Local now is used because ShelveAlarm writes the date-disable start and end to the tag
        ' as local wall-clock times, and InspectCondition compares against those.
        Dim nowT As DateTime = DateTime.Now
        ReapExpiredShelves(session)
        Dim shelves As Dictionary(Of String, ShelfEntry) = ActiveShelves()
        Try
            Dim tags() As ClassTag = OASTags.Tags_GetTags(session.Username, session.CryptPassword, "", True, False, False)
            If tags IsNot Nothing Then
                For Each t As ClassTag In tags
                    If t IsNot Nothing Then
                        Dim path As String = t.FullTagPath()
                        InspectCondition(rows, path, "HiHi", t.HighHighAlarmLimit, nowT, shelves)
                        InspectCondition(rows, path, "Hi", t.HighAlarmLimit, nowT, shelves)
                        InspectCondition(rows, path, "Lo", t.LowAlarmLimit, nowT, shelves)
                        InspectCondition(rows, path, "LoLo", t.LowLowAlarmLimit, nowT, shelves)
                        InspectCondition(rows, path, "Dig", t.DigitalAlarmLimit, nowT, shelves)
                        InspectCondition(rows, path, "ROC", t.ROCAlarmLimit, nowT, shelves)
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any failure while reading or inspecting tags abandons the whole snapshot and returns
            ' only an error object, with no partial rows.
            Return New With {.status = "error", .message = "The alarm configuration could not be read."}
        End Try
        ' dateWindow excludes shelved rows because a shelf is implemented as a date-disable
        ' window; without that filter each shelved alarm would be counted under both shelved and
        ' dateWindow. flagged counts rows with at least one warning.
        Dim summary = New With {
            .byTag = rows.Where(Function(r) r.ByTag).Count(),
            .shelved = rows.Where(Function(r) r.Shelved).Count(),
            .dateWindow = rows.Where(Function(r) r.DateWindow AndAlso Not r.Shelved).Count(),
            .dailyWindow = rows.Where(Function(r) r.DailyWindow).Count(),
            .eventOnly = rows.Where(Function(r) r.EventOnly).Count(),
            .disabled = rows.Where(Function(r) r.Disabled).Count(),
            .flagged = rows.Where(Function(r) r.Flags.Count > 0).Count()}
        ' Only the first 1000 rows are sent, but total and summary cover every row, and capped
        ' tells the client the list was cut.
        Dim cap As Integer = 1000
        Dim items = rows.Take(cap).Select(Function(r) New With {
            .alarmId = r.Tag & "." & r.Limit, .tag = r.Tag, .limit = r.Limit, .group = r.Group, .priority = r.Priority,
            .state = r.State, .byTag = r.ByTag, .enableTag = r.EnableTag, .enableOnFalse = r.EnableOnFalse,
            .dateWindow = r.DateWindow, .dateStart = r.DateStart, .dateEnd = r.DateEnd, .dateActiveNow = r.DateActiveNow,
            .dailyWindow = r.DailyWindow, .dailyStart = r.DailyStart, .dailyEnd = r.DailyEnd,
            .eventOnly = r.EventOnly, .disabled = r.Disabled, .document = r.Document,
            .shelved = r.Shelved, .shelvedBy = r.ShelvedBy, .shelvedReason = r.ShelvedReason, .shelvedUntil = r.ShelvedUntil,
            .flags = r.Flags}).ToList()
        Return New With {.status = "ok", .total = rows.Count, .summary = summary, .alarmsReturned = items.Count, .capped = rows.Count > cap, .alarms = items}
    End Function

    Private Shared Sub InspectCondition(ByVal rows As List(Of SuppressionRow), ByVal path As String, ByVal limitType As String, ByVal p As ClassParameter, ByVal nowT As DateTime, ByVal shelves As Dictionary(Of String, ShelfEntry))
        ' A row is produced only for a condition with designed suppression (by tag, date window,
        ' daily window or event-only) or one that is disabled yet documented by a non-zero
        ' priority or a group. A disabled condition with priority 0 and no group is left out.
        ' Event-only requires the alarm to be enabled, and enable-by-tag stops a condition
        ' counting as disabled.
        If p Is Nothing Then Return
        Dim byTag As Boolean = p.AlarmEnableWithTag
        Dim dateWin As Boolean = p.DateRangeDisable
        Dim dailyWin As Boolean = p.DailyTimeRangeDisable
        Dim eventOnly As Boolean = p.LogAsEvent AndAlso p.AlarmEnable
        Dim disabled As Boolean = Not p.AlarmEnable AndAlso Not byTag
        Dim documented As Boolean = p.AlarmPriority > 0 OrElse Not String.IsNullOrEmpty(p.AlarmGroup)
        If byTag OrElse dateWin OrElse dailyWin OrElse eventOnly OrElse (disabled AndAlso documented) Then
            Dim row As New SuppressionRow With {
                .Tag = path, .Limit = limitType, .Group = If(p.AlarmGroup, ""), .Priority = p.AlarmPriority,
                .ByTag = byTag, .DateWindow = dateWin, .DailyWindow = dailyWin, .EventOnly = eventOnly,
                .Disabled = disabled, .Document = If(p.Document, "")}
            If byTag Then
                row.EnableTag = If(p.AlarmEnableTag, "")
                row.EnableOnFalse = p.AlarmEnableWithTagOnFalse
                If String.IsNullOrWhiteSpace(row.EnableTag) Then
                    row.Flags.Add("enabled-by-tag but no tag configured")
                End If
            End If
            If dateWin Then
                Dim dStart As DateTime = p.DateRangeDisableStart
                Dim dEnd As DateTime = p.DateRangeDisableEnd
                ' A year of 1 or less is taken as an unset date, which covers DateTime.MinValue.
                Dim noStart As Boolean = dStart.Year <= 1
                Dim noEnd As Boolean = dEnd.Year <= 1
                row.DateStart = If(noStart, "", dStart.ToString("yyyy-MM-dd HH:mm"))
                row.DateEnd = If(noEnd, "", dEnd.ToString("yyyy-MM-dd HH:mm"))
                ' Active now only when both ends are set and now lies between them, with both ends
                ' inclusive.
                row.DateActiveNow = Not noStart AndAlso Not noEnd AndAlso nowT >= dStart AndAlso Not (nowT > dEnd)
                ' The ElseIf chain attaches at most one date flag, and the first match wins. An
                ' end before now reports expired even if it is also before the start: a start set
                ' with an end an hour ago gives only the expired flag.
                If noStart AndAlso noEnd Then
                    row.Flags.Add("date-disable on with no start or end date set")
                ElseIf noEnd Then
                    row.Flags.Add("date window has no end date")
                ElseIf dEnd < nowT Then
                    row.Flags.Add("date window expired (flagged but not suppressing)")
                ElseIf Not noStart AndAlso dEnd < dStart Then
                    row.Flags.Add("date window end is before start (misconfigured)")
                End If
            End If
            If dailyWin Then
                ' Hours and minutes are zero-padded, so 7 and 5 show as 07:05.
                row.DailyStart = String.Format("{0:D2}:{1:D2}", p.DailyTimeRangeDisableStartHour, p.DailyTimeRangeDisableStartMinute)
                row.DailyEnd = String.Format("{0:D2}:{1:D2}", p.DailyTimeRangeDisableEndHour, p.DailyTimeRangeDisableEndMinute)
            End If
            Dim shelf As ShelfEntry = Nothing
            ' The key is built the same way as ShelfKey, tag.limit. A null entry in the map is
            ' treated as not shelved.
            If shelves IsNot Nothing AndAlso shelves.TryGetValue(path & "." & limitType, shelf) AndAlso shelf IsNot Nothing Then
                row.Shelved = True
                row.ShelvedBy = shelf.ByUser
                row.ShelvedReason = shelf.Reason
                row.ShelvedUntil = shelf.EndUtc.ToLocalTime().ToString("yyyy-MM-dd HH:mm")
                row.State = "Shelved"
            Else
                ' Shelved outranks every other state. Otherwise the first that applies wins, in
                ' the order Disabled, By tag, Date window, Daily window; Event only is what
                ' remains when none of those hold.
                row.State = If(disabled, "Disabled", If(byTag, "By tag", If(dateWin, "Date window", If(dailyWin, "Daily window", "Event only"))))
            End If
            rows.Add(row)
        End If
    End Sub

    ''' <summary>
    ''' Scans every tag linearly and matches the full path with ordinal, case-sensitive comparison,
    ''' so the first matching tag decides. An unknown limit name on a matching tag returns Nothing
    ''' at once, as do a missing tag and a tag read that returns Nothing.
    ''' </summary>
    Private Shared Function FindConditionParam(ByVal session As WebRESTSession, ByVal tag As String, ByVal limit As String) As ClassParameter
        Dim tags() As ClassTag = OASTags.Tags_GetTags(session.Username, session.CryptPassword, "", True, False, False)
        If tags Is Nothing Then Return Nothing
        For Each t As ClassTag In tags
            If t IsNot Nothing AndAlso String.Equals(t.FullTagPath(), tag, StringComparison.Ordinal) Then
                Select Case limit
                    Case "HiHi"
                        Return t.HighHighAlarmLimit
                    Case "Hi"
                        Return t.HighAlarmLimit
                    Case "Lo"
                        Return t.LowAlarmLimit
                    Case "LoLo"
                        Return t.LowLowAlarmLimit
                    Case "Dig"
                        Return t.DigitalAlarmLimit
                    Case "ROC"
                        Return t.ROCAlarmLimit
                    Case Else
                        Return Nothing
                End Select
            End If
        Next
        Return Nothing
    End Function

    ' Shared tag-property write for shelve, unshelve and expiry.
    Private Shared Function WriteTagProps(ByVal session As WebRESTSession, ByVal tag As String, ByVal names() As String, ByVal vals() As Object) As Boolean
        ' names and vals are parallel arrays: the i-th property name receives the i-th value. The
        ' request is serialized by ClassByteConvert and sent to the Tags configuration. Only a
        ' reply whose first element is exactly Success counts as written, and a reply that is not
        ' an Object array makes DirectCast throw.
        Dim args(2) As Object
        args(0) = tag
        args(1) = names
        args(2) = vals
        Dim payload() As Byte = ClassByteConvert.ToByte(New Object() {1, "SetProperties", args})
        Dim res() As Object = DirectCast(OASConfig.SecureConfigValues(session.Username, session.CryptPassword, "Tags", payload, 3, False, False), Object())
        Return res IsNot Nothing AndAlso res.Length > 0 AndAlso String.Equals(CStr(res(0)), "Success", StringComparison.Ordinal)
    End Function

    Private Shared Function IsoLocal(ByVal d As DateTime) As String
        ' Local wall-clock time with no offset or fraction, for example a time part of 14:05:00.
        ' The same text is written to the tag and returned to the client.
        Return d.ToString("yyyy-MM-ddTHH:mm:ss")
    End Function

    Private Shared Function ShelveError(ByVal msg As String) As IActionResult
        Return New OkObjectResult(New With {.status = "error", .message = msg})
    End Function

    Public Shared Function ShelveAlarm(ByVal session As WebRESTSession, ByVal tag As String, ByVal limit As String, ByVal minutes As Integer, ByVal reason As String, ByVal confirmCritical As Boolean) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        ' Limit names are matched case-sensitively against the six known names, which also become
        ' property-name prefixes in the write below.
        If String.IsNullOrWhiteSpace(tag) OrElse Not ValidLimits.Contains(limit) Then
            Return ShelveError("tag and a valid limit (HiHi/Hi/Lo/LoLo/Dig/ROC) are required.")
        End If
        If String.IsNullOrWhiteSpace(reason) Then Return ShelveError("A reason is required to shelve an alarm.")
        ' The duration must be between 1 and MaxShelfMinutes inclusive, so 480 is accepted and 481
        ' refused.
        If minutes <= 0 OrElse minutes > MaxShelfMinutes Then
            Return ShelveError(String.Format("Shelve duration must be between 1 and {0} minutes.", MaxShelfMinutes))
        End If
        Dim p As ClassParameter = FindConditionParam(session, tag, limit)
        If p Is Nothing Then Return ShelveError("Alarm condition not found.")
        EnsureShelvesLoaded()
        Dim key As String = ShelfKey(tag, limit)
        Dim alreadyShelved As Boolean
        ' Only membership is read under the lock, and the checks below use this snapshot. An
        ' already-shelved alarm has DateRangeDisable set by its shelf, so the date-window and
        ' not-enabled checks let it through, which allows a shelf to be renewed.
        SyncLock _shelfLock
            alreadyShelved = _shelves.ContainsKey(key)
        End SyncLock
        If p.AlarmEnableWithTag Then
            Return ShelveError("This alarm is enabled by a tag (designed suppression); shelving would conflict.")
        End If
        If p.DailyTimeRangeDisable Then
            Return ShelveError("This alarm has a daily disable window (designed suppression); shelving would conflict.")
        End If
        If p.DateRangeDisable AndAlso Not alreadyShelved Then
            Return ShelveError("This alarm already has a configured date-disable window.")
        End If
        If Not p.AlarmEnable AndAlso Not alreadyShelved Then
            Return ShelveError("This alarm is not enabled; there is nothing to shelve.")
        End If
        ' Priorities at or above 900 stop here with confirm-required and nothing written; the
        ' client repeats the call with confirmCritical set.
        If p.AlarmPriority >= CriticalPriorityFloor AndAlso Not confirmCritical Then
            Return New OkObjectResult(New With {.status = "confirm-required", .message = "This is a Critical-priority alarm. Confirm to shelve it.", .priority = p.AlarmPriority})
        End If
        Dim startT As DateTime = DateTime.Now
        ' Example: 30 minutes requested at 14:00 local gives an end of 14:30. The tag gets local
        ' text, while the shelf entry keeps both times in UTC.
        Dim endT As DateTime = startT.AddMinutes(minutes)
        ' The tag is written before the dictionary, so a rejected write leaves no shelf record
        ' behind.
        If Not WriteTagProps(session, tag,
                             New String() {limit & "_DateRangeDisable", limit & "_DateRangeDisableStart", limit & "_DateRangeDisableEnd"},
                             New Object() {"True", IsoLocal(startT), IsoLocal(endT)}) Then
            Return ShelveError("The engine rejected the shelve write.")
        End If
        SyncLock _shelfLock
            ' Renewing overwrites the earlier entry, replacing the user, the reason and both
            ' times.
            _shelves(key) = New ShelfEntry With {.Tag = tag, .Limit = limit, .ByUser = session.Username, .Reason = reason.Trim(),
                                                 .StartUtc = startT.ToUniversalTime(), .EndUtc = endT.ToUniversalTime()}
        End SyncLock
        PersistShelves()
        BumpSuppressionEpoch()
        Return New OkObjectResult(New With {.status = "ok", .shelvedUntil = IsoLocal(endT), .byUser = session.Username})
    End Function

    Public Shared Function UnshelveAlarm(ByVal session As WebRESTSession, ByVal tag As String, ByVal limit As String) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        If String.IsNullOrWhiteSpace(tag) OrElse Not ValidLimits.Contains(limit) Then
            Return ShelveError("tag and a valid limit are required.")
        End If
        EnsureShelvesLoaded()
        Dim key As String = ShelfKey(tag, limit)
        SyncLock _shelfLock
            ' Only shelves recorded in this map can be undone here; a date-disable set by other
            ' means is left alone.
            If Not _shelves.ContainsKey(key) Then Return ShelveError("That alarm is not shelved.")
        End SyncLock
        ' Only the disable flag is cleared; the start and end values written at shelve time stay
        ' on the tag.
        If Not WriteTagProps(session, tag, New String() {limit & "_DateRangeDisable"}, New Object() {"False"}) Then
            Return ShelveError("The engine rejected the unshelve write.")
        End If
        ' The entry is removed only after the engine accepts the write, so a failed unshelve
        ' leaves the shelf in place.
        SyncLock _shelfLock
            _shelves.Remove(key)
        End SyncLock
        PersistShelves()
        BumpSuppressionEpoch()
        Return New OkObjectResult(New With {.status = "ok"})
    End Function

    ' Clears the date-disable of every shelf whose end time has passed.
    Friend Shared Sub ReapExpiredShelves(ByVal session As WebRESTSession)
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return
        EnsureShelvesLoaded()
        Dim nowUtc As DateTime = DateTime.UtcNow
        Dim expired As New List(Of ShelfEntry)
        SyncLock _shelfLock
            ' Expired entries are collected under the lock and written afterwards, so the tag
            ' writes run without holding _shelfLock. An EndUtc equal to now already counts as
            ' expired.
            For Each kv As KeyValuePair(Of String, ShelfEntry) In _shelves
                If kv.Value IsNot Nothing AndAlso kv.Value.EndUtc <= nowUtc Then
                    expired.Add(kv.Value)
                End If
            Next
        End SyncLock
        Dim changed As Boolean = False
        For Each e As ShelfEntry In expired
            ' A rejected write or an exception keeps the entry, so the next call retries it. The
            ' exception is swallowed so that one bad tag does not stop the rest.
            Try
                If WriteTagProps(session, e.Tag, New String() {e.Limit & "_DateRangeDisable"}, New Object() {"False"}) Then
                    SyncLock _shelfLock
                        _shelves.Remove(ShelfKey(e.Tag, e.Limit))
                    End SyncLock
                    changed = True
                End If
            Catch ex As Exception
            End Try
        Next
        ' The file is rewritten and the epoch bumped only when at least one shelf was removed.
        If changed Then
            PersistShelves()
            BumpSuppressionEpoch()
        End If
    End Sub

#End Region
End Class
End Namespace
