' Serves the alarm analytics REST calls for history, summaries, bad actors, standing alarms and
' trends, and reads and writes three configuration stores: the priority-band map, the alarm
' philosophy and the rationalization database. Every public method first answers a missing session
' or blank username with 401, then passes the session's username and encrypted password to the
' secured call. Query endpoints turn optional text parameters into dates and integers through
' ParseDateOr and ParseIntOrNull, and throw RESTNetworkException when the backing call returns
' Nothing. Configuration endpoints answer HTTP 200 even on failure, report it through a status of
' "error" with a message, and after a successful save echo the stored state back through a Project
' helper.
Imports System.Globalization
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.OASAlarmLog

Namespace CalraRen
Partial Public Class AlarmAnalyticsControllerCore

#Region "REST entity (AlarmAnalyticsController)"

    ''' <summary>
    ''' Both ends of the window are optional: to defaults to the current local time, and from
    ''' defaults to one day before to rather than before now. Passing only to therefore gives the 24
    ''' hours ending there. Priority bounds that are blank or not integers reach the log query as
    ''' Nothing, and a null group is sent as an empty string.
    ''' </summary>
    Public Shared Function GetHistory(ByVal session As WebRESTSession, ByVal name As String, ByVal fromStr As String, ByVal toStr As String, ByVal group As String, ByVal minPriStr As String, ByVal maxPriStr As String, ByVal limit As Integer) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        Dim toT As DateTime = ParseDateOr(toStr, DateTime.Now)
        Dim fromT As DateTime = ParseDateOr(fromStr, toT.AddDays(-1))
        Dim minPri As Integer? = ParseIntOrNull(minPriStr)
        Dim maxPri As Integer? = ParseIntOrNull(maxPriStr)
        Dim result As Object = OASAlarmLog.SecureGetAlarmHistory(session.Username, session.CryptPassword, name, fromT, toT, If(group, ""), minPri, maxPri, limit)
        If result Is Nothing Then Throw New RESTNetworkException()
        Return New OkObjectResult(result)
    End Function

    ''' <summary>
    ''' Uses the same one-day default window and group handling as GetHistory. The value 200000 is
    ''' fixed here, and only top comes from the caller.
    ''' </summary>
    Public Shared Function GetSummary(ByVal session As WebRESTSession, ByVal name As String, ByVal fromStr As String, ByVal toStr As String, ByVal group As String, ByVal top As Integer) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        Dim toT As DateTime = ParseDateOr(toStr, DateTime.Now)
        Dim fromT As DateTime = ParseDateOr(fromStr, toT.AddDays(-1))
        Dim result As Object = OASAlarmLog.SecureGetAlarmSummary(session.Username, session.CryptPassword, name, fromT, toT, If(group, ""), 200000, top)
        If result Is Nothing Then Throw New RESTNetworkException()
        Return New OkObjectResult(result)
    End Function

    ''' <summary>
    ''' Mirrors GetSummary parameter for parameter but calls the bad-actor query, so a change to the
    ''' window defaults belongs in all three history-style endpoints together.
    ''' </summary>
    Public Shared Function GetBadActors(ByVal session As WebRESTSession, ByVal name As String, ByVal fromStr As String, ByVal toStr As String, ByVal group As String, ByVal top As Integer) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        Dim toT As DateTime = ParseDateOr(toStr, DateTime.Now)
        Dim fromT As DateTime = ParseDateOr(fromStr, toT.AddDays(-1))
        Dim result As Object = OASAlarmLog.SecureGetAlarmBadActors(session.Username, session.CryptPassword, name, fromT, toT, If(group, ""), 200000, top)
        If result Is Nothing Then Throw New RESTNetworkException()
        Return New OkObjectResult(result)
    End Function

    ''' <summary>
    ''' Takes no time window: staleMinutes and top go straight to the standing-alarm query, which
    ''' OASAlarms serves rather than the alarm log.
    ''' </summary>
    Public Shared Function GetStanding(ByVal session As WebRESTSession, ByVal staleMinutes As Integer, ByVal group As String, ByVal top As Integer) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        Dim result As Object = OASAlarms.SecureGetStandingAlarms(session.Username, session.CryptPassword, staleMinutes, If(group, ""), top)
        If result Is Nothing Then Throw New RESTNetworkException()
        Return New OkObjectResult(result)
    End Function

    ' ---- AA config ----

    Public Shared Function GetConfig(ByVal session As WebRESTSession) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        Dim cfg As AlarmAnalyticsConfig = OASAlarmAnalyticsConfigStore.GetConfig()
        Return New OkObjectResult(New With {.status = "ok", .config = ProjectConfig(cfg)})
    End Function

    Public Shared Function PutConfig(ByVal session As WebRESTSession, ByVal cfg As AlarmAnalyticsConfig) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        ' A missing body is answered with status error inside an HTTP 200 rather than with a 400.
        If cfg Is Nothing Then Return New OkObjectResult(New With {.status = "error", .message = "No configuration supplied."})
        ' Once the stored map is managed by the philosophy, only a save whose own source
        ' normalizes to manual gets through. Traced through SourceOf, a stored " Philosophy "
        ' becomes "philosophy". An incoming blank source becomes "manual" and is accepted,
        ' switching the map back, while an incoming "philosophy" or any other value is refused.
        If SourceOf(OASAlarmAnalyticsConfigStore.GetConfig()) = "philosophy" AndAlso SourceOf(cfg) <> "manual" Then
            Return New OkObjectResult(New With {.status = "error", .message = "The priority-band map is managed by the Alarm Philosophy. Edit it there, or switch this map back to manual to override."})
        End If
        Dim msg As String = ""
        ' SaveConfig reports its failure reason through msg. On success the answer is read back
        ' from the store rather than echoing cfg, so it shows what was actually kept.
        If OASAlarmAnalyticsConfigStore.SaveConfig(cfg, msg) Then
            Return New OkObjectResult(New With {.status = "ok", .config = ProjectConfig(OASAlarmAnalyticsConfigStore.GetConfig())})
        End If
        Return New OkObjectResult(New With {.status = "error", .message = msg})
    End Function

    ''' <summary>
    ''' Normalizes a source for comparison. Nothing, empty or whitespace count as manual, and
    ''' anything else is trimmed and lower-cased invariantly, so " MANUAL " and "manual" compare
    ''' equal.
    ''' </summary>
    Private Shared Function SourceOf(ByVal cfg As AlarmAnalyticsConfig) As String
        If cfg Is Nothing OrElse String.IsNullOrWhiteSpace(cfg.Source) Then Return "manual"
        Return cfg.Source.Trim().ToLowerInvariant()
    End Function

    ' Projection of the AA config bands.
    Private Shared Function ProjectConfig(ByVal cfg As AlarmAnalyticsConfig) As Object
        ' Shapes the band map into camel-cased fields for JSON. Neither cfg nor its Bands list may
        ' be Nothing, since Select on a null list throws.
        Return New With {.matchBy = cfg.MatchBy, .unmatchedBandName = cfg.UnmatchedBandName, .source = SourceOf(cfg),
                         .bands = cfg.Bands.Select(Function(b) New With {.name = b.Name, .targetPercent = b.TargetPercent,
                                                                         .minPriority = b.MinPriority, .maxPriority = b.MaxPriority,
                                                                         .groups = b.Groups}).ToList()}
    End Function

    ' ---- Alarm philosophy ----

    Public Shared Function GetPhilosophy(ByVal session As WebRESTSession) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        Return New OkObjectResult(New With {.status = "ok", .philosophy = ProjectPhilosophy(OASAlarmPhilosophyConfigStore.GetConfig())})
    End Function

    Public Shared Function PutPhilosophy(ByVal session As WebRESTSession, ByVal cfg As AlarmPhilosophyConfig) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        If cfg Is Nothing Then Return New OkObjectResult(New With {.status = "error", .message = "No philosophy supplied."})
        Dim msg As String = ""
        ' The response carries the band map as well as the philosophy, since the map can be marked
        ' as managed by the philosophy (see PutConfig), so a client can refresh both from one
        ' call.
        If OASAlarmPhilosophyConfigStore.SaveConfig(cfg, msg) Then
            Return New OkObjectResult(New With {.status = "ok", .philosophy = ProjectPhilosophy(OASAlarmPhilosophyConfigStore.GetConfig()),
                                                .config = ProjectConfig(OASAlarmAnalyticsConfigStore.GetConfig())})
        End If
        Return New OkObjectResult(New With {.status = "error", .message = msg})
    End Function

    Private Shared Function ProjectPhilosophy(ByVal cfg As AlarmPhilosophyConfig) As Object
        ' SeverityLevels, ResponseBands, PriorityClasses and Matrix must each be non-null for the
        ' projection to succeed. Matrix entries carry only ranks, not names.
        Return New With {
            .schemaVersion = cfg.SchemaVersion, .version = cfg.Version, .provenance = cfg.Provenance,
            .severityLevels = cfg.SeverityLevels.Select(Function(s) New With {.rank = s.Rank, .name = s.Name, .definition = s.Definition,
                                                                               .anchorSafety = s.AnchorSafety, .anchorEnvironment = s.AnchorEnvironment,
                                                                               .anchorAsset = s.AnchorAsset, .anchorProduction = s.AnchorProduction,
                                                                               .moneyThreshold = s.MoneyThreshold, .isAlarmWorthy = s.IsAlarmWorthy}).ToList(),
            .responseBands = cfg.ResponseBands.Select(Function(r) New With {.rank = r.Rank, .name = r.Name, .maxSeconds = r.MaxSeconds, .definition = r.Definition}).ToList(),
            .priorityClasses = cfg.PriorityClasses.Select(Function(p) New With {.rank = p.Rank, .label = p.Label, .enginePriority = p.EnginePriority,
                                                                                 .targetPercent = p.TargetPercent, .colorHint = p.ColorHint}).ToList(),
            .matrix = cfg.Matrix.Select(Function(m) New With {.severityRank = m.SeverityRank, .responseBandRank = m.ResponseBandRank, .priorityClassRank = m.PriorityClassRank}).ToList(),
            .reviewedBy = cfg.ReviewedBy, .reviewedByRoles = cfg.ReviewedByRoles, .reviewedDate = cfg.ReviewedDate, .notes = cfg.Notes}
    End Function

    ' ---- Alarm trend ----

    Public Shared Function GetAlarmTrend(ByVal session As WebRESTSession, ByVal name As String, ByVal alarmId As String, ByVal splitTicks As Long, ByVal fromStr As String, ByVal toStr As String, ByVal splitStr As String) As IActionResult
        ' Trend windows are anchored on a split point: from defaults to seven days before the
        ' split, while to defaults to now. Each bound is brought into the log's own time base, UTC
        ' or local as TimeStampIsUTC says, before the query.
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        Dim isUtc As Boolean = ModuleCommon.TimeStampIsUTC
        Dim nowT As DateTime = If(isUtc, DateTime.UtcNow, DateTime.Now)
        Dim splitT As DateTime
        ' A positive splitTicks is read as a UTC instant and takes precedence over splitStr. On a
        ' local-time log it is shifted to local, so on a server at UTC+2 a split of 10:00 UTC
        ' becomes 12:00.
        If splitTicks > 0 Then
            Dim utcSplit As New DateTime(splitTicks, DateTimeKind.Utc)
            splitT = If(isUtc, utcSplit, utcSplit.ToLocalTime())
        Else
            splitT = ToLogTime(ParseDateOr(splitStr, nowT), isUtc)
        End If
        Dim toT As DateTime = ToLogTime(ParseDateOr(toStr, nowT), isUtc)
        ' fromT is computed after splitT because its default depends on it.
        Dim fromT As DateTime = ToLogTime(ParseDateOr(fromStr, splitT.AddDays(-7)), isUtc)
        Dim result As Object = OASAlarmLog.SecureGetAlarmTrend(session.Username, session.CryptPassword, name, If(alarmId, ""), fromT, toT, splitT)
        If result Is Nothing Then Throw New RESTNetworkException()
        Return New OkObjectResult(result)
    End Function

    ''' <summary>
    ''' Parses with the invariant culture, so day and month order do not follow the server locale. A
    ''' string carrying Z or an offset comes back with Local kind, which is why the trend path
    ''' passes results through ToLogTime. A blank or unparsable string yields dflt.
    ''' </summary>
    Private Shared Function ParseDateOr(ByVal s As String, ByVal dflt As DateTime) As DateTime
        Dim parsed As DateTime
        If Not String.IsNullOrWhiteSpace(s) AndAlso DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then Return parsed
        Return dflt
    End Function

    ' Brings a value that parsing turned into local time back to UTC when the log stores UTC.
    Private Shared Function ToLogTime(ByVal d As DateTime, ByVal isUtc As Boolean) As DateTime
        Return If(isUtc AndAlso d.Kind = DateTimeKind.Local, d.ToUniversalTime(), d)
    End Function

    Private Shared Function ParseIntOrNull(ByVal s As String) As Integer?
        Dim n As Integer
        ' Blank or non-numeric input gives Nothing instead of zero, so a priority bound of 0 stays
        ' distinguishable from an absent one. TryParse here follows the current culture.
        If Not String.IsNullOrWhiteSpace(s) AndAlso Integer.TryParse(s, n) Then Return n
        Return Nothing
    End Function

    ' ---- Rationalization DB config ----

    Public Shared Function GetMADBConfig(ByVal session As WebRESTSession) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        Return New OkObjectResult(New With {.status = "ok", .config = ProjectMADBConfig(OASMasterAlarmDB.GetConfig())})
    End Function

    Public Shared Function PutMADBConfig(ByVal session As WebRESTSession, ByVal cfg As MADBConfig) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        If cfg Is Nothing Then Return New OkObjectResult(New With {.status = "error", .message = "No configuration supplied."})
        ' A SQLite provider with no database path is given the default path and tagged
        ' sqlite-default before saving. This changes the caller's cfg object in place.
        If cfg.Provider = DBProviderTypes.SQLite AndAlso String.IsNullOrWhiteSpace(cfg.Database) Then
            cfg.Database = OASMasterAlarmDB.DefaultSqlitePath()
            cfg.Source = "sqlite-default"
        End If
        Dim msg As String = ""
        If OASMasterAlarmDB.SaveConfig(cfg, msg) Then
            Return New OkObjectResult(New With {.status = "ok", .config = ProjectMADBConfig(OASMasterAlarmDB.GetConfig())})
        End If
        Return New OkObjectResult(New With {.status = "error", .message = msg})
    End Function

    Public Shared Function TestMADB(ByVal session As WebRESTSession) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        ' TestConnection's reply is read as a status in element 0 and a message in element 1, so a
        ' reply shorter than two elements would throw here.
        Dim res() As String = OASMasterAlarmDB.TestConnection()
        Return New OkObjectResult(New With {.status = res(0), .message = res(1)})
    End Function

    ' Seeding enumerates every configured alarm and inserts one row per alarm,
    ' keyed AlarmId = Tag + "." + LimitType.
    Public Shared Function SeedMADB(ByVal session As WebRESTSession) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        ' Only conditions enabled directly or by tag are enumerated. A failed tag read yields an
        ' empty list rather than an error, so the seed then reports zero configured. Example: the
        ' Hi condition of tag Area1.Pump1 becomes AlarmId Area1.Pump1.Hi.
        Dim alarms As List(Of AlarmAnalyticsCoverage.ConfiguredAlarm) = EnumerateConfiguredAlarms(session)
        Dim rows As New List(Of Dictionary(Of String, Object))
        For Each alarm As AlarmAnalyticsCoverage.ConfiguredAlarm In alarms
            rows.Add(New Dictionary(Of String, Object) From {
                {"AlarmId", alarm.TagPath & "." & alarm.LimitType}, {"Tag", alarm.TagPath}, {"LimitType", alarm.LimitType}})
        Next
        Dim inserted As Integer = 0
        Dim msg As String = ""
        If OASMasterAlarmDB.Seed(rows, inserted, msg) Then
            ' configured and inserted can differ, since inserted is whatever Seed reports through
            ' its ByRef argument.
            Return New OkObjectResult(New With {.status = "ok", .configured = alarms.Count, .inserted = inserted})
        End If
        Return New OkObjectResult(New With {.status = "error", .message = msg})
    End Function

    Public Shared Function GetRationalization(ByVal session As WebRESTSession, ByVal status As String, ByVal tag As String, ByVal limit As Integer) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        Dim msg As String = ""
        ' A limit of zero or below becomes 10000. Failure is detected by a non-empty msg, not by
        ' the row list.
        Dim rows As List(Of Dictionary(Of String, Object)) = OASMasterAlarmDB.Query(status, tag, If(limit > 0, limit, 10000), msg)
        If msg <> "" Then Return New OkObjectResult(New With {.status = "error", .message = msg})
        Return New OkObjectResult(New With {.status = "ok", .count = rows.Count, .rows = rows})
    End Function

    Public Shared Function PutRationalization(ByVal session As WebRESTSession, ByVal alarmId As String, ByVal dto As MADBRecordDto) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        If String.IsNullOrWhiteSpace(alarmId) Then Return New OkObjectResult(New With {.status = "error", .message = "alarmId is required."})
        ' A null body is treated as an empty DTO, so the upsert still targets alarmId.
        Dim row As Dictionary(Of String, Object) = If(dto, New MADBRecordDto()).ToRow(alarmId)
        ' Marking a row rationalized stamps the session user and today's UTC date as yyyy-MM-dd,
        ' overwriting any values the client sent for those two fields. Other statuses leave them
        ' as the DTO set them.
        If row.ContainsKey("Status") AndAlso String.Equals(Convert.ToString(row("Status")), "rationalized", StringComparison.OrdinalIgnoreCase) Then
            row("RationalizedBy") = session.Username
            row("RationalizedDate") = DateTime.UtcNow.ToString("yyyy-MM-dd")
        End If
        Dim msg As String = ""
        If OASMasterAlarmDB.Upsert(row, msg) Then
            Return New OkObjectResult(New With {.status = "ok", .alarmId = alarmId})
        End If
        Return New OkObjectResult(New With {.status = "error", .message = msg})
    End Function

    Private Shared Function ProjectMADBConfig(ByVal c As MADBConfig) As Object
        ' The password itself is never returned; the client only learns through hasPassword
        ' whether one is set.
        Return New With {.provider = c.Provider.ToString(), .server = c.Server, .database = c.Database, .port = c.Port,
                         .user = c.User, .useWinAuth = c.UseWinAuth, .trustCert = c.TrustCert, .tableName = c.TableName,
                         .source = c.Source, .hasPassword = Not String.IsNullOrEmpty(c.Pwd)}
    End Function

#End Region

End Class
End Namespace
