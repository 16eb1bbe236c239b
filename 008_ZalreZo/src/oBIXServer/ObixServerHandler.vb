Imports System.IO
Imports ZalreZo.oBIXCore

Namespace oBIXServer
Friend NotInheritable Class ObixServerHandler

    ''' <summary>The verbs a base href answers; an unserved verb carries them in Allow.</summary>
    Friend Const AllowedMethods As String = "GET, HEAD, PUT, POST, DELETE"

    ''' <summary>The suffix of the Content-Type of every answer.</summary>
    Private Const ContentTypeSuffix As String = "; charset=utf-8"

    ''' <summary>
    ''' The class holds only shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The raw, un-decoded path and query of a request, as the client sent them. The raw target is
    ''' taken from the server's IHttpRequestFeature, whose value is not yet decoded, so a "%2F"
    ''' inside a segment is kept as is. If no such feature is available, the raw target is rebuilt
    ''' from the request path and the query string.
    ''' </summary>
    Private Shared Function RawTargetOf(ByVal ctx As Microsoft.AspNetCore.Http.HttpContext) As String
        Dim feature = ctx.Features.Get(Of Microsoft.AspNetCore.Http.Features.IHttpRequestFeature)()

        ' RawTarget is used so that an escaped "%2F" inside a segment still reaches the scope
        ' check in Resolve as three characters and not as a slash. The fallback rebuilds the
        ' target from the path and query in their escaped form.
        Return If(feature IsNot Nothing AndAlso Not String.IsNullOrEmpty(feature.RawTarget), _
            feature.RawTarget, _
            ctx.Request.Path.ToUriComponent() & ctx.Request.QueryString.ToUriComponent())

    End Function

    ''' <summary>The raw path of an already-captured raw target, with the query and fragment parts off.</summary>
    Friend Shared Function RawPathOf(ByVal rawTarget As String) As String
        If String.IsNullOrEmpty(rawTarget) Then Return ""

        Dim path = rawTarget

        If Not path.StartsWith("/"c) Then
            Dim schemeEnd = path.IndexOf("://", StringComparison.Ordinal)

            If schemeEnd < 0 Then

                Return path

            End If

            Dim pathStart = path.IndexOf("/"c, schemeEnd + 3)

            path = If(pathStart < 0, "/", path.Substring(pathStart))

        End If

        ' The query and fragment are cut at the first "?" or "#": "/obix/tags/?a=1" gives
        ' "/obix/tags/".
        Dim cut = path.IndexOfAny({"?"c, "#"c})

        Return If(cut < 0, path, path.Substring(0, cut))

    End Function

    ''' <summary>
    ''' One complete transaction: the answer to the request, counted in the diagnostics and, if
    ''' transactions are logged, written to the transaction log. A request that cannot be answered
    ''' is counted as failed and its error is passed on.
    ''' </summary>
    Friend Shared Function Serve(ByVal request As ObixServerRequest, _
                                 ByVal engine As ObixServerEngine, ByVal auth As ObixServerAuth, _
                                 ByVal diagnostics As ObixServerDiagnostics) As ObixServerResponse

        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        If engine Is Nothing Then Throw New ArgumentNullException(NameOf(engine))
        If diagnostics Is Nothing Then Throw New ArgumentNullException(NameOf(diagnostics))

        Dim logging = engine.LogTransactions
        ' The body is captured for the log here, before Handle decodes and so advances the same
        ' stream. It is taken only when transactions are logged.
        Dim body = If(logging, ObixServerDiagnostics.BodyBytes(request.Body), Nothing)

        Dim response As ObixServerResponse

        Try
            response = Handle(request, engine, auth)

            ' Encode runs inside the Try, so a failure to encode is counted as failed and never as
            ' answered.
            response.Encode()

        Catch ex As Exception
            Dim line = $"{ObixServerDiagnostics.RequestName(request)} could not be answered: {ex.Message}"

            diagnostics.Failed(line, engine.Now.LocalDateTime)

            If logging Then
                engine.LogTransaction(ObixServerDiagnostics.RequestLine(request, body))
                engine.LogTransaction(line)
            End If

            ' The exception is rethrown unchanged. No oBIX answer is produced, and the HTTP layer
            ' decides what the client sees.
            Throw

        End Try

        ' Only a response that was built and encoded is counted as answered.
        diagnostics.Answered(request, response, engine.Now.LocalDateTime)
        ' PollCounters is set only on some responses. Where it is Nothing, no poll is counted.
        response.PollCounters?.Answered(response.Body.Length)

        If logging Then
            engine.LogTransaction(ObixServerDiagnostics.RequestLine(request, body))
            engine.LogTransaction(ObixServerDiagnostics.AnswerLine(request, response))
        End If

        Return response

    End Function

    ''' <summary>
    ''' One request to one answer, the transport-free core of the oBIX server. The path decides the
    ''' version, the method the verb; an unlicensed server, a caller not signed in or a verb not
    ''' served is refused before anything else is done.
    ''' </summary>
    Friend Shared Function Handle(ByVal request As ObixServerRequest, ByVal engine As ObixServerEngine, _
                                  Optional ByVal auth As ObixServerAuth = Nothing) As ObixServerResponse

        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        If engine Is Nothing Then Throw New ArgumentNullException(NameOf(engine))
        If auth Is Nothing Then auth = New ObixServerAuth

        ' The path selects the version and leads the request to its target.
        Dim version As ObixVersion
        Dim root As String = Nothing

        ' Paths outside both oBIX roots are the only ones answered with a bare 404. Every other
        ' missing object is answered with an err object, as in the steps below.
        If Not TryVersionOf(RawPathOf(request.RawTarget), version, root) _
            Then Return New ObixServerResponse(404) ' not an oBIX address

        ' A missing method becomes "", which IsAllowed refuses with 405.
        Dim method = If(request.Method, "").ToUpperInvariant()
        ' The negotiated encoding may be empty at this point. The 406 for it is deferred until the
        ' caller is known to be licensed, signed in and using a served verb.
        Dim encoding = ObixNegotiation.ChooseResponse(request.Accept, version = ObixVersion.V1_1)

        ' A server that is not licensed answers nothing but its license notice.
        If Not engine.Licensed Then Return ErrAnswer(200, "obix:PermissionErr", _
                                                     "oBIX is not licensed on this server.", version, encoding.GetValueOrDefault())

        ' Everything below is walled off by the server's accounts.
        request.User = auth.Authenticate(request.Authorization, engine.AllowAnonymous, engine)

        If request.User Is Nothing Then
            Dim refused = ErrAnswer(401, "obix:PermissionErr", _
                                    "Valid OAS credentials are required.", version, encoding.GetValueOrDefault())

            ' This header asks the client to retry with Basic credentials encoded as UTF-8.
            refused.Headers("WWW-Authenticate") = "Basic realm=""oBIX"", charset=""UTF-8"""

            Return refused
        End If

        ' A verb oBIX never asks is refused before anything else.
        If Not IsAllowed(method) Then
            Dim refused = ErrAnswer(405, "obix:UnsupportedErr", _
                                    "The method is not supported. The methods served are in the Allow header.", _
                                    version, encoding.GetValueOrDefault())

            refused.Headers("Allow") = AllowedMethods

            Return refused
        End If

        ' A CSV download is answered whatever the client accepts.
        If Not encoding.HasValue AndAlso (method = "GET" OrElse method = "HEAD") AndAlso _
           ObixServerHistories.IsDownloadPath(RawPathOf(request.RawTarget)) Then encoding = ObixEncoding.Xml

        ' A client that accepts nothing we serve wants nothing we can answer.
        If Not encoding.HasValue Then Return ErrAnswer( _
                                    406, "obix:UnsupportedErr", _
                                    "None of the types in Accept is served. This server serves " & ServedTypes(version) & ".", _
                                    version, ObixEncoding.Xml)

        Dim bodyStream As Stream = Nothing

        ' Only PUT and POST bodies are read. An envelope already carries its body decoded, so its
        ' stream is not checked or decoded again.
        If ReadsBody(method) AndAlso Not request.Envelope Then
            ' BodyTooLarge covers a body the server stopped while it was being buffered. OverLimit
            ' covers a declared Content-Length over 4 MiB, whose body was never buffered. A body
            ' with no Content-Length is bounded later by the decode limits.
            If request.BodyTooLarge OrElse OverLimit(request.ContentLength) _
                Then Return TooLargeAnswer(version, encoding.Value)

            bodyStream = request.Body

            ' An empty body to a write still is no body at all.
            If bodyStream IsNot Nothing AndAlso bodyStream.CanSeek AndAlso _
               bodyStream.Length - bodyStream.Position = 0 _
                Then bodyStream = Nothing

        End If

        Dim decodedFormat = ObixEncoding.Xml
        Dim bodyObj As ObixObject

        If bodyStream IsNot Nothing Then
            Dim typeFormat = ObixNegotiation.FromContentType(request.ContentType)

            ' A body the server cannot read is refused before any tag is touched.
            Dim unsupported = Not String.IsNullOrWhiteSpace(request.ContentType) AndAlso
                              Not typeFormat.HasValue

            ' A 1.0 body is always XML; a JSON body to the 1.0 root is refused.
            Dim wrongVersionFormat = typeFormat.HasValue AndAlso _
                                     typeFormat.Value = ObixEncoding.Json AndAlso _
                                     version = ObixVersion.V1_0

            If unsupported OrElse wrongVersionFormat Then _
                Return ErrAnswer(If(version = ObixVersion.V1_0, 415, 406), "obix:UnsupportedErr", _
                                 "The body's Content-Type is not served. Send " & ServedTypes(version) & ".", _
                                 version, ObixEncoding.Xml)

            If typeFormat.HasValue Then decodedFormat = typeFormat.Value

        End If

        ' A path leads no further than the objects that exist below it.
        Dim targetElement As ObixServerTarget = Nothing

        Try
            ' No tree is passed, so names and read rights come from the engine for the signed-in
            ' user.
            targetElement = Resolve(request, version, root, engine, Nothing)

        Catch ex As Exception
            ' The tag tree could not be read; the failure is the server's alone and is logged.

            engine.LogError($"The tag tree could not be read for an href: {ex.Message}")

            Return ErrAnswer(200, Nothing, "The server could not read the tag tree.", version, encoding.Value)

        End Try

        ' An href that resolves to nothing is answered with status 200 and a BadUriErr object, not
        ' with 404.
        If targetElement Is Nothing Then Return ErrAnswer( _
                                        200, "obix:BadUriErr", "No object has this href.", _
                                        version, encoding.Value)

        ' Every call to a watch renews its lease.
        targetElement.Watch?.Renew(engine.LeaseClock)

        ' A body that cannot be read becomes its answer.
        Dim requestDocument As ObixDocument = Nothing

        If bodyStream IsNot Nothing Then
            Try
                requestDocument = ObixCodecs _
                                   .For(decodedFormat) _
                                   .Decode(bodyStream, New ObixReadLimits(64, 4 * 1024 * 1024))

            Catch ex As ObixFormatException
                ' A body that turns out too large only while it is decoded gets the same 413 as
                ' one whose declared length was too large.
                If ex.Category = ObixFormatError.TooLarge _
                    Then Return TooLargeAnswer(version, encoding.Value)

                Return ErrAnswer(200, Nothing, _
                    RefusedBodyText(ex.Category), version, encoding.Value)

            End Try

        End If

        ' An envelope carries its body already decoded.
        bodyObj = If(request.Envelope, request.Decoded, requestDocument?.Root)

        ' The verb decides what is done with the target.
        Select Case method
            Case "GET", "HEAD"
                ' A CSV download is not an oBIX object.
                If request.Envelope AndAlso targetElement.Kind = ObixServerTargetKind.HistoryDownload _
                    Then Return ErrAnswer(200, "obix:UnsupportedErr", _
                                            "A CSV download is not an oBIX object; GET its href.", _
                                            version, encoding.Value)

                Return AnswerGet(targetElement, request, engine, encoding.Value)

            Case "PUT"
                Return ObixServerWrites.Put(targetElement, request, bodyObj, engine, encoding.Value, _
                                            "The PUT has no body.")

            Case "POST"
                If targetElement.Kind = ObixServerTargetKind.Batch Then _
                    Return ObixServerBatch.Post(targetElement, request, root, bodyObj, engine, encoding.Value)

                Return ObixServerWrites.Post(targetElement, request, root, bodyObj, engine, encoding.Value, _
                                             "The POST has no body.")

            ' Only DELETE reaches this branch, because IsAllowed has already refused every other
            ' verb.
            Case Else
                ' DELETE revokes a watch; nothing else can be deleted.
                Return If(targetElement.Kind = ObixServerTargetKind.Watch, _
                          ObixServerWatches.DeleteWatch(targetElement, engine, encoding.Value), _
                          ErrAnswer(200, "obix:UnsupportedErr", _
                                    "DELETE is served only on watches.", _
                                    version, encoding.Value))

        End Select

    End Function

    ''' <summary>
    ''' The version a path's first segment names, and that segment as decoded. Either spelling of
    ''' the root segment is accepted, in any case.
    ''' </summary>
    Friend Shared Function TryVersionOf(ByVal rawPath As String, ByRef version As ObixVersion, _
                                        ByRef rootSegment As String) As Boolean

        ' The path must be origin-form. RawPathOf has already turned an absolute-form target into
        ' its path.
        If String.IsNullOrEmpty(rawPath) OrElse Not rawPath.StartsWith("/"c) Then Return False

        Dim sep = rawPath.IndexOf("/"c, 1)

        Dim segment = If(sep < 0, rawPath.Substring(1), rawPath.Substring(1, sep - 1))

        Try
            ' The root segment is compared after it is unescaped, so "/%6Fbix/" selects the same
            ' version as "/obix/".
            segment = Uri.UnescapeDataString(segment)

        Catch ex As UriFormatException
            Return False

        End Try

        If String.Equals(segment, "obix", StringComparison.OrdinalIgnoreCase) Then

            version = ObixVersion.V1_1

        ElseIf String.Equals(segment, "obix10", StringComparison.OrdinalIgnoreCase) Then

            version = ObixVersion.V1_0

        Else

            Return False

        End If

        ' The segment is kept as the client spelled it, for example "OBIX". Resolve builds the
        ' root from that spelling so that the scope check compares like with like.
        rootSegment = segment

        Return True

    End Function

    ''' <summary>
    ''' The target a path names below the root of its version, or Nothing where no object is. The
    ''' segments are unescaped only after the scope check, because a decoded "%2F" reads as a "/".
    ''' </summary>
    Friend Shared Function Resolve(ByVal request As ObixServerRequest, _
                                   ByVal version As ObixVersion, ByVal rootSegment As String, _
                                   ByVal engine As ObixServerEngine, _
                                   Optional ByVal tree As ObixServerTree = Nothing) _
                                   As ObixServerTarget

        Dim root As Uri = Nothing

        ' The root is built on the request's host. If that host does not form a valid URI,
        ' localhost is used instead.
        If Not Uri.TryCreate(request.Scheme & "://" & request.Authority & "/" & _
                             Uri.EscapeDataString(rootSegment) & "/", UriKind.Absolute, root) AndAlso _
           Not Uri.TryCreate(request.Scheme & "://localhost/" & _
                             Uri.EscapeDataString(rootSegment) & "/", UriKind.Absolute, root) Then

            Return Nothing

        End If

        Dim target As Uri = Nothing

        ' An addressing fault resolves to no target; it is the caller, not the server, that is at
        ' fault, so nothing is written to the log.
        If ObixHrefs.CheckInRoot(root, root, request.RawTarget, target) <> ObixHrefCheck.Ok _
            Then Return Nothing

        Dim basePath = ObixHrefs.Normalize(root).AbsolutePath
        ' The root's path is cut off and the rest is split on "/". Example: a target of
        ' "/obix/tags/Plant/Ramp.tag" becomes "tags/Plant/Ramp.tag/" after WithSlash, and the
        ' split gives "tags", "Plant", "Ramp.tag" and a final "". The loop stops at Length - 2,
        ' which drops that last empty piece left by the trailing slash.
        Dim rest = ObixHrefs.WithSlash(target.AbsolutePath).Substring(basePath.Length)
        Dim segments As New List(Of String)

        If rest.Length > 0 Then

            Dim names = rest.Split("/"c)

            For index = 0 To names.Length - 2

                ' Segments are unescaped one by one, only after the split, so a "%2F" stays inside
                ' its segment as a literal "/".
                Dim name = Uri.UnescapeDataString(names(index))

                ' An empty segment names nothing.
                If name.Length = 0 Then Return Nothing

                segments.Add(name)

            Next

        End If

        Dim prefix = PrefixOf(version)

        ' The bare root, "/obix/" or "/obix10/", is the lobby.
        If segments.Count = 0 Then

            Return New ObixServerTarget( _
                ObixServerTargetKind.Lobby, version, prefix, "", Nothing, Nothing, Nothing, Nothing, _
                Nothing, Nothing, Nothing, Nothing)

        End If

        Select Case segments(0)

            Case "about"

                ' /obix/about/ has no tag and no objects.

                If segments.Count = 1 Then Return New ObixServerTarget( _
                                                    ObixServerTargetKind.About, version, prefix & "about/", _
                                                    "", Nothing, Nothing, Nothing, Nothing, _
                                                    Nothing, Nothing, Nothing, Nothing)

            Case "batch"

                ' /obix/batch/ is the batch operation itself, with no tag and no objects of its 
                ' own.

                If segments.Count = 1 Then Return New ObixServerTarget( _
                                                    ObixServerTargetKind.Batch, version, prefix & "batch/", _
                                                    "", Nothing, Nothing, Nothing, Nothing, _
                                                    Nothing, Nothing, Nothing, Nothing)

            Case "watchService"

                If segments.Count = 1 Then Return New ObixServerTarget( _
                                                    ObixServerTargetKind.WatchService, version, _
                                                    prefix & "watchService/", "", Nothing, Nothing, Nothing, Nothing, _
                                                    Nothing, Nothing, Nothing, Nothing)

                If segments.Count = 2 AndAlso segments(1) = "make" Then Return New ObixServerTarget( _
                                                                                    ObixServerTargetKind.WatchMake, version, _
                                                                                    prefix & "watchService/make/", "", _
                                                                                    Nothing, Nothing, Nothing, Nothing, _
                                                                                    Nothing, Nothing, Nothing, Nothing)

            Case "watches"

                ' A watch href is "watches/{id}/" or "watches/{id}/{member}/". The watch is looked
                ' up for this user and version only.
                If segments.Count < 2 OrElse segments.Count > 3 Then Return Nothing

                Dim watch As ObixServerWatch = engine.Watches.Find( _
                                                    segments(1), request.User, version)

                ' An expired watch resolves as if it had never been made.
                If watch Is Nothing OrElse watch.ExpiredAt(engine.LeaseClock) Then Return Nothing

                Dim watchPath = ObixServerWatches.WatchPath(prefix, watch.Id)

                If segments.Count = 2 Then Return New ObixServerTarget( _
                                                    ObixServerTargetKind.Watch, version, _
                                                    watchPath, "", Nothing, Nothing, watch, Nothing, _
                                                    Nothing, Nothing, Nothing, Nothing)

                If Not ObixServerWatches.IsMember(segments(2), watch) Then Return Nothing

                Return New ObixServerTarget( _
                    ObixServerTargetKind.WatchMember, version, watchPath & segments(2) & "/", _
                    "", Nothing, Nothing, watch, segments(2), Nothing, Nothing, Nothing, Nothing)

            Case "alarms"

                If Not engine.ExposeAlarms Then Return Nothing

                Dim alarms = prefix & "alarms/"

                If segments.Count = 1 Then Return New ObixServerTarget( _
                                                    ObixServerTargetKind.AlarmSubject, version, _
                                                    alarms, "", Nothing, Nothing, Nothing, Nothing, _
                                                    Nothing, Nothing, Nothing, Nothing)

                ' A member of the alarm subject is not an alarm.

                If segments.Count = 2 AndAlso ObixServerAlarms.IsSubjectMember(segments(1)) Then

                    Return New ObixServerTarget( _
                        ObixServerTargetKind.AlarmSubjectMember, version, alarms & segments(1) & "/", _
                        "", Nothing, Nothing, Nothing, segments(1), Nothing, Nothing, Nothing, Nothing)

                End If

                Dim alarmPath = ObixServerAlarms.AlarmPath(prefix, segments(1))

                If segments.Count = 2 Then Return New ObixServerTarget( _
                                                    ObixServerTargetKind.Alarm, version, _
                                                    alarmPath, "", Nothing, Nothing, Nothing, Nothing, _
                                                    segments(1), Nothing, Nothing, Nothing)
                If segments.Count = 3 AndAlso segments(2) = "ack" Then Return New ObixServerTarget( _
                                                                                    ObixServerTargetKind.AlarmAck, version, _
                                                                                    alarmPath & "ack/", "", Nothing, _
                                                                                    Nothing, Nothing, Nothing, segments(1), Nothing, Nothing, Nothing)

            Case "alarmLogs"

                If Not engine.ExposeAlarmLogs Then Return Nothing

                If segments.Count = 1 Then Return New ObixServerTarget( _
                                                    ObixServerTargetKind.AlarmLogList, version, prefix & _
                                                    "alarmLogs/", "", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                Dim logPath = ObixServerAlarmLogs.LogPath(prefix, segments(1))

                If segments.Count = 2 Then Return New ObixServerTarget( _
                                                    ObixServerTargetKind.AlarmLog, version, _
                                                    logPath, "", Nothing, Nothing, Nothing, Nothing, _
                                                    Nothing, segments(1), Nothing, Nothing)

                If segments.Count = 3 AndAlso segments(2) = "query" Then Return New ObixServerTarget( _
                                                                                    ObixServerTargetKind.AlarmLogQuery, version, _
                                                                                    logPath & "query/", "", Nothing, _
                                                                                    Nothing, Nothing, Nothing, Nothing, segments(1), Nothing, Nothing)

            Case "histories"

                If Not engine.ExposeHistories Then Return Nothing

                If segments.Count = 1 Then Return New ObixServerTarget( _
                                                    ObixServerTargetKind.HistoryList, version, _
                                                    prefix & "histories/", "", Nothing, Nothing, Nothing, Nothing, _
                                                    Nothing, Nothing, Nothing, Nothing)

                If segments.Count = 2 Then Return New ObixServerTarget( _
                                                    ObixServerTargetKind.HistoryLog, version, _
                                                    ObixServerHistories.LogPath(prefix, segments(1)), _
                                                    "", Nothing, Nothing, Nothing, Nothing, Nothing, _
                                                    segments(1), Nothing, Nothing)

                Dim historyPath = ObixServerHistories.HistoryPath(prefix, segments(1), segments(2))

                If segments.Count = 3 Then Return New ObixServerTarget( _
                                                    ObixServerTargetKind.History, version, historyPath, _
                                                    "", Nothing, Nothing, Nothing, Nothing, Nothing, _
                                                    segments(1), segments(2), Nothing)

                ' Only the members a history has are found.

                If segments.Count = 4 AndAlso ObixServerHistories.IsMember(segments(3), version) _
                                   Then Return New ObixServerTarget( _
                                                    ObixServerTargetKind.HistoryMember, version, _
                                                    historyPath & segments(3) & "/", "", Nothing, _
                                                    Nothing, Nothing, segments(3), Nothing, segments(1), _
                                                    segments(2), Nothing)

                If segments.Count = 5 AndAlso segments(3) = "csv" Then
                    ' A CSV download is found only for its user, version and history; an expired
                    ' download behaves as one never made.

                    Dim download = engine.Downloads.Find( _
                        segments(4), request.User, version, segments(1), segments(2), engine.LeaseClock)

                    If download Is Nothing Then Return Nothing

                    Return New ObixServerTarget( _
                        ObixServerTargetKind.HistoryDownload, version, _
                        ObixServerHistories.DownloadPath(historyPath, download.Id), _
                        "", Nothing, Nothing, Nothing, Nothing, _
                        Nothing, segments(1), segments(2), download)

                End If

            Case "tags"

                Return ResolveTag(segments, version, prefix, request.User, engine, tree)

        End Select

        ' A known first segment that is followed by a segment count or name its branch does not
        ' serve falls through the Select to this line.
        Return Nothing

    End Function

    ''' <summary>
    ''' A group, a tag, or the range, writePoint, alarm limit or alarms of a tag. Group names lead
    ''' deeper into the tree; a tag ends the path, but for one or two members of its own. A segment
    ''' ending in ".tag" always names a tag.
    ''' </summary>
    Private Shared Function ResolveTag(ByVal segments As List(Of String), ByVal version As ObixVersion, _
                                       ByVal prefix As String, ByVal user As ObixServerUser, _
                                       ByVal engine As ObixServerEngine, ByVal tree As ObixServerTree) _
                                       As ObixServerTarget
        ' Start in the root group.

        Dim group = ObixServerTags.RootGroupOf(engine)
        Dim tagPrefix = New Text.StringBuilder(prefix & "tags/")

        Dim groups As IEnumerable(Of String)
        ' The loop starts at 1 because segment 0 is "tags". With no further segments the loop does
        ' not run, and the root group is answered.
        For index = 1 To segments.Count - 1

            Dim segment = segments(index)
            Dim dot = segment.EndsWith(".tag", StringComparison.Ordinal)

            If dot Then segment = segment.Substring(0, segment.Length - ".tag".Length)

            ' A name cannot be empty or hold a dot.

            If segment.Length = 0 OrElse segment.Contains("."c) Then Return Nothing

            Dim last = index = segments.Count - 1 ' it is the last segment
            Dim rangeLast = index = segments.Count - 2 AndAlso segments(index + 1) = "range"
            Dim pointLast = index = segments.Count - 2 AndAlso segments(index + 1) = "writePoint"
            ' LimitOfChild returns Nothing for a name that is no limit, so limitLast doubles as
            ' the test and the limit.
            Dim limitLast = If(index = segments.Count - 2, ObixServerPoints.LimitOfChild(segments(index + 1)), Nothing)
            Dim alarmsExposed = engine.ExposeAlarms
            Dim alarmLast = alarmsExposed AndAlso index = segments.Count - 2 AndAlso segments(index + 1) = "alarms"
            Dim subjectLast = alarmsExposed AndAlso index = segments.Count - 3 AndAlso segments(index + 1) = "alarms" _
                              AndAlso ObixServerAlarms.IsSubjectMember(segments(index + 2))
            ' The group names are those the user may see, unless a tree is given. Then the tree
            ' answers for itself and no user is consulted.
            groups = If(tree Is Nothing, engine.GroupNames(user, group), tree.GroupNames(group))

            ' A segment without the ".tag" suffix that matches a group name is always taken as the
            ' group. Writing "Name.tag" is the only way to reach a tag that shares its name with a
            ' sibling group.
            If Not dot AndAlso groups.Contains(segment) Then
                ' A group name leads one group deeper.

                group = ObixServerTags.FullName(group, segment)
                tagPrefix.Append(ObixServerTags.Segment(segment))

            Else
                ' A name that is not a group must be a tag, and a tag may stand only last or
                ' before one of its own members: range, writePoint, a limit, alarms, or alarms
                ' followed by a subject member. Anything deeper below a tag resolves to nothing.
                If last OrElse rangeLast OrElse pointLast OrElse limitLast IsNot Nothing OrElse alarmLast OrElse subjectLast Then
                    Dim member As Boolean = If(tree IsNot Nothing, tree.TagNames(group).Contains(segment), engine.TagNames(user, group).Contains(segment))
                    If member Then
                        ' A tag the user may not read resolves to nothing, so it looks the same as
                        ' a tag that does not exist.
                        If Not If(tree IsNot Nothing, tree.MayRead(group, segment), ObixServerTags.MayRead(user, ObixServerTags.FullName(group, segment), engine)) _
                                    Then Return Nothing
                        ' Only TagSegment, which is given the sibling group names, decides how the
                        ' tag's segment is spelled in its href.
                        tagPrefix.Append(If(dot, ObixServerTags.TagSegment(segment, groups), ObixServerTags.Segment(segment)))
                        If rangeLast Then
                            ' The range of an enum tag.
                            Return New ObixServerTarget( _
     ObixServerTargetKind.TagRange, version, tagPrefix.ToString() & "range/", _
     group, segment, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        End If
                        If pointLast Then
                            ' The writePoint operation of a tag.
                            Return New ObixServerTarget( _
     ObixServerTargetKind.TagWritePoint, version, ObixServerPoints.WritePointHref( _
     tagPrefix.ToString()), group, segment, Nothing, Nothing, Nothing, Nothing, _
     Nothing, Nothing, Nothing)
                        End If
                        If limitLast IsNot Nothing Then
                            ' An alarm limit of a tag.
                            Return New ObixServerTarget( _
     ObixServerTargetKind.TagAlarmLimit, version, ObixServerPoints.LimitHref( _
     tagPrefix.ToString(), limitLast), group, segment, limitLast, Nothing, Nothing, _
     Nothing, Nothing, Nothing, Nothing)
                        End If
                        Dim alarmPrefix As String = tagPrefix.ToString() & "alarms/"
                        If alarmLast Then
                            ' /obix/tags/{path}/alarms/
                            Return New ObixServerTarget( _
     ObixServerTargetKind.AlarmSubject, version, alarmPrefix, group, segment, Nothing, _
     Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        End If
                        If subjectLast Then
                            ' /obix/tags/{path}/alarms/{member}/
                            Return New ObixServerTarget( _
     ObixServerTargetKind.AlarmSubjectMember, version, alarmPrefix & segments(index + 2) & "/", _
     group, segment, Nothing, Nothing, segments(index + 2), Nothing, Nothing, Nothing, Nothing)
                        End If
                        Return New ObixServerTarget( _
     ObixServerTargetKind.Tag, version, tagPrefix.ToString(), group, segment, _
     Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            End If
        Next

        ' The path ended on a group. The href of the group is built from the segments walked so
        ' far.
        Return New ObixServerTarget( _
            ObixServerTargetKind.Group, version, tagPrefix.ToString(), group, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

    End Function

    ''' <summary>
    ''' One GET or HEAD of a resolved target: the object that stands at its href.
    ''' </summary>
    Friend Shared Function AnswerGet(ByVal target As ObixServerTarget, ByVal request As ObixServerRequest, _
                                     ByVal engine As ObixServerEngine, ByVal encoding As ObixEncoding) _
                                     As ObixServerResponse

        Select Case target.Kind
            Case ObixServerTargetKind.Lobby

                Return ObjectAnswer(ObixServerLobby.Lobby(target.Version, AbsoluteHref(request, target.Href), _
                                                engine.ExposeAlarms, engine.ExposeAlarmLogs, engine.ExposeHistories), target.Version, encoding)

            Case ObixServerTargetKind.About

                Return ObjectAnswer(ObixServerLobby.About(target.Version, AbsoluteHref(request, target.Href), _
                                                engine), target.Version, encoding)

            Case ObixServerTargetKind.Batch

                Return ObjectAnswer(ObixServerLobby.BatchOp(AbsoluteHref(request, target.Href)), _
                                    target.Version, encoding)

            Case ObixServerTargetKind.WatchService

                Return ObjectAnswer(ObixServerWatches.Service(AbsoluteHref(request, target.Href)), target.Version, _
                                    encoding)

            Case ObixServerTargetKind.WatchMake

                Return ObjectAnswer(ObixServerWatches.MakeOp(AbsoluteHref(request, target.Href)), target.Version, _
                                    encoding)

            Case ObixServerTargetKind.Watch

                Return ObjectAnswer(ObixServerWatches.WatchOf(target.Watch, _
                                            AbsoluteHref(request, target.Href), engine), target.Version, encoding)

            Case ObixServerTargetKind.WatchMember

                Return ObjectAnswer(ObixServerWatches.MemberOf(target.Watch, target.Member, _
                                            AbsoluteHref(request, target.Href), engine), target.Version, encoding)

            Case ObixServerTargetKind.Group

                ' A group answers the list of its immediate members.

                Dim list As ObixObject
                Try
                    list = ObixServerTags.Listing(request.User, target.GroupRef, _
                                                            AbsoluteHref(request, target.Href), engine)

                Catch ex As Exception
                    ' The tree could not be read for this group.

                    engine.LogError($"The tag tree could not be read for a group: {ex.Message}")

                    Return ErrAnswer(200, Nothing, _
                        "The server could not read the tag tree.", target.Version, encoding)

                End Try

                Return ObjectAnswer(list, target.Version, encoding)

            Case ObixServerTargetKind.AlarmSubject, ObixServerTargetKind.AlarmSubjectMember, _
                 ObixServerTargetKind.Alarm, ObixServerTargetKind.AlarmAck

                Return ObixServerAlarms.AnswerGet(target, request, engine, encoding)

            Case ObixServerTargetKind.AlarmLogList, ObixServerTargetKind.AlarmLog, _
                 ObixServerTargetKind.AlarmLogQuery

                Return ObixServerAlarmLogs.AnswerGet(target, request, engine, encoding)

            Case ObixServerTargetKind.HistoryList, ObixServerTargetKind.HistoryLog, _
                 ObixServerTargetKind.History, ObixServerTargetKind.HistoryMember, _
                 ObixServerTargetKind.HistoryDownload

                Return ObixServerHistories.AnswerGet(target, request, engine, encoding)

            Case Else

                ' Everything left is a tag or one of its members: Tag, TagRange, TagWritePoint and
                ' TagAlarmLimit.
                Return AnswerTag(target, request, engine, encoding)

        End Select

    End Function

    ''' <summary>
    ''' One tag: the point, a range, a writePoint or a limit below alarms.
    ''' </summary>
    Private Shared Function AnswerTag(ByVal target As ObixServerTarget, ByVal request As ObixServerRequest, _
                                      ByVal engine As ObixServerEngine, ByVal encoding As ObixEncoding) _
                                      As ObixServerResponse
        Dim info As ObixServerPointInfo
        Try
            info = engine.PointInfo( _
                                     request.User, ObixServerTags.FullName(target.GroupRef, target.TagName))

        Catch ex As Exception
            ' The tag could not be read.

            engine.LogError($"A tag could not be read: {ex.Message}")

            Return ErrAnswer(200, Nothing, _
                             "The server could not read the tag.", target.Version, encoding)

        End Try

        Return AnswerTag(target, request, info, Nothing, engine, encoding)

    End Function

    ''' <summary>
    ''' One tag whose point info is already known; the point shows the given readings, if any,
    ''' and its current values otherwise.
    ''' </summary>
    Friend Shared Function AnswerTag(ByVal target As ObixServerTarget, ByVal request As ObixServerRequest, _
           ByVal info As ObixServerPointInfo, ByVal readings As IReadOnlyList(Of ObixServerReading), _
           ByVal engine As ObixServerEngine, ByVal encoding As ObixEncoding) As ObixServerResponse

        ' Point info of Nothing means the user may not read the tag, and the answer is a
        ' PermissionErr.
        If info Is Nothing Then Return ErrAnswer( _
                                        200, "obix:PermissionErr", "The user may not read this tag.", _
                                        target.Version, encoding)

        Dim tagObj As ObixObject

        Try
            Dim fullName = ObixServerTags.FullName(target.GroupRef, target.TagName)
            Dim href = AbsoluteHref(request, target.Href)

            If target.Kind = ObixServerTargetKind.TagRange Then

                ' A range exists only on an enum tag. On any other tag, a range href is answered
                ' as if no object stood there.
                If ObixServerPoints.KindOf(info) <> ObixKind.Enum _
                    Then Return ErrAnswer(200, "obix:BadUriErr", _
                                          "No object has this href.", target.Version, encoding)

                tagObj = ObixServerPoints.RangeOf(info, href)

            ElseIf target.Kind = ObixServerTargetKind.TagWritePoint Then

                ' A writePoint exists only where HasWritePoint allows it, and a limit only where
                ' IsLimitShown allows it. Otherwise the answer is the same BadUriErr as for an
                ' unknown href.
                If Not ObixServerPoints.HasWritePoint(request.User, fullName, info, engine) _
                    Then Return ErrAnswer(200, "obix:BadUriErr", _
                                          "No object has this href.", target.Version, encoding)
                tagObj = ObixServerPoints.WritePointOp(href)

            ElseIf target.Kind = ObixServerTargetKind.TagAlarmLimit Then

                If Not ObixServerPoints.IsLimitShown(info, target.Limit) _
                    Then Return ErrAnswer(200, "obix:BadUriErr", _
                                          "No object has this href.", target.Version, encoding)

                tagObj = ObixServerPoints.LimitChildOf(request.User, fullName, info, target.Limit, href, engine)

            ElseIf readings Is Nothing Then

                tagObj = ObixServerPoints.Point(request.User, fullName, target.TagName, info, href, engine)

            Else

                tagObj = ObixServerPoints.PointOf( _
                                 request.User, fullName, target.TagName, info, href, readings, engine)
            End If
        Catch ex As Exception
            engine.LogError($"A tag could not be read: {ex.Message}")
            Return ErrAnswer( _
                200, Nothing, "The server could not read the tag.", target.Version, encoding)
        End Try

        Return ObjectAnswer(tagObj, target.Version, encoding)

    End Function

    ''' <summary>The recognized verbs; the same verb does different things on different base hrefs.</summary>
    Private Shared Function IsAllowed(ByVal method As String) As Boolean
        Select Case method
            Case "GET", "HEAD", "PUT", "POST", "DELETE"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' The verbs that read a body; the bodies of others are not buffered.
    ''' </summary>
    Friend Shared Function ReadsBody(ByVal method As String) As Boolean
        Return String.Equals(method, "PUT", StringComparison.OrdinalIgnoreCase) OrElse _
               String.Equals(method, "POST", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>A Content-Length above the limit of a body.</summary>
    Private Shared Function OverLimit(ByVal length As Long?) As Boolean
        ' The limit is 4 * 1024 * 1024 = 4,194,304 bytes. A length of exactly that many bytes
        ' passes, and an unknown length is never over the limit.
        Return length.HasValue AndAlso length.Value > 4 * 1024 * 1024
    End Function

    ''' <summary>The body types served for a version.</summary>
    Private Shared Function ServedTypes(ByVal version As ObixVersion) As String
        Return If(version = ObixVersion.V1_0, "text/xml", "text/xml or application/json")
    End Function

    ''' <summary>A body over the limit of 4 MB.</summary>
    Private Shared Function TooLargeAnswer(ByVal version As ObixVersion, _
                                           ByVal encoding As ObixEncoding) As ObixServerResponse
        Return ErrAnswer(413, Nothing, _
                         $"The body is over the limit of {4 * 1024 * 1024} bytes.", version, encoding)
    End Function

    ''' <summary>
    ''' The notice to a body that could not be decoded.
    ''' </summary>
    Private Shared Function RefusedBodyText(ByVal category As ObixFormatError) As String
        Select Case category
            Case ObixFormatError.Dtd
                Return "The body has a DTD, which is refused."
            Case ObixFormatError.Depth
                Return $"The body nests objects more than {64} deep, which is refused."
            Case ObixFormatError.Namespace
                Return "The body is not in an oBIX namespace."
            Case ObixFormatError.Kind
                Return "The body is not an oBIX object."
            Case Else
                Return "The body is not a well-formed oBIX document."
        End Select
    End Function

    ''' <summary>
    ''' The leading segment of a version's hrefs, with a slash at both ends.
    ''' </summary>
    Friend Shared Function PrefixOf(ByVal version As ObixVersion) As String
        ' This gives "/obix10/" for 1.0 and "/obix/" for 1.1.
        Return "/" & If(version = ObixVersion.V1_0, "obix10", "obix") & "/"
    End Function

    ''' <summary>
    ''' The absolute href of a path on the host the request was made to; on localhost if the host
    ''' is not a valid authority; or the path itself.
    ''' </summary>
    Friend Shared Function AbsoluteHref(ByVal request As ObixServerRequest, _
                                        ByVal path As String) As String
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        Dim absoluteUri As Uri = Nothing
        If Uri.TryCreate(request.Scheme & "://" & request.Authority & path, UriKind.Absolute, absoluteUri) Then
            Return absoluteUri.AbsoluteUri
        ElseIf Uri.TryCreate(request.Scheme & "://" & "localhost" & path, UriKind.Absolute, absoluteUri) Then
            Return absoluteUri.AbsoluteUri
        Else
            ' If neither URI can be formed, the bare path is returned as a relative href.
            Return path
        End If
    End Function

    ''' <summary>
    ''' The answer that carries an object.
    ''' </summary>
    Friend Shared Function ObjectAnswer(ByVal obj As ObixObject, ByVal version As ObixVersion, _
                                        ByVal encoding As ObixEncoding) As ObixServerResponse

        If obj Is Nothing Then Throw New ArgumentNullException(NameOf(obj))
        Dim response = New ObixServerResponse(200) With {.ContentType = _
                          ObixCodecs.For(encoding).MediaType & ContentTypeSuffix}
        response.SetRoot(obj, version, encoding)

        Return response

    End Function

    ''' <summary>
    ''' The answer that carries an err object with the given contract and display text.
    ''' </summary>
    Friend Shared Function ErrAnswer(ByVal status As Integer, ByVal contract As String, _
                                     ByVal display As String, ByVal version As ObixVersion, _
                                     ByVal encoding As ObixEncoding) As ObixServerResponse

        Dim obj = New ObixObjectBuilder(ObixKind.Err) With {.Display = display}

        ' A contract of Nothing gives a plain err object that names no contract.
        If contract IsNot Nothing Then obj.Is.Add(contract)

        Dim root = obj.Build()
        ' Err is set in addition to the root, so the response is marked as an error.
        Dim response = New ObixServerResponse(status) With {.Err = root, _
                          .ContentType = ObixCodecs.For(encoding).MediaType & ContentTypeSuffix}
        response.SetRoot(root, version, encoding)

        Return response

    End Function

    ''' <summary>
    ''' One HTTP request, buffered and handed to Serve; the answer is written back.
    ''' </summary>
    Friend Shared Async Function HandleHttpAsync(ByVal ctx As Microsoft.AspNetCore.Http.HttpContext) As Task

        Dim httpRequest = ctx.Request

        Dim request = New ObixServerRequest() With _
                       {
                        .Method = httpRequest.Method,
                        .Scheme = httpRequest.Scheme,
                        .Authority = If(Not httpRequest.Host.HasValue, "localhost", _
                                        httpRequest.Host.Value),
                        .RawTarget = RawTargetOf(ctx),
                        .Accept = httpRequest.Headers.Accept.ToString(),
                        .Authorization = httpRequest.Headers.Authorization.ToString(),
                        .ContentType = httpRequest.ContentType,
                        .ContentLength = httpRequest.ContentLength
                        }

        ' The body is buffered only for PUT and POST and only when its declared length is within
        ' the limit. Otherwise the body is not read, and Handle answers 413 from the declared
        ' length.
        If ReadsBody(request.Method) AndAlso Not OverLimit(request.ContentLength) Then

            Dim stream = New MemoryStream()

            Try

                Await httpRequest.Body.CopyToAsync(stream, ctx.RequestAborted).ConfigureAwait(False)

                ' The stream is rewound so that Handle sees the whole body from its first byte.
                stream.Position = 0

                request.Body = stream

            Catch ex As Microsoft.AspNetCore.Http.BadHttpRequestException When ex.StatusCode = 413

                request.BodyTooLarge = True
            End Try

        End If

        Dim response As ObixServerResponse

        response = Serve(request, ObixServerEngine.Live, ObixServerAuth.Live, ObixServerDiagnostics.Live)

        Await WriteAsync(ctx, request.Method, ObixServerDiagnostics.RequestName(request), response).ConfigureAwait(False)

    End Function

    ''' <summary>Writes an answer out; a HEAD gets the headers only.</summary>
    Friend Shared Async Function WriteAsync(ByVal ctx As Microsoft.AspNetCore.Http.HttpContext, _
                                            ByVal method As String, ByVal name As String, _
                                            ByVal response As ObixServerResponse) As Task

        ctx.Response.StatusCode = response.Status

        For Each header In response.Headers
            ctx.Response.Headers(header.Key) = header.Value
        Next

        If response.ContentType IsNot Nothing Then ctx.Response.ContentType = response.ContentType

        ' HEAD also gets the Content-Length of the body it would have carried. A 204 gets no
        ' Content-Length.
        If response.Status <> 204 Then ctx.Response.ContentLength = response.Body.Length

        ' A HEAD answer carries headers only, and an empty body is not written.
        If response.Body.Length > 0 AndAlso Not String.Equals(method, "HEAD", StringComparison.OrdinalIgnoreCase) Then

            Try

                Await ctx.Response.Body.WriteAsync( _
                                         response.Body, 0, response.Body.Length, ctx.RequestAborted).ConfigureAwait(False)

            Catch ex As Exception When TypeOf ex Is IOException OrElse _
                                       TypeOf ex Is OperationCanceledException

                ' A failed send is counted as failed after the request was already counted as
                ' answered in Serve, and the exception is rethrown.
                ObixServerDiagnostics.Live.Failed( _
                  $"The answer to {name} could not be sent: {ex.Message}", DateTime.Now)

                Throw

            End Try

        End If

    End Function
End Class
End Namespace
