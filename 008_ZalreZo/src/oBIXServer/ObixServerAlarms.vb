Imports System.Globalization
Imports System.Threading
Imports ZalreZo.oBIXCore

Namespace oBIXServer

    ''' <summary>The alarm part of the oBIX server: the <c>alarms/</c> subjects, their <c>query</c> and <c>feed</c> members, an alarm's answer with its <c>ack</c> op, and the acknowledge operation. An alarm's status is one of <c>ok</c>, <c>unacked</c>, <c>unackedAlarm</c> and <c>alarm</c>, formed from its active and acknowledged flags.</summary>
    Friend NotInheritable Class ObixServerAlarms

        ''' <summary>The segment of an alarm subject and of the alarms themselves.</summary>
        Friend Const AlarmsSegment As String = "alarms"

        ''' <summary>The query member's segment - the child of the alarm subject that reads a filtered list of alarms.</summary>
        Friend Const QuerySegment As String = "query"

        ''' <summary>The feed member's segment - the child of the alarm subject that a watch uses for new alarms.</summary>
        Friend Const FeedSegment As String = "feed"

        ''' <summary>The acknowledge operation's segment - the child of an alarm that acknowledges that one alarm.</summary>
        Friend Const AckSegment As String = "ack"

        ''' <summary>The error text when the alarm list could not be read.</summary>
        Friend Const CouldNotReadAlarms As String = "The server could not read the alarm list."

        ''' <summary>The error text for a feed that is posted to instead of being added to a watch.</summary>
        Friend Const FeedPostText As String = "A feed is read by adding it to a watch."

        ''' <summary>The milliseconds between reads of the alarm list while an ack is awaited.</summary>
        Private Const AckPoll As Integer = 50

        ''' <summary>
        ''' Only shared members are used, so no instance is ever made.
        ''' </summary>
        Private Sub New()
        End Sub

#Region "Parse"

        ''' <summary>Whether a segment is a subject member - <c>query</c> and <c>feed</c>.</summary>
        Friend Shared Function IsSubjectMember(segment As String) As Boolean
            Return segment = QuerySegment OrElse segment = FeedSegment
        End Function

#End Region

