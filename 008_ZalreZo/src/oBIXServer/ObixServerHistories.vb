Imports System.Globalization
Imports System.Text
Imports ZalreZo.oBIXCore

Namespace oBIXServer

''' <summary>
''' The oBIX History routes under a root's <c>histories</c> segment: the list of data logs, a log's
''' object, a history's object and its <c>query</c> / <c>rollup</c> / <c>feed</c> / <c>append</c>
''' members, and the <c>text/csv</c> download of a query.
''' </summary>
Friend NotInheritable Class ObixServerHistories

    ' ===== The members and their texts =====

    Friend Const HistoriesSegment As String = "histories"
    Friend Const QueryMember As String = "query"
    Friend Const RollupMember As String = "rollup"
    Friend Const FeedMember As String = "feed"
    Friend Const AppendMember As String = "append"

    ''' <summary>The CSV download view - a path segment, not a member - and the text/csv media type.</summary>
    Friend Const CsvFormat As String = "text/csv"
    Friend Const CsvSegment As String = "csv"
    ''' <summary>
    ''' The charset matches s_Utf8, which writes no byte-order mark.
    ''' </summary>
    Friend Const CsvContentType As String = "text/csv; charset=utf-8"
    Friend Const CsvReadText As String = "A CSV download is not an oBIX object; GET its href."
    Friend Const CsvPostText As String = "A CSV download is not an operation."

    Friend Const NoReadText As String = "The user may not read the histories."
    Friend Const CouldNotRead As String = "The server could not read the histories."
    Friend Const CouldNotReadHistory As String = "The server could not read the history."
    Friend Const TimedOut As String = "The history read timed out."
    Friend Const RollupCsvText As String = "A rollup has no text/csv format; query gives one."
    Friend Const FeedCsvText As String = "A history feed has no text/csv format; query gives one."
    Friend Const AppendText As String = "A History is written by the server's data logging; append is not served."

    ''' <summary>The most records a query or a feed poll may carry.</summary>
    Friend Const RecordCap As Integer = 10000

    ''' <summary>UTF-8 without a byte-order mark, for the CSV download body.</summary>
    Private Shared ReadOnly s_Utf8 As New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False)

    ''' <summary>The earliest time a history read asks for.</summary>
    Private Shared ReadOnly s_Earliest As New Date(1900, 1, 1)

    ''' <summary>The last instant a rollup interval end may take.</summary>
    Friend Shared ReadOnly LatestIntervalEnd As DateTimeOffset =
        New DateTimeOffset(9999, 12, 30, 0, 0, 0, TimeSpan.Zero)

    ''' <summary>The earliest instant a rollup interval start may take.</summary>
    Friend Shared ReadOnly EarliestIntervalStart As DateTimeOffset =
        New DateTimeOffset(1, 1, 2, 0, 0, 0, TimeSpan.Zero)

    Private Sub New()
    End Sub

    ''' <summary>The download path of a query under a history's href - <c>csv</c>, then the download's id,
    ''' trailing-slashed.</summary>
    Friend Shared Function DownloadPath(historyHref As String, id As String) As String
        ' The history href must end in "/", which HistoryPath always gives.
        Return historyHref & CsvSegment & "/"c & id & "/"c
    End Function

    ''' <summary>Reads whether a raw relative path names a CSV download.</summary>
    Friend Shared Function IsDownloadPath(rawPath As String) As Boolean
        If String.IsNullOrEmpty(rawPath) Then Return False
        Dim segments = rawPath.TrimEnd("/"c).Split("/"c)
        ' After the trailing slash is dropped, a download path has exactly seven segments: the
        ' empty one before the leading slash, the root, histories, the log, the tag, csv and the
        ' id. Example: "/r/histories/L/T/csv/7/". Uri.EscapeDataString escapes "/", so an escaped
        ' log or tag name is always one segment.
        Return segments.Length = 7 AndAlso segments(0).Length = 0 AndAlso
            String.Equals(segments(2), HistoriesSegment, StringComparison.Ordinal) AndAlso
            String.Equals(segments(5), CsvSegment, StringComparison.Ordinal)
    End Function

    ''' <summary>The href of a log's object under a prefix - the <c>histories</c> segment and the escaped
    ''' log name, trailing-slashed.</summary>
    Friend Shared Function LogPath(prefix As String, logName As String) As String
        Return prefix & HistoriesSegment & "/"c & Uri.EscapeDataString(logName) & "/"c
    End Function

    ''' <summary>The href of a history's object - under its log's href the escaped tag path,
    ''' trailing-slashed.</summary>
    Friend Shared Function HistoryPath(prefix As String, logName As String, tagPath As String) As String
        Return LogPath(prefix, logName) & Uri.EscapeDataString(tagPath) & "/"c
    End Function

    ''' <summary>Reads whether the member the <paramref name="segment" /> names exists at a version -
    ''' query, rollup and feed always, append only at 1.1.</summary>
    Friend Shared Function IsMember(segment As String, version As ObixVersion) As Boolean
        Select Case segment
            Case QueryMember, RollupMember, FeedMember
                Return True
            Case AppendMember
                Return version = ObixVersion.V1_1
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>The histories list - an obj whose children are refs to the logs.</summary>
    Friend Shared Function List(href As String, logs As IReadOnlyList(Of ObixServerHistoryLog)) _
        As ObixObject
        ArgumentNullException.ThrowIfNull(logs, NameOf(logs))
        Dim names = (From log In logs Select log.Name).ToList()
        Dim obj0 = New ObixObjectBuilder(ObixKind.Obj) With {.Href = href}
        Dim slotNames = ObixServerTags.NamesOf(names)
        ' The hrefs are relative escaped log names with a trailing slash, so they resolve under
        ' the list href: "L/" under ".../histories/" gives ".../histories/L/". Slot names come
        ' from NamesOf, and display names stay unescaped.
        For index = 0 To names.Count - 1
            obj0.Children.Add(New ObixObjectBuilder(ObixKind.Ref) With {
                .Name = slotNames(index), .Href = Uri.EscapeDataString(names(index)) & "/"c,
                .DisplayName = names(index)}.Build())
        Next
        Return obj0.Build()
    End Function

    ''' <summary>The log's object - refs to the log's histories, each typed <c>obix:History</c>.</summary>
    Friend Shared Function LogList(href As String, log As ObixServerHistoryLog) As ObixObject
        ArgumentNullException.ThrowIfNull(log, NameOf(log))
        Dim obj0 = New ObixObjectBuilder(ObixKind.Obj) With {.Href = href, .DisplayName = log.Name}
        Dim tagNames = ObixServerTags.NamesOf(log.TagPaths)
        For index = 0 To log.TagPaths.Count - 1
            Dim ref0 = New ObixObjectBuilder(ObixKind.Ref) With {
                .Name = tagNames(index), .Href = Uri.EscapeDataString(log.TagPaths(index)) & "/"c,
                .DisplayName = log.TagPaths(index)}
            ref0.Is.Add("obix:History")
            obj0.Children.Add(ref0.Build())
        Next
        Return obj0.Build()
    End Function

    ''' <summary>The history's object - the <c>obix:History</c> facet, null count / start / end slots,
    ''' at 1.1 the server's <c>tz</c> and the CSV <c>formats</c>, then the members of the version.</summary>
    Friend Shared Function HistoryOf(href As String, tagPath As String, version As ObixVersion,
        engine As ObixServerEngine) As ObixObject
        ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
        Dim obj0 = New ObixObjectBuilder(ObixKind.Obj) With {.Href = href, .DisplayName = tagPath}
        obj0.Is.Add("obix:History")
        obj0.Children.Add(
            New ObixObjectBuilder(ObixKind.Int) With {.Name = "count", .IsNull = True}.Build())
        obj0.Children.Add(
            New ObixObjectBuilder(ObixKind.Abstime) With {.Name = "start", .IsNull = True}.Build())
        obj0.Children.Add(
            New ObixObjectBuilder(ObixKind.Abstime) With {.Name = "end", .IsNull = True}.Build())
        If version = ObixVersion.V1_1 Then
            ' The tz slot is added only when the zone has an IANA name.
            Dim zoneName = ObixServerLobby.IanaNameOf(engine.TimeZone)
            If zoneName IsNot Nothing Then obj0.Children.Add(
                New ObixObjectBuilder(ObixKind.Str) With {.Name = "tz", .Val = zoneName}.Build())
            Dim formats As New ObixObjectBuilder(ObixKind.List) With {.Name = "formats"}
            formats.Of.Add("obix:str")
            formats.Children.Add(New ObixObjectBuilder(ObixKind.Str) With {.Val = CsvFormat}.Build())
            obj0.Children.Add(formats.Build())
        End If
        ' Members are added in this order, with append only where IsMember allows it.
        For Each member In New String() {QueryMember, RollupMember, FeedMember, AppendMember}
            If IsMember(member, version) Then obj0.Children.Add(MemberOf(member, href & member & "/"c))
        Next
        Return obj0.Build()
    End Function

    ''' <summary>A member's object at an href - the query, rollup and append ops and the feed, each with
    ''' its in / out or of contracts.</summary>
    Friend Shared Function MemberOf(member As String, href As String) As ObixObject
        Dim builder0 As ObixObjectBuilder
        Select Case member
            Case QueryMember
                builder0 = New ObixObjectBuilder(ObixKind.Op) With {.Name = member, .Href = href}
                builder0.In.Add("obix:HistoryFilter")
                builder0.Out.Add("obix:HistoryQueryOut")
            Case RollupMember
                builder0 = New ObixObjectBuilder(ObixKind.Op) With {.Name = member, .Href = href}
                builder0.In.Add("obix:HistoryRollupIn")
                builder0.Out.Add("obix:HistoryRollupOut")
            Case FeedMember
                builder0 = New ObixObjectBuilder(ObixKind.Feed) With {.Name = member, .Href = href}
                builder0.In.Add("obix:HistoryFilter")
                builder0.Of.Add("obix:HistoryRecord")
            Case AppendMember
                builder0 = New ObixObjectBuilder(ObixKind.Op) With {.Name = member, .Href = href}
                builder0.In.Add("obix:HistoryAppendIn")
                builder0.Out.Add("obix:HistoryAppendOut")
            Case Else
                ' Callers pass names that IsMember allows; any other name throws.
                Throw New ArgumentOutOfRangeException(NameOf(member))
        End Select
        Return builder0.Build()
    End Function

    ''' <summary>Answers a GET on a History route - a CSV download's text, the list, a log, a history or
    ''' one of its members.</summary>
    Friend Shared Function AnswerGet(target As ObixServerTarget,
        request As ObixServerRequest, engine As ObixServerEngine,
        encoding As ObixEncoding) As ObixServerResponse
        ArgumentNullException.ThrowIfNull(target, NameOf(target))
        ArgumentNullException.ThrowIfNull(request, NameOf(request))
        ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
        Dim href0 = ObixServerHandler.AbsoluteHref(request, target.Href)
        Dim refusal As ObixServerResponse = Nothing
        Dim logs0 = LogsFor(target, request, engine, encoding, refusal)
        If logs0 Is Nothing Then Return refusal
        Select Case target.Kind
            ' A download is answered only after LogsFor. It therefore needs the read right and its
            ' log and history at the time of the GET, not only when it was made.
            Case ObixServerTargetKind.HistoryDownload
                Return New ObixServerResponse(200) With {
                    .ContentType = CsvContentType, .Body = target.Download.Csv}
            Case ObixServerTargetKind.HistoryList
                Return ObixServerHandler.ObjectAnswer(List(href0, logs0), target.Version, encoding)
            Case ObixServerTargetKind.HistoryLog
                Return ObixServerHandler.ObjectAnswer(LogList(href0, LogNamed(logs0, target.LogName)),
                    target.Version, encoding)
            Case ObixServerTargetKind.History
                Return ObixServerHandler.ObjectAnswer(HistoryOf(href0, target.TagPath, target.Version, engine),
                    target.Version, encoding)
            Case Else
                Return ObixServerHandler.ObjectAnswer(MemberOf(target.Member, href0), target.Version, encoding)
        End Select
    End Function

    ''' <summary>Reads the data logs under the user's history read right, returning the logs, or nothing
    ''' after handing back the refusal - no right, a failed read, or a log or history the target names
    ''' that does not exist.</summary>
    Friend Shared Function LogsFor(target As ObixServerTarget,
        request As ObixServerRequest, engine As ObixServerEngine, encoding As ObixEncoding,
        ByRef refusal As ObixServerResponse) As IReadOnlyList(Of ObixServerHistoryLog)
        ArgumentNullException.ThrowIfNull(target, NameOf(target))
        ArgumentNullException.ThrowIfNull(request, NameOf(request))
        ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
        Dim logs0 As IReadOnlyList(Of ObixServerHistoryLog)
        Try
            ' The read right is checked before any log is read, and on every call. A feed poll,
            ' download or append after the right is withdrawn is therefore refused.
            If Not engine.MayReadHistories(request.User) Then
                refusal = ObixServerHandler.ErrAnswer(200, "obix:PermissionErr", NoReadText, target.Version, encoding)
                Return Nothing
            End If
            logs0 = engine.HistoryLogs(request.User)
            ' A null log list reads as empty; any target naming a log then answers BadUriErr.
            If logs0 Is Nothing Then logs0 = System.Array.Empty(Of ObixServerHistoryLog)()
        Catch ex As Exception
            ' The exception text goes to the server log only; the answer carries the fixed
            ' CouldNotRead text.
            engine.LogError("The data logs could not be read: " & ex.Message)
            refusal = ObixServerHandler.ErrAnswer(200, Nothing, CouldNotRead, target.Version, encoding)
            Return Nothing
        End Try
        ' The list needs no named log. A log target needs its log, and every other target (a
        ' history, a member or a download) also needs its tag path in that log, matched ordinally.
        If target.Kind = ObixServerTargetKind.HistoryList Then Return logs0
        Dim log0 = LogNamed(logs0, target.LogName)
        If (log0 Is Nothing OrElse
                (target.Kind <> ObixServerTargetKind.HistoryLog _
                 AndAlso Not log0.TagPaths.Contains(target.TagPath, StringComparer.Ordinal))) Then
            refusal = ObixServerHandler.ErrAnswer(200, "obix:BadUriErr", "No object has this href.",
                target.Version, encoding)
            Return Nothing
        End If
        Return logs0
    End Function

    ''' <summary>Answers a POST on a history's append - refused, a History being written by the server's
    ''' data logging.</summary>
    Friend Shared Function PostAppend(target As ObixServerTarget,
        request As ObixServerRequest, engine As ObixServerEngine,
        encoding As ObixEncoding) As ObixServerResponse
        ArgumentNullException.ThrowIfNull(target, NameOf(target))
        ArgumentNullException.ThrowIfNull(request, NameOf(request))
        ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
        Dim refusal As ObixServerResponse = Nothing
        If LogsFor(target, request, engine, encoding, refusal) Is Nothing Then Return refusal
        Return ObixServerHandler.ErrAnswer(200, "obix:UnsupportedErr", AppendText, target.Version, encoding)
    End Function

    ''' <summary>The log of a name, or nothing.</summary>
    Private Shared Function LogNamed(logs As IReadOnlyList(Of ObixServerHistoryLog), logName As String) _
        As ObixServerHistoryLog
        Return logs.FirstOrDefault(Function(log) log IsNot Nothing AndAlso
            String.Equals(log.Name, logName, StringComparison.Ordinal))
    End Function

    ' ===== Queries =====

    ''' <summary>Answers a POST on a history's <c>query</c> - the body its filter, the answer the
    ''' QueryOut of the records; a filter with the CSV format stores the records as a download and
    ''' answers a QueryOut with its <c>dataRef</c> instead of the data.</summary>
    Friend Shared Function PostQuery(target As ObixServerTarget,
        request As ObixServerRequest, body As ObixObject, engine As ObixServerEngine,
        encoding As ObixEncoding) As ObixServerResponse
        ArgumentNullException.ThrowIfNull(target, NameOf(target))
        ArgumentNullException.ThrowIfNull(request, NameOf(request))
        ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
        Dim version0 = target.Version
        Dim readRefusal As String = Nothing
        ' The body's filter and format are checked before the read right, so a malformed body is
        ' answered without touching the logs.
        Dim filter0 = ObixServerHistoryFilter.Read(body, engine.TimeZone, version0 = ObixVersion.V1_1,
            readRefusal)
        If filter0 Is Nothing Then Return ObixServerHandler.ErrAnswer(200, Nothing, readRefusal, version0, encoding)
        ' Passing Nothing as the CSV text lets text/csv through for a query; any other format is
        ' refused.
        Dim refusal = FormatRefusal(filter0.Format, Nothing, version0, encoding)
        If refusal IsNot Nothing Then Return refusal
        If LogsFor(target, request, engine, encoding, refusal) Is Nothing Then Return refusal
        Dim records0 = QueryRecords(target, request, engine, filter0, encoding, refusal)
        If records0 Is Nothing Then Return refusal
        If filter0.Format Is Nothing Then
            Return ObixServerHandler.ObjectAnswer(QueryOut(records0, version0, engine, Nothing), version0, encoding)
        End If
        ' With CSV the records go to the download store with the user and lease clock. The answer
        ' keeps count, start and end but leaves data empty and points dataRef at the download.
        Dim download = engine.Downloads.Make(request.User, version0, target.LogName, target.TagPath,
            CsvOf(records0, engine.TimeZone), engine.LeaseClock)
        ' The dataRef is built from the version's prefix and the target's log and tag, then made
        ' absolute against the request.
        Dim historyHref = HistoryPath(ObixServerHandler.PrefixOf(version0), target.LogName, target.TagPath)
        Dim dataRef = ObixServerHandler.AbsoluteHref(request, DownloadPath(historyHref, download.Id))
        Return ObixServerHandler.ObjectAnswer(QueryOut(records0, version0, engine, dataRef), version0, encoding)
    End Function

    ''' <summary>Reads the records of a filter, at most its limit or the record cap; nothing after
    ''' handing back the refusal when the read failed.</summary>
    Private Shared Function QueryRecords(target As ObixServerTarget,
        request As ObixServerRequest, engine As ObixServerEngine, filter As ObixServerHistoryFilter,
        encoding As ObixEncoding, ByRef refusal As ObixServerResponse) As IReadOnlyList(Of ObixServerHistoryRecord)
        ' The filter's limit is held to 10000. A zero or negative limit, or a start after the end,
        ' answers no records without a read; a start equal to the end still reads.
        Dim limit As Integer =
            If(filter.Limit IsNot Nothing, CInt(Math.Min(filter.Limit.Value, 10000L)), RecordCap)
        Dim empty As Boolean = filter.Start IsNot Nothing AndAlso filter.End IsNot Nothing AndAlso
            filter.Start.Value > filter.End.Value
        If limit <= 0 OrElse empty Then Return System.Array.Empty(Of ObixServerHistoryRecord)()
        Dim records0 = Read(target, request, engine, filter.Start, filter.End, limit, encoding, refusal)
        If records0 Is Nothing Then Return Nothing
        ' The Take keeps the cap even when the read returns more records than were asked for.
        Return records0.Take(limit).ToList()
    End Function

    ''' <summary>Adds a history feed for a watch - reads the input as the filter, creates the
    ''' <see cref="ObixServerHistoryFeed" /> and answers the feed of its current records.</summary>
    Friend Shared Function AddFeed(target As ObixServerTarget, input As ObixObject,
        request As ObixServerRequest, engine As ObixServerEngine,
        encoding As ObixEncoding, ByRef feed As ObixServerHistoryFeed) As ObixObject
        ArgumentNullException.ThrowIfNull(target, NameOf(target))
        ArgumentNullException.ThrowIfNull(request, NameOf(request))
        ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
        feed = Nothing
        Dim version0 = target.Version
        ' A missing input goes on to the filter reader. Only an input whose kind is not obj is
        ' refused here.
        If input IsNot Nothing AndAlso input.Kind <> ObixKind.Obj Then
            Return ObixServerHandler.ErrAnswer(200, Nothing,
                "The WatchIn item's in is " & ObixKinds.ToName(input.Kind) & ", but the filter is an obj.",
                version0, encoding).Root
        End If
        Dim readRefusal As String = Nothing
        Dim filter0 = ObixServerHistoryFilter.Read(input, engine.TimeZone, version0 = ObixVersion.V1_1,
            readRefusal)
        If filter0 Is Nothing Then Return ObixServerHandler.ErrAnswer(200, Nothing, readRefusal, version0, encoding).Root
        Dim refusal = FormatRefusal(filter0.Format, FeedCsvText, version0, encoding)
        If refusal IsNot Nothing Then Return refusal.Root
        If LogsFor(target, request, engine, encoding, refusal) Is Nothing Then Return refusal.Root
        Dim records0 = QueryRecords(target, request, engine, filter0, encoding, refusal)
        If records0 Is Nothing Then Return refusal.Root
        Dim feed0 = New ObixServerHistoryFeed(target, filter0)
        ' Advancing over the first records sets the feed's mark past them, so the first poll does
        ' not send them again.
        feed0.Advance(records0)
        feed = feed0
        ' These answers go into a watch's output, so refusals are handed back as their root err
        ' objects, not as responses.
        Return FeedAnswer(records0, feed0.KindFor(records0), version0, engine)
    End Function

    ''' <summary>Polls an added history feed - a refresh reads the whole filtered set again, otherwise
    ''' only the new records are read, and nothing is answered when there are none.</summary>
    Friend Shared Function PollFeed(feed As ObixServerHistoryFeed, request As ObixServerRequest, refresh As Boolean,
        engine As ObixServerEngine, encoding As ObixEncoding, ByRef events As Integer) As ObixObject
        ArgumentNullException.ThrowIfNull(feed, NameOf(feed))
        ArgumentNullException.ThrowIfNull(request, NameOf(request))
        ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
        events = 0
        Dim target = feed.Target
        Dim refusal As ObixServerResponse = Nothing
        ' Rights and the history's existence are checked again on every poll.
        If LogsFor(target, request, engine, encoding, refusal) Is Nothing Then Return refusal.Root
        Dim records0 As IReadOnlyList(Of ObixServerHistoryRecord)
        ' A refresh rereads the whole filtered set up to the cap and resets the feed through
        ' Refreshed.
        If refresh Then
            records0 = QueryRecords(target, request, engine, feed.Filter, encoding, refusal)
            If records0 Is Nothing Then Return refusal.Root
            events = feed.Refreshed(records0)
        Else
            records0 = NewRecords(feed, request, engine, encoding, refusal)
            If records0 Is Nothing Then Return refusal.Root
            ' Nothing means this feed has no update in the poll, and events stays 0.
            If records0.Count = 0 Then Return Nothing
            events = feed.Advance(records0)
        End If
        Return FeedAnswer(records0, feed.KindFor(records0), target.Version, engine)
    End Function

    ''' <summary>Reads the records a feed has yet to see - from its mark time on, dropping the records
    ''' at the mark it has already seen, capped at the record cap; nothing after handing back the
    ''' refusal when the read failed.</summary>
    Private Shared Function NewRecords(feed As ObixServerHistoryFeed, request As ObixServerRequest,
        engine As ObixServerEngine, encoding As ObixEncoding,
        ByRef refusal As ObixServerResponse) As IReadOnlyList(Of ObixServerHistoryRecord)
        Dim filter0 = feed.Filter
        Dim mark As DateTimeOffset? = feed.MarkTime
        ' Without a mark the feed has sent nothing yet. The read then starts at the filter's
        ' start, or is unbounded when the filter has none, and nothing is dropped.
        Dim time As DateTimeOffset? = If(mark.HasValue, mark, filter0.Start)
        ' A mark past the filter's end means the window is used up, so this answers empty without
        ' a read.
        If time IsNot Nothing AndAlso filter0.End IsNot Nothing AndAlso time.Value > filter0.End.Value _
            Then Return System.Array.Empty(Of ObixServerHistoryRecord)()
        Dim seen As Integer = If(mark IsNot Nothing, feed.AtMark, 0)
        Dim records0 = Read(feed.Target, request, engine, time, filter0.End,
            CInt(Math.Min(seen + 10000L, Integer.MaxValue)), encoding, refusal)
        If records0 Is Nothing Then Return Nothing
        Dim news As New List(Of ObixServerHistoryRecord)()
        Dim dropped As Integer = 0
        For Each record0 In records0
            ' The read starts at the mark itself, so records at the mark come back again; records
            ' before it are skipped.
            If mark IsNot Nothing AndAlso record0.Timestamp < mark.Value Then Continue For
            ' Of the records stamped exactly at the mark, the first AtMark were sent by an earlier
            ' poll and are dropped; any further ones at that instant are new. This holds only
            ' while the read returns same-instant records in the same order each time.
            If mark IsNot Nothing AndAlso record0.Timestamp = mark.Value AndAlso
                dropped < seen Then
                dropped += 1
                Continue For
            End If
            news.Add(record0)
            If news.Count >= RecordCap Then Exit For
        Next
        Return news
    End Function

    ''' <summary>Answers a feed of history records - In the HistoryFilter, Of the HistoryRecord.</summary>
    Friend Shared Function FeedAnswer(records As IReadOnlyList(Of ObixServerHistoryRecord),
        kind As ObixKind, version As ObixVersion, engine As ObixServerEngine) As ObixObject
        ArgumentNullException.ThrowIfNull(records, NameOf(records))
        ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
        Dim zone0 = engine.TimeZone
        Dim tz = If(version = ObixVersion.V1_1, ObixServerLobby.IanaNameOf(zone0), Nothing)
        Dim obj0 = New ObixObjectBuilder(ObixKind.Feed)
        obj0.In.Add("obix:HistoryFilter")
        obj0.Of.Add("obix:HistoryRecord")
        For Each record0 In records
            obj0.Children.Add(RecordOf(record0, kind, zone0, tz))
        Next
        Return obj0.Build()
    End Function

    ''' <summary>Builds one <c>obix:HistoryRecord</c> - its <c>timestamp</c> and its <c>value</c> of the
    ''' <paramref name="kind" />, null when there is none.</summary>
    Private Shared Function RecordOf(record0 As ObixServerHistoryRecord, kind As ObixKind,
        zone0 As TimeZoneInfo, tz As String) As ObixObject
        Dim obj0 = New ObixObjectBuilder(ObixKind.Obj)
        obj0.Children.Add(AbstimeOf("timestamp", record0.Timestamp, zone0, tz))
        Dim val0 = ObixServerPoints.ValOf(record0.Value, kind, Nothing)
        obj0.Children.Add(New ObixObjectBuilder(kind) With {.Name = "value", .Val = val0,
            .IsNull = (val0 Is Nothing)}.Build())
        Return obj0.Build()
    End Function

    ' ===== Rollups =====

    ''' <summary>Answers a POST on a history's <c>rollup</c> - the body its filter and interval, the
    ''' answer the HistoryRollupOut of consecutive intervals over the filter's window, the filter's limit
    ''' or the record cap capping the intervals. A bool or str history is refused.</summary>
    Friend Shared Function PostRollup(target As ObixServerTarget,
        request As ObixServerRequest, body As ObixObject, engine As ObixServerEngine,
        encoding As ObixEncoding) As ObixServerResponse
        Dim interval0 As TimeSpan
        ArgumentNullException.ThrowIfNull(target, NameOf(target))
        ArgumentNullException.ThrowIfNull(request, NameOf(request))
        ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
        Dim version0 = target.Version
        Dim readRefusal As String = Nothing
        Dim filter0 = ObixServerHistoryFilter.Read(body, engine.TimeZone, version0 = ObixVersion.V1_1,
            readRefusal)
        If filter0 Is Nothing Then Return ObixServerHandler.ErrAnswer(200, Nothing, readRefusal, version0, encoding)
        If Not ObixServerHistoryFilter.IntervalOf(body, interval0, readRefusal) Then _
            Return ObixServerHandler.ErrAnswer(200, Nothing, readRefusal, version0, encoding)
        Dim refusal = FormatRefusal(filter0.Format, RollupCsvText, version0, encoding)
        If refusal IsNot Nothing Then Return refusal
        If LogsFor(target, request, engine, encoding, refusal) Is Nothing Then Return refusal
        ' The limit is held to 10000, as for a query. A limit of zero answers a rollup with count
        ' 0 and no read.
        Dim cap As Integer =
            If(filter0.Limit IsNot Nothing, CInt(Math.Min(filter0.Limit.Value, 10000L)), RecordCap)
        Dim rollups0 As IReadOnlyList(Of ObixServerRollup) = System.Array.Empty(Of ObixServerRollup)()
        Dim rollupStart As DateTimeOffset? = filter0.Start
        ' A zero cap, a start at or past the end, or a start at or past the latest interval end answers none.
        If Not (cap = 0 OrElse (rollupStart IsNot Nothing AndAlso filter0.End IsNot Nothing _
            AndAlso rollupStart.Value >= filter0.End.Value) OrElse
            (rollupStart IsNot Nothing AndAlso rollupStart.Value >= LatestIntervalEnd)) Then
            ' The read stops at the end of the last interval the cap allows.
            Dim sliceEnd = filter0.End
            If rollupStart IsNot Nothing Then
                ' The read stops at start + cap intervals, or at the filter's end when that is
                ' sooner, because later records could only fall in intervals past the cap.
                ' Example: cap 24, interval 1 h, start 00:00 reads up to 00:00 the next day.
                ' Without a start, the read is bounded only by the filter's end.
                Dim sliceBack = Advance(rollupStart.Value, interval0, cap)
                If sliceEnd Is Nothing OrElse sliceBack < sliceEnd.Value Then sliceEnd = sliceBack
            End If
            ' Every record in the slice is read because each one counts in the aggregates. The cap
            ' limits intervals here, not records.
            Dim records0 = Read(target, request, engine, rollupStart, sliceEnd, Integer.MaxValue,
                encoding, refusal)
            If records0 Is Nothing Then Return refusal
            ' Records at the start itself are dropped, matching the exclusive interval starts in
            ' Rollups.
            Dim numeric = (From record0 In records0
                           Where Not rollupStart.HasValue OrElse record0.Timestamp > rollupStart.Value).ToList()
            ' The kind comes from the first present value after the start. A bool or str history
            ' is refused here instead of being aggregated.
            Dim kind = KindOf(numeric)
            If kind = ObixKind.Bool OrElse kind = ObixKind.Str Then
                Return ObixServerHandler.ErrAnswer(200, "obix:UnsupportedErr",
                    "A " & ObixKinds.ToName(kind) & " history cannot be rolled up.",
                    version0, encoding)
            End If
            rollups0 = Rollups(numeric, rollupStart, filter0.End, interval0, cap)
        End If
        Return ObixServerHandler.ObjectAnswer(RollupOut(rollups0, version0, engine), version0, encoding)
    End Function

    ''' <summary>The refusal of a filter's format - none for no format, the <paramref name="csvRefused" />
    ''' text for CSV when given, an error for any other format.</summary>
    Private Shared Function FormatRefusal(format As String, csvRefused As String,
        version As ObixVersion, encoding As ObixEncoding) As ObixServerResponse
        If format Is Nothing Then Return Nothing
        If String.Equals(format, CsvFormat, StringComparison.Ordinal) Then
            If csvRefused Is Nothing Then Return Nothing
            Return ObixServerHandler.ErrAnswer(200, "obix:UnsupportedErr", csvRefused, version, encoding)
        End If
        Return ObixServerHandler.ErrAnswer(200, Nothing, "The History has no format " & format & ".", version, encoding)
    End Function

    ''' <summary>The CSV text of records - a line per record of its time and its value - as UTF-8.</summary>
    Friend Shared Function CsvOf(records As IReadOnlyList(Of ObixServerHistoryRecord), zone As TimeZoneInfo) As Byte()
        ArgumentNullException.ThrowIfNull(records, NameOf(records))
        ArgumentNullException.ThrowIfNull(zone, NameOf(zone))
        ' One kind, taken from all the records, formats every value in the file.
        Dim kind = KindOf(records)
        Dim text As New StringBuilder()
        For Each record0 In records
            text.Append(ObixServerLobby.AbstimeVal(record0.Timestamp, zone)).Append(","c)
            Dim val0 = ObixServerPoints.ValOf(record0.Value, kind, Nothing)
            If val0 IsNot Nothing Then text.Append(CsvField(val0))
            ' Every line, the last included, ends in CRLF.
            text.Append(vbCrLf)
        Next
        Return s_Utf8.GetBytes(text.ToString())
    End Function

    ''' <summary>A CSV field - quoted when empty or holding a comma, quote or line break.</summary>
    Friend Shared Function CsvField(val As String) As String
        ArgumentNullException.ThrowIfNull(val, NameOf(val))
        ' An empty value is quoted as "" so it differs from a null value, which CsvOf writes as
        ' nothing after the comma. Inner quotes are doubled: a"b becomes "a""b".
        If val.Length > 0 AndAlso val.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then
            Return val
        End If
        Dim quote = """"
        Return quote & val.Replace(quote, quote & quote, StringComparison.Ordinal) & quote
    End Function

    ''' <summary>Reads a history's records from the engine; nothing after handing back the refusal when
    ''' the read timed out or failed.</summary>
    Private Shared Function Read(target As ObixServerTarget, request As ObixServerRequest,
        engine As ObixServerEngine, start As DateTimeOffset?, [end] As DateTimeOffset?, limit As Integer,
        encoding As ObixEncoding, ByRef refusal As ObixServerResponse) As IReadOnlyList(Of ObixServerHistoryRecord)
        Try
            Return If(engine.HistoryRecords(request.User, target.LogName, target.TagPath, start, [end], limit),
                System.Array.Empty(Of ObixServerHistoryRecord)())
        Catch ex As TimeoutException
            engine.LogError("A history read timed out: " & target.LogName & " " & target.TagPath)
            refusal = ObixServerHandler.ErrAnswer(200, Nothing, TimedOut, target.Version, encoding)
        Catch ex As Exception
            engine.LogError("A history could not be read: " & ex.Message)
            refusal = ObixServerHandler.ErrAnswer(200, Nothing, CouldNotReadHistory, target.Version, encoding)
        End Try
        Return Nothing
    End Function

    ''' <summary>The rollups of the records into consecutive intervals of the <paramref name="interval"/>
    ''' from the start - or one interval before the first record - to the end - or the last record -
    ''' at most <paramref name="cap"/> of them; the last interval is clamped to the end.</summary>
    Friend Shared Function Rollups(records As IEnumerable(Of ObixServerHistoryRecord),
        start As DateTimeOffset?, [end] As DateTimeOffset?, interval As TimeSpan,
        cap As Integer) As IReadOnlyList(Of ObixServerRollup)
        ArgumentNullException.ThrowIfNull(records, NameOf(records))
        Dim rollups0 As New List(Of ObixServerRollup)()
        ' A zero interval would never move the start, so a non-positive interval or cap answers no
        ' rollups.
        If interval <= TimeSpan.Zero OrElse cap <= 0 Then Return rollups0
        ' Records are sorted here, so callers need not pass them in time order.
        Dim ordered = records.OrderBy(Function([record]) [record].Timestamp).ToList()
        Dim windowStart As DateTimeOffset
        If start IsNot Nothing Then
            windowStart = start.Value
        ElseIf ordered.Count > 0 Then
            ' Without a start the window opens one interval before the first record, so that
            ' record lies after the exclusive start and falls in the first interval.
            windowStart = Back(ordered(0).Timestamp, interval)
        Else
            Return rollups0
        End If
        Dim index As Integer = 0
        ' Interval starts are exclusive. A record at or before the window start falls in no
        ' interval, and each interval takes the records after its start up to and including its
        ' end. Example: start 10:00, interval 10 min and end 10:25 give (10:00, 10:10], (10:10,
        ' 10:20] and (10:20, 10:25].
        Do While index < ordered.Count AndAlso ordered(index).Timestamp <= windowStart
            index += 1
        Loop
        Dim windowEnd As DateTimeOffset
        ' Without an end the window closes at the last record, and the last interval is not
        ' clamped, so it may run past that record. If no record lies after the window start, there
        ' is nothing to roll up.
        If [end] IsNot Nothing Then
            windowEnd = [end].Value
        ElseIf index < ordered.Count Then
            windowEnd = ordered(ordered.Count - 1).Timestamp
        Else
            Return rollups0
        End If
        Dim intervalStart = windowStart
        ' Advance saturates at LatestIntervalEnd; stopping there keeps zero-length intervals out
        ' of the answer.
        Do While intervalStart < windowEnd AndAlso intervalStart < LatestIntervalEnd AndAlso
            rollups0.Count < cap
            Dim intervalEnd = Advance(intervalStart, interval, 1)
            ' Only a given end clamps an interval. In the example above, the last interval is 5
            ' minutes long.
            If [end] IsNot Nothing AndAlso intervalEnd > [end].Value Then intervalEnd = [end].Value
            Dim rollup0 = New ObixServerRollup(intervalStart, intervalEnd)
            Do While index < ordered.Count AndAlso ordered(index).Timestamp <= intervalEnd
                rollup0.Add(ordered(index).Value)
                index += 1
            Loop
            rollups0.Add(rollup0)
            intervalStart = intervalEnd
        Loop
        Return rollups0
    End Function

    ''' <summary>The instant <paramref name="times"/> intervals after <paramref name="time"/>, never past
    ''' <see cref="LatestIntervalEnd" />.</summary>
    Friend Shared Function Advance(time As DateTimeOffset, interval As TimeSpan,
        times As Integer) As DateTimeOffset
        Dim latest = LatestIntervalEnd
        ' interval.Ticks > gap \ times holds exactly when interval.Ticks * times > gap. The test
        ' therefore finds saturation without multiplying, and the product on the last line cannot
        ' overflow Long. Example: gap 100 and times 3 give 100 \ 3 = 33. Interval 34 saturates;
        ' interval 33 returns time + 99.
        Dim gap As Long = latest.UtcTicks - time.UtcTicks
        ' A time at or past LatestIntervalEnd saturates. Zero or negative times returns the time
        ' unchanged.
        If gap <= 0 OrElse times <= 0 Then Return If(gap <= 0, LatestIntervalEnd, time)
        If interval.Ticks > gap \ times Then Return LatestIntervalEnd
        Return time.AddTicks(interval.Ticks * times)
    End Function

    ''' <summary>The instant one interval before <paramref name="time"/>, never before
    ''' <see cref="EarliestIntervalStart" />.</summary>
    Private Shared Function Back(time As DateTimeOffset, interval As TimeSpan) As DateTimeOffset
        Dim ticks As Long = time.UtcTicks
        Dim earliest = EarliestIntervalStart
        Dim remainder As Long = ticks - earliest.UtcTicks
        ' When one interval back would reach or pass EarliestIntervalStart, that start is
        ' returned, so AddTicks never leaves DateTimeOffset's range. A time already before it also
        ' gets it.
        If interval.Ticks >= remainder Then Return EarliestIntervalStart
        Return time.AddTicks(-interval.Ticks)
    End Function

    ''' <summary>Builds an <c>obix:HistoryRollupOut</c> - the count, the start and end of the rollups,
    ''' and the <c>data</c> of rollup records with start, end, count, min, max, avg and sum; the last four
    ''' null on an empty interval.</summary>
    Friend Shared Function RollupOut(rollups As IReadOnlyList(Of ObixServerRollup),
        version As ObixVersion, engine As ObixServerEngine) As ObixObject
        ArgumentNullException.ThrowIfNull(rollups, NameOf(rollups))
        ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
        Dim zone0 = engine.TimeZone
        Dim tz = If(version = ObixVersion.V1_1, ObixServerLobby.IanaNameOf(zone0), Nothing)
        Dim obj0 = New ObixObjectBuilder(ObixKind.Obj)
        obj0.Is.Add("obix:HistoryRollupOut")
        obj0.Children.Add(
            New ObixObjectBuilder(ObixKind.Int) With {.Name = "count", .Val = rollups.Count.ToString(
                CultureInfo.InvariantCulture)}.Build())
        obj0.Children.Add(AbstimeOf("start",
            If(rollups.Count <> 0, New DateTimeOffset?(rollups(0).Start), Nothing), zone0, tz))
        obj0.Children.Add(AbstimeOf("end",
            If(rollups.Count <> 0, New DateTimeOffset?(rollups(rollups.Count - 1).End), Nothing), zone0, tz))
        Dim data0 As New ObixObjectBuilder(ObixKind.List) With {.Name = "data"}
        data0.Of.Add("obix:HistoryRollupRecord")
        For Each rollup0 In rollups
            Dim record0 = New ObixObjectBuilder(ObixKind.Obj)
            record0.Children.Add(AbstimeOf("start", rollup0.Start, zone0, tz))
            record0.Children.Add(AbstimeOf("end", rollup0.End, zone0, tz))
            record0.Children.Add(
                New ObixObjectBuilder(ObixKind.Int) With {.Name = "count",
                    .Val = rollup0.Count.ToString(CultureInfo.InvariantCulture)}.Build())
            Dim counted = rollup0.Count > 0
            record0.Children.Add(RealOf("min", counted, rollup0.Min))
            record0.Children.Add(RealOf("max", counted, rollup0.Max))
            record0.Children.Add(RealOf("avg", counted, rollup0.Avg))
            record0.Children.Add(RealOf("sum", counted, rollup0.Sum))
            data0.Children.Add(record0.Build())
        Next
        obj0.Children.Add(data0.Build())
        Return obj0.Build()
    End Function

    ''' <summary>An <c>obix:real</c> of the number, or null when nothing was counted.</summary>
    Private Shared Function RealOf(name As String, counted As Boolean, number As Double) As ObixObject
        Dim builder0 As New ObixObjectBuilder(ObixKind.Real) With {.Name = name}
        If counted Then
            builder0.Val = ObixServerPoints.RealText(number)
        Else
            builder0.IsNull = True
        End If
        Return builder0.Build()
    End Function

    ''' <summary>Builds an <c>obix:HistoryQueryOut</c> - the count, the start and end of the records and
    ''' the <c>data</c> of records in time order; with a <paramref name="dataRef"/> the data is left empty
    ''' and the <c>dataRef</c> added.</summary>
    Friend Shared Function QueryOut(records As IReadOnlyList(Of ObixServerHistoryRecord),
        version As ObixVersion, engine As ObixServerEngine,
        Optional dataRef As String = Nothing) As ObixObject
        ArgumentNullException.ThrowIfNull(records, NameOf(records))
        ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
        Dim zone0 = engine.TimeZone
        Dim tz = If(version = ObixVersion.V1_1, ObixServerLobby.IanaNameOf(zone0), Nothing)
        Dim obj0 = New ObixObjectBuilder(ObixKind.Obj)
        obj0.Is.Add("obix:HistoryQueryOut")
        obj0.Children.Add(
            New ObixObjectBuilder(ObixKind.Int) With {.Name = "count", .Val = records.Count.ToString(
                CultureInfo.InvariantCulture)}.Build())
        obj0.Children.Add(AbstimeOf("start",
            If(records.Count <> 0, New DateTimeOffset?(records(0).Timestamp), Nothing), zone0, tz))
        obj0.Children.Add(AbstimeOf("end",
            If(records.Count <> 0, New DateTimeOffset?(records(records.Count - 1).Timestamp), Nothing), zone0, tz))
        Dim kind = KindOf(records)
        Dim data0 As New ObixObjectBuilder(ObixKind.List) With {.Name = "data"}
        data0.Of.Add("obix:HistoryRecord")
        For Each record0 In If(dataRef Is Nothing, records, CType(System.Array.Empty(Of ObixServerHistoryRecord)(),
            IReadOnlyList(Of ObixServerHistoryRecord)))
            data0.Children.Add(RecordOf(record0, kind, zone0, tz))
        Next
        obj0.Children.Add(data0.Build())
        If dataRef IsNot Nothing Then obj0.Children.Add(
            New ObixObjectBuilder(ObixKind.Uri) With {.Name = "dataRef", .Val = dataRef}.Build())
        Return obj0.Build()
    End Function

    ''' <summary>The kind of a history's values, by its first present value - <c>bool</c>, <c>real</c>,
    ''' <c>int</c> or <c>str</c>; <c>real</c> when there is none.</summary>
    Friend Shared Function KindOf(records As IReadOnlyList(Of ObixServerHistoryRecord)) As ObixKind
        ' Only the first present value decides; later values of another type are not checked.
        ' Nothing and DBNull are skipped, so an empty or all-null history reads as real.
        For Each record0 In records
            Dim value0 = record0.Value
            If value0 Is Nothing OrElse TypeOf value0 Is DBNull Then Continue For
            If TypeOf value0 Is Boolean Then Return ObixKind.Bool
            If TypeOf value0 Is Double OrElse TypeOf value0 Is Single OrElse TypeOf value0 Is Decimal Then _
                Return ObixKind.Real
            If TypeOf value0 Is Long OrElse TypeOf value0 Is Integer OrElse TypeOf value0 Is Short OrElse
                TypeOf value0 Is SByte OrElse TypeOf value0 Is ULong OrElse TypeOf value0 Is UInteger OrElse
                TypeOf value0 Is UShort OrElse TypeOf value0 Is Byte Then Return ObixKind.Int
            Return ObixKind.Str
        Next
        Return ObixKind.Real
    End Function

    ''' <summary>The time a history read asks for - the instant's basis, or the limit when latest and
    ''' the earliest time otherwise; kept between the earliest time and one day after
    ''' <paramref name="asOf" />, and rounded to the whole second - up when latest, down otherwise.</summary>
    Friend Shared Function AskedOf(instant As DateTimeOffset?, utc As Boolean, zone As TimeZoneInfo,
        latest As Boolean, asOf As Date) As Date
        ' The upper limit is one day after asOf, taken as UTC, converted on the same basis as the
        ' asked time.
        Dim limit = ObixServerAlarmLogs.BasisOf(New DateTimeOffset(Date.SpecifyKind(asOf, DateTimeKind.Utc)).
            AddDays(1), utc, zone, True)
        Dim time = If(instant IsNot Nothing, ObixServerAlarmLogs.BasisOf(instant, utc, zone, latest),
            If(latest, limit, s_Earliest))
        If time < s_Earliest Then time = s_Earliest
        If time > limit Then time = limit
        ' Rounding to the whole second widens the range: an end rounds up and a start rounds down.
        ' Example: 10:00:00.4 asks 10:00:00 as a start and 10:00:01 as an end.
        Dim residue As Long = time.Ticks Mod TimeSpan.TicksPerSecond
        If residue <> 0 Then time = If(latest, time.AddTicks(TimeSpan.TicksPerSecond - residue),
            time.AddTicks(-residue))
        Return time
    End Function

    ''' <summary>The records of one tag in a trend reading's data - its value per time within the start
    ''' and end, oldest first, at most <paramref name="limit"/> of them.</summary>
    Friend Shared Function RecordsOf(trendData As Object(), historyTag As String,
        start As DateTimeOffset?, [end] As DateTimeOffset?, utc As Boolean, zone As TimeZoneInfo,
        limit As Integer) As IReadOnlyList(Of ObixServerHistoryRecord)
        Dim records As New List(Of ObixServerHistoryRecord)()
        If trendData Is Nothing OrElse trendData.Length < 12 OrElse limit <= 0 Then Return records
        ' The entry count is read from slot 3 and the tag count from slot 4. A count that is not a
        ' non-negative Int32 reads as zero, which answers no records. Tag names start at slot 12.
        Dim entries = CountOf(trendData(3))
        Dim tagCount = CountOf(trendData(4))
        If entries <= 0 OrElse tagCount <= 0 OrElse 12 + tagCount > trendData.Length Then Return records
        Dim slot As Integer = -1
        For index = 0 To tagCount - 1
            If String.Equals(TryCast(trendData(12 + index), String), historyTag, StringComparison.Ordinal) _
                Then
                slot = index
                Exit For
            End If
        Next
        If slot < 0 Then Return records
        ' Rows start 3 * tagCount slots after slot 12. Each row holds one time, then one value per
        ' tag. Example: tagCount 2 puts the names at 12 and 13, the first row at 18, row i at 18 +
        ' 3i, and this tag's value at row + 1 + slot.
        Dim body = 12 + tagCount * 3
        Dim width = tagCount + 1
        For index = 0 To entries - 1
            Dim base = body + index * width
            ' A row that would run past the array ends the reading. A row whose time is not a Date
            ' is skipped.
            If base + width > trendData.Length Then Exit For
            If TypeOf trendData(base) IsNot Date Then Continue For
            Dim instant = InstantOf(DirectCast(trendData(base), Date), utc, zone)
            If instant Is Nothing Then Continue For
            If start IsNot Nothing AndAlso instant.Value < start.Value Then Continue For
            If [end] IsNot Nothing AndAlso instant.Value > [end].Value Then Continue For
            Dim value0 = trendData(base + 1 + slot)
            records.Add(New ObixServerHistoryRecord(instant.Value, If(TypeOf value0 Is DBNull, Nothing, value0)))
        Next
        ' Sorting comes before the limit, so the oldest records in range are kept whatever order
        ' the rows held. Start and end are both inclusive here.
        Return records.OrderBy(Function([record]) [record].Timestamp).Take(limit).ToList()
    End Function

    ''' <summary>The records with each value read as a boolean.</summary>
    Friend Shared Function AsBooleans(records As IReadOnlyList(Of ObixServerHistoryRecord)) _
        As IReadOnlyList(Of ObixServerHistoryRecord)
        If records Is Nothing Then Return System.Array.Empty(Of ObixServerHistoryRecord)()
        Return records.Select(Function([record]) _
            New ObixServerHistoryRecord([record].Timestamp, BooleanOf([record].Value))).ToList()
    End Function

    ''' <summary>The boolean of a value - a bool as it is, a string parsed as a boolean or as 1 / 0, a
    ''' number as nonzero; nothing when it reads as none.</summary>
    Private Shared Function BooleanOf(value As Object) As Object
        If value Is Nothing OrElse TypeOf value Is Boolean Then Return value
        Dim text = TryCast(value, String)
        If text IsNot Nothing Then
            Dim word As Boolean
            ' Boolean.TryParse ignores case. After it, only "1" and "0" are read; any other string
            ' gives nothing.
            If Boolean.TryParse(text.Trim(), word) Then Return word
            Select Case text.Trim()
                Case "1"
                    Return True
                Case "0"
                    Return False
                Case Else
                    Return Nothing
            End Select
        End If
        Try
            Return Convert.ToDouble(value, CultureInfo.InvariantCulture) <> 0
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The instant of a trend time - a Utc time as it stands, a local one converted to Utc,
    ''' any other read on the <paramref name="utc" /> basis in the <paramref name="zone" />.</summary>
    Private Shared Function InstantOf(time As Date, utc As Boolean, zone As TimeZoneInfo) As DateTimeOffset?
        Select Case time.Kind
            Case DateTimeKind.Utc
                Return ObixServerReading.InstantOf(time, True, zone)
            Case DateTimeKind.Local
                ' A Local time is turned to UTC with the machine's zone, not with the zone
                ' parameter.
                Return ObixServerReading.InstantOf(time.ToUniversalTime(), True, zone)
            Case Else
                Return ObixServerReading.InstantOf(time, utc, zone)
        End Select
    End Function

    ''' <summary>A count read from a value - zero for nothing, a boolean, a string, a negative or
    ''' out-of-range value, or one that cannot be converted.</summary>
    Private Shared Function CountOf(value As Object) As Integer
        ' Booleans and strings are ruled out before converting, since Convert.ToInt64 would read
        ' True as 1 and a numeric string as its number.
        If value Is Nothing OrElse TypeOf value Is Boolean OrElse TypeOf value Is String Then Return 0
        Try
            Dim count = Convert.ToInt64(value, CultureInfo.InvariantCulture)
            Return If(count < 0 OrElse count > Integer.MaxValue, 0, CInt(count))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>An <c>obix:abstime</c> of an instant in the <paramref name="zone"/>, with the
    ''' <paramref name="tz"/>, or null when there is no instant.</summary>
    Private Shared Function AbstimeOf(name As String, instant As DateTimeOffset?, zone As TimeZoneInfo,
        tz As String) As ObixObject
        Dim builder0 As New ObixObjectBuilder(ObixKind.Abstime) With {.Name = name, .Tz = tz}
        If instant IsNot Nothing Then
            builder0.Val = ObixServerLobby.AbstimeVal(instant.Value, zone)
        Else
            builder0.IsNull = True
        End If
        Return builder0.Build()
    End Function

    ''' <summary>The history refs of a point - one per log it is logged in, named <c>history</c> for a
    ''' single log and <c>history_{name}</c> for several, each an <c>obix:History</c> ref under the
    ''' root's histories.</summary>
    Friend Shared Function PointRefs(pointHref As String, tagPath As String,
        logNames As IReadOnlyList(Of String)) As IReadOnlyList(Of ObixObject)
        ArgumentNullException.ThrowIfNull(logNames, NameOf(logNames))
        Dim refs As New List(Of ObixObject)()
        If logNames.Count = 0 Then Return refs
        Dim root = RootOf(pointHref)
        Dim names = ObixServerTags.NamesOf(logNames)
        For index = 0 To logNames.Count - 1
            ' A point in one log gets the member history. A point in several logs gets history_
            ' plus each log's slot name from NamesOf.
            Dim member = If(logNames.Count = 1, "history", "history_" & names(index))
            ' The href is built from RootOf(pointHref), not from the point's own path.
            Dim ref0 = New ObixObjectBuilder(ObixKind.Ref) With {.Name = member,
                .Href = root & HistoriesSegment & "/"c & Uri.EscapeDataString(logNames(index)) & "/"c &
                    Uri.EscapeDataString(tagPath) & "/"c, .DisplayName = logNames(index)}
            ref0.Is.Add("obix:History")
            refs.Add(ref0.Build())
        Next
        Return refs
    End Function

    ''' <summary>The root of an href - through the first path segment after the host, trailing-slashed;
    ''' the href itself when it has none.</summary>
    Friend Shared Function RootOf(href As String) As String
        ArgumentNullException.ThrowIfNull(href, NameOf(href))
        Dim schemeEnd = href.IndexOf("://", StringComparison.Ordinal)
        Dim pathStart = If(schemeEnd < 0, href.IndexOf("/"c), href.IndexOf("/"c, schemeEnd + 3))
        If pathStart < 0 Then Return href
        Dim rootEnd = href.IndexOf("/"c, pathStart + 1)
        Return If(rootEnd < 0, href, href.Substring(0, rootEnd + 1))
    End Function

End Class

End Namespace
