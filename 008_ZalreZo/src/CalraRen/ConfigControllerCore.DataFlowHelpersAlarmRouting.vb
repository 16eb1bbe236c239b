Imports System.IO
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
Partial Public Class ConfigControllerCore

    ''' <summary>
    ''' Builds the set of every tag path in the live m_Tags tree, together with
    ''' each of its dotted prefixes, so that segment-level references resolve.
    ''' </summary>
    Private Shared Function BuildTagExistenceSet() As HashSet(Of String)
        ' Ordinal, so tag paths are matched case-sensitively, unlike the case-insensitive alarm
        ' group sets below.
        Dim s As New HashSet(Of String)(StringComparer.Ordinal)
        ' Keys are enumerated while holding the m_Tags lock. The returned set is a snapshot that
        ' later tag changes do not affect.
        SyncLock FENREVELTags.m_Tags
            For Each k As String In FENREVELTags.m_Tags.Keys
                s.Add(k)
                Dim idx As Integer = k.IndexOf("."c)
                ' Each dotted prefix is added. "PLC.ABLogix.X" yields "PLC", "PLC.ABLogix" and the
                ' full path. A key starting with "." has IndexOf = 0, so none of its prefixes are
                ' added.
                While idx > 0
                    s.Add(k.Substring(0, idx))
                    idx = k.IndexOf("."c, idx + 1)
                End While
            Next
        End SyncLock
        Return s
    End Function

    ''' <summary>
    ''' The set of device/protocol tokens a Data Route's first input segment can
    ''' take. A tag path's source (segment 2, e.g. "PLC.ABLogix.X") or a Client
    ''' UDI's kind type is one of these.
    ''' </summary>
    Private Shared Function DriverSourceTokenSet() As HashSet(Of String)
        ' A new set is built on every call and compared case-insensitively, so "modbus" matches
        ' "Modbus".
        Return New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "Modbus", "ABLogix", "ABClassic", "ABSmart", "Siemens", "MQTT", "OPCUA",
            "OPCItem", "SparkplugB", "Kafka", "AzureIoT", "AWSIoTGateway", "CANBus",
            "OPTO", "DNP", "Beckhoff", "MTConnect", "GPIO", "Database", "SNMP",
            "oBIX", "UDI"}
    End Function

    ''' <summary>
    ''' Derives a driver's node status + meta string from
    ''' FENREVELDrivers.m_DriverInterfacesRuntimeAll.
    ''' GetUIStatus returns disabled | connecting | ok | error | simulating.
    ''' A driver without a runtime defaults to running/"ok".
    ''' </summary>
    Private Shared Sub DriverFlowStatus(ByVal drvName As String, ByRef status As String, ByRef meta As String)
        ' These defaults stand when the driver has no runtime or the lookup throws. "simulating"
        ' changes only meta and leaves status "ok".
        status = "ok"
        meta = "running"
        Try
            Dim drvRuntime As ClassDriverInterfaceRuntime = FENREVELDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime(drvName)
            If drvRuntime IsNot Nothing Then
                Select Case drvRuntime.GetUIStatus()
                    Case "disabled"
                        status = "dis"
                        meta = "disabled"
                    Case "error"
                        status = "crit"
                        meta = "communication error"
                    Case "connecting"
                        status = "warn"
                        meta = "connecting"
                    Case "simulating"
                        meta = "simulating"
                End Select
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A null or empty filter gives an empty set, which callers pass on as "every group qualifies".
    ''' Blank entries are dropped so they never act as a group name.
    ''' </summary>
    Private Shared Function AlarmGroupSet(ByVal filter() As String) As HashSet(Of String)
        Dim res As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If filter IsNot Nothing Then
            For Each g As String In filter
                If Not String.IsNullOrEmpty(g) Then res.Add(g)
            Next
        End If
        Return res
    End Function

    ''' <summary>
    ''' Adds a Data Log group or Data Route's tag-reference child spokes for one
    ''' tag: each group-lane reference renders as a downstream "destination" child
    ''' fed by the tag, each write-lane reference as an upstream "source" child
    ''' whose output updates the tag. refs rows are {"in"|"out", kindTag, fullRef}.
    ''' </summary>
    Private Shared Sub AddTagConfigRefNodes(ByVal nodes As List(Of Object), ByVal edges As List(Of Object),
            ByVal item As String, ByVal gname As String, ByVal kind As String, ByVal route As String,
            ByVal active As Boolean, ByVal refs As List(Of String()), ByRef seq As Integer)
        If refs Is Nothing Then Exit Sub
        Dim destDests As New List(Of String), srcDests As New List(Of String)
        For Each r As String() In refs
            If r Is Nothing OrElse r.Length < 3 Then Continue For
            ' A null reference is treated as "". Only references whose tag path equals item
            ' exactly (ordinal) are kept.
            If Not String.Equals(TagPathOf(NormalizeTagRef(If(r(2), "").Trim())), item, StringComparison.Ordinal) Then Continue For
            ' Any lane other than exactly "out" is treated as a destination, including unexpected
            ' values.
            If String.Equals(r(0), "out", StringComparison.Ordinal) Then srcDests.Add(r(1)) Else destDests.Add(r(1))
        Next
        Dim statusKey As String = If(active, "ok", "dis")
        If destDests.Count > 0 Then
            ' seq is shared ByRef across calls so "cg"/"cs" ids stay unique in one graph. Each
            ' call adds at most one destination node and one source node.
            Dim cgId As String = "cg" & seq : seq += 1
            nodes.Add(New With {.id = cgId, .role = "destination", .kind = kind,
                                .name = gname, .meta = String.Join(", ", destDests), .status = statusKey, .route = route})
            edges.Add(New With {.[from] = "tag", .[to] = cgId, .status = statusKey})
        End If
        If srcDests.Count > 0 Then
            Dim csId As String = "cs" & seq : seq += 1
            nodes.Add(New With {.id = csId, .role = "source", .kind = kind,
                                .name = gname, .meta = "writes: " & String.Join(", ", srcDests), .status = statusKey, .route = route})
            edges.Add(New With {.[from] = csId, .[to] = "tag", .status = statusKey})
        End If
    End Sub

    ''' <summary>
    ''' Adds a Data Log group or Data Route's tag-reference child spokes, converging
    ''' on the group node. Each group-lane reference is an "in" member tag linked
    ''' into the group; each write-lane reference gets a separate "out" channel out
    ''' of the group. refs rows are {"in"|"out", kindTag, fullRef}.
    ''' </summary>
    Private Shared Sub AddGroupConfigRefNodes(ByVal nodes As List(Of Object), ByVal edges As List(Of Object),
            ByVal grpId As String, ByVal active As Boolean, ByVal refs As List(Of String()),
            ByVal existing As HashSet(Of String), ByRef seq As Integer)
        If refs Is Nothing Then Exit Sub
        Dim statusKey As String = If(active, "ok", "dis")
        For Each r As String() In refs
            If r Is Nothing OrElse r.Length < 3 Then Continue For
            Dim refFull As String = NormalizeTagRef(If(r(2), "").Trim())
            Dim path As String = TagPathOf(refFull)
            ' References with no tag path are skipped without consuming a seq number.
            If path = "" Then Continue For
            Dim resolves As Boolean = TagRefResolves(refFull, existing)
            ' The test is the reverse of AddTagConfigRefNodes: only exactly "in" is a member, and
            ' every other lane becomes an out channel.
            If String.Equals(r(0), "in", StringComparison.Ordinal) Then
                Dim memId As String = "gi" & seq : seq += 1
                If resolves Then
                    nodes.Add(New With {.id = memId, .role = "tag", .kind = "Tag", .name = path,
                                        .meta = "config: " & r(1), .status = "ok", .route = "/tags?item=" & path})
                    edges.Add(New With {.[from] = memId, .[to] = grpId, .status = statusKey, .field = r(1)})
                Else
                    ' An unresolved member is drawn as a ghost with no route and is "crit" even
                    ' when the group is inactive.
                    nodes.Add(New With {.id = memId, .role = "ghost", .kind = "Missing", .name = path,
                                        .meta = r(1) & " — no such tag", .status = "crit"})
                    edges.Add(New With {.[from] = memId, .[to] = grpId, .status = "crit", .field = r(1)})
                End If
            Else
                Dim outId As String = "go" & seq : seq += 1
                If resolves Then
                    nodes.Add(New With {.id = outId, .role = "channel", .kind = "Writes", .name = path,
                                        .meta = r(1), .status = statusKey, .route = "/tags?item=" & path})
                    edges.Add(New With {.[from] = grpId, .[to] = outId, .status = statusKey, .field = r(1)})
                Else
                    nodes.Add(New With {.id = outId, .role = "channel", .kind = "Missing", .name = path,
                                        .meta = "writes " & r(1) & " — no such tag", .status = "crit"})
                    edges.Add(New With {.[from] = grpId, .[to] = outId, .status = "crit", .field = r(1)})
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' For a tag and the enabled limit flags, returns the set of alarm groups that
    ''' have this tag enabled. When logsAll is true every group counts; the bucket
    ''' is "(ungrouped)" when the tag's AlarmGroup is blank. Otherwise results are
    ''' intersected with the configured group set. The priority band is respected
    ''' unless it is open (both 0). AlarmGroup and priority are read from
    ''' GetTag_Parameter_ByFullTagPath.
    ''' </summary>
    Private Shared Function TagAlarmInflowGroups(ByVal tagPath As String, ByVal inc() As Boolean,
        ByVal grpSet As HashSet(Of String), ByVal logsAll As Boolean, ByVal minP As Integer, ByVal maxP As Integer) As HashSet(Of String)
        ' The order must match inc indices and the Include* arrays built in GetAlarmRouting: HiHi,
        ' Hi, Lo, LoLo, Dig, ROC.
        Dim names = {"HighHighAlarmLimit", "HighAlarmLimit", "LowAlarmLimit", "LowLowAlarmLimit", "DigitalAlarmLimit", "ROCAlarmLimit"}
        ' Only 0/0 is open. 0/10 is a real band admitting priorities 0 to 10 inclusive.
        Dim prioOpen As Boolean = (minP = 0 AndAlso maxP = 0)   ' open band = never narrows
        Dim acc As New HashSet(Of String)(StringComparer.Ordinal)
        For i As Integer = 0 To names.Length - 1
            ' A shorter inc array leaves the remaining limits unchecked.
            If i >= inc.Length OrElse Not inc(i) Then Continue For
            ' A failure reading one limit skips only that limit.
            Try
                ' Read the parameter directly by tag path so that priority and
                ' AlarmGroup come straight from the live tag config.
                Dim p As ClassParameter = FENREVELTags.GetTag_Parameter_ByFullTagPath(tagPath & "." & names(i), False, False)
                If p Is Nothing OrElse Not p.AlarmEnable Then Continue For
                If Not prioOpen Then
                    Dim pr As Integer = p.AlarmPriority
                    If pr < minP OrElse pr > maxP Then Continue For
                End If
                Dim g As String = If(p.AlarmGroup, "").Trim()
                If logsAll Then
                    acc.Add(If(g = "", "(ungrouped)", g))
                ElseIf g <> "" AndAlso grpSet.Contains(g) Then
                    acc.Add(g)
                End If
            Catch
            End Try
        Next
        Return acc
    End Function

    Private Shared Function TagAlarmInflow(ByVal tagPath As String, ByVal inc() As Boolean,
        ByVal grpSet As HashSet(Of String), ByVal logsAll As Boolean, ByVal minP As Integer, ByVal maxP As Integer) As String
        Dim acc = TagAlarmInflowGroups(tagPath, inc, grpSet, logsAll, minP, maxP)
        ' An empty string means no enabled limit reaches any group. The join follows set
        ' enumeration, not limit order.
        If acc.Count = 0 Then Return ""
        Return String.Join(", ", acc)
    End Function

    ''' <summary>
    ''' Whether a logger's limit on-flag (matched by index) admits the supplied
    ''' group name/priority. The flag must be on and the priority inside
    ''' [minP,maxP] (open band when both are 0). When logsAll, any group
    ''' qualifies; otherwise the group must be in the configured group set.
    ''' </summary>
    Private Shared Function LimitMatchesDest(ByVal i As Integer, ByVal g As String, ByVal p As Integer,
        ByVal incl() As Boolean, ByVal gset As HashSet(Of String), ByVal logsAll As Boolean, ByVal minP As Integer, ByVal maxP As Integer) As Boolean
        ' Keep this rule in step with TagAlarmInflowGroups, which applies the same flag, band and
        ' group tests.
        If i < 0 OrElse i >= incl.Length OrElse Not incl(i) Then Return False
        If Not (minP = 0 AndAlso maxP = 0) Then
            If p < minP OrElse p > maxP Then Return False
        End If
        If logsAll Then Return True
        Return g <> "" AndAlso gset.Contains(g)
    End Function

    Public Shared Function GetAlarmRouting(ByVal session As WebRESTSession, ByVal item As String) As IActionResult
        ' VB string "=" treats Nothing as "", so a null username is also rejected.
        If session.Username = "" Then Return New UnauthorizedResult()
        If String.IsNullOrEmpty(item) Then Return New BadRequestObjectResult(New With {.message = "item is required"})

        ' Verify the tag exists.
        Dim tp As ClassParameter = FENREVELTags.GetTag_Parameter_ByFullTagPath(item & ".Value", False, True)
        If tp Is Nothing Then Return New NotFoundObjectResult(New With {.message = "Tag not found: " & item})

        Dim limitNames = {"HighHighAlarmLimit", "HighAlarmLimit", "LowAlarmLimit", "LowLowAlarmLimit", "DigitalAlarmLimit", "ROCAlarmLimit"}
        Dim limitLabels = {"HiHi", "Hi", "Lo", "LoLo", "Dig", "ROC"}

        ' The tag's per-limit configuration (enable / group / priority / live value),
        ' read once by full path.
        Dim cur(5) As Boolean
        Dim cus(5) As Boolean
        Dim cuu(5) As Integer
        Dim cut(5) As String
        Dim tvd(5) As String
        Dim cuv(5) As List(Of Object)
        For i As Integer = 0 To 5
            ' Every slot gets a list and "" defaults first, so a missing or failing limit leaves
            ' usable empty entries.
            cuv(i) = New List(Of Object)
            cut(i) = "" : tvd(i) = ""
            Try
                Dim tliP As ClassParameter = FENREVELTags.GetTag_Parameter_ByFullTagPath(item & "." & limitNames(i), False, False)
                If tliP Is Nothing Then Continue For
                cur(i) = True
                cus(i) = tliP.AlarmEnable
                cut(i) = If(tliP.AlarmGroup, "").Trim()
                cuu(i) = tliP.AlarmPriority
                ' A Value whose ToString throws blanks only the trip text and keeps the other
                ' fields already read.
                Try : tvd(i) = If(tliP.Value Is Nothing, "", tliP.Value.ToString()) : Catch : End Try
            Catch
            End Try
        Next

        ' Adds a destination for a limit, coloured "ok" when the destination's
        ' group selection and priority band admit the tag limit, else "crit".
        Dim cuw As Action(Of Integer, String, String, Boolean, Boolean(), HashSet(Of String), Boolean, Integer, Integer, String) =
                  Sub(i As Integer, kind As String, dname As String, en As Boolean,
                      incl() As Boolean, gset As HashSet(Of String), logsAll As Boolean, minP As Integer, maxP As Integer, href As String)
                          ' A destination that does not take this limit adds nothing. One that
                          ' takes it is always listed, as "crit" when the group or band rejects
                          ' the tag.
                          If i < 0 OrElse i >= incl.Length OrElse Not incl(i) Then Return
                          Dim g As String = cut(i), p As Integer = cuu(i)
                          Dim ok As Boolean = LimitMatchesDest(i, g, p, incl, gset, logsAll, minP, maxP)
                          ' active needs both the destination running and the tag limit enabled.
                          cuv(i).Add(New With {.kind = kind, .name = dname, .status = If(ok, "ok", "crit"), .active = en AndAlso cus(i), .href = href})
                      End Sub

        ' Alarm Log databases and Alarm Notifications.
        Try
            Dim dbs = FENREVELAlarmLog.AlarmDBs.GetDBNames()
            If dbs IsNot Nothing Then
                For Each d As String In dbs
                    Dim edb As ClassAlarmDB = FENREVELAlarmLog.AlarmDBs.GetDB(d)
                    If Not edb Is Nothing Then
                        Dim dl(5) As Boolean
                        dl(0) = edb.IncludeHighHighAlarm : dl(1) = edb.IncludeHighAlarm : dl(2) = edb.IncludeLowAlarm
                        dl(3) = edb.IncludeLowLowAlarm : dl(4) = edb.IncludeDigitalAlarm : dl(5) = edb.IncludeROCAlarm
                        Dim dset = AlarmGroupSet(edb.AlarmGroups)
                        ' An empty configured group set makes logsAll true: no group filter means
                        ' every group qualifies.
                        For li As Integer = 0 To 5 : cuw.Invoke(li, "Alarm Log", d, edb.LoggingActive, dl, dset, dset.Count = 0, edb.MinPriority, edb.MaxPriority, "/alarmlogging?item=" & d) : Next
                    End If
                Next
            End If
        Catch
        End Try
        Try
            Dim ens = FENREVELAlarmNotification.AlarmNotifications.GetNotificationNames()
            If ens IsNot Nothing Then
                For Each n As String In ens
                    Dim edn As ClassAlarmNotification = FENREVELAlarmNotification.AlarmNotifications.GetNotification(n)
                    If Not edn Is Nothing Then
                        Dim nl(5) As Boolean
                        nl(0) = edn.IncludeHighHighAlarm : nl(1) = edn.IncludeHighAlarm : nl(2) = edn.IncludeLowAlarm
                        nl(3) = edn.IncludeLowLowAlarm : nl(4) = edn.IncludeDigitalAlarm : nl(5) = edn.IncludeROCAlarm
                        Dim nset = AlarmGroupSet(edn.AlarmGroups)
                        For li As Integer = 0 To 5 : cuw.Invoke(li, "Alarm Notify", n, edn.NotificationActive, nl, nset, nset.Count = 0, edn.MinPriority, edn.MaxPriority, "/alarmnotification?item=" & n) : Next
                    End If
                Next
            End If
        Catch
        End Try
        ' A&E OPC servers: each server produces the limit tones of its alarm type.
        ' A static alarm group name, when set, is the group set the tag is
        ' matched against; otherwise every group qualifies.
        Try
            Dim aeInfo = FENREVELNetwork.SecureGetOPCSystemsObject(session.Username, session.CryptPassword, "GetOPCAEServerNames", 1)
            Dim aeNames As String() = Nothing
            ' The call reply must be {"Success", String()}. Anything else leaves aeNames Nothing
            ' and lists no A&E servers.
            If aeInfo IsNot Nothing AndAlso aeInfo.Length >= 2 AndAlso CStr(aeInfo(0)) = "Success" Then aeNames = TryCast(aeInfo(1), String())
            If aeNames IsNot Nothing Then
                For Each aeName As String In aeNames
                    Dim aes As ClassAEOPCServer = Nothing
                    ' The lookup key is upper-cased, while aeName keeps its original case for
                    ' display and the link.
                    Dim aen As String = If(aeName, "").ToUpper()
                    If ModuleCommon.AEOPCServers.ContainsKey(aen) Then aes = TryCast(ModuleCommon.AEOPCServers(aen), ClassAEOPCServer)
                    If aes Is Nothing Then Continue For
                    ' Which limit tones this server produces.
                    Dim sinkIncl() As Boolean
                    Select Case aes.AlarmType
                        Case ClassAEOPCServer.AlarmTypes.OPC
                            sinkIncl = {True, True, True, True, False, False}
                        Case ClassAEOPCServer.AlarmTypes.Digital
                            sinkIncl = {False, False, False, False, True, False}
                        Case ClassAEOPCServer.AlarmTypes.[ROC]
                            sinkIncl = {False, False, False, False, False, True}
                        ' Alarm types other than OPC, Digital and ROC produce no limit tones, so
                        ' the server is left out.
                        Case Else
                            Continue For
                    End Select
                    ' Only the Static group source names its group.
                    Dim sinkMatches As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    If aes.AlarmGroupSource = ClassAEOPCServer.AlarmGroupSources.StaticName AndAlso
                       Not String.IsNullOrWhiteSpace(aes.AlarmGroupStaticName) Then
                        sinkMatches.Add(aes.AlarmGroupStaticName)
                    End If
                    ' A&E servers have no priority band, so 0/0 passes as the open band.
                    For li As Integer = 0 To 5 : cuw.Invoke(li, "A&E OPC", aeName, aes.IsConnected, sinkIncl, sinkMatches, sinkMatches.Count = 0, 0, 0, "/aeopcservers?item=" & aeName) : Next
                Next
            End If
        Catch
        End Try

        Dim cm As New List(Of Object)
        For i As Integer = 0 To 5
            ' A limit that exists but is disabled, ungrouped and priority 0 is left out as
            ' unconfigured.
            If cur(i) AndAlso (cus(i) OrElse cut(i) <> "" OrElse cuu(i) <> 0) Then
                cm.Add(New With {.limit = limitLabels(i), .enabled = cus(i), .group = cut(i), .priority = cuu(i), .trip = tvd(i), .matched = cuv(i)})
            End If
        Next
        Return New OkObjectResult(New With {.tag = item, .limits = cm})
    End Function

    ''' <summary>
    ''' Maps a node reference to a tag tree node path: first the exact path is
    ''' matched, then the path with its last segment pruned. Returns "" when
    ''' nothing matches.
    ''' </summary>
    Private Shared Function FindTagNode(ByVal tagNode As Dictionary(Of String, String), ByVal baseRef As String) As String
        ' tagNode maps tag path to node id. The path is returned, and callers index tagNode with
        ' it.
        If baseRef = "" Then Return ""
        If tagNode.ContainsKey(baseRef) Then Return baseRef
        Dim lastDot As Integer = baseRef.LastIndexOf("."c)
        ' Only one level is pruned. "A.B.C" tries "A.B.C" then "A.B", never "A". A leading-dot
        ' reference is not pruned.
        If lastDot > 0 AndAlso tagNode.ContainsKey(baseRef.Substring(0, lastDot)) Then
            Return baseRef.Substring(0, lastDot)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Adds downstream data-log groups and routes plus edges from resolved tag nodes.
    ''' </summary>
    Private Shared Sub ConnectDestinations(ByVal nodes As List(Of Object), ByVal edges As List(Of Object),
                                           ByVal tagNode As Dictionary(Of String, String))
        ' Data logs: one destination node per group, tag -> group.
        Dim dlId As New Dictionary(Of String, String)(StringComparer.Ordinal)
        ' A failure here keeps the nodes and edges already added and moves on to data routes.
        Try
            Dim dnames = FENREVELDataLog.DBs.GetDBNames()
            If dnames IsNot Nothing Then
                For Each dn As String In dnames
                    Dim gd As ClassDB = FENREVELDataLog.DBs.GetDB(dn)
                    If gd IsNot Nothing Then
                        Dim did As String = Nothing
                        For Each rt As String In gd.GetReferencedTags()
                            Dim tid As String = FindTagNode(tagNode, NormalizeTagRef(rt))
                            If tid = "" Then Continue For
                            ' A group node is created only when its first reference resolves, so
                            ' groups with no visible tag do not appear.
                            If did Is Nothing Then
                                ' dlId.Count numbers data logs and routes in one sequence. The
                                ' "dl"/"dr" prefix keeps the two kinds apart.
                                did = "dl" & dlId.Count : dlId(dn) = did
                                nodes.Add(New With {.id = did, .role = "destination", .kind = "Data Log", .name = dn, .meta = If(gd.LoggingActive, "logging group", "disabled"), .status = If(gd.LoggingActive, "ok", "dis"), .route = "/datalogging?item=" & dn})
                            End If
                            edges.Add(New With {.[from] = tagNode(tid), .[to] = did, .status = If(gd.LoggingActive, "ok", "dis")})
                        Next
                    End If
                Next
            End If
        Catch
        End Try
        ' Data routes: each route references its source and destination tags.
        Try
            Dim rnames = FENREVELDataRoute.DataRoutes.GetDataRouteNames()
            If rnames IsNot Nothing Then
                For Each rn As String In rnames
                    Dim dr As ClassDataRoute = FENREVELDataRoute.DataRoutes.GetDataRoute(rn)
                    If dr IsNot Nothing Then
                        Dim rid As String = Nothing
                        For Each rt As String In dr.GetReferencedTags()
                            Dim tid As String = FindTagNode(tagNode, NormalizeTagRef(rt))
                            If tid = "" Then Continue For
                            If rid Is Nothing Then
                                rid = "dr" & dlId.Count : dlId(ChrW(0) & rn) = rid
                                nodes.Add(New With {.id = rid, .role = "destination", .kind = "Data Route", .name = rn, .meta = "data route", .status = If(dr.RouteActive, "ok", "dis"), .route = "/dataroute?item=" & rn})
                            End If
                            edges.Add(New With {.[from] = tagNode(tid), .[to] = rid, .status = If(dr.RouteActive, "ok", "dis")})
                        Next
                    End If
                Next
            End If
        Catch
        End Try
    End Sub

    ''' <summary>Classic Levenshtein distance between two strings.</summary>
    Private Shared Function LevDist(ByVal a As String, ByVal b As String) As Integer
        If a Is Nothing Then a = ""
        If b Is Nothing Then b = ""
        ' Two-row dynamic programming: O(m*n) time and O(n) memory. The character comparison is
        ' case-sensitive. For example, "kitten"/"sitting" gives 3.
        Dim m As Integer = a.Length, n As Integer = b.Length
        If m = 0 Then Return n
        If n = 0 Then Return m
        Dim prev(n) As Integer, curr(n) As Integer
        For j As Integer = 0 To n : prev(j) = j : Next
        For i As Integer = 1 To m
            curr(0) = i
            For j As Integer = 1 To n
                Dim cost As Integer = If(a(i - 1) = b(j - 1), 0, 1)
                curr(j) = Math.Min(Math.Min(curr(j - 1) + 1, prev(j) + 1), prev(j - 1) + cost)
            Next
            ' Both rows hold n+1 entries, so the whole row is copied.
            Array.Copy(curr, prev, n + 1)
        Next
        Return prev(n)
    End Function

    ''' <summary>
    ''' Resolves a config-file reference. Names without a path separator are
    ''' treated as logical names under the config-files root; names with an
    ''' embedded path are returned unchanged.
    ''' </summary>
    Private Shared Function ResolveConfigFilePath(ByVal fileName As String) As String
        ' Null or whitespace is returned as given, not combined.
        If String.IsNullOrWhiteSpace(fileName) Then Return fileName
        ' A bare name such as "alarms.xml" is placed under configFilesDir. Any "\" or "/" makes
        ' the value pass through unchanged.
        If fileName.IndexOf("\"c) < 0 AndAlso fileName.IndexOf("/"c) < 0 Then
            Return Path.Combine(FENREVELSystem.configFilesDir, fileName)
        End If
        Return fileName
    End Function

End Class
End Namespace