#Region "Format"

        ''' <summary>An alarm's path from the server root - the prefix, the <c>alarms</c> segment, the escaped id, and the trailing slash.</summary>
        Friend Shared Function AlarmPath(prefix As String, id As String) As String
            ' The id is escaped as one segment, so an id holding a slash stays one segment. For
            ' example, "a/b" becomes "a%2Fb".
            Return prefix & "alarms/" & Uri.EscapeDataString(id) & "/"
        End Function

        ''' <summary>Whether a tag's point has alarms to watch for - a limit that is shown.</summary>
        Friend Shared Function HasAlarms(info As ObixServerPointInfo) As Boolean
            ArgumentNullException.ThrowIfNull(info, NameOf(info))
            ' One shown limit is enough for the point to have alarms.
            For Each limit As String In ObixServerPoints.Limits
                If ObixServerPoints.IsLimitShown(info, limit) Then Return True
            Next
            Return False
        End Function

        ''' <summary>A point's ref to its alarm subject - the <c>alarms</c> name with the subject's contract.</summary>
        Friend Shared Function PointRef(pointHref As String) As ObixObject
            Dim refBuilder = New ObixObjectBuilder(ObixKind.Ref) With {.Name = AlarmsSegment, .Href = pointHref & "alarms/"}
            refBuilder.Is.Add("obix:AlarmSubject")
            Return refBuilder.Build()
        End Function

        ''' <summary>An alarm subject's answer - its href, the count of its alarms, and its <c>query</c> and <c>feed</c> members.</summary>
        Friend Shared Function Subject(href As String, count As Integer) As ObixObject
            Dim subjectBuilder = New ObixObjectBuilder(ObixKind.Obj) With {.Href = href}
            subjectBuilder.Is.Add("obix:AlarmSubject")
            ' The invariant culture writes the count as plain digits, with no group separators.
            subjectBuilder.Children.Add((New ObixObjectBuilder(ObixKind.Int) With {.Name = "count", .Val = count.ToString(CultureInfo.InvariantCulture)}).Build())
            subjectBuilder.Children.Add(QueryOp(href & "query/"))
            subjectBuilder.Children.Add(FeedOf(href & "feed/"))
            Return subjectBuilder.Build()
        End Function

        ''' <summary>A query op - an input of a filter, an output of a query answer.</summary>
        Friend Shared Function QueryOp(href As String) As ObixObject
            Dim opBuilder = New ObixObjectBuilder(ObixKind.Op) With {.Name = QuerySegment, .Href = href}
            opBuilder.In.Add("obix:AlarmFilter")
            opBuilder.Out.Add("obix:AlarmQueryOut")
            Return opBuilder.Build()
        End Function

        ''' <summary>A feed object, that answers a watch.</summary>
        Friend Shared Function FeedOf(href As String) As ObixObject
            Dim feedBuilder = New ObixObjectBuilder(ObixKind.Feed) With {.Name = FeedSegment, .Href = href}
            feedBuilder.In.Add("obix:AlarmFilter")
            feedBuilder.Of.Add("obix:Alarm")
            Return feedBuilder.Build()
        End Function

        ''' <summary>A feed of the given alarms, each with its href and its source link.</summary>
        Friend Shared Function FeedAnswer(href As String, alarms As IReadOnlyList(Of ObixServerAlarm), request As ObixServerRequest,
                                          version As ObixVersion, engine As ObixServerEngine) As ObixObject
            ArgumentNullException.ThrowIfNull(alarms, NameOf(alarms))
            ArgumentNullException.ThrowIfNull(request, NameOf(request))
            ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
            Dim feedBuilder = New ObixObjectBuilder(ObixKind.Feed) With {.Href = href}
            feedBuilder.In.Add("obix:AlarmFilter")
            feedBuilder.Of.Add("obix:Alarm")
            Dim prefix As String = ObixServerHandler.PrefixOf(version)
            ' One sources object serves every alarm of this answer.
            Dim sources As New ObixServerAlarmSources(request, version, engine)
            For Each alarm As ObixServerAlarm In alarms
                Dim alarmHref As String = ObixServerHandler.AbsoluteHref(request, AlarmPath(prefix, alarm.Id))
                ' Each alarm is a direct child of the feed, not wrapped in a list.
                feedBuilder.Children.Add(AlarmOf(alarm, alarmHref, sources.HrefOf(alarm.SourceTag), engine))
            Next
            Return feedBuilder.Build()
        End Function

        ''' <summary>An alarm's ack op, which acknowledges this one alarm.</summary>
        Friend Shared Function AckOp(href As String) As ObixObject
            Dim opBuilder = New ObixObjectBuilder(ObixKind.Op) With {.Name = AckSegment, .Href = href}
            opBuilder.In.Add("obix:AckAlarmIn")
            opBuilder.Out.Add("obix:AckAlarmOut")
            Return opBuilder.Build()
        End Function

