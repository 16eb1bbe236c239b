' Answers an editor panel's request for a data-flow map around one configured item, returning a
' graph of nodes, edges and issues as an ASP.NET Core action result. After the session and item
' checks, the single shared function branches on itemType, and each branch appends anonymous
' objects to the same nodes, edges and errors lists. Node ids are short prefixes plus per-branch
' counters, and edges refer to those ids, so ids must stay unique within one response. Helpers
' such as NormalizeTagRef, TagPathOf, TagRefResolves, DriverFlowStatus and ConnectDestinations
' shape tag paths, test them against an existence set, rate drivers and hang further destinations
' off mapped tags. Only the Tags branch fills the last-access record; the tag-listing branches may
' set the truncation flag.
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
Partial Public Class ConfigControllerCore


    ' -------------------------------------------------------------- '
    ' Editor panel data flow - Map tab
    '   One call per item focus. itemType names the kind of item the
    '   panel is editing: "Tags", "Drivers", "Data Logging", "Data
    '   Route", "Alarm Logging", "Alarm Notification" or "Recipes".
    '   Builds neutral nodes {id, role, kind, name, meta, status} and
    '   edges {from, to, status}; 'status' is ok / dis / warn / crit.
    '   'truncated' is true when the tag-node cap clipped a long list;
    '   each issue is a plain-language problem with the node ids it
    '   concerns. ------------------------------------------------- '
    Public Shared Function GetDataFlow(session As WebRESTSession, itemType As String, item As String) As IActionResult
        ' An empty username counts as not signed in and gets 401 before any configuration is read.
        ' The session object itself must not be Nothing, because its Username is read without a
        ' check.
        If session.Username = "" Then
            Return New global.Microsoft.AspNetCore.Mvc.UnauthorizedResult()
        End If
        ' Nothing or an empty item gives 400. itemType is not validated: a value that matches none
        ' of the branches, including Nothing, skips them all and the method returns 200 with empty
        ' lists.
        If String.IsNullOrEmpty(item) Then
            Return New global.Microsoft.AspNetCore.Mvc.BadRequestObjectResult(New With {.message = "item is required"})
        End If

        ' Every branch appends to these three lists. Node and edge ids are only unique because
        ' each prefix has its own counter, so a new kind of node needs a prefix not used in the
        ' same branch.
        Dim nodes As New List(Of Object)()
        Dim edges As New List(Of Object)()
        Dim errors As New List(Of Object)()
        ' Becomes 'truncated' in the response. It is set by the Drivers, Data Logging/Data Route,
        ' alarm and Recipes branches when their 60-tag cap stops a listing.
        Dim hidden As Boolean = False
        ' Stays Nothing, so lastAccess is null, in every branch but Tags. In the Tags branch it
        ' also stays Nothing when no live watcher is found and no usage record has a timestamp.
        Dim selfStatus As Object = Nothing

        ' Any exception raised inside a branch abandons the rest of that branch. The lists keep
        ' whatever was appended before the failure, and the method still answers 200 with a
        ' partial graph.
        Try
            ' All itemType comparisons ignore case, so "tags" and "TAGS" both select this branch.
            If String.Equals(itemType, "Tags", StringComparison.OrdinalIgnoreCase) Then
                ' ---- A tag: one Tags box at the centre; its sources wire into it
                '      on the left, its consumers wire out of it on the right.
                Dim tP As ClassParameter = OASTags.GetTag_Parameter_ByFullTagPath(item & ".Value", False, True)
                ' The lookup appends ".Value" to the full tag path. A Nothing result means no such
                ' tag, and the 404 is returned straight from inside the Try, before any node is
                ' built.
                If tP Is Nothing Then
                    Return New global.Microsoft.AspNetCore.Mvc.NotFoundObjectResult(New With {.message = "Tag not found: " & item})
                End If

                ' Existence set: every configured full tag path plus its folder
                ' prefixes, so a reference to an undefined tag can be told apart
                ' from one that resolves.
                Dim tagExistence As New HashSet(Of String)(StringComparer.Ordinal)
                ' Holds the lock on m_Tags while copying its keys. Other code that also locks this
                ' collection therefore cannot change it during the enumeration.
                SyncLock OASTags.m_Tags
                    For Each kk As String In OASTags.m_Tags.Keys
                        tagExistence.Add(kk)
                        ' Adds every dotted prefix. Example: "Plant.Line1.Temp" adds "Plant" and
                        ' "Plant.Line1". Because the loop needs dotA > 0, a key that starts with a
                        ' dot gets no prefixes at all.
                        Dim dotA As Integer = kk.IndexOf("."c)
                        Do While dotA > 0
                            tagExistence.Add(kk.Substring(0, dotA))
                            dotA = kk.IndexOf("."c, dotA + 1)
                        Loop
                    Next
                End SyncLock

                ' Parameter-source names that count as driver-fed. They are matched against
                ' ParameterSource.ToString(), so the comparison rule is whatever this set was
                ' built with.
                Dim driverTokens As HashSet(Of String) = DriverSourceTokenSet()
                ' Names of configured drivers, compared without regard to case. It lets a tag
                ' whose driver field names an unconfigured driver be told apart from one whose
                ' driver exists.
                Dim configuredDrivers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each drvKv As KeyValuePair(Of String, IDriverInterface) In DriverInterfaceManager.Instance.m_DriverInterfaces
                    configuredDrivers.Add(drvKv.Key)
                Next

                ' The enum is turned into text once and then compared with the driver tokens,
                ' "Calc" and "Value" in the classification below.
                Dim paramSourceStr As String = tP.ParameterSource.ToString()
                Dim tagStatus As String = "ok"
                ' Defaults to the tag's data type. The Calc branch replaces it with "Calc", so the
                ' central box shows the calc kind rather than its value type.
                Dim tagType As String = tP.DataType.ToString()

                ' Producers observed writing this tag; an active one means the
                ' tag is fed at runtime.
                Dim pl As List(Of OASTagUsage.ProducerInfo) = OASTagUsage.GetProducers(item)
                ' True when any recorded producer is marked Active, and False for an empty list.
                ' Inactive producers still feed the last-access scan below but get no observed
                ' node.
                Dim tagHasLink As Boolean = pl.Any(Function(op) op.Active)

                ' Last access: the most recent observed producer or consumer, or a
                ' client watching the tag right now.
                Try
                    ' Ticks of 0 mean nothing has been seen yet. The strict > tests keep the first
                    ' entry on a tie, and producers are scanned before consumers, so a producer
                    ' wins an exact tie. Example: a producer at tick 100 and a consumer at tick
                    ' 120 give the consumer, read = True.
                    Dim lastTicks As Long = 0L
                    Dim lastLabel As String = ""
                    Dim lastRead As Boolean = True
                    Dim lastActive As Boolean = False
                    For Each prodInfo As OASTagUsage.ProducerInfo In pl
                        If prodInfo.LastSeenUtc.Ticks > lastTicks Then
                            lastTicks = prodInfo.LastSeenUtc.Ticks
                            lastLabel = OASTagUsage.TypeLabel(prodInfo.Type)
                            lastRead = False
                            lastActive = prodInfo.Active
                        End If
                    Next
                    ' Asks for consumers with True here and with False in the client section
                    ' below. The two lists are handled separately and are not assumed to match.
                    For Each consInfo As OASTagUsage.ConsumerInfo In OASTagUsage.GetConsumers(item, True)
                        If consInfo.LastSeenUtc.Ticks > lastTicks Then
                            lastTicks = consInfo.LastSeenUtc.Ticks
                            lastLabel = OASTagUsage.TypeLabel(consInfo.Type)
                            lastRead = True
                            lastActive = consInfo.Active
                        End If
                    Next
                    ' Probes live watchers in a fixed order: web client, binary client, OPC UA
                    ' server, then MQTT. The first hit names the client. A probe that throws ends
                    ' the probing, and whatever was found before it is kept.
                    Dim liveClient As String = ""
                    Try
                        If OASWebComm.IsTagWatchedByWebClient(item) Then
                            liveClient = OASTagUsage.TypeLabel(OASTagUsage.ClientType.WebHMI)
                        End If
                        If liveClient = "" AndAlso OASClientTags.IsTagWatchedByBinaryClient(item) Then
                            liveClient = OASTagUsage.TypeLabel(OASTagUsage.ClientType.DotNetBinary)
                        End If
                        If liveClient = "" AndAlso OASClientTags.IsTagWatchedByOpcUaServer(item) Then
                            liveClient = OASTagUsage.TypeLabel(OASTagUsage.ClientType.OpcUaServer)
                        End If
                        If liveClient = "" AndAlso OASMQTT.m_Server IsNot Nothing AndAlso OASMQTT.m_Server.IsTagMonitored(item) Then
                            liveClient = "MQTT"
                        End If
                    Catch
                    End Try
                    ' A client watching right now outranks any recorded history and is stamped
                    ' with the current UTC time. Otherwise the newest recorded access is used.
                    ' Both are written in round-trip "o" format.
                    If liveClient <> "" Then
                        selfStatus = New With {.client = liveClient, .read = True, .active = True, .whenUtc = DateTime.UtcNow.ToString("o")}
                    ElseIf lastTicks > 0L Then
                        ' Rebuilds a UTC DateTime from the stored ticks. This is only reached when
                        ' some record had ticks above zero, so the result is never the zero date.
                        selfStatus = New With {.client = lastLabel, .read = lastRead, .active = lastActive, .whenUtc = New DateTime(lastTicks, DateTimeKind.Utc).ToString("o")}
                    End If
                Catch
                End Try

                ' Is the tag written by some configured item - a recipe, a driver's
                ' status output or a notification's status output?
                Dim writtenByConfig As Boolean = False
                ' Decides whether configuration writes the tag, which later decides whether a
                ' Value tag gets a generic source box. Recipes count through their value-formula
                ' references or through any config reference whose direction is "out".
                Try
                    Dim recNames As String() = OASRecipes.Recipes.GetRecipeNames()
                    If recNames IsNot Nothing Then
                        For Each recName As String In recNames
                            Dim recW As ClassRecipe = OASRecipes.Recipes.GetRecipe(recName)
                            If recW IsNot Nothing Then
                                ' Exit For here leaves the recipe loop at once, because the match
                                ' came from the recipe's value formulas.
                                If TagReferenced(recW.GetReferencedTags(), item) Then
                                    writtenByConfig = True
                                    Exit For
                                End If
                                ' Each config reference is read as {direction, label, tag
                                ' reference}. Entries shorter than 3 or Nothing are skipped. The
                                ' reference is trimmed, normalised and cut to a path, then
                                ' compared with item case-sensitively.
                                For Each cfgRef As String() In recW.GetConfigTagReferences()
                                    If cfgRef IsNot Nothing AndAlso cfgRef.Length >= 3 AndAlso String.Equals(cfgRef(0), "out", StringComparison.Ordinal) Then
                                        If String.Equals(TagPathOf(NormalizeTagRef(If(cfgRef(2), "").Trim())), item, StringComparison.Ordinal) Then
                                            writtenByConfig = True
                                            Exit For
                                        End If
                                    End If
                                Next
                                ' The Exit For above only leaves the inner reference loop, so the
                                ' flag is checked again to stop scanning further recipes.
                                If writtenByConfig Then Exit For
                            End If
                        Next
                    End If
                Catch
                End Try
                ' Driver status outputs are only scanned when no recipe matched, and notifications
                ' only when neither matched. The first source found is enough, because only the
                ' combined flag is used.
                If Not writtenByConfig Then
                    Try
                        For Each drvKv As KeyValuePair(Of String, IDriverInterface) In DriverInterfaceManager.Instance.m_DriverInterfaces
                            ' Looks up the runtime object for each configured driver key. A driver
                            ' with no runtime is skipped, and its status references are not
                            ' considered.
                            Dim drvRt As ClassDriverInterfaceRuntime = OASDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime(drvKv.Key)
                            If drvRt IsNot Nothing Then
                                For Each sr As String() In drvRt.GetStatusTagReferences()
                                    If sr IsNot Nothing AndAlso sr.Length >= 3 AndAlso String.Equals(sr(0), "out", StringComparison.Ordinal) Then
                                        If String.Equals(TagPathOf(NormalizeTagRef(If(sr(2), "").Trim())), item, StringComparison.Ordinal) Then
                                            writtenByConfig = True
                                            Exit For
                                        End If
                                    End If
                                Next
                                If writtenByConfig Then Exit For
                            End If
                        Next
                    Catch
                    End Try
                End If
                If Not writtenByConfig Then
                    Try
                        ' Notification config references follow the same {direction, label, tag}
                        ' layout, and only "out" entries count as writes.
                        Dim notifNames As String() = OASAlarmNotification.AlarmNotifications.GetNotificationNames()
                        If notifNames IsNot Nothing Then
                            For Each notifName As String In notifNames
                                Dim notif As ClassAlarmNotification = OASAlarmNotification.AlarmNotifications.GetNotification(notifName)
                                If notif IsNot Nothing Then
                                    For Each cfgRef As String() In notif.GetConfigTagReferences()
                                        If cfgRef IsNot Nothing AndAlso cfgRef.Length >= 3 AndAlso String.Equals(cfgRef(0), "out", StringComparison.Ordinal) Then
                                            If String.Equals(TagPathOf(NormalizeTagRef(If(cfgRef(2), "").Trim())), item, StringComparison.Ordinal) Then
                                                writtenByConfig = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    If writtenByConfig Then Exit For
                                End If
                            Next
                        End If
                    Catch
                    End Try
                End If
                ' True when the tag is fed at runtime or written by configuration. It only affects
                ' Value tags in the classification below.
                Dim tagHasWriter As Boolean = tagHasLink OrElse writtenByConfig

                ' Classify the tag's main source: a driver (status from the driver
                ' itself), a Calc (one input box per reference), or any other
                ' origin - a Value tag with a writer gets no source box.
                If driverTokens.Contains(paramSourceStr) Then
                    ' A Nothing driver interface is read as empty, which leads to the "no driver
                    ' assigned" case.
                    Dim sourceDriverName As String = If(tP.DriverInterface, "").Trim()
                    Dim statusStr As String = "ok"
                    Dim statusText As String = "running"
                    Dim commFailure As Boolean = False
                    ' An unassigned driver and a driver name missing from the configured set are
                    ' both critical. Only a configured driver is queried for its runtime state.
                    If sourceDriverName = "" Then
                        statusStr = "crit"
                        statusText = "no driver assigned"
                    ElseIf Not configuredDrivers.Contains(sourceDriverName) Then
                        statusStr = "crit"
                        statusText = "not configured"
                    Else
                        Try
                            Dim srcRt As ClassDriverInterfaceRuntime = OASDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime(sourceDriverName)
                            If srcRt IsNot Nothing Then
                                ' Maps the runtime UI state to panel status. Only "error" counts
                                ' as a communication failure. Any unlisted state, a missing
                                ' runtime or an exception leaves the default ok/running.
                                Select Case srcRt.GetUIStatus()
                                    Case "disabled"
                                        statusStr = "dis"
                                        statusText = "disabled"
                                    Case "error"
                                        statusStr = "crit"
                                        statusText = "communication error"
                                        commFailure = True
                                    Case "connecting"
                                        statusStr = "warn"
                                        statusText = "connecting"
                                    Case "simulating"
                                        statusStr = "ok"
                                        statusText = "simulating"
                                    Case Else
                                        statusStr = "ok"
                                        statusText = "running"
                                End Select
                            End If
                        Catch
                        End Try
                    End If
                    ' Only a critical source turns the tag critical. A disabled or connecting
                    ' driver colours its own box and edge but leaves the tag box ok.
                    If statusStr = "crit" Then
                        tagStatus = "crit"
                    End If
                    ' The unassigned case gets a placeholder name and no route, because there is
                    ' no driver page to open. An assigned driver, even an unconfigured one, links
                    ' to its page.
                    Dim srcName As String = If(sourceDriverName = "", "(unassigned)", sourceDriverName)
                    If sourceDriverName = "" Then
                        nodes.Add(New With {.id = "src", .role = "source", .kind = paramSourceStr, .name = srcName, .meta = statusText, .status = statusStr})
                    Else
                        nodes.Add(New With {.id = "src", .role = "source", .kind = paramSourceStr, .name = srcName, .meta = statusText, .status = statusStr, .route = "/drivers?item=" & sourceDriverName})
                    End If
                    ' The source edge takes the driver's status, so a warn or dis driver shows on
                    ' the wire even though the tag box stays ok.
                    edges.Add(New With {.from = "src", .[to] = "tag", .status = statusStr})

                    ' When the driver is in comm failure the tag reads Bad quality -
                    ' tell the operator plainly.
                    If commFailure Then
                        ' Issues point at node ids and at edges written as "from>to". The
                        ' "src>tag" key has to match the ids used above.
                        errors.Add(New With {
                            .severity = "error", .title = "Source in comm failure",
                            .detail = "Driver """ & sourceDriverName & """ can't connect (communication error) — " & item & " reads Bad quality, and everything downstream is starved. Restore the connection.",
                            .nodes = {"src", "tag"}, .edges = {"src>tag"}})
                    End If

                ElseIf String.Equals(paramSourceStr, "Calc", StringComparison.OrdinalIgnoreCase) Then
                    ' A Calc tag: one input box per reference (in0, in1, ... in the
                    ' calc's order); a reference that doesn't resolve is a Missing node.
                    tagType = "Calc"
                    ' inIdx only advances for non-empty normalised references, so ids stay
                    ' consecutive. Example: references "A", "" and "B" give in0 and in1.
                    Dim inIdx As Integer = 0
                    For Each calcRef As String In tP.GetCalcReferencedTags()
                        Dim nRef As String = NormalizeTagRef(calcRef)
                        If nRef <> "" Then
                            Dim inId As String = "in" & inIdx
                            inIdx += 1
                            Dim inPath As String = TagPathOf(nRef)
                            ' One unresolved input is enough to make the tag critical, which also
                            ' gives the central box the "bad quality" meta.
                            If TagRefResolves(nRef, tagExistence) Then
                                nodes.Add(New With {.id = inId, .role = "source", .kind = "Tag", .name = inPath, .meta = "calc input", .status = "ok", .route = "/tags?item=" & inPath})
                                edges.Add(New With {.from = inId, .[to] = "tag", .status = "ok"})
                            Else
                                nodes.Add(New With {.id = inId, .role = "ghost", .kind = "Missing", .name = inPath, .meta = "no such tag", .status = "crit"})
                                edges.Add(New With {.from = inId, .[to] = "tag", .status = "crit"})
                                tagStatus = "crit"
                            End If
                        End If
                    Next
                ElseIf Not String.Equals(paramSourceStr, "Value", StringComparison.OrdinalIgnoreCase) OrElse Not tagHasWriter Then
                    nodes.Add(New With {.id = "src", .role = "source", .kind = paramSourceStr, .name = paramSourceStr, .meta = "source", .status = "ok"})
                    edges.Add(New With {.from = "src", .[to] = "tag", .status = "ok"})
                End If

                ' The TAGS box itself.
                nodes.Add(New With {.id = "tag", .role = "tag", .kind = tagType, .name = item, .meta = If(tagStatus = "crit", "bad quality", ""), .status = tagStatus, .self = True, .route = "/tags?item=" & item})

                ' Observed producers writing into the tag.
                Try
                    ' Only active producers get an observed node. Its meta shows the last-seen
                    ' time converted to server-local time and formatted as HH:mm:ss.
                    Dim obsIdx As Integer = 0
                    For Each prod As OASTagUsage.ProducerInfo In pl
                        If prod.Active Then
                            Dim obsId As String = "obs" & obsIdx
                            obsIdx += 1
                            Dim obsLabel As String = OASTagUsage.TypeLabel(prod.Type)
                            nodes.Add(New With {.id = obsId, .role = "source", .kind = obsLabel, .name = obsLabel, .meta = "observed · " & prod.LastSeenUtc.ToLocalTime().ToString("HH:mm:ss"), .status = "ok", .observed = True, .route = ""})
                            edges.Add(New With {.from = obsId, .[to] = "tag", .status = "ok", .observed = True})
                        End If
                    Next
                Catch
                End Try

                ' Observed clients reading the tag, plus live watchers not yet
                ' recorded as consumers.
                Try
                    ' Every recorded consumer is drawn, active or not. The meta shows the number
                    ' of active subscriptions when above zero, otherwise the time of the last
                    ' read.
                    Dim consumers As List(Of OASTagUsage.ConsumerInfo) = OASTagUsage.GetConsumers(item, False)
                    Dim obcIdx As Integer = 0
                    For Each cons As OASTagUsage.ConsumerInfo In consumers
                        Dim obcId As String = "obc" & obcIdx
                        obcIdx += 1
                        Dim consLabel As String = OASTagUsage.TypeLabel(cons.Type)
                        ' Example: ActiveSubs = 3 gives "observed · 3 watching". With 0
                        ' subscriptions it shows the last read time in local HH:mm:ss.
                        Dim consMeta As String = If(cons.ActiveSubs > 0, "observed · " & cons.ActiveSubs & " watching", "observed · read " & cons.LastSeenUtc.ToLocalTime().ToString("HH:mm:ss"))
                        nodes.Add(New With {.id = obcId, .role = "client", .kind = consLabel, .name = consLabel, .meta = consMeta, .status = "ok", .observed = True, .route = ""})
                        edges.Add(New With {.from = "tag", .[to] = obcId, .status = "ok", .observed = True})
                    Next
                    Try
                        ' Live watchers are added only when no recorded consumer of the same
                        ' client type exists, so one client kind never appears twice. Each probe
                        ' has its own Try, so a failing probe does not stop the others.
                        If OASMQTT.m_Server IsNot Nothing AndAlso OASMQTT.m_Server.IsTagMonitored(item) Then
                            If Not consumers.Any(Function(c) c.Type = OASTagUsage.ClientType.Mqtt) Then
                                ' The obc counter continues from the recorded consumers, which
                                ' keeps these extra ids distinct from them.
                                Dim mqttId As String = "obc" & obcIdx
                                obcIdx += 1
                                nodes.Add(New With {.id = mqttId, .role = "client", .kind = "MQTT", .name = "MQTT", .meta = "observed · subscribed", .status = "ok", .observed = True, .route = ""})
                                edges.Add(New With {.from = "tag", .[to] = mqttId, .status = "ok", .observed = True})
                            End If
                        End If
                    Catch
                    End Try
                    Try
                        If OASWebComm.IsTagWatchedByWebClient(item) Then
                            If Not consumers.Any(Function(c) c.Type = OASTagUsage.ClientType.WebHMI) Then
                                Dim webId As String = "obc" & obcIdx
                                obcIdx += 1
                                Dim webLabel As String = OASTagUsage.TypeLabel(OASTagUsage.ClientType.WebHMI)
                                nodes.Add(New With {.id = webId, .role = "client", .kind = webLabel, .name = webLabel, .meta = "observed · watching", .status = "ok", .observed = True, .route = ""})
                                edges.Add(New With {.from = "tag", .[to] = webId, .status = "ok", .observed = True})
                            End If
                        End If
                    Catch
                    End Try
                    Try
                        If OASClientTags.IsTagWatchedByBinaryClient(item) Then
                            If Not consumers.Any(Function(c) c.Type = OASTagUsage.ClientType.DotNetBinary) Then
                                Dim binId As String = "obc" & obcIdx
                                obcIdx += 1
                                nodes.Add(New With {.id = binId, .role = "client", .kind = ".NET / Binary", .name = ".NET / Binary", .meta = "observed · watching", .status = "ok", .observed = True, .route = ""})
                                edges.Add(New With {.from = "tag", .[to] = binId, .status = "ok", .observed = True})
                            End If
                        End If
                    Catch
                    End Try
                    Try
                        If OASClientTags.IsTagWatchedByOpcUaServer(item) Then
                            If Not consumers.Any(Function(c) c.Type = OASTagUsage.ClientType.OpcUaServer) Then
                                Dim uaId As String = "obc" & obcIdx
                                obcIdx += 1
                                nodes.Add(New With {.id = uaId, .role = "client", .kind = "OPC UA Server client", .name = "OPC UA Server client", .meta = "observed · watching", .status = "ok", .observed = True, .route = ""})
                                edges.Add(New With {.from = "tag", .[to] = uaId, .status = "ok", .observed = True})
                            End If
                        End If
                    Catch
                    End Try
                Catch
                End Try

                ' Recipes that write the tag (sources) or read it (destinations).
                Try
                    ' A recipe may be drawn twice: as a source when it writes the tag and as a
                    ' destination when it reads it. The shared number with the "rec" and "recd"
                    ' prefixes keeps the two ids apart.
                    Dim recNames As String() = OASRecipes.Recipes.GetRecipeNames()
                    If recNames IsNot Nothing Then
                        Dim recIdx As Integer = 0
                        For Each recName As String In recNames
                            Dim recT As ClassRecipe = OASRecipes.Recipes.GetRecipe(recName)
                            If recT IsNot Nothing Then
                                ' An inactive recipe shows its boxes and wires as disabled rather
                                ' than hiding them.
                                Dim recStatus As String = If(recT.RecipeActive, "ok", "dis")
                                Dim recWrites As New List(Of String)()
                                Dim recReads As New List(Of String)()
                                ' Value formulas that touch the tag are listed as a write labelled
                                ' "value". Config references add their own labels, "out" ones as
                                ' writes and every other direction as reads.
                                If TagReferenced(recT.GetReferencedTags(), item) Then
                                    recWrites.Add("value")
                                End If
                                For Each cfgRef As String() In recT.GetConfigTagReferences()
                                    If cfgRef IsNot Nothing AndAlso cfgRef.Length >= 3 Then
                                        If String.Equals(TagPathOf(NormalizeTagRef(If(cfgRef(2), "").Trim())), item, StringComparison.Ordinal) Then
                                            If String.Equals(cfgRef(0), "out", StringComparison.Ordinal) Then
                                                recWrites.Add(cfgRef(1))
                                            Else
                                                recReads.Add(cfgRef(1))
                                            End If
                                        End If
                                    End If
                                Next
                                ' recIdx advances for every recipe that exists, matched or not, so
                                ' ids can skip numbers. Example: only the third recipe matches and
                                ' gets rec2.
                                Dim recNo As String = recIdx.ToString()
                                recIdx += 1
                                If recWrites.Count > 0 Then
                                    nodes.Add(New With {.id = "rec" & recNo, .role = "source", .kind = "Recipe", .name = recName, .meta = "writes: " & String.Join(", ", recWrites), .status = recStatus, .route = "/recipes?item=" & recName})
                                    edges.Add(New With {.from = "rec" & recNo, .[to] = "tag", .status = recStatus})
                                End If
                                If recReads.Count > 0 Then
                                    nodes.Add(New With {.id = "recd" & recNo, .role = "destination", .kind = "Recipe", .name = recName, .meta = String.Join(", ", recReads), .status = recStatus, .route = "/recipes?item=" & recName})
                                    edges.Add(New With {.from = "tag", .[to] = "recd" & recNo, .status = recStatus})
                                End If
                            End If
                        Next
                    End If
                Catch
                End Try

                ' Data logs that log the tag.
                Try
                    ' Data logs are matched through their referenced tags. Their ids advance only
                    ' on a match, and a log with logging off is drawn as disabled.
                    Dim dbNames As String() = OASDataLog.DBs.GetDBNames()
                    If dbNames IsNot Nothing Then
                        Dim dlIdx As Integer = 0
                        For Each dbName As String In dbNames
                            Dim dbT As ClassDB = OASDataLog.DBs.GetDB(dbName)
                            If dbT IsNot Nothing AndAlso TagReferenced(dbT.GetReferencedTags(), item) Then
                                Dim dlId As String = "dl" & dlIdx
                                dlIdx += 1
                                Dim dlStatus As String = If(dbT.LoggingActive, "ok", "dis")
                                nodes.Add(New With {.id = dlId, .role = "destination", .kind = "Data Log", .name = dbName, .meta = If(dbT.LoggingActive, "logging group", "disabled"), .status = dlStatus, .route = "/datalogging?item=" & dbName})
                                edges.Add(New With {.from = "tag", .[to] = dlId, .status = dlStatus})
                            End If
                        Next
                    End If
                Catch
                End Try

                ' Data routes that write the tag (destination field) or read it.
                Try
                    ' Unlike most comparisons here, route destination and source tags are compared
                    ' with item without regard to case. A source tag is only counted when the
                    ' field is set to use one.
                    Dim routeNames As String() = OASDataRoute.DataRoutes.GetDataRouteNames()
                    If routeNames IsNot Nothing Then
                        Dim drIdx As Integer = 0
                        For Each routeName As String In routeNames
                            Dim drT As ClassDataRoute = OASDataRoute.DataRoutes.GetDataRoute(routeName)
                            If drT IsNot Nothing Then
                                Dim writesTag As Boolean = False
                                Dim readsTag As Boolean = False
                                Try
                                    If drT.DataRouteFields IsNot Nothing Then
                                        For Each rf As ClassDataRouteField In drT.DataRouteFields
                                            If rf IsNot Nothing Then
                                                If String.Equals(TagPathOf(NormalizeTagRef(If(rf.DestinationTag, ""))), item, StringComparison.OrdinalIgnoreCase) Then
                                                    writesTag = True
                                                End If
                                                If rf.UseSourceTag Then
                                                    If String.Equals(TagPathOf(NormalizeTagRef(If(rf.SourceTag, ""))), item, StringComparison.OrdinalIgnoreCase) Then
                                                        readsTag = True
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                Catch
                                End Try
                                ' A route that matches neither field side can still qualify
                                ' through its general referenced-tag list, and it is then treated
                                ' as a reader.
                                If Not writesTag AndAlso Not readsTag Then
                                    If Not TagReferenced(drT.GetReferencedTags(), item) Then
                                        Continue For
                                    End If
                                    readsTag = True
                                End If
                                Dim drStatus As String = If(drT.RouteActive, "ok", "dis")
                                ' A route that both writes and reads the tag is drawn once, as a
                                ' source. The "dr" prefix and counter are the same in both cases.
                                If writesTag Then
                                    Dim drId As String = "dr" & drIdx
                                    drIdx += 1
                                    nodes.Add(New With {.id = drId, .role = "source", .kind = "Data Route", .name = routeName, .meta = "data route writes", .status = drStatus, .route = "/dataroute?item=" & routeName})
                                    edges.Add(New With {.from = drId, .[to] = "tag", .status = drStatus})
                                Else
                                    Dim drId As String = "dr" & drIdx
                                    drIdx += 1
                                    nodes.Add(New With {.id = drId, .role = "destination", .kind = "Data Route", .name = routeName, .meta = "data route", .status = drStatus, .route = "/dataroute?item=" & routeName})
                                    edges.Add(New With {.from = "tag", .[to] = drId, .status = drStatus})
                                End If
                            End If
                        Next
                    End If
                Catch
                End Try

                ' Calc tags that use this tag as an input.
                Try
                    ' Lists all tag names with the session's credentials, then loads each other
                    ' tag's parameter. The cost grows with the number of tags times the calc
                    ' references of each Calc tag.
                    Dim allTags As String() = OASTags.SecureGetTagNames(session.Username, session.CryptPassword, "", True, False, False)
                    If allTags IsNot Nothing Then
                        Dim ccIdx As Integer = 0
                        For Each otherTag As String In allTags
                            If Not String.Equals(otherTag, item, StringComparison.Ordinal) Then
                                Dim otherP As ClassParameter = OASTags.GetTag_Parameter_ByFullTagPath(otherTag & ".Value", False, True)
                                If otherP IsNot Nothing Then
                                    If String.Equals(otherP.ParameterSource.ToString(), "Calc", StringComparison.OrdinalIgnoreCase) Then
                                        Dim usesTag As Boolean = False
                                        For Each calcRef As String In otherP.GetCalcReferencedTags()
                                            ' References are normalised and cut to a path, then
                                            ' compared case-sensitively. A Calc tag that lists
                                            ' this tag several times is still drawn once, because
                                            ' the loop stops at the first match.
                                            If String.Equals(TagPathOf(NormalizeTagRef(calcRef)), item, StringComparison.Ordinal) Then
                                                usesTag = True
                                                Exit For
                                            End If
                                        Next
                                        If usesTag Then
                                            Dim ccId As String = "cc" & ccIdx
                                            ccIdx += 1
                                            nodes.Add(New With {.id = ccId, .role = "destination", .kind = "Calc", .name = otherTag, .meta = "uses as input", .status = "ok", .route = "/tags?item=" & otherTag})
                                            edges.Add(New With {.from = "tag", .[to] = ccId, .status = "ok"})
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Catch
                End Try

                ' Configuration references to the tag from logs, routes, alarm
                ' logs and notifications.
                Try
                    ' One counter is handed to every AddTagConfigRefNodes call across logs,
                    ' routes, alarm logs and notifications. Each call gets the owning item's name,
                    ' kind label, page route, active flag and its config references.
                    Dim cfgIdx As Integer = 0
                    Dim cfgDbNames As String() = OASDataLog.DBs.GetDBNames()
                    If cfgDbNames IsNot Nothing Then
                        For Each dbName As String In cfgDbNames
                            Dim cfgDb As ClassDB = OASDataLog.DBs.GetDB(dbName)
                            If cfgDb IsNot Nothing Then
                                AddTagConfigRefNodes(nodes, edges, item, dbName, "Data Log", "/datalogging?item=" & dbName, cfgDb.LoggingActive, cfgDb.GetConfigTagReferences(), cfgIdx)
                            End If
                        Next
                    End If
                    Dim cfgRouteNames As String() = OASDataRoute.DataRoutes.GetDataRouteNames()
                    If cfgRouteNames IsNot Nothing Then
                        For Each routeName As String In cfgRouteNames
                            Dim cfgRoute As ClassDataRoute = OASDataRoute.DataRoutes.GetDataRoute(routeName)
                            If cfgRoute IsNot Nothing Then
                                AddTagConfigRefNodes(nodes, edges, item, routeName, "Data Route", "/dataroute?item=" & routeName, cfgRoute.RouteActive, cfgRoute.GetConfigTagReferences(), cfgIdx)
                            End If
                        Next
                    End If
                    Dim cfgAlarmDbNames As String() = OASAlarmLog.AlarmDBs.GetDBNames()
                    If cfgAlarmDbNames IsNot Nothing Then
                        For Each alName As String In cfgAlarmDbNames
                            Dim cfgAlDb As ClassAlarmDB = OASAlarmLog.AlarmDBs.GetDB(alName)
                            If cfgAlDb IsNot Nothing Then
                                AddTagConfigRefNodes(nodes, edges, item, alName, "Alarm Log", "/alarmlogging?item=" & alName, cfgAlDb.LoggingActive, cfgAlDb.GetConfigTagReferences(), cfgIdx)
                            End If
                        Next
                    End If
                    Dim cfgNotifNames As String() = OASAlarmNotification.AlarmNotifications.GetNotificationNames()
                    If cfgNotifNames IsNot Nothing Then
                        For Each notifName As String In cfgNotifNames
                            Dim cfgNotif As ClassAlarmNotification = OASAlarmNotification.AlarmNotifications.GetNotification(notifName)
                            If cfgNotif IsNot Nothing Then
                                AddTagConfigRefNodes(nodes, edges, item, notifName, "Alarm Notify", "/alarmnotification?item=" & notifName, cfgNotif.NotificationActive, cfgNotif.GetConfigTagReferences(), cfgIdx)
                            End If
                        Next
                    End If
                Catch
                End Try

                ' Drivers whose status references write the tag (sources) or
                ' read it (destinations).
                Try
                    ' Drivers whose status references name this tag become sources for "out"
                    ' entries and destinations for any other direction. DriverFlowStatus fills the
                    ' driver's status and text, starting from ok/running.
                    Dim dvIdx As Integer = 0
                    For Each drvKv As KeyValuePair(Of String, IDriverInterface) In DriverInterfaceManager.Instance.m_DriverInterfaces
                        Dim drvRt As ClassDriverInterfaceRuntime = OASDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime(drvKv.Key)
                        If drvRt IsNot Nothing Then
                            Dim statusRefs As List(Of String()) = drvRt.GetStatusTagReferences()
                            If statusRefs IsNot Nothing Then
                                Dim drvWrites As New List(Of String)()
                                Dim drvReads As New List(Of String)()
                                For Each sr As String() In statusRefs
                                    If sr IsNot Nothing AndAlso sr.Length >= 3 Then
                                        If String.Equals(TagPathOf(NormalizeTagRef(If(sr(2), "").Trim())), item, StringComparison.Ordinal) Then
                                            If String.Equals(sr(0), "out", StringComparison.Ordinal) Then
                                                drvWrites.Add(sr(1))
                                            Else
                                                drvReads.Add(sr(1))
                                            End If
                                        End If
                                    End If
                                Next
                                If drvWrites.Count <> 0 OrElse drvReads.Count <> 0 Then
                                    Dim dvStatus As String = "ok"
                                    Dim dvText As String = "running"
                                    DriverFlowStatus(drvKv.Key, dvStatus, dvText)
                                    If drvWrites.Count > 0 Then
                                        Dim dvsId As String = "dvs" & dvIdx
                                        dvIdx += 1
                                        nodes.Add(New With {.id = dvsId, .role = "source", .kind = "Driver", .name = drvKv.Key, .meta = String.Join(", ", drvWrites), .status = dvStatus, .route = "/drivers?item=" & drvKv.Key})
                                        ' The edge only reflects a disabled driver. Any other
                                        ' state, crit included, draws an ok wire while the driver
                                        ' box itself carries the status.
                                        edges.Add(New With {.from = dvsId, .[to] = "tag", .status = If(dvStatus = "dis", "dis", "ok")})
                                    End If
                                    If drvReads.Count > 0 Then
                                        ' Writer and reader nodes for the same driver take
                                        ' successive numbers from the shared dvIdx counter, so
                                        ' their ids never collide.
                                        Dim dvdId As String = "dvd" & dvIdx
                                        dvIdx += 1
                                        nodes.Add(New With {.id = dvdId, .role = "destination", .kind = "Driver", .name = drvKv.Key, .meta = String.Join(", ", drvReads), .status = dvStatus, .route = "/drivers?item=" & drvKv.Key})
                                        edges.Add(New With {.from = "tag", .[to] = dvdId, .status = If(dvStatus = "dis", "dis", "ok")})
                                    End If
                                End If
                            End If
                        End If
                    Next
                Catch
                End Try

                ' Alarm logs, notifications and A&E servers the tag's alarms flow into.
                Try
                    ' One counter numbers the al, an and ae prefixes together. The Boolean array
                    ' order HH, H, L, LL, Digital, ROC must match what TagAlarmInflowGroups
                    ' expects for each position.
                    Dim alIdx As Integer = 0
                    Dim alarmDbNames As String() = OASAlarmLog.AlarmDBs.GetDBNames()
                    If alarmDbNames IsNot Nothing Then
                        For Each alName As String In alarmDbNames
                            Dim alDb As ClassAlarmDB = OASAlarmLog.AlarmDBs.GetDB(alName)
                            If alDb IsNot Nothing Then
                                Dim alTypes As Boolean() = {alDb.IncludeHighHighAlarm, alDb.IncludeHighAlarm, alDb.IncludeLowAlarm, alDb.IncludeLowLowAlarm, alDb.IncludeDigitalAlarm, alDb.IncludeROCAlarm}
                                Dim alGroups As HashSet(Of String) = AlarmGroupSet(alDb.AlarmGroups)
                                ' An empty group set is passed with the "any group" flag set. The
                                ' edge lists the groups through which the tag's alarms reach this
                                ' log, and no node is drawn when that set is empty.
                                Dim alInflow As HashSet(Of String) = TagAlarmInflowGroups(item, alTypes, alGroups, alGroups.Count = 0, alDb.MinPriority, alDb.MaxPriority)
                                If alInflow.Count > 0 Then
                                    Dim alId As String = "al" & alIdx
                                    alIdx += 1
                                    nodes.Add(New With {.id = alId, .role = "destination", .kind = "Alarm Log", .name = alName, .meta = If(alDb.LoggingActive, "alarm log", "disabled"), .status = If(alDb.LoggingActive, "ok", "dis"), .route = "/alarmlogging?item=" & alName})
                                    edges.Add(New With {.from = "tag", .[to] = alId, .status = If(alDb.LoggingActive, "ok", "dis"), .alarmGroups = alInflow.ToArray()})
                                End If
                            End If
                        Next
                    End If
                    Dim alarmNotifNames As String() = OASAlarmNotification.AlarmNotifications.GetNotificationNames()
                    If alarmNotifNames IsNot Nothing Then
                        For Each notifName As String In alarmNotifNames
                            Dim anNotif As ClassAlarmNotification = OASAlarmNotification.AlarmNotifications.GetNotification(notifName)
                            If anNotif IsNot Nothing Then
                                Dim anTypes As Boolean() = {anNotif.IncludeHighHighAlarm, anNotif.IncludeHighAlarm, anNotif.IncludeLowAlarm, anNotif.IncludeLowLowAlarm, anNotif.IncludeDigitalAlarm, anNotif.IncludeROCAlarm}
                                Dim anGroups As HashSet(Of String) = AlarmGroupSet(anNotif.AlarmGroups)
                                Dim anInflow As HashSet(Of String) = TagAlarmInflowGroups(item, anTypes, anGroups, anGroups.Count = 0, anNotif.MinPriority, anNotif.MaxPriority)
                                If anInflow.Count > 0 Then
                                    Dim anId As String = "an" & alIdx
                                    alIdx += 1
                                    nodes.Add(New With {.id = anId, .role = "destination", .kind = "Alarm Notify", .name = notifName, .meta = If(anNotif.NotificationActive, "notification", "disabled"), .status = If(anNotif.NotificationActive, "ok", "dis"), .route = "/alarmnotification?item=" & notifName})
                                    edges.Add(New With {.from = "tag", .[to] = anId, .status = If(anNotif.NotificationActive, "ok", "dis"), .alarmGroups = anInflow.ToArray()})
                                End If
                            End If
                        Next
                    End If
                    Try
                        ' A&E server names come back as an object array. Only a first element
                        ' equal to "Success" with a string array in the second is used; anything
                        ' else leaves the list Nothing and skips this part.
                        Dim aeResult As Object() = OASNetwork.SecureGetOPCSystemsObject(session.Username, session.CryptPassword, "GetOPCAEServerNames", 1)
                        Dim aeNames As String() = Nothing
                        If aeResult IsNot Nothing AndAlso aeResult.Length >= 2 AndAlso CStr(aeResult(0)) = "Success" Then
                            aeNames = TryCast(aeResult(1), String())
                        End If
                        If aeNames IsNot Nothing Then
                            For Each aeName As String In aeNames
                                Dim aeServer As ClassAEOPCServer = Nothing
                                ' Servers are looked up by the upper-cased name, so a Nothing name
                                ' becomes an empty key.
                                Dim aeKey As String = If(aeName, "").ToUpper()
                                If ModuleCommon.AEOPCServers.ContainsKey(aeKey) Then
                                    aeServer = TryCast(ModuleCommon.AEOPCServers(aeKey), ClassAEOPCServer)
                                End If
                                If aeServer IsNot Nothing Then
                                    Dim aeTypes As Boolean()
                                    ' Each server type enables a fixed subset of the six alarm
                                    ' kinds in the same order. Any other type is skipped with
                                    ' Continue For.
                                    Select Case aeServer.AlarmType
                                        Case ClassAEOPCServer.AlarmTypes.OPC
                                            aeTypes = {True, True, True, True, False, False}
                                        Case ClassAEOPCServer.AlarmTypes.Digital
                                            aeTypes = {False, False, False, False, True, False}
                                        Case ClassAEOPCServer.AlarmTypes.ROC
                                            aeTypes = {False, False, False, False, False, True}
                                        Case Else
                                            Continue For
                                    End Select
                                    Dim aeGroups As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                                    ' A group filter applies only when the group source value is 0
                                    ' and a static name is set. Otherwise the set stays empty and
                                    ' any group matches. Priorities are passed as 0 and 0.
                                    If CInt(aeServer.AlarmGroupSource) = 0 AndAlso Not String.IsNullOrWhiteSpace(aeServer.AlarmGroupStaticName) Then
                                        aeGroups.Add(aeServer.AlarmGroupStaticName)
                                    End If
                                    Dim aeInflow As HashSet(Of String) = TagAlarmInflowGroups(item, aeTypes, aeGroups, aeGroups.Count = 0, 0, 0)
                                    If aeInflow.Count > 0 Then
                                        Dim aeId As String = "ae" & alIdx
                                        alIdx += 1
                                        ' A&E status reflects the live connection rather than a
                                        ' configuration flag.
                                        Dim aeStatus As String = If(aeServer.IsConnected, "ok", "dis")
                                        nodes.Add(New With {.id = aeId, .role = "destination", .kind = "A&E OPC", .name = aeName, .meta = "exposes alarms", .status = aeStatus, .route = "/aeopcservers?item=" & aeName})
                                        edges.Add(New With {.from = "tag", .[to] = aeId, .status = aeStatus, .alarmGroups = aeInflow.ToArray()})
                                    End If
                                End If
                            Next
                        End If
                    Catch
                    End Try
                Catch
                End Try

            ElseIf String.Equals(itemType, "Drivers", StringComparison.OrdinalIgnoreCase) Then
                ' ---- Where a driver's data goes: every tag the driver fills, plus
                '      the tags its status references write to or read from.
                Dim drvStatusStr As String = "ok"
                ' Starts at ok/running, and DriverFlowStatus overwrites both for the named driver.
                ' Every status and edge in this branch is derived from these two values.
                Dim drvTrafficText As String = "running"
                DriverFlowStatus(item, drvStatusStr, drvTrafficText)
                nodes.Add(New With {.id = "drv", .role = "source", .kind = "Driver", .name = item, .meta = drvTrafficText, .status = drvStatusStr, .self = True, .route = "/drivers?item=" & item})

                ' Maps a tag path to its node id. ConnectDestinations later hangs the downstream
                ' consumers of each mapped tag off that id.
                Dim tagDriver As New Dictionary(Of String, String)(StringComparer.Ordinal)
                Dim driverSourceTokens As HashSet(Of String) = DriverSourceTokenSet()
                Dim tagKeys As String() = OASTags.SecureGetTagNames(session.Username, session.CryptPassword, "", True, False, False)
                Dim prodIdx As Integer = 0
                If tagKeys IsNot Nothing Then
                    For Each fullPath As String In tagKeys
                        ' The check runs before each remaining tag name is examined. Once 60 tags
                        ' are mapped, the next name sets truncated whether or not that tag would
                        ' have matched.
                        If tagDriver.Count >= 60 Then
                            hidden = True
                            Exit For
                        End If
                        Dim tP2 As ClassParameter = OASTags.GetTag_Parameter_ByFullTagPath(fullPath & ".Value", False, True)
                        If tP2 Is Nothing Then Continue For
                        ' a driver is this tag's source when the tag's source is a
                        ' driver kind and its driver interface is this driver
                        If driverSourceTokens.Contains(tP2.ParameterSource.ToString()) = False Then Continue For
                        ' only tags this driver fills
                        If String.Equals(If(tP2.DriverInterface, "").Trim(), item, StringComparison.OrdinalIgnoreCase) = False Then Continue For
                        Dim tId As String = "t" & prodIdx
                        prodIdx += 1
                        tagDriver(fullPath) = tId
                        ' Driven tags are only critical when the driver is. A disabled driver
                        ' leaves them ok but makes their wires disabled.
                        Dim tagStatus As String = If(drvStatusStr = "crit", "crit", "ok")
                        nodes.Add(New With {.id = tId, .role = "tag", .kind = tP2.DataType.ToString(), .name = fullPath, .meta = If(tagStatus = "crit", "bad quality", ""), .status = tagStatus, .route = "/tags?item=" & fullPath})
                        edges.Add(New With {.from = "drv", .[to] = tId, .status = If(drvStatusStr = "crit", "crit", If(drvStatusStr = "dis", "dis", "ok"))})
                    Next
                End If

                ' The driver's status-reporting tag references: "out" entries are
                ' tags the driver writes, the rest are tags it reads.
                Try
                    ' Status references are {direction, label, tag}. "out" paths already mapped as
                    ' driven tags are not drawn again. Any other direction is drawn as a tag
                    ' feeding into the driver.
                    Dim sdrv As ClassDriverInterfaceRuntime = OASDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime(item)
                    If sdrv IsNot Nothing Then
                        Dim sRefs As List(Of String()) = sdrv.GetStatusTagReferences()
                        Dim sIdx As Integer = 0
                        If sRefs IsNot Nothing Then
                            For Each sr As String() In sRefs
                                If sr Is Nothing OrElse sr.Length < 3 Then Continue For
                                Dim sPath As String = TagPathOf(NormalizeTagRef(If(sr(2), "").Trim()))
                                If sPath = "" Then Continue For
                                If String.Equals(sr(0), "out", StringComparison.Ordinal) Then
                                    ' New "out" targets are added to the map, so
                                    ' ConnectDestinations also follows them downstream. Their type
                                    ' falls back to "Tag" when no parameter is found.
                                    If tagDriver.ContainsKey(sPath) = False Then
                                        Dim sPar As ClassParameter = OASTags.GetTag_Parameter_ByFullTagPath(sPath & ".Value", False, True)
                                        Dim [cType] As String = If(sPar IsNot Nothing, sPar.DataType.ToString(), "Tag")
                                        Dim connectId As String = "st" & sIdx
                                        sIdx += 1
                                        tagDriver(sPath) = connectId
                                        nodes.Add(New With {.id = connectId, .role = "tag", .kind = [cType], .name = sPath, .meta = sr(1), .status = "ok", .route = "/tags?item=" & sPath})
                                        edges.Add(New With {.from = "drv", .[to] = connectId, .status = If(drvStatusStr = "dis", "dis", "ok")})
                                    End If
                                Else
                                    ' Input references are not de-duplicated and are not added to
                                    ' the map, so nothing downstream is drawn from them. st and
                                    ' sti ids share sIdx.
                                    Dim connectId As String = "sti" & sIdx
                                    sIdx += 1
                                    nodes.Add(New With {.id = connectId, .role = "source", .kind = "Tag", .name = sPath, .meta = sr(1), .status = "ok", .route = "/tags?item=" & sPath})
                                    edges.Add(New With {.from = connectId, .[to] = "drv", .status = If(drvStatusStr = "dis", "dis", "ok")})
                                End If
                            Next
                        End If
                    End If
                Catch
                End Try

                ' Must run after both loops have filled the map, or tags added late would get no
                ' downstream connections.
                ConnectDestinations(nodes, edges, tagDriver)
                If drvStatusStr = "crit" Then
                    errors.Add(New With {
                        .severity = "error", .title = "Driver in comm failure",
                        .detail = "Driver """ & item & """ can't connect (communication error) — its tags read Bad quality. Restore the connection.",
                        .nodes = {"drv"}, .edges = New String() {}})
                End If

            ElseIf String.Equals(itemType, "Data Logging", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(itemType, "Data Route", StringComparison.OrdinalIgnoreCase) Then
                ' ---- The "referenced tags" rule - what a Data Logging / Data Route
                '      group reads. Field tag references are remembered so an edge is
                '      labelled by the field it fills.
                Dim refTags As IEnumerable(Of String) = Nothing
                ' These defaults are replaced by whichever group kind is found. A missing group
                ' returns 404 before any node is added.
                Dim grpTypeName As String = ""
                Dim hrefGrp As String = ""
                Dim activeGrp As Boolean = True

                ' Tag path -> the field that references it.
                Dim fieldOf As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

                If String.Equals(itemType, "Data Logging", StringComparison.OrdinalIgnoreCase) Then
                    Dim dbD As ClassDB = OASDataLog.DBs.GetDB(item)
                    If dbD Is Nothing Then
                        Return New global.Microsoft.AspNetCore.Mvc.NotFoundObjectResult(New With {.message = "Not found: " & item})
                    End If
                    refTags = dbD.GetReferencedTags()
                    grpTypeName = "Data Log"
                    hrefGrp = "/datalogging?item=" & item
                    activeGrp = dbD.LoggingActive
                    Try
                        ' When a tag appears in several DB fields, the first field keeps the
                        ' label. Keys are stored normalised and without regard to case.
                        If dbD.DBFields IsNot Nothing Then
                            For Each fDB As ClassDBField In dbD.DBFields
                                If fDB Is Nothing OrElse fDB.Tags Is Nothing Then Continue For
                                For Each ft As String In fDB.Tags
                                    Dim nft = NormalizeTagRef(ft)
                                    If nft <> "" AndAlso fieldOf.ContainsKey(nft) = False Then fieldOf(nft) = fDB.DBFieldName
                                Next
                            Next
                        End If
                    Catch
                    End Try
                Else
                    Dim drD As ClassDataRoute = OASDataRoute.DataRoutes.GetDataRoute(item)
                    If drD Is Nothing Then
                        Return New global.Microsoft.AspNetCore.Mvc.NotFoundObjectResult(New With {.message = "Not found: " & item})
                    End If
                    refTags = drD.GetReferencedTags()
                    grpTypeName = "Data Route"
                    hrefGrp = "/dataroute?item=" & item
                    activeGrp = drD.RouteActive
                    Try
                        If drD.DataRouteFields IsNot Nothing Then
                            For Each rff As ClassDataRouteField In drD.DataRouteFields
                                If rff Is Nothing Then Continue For
                                ' For a route, the key is the destination tag. The label records
                                ' where its value comes from: the source tag's path, a fixed
                                ' source value or the word "value". Example: destination B fed
                                ' from tag A gets the label A.
                                Dim nfd = NormalizeTagRef(If(rff.DestinationTag, ""))
                                If nfd <> "" AndAlso fieldOf.ContainsKey(nfd) = False Then
                                    Dim fromp As String = ""
                                    If rff.UseSourceTag AndAlso Not String.IsNullOrWhiteSpace(rff.SourceTag) Then
                                        fromp = TagPathOf(NormalizeTagRef(rff.SourceTag))
                                    ElseIf Not String.IsNullOrWhiteSpace(rff.SourceValue) Then
                                        fromp = rff.SourceValue
                                    Else
                                        fromp = "value"
                                    End If
                                    fieldOf(nfd) = fromp
                                End If
                            Next
                        End If
                    Catch
                    End Try
                End If

                nodes.Add(New With {.id = "grp", .role = "destination", .kind = grpTypeName, .name = item, .meta = If(activeGrp, "group", "disabled"), .status = If(activeGrp, "ok", "dis"), .self = True, .route = hrefGrp})

                ' True for a data route - a route's destination fields are written
                ' by the group rather than read.
                Dim isRouteGrp As Boolean = String.Equals(itemType, "Data Route", StringComparison.OrdinalIgnoreCase)

                ' Built by a helper and used by TagRefResolves to separate real references from
                ' missing ones.
                Dim tagExistence As HashSet(Of String) = BuildTagExistenceSet()
                Dim driverTokens As HashSet(Of String) = DriverSourceTokenSet()
                Dim feeders As New Dictionary(Of String, String)(StringComparer.Ordinal)
                Dim badDriverFed As New List(Of String)()
                ' References are normalised and de-duplicated before counting, so repeats neither
                ' use up the 60-node cap nor create duplicate nodes. seenTags is both the count
                ' and the next id number.
                Dim seenRefTag As New HashSet(Of String)(StringComparer.Ordinal)
                Dim seenTags As Integer = 0

                If refTags IsNot Nothing Then
                    For Each kIt As String In refTags
                        Dim k = NormalizeTagRef(kIt)
                        If k = "" OrElse seenRefTag.Add(k) = False Then Continue For
                        If seenTags >= 60 Then
                            hidden = True
                            Exit For
                        End If
                        Dim sId As String = "t" & seenTags
                        seenTags += 1
                        Dim toPath As String = TagPathOf(k)
                        Dim fieldName As String = ""
                        fieldOf.TryGetValue(k, fieldName)
                        ' Only a route's destination tags reverse the wire to run from the group
                        ' to the tag. Log tags and route source tags flow into the group.
                        Dim isField As Boolean = isRouteGrp AndAlso fieldOf.ContainsKey(k)
                        If TagRefResolves(k, tagExistence) = False Then
                            ' A referenced tag that doesn't exist - a red ghost.
                            nodes.Add(New With {.id = sId, .role = "ghost", .kind = "Missing", .name = toPath, .meta = "no such tag", .status = "crit"})
                            If isField Then
                                edges.Add(New With {.from = "grp", .[to] = sId, .status = "crit", .field = fieldName})
                            Else
                                edges.Add(New With {.from = sId, .[to] = "grp", .status = "crit", .field = fieldName})
                            End If
                        Else
                            Dim tP As ClassParameter = OASTags.GetTag_Parameter_ByFullTagPath(toPath & ".Value", False, True)
                            Dim driverName As String = ""
                            Dim statVal As String = "ok"
                            Dim tTraf As String = "running"
                            ' A tag counts as driver-fed only when its parameter was found and its
                            ' source is a driver kind. A blank driver name draws no feeder.
                            Dim driverFed As Boolean = tP IsNot Nothing AndAlso driverTokens.Contains(tP.ParameterSource.ToString())
                            If driverFed Then
                                driverName = If(tP.DriverInterface, "").Trim()
                                If driverName <> "" Then
                                    DriverFlowStatus(driverName, statVal, tTraf)
                                End If
                            End If
                            ' Warning states collapse to ok on tags. An edge is critical when its
                            ' tag is, otherwise it follows the group's active flag.
                            Dim tStat As String = If(statVal = "crit", "crit", If(statVal = "dis", "dis", "ok"))
                            nodes.Add(New With {.id = sId, .role = "tag", .kind = If(tP IsNot Nothing, tP.DataType.ToString(), "Tag"), .name = toPath, .meta = If(tStat = "crit", "bad quality", ""), .status = tStat, .route = "/tags?item=" & toPath})
                            If isField Then
                                edges.Add(New With {.from = "grp", .[to] = sId, .status = If(tStat = "crit", "crit", If(activeGrp, "ok", "dis")), .field = fieldName})
                            Else
                                edges.Add(New With {.from = sId, .[to] = "grp", .status = If(tStat = "crit", "crit", If(activeGrp, "ok", "dis")), .field = fieldName})
                            End If
                            ' Driver-fed tag: one shared source node per driver.
                            If driverFed AndAlso driverName <> "" AndAlso Not isField Then
                                Dim dId As String
                                If feeders.ContainsKey(driverName) Then
                                    dId = feeders(driverName)
                                Else
                                    dId = "s" & feeders.Count
                                    feeders(driverName) = dId
                                    nodes.Add(New With {.id = dId, .role = "source", .kind = tP.ParameterSource.ToString(), .name = driverName, .meta = tTraf, .status = statVal, .route = "/drivers?item=" & driverName})
                                    ' A failing driver is recorded only when its node is first
                                    ' created, so each one produces exactly one issue below.
                                    If statVal = "crit" Then
                                        badDriverFed.Add(driverName)
                                    End If
                                End If
                                edges.Add(New With {.from = dId, .[to] = sId, .status = statVal})
                            End If
                        End If
                    Next
                End If

                ' Each issue highlights the driver's shared source node, whose id is looked up in
                ' feeders.
                For Each badDriver As String In badDriverFed
                    errors.Add(New With {
                        .severity = "error", .title = "Source in comm failure",
                        .detail = "Driver """ & badDriver & """ can't connect (communication error) — its tags read Bad quality, so the data reaching """ & item & """ is unreliable. Restore the connection.",
                        .nodes = {feeders(badDriver)}, .edges = New String() {}})
                Next

                ' The group is fetched again to get its config references. The helper gets the
                ' group node id, its active flag and the existence set built above.
                Try
                    Dim cfgIdx As Integer = 0
                    Dim confRefs As List(Of String()) = Nothing
                    If String.Equals(itemType, "Data Logging", StringComparison.OrdinalIgnoreCase) Then
                        Dim cfgDb As ClassDB = OASDataLog.DBs.GetDB(item)
                        If cfgDb IsNot Nothing Then
                            confRefs = cfgDb.GetConfigTagReferences()
                        End If
                    Else
                        Dim cfgRoute As ClassDataRoute = OASDataRoute.DataRoutes.GetDataRoute(item)
                        If cfgRoute IsNot Nothing Then
                            confRefs = cfgRoute.GetConfigTagReferences()
                        End If
                    End If
                    AddGroupConfigRefNodes(nodes, edges, "grp", activeGrp, confRefs, tagExistence, cfgIdx)
                Catch
                End Try

                ' Counts unique non-empty references only, so a group whose references all
                ' normalise to empty also gets this warning.
                If seenTags = 0 Then
                    errors.Add(New With {
                        .severity = "warning", .title = "No tags feed this group",
                        .detail = "This " & grpTypeName & " group references no tags — it has nothing to " & If(String.Equals(itemType, "Data Logging", StringComparison.OrdinalIgnoreCase), "log", "route") & ". Add tags to it.",
                        .nodes = {"grp"}, .edges = New String() {}})
                End If

            ElseIf String.Equals(itemType, "Alarm Logging", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(itemType, "Alarm Notification", StringComparison.OrdinalIgnoreCase) Then
                ' ---- The "referenced tags" rule for alarm logs and notifications:
                '      a tag qualifies if one of its enabled alarm limits belongs to
                '      one of the configured alarm groups (all, when none chosen)
                '      with a priority inside [min, max].
                Dim grpTypeName As String = ""
                ' Filters are copied from the alarm DB or notification into local variables, so
                ' the scan below is the same for both kinds.
                Dim hrefGrp As String = ""
                Dim grpActive As Boolean = True
                Dim grpGroups As String() = Nothing
                Dim isNotif As Boolean = String.Equals(itemType, "Alarm Notification", StringComparison.OrdinalIgnoreCase)
                ' Notification delivery channels (a DB has none of these):
                Dim useEmail As Boolean = False, useSMS As Boolean = False, useVoice As Boolean = False, useWebhook As Boolean = False
                ' Status-write tags, as {path, label}.
                Dim statusTagsN As New List(Of String())
                Dim incHH As Boolean, incH As Boolean, incL As Boolean, incLL As Boolean, incDig As Boolean, incROC As Boolean
                Dim minP As Integer = 0, maxP As Integer = 0
                If String.Equals(itemType, "Alarm Logging", StringComparison.OrdinalIgnoreCase) Then
                    Dim dba As ClassAlarmDB = OASAlarmLog.AlarmDBs.GetDB(item)
                    If dba Is Nothing Then
                        Return New global.Microsoft.AspNetCore.Mvc.NotFoundObjectResult(New With {.message = "Not found: " & item})
                    End If
                    ' The colon-joined statements copy settings one after another. Only the
                    ' notification path fills delivery channels and status-write tags.
                    grpTypeName = "Alarm Log" : hrefGrp = "/alarmlogging?item=" & item
                    grpActive = dba.LoggingActive : grpGroups = dba.AlarmGroups
                    incHH = dba.IncludeHighHighAlarm : incH = dba.IncludeHighAlarm : incL = dba.IncludeLowAlarm
                    incLL = dba.IncludeLowLowAlarm : incDig = dba.IncludeDigitalAlarm : incROC = dba.IncludeROCAlarm
                    minP = dba.MinPriority : maxP = dba.MaxPriority
                Else
                    Dim nta As ClassAlarmNotification = OASAlarmNotification.AlarmNotifications.GetNotification(item)
                    If nta Is Nothing Then
                        Return New global.Microsoft.AspNetCore.Mvc.NotFoundObjectResult(New With {.message = "Not found: " & item})
                    End If
                    grpTypeName = "Alarm Notify" : hrefGrp = "/alarmnotification?item=" & item
                    grpActive = nta.NotificationActive : grpGroups = nta.AlarmGroups
                    useEmail = nta.EMailAlarms : useSMS = nta.SMSAlarms : useVoice = nta.VoiceAlarms : useWebhook = nta.WebhookAlarms
                    incHH = nta.IncludeHighHighAlarm : incH = nta.IncludeHighAlarm : incL = nta.IncludeLowAlarm
                    incLL = nta.IncludeLowLowAlarm : incDig = nta.IncludeDigitalAlarm : incROC = nta.IncludeROCAlarm
                    minP = nta.MinPriority : maxP = nta.MaxPriority
                    ' Status tags this notification writes.
                    If nta.UseTagValueForActiveAlarms AndAlso nta.TagForActiveAlarms.Trim() <> "" Then statusTagsN.Add({nta.TagForActiveAlarms.Trim(), "Active alarms"})
                    If nta.UseTagValueForActiveNotAckedAlarms AndAlso nta.TagForActiveNotAckedAlarms.Trim() <> "" Then statusTagsN.Add({nta.TagForActiveNotAckedAlarms.Trim(), "Active, not acked"})
                    If nta.UseTagValueForActiveAckedAlarms AndAlso nta.TagForActiveAckedAlarms.Trim() <> "" Then statusTagsN.Add({nta.TagForActiveAckedAlarms.Trim(), "Active, acked"})
                    If nta.UseTagValueForNotActiveNotAckedAlarms AndAlso nta.TagForNotActiveNotAckedAlarms.Trim() <> "" Then statusTagsN.Add({nta.TagForNotActiveNotAckedAlarms.Trim(), "Cleared, not acked"})
                    If nta.UseTagValueForNotActiveAckedAlarms AndAlso nta.TagForNotActiveAckedAlarms.Trim() <> "" Then statusTagsN.Add({nta.TagForNotActiveAckedAlarms.Trim(), "Cleared, acked"})
                    If nta.UseTagValueForActiveAlarmsCount AndAlso nta.TagForActiveAlarmsCount.Trim() <> "" Then statusTagsN.Add({nta.TagForActiveAlarmsCount.Trim(), "Active count"})
                    If nta.UseTagValueForActiveNotAckedAlarmsCount AndAlso nta.TagForActiveNotAckedAlarmsCount.Trim() <> "" Then statusTagsN.Add({nta.TagForActiveNotAckedAlarmsCount.Trim(), "Active not-acked count"})
                    If nta.UseTagValueForActiveAckedAlarmsCount AndAlso nta.TagForActiveAckedAlarmsCount.Trim() <> "" Then statusTagsN.Add({nta.TagForActiveAckedAlarmsCount.Trim(), "Active acked count"})
                    If nta.UseTagValueForNotActiveNotAckedAlarmsCount AndAlso nta.TagForNotActiveNotAckedAlarmsCount.Trim() <> "" Then statusTagsN.Add({nta.TagForNotActiveNotAckedAlarmsCount.Trim(), "Cleared not-acked count"})
                    If nta.UseTagValueForNotActiveAckedAlarmsCount AndAlso nta.TagForNotActiveAckedAlarmsCount.Trim() <> "" Then statusTagsN.Add({nta.TagForNotActiveAckedAlarmsCount.Trim(), "Cleared acked count"})
                    If nta.UseTagValueForNumberOfActiveAlarmsInPeriod AndAlso nta.TagForNumberOfActiveAlarmsInPeriod.Trim() <> "" Then statusTagsN.Add({nta.TagForNumberOfActiveAlarmsInPeriod.Trim(), "Active in period"})
                    If nta.UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod AndAlso nta.TagForNumberOfAlarmsStillActiveMoreThanPeriod.Trim() <> "" Then statusTagsN.Add({nta.TagForNumberOfAlarmsStillActiveMoreThanPeriod.Trim(), "Still active > period"})
                End If
                nodes.Add(New With {.id = "grp", .role = "destination", .kind = grpTypeName, .name = item, .meta = If(grpActive, "group", "disabled"), .status = If(grpActive, "ok", "dis"), .self = True, .route = hrefGrp})

                ' Empty group names are dropped. With no names left, any group is accepted.
                Dim activeAlarmSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                If grpGroups IsNot Nothing Then
                    For Each gg As String In grpGroups
                        If String.IsNullOrEmpty(gg) = False Then activeAlarmSet.Add(gg)
                    Next
                End If
                Dim anyGroupFilter As Boolean = (activeAlarmSet.Count = 0)
                Dim driverTokens As HashSet(Of String) = DriverSourceTokenSet()
                Dim feedersA As New Dictionary(Of String, String)(StringComparer.Ordinal)
                Dim badDriverFedA As New List(Of String)()
                Dim evTypes As Boolean() = {incHH, incH, incL, incLL, incDig, incROC}
                ' Scans every tag name. Only in-scope tags advance alTagIdx, so the cap counts
                ' matched tags and not every name examined.
                Dim tagKeyA As String() = OASTags.SecureGetTagNames(session.Username, session.CryptPassword, "", True, False, False)
                Dim alTagIdx As Integer = 0
                If tagKeyA IsNot Nothing Then
                    For Each iA As String In tagKeyA
                        If alTagIdx >= 60 Then
                            hidden = True
                            Exit For
                        End If
                        Dim tP As ClassParameter = OASTags.GetTag_Parameter_ByFullTagPath(iA & ".Value", False, True)
                        If tP Is Nothing Then Continue For
                        ' Returns the matching alarm group's name, or "" when the tag's enabled
                        ' limits, groups or priorities fall outside this group's filters.
                        Dim inflowGrp As String = TagAlarmInflow(iA, evTypes, activeAlarmSet, anyGroupFilter, minP, maxP)
                        If inflowGrp = "" Then Continue For      ' not an in-scope tag
                        Dim drvName As String = ""
                        Dim tT0 As String = "ok"
                        Dim tTraf As String = "running"
                        Dim driverFed As Boolean = driverTokens.Contains(tP.ParameterSource.ToString())
                        If driverFed Then
                            drvName = If(tP.DriverInterface, "").Trim()
                            If drvName <> "" Then DriverFlowStatus(drvName, tT0, tTraf)
                        End If
                        Dim tStat0 As String = If(tT0 = "crit", "crit", If(tT0 = "dis", "dis", "ok"))
                        Dim tId As String = "t" & alTagIdx
                        alTagIdx += 1
                        ' A critical driver overrides the meta with "bad quality". Otherwise the
                        ' meta names the alarm group through which the tag qualified.
                        Dim strValue As String = If(tStat0 = "crit", "bad quality", If(inflowGrp <> "", "alarm group: " & inflowGrp, "alarms"))
                        nodes.Add(New With {.id = tId, .role = "tag", .kind = tP.DataType.ToString(), .name = iA, .meta = strValue, .status = tStat0, .route = "/tags?item=" & iA})
                        edges.Add(New With {.from = tId, .[to] = "grp", .status = If(tStat0 = "crit", "crit", If(grpActive, "ok", "dis"))})
                        ' Driver-fed tag: one shared source node per driver.
                        If driverFed AndAlso drvName <> "" Then
                            Dim dId As String
                            If feedersA.ContainsKey(drvName) Then
                                dId = feedersA(drvName)
                            Else
                                dId = "s" & feedersA.Count
                                feedersA(drvName) = dId
                                nodes.Add(New With {.id = dId, .role = "source", .kind = tP.ParameterSource.ToString(), .name = drvName, .meta = tTraf, .status = tT0, .route = "/drivers?item=" & drvName})
                                If tT0 = "crit" Then badDriverFedA.Add(drvName)
                            End If
                            edges.Add(New With {.from = dId, .[to] = tId, .status = tT0})
                        End If
                    Next
                End If

                ' One issue per failing driver, pointing at its shared feeder node, whose id is
                ' looked up in feedersA.
                For Each badDriver As String In badDriverFedA
                    errors.Add(New With {
                        .severity = "error", .title = "Source in comm failure",
                        .detail = "Driver """ & badDriver & """ can't connect (communication error) — its tags read Bad quality, so their alarms are unreliable. Restore the connection.",
                        .nodes = {feedersA(badDriver)}, .edges = New String() {}})
                Next

                ' An empty inflow is a likely misconfiguration - the group's
                ' filters match no tag.
                If alTagIdx = 0 Then
                    errors.Add(New With {
                        .severity = "warning", .title = "No tags feed this group",
                        .detail = "No tag's alarm limit belongs to an Alarm Group this " & grpTypeName & " handles, so it will never " & If(isNotif, "send a notification", "log an alarm") & ". Put a tag's alarm (High/Low/…) in a matching Alarm Group, or widen its Alarm Groups filter.",
                        .nodes = {"grp"}, .edges = New String() {}})
                End If

                ' Delivery channels that are switched on.
                If isNotif Then
                    ' Channel ids are fixed, one per enabled channel, because each can appear at
                    ' most once. Their status follows the group's active flag.
                    Dim chOk As String = If(grpActive, "ok", "dis")
                    If useEmail Then nodes.Add(New With {.id = "chE", .role = "channel", .kind = "Channel", .name = "Email", .meta = "notification", .status = chOk}) : edges.Add(New With {.from = "grp", .[to] = "chE", .status = chOk})
                    If useSMS Then nodes.Add(New With {.id = "chS", .role = "channel", .kind = "Channel", .name = "SMS", .meta = "notification", .status = chOk}) : edges.Add(New With {.from = "grp", .[to] = "chS", .status = chOk})
                    If useVoice Then nodes.Add(New With {.id = "chV", .role = "channel", .kind = "Channel", .name = "Voice", .meta = "notification", .status = chOk}) : edges.Add(New With {.from = "grp", .[to] = "chV", .status = chOk})
                    If useWebhook Then nodes.Add(New With {.id = "chW", .role = "channel", .kind = "Channel", .name = "Webhook", .meta = "Teams / Slack / HTTP", .status = chOk}) : edges.Add(New With {.from = "grp", .[to] = "chW", .status = chOk})
                End If

                ' Status tags the notification writes; a missing one is a red ghost.
                If isNotif AndAlso statusTagsN.Count > 0 Then
                    ' Each status tag gets a "w" node, drawn as a red Missing node when its path
                    ' does not resolve, whatever the group's state.
                    Dim writeExistence As HashSet(Of String) = BuildTagExistenceSet()
                    Dim wIdx As Integer = 0
                    For Each sg As String() In statusTagsN
                        Dim wID As String = "w" & wIdx
                        wIdx += 1
                        ' sg(0) holds the path and sg(1) holds the label recorded when the list
                        ' was built.
                        Dim tgtConnection As String = NormalizeTagRef(sg(0))
                        Dim tagPath As String = TagPathOf(tgtConnection)
                        If TagRefResolves(tgtConnection, writeExistence) Then
                            nodes.Add(New With {.id = wID, .role = "channel", .kind = "Writes", .name = tagPath, .meta = sg(1), .status = "ok", .route = "/tags?item=" & tagPath})
                            edges.Add(New With {.from = "grp", .[to] = wID, .status = If(grpActive, "ok", "dis")})
                        Else
                            nodes.Add(New With {.id = wID, .role = "channel", .kind = "Missing", .name = tagPath, .meta = "writes """ & sg(1) & """ — no such tag", .status = "crit"})
                            edges.Add(New With {.from = "grp", .[to] = wID, .status = "crit"})
                        End If
                    Next
                End If

                ' Configuration references that the group reads ("in" entries).
                Try
                    ' Only "in" entries are kept, so the helper draws just the tags the group
                    ' reads. A fresh existence set is built for the call.
                    Dim confRefsN As List(Of String()) = Nothing
                    If isNotif Then
                        Dim nta As ClassAlarmNotification = OASAlarmNotification.AlarmNotifications.GetNotification(item)
                        If nta IsNot Nothing Then confRefsN = nta.GetConfigTagReferences()
                    Else
                        Dim dbA As ClassAlarmDB = OASAlarmLog.AlarmDBs.GetDB(item)
                        If dbA IsNot Nothing Then confRefsN = dbA.GetConfigTagReferences()
                    End If
                    If confRefsN IsNot Nothing Then
                        Dim inLimN As New List(Of String())
                        For Each rN As String() In confRefsN
                            If rN IsNot Nothing AndAlso rN.Length >= 3 AndAlso String.Equals(rN(0), "in", StringComparison.Ordinal) Then inLimN.Add(rN)
                        Next
                        Dim cfgIdx As Integer = 0
                        AddGroupConfigRefNodes(nodes, edges, "grp", grpActive, inLimN, BuildTagExistenceSet(), cfgIdx)
                    End If
                Catch
                End Try

            ElseIf String.Equals(itemType, "Recipes", StringComparison.OrdinalIgnoreCase) Then
                ' ---- A recipe: the tags its value formulas write, plus its
                '      configuration references read ("in") and written.
                Dim rec As ClassRecipe = OASRecipes.Recipes.GetRecipe(item)
                ' A missing recipe returns 404 before the recipe node is drawn.
                If rec Is Nothing Then
                    Return New global.Microsoft.AspNetCore.Mvc.NotFoundObjectResult(New With {.message = "Not found: " & item})
                End If
                Dim recActive As Boolean = rec.RecipeActive
                nodes.Add(New With {.id = "rec", .role = "source", .kind = "Recipe", .name = item, .meta = If(recActive, "writes tags", "disabled"), .status = If(recActive, "ok", "dis"), .self = True, .route = "/recipes?item=" & item})

                ' recTagId maps written tag paths to node ids for ConnectDestinations. recSeen
                ' drops repeated references, and tagIdxR both numbers the nodes and enforces the
                ' 60 cap.
                Dim recExistence As HashSet(Of String) = BuildTagExistenceSet()
                Dim recTagId As New Dictionary(Of String, String)(StringComparer.Ordinal)
                Dim recSeen As New HashSet(Of String)(StringComparer.Ordinal)
                Dim tagIdxR As Integer = 0
                ' Tag path -> the field that references it.
                Dim fieldOf As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Try
                    If rec.DBFields IsNot Nothing Then
                        ' When a tag appears in several fields, the first field keeps the label.
                        ' Empty or unnormalisable references are skipped.
                        For Each fDB As ClassDBField In rec.DBFields
                            If fDB Is Nothing OrElse fDB.Tags Is Nothing Then Continue For
                            For Each ft As String In fDB.Tags
                                If String.IsNullOrEmpty(ft) Then Continue For
                                Dim nft = NormalizeTagRef(ft)
                                If nft = "" OrElse fieldOf.ContainsKey(nft) Then Continue For
                                fieldOf(nft) = fDB.DBFieldName
                            Next
                        Next
                    End If
                Catch
                End Try

                Dim refsColl As String() = rec.GetReferencedTags()
                If refsColl IsNot Nothing Then
                    For Each inL As String In refsColl
                        Dim k = NormalizeTagRef(inL)
                        ' De-duplication runs before the cap, so repeated references do not use up
                        ' the 60 slots.
                        If k = "" OrElse recSeen.Add(k) = False Then Continue For
                        If tagIdxR >= 60 Then
                            hidden = True
                            Exit For
                        End If
                        Dim recT As String = "t" & tagIdxR
                        tagIdxR += 1
                        Dim toP As String = TagPathOf(k)
                        Dim bundleName As String = ""
                        fieldOf.TryGetValue(k, bundleName)
                        ' Unresolved tags are drawn as ghosts and left out of recTagId, so nothing
                        ' is connected downstream of them.
                        If TagRefResolves(k, recExistence) = False Then
                            nodes.Add(New With {.id = recT, .role = "ghost", .kind = "Missing", .name = toP, .meta = "no such tag", .status = "crit"})
                            edges.Add(New With {.from = "rec", .[to] = recT, .status = "crit", .field = bundleName})
                        Else
                            Dim sPar As ClassParameter = OASTags.GetTag_Parameter_ByFullTagPath(toP & ".Value", False, True)
                            recTagId(toP) = recT
                            nodes.Add(New With {.id = recT, .role = "tag", .kind = If(sPar IsNot Nothing, sPar.DataType.ToString(), "Tag"), .name = toP, .meta = "", .status = "ok", .route = "/tags?item=" & toP})
                            edges.Add(New With {.from = "rec", .[to] = recT, .status = If(recActive, "ok", "dis"), .field = bundleName})
                        End If
                    Next
                End If

                Try
                    Dim cfgIdx As Integer = 0
                    ' ci and co ids share cfgIdx. "in" references feed the recipe, and every other
                    ' direction is drawn as a tag the recipe writes.
                    For Each cfgRef As String() In rec.GetConfigTagReferences()
                        If cfgRef IsNot Nothing AndAlso cfgRef.Length >= 3 Then
                            Dim cfgPath As String = TagPathOf(NormalizeTagRef(If(cfgRef(2), "").Trim()))
                            If cfgPath <> "" Then
                                ' The reference is normalised again to test existence. The path
                                ' above is only used for display and routing.
                                Dim cfgResolves As Boolean = TagRefResolves(NormalizeTagRef(If(cfgRef(2), "").Trim()), recExistence)
                                If String.Equals(cfgRef(0), "in", StringComparison.Ordinal) Then
                                    Dim ciId As String = "ci" & cfgIdx
                                    cfgIdx += 1
                                    If cfgResolves Then
                                        nodes.Add(New With {.id = ciId, .role = "source", .kind = "Tag", .name = cfgPath, .meta = cfgRef(1), .status = "ok", .route = "/tags?item=" & cfgPath})
                                        edges.Add(New With {.from = ciId, .[to] = "rec", .status = If(recActive, "ok", "dis"), .field = cfgRef(1)})
                                    Else
                                        nodes.Add(New With {.id = ciId, .role = "ghost", .kind = "Missing", .name = cfgPath, .meta = cfgRef(1) & " — no such tag", .status = "crit"})
                                        edges.Add(New With {.from = ciId, .[to] = "rec", .status = "crit", .field = cfgRef(1)})
                                    End If
                                Else
                                    Dim coId As String = "co" & cfgIdx
                                    cfgIdx += 1
                                    If cfgResolves Then
                                        ' A path already mapped keeps its first node id for
                                        ' downstream links. A second co node is still drawn for
                                        ' the same tag.
                                        If Not recTagId.ContainsKey(cfgPath) Then
                                            recTagId(cfgPath) = coId
                                        End If
                                        nodes.Add(New With {.id = coId, .role = "tag", .kind = "Tag", .name = cfgPath, .meta = "recipe writes: " & cfgRef(1), .status = "ok", .route = "/tags?item=" & cfgPath})
                                        edges.Add(New With {.from = "rec", .[to] = coId, .status = If(recActive, "ok", "dis"), .field = cfgRef(1)})
                                    Else
                                        nodes.Add(New With {.id = coId, .role = "ghost", .kind = "Missing", .name = cfgPath, .meta = "writes " & cfgRef(1) & " — no such tag", .status = "crit"})
                                        edges.Add(New With {.from = "rec", .[to] = coId, .status = "crit", .field = cfgRef(1)})
                                    End If
                                End If
                            End If
                        End If
                    Next
                Catch
                End Try

                ' Runs last so that both formula-written and config-written tags are in the map
                ' before downstream links are added.
                ConnectDestinations(nodes, edges, recTagId)
            End If
        Catch exD As Exception
        End Try

        ' Always answers 200 once the checks and lookups have passed, even after an exception
        ' inside a branch. lastAccess carries selfStatus, which only the Tags branch fills.
        Return New global.Microsoft.AspNetCore.Mvc.OkObjectResult(New With {.root = item, .type = itemType, .truncated = hidden, .nodes = nodes, .edges = edges, .issues = errors, .lastAccess = selfStatus})
    End Function

End Class
End Namespace
