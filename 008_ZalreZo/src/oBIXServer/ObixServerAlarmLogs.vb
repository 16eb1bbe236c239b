Option Strict On
Option Explicit On

Imports System.Globalization
Imports ZalreZo.oBIXCore

Namespace oBIXServer

    ''' <summary>
    '''   The alarm logs under <c>/obix/alarmLogs/</c>: the lobby of the logs, the subject of each
    '''   log and the answer to a log's query. The application supplies the names of the logs and
    '''   the history through the <see cref="ObixServerEngine"/>; this class shapes them for the wire.
    ''' </summary>
    ''' <seealso cref="ObixServerAlarms"/>
    ''' <seealso cref="ObixServerAlarmSources"/>
    Friend NotInheritable Class ObixServerAlarmLogs

        ''' <summary>The most records one query answers.</summary>
        Friend Const RecordCap As Integer = 5000

        Friend Const AlarmLogsSegment As String = "alarmLogs"
        Friend Const NoReadText As String = "The user may not read the alarm logs."
        Friend Const CouldNotReadLogs As String = "The server could not read the alarm logs."
        Friend Const CouldNotReadLog As String = "The server could not read the alarm log."

        ' The suffixes an alarm ID carries after the name of its tag.
        Private Shared ReadOnly s_TagSuffixes As String() = {
            "_HiHi", "_LoLo", "_Hi", "_Lo", "_Dig", "_ROC"
        }

        ''' <summary>
        ''' These are the times BasisOf gives for an unset lower and upper boundary.
        ''' </summary>
        Private Shared ReadOnly s_Earliest As New DateTime(1900, 1, 1)
        Private Shared ReadOnly s_Latest As New DateTime(9999, 12, 31)

        ''' <summary>
        ''' The class has only shared members; no instance is made.
        ''' </summary>
        Private Sub New()
        End Sub

        ' The href of a log, its name escaped as one segment: prefix & "alarmLogs/Tank1/".
        Friend Shared Function LogPath(ByVal prefix As String, ByVal name As String) As String
            ' EscapeDataString escapes "/" too, so a name with a slash stays one segment: "Tank 1"
            ' gives prefix & "alarmLogs/Tank%201/". The trailing slash lets "query/" be appended.
            Return prefix & AlarmLogsSegment & "/" & Uri.EscapeDataString(name) & "/"
        End Function

        ''' <summary>Builds the lobby of the alarm logs under the <c>/obix/alarmLogs/</c> href.</summary>
        ''' <remarks>
        '''   One relative reference per log, in the order of <paramref name="names"/>, each an
        '''   <c>obix:AlarmSubject</c> with the log's name as its display name.
        ''' </remarks>
        ''' <param name="href">The href of the lobby.</param>
        ''' <param name="names">The names of the alarm logs, in their order in the lobby.</param>
        Friend Shared Function List(ByVal href As String, ByVal names As IReadOnlyList(Of String)) As ObixObject
            If names Is Nothing Then Throw New ArgumentNullException(NameOf(names))

            Dim lobby As New ObixObjectBuilder(ObixKind.Obj) With {.Href = href}
            ' childNames(i) is read for every index of names, so NamesOf must give one child name
            ' per log, in the same order.
            Dim childNames As String() = ObixServerTags.NamesOf(names)
            For i = 0 To names.Count - 1
                Dim item As New ObixObjectBuilder(ObixKind.Ref) With {
                    .Name = childNames(i),
                    .Href = Uri.EscapeDataString(names(i)) & "/",
                    .DisplayName = names(i)
                }
                item.Is.Add("obix:AlarmSubject")
                lobby.Children.Add(item.Build())
            Next

            Return lobby.Build()
        End Function

        ''' <summary>Builds the subject of an alarm log: a null <c>count</c> and the log's query operation.</summary>
        ''' <param name="href">The href of the alarm log.</param>
        ''' <param name="name">The name of the alarm log.</param>
        Friend Shared Function Subject(ByVal href As String, ByVal name As String) As ObixObject
            Dim builder As New ObixObjectBuilder(ObixKind.Obj) With {
                .Href = href,
                .DisplayName = name
            }
            builder.Is.Add("obix:AlarmSubject")
            builder.Children.Add((New ObixObjectBuilder(ObixKind.Int) With {.Name = "count", .IsNull = True}).Build())
            ' href is taken to end in "/", as LogPath gives it, so the query sits one segment
            ' below the log.
            builder.Children.Add(ObixServerAlarms.QueryOp(href & "query/"))
            Return builder.Build()
        End Function

        ''' <summary>Answers a GET on the lobby, a log's subject or a log's query operation.</summary>
        ''' <remarks>
        '''   A user who may not read the alarm logs gets a <c>PermissionErr</c>; a log name outside
        '''   the list gets a <c>BadUriErr</c>.
        ''' </remarks>
        ''' <param name="target">The target of the call.</param>
        ''' <param name="request">The request the client sent.</param>
        ''' <param name="engine">The engine the server talks to.</param>
        ''' <param name="encoding">The encoding of the answer.</param>
        Friend Shared Function AnswerGet(
            ByVal target As ObixServerTarget,
            ByVal request As ObixServerRequest,
            ByVal engine As ObixServerEngine,
            ByVal encoding As ObixEncoding) As ObixServerResponse

            If target Is Nothing Then Throw New ArgumentNullException(NameOf(target))
            If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
            If engine Is Nothing Then Throw New ArgumentNullException(NameOf(engine))

            Dim href = ObixServerHandler.AbsoluteHref(request, target.Href)
            Dim refusal As ObixServerResponse = Nothing
            Dim names = NamesFor(target, request, engine, encoding, refusal)
            If names Is Nothing Then Return refusal

            ' Any target kind other than the lobby and the query is answered as the log's subject.
            Select Case target.Kind
                Case ObixServerTargetKind.AlarmLogList
                    Return ObixServerHandler.ObjectAnswer(List(href, names), target.Version, encoding)
                Case ObixServerTargetKind.AlarmLogQuery
                    Return ObixServerHandler.ObjectAnswer(ObixServerAlarms.QueryOp(href), target.Version, encoding)
                Case Else
                    Return ObixServerHandler.ObjectAnswer(Subject(href, target.LogName), target.Version, encoding)
            End Select
        End Function

        ''' <summary>Answers a POST on a log's query: the request an <c>obix:AlarmFilter</c>, the answer an <c>obix:AlarmQueryOut</c>.</summary>
        ''' <remarks>
        '''   A body that does not read is answered with an error carrying the reason. The engine
        '''   gives the history, <see cref="ObixServerAlarmFilter.Matches"/> keeps the records that
        '''   pass the filter up to its limit, and the records are sorted oldest first.
        ''' </remarks>
        ''' <param name="target">The target of the call.</param>
        ''' <param name="request">The request the client sent.</param>
        ''' <param name="body">The body of the request, the filter.</param>
        ''' <param name="engine">The engine the server talks to.</param>
        ''' <param name="encoding">The encoding of the answer.</param>
        Friend Shared Function PostQuery(
            ByVal target As ObixServerTarget,
            ByVal request As ObixServerRequest,
            ByVal body As ObixObject,
            ByVal engine As ObixServerEngine,
            ByVal encoding As ObixEncoding) As ObixServerResponse

            If target Is Nothing Then Throw New ArgumentNullException(NameOf(target))
            If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
            If engine Is Nothing Then Throw New ArgumentNullException(NameOf(engine))

            Dim version = target.Version
            Dim cause As String = Nothing
            ' The body is read before the permission check, so a body that does not read gets its
            ' reason back whatever the user's rights.
            Dim filter = ObixServerAlarmFilter.Read(body, engine.TimeZone, cause)
            If filter Is Nothing Then Return ObixServerHandler.ErrAnswer(200, Nothing, cause, version, encoding)

            Dim refusal As ObixServerResponse = Nothing
            ' This runs only for its refusal; once the target's log is known to exist, the names
            ' are not needed.
            If NamesFor(target, request, engine, encoding, refusal) Is Nothing Then Return refusal

            Dim filtered As New List(Of ObixServerAlarm)()
            ' The limit is clamped to RecordCap: a limit of 20000 asks for 5000, and a limit of 10
            ' asks for 10. A limit of 0 or below leaves the engine uncalled and answers an empty
            ' list.
            Dim limit As Integer = If(filter.Limit.HasValue, CInt(Math.Min(filter.Limit.Value, RecordCap)), RecordCap)

            Dim lo As Integer?, hi As Integer?
            ' When no record can match, the engine is not called. The answer is an empty
            ' AlarmQueryOut with count 0 and null start and end. lo and hi must start as Nothing,
            ' because AskedOf only ever sets them.
            If limit > 0 AndAlso AskedOf(filter, lo, hi) Then
                ' The types and the states are not passed to the engine; when they are set,
                ' Matches drops records after the engine, so the engine is asked for the full cap.
                Dim postFiltered As Boolean = filter.Types IsNot Nothing OrElse filter.Active.HasValue OrElse filter.Acked.HasValue
                Dim history As IReadOnlyList(Of ObixServerAlarm)
                Try
                    ' With no type or state filter, the engine is asked only for the limit. lo and
                    ' hi stay Nothing where a priority side is open.
                    history = engine.AlarmHistory(request.User, target.LogName, filter.Start, filter.End, filter.Group, lo, hi, If(postFiltered, RecordCap, limit))
                Catch ex As Exception
                    ' The exception's message goes only to the log; the client gets the fixed
                    ' CouldNotReadLog text.
                    engine.LogError("An alarm log could not be read: " & ex.Message)
                    Return ObixServerHandler.ErrAnswer(200, Nothing, CouldNotReadLog, version, encoding)
                End Try

                ' A Nothing history counts as empty, and Nothing records are skipped.
                For Each record In If(history, Array.Empty(Of ObixServerAlarm)())
                    If record IsNot Nothing AndAlso filter.Matches(record) Then
                        filtered.Add(record)
                        ' The limit is at least 1 here, so the count meets it exactly before the
                        ' list can grow past it.
                        If filtered.Count = limit Then Exit For
                    End If
                Next
                ' Sorting comes after the cut at the limit. The kept records are the first ones
                ' from the engine that pass the filter, then put oldest first. They are not the
                ' oldest of the whole log.
                filtered.Sort(AddressOf ObixServerAlarms.Oldest)
            End If

            Return ObixServerHandler.ObjectAnswer(QueryOut(filtered, request, version, engine), version, encoding)
        End Function

        ' Checks that the filter can match a record at all and gives the priority bounds the
        ' engine takes as Integer; False when no record can match.
        Private Shared Function AskedOf(
            ByVal filter As ObixServerAlarmFilter,
            ByRef minPriority As Integer?,
            ByRef maxPriority As Integer?) As Boolean

            ' A start after the end leaves an empty window; an equal start and end is kept.
            If filter.Start.HasValue AndAlso filter.End.HasValue AndAlso filter.Start.Value > filter.End.Value Then Return False

            If filter.MinPriority.HasValue Then
                ' The filter's bounds are wider than Integer. A minimum above Integer.MaxValue
                ' excludes every record. A minimum at or below Integer.MinValue, say -3000000000,
                ' passes every priority, so it is sent as no bound at all.
                If filter.MinPriority.Value > Integer.MaxValue Then Return False ' every priority sits under the limit
                If filter.MinPriority.Value > Integer.MinValue Then minPriority = CInt(filter.MinPriority.Value)
            End If

            If filter.MaxPriority.HasValue Then
                ' This mirrors the minimum: a maximum below Integer.MinValue excludes every
                ' record, and one at or above Integer.MaxValue is sent as no bound.
                If filter.MaxPriority.Value < Integer.MinValue Then Return False ' every priority sits over the limit
                If filter.MaxPriority.Value < Integer.MaxValue Then maxPriority = CInt(filter.MaxPriority.Value)
            End If

            ' This is checked after clamping, so a minimum of 10 and a maximum of 5 give False.
            If minPriority.HasValue AndAlso maxPriority.HasValue AndAlso minPriority.Value > maxPriority.Value Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Gives the log names, or Nothing with refusal set to the answer to send. Both GET and
        ''' POST go through it, so the permission and name checks stay in one place.
        ''' </summary>
        Private Shared Function NamesFor(
            ByVal target As ObixServerTarget, ByVal request As ObixServerRequest,
            ByVal engine As ObixServerEngine, ByVal encoding As ObixEncoding,
            ByRef refusal As ObixServerResponse) As IReadOnlyList(Of String)

            Dim names As IReadOnlyList(Of String)
            Try
                ' Permission is checked before the names are read. A refused user gets
                ' PermissionErr even for a log name that does not exist, and the engine is never
                ' asked for the names.
                If Not engine.MayReadAlarmLogs(request.User) Then
                    refusal = ObixServerHandler.ErrAnswer(200, "obix:PermissionErr", NoReadText, target.Version, encoding)
                    Return Nothing
                End If

                names = If(engine.AlarmLogNames(), Array.Empty(Of String)())
            Catch ex As Exception
                engine.LogError("The alarm logs could not be listed: " & ex.Message)
                refusal = ObixServerHandler.ErrAnswer(200, Nothing, CouldNotReadLogs, target.Version, encoding)
                Return Nothing
            End Try

            ' Names match case-sensitively: a request for "tank1" when the log is "Tank1" gets
            ' BadUriErr. The lobby itself needs no name.
            If target.Kind <> ObixServerTargetKind.AlarmLogList AndAlso
               Not names.Contains(target.LogName, StringComparer.Ordinal) Then

                refusal = ObixServerHandler.ErrAnswer(200, "obix:BadUriErr", "No object has this href.", target.Version, encoding)
                Return Nothing
            End If

            Return names
        End Function

        ''' <summary>Builds the <c>obix:AlarmQueryOut</c> answer for the records.</summary>
        ''' <param name="records">The records, in the order they are answered.</param>
        ''' <param name="request">The request of the answer.</param>
        ''' <param name="version">The oBIX version the client speaks.</param>
        ''' <param name="engine">The engine the server talks to.</param>
        Friend Shared Function QueryOut(
            ByVal records As IReadOnlyList(Of ObixServerAlarm), ByVal request As ObixServerRequest,
            ByVal version As ObixVersion, ByVal engine As ObixServerEngine) As ObixObject

            If records Is Nothing Then Throw New ArgumentNullException(NameOf(records))
            If engine Is Nothing Then Throw New ArgumentNullException(NameOf(engine))

            Dim zone = engine.TimeZone
            Dim tz = ObixServerLobby.IanaNameOf(zone)

            ' The span the records cover, by their alarm times.
            Dim start As DateTimeOffset? = Nothing, stopped As DateTimeOffset? = Nothing
            For Each record In records
                Dim instant = record.AlarmTime
                If Not instant.HasValue Then Continue For
                ' Start and end are the smallest and largest alarm times over all records,
                ' whatever their order. Records without a time are skipped, and if none has one,
                ' both stay null. DateTimeOffset compares instants, so records with different
                ' offsets still order correctly.
                If Not start.HasValue OrElse instant.Value < start.Value Then start = record.AlarmTime
                If Not stopped.HasValue OrElse instant.Value > stopped.Value Then stopped = record.AlarmTime
            Next

            Dim answer As New ObixObjectBuilder(ObixKind.Obj)
            answer.Is.Add("obix:AlarmQueryOut")
            answer.Children.Add(
                (New ObixObjectBuilder(ObixKind.Int) With {.Name = "count", .Val = records.Count.ToString(CultureInfo.InvariantCulture)}).Build())
            answer.Children.Add(AbstimeOf("start", start, zone, tz))
            answer.Children.Add(AbstimeOf("end", stopped, zone, tz))

            Dim data As New ObixObjectBuilder(ObixKind.List) With {.Name = "data"}
            data.Of.Add("obix:Alarm")
            Dim sources = New ObixServerAlarmSources(request, version, engine)
            For Each record In records
                data.Children.Add(ObixServerAlarms.AlarmOf(record, Nothing, sources.HrefOf(record.SourceTag), engine, Nothing, True))
            Next
            answer.Children.Add(data.Build())

            Return answer.Build()
        End Function

        ''' <summary>Turns a filter boundary into the time the log stores, or the earliest or latest time when none is set.</summary>
        ''' <param name="instant">The boundary, or Nothing if none is set.</param>
        ''' <param name="utc">True if the log stores UTC times; otherwise local times.</param>
        ''' <param name="zone">The time zone of the local times, Nothing for the machine's.</param>
        ''' <param name="latest">True for the upper boundary, False for the lower.</param>
        Friend Shared Function BasisOf(
            ByVal instant As DateTimeOffset?, ByVal utc As Boolean, ByVal zone As TimeZoneInfo, ByVal latest As Boolean) As DateTime

            ' An open boundary becomes the fixed earliest or latest time, so every boundary yields
            ' a DateTime.
            If Not instant.HasValue Then Return If(latest, s_Latest, s_Earliest)

            If utc Then
                ' For a UTC log, the offset is dropped after converting: 12:00+02:00 becomes 10:00
                ' with Unspecified kind.
                Return DateTime.SpecifyKind(instant.Value.UtcDateTime, DateTimeKind.Unspecified)
            End If

            ' For a local log, the instant is moved into the log's zone and the offset dropped:
            ' 12:00+02:00 in a zone at +01:00 becomes 11:00.
            Return TimeZoneInfo.ConvertTime(instant.Value, If(zone, TimeZoneInfo.Local)).DateTime
        End Function

        ''' <summary>Builds an alarm record from a row of an alarm log.</summary>
        ''' <remarks>
        '''   Column names are matched without regard to case. <c>AlarmComment</c> falls back to
        '''   <c>Comment</c>; the source tag is derived from the <c>AlarmID</c>.
        ''' </remarks>
        ''' <param name="row">The row, by column name.</param>
        ''' <param name="utc">True if the log stores UTC times; otherwise local times.</param>
        ''' <param name="zone">The time zone of the local times, Nothing for the machine's.</param>
        Friend Shared Function RecordOf(
            ByVal row As IReadOnlyDictionary(Of String, Object), ByVal utc As Boolean, ByVal zone As TimeZoneInfo) As ObixServerAlarm

            If row Is Nothing Then Throw New ArgumentNullException(NameOf(row))

            ' Keys that differ only in case collapse, and the later one in the row wins. Null keys
            ' are dropped.
            Dim columns As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each pair In row
                If pair.Key IsNot Nothing Then columns(pair.Key) = pair.Value
            Next

            Dim id = TextOf(columns, "AlarmID")
            Dim comment = TextOf(columns, "AlarmComment")
            ' An AlarmComment that is missing, null or empty falls back to Comment.
            If comment.Length = 0 Then comment = TextOf(columns, "Comment")

            ' A priority that is missing, not a number or outside Integer becomes 0. CInt rounds
            ' half to even, so 2.5 gives 2 and 3.5 gives 4.
            Dim priority = RealOf(columns, "Priority")
            Return New ObixServerAlarm With {
                .Id = id,
                .Type = TextOf(columns, "AlarmType"),
                .Group = TextOf(columns, "AlarmGroup"),
                .Priority = If(Double.IsNaN(priority) OrElse priority < Integer.MinValue OrElse priority > Integer.MaxValue, 0, CInt(priority)),
                .Text = TextOf(columns, "AlarmText"),
                .Active = BoolOf(columns, "Active"),
                .Acked = BoolOf(columns, "Acked"),
                .Value = RealOf(columns, "AlarmValue"),
                .Limit = RealOf(columns, "AlarmLimit"),
                .ClearedValue = RealOf(columns, "ClearedValue"),
                .Comment = comment,
                .AckedUser = TextOf(columns, "AckedUser"),
                .AlarmTime = TimeOf(columns, "AlarmDateTime", utc, zone),
                .ClearedTime = TimeOf(columns, "ClearedDateTime", utc, zone),
                .AckedTime = TimeOf(columns, "AckedDateTime", utc, zone),
                .SourceTag = TagOf(id)
            }
        End Function

        ''' <summary>Derives the name of the tag from the ID of an alarm.</summary>
        ''' <remarks>The ID without the first of <see cref="s_TagSuffixes"/> it ends with; "" when it ends with none.</remarks>
        ''' <param name="id">The alarm ID, or Nothing.</param>
        Friend Shared Function TagOf(ByVal id As String) As String
            If String.IsNullOrEmpty(id) Then Return ""

            For Each suffix In s_TagSuffixes
                ' The match is case-sensitive, and the ID must be longer than the suffix.
                ' "Tank1_HiHi" gives "Tank1"; "Tank1_hi" and "_Hi" give "".
                If id.Length > suffix.Length AndAlso id.EndsWith(suffix, StringComparison.Ordinal) Then
                    Return id.Substring(0, id.Length - suffix.Length)
                End If
            Next

            Return ""
        End Function

        ' A column as text; "" when it is missing or null.
        Private Shared Function TextOf(ByVal columns As Dictionary(Of String, Object), ByVal name As String) As String
            Dim value As Object = Nothing
            If Not columns.TryGetValue(name, value) OrElse value Is Nothing Then Return ""
            ' Invariant culture gives numbers the same form on every machine: 1.5 reads as "1.5",
            ' never "1,5". DBNull reads as "".
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        ' A column as a number; NaN when it is missing, null, a Boolean or not a number.
        Private Shared Function RealOf(ByVal columns As Dictionary(Of String, Object), ByVal name As String) As Double
            Dim value As Object = Nothing
            If Not columns.TryGetValue(name, value) OrElse value Is Nothing OrElse TypeOf value Is Boolean Then Return Double.NaN

            Dim word = TryCast(value, String)
            If word IsNot Nothing Then
                Dim number As Double
                ' The text is parsed invariantly: "1e3" gives 1000, and "1,5" gives NaN.
                Return If(Double.TryParse(word.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, number), number, Double.NaN)
            End If

            If TypeOf value Is IConvertible Then
                Try
                    Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
                Catch ex As Exception
                    Return Double.NaN
                End Try
            End If

            Return Double.NaN
        End Function

        ' A column as a Boolean: True for True, "true" or a number other than 0; otherwise False.
        Private Shared Function BoolOf(ByVal columns As Dictionary(Of String, Object), ByVal name As String) As Boolean
            Dim value As Object = Nothing
            If Not columns.TryGetValue(name, value) OrElse value Is Nothing Then Return False

            If TypeOf value Is Boolean Then Return CBool(value)

            Dim text = TryCast(value, String)
            If text IsNot Nothing Then
                text = text.Trim()
                If String.Equals(text, "true", StringComparison.OrdinalIgnoreCase) Then Return True

                Dim number As Double
                ' "1" and " TRUE " give True; "0", "0.0" and "yes" give False.
                Return Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, number) AndAlso number <> 0.0R
            End If

            ' Other types go through RealOf: a nonzero number is True, and anything without a
            ' number is False.
            Dim numeric = RealOf(columns, name)
            Return Not Double.IsNaN(numeric) AndAlso numeric <> 0.0R
        End Function

        ' A column as an instant; Nothing when it is missing, null or not a time.
        Private Shared Function TimeOf(
            ByVal columns As Dictionary(Of String, Object), ByVal name As String,
            ByVal utc As Boolean, ByVal zone As TimeZoneInfo) As DateTimeOffset?

            Dim value As Object = Nothing
            If Not columns.TryGetValue(name, value) OrElse value Is Nothing Then Return Nothing

            Dim moment As DateTime
            If TypeOf value Is DateTime Then
                moment = CType(value, DateTime)
            ElseIf TypeOf value Is DateTimeOffset Then
                ' A DateTimeOffset already fixes its instant, so it bypasses utc and zone.
                Return CType(value, DateTimeOffset)
            Else
                Dim text = TryCast(value, String)
                ' Text is parsed invariantly. Text that is not a time, and any other type such as
                ' a number, gives Nothing.
                If text Is Nothing OrElse Not DateTime.TryParse(text.Trim(), CultureInfo.InvariantCulture, DateTimeStyles.None, moment) Then Return Nothing
            End If

            Return ObixServerReading.InstantOf(moment, utc, zone)
        End Function

        ' An abstime child, null when there is no instant.
        Private Shared Function AbstimeOf(
            ByVal name As String, ByVal instant As DateTimeOffset?, ByVal zone As TimeZoneInfo, ByVal tz As String) As ObixObject

            ' tz is set even on a null abstime.
            Dim builder As New ObixObjectBuilder(ObixKind.Abstime) With {.Name = name, .Tz = tz}
            If instant.HasValue Then
                builder.Val = ObixServerLobby.AbstimeVal(instant.Value, zone)
            Else
                builder.IsNull = True
            End If

            Return builder.Build()
        End Function

    End Class

End Namespace