#Region "Alarm"

        ''' <summary>The status text of an alarm, formed from its active and acknowledged flags.</summary>
        Friend Shared Function StatusOf(alarm As ObixServerAlarm) As String
            ArgumentNullException.ThrowIfNull(alarm, NameOf(alarm))
            If alarm.Active Then Return If(alarm.Acked, "alarm", "unackedAlarm")
            Return If(alarm.Acked, "ok", "unacked")
        End Function

        ''' <summary>An alarm's answer - an obix:StatefulAlarm, an obix:AckAlarm unless logged, and an obix:PointAlarm, with the status, the source link, the alarm times, the ack user, the value, either the record's id or an ack op, the type, the priority, the text, the group, the limit, the cleared value, the comment and the origin.</summary>
        Friend Shared Function AlarmOf(alarm As ObixServerAlarm, href As String, sourceHref As String,
                                       engine As ObixServerEngine, Optional name As String = Nothing,
                                       Optional logged As Boolean = False) As ObixObject
            ArgumentNullException.ThrowIfNull(alarm, NameOf(alarm))
            ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
            Dim zone As TimeZoneInfo = engine.TimeZone
            Dim tz As String = ObixServerLobby.IanaNameOf(zone)
            Dim alarmBuilder = New ObixObjectBuilder(ObixKind.Obj) With {.Name = name, .Href = href}
            If alarm.Text.Length > 0 Then alarmBuilder.Display = alarm.Text
            alarmBuilder.Is.Add("obix:StatefulAlarm")
            ' A logged record is not an AckAlarm. It carries oas_alarmId instead of an ack op.
            If Not logged Then alarmBuilder.Is.Add("obix:AckAlarm")
            alarmBuilder.Is.Add("obix:PointAlarm")
            Dim status As String = StatusOf(alarm)
            ' An ok status is left off the object.
            If status <> "ok" Then alarmBuilder.Status = status
            If sourceHref IsNot Nothing Then
                alarmBuilder.Children.Add((New ObixObjectBuilder(ObixKind.Ref) With {.Name = "source", .Href = sourceHref}).Build())
            End If
            alarmBuilder.Children.Add(AbstimeOf("timestamp", alarm.AlarmTime, zone, tz))
            ' normalTimestamp stays null while the alarm is active, and ackTimestamp stays null
            ' until it is acknowledged, whatever times the alarm carries.
            alarmBuilder.Children.Add(AbstimeOf("normalTimestamp", If(alarm.Active, Nothing, alarm.ClearedTime), zone, tz))
            alarmBuilder.Children.Add(AbstimeOf("ackTimestamp", If(alarm.Acked, alarm.AckedTime, Nothing), zone, tz))
            ' An empty ack user is written as a null str, not an empty one.
            alarmBuilder.Children.Add(StrOf("ackUser", If(alarm.Acked AndAlso alarm.AckedUser.Length > 0, alarm.AckedUser, Nothing)))
            alarmBuilder.Children.Add(RealOf("alarmValue", alarm.Value))
            ' A logged record carries the alarm's id instead of an ack op.
            If logged Then
                alarmBuilder.Children.Add(StrOf("oas_alarmId", alarm.Id))
            Else
                alarmBuilder.Children.Add(AckOp(href & "ack/"))
            End If
            alarmBuilder.Children.Add(StrOf("oas_type", alarm.Type))
            alarmBuilder.Children.Add((New ObixObjectBuilder(ObixKind.Int) With {.Name = "oas_priority", .Val = alarm.Priority.ToString(CultureInfo.InvariantCulture)}).Build())
            alarmBuilder.Children.Add(StrOf("oas_text", alarm.Text))
            alarmBuilder.Children.Add(StrOf("oas_group", alarm.Group))
            alarmBuilder.Children.Add(RealOf("oas_limit", alarm.Limit))
            ' An active alarm has no cleared value yet.
            If alarm.Active Then
                alarmBuilder.Children.Add((New ObixObjectBuilder(ObixKind.Real) With {.Name = "oas_clearedValue", .IsNull = True}).Build())
            Else
                alarmBuilder.Children.Add(RealOf("oas_clearedValue", alarm.ClearedValue))
            End If
            alarmBuilder.Children.Add(StrOf("oas_comment", alarm.Comment))
            alarmBuilder.Children.Add(StrOf("oas_origin", engine.ServerName))
            Return alarmBuilder.Build()
        End Function

#End Region

#End Region

