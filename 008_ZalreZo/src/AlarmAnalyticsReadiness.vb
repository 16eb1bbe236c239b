' Turns one alarm logging group's settings into an ordered list of ReadinessCheck items, and rolls
' such a list up to a single grade. The settings are read through a key-to-string function that
' the caller supplies. Evaluate reads each setting through Norm, IsOn and GetInt, so a missing or
' null value acts as blank text: a switch reads as off and a number falls back to its default.
' Each check carries an id, a status of blocker, warning or ok, user-facing text and the settings
' key it concerns. Grade then reduces the statuses to NotReady, Degraded or Ready.
Option Explicit On
Option Strict On

Module AlarmAnalyticsReadiness

    ''' <summary>
    ''' Upper bound that counts as no maximum priority filter. A MaxPriority at or above it, or one
    ''' that is missing or unparsable (which defaults to it), is treated as open.
    ''' </summary>
    Private Const MaxPriorityOpen As Integer = 1000000
    ''' <summary>
    ''' Retention shorter than this many days draws a warning. For example, 29 warns and 30 is ok.
    ''' </summary>
    Private Const MinUsefulRetentionDays As Integer = 30

    ' High-res timestamps matter for chattering / very-short-cycle analysis;
    ' this check is gated to the SQL-backed providers listed here.
    Private ReadOnly s_HighResGatedProviders As New System.Collections.Generic.HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase) From {"SQLServer", "SQLServerDesktop_MDSE", "Oracle"}

    ''' <summary>
    ''' A null from the reader becomes an empty string and surrounding whitespace is removed, so
    ''' every later comparison sees trimmed text.
    ''' </summary>
    Private Function Norm(getValue As System.Func(Of String, String), ByVal key As String) As String
        Return (If(getValue(key), "")).Trim()
    End Function

    ''' <summary>
    ''' Case-insensitive truthy test. ' Yes ' trims and lowers to 'yes' and counts as on, while
    ''' 'on', 'y', blank or any other text counts as off.
    ''' </summary>
    Private Function IsOn(getValue As System.Func(Of String, String), ByVal key As String) As Boolean
        Dim v As String = Norm(getValue, key).ToLowerInvariant()
        Return v = "true" OrElse v = "1" OrElse v = "yes"
    End Function

    ''' <summary>
    ''' Returns dflt when the trimmed value is not a whole Integer. For example, '90 ' parses to 90,
    ''' but '90.5' or an empty value gives dflt.
    ''' </summary>
    Private Function GetInt(getValue As System.Func(Of String, String), ByVal key As String, ByVal dflt As Integer) As Integer
        Dim n As Integer
        If Integer.TryParse(Norm(getValue, key), n) Then Return n
        Return dflt
    End Function

    ''' <summary>Roll a readiness checklist up to an overall grade: any blocker -> NotReady,
    '''   else any warning -> Degraded, else Ready.</summary>
    Friend Function Grade(ByVal checks As System.Collections.Generic.List(Of ReadinessCheck)) As String
        ' A null or empty list grades Ready. Status is compared case-sensitively, so 'Blocker'
        ' counts as neither a blocker nor a warning.
        If checks Is Nothing Then Return "Ready"
        If checks.Any(Function(c) c.Status = "blocker") Then Return "NotReady"
        If checks.Any(Function(c) c.Status = "warning") Then Return "Degraded"
        Return "Ready"
    End Function

    ''' <summary>
    ''' One line of the checklist. Field holds the settings key the check concerns and is passed
    ''' straight through to callers.
    ''' </summary>
    Friend Class ReadinessCheck
        Public Property Id As String
        Public Property Status As String      ' "blocker" | "warning" | "ok"
        Public Property Title As String
        Public Property Detail As String
        Public Property [Field] As String
        Public Sub New(ByVal id As String, ByVal status As String, ByVal title As String, ByVal detail As String, ByVal field As String)
            Me.Id = id
            Me.Status = status
            Me.Title = title
            Me.Detail = detail
            Me.[Field] = field
        End Sub
    End Class

    ''' <summary>Evaluate one alarm logging group's settings into a grouped readiness checklist.
    '''   Pure function over a getValue(key) -> current string value reader, so it is reusable
    '''   against live controls or any other settings source. Covers the static switch config
    '''   that drives analytics coverage/quality (what will be captured and how). Band coverage
    '''   is reported live from the data by the summary; retention and destination are also here.</summary>
    Friend Function Evaluate(getValue As System.Func(Of String, String)) As System.Collections.Generic.List(Of ReadinessCheck)
        ' Checks are appended in a fixed order: logging-active, log-destination,
        ' transition-history, log-onsets, log-returns, priority-window, retention,
        ' timestamp-resolution. Two of them are conditional, so the list holds six to eight
        ' entries.
        Dim r As New System.Collections.Generic.List(Of ReadinessCheck)

        ' Read once here because the destination, transition-history and timestamp checks all
        ' depend on these two switches.
        Dim logToDB As Boolean = IsOn(getValue, "LogToDB")
        Dim logToCSV As Boolean = IsOn(getValue, "LogToCSV")

        ' ---- Logging active -------------------------------------------------
        If Not IsOn(getValue, "LoggingActive") Then
            r.Add(New ReadinessCheck("logging-active", "blocker", "Logging enabled",
                "This group's logging is turned off, so no alarm history is being recorded. Turn Logging Active on.", "LoggingActive"))
        Else
            r.Add(New ReadinessCheck("logging-active", "ok", "Logging enabled", "This group is actively logging.", "LoggingActive"))
        End If

        ' ---- Log destination (database is the analytics source) -------------
        If Not logToDB AndAlso Not logToCSV Then
            r.Add(New ReadinessCheck("log-destination", "blocker", "Log destination",
                "No destination is selected. Enable Log to Database (recommended for analytics) or Log to CSV.", "LogToDB"))
        ElseIf logToDB Then
            ' Database logging is ok whether or not CSV is also on. Only CSV without a database
            ' reaches the warning below, and both point Field at LogToDB.
            r.Add(New ReadinessCheck("log-destination", "ok", "Log destination",
                "Alarm history is logged to a database, which analytics can query.", "LogToDB"))
        Else
            r.Add(New ReadinessCheck("log-destination", "warning", "Log destination",
                "This group logs to CSV only. Alarm analytics reads history from a database; enable Log to Database for full analytics.", "LogToDB"))
        End If

        ' ---- One record per alarm (update-in-place) — kills transition history
        If logToDB Then
            ' Only evaluated when logging to a database, so this check is absent from the list for
            ' CSV-only or no-destination setups.
            If IsOn(getValue, "LogOneRecordPerAlarm") Then
                r.Add(New ReadinessCheck("transition-history", "blocker", "Transition history",
                    "'Log One Record Per Alarm' updates one row in place, so per-transition history (onset / return-to-normal / ack) is lost. Alarm rate, flood, and chattering can't be computed. Turn it off for analytics.", "LogOneRecordPerAlarm"))
            Else
                r.Add(New ReadinessCheck("transition-history", "ok", "Transition history", "Each alarm state change is logged as its own row.", "LogOneRecordPerAlarm"))
            End If
        End If

        ' ---- Capture onsets / returns ---------------------------------------
        If Not IsOn(getValue, "IncludeActiveAlarm") Then
            r.Add(New ReadinessCheck("log-onsets", "blocker", "Alarm onsets logged",
                "'Include Active Alarm' is off, so alarms going into alarm aren't recorded — there is nothing to count. Turn it on.", "IncludeActiveAlarm"))
        Else
            r.Add(New ReadinessCheck("log-onsets", "ok", "Alarm onsets logged", "Alarms going into alarm are recorded.", "IncludeActiveAlarm"))
        End If

        ' A missing return-to-normal is only a warning, whereas missing onsets in the check above
        ' is a blocker.
        If Not IsOn(getValue, "IncludeNotActiveAlarm") Then
            r.Add(New ReadinessCheck("log-returns", "warning", "Return-to-normal logged",
                "'Include Not Active Alarm' is off, so return-to-normal isn't recorded. Time-in-alarm, chattering, and standing-alarm metrics won't be available. Turn it on for full analytics.", "IncludeNotActiveAlarm"))
        Else
            r.Add(New ReadinessCheck("log-returns", "ok", "Return-to-normal logged", "Alarms clearing are recorded.", "IncludeNotActiveAlarm"))
        End If

        ' ---- Priority coverage ----------------------------------------------
        Dim minP As Integer = GetInt(getValue, "MinPriority", 0)
        ' With the defaults, an absent filter is open: min 0 and max MaxPriorityOpen. For example,
        ' min 0 and max 1000000 gives ok, while min 5 or max 500 gives a warning that quotes both
        ' values.
        Dim maxP As Integer = GetInt(getValue, "MaxPriority", MaxPriorityOpen)
        ' Negative minimums, or maximums above the open bound, still count as unfiltered here.
        If minP > 0 OrElse maxP < MaxPriorityOpen Then
            r.Add(New ReadinessCheck("priority-window", "warning", "Priority coverage",
                $"A priority filter is set (min {minP}, max {maxP}), so alarms outside that band are excluded from history and from analytics. Widen it to cover every priority you want reported.", "MinPriority"))
        Else
            r.Add(New ReadinessCheck("priority-window", "ok", "Priority coverage", "All alarm priorities are logged.", "MinPriority"))
        End If

        ' ---- Retention ------------------------------------------------------
        If IsOn(getValue, "RemoveOldData") Then
            ' The day count matters only when purging is on. An unset or unparsable count falls
            ' back to 90, which passes. For example, 14 warns, while 30 or 90 is ok.
            Dim days As Integer = GetInt(getValue, "RemoveOldDataDays", 90)
            If days < MinUsefulRetentionDays Then
                r.Add(New ReadinessCheck("retention", "warning", "Retention window",
                    $"Old data is purged after {days} day(s), which limits how far back analytics can report. Consider {MinUsefulRetentionDays}+ days for meaningful trends.", "RemoveOldDataDays"))
            Else
                r.Add(New ReadinessCheck("retention", "ok", "Retention window", $"History is retained for {days} days.", "RemoveOldDataDays"))
            End If
        Else
            r.Add(New ReadinessCheck("retention", "ok", "Retention window", "History is retained indefinitely (no automatic purge).", "RemoveOldDataDays"))
        End If

        ' ---- DB timestamp resolution (SQL-backed stores) --------------------
        If logToDB Then
            ' The provider value is trimmed and every '_x_' is removed before a case-insensitive
            ' lookup in s_HighResGatedProviders. A provider not in that set gets no timestamp
            ' check at all.
            Dim providerName As String = Norm(getValue, "DBProvider").Replace("_x_", "")
            If s_HighResGatedProviders.Contains(providerName) Then
                If Not IsOn(getValue, "DateTimeFieldHighRes") Then
                    r.Add(New ReadinessCheck("timestamp-resolution", "warning", "Timestamp resolution",
                        $"High-resolution timestamps are off for this {providerName} store, so sub-second alarm timing is lost and chattering detection is less reliable. Enable high-resolution date/time.", "DateTimeFieldHighRes"))
                Else
                    r.Add(New ReadinessCheck("timestamp-resolution", "ok", "Timestamp resolution", "High-resolution timestamps are enabled.", "DateTimeFieldHighRes"))
                End If
            End If
        End If

        Return r
    End Function

End Module