#Region "Answer"

        ''' <summary>The answer to a GET on an alarm object - a subject, a subject member, an ack op, or an alarm. For a point's subject the point must be readable by the user and have alarms. A read that fails is an error answer.</summary>
        Friend Shared Function AnswerGet(target As ObixServerTarget, request As ObixServerRequest, engine As ObixServerEngine,
                                         encoding As ObixEncoding) As ObixServerResponse
            ArgumentNullException.ThrowIfNull(target, NameOf(target))
            ArgumentNullException.ThrowIfNull(request, NameOf(request))
            ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
            Dim href As String = ObixServerHandler.AbsoluteHref(request, target.Href)
            Try
                Dim tagName As String = Nothing
                If target.TagName IsNot Nothing Then
                    tagName = ObixServerTags.FullName(target.GroupRef, target.TagName)
                    Dim info As ObixServerPointInfo = engine.PointInfo(request.User, tagName)
                    ' A point the user may not read gives a PermissionErr before the kind is
                    ' looked at. This covers the subject, its members, and alarms reached under
                    ' that point. Errors go in the body with status 200.
                    If info Is Nothing Then Return ObixServerHandler.ErrAnswer(200, "obix:PermissionErr", "The user may not read this tag.", target.Version, encoding)
                    ' A point with no shown limit answers as though the href had no object.
                    If Not HasAlarms(info) Then Return NoObject(target, encoding)
                End If
                Select Case target.Kind
                    Case ObixServerTargetKind.AlarmSubject
                        Dim count As Integer = 0
                        ' Without a point, every alarm of the user is counted.
                        For Each alarm As ObixServerAlarm In engine.Alarms(request.User)
                            If alarm IsNot Nothing AndAlso (tagName Is Nothing OrElse alarm.SourceTag = tagName) Then count += 1
                        Next
                        Return ObixServerHandler.ObjectAnswer(Subject(href, count), target.Version, encoding)
                    Case ObixServerTargetKind.AlarmSubjectMember
                        ' Any member other than query is answered as the feed.
                        Return ObixServerHandler.ObjectAnswer(If(target.Member = QuerySegment, QueryOp(href), FeedOf(href)), target.Version, encoding)
                    Case Else     ' An alarm's ack op or the alarm itself, found among the user's alarms.
                        Dim alarm As ObixServerAlarm = Find(engine.Alarms(request.User), target.AlarmId)
                        If alarm Is Nothing Then Return NoObject(target, encoding)
                        ' The ack op is only answered for an alarm that is found, so the ack href
                        ' of an unknown alarm is a BadUriErr.
                        If target.Kind = ObixServerTargetKind.AlarmAck Then Return ObixServerHandler.ObjectAnswer(AckOp(href), target.Version, encoding)
                        Dim sources As New ObixServerAlarmSources(request, target.Version, engine)
                        Return ObixServerHandler.ObjectAnswer(AlarmOf(alarm, href, sources.HrefOf(alarm.SourceTag), engine), target.Version, encoding)
                End Select
            Catch ex As Exception
                ' The exception text goes only to the log, and the client gets CouldNotReadAlarms.
                engine.LogError("The alarm list could not be read: " & ex.Message)
                Return ObixServerHandler.ErrAnswer(200, Nothing, CouldNotReadAlarms, target.Version, encoding)
            End Try
        End Function

        ''' <summary>The answer to the POST on a <c>query</c> - the user's alarms, on the point if the target has one, that the filter keeps, sorted oldest first and cut to the filter's limit. A filter that cannot be read or a read that fails is an error answer.</summary>
        Friend Shared Function PostQuery(target As ObixServerTarget, request As ObixServerRequest, body As ObixObject, engine As ObixServerEngine,
                                         encoding As ObixEncoding) As ObixServerResponse
            ArgumentNullException.ThrowIfNull(target, NameOf(target))
            ArgumentNullException.ThrowIfNull(request, NameOf(request))
            ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
            Dim version As ObixVersion = target.Version
            Dim why As String = Nothing
            ' The filter is read outside the Try. A filter that cannot be read is answered with
            ' its own reason, and no alarm list is read.
            Dim filter As ObixServerAlarmFilter = ObixServerAlarmFilter.Read(body, engine.TimeZone, why)
            If filter Is Nothing Then Return ObixServerHandler.ErrAnswer(200, Nothing, why, version, encoding)
            Try
                Dim tagName As String = Nothing
                If target.TagName IsNot Nothing Then
                    tagName = ObixServerTags.FullName(target.GroupRef, target.TagName)
                    Dim info As ObixServerPointInfo = engine.PointInfo(request.User, tagName)
                    If info Is Nothing Then Return ObixServerHandler.ErrAnswer(200, "obix:PermissionErr", "The user may not read this tag.", version, encoding)
                    If Not HasAlarms(info) Then Return NoObject(target, encoding)
                End If
                Dim kept As New List(Of ObixServerAlarm)
                For Each alarm As ObixServerAlarm In engine.Alarms(request.User)
                    ' Nothing entries in the engine's list are skipped here, and are never matched
                    ' against the filter.
                    If alarm Is Nothing Then Continue For
                    If tagName IsNot Nothing AndAlso alarm.SourceTag <> tagName Then Continue For
                    If filter.Matches(alarm) Then kept.Add(alarm)
                Next
                ' Oldest first - ties by the id.
                kept.Sort(AddressOf Oldest)
                ' The limit is applied after sorting, so the oldest alarms are kept. For example,
                ' with 10 kept and a limit of 3, RemoveRange(3, 7) leaves the three oldest.
                If filter.Limit.HasValue AndAlso kept.Count > filter.Limit.Value Then kept.RemoveRange(CInt(filter.Limit.Value), kept.Count - CInt(filter.Limit.Value))
                Return ObixServerHandler.ObjectAnswer(QueryOut(kept, request, version, engine), version, encoding)
            Catch ex As Exception
                engine.LogError("The alarm list could not be read: " & ex.Message)
                Return ObixServerHandler.ErrAnswer(200, Nothing, CouldNotReadAlarms, version, encoding)
            End Try
        End Function

        ''' <summary>The answer to the POST on an alarm's <c>ack</c> - an alarm not yet acknowledged is acknowledged through the engine if the user may, then the alarm is read again until it shows as acknowledged or the wait runs out, and is handed back in an obix:AckAlarmOut. The body, if any, must be an obj.</summary>
        Friend Shared Function PostAck(target As ObixServerTarget, request As ObixServerRequest, body As ObixObject,
                                       engine As ObixServerEngine, encoding As ObixEncoding) As ObixServerResponse
            ArgumentNullException.ThrowIfNull(target, NameOf(target))
            ArgumentNullException.ThrowIfNull(request, NameOf(request))
            ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
            Dim version As ObixVersion = target.Version
            ' A missing body is accepted. Only a body of another kind is refused.
            If body IsNot Nothing AndAlso body.Kind <> ObixKind.Obj Then
                Return ObixServerHandler.ErrAnswer(200, Nothing, "The body is " & ObixKinds.ToName(body.Kind) & ", but the ack's in is an obj.", version, encoding)
            End If
            Dim current As ObixServerAlarm
            Try
                ' The alarm is looked up before any ack is tried, so an unknown id or a failed
                ' read is answered before the engine is touched.
                current = Find(engine.Alarms(request.User), target.AlarmId)
            Catch ex As Exception
                engine.LogError("The alarm list could not be read: " & ex.Message)
                Return ObixServerHandler.ErrAnswer(200, Nothing, CouldNotReadAlarms, version, encoding)
            End Try
            If current Is Nothing Then Return NoObject(target, encoding)
            ' Only an alarm not yet acknowledged is asked of the engine; an acknowledged one is answered as it reads.
            If Not current.Acked Then
                Try
                    If Not engine.MayAck(request.User, current) Then Return ObixServerHandler.ErrAnswer(200, "obix:PermissionErr", "The user may not acknowledge this alarm.", version, encoding)
                    Dim why As String = engine.Ack(request.User, current.Id)
                    ' Ack hands back Nothing on success and a reason when it refuses. The reason
                    ' goes only to the log, and the client gets fixed text.
                    If why IsNot Nothing Then
                        engine.LogError("An alarm ack was refused: " & why)
                        Return ObixServerHandler.ErrAnswer(200, Nothing, "The server could not acknowledge the alarm.", version, encoding)
                    End If
                Catch ex As Exception
                    engine.LogError("An alarm could not be acknowledged: " & ex.Message)
                    Return ObixServerHandler.ErrAnswer(200, Nothing, "The server could not acknowledge the alarm.", version, encoding)
                End Try
                current = AfterAck(current, request.User, engine)
            End If
            ' The href is built from the alarm that is handed back, after the ack wait.
            Dim href As String = ObixServerHandler.AbsoluteHref(request, AlarmPath(ObixServerHandler.PrefixOf(version), current.Id))
            Dim sources As New ObixServerAlarmSources(request, version, engine)
            Dim outBuilder = New ObixObjectBuilder(ObixKind.Obj)
            outBuilder.Is.Add("obix:AckAlarmOut")
            ' The alarm sits in the AckAlarmOut under the name "alarm", and still has its ack op.
            outBuilder.Children.Add(AlarmOf(current, href, sources.HrefOf(current.SourceTag), engine, "alarm"))
            Return ObixServerHandler.ObjectAnswer(outBuilder.Build(), version, encoding)
        End Function

#Region "Ack"

        ''' <summary>Reads the user's alarms until the acknowledged alarm shows as acknowledged and hands it back. When the alarm is gone, the list cannot be read, or the engine's ack wait runs out, a copy of the alarm marked acknowledged by the user now is handed back.</summary>
        Private Shared Function AfterAck(alarm As ObixServerAlarm, user As ObixServerUser, engine As ObixServerEngine) As ObixServerAlarm
            Dim waited As Stopwatch = Stopwatch.StartNew()
            Do
                Try
                    Dim current As ObixServerAlarm = Find(engine.Alarms(user), alarm.Id)
                    If current Is Nothing Then Exit Do
                    If current.Acked Then Return current
                Catch ex As Exception
                    ' A failed read ends the wait instead of failing the request, because the
                    ' engine has already accepted the ack.
                    Exit Do
                End Try
                ' The alarm list is read before the elapsed time is checked, so at least one read
                ' happens even when the engine's ack wait is zero. Between reads the thread sleeps
                ' AckPoll milliseconds. For example, a one second wait gives about twenty reads,
                ' fewer when the reads themselves are slow.
                If waited.Elapsed >= engine.AckWait Then Exit Do
                Thread.Sleep(AckPoll)
            Loop
            ' This is reached when the alarm is gone, the list failed to read, or the wait ran
            ' out. The ack itself already went through, so the answer still shows the alarm as
            ' acknowledged, with this user's name and the engine's current time rather than what
            ' the engine recorded.
            Dim handed As ObixServerAlarm = alarm.Copy()
            handed.Acked = True : handed.AckedUser = user.Name : handed.AckedTime = engine.Now
            Return handed
        End Function

#End Region

#End Region

#Region "Query"

        ''' <summary>A query answer - an obix:AlarmQueryOut with the count, the earliest and latest alarm times, and a list of the alarms.</summary>
        Friend Shared Function QueryOut(alarms As IReadOnlyList(Of ObixServerAlarm), request As ObixServerRequest,
                                         version As ObixVersion, engine As ObixServerEngine) As ObixObject
            ArgumentNullException.ThrowIfNull(alarms, NameOf(alarms))
            ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
            Dim zone As TimeZoneInfo = engine.TimeZone
            Dim tz As String = ObixServerLobby.IanaNameOf(zone)
            ' The start and end times are the earliest and latest alarm times among the alarms handed in.
            Dim earliest As System.Nullable(Of DateTimeOffset) = Nothing
            Dim latest As System.Nullable(Of DateTimeOffset) = Nothing
            For Each alarm As ObixServerAlarm In alarms
                Dim stamped = alarm.AlarmTime
                If Not stamped.HasValue Then Continue For
                ' Alarms without a time do not move start or end. When none has a time, both are
                ' written as null abstimes.
                If (Not earliest.HasValue) OrElse (stamped.Value < earliest.Value) Then earliest = stamped
                If (Not latest.HasValue) OrElse (stamped.Value > latest.Value) Then latest = stamped
            Next
            Dim outBuilder = New ObixObjectBuilder(ObixKind.Obj)
            outBuilder.Is.Add("obix:AlarmQueryOut")
            ' The count is of the alarms handed in, which after a query's limit is the cut list,
            ' not every match.
            outBuilder.Children.Add((New ObixObjectBuilder(ObixKind.Int) With {.Name = "count", .Val = alarms.Count.ToString(CultureInfo.InvariantCulture)}).Build())
            outBuilder.Children.Add(AbstimeOf("start", earliest, zone, tz))
            outBuilder.Children.Add(AbstimeOf("end", latest, zone, tz))
            Dim data = New ObixObjectBuilder(ObixKind.List) With {.Name = "data"}
            data.Of.Add("obix:Alarm")
            Dim prefix As String = ObixServerHandler.PrefixOf(version)
            Dim sources As New ObixServerAlarmSources(request, version, engine)
            For Each alarm As ObixServerAlarm In alarms
                Dim href As String = ObixServerHandler.AbsoluteHref(request, AlarmPath(prefix, alarm.Id))
                data.Children.Add(AlarmOf(alarm, href, sources.HrefOf(alarm.SourceTag), engine))
            Next
            outBuilder.Children.Add(data.Build())
            Return outBuilder.Build()
        End Function

        ''' <summary>Orders two alarms by alarm time, the ones without a time first, ties by the id.</summary>
        Friend Shared Function Oldest(a As ObixServerAlarm, b As ObixServerAlarm) As Integer
            ' An alarm without a time sorts before any alarm with one. A positive result means a
            ' goes after b.
            If a.AlarmTime.HasValue <> b.AlarmTime.HasValue Then Return If(a.AlarmTime.HasValue, 1, -1)
            If a.AlarmTime.HasValue Then
                ' Times are compared as UTC, so the offset does not matter. For example,
                ' 10:00+02:00 and 08:00+00:00 compare equal and fall through to the id.
                Dim order As Integer = a.AlarmTime.Value.UtcDateTime.CompareTo(b.AlarmTime.Value.UtcDateTime)
                If order <> 0 Then Return order
            End If
            ' Ordinal id order breaks ties, which keeps the order total and the same on every
            ' read.
            Return String.CompareOrdinal(a.Id, b.Id)
        End Function

#End Region

#Region "Helper"

        ''' <summary>Finds an alarm in a list by id.</summary>
        Friend Shared Function Find(alarms As IReadOnlyList(Of ObixServerAlarm), id As String) As ObixServerAlarm
            ' A missing list or id finds nothing, which callers answer as a BadUriErr.
            If alarms Is Nothing OrElse id Is Nothing Then Return Nothing
            For Each alarm As ObixServerAlarm In alarms
                ' Ids match case-sensitively, and Nothing entries are passed over.
                If alarm IsNot Nothing AndAlso String.Equals(alarm.Id, id, StringComparison.Ordinal) Then Return alarm
            Next
            Return Nothing
        End Function

        ''' <summary>The answer to an alarm href that has no object - an obix:BadUriErr.</summary>
        Private Shared Function NoObject(target As ObixServerTarget, encoding As ObixEncoding) As ObixServerResponse
            Return ObixServerHandler.ErrAnswer(200, "obix:BadUriErr", "No object has this href.", target.Version, encoding)
        End Function

        ''' <summary>An abstime element - the instant in the zone with its tz, or a null val.</summary>
        Private Shared Function AbstimeOf(name As String, instant As System.Nullable(Of DateTimeOffset),
                                          zone As TimeZoneInfo, tz As String) As ObixObject
            Dim valBuilder = New ObixObjectBuilder(ObixKind.Abstime) With {.Name = name, .Tz = tz}
            ' A null abstime still carries the tz.
            If instant.HasValue Then valBuilder.Val = ObixServerLobby.AbstimeVal(instant.Value, zone) Else valBuilder.IsNull = True
            Return valBuilder.Build()
        End Function

        ''' <summary>A string element - its val, or a null val for Nothing.</summary>
        Private Shared Function StrOf(name As String, val As String) As ObixObject
            Dim valBuilder = New ObixObjectBuilder(ObixKind.Str) With {.Name = name}
            If val Is Nothing Then valBuilder.IsNull = True Else valBuilder.Val = val
            Return valBuilder.Build()
        End Function

        ''' <summary>A real element - the number's text.</summary>
        Private Shared Function RealOf(name As String, number As Double) As ObixObject
            Return (New ObixObjectBuilder(ObixKind.Real) With {.Name = name, .Val = ObixServerPoints.RealText(number)}).Build()
        End Function

#End Region

    End Class

End Namespace
