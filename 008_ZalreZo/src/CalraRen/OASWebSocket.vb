' Serves one WebSocket connection for a session token. A receive loop parses JSON text messages of
' the form {event, data} and turns them into start/stop commands for tag lists, alarm lists, trend
' lists, status and shelves subscriptions. Tag and trend data are pushed from event handlers on
' ClassClientTags and ClassOASTrend. Alarm, status and shelves data are pushed from
' System.Threading timers whose callbacks look up the session again on every tick. All outgoing
' messages go through Send, which wraps the payload and allows only one write at a time. CleanUp
' sets the shared deadSocket flag, so callbacks that fire after teardown stop their own
' subscription instead of sending.
Imports System.Net.WebSockets
Imports System.Threading
Imports System.Text
Imports ZalreZo.CalraRen.Messages
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CalraRen

    ''' <summary>
    ''' The constructor stores only the token, so the owner must assign sock before Receive, Send or
    ''' CloseAsync run. Each of those dereferences sock without checking it.
    ''' </summary>
    Friend Class OASWebSocket
        ''' <summary>
        ''' Every command and every callback looks up the session again through this token.
        ''' UsageLedger records are also keyed on it.
        ''' </summary>
        Friend token As String
        Friend sock As WebSocket

        ''' <summary>
        ''' Maps a trend list id to its ClassOASTrend, which is cast back on use. The dictionary is
        ''' also the lock object for its own contents.
        ''' </summary>
        Private colTrends As New Dictionary(Of String, Object)
        ''' <summary>
        ''' CleanUp sets this flag and the shown code never clears it. tagHandler, trendHandler and
        ''' the three timer callbacks check it first and tear down instead of sending.
        ''' </summary>
        Friend deadSocket As Boolean = False

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Friend tlids As List(Of String)

        ''' <summary>
        ''' A single collector, created lazily by the first taglistStart, serves every tag list on
        ''' this socket. cctGUID makes its name unique and keys its entry in
        ''' OASWebComm.WSEngineClientTags.
        ''' </summary>
        Private cct As ClassClientTags
        Private cctGUID As String

        ''' <summary>
        ''' A WebSocket allows only one send in flight at a time. Timer callbacks and value/trend
        ''' events arrive on different threads and all reach SendInternal, so writes are serialized
        ''' with this one-slot semaphore.
        ''' </summary>
        Private ReadOnly m_SendLock As New SemaphoreSlim(1, 1)

        ''' <summary>
        ''' Maps an alarm list id to the Timer that polls it. The dictionary doubles as the lock for
        ''' timer creation and disposal.
        ''' </summary>
        Private alarmTimers As New Dictionary(Of String, Object)
        Private statusTimer As Timer                      ' periodic push for driver-status / datalog-status
        Private ReadOnly m_StatusLock As New Object       ' guards statusTimer access
        Private m_LastDriverStatusJson As String = Nothing   ' change detector for driver-status
        Private m_LastDatalogStatusJson As String = Nothing  ' change detector for datalog-status

        Private shelvesTimer As Timer                     ' periodic push for shelves
        Private ReadOnly m_ShelvesLock As New Object       ' guards shelvesTimer access
        Private m_LastShelvesJson As String = Nothing      ' change detector for shelves
        Private m_LastShelvesEpoch As Integer = -1         ' suppression epoch we last pushed at
        Private m_LastReapUtc As DateTime = DateTime.MinValue ' throttles the expired-shelf sweep
        Private Const ShelvesReapMs As Integer = 5000      ' sweep interval for auto-resume shelves

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Public Sub New(_token As String)
            token = _token
            tlids = New List(Of String)
        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Function genWSMessage(evt As String, Optional data As JToken = Nothing) As JToken
            ' Builds {"event": evt, "data": data}; Json.NET accepts the unquoted property names in
            ' the template. When data is omitted the field stays null, which lets the Boolean Send
            ' overload fill it in afterwards. For example, ("tag-data", [a, b]) becomes
            ' {"event":"tag-data","data":[a,b]}.
            Dim msg As JToken = JToken.Parse("{event:null, data:null}")
            msg("event") = evt
            If data IsNot Nothing Then
                msg("data") = data
            End If
            Return msg
        End Function

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Shared Sub LogWSMsg(msg As String)
            ' Messages are written to the transaction log only while REST API transaction logging
            ' is switched on. Otherwise every LogWSMsg call does nothing.
            If OASLogs.m_LogTransactionsRESTAPI Then
                LogTransaction("WS:" & vbCrLf & msg)
            End If
        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Function ReceiveData(buffer As Byte(), len As Integer) As JToken
            ' Decodes the first len bytes as UTF-8 JSON and dispatches on the "event" property. It
            ' returns Nothing when there is no event or no session. If a handler throws after
            ' parsing, the error is logged and the parsed message is still returned to Receive,
            ' which logs it.
            Dim jData As JToken = Nothing

            Try
                jData = JToken.Parse(Encoding.UTF8.GetString(buffer, 0, len))
                If jData Is Nothing OrElse jData("event") Is Nothing Then
                    Return Nothing
                End If

                Dim evt = CStr(jData("event"))
                Dim data As JToken = jData("data")
                ' Commands need a Web-type session for this token, while the callbacks below look
                ' up the REST type. When no Web session exists, the command is logged and dropped.
                Dim session = WebRESTSession.GetSession(token, WebRESTSessionType.Web, False, False)
                If session Is Nothing Then
                    LogWSMsg("ReceiveData IGNORED - no session for token")
                    Return Nothing
                End If

                LogWSMsg("ReceiveData COMMAND" & vbCrLf & evt)
                Select Case evt
                    Case "screen-taglist-start"
                        ' The implicit JToken-to-String conversion yields Nothing for a missing
                        ' property. If the "data" object itself is absent, indexing it throws, and
                        ' the outer Catch logs the error.
                        Dim taglistId As String = data("taglist")
                        Me.taglistStart(session, taglistId)
                    ' Any id in the stop message is ignored. taglistStop is called without one, so
                    ' every tag list this socket started is removed.
                    Case "screen-taglist-stop"
                        Me.taglistStop(session)

                    Case "screen-alarmlist-start"
                        Dim alarmlistId As String = data("alarmlist")
                        Me.alarmlistStart(session, alarmlistId)
                    Case "screen-alarmlist-stop"
                        Dim alarmlistId As String = data("alarmlist")
                        Me.alarmlistStop(session, alarmlistId)

                    Case "screen-trendlist-start"
                        Dim trendlistId As String = data("trendlist")
                        Me.trendlistStart(session, trendlistId)
                    Case "screen-trendlist-stop"
                        Dim trendlistId As String = data("trendlist")
                        Me.trendlistStop(session, trendlistId)

                    Case "screen-status-start"
                        ' Status and shelves each run one timer per socket, so their start and
                        ' stop commands take no id.
                        Me.statusStart(session)
                    Case "screen-status-stop"
                        Me.statusStop()

                    Case "screen-shelves-start"
                        Me.shelvesStart(session)
                    Case "screen-shelves-stop"
                        Me.shelvesStop()

                    Case Else
                        LogWSMsg("ReceiveData UNKNOWN COMMAND" & vbCrLf & evt)
                End Select

            Catch ex As Exception
                LogWSMsg("WebSocket ReceiveData ERROR" & vbCrLf & ex.Message() & vbCrLf & ex.StackTrace)
            End Try

            Return jData
        End Function

        '----------------------------------------------------------------------------------------------------------------------------------------------

        Private Function DeadSession(session As WebRESTSession) As Boolean
            ' A session counts as dead when it is missing, stale or not valid. Each callback uses
            ' this to stop or skip a tick rather than read data for a dead session.
            If session Is Nothing Then
                Return True
            End If
            If session.Stale Then
                Return True
            End If
            If Not session.Valid Then
                Return True
            End If
            Return False
        End Function

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Sub shutdownTags()
            ' CleanUp and tagHandler call this after taglistStop. Setting cct to Nothing means the
            ' next taglistStart builds a new collector under a new GUID. Failures while removing
            ' the cache entry are swallowed.
            If cct IsNot Nothing Then
                cct.RuntimeActive = False
                ' Drop the shared cache entry so a future taglist-start rebuilds rather than
                ' reattaches to stale ClassClientTags.
                Try
                    If Not String.IsNullOrEmpty(cctGUID) Then
                        Dim removed As ClassClientTags = Nothing
                        OASWebComm.WSEngineClientTags.TryRemove(cctGUID, removed)
                    End If
                Catch
                End Try
                cct = Nothing
            End If
        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Sub shutdownTrends()
            ' Every trend is switched off and the map is emptied under its lock. In CleanUp this
            ' runs after trendlistStopAll, so it only catches entries that were added in the
            ' meantime or left behind by a failed stop.
            SyncLock colTrends
                For Each t As ClassOASTrend In colTrends.Values
                    t.Runtime = False
                Next
                colTrends.Clear()
            End SyncLock
        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Sub shutdownAlarms()
            ' Disposes every alarm timer and empties the map. Unlike alarmlistStop, it does not
            ' remove the alarm lists from the session. A callback already running can still finish
            ' after Dispose, and it then sees deadSocket.
            SyncLock alarmTimers
                For Each t As Timer In alarmTimers.Values
                    t.Dispose()
                Next
                alarmTimers.Clear()
            End SyncLock
        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Friend Sub CleanUp()
            ' deadSocket is set first so that any callback firing during teardown shuts itself
            ' down instead of sending. alarmlistStopAll must run before shutdownAlarms, because
            ' alarmlistStop removes a session alarm list only while its timer is still in
            ' alarmTimers. With no session, only the local shutdown steps take effect. Exceptions
            ' are swallowed, and the Finally always detaches this socket from the session if one
            ' was found.
            LogWSMsg("Cleanup")
            deadSocket = True
            Dim session = WebRESTSession.GetSession(token, WebRESTSessionType.REST, False, False)
            Try
                taglistStop(session)
                shutdownTags()
                alarmlistStopAll(session)
                trendlistStopAll(session)
                shutdownTrends()
                shutdownAlarms()
                statusStop()
                shelvesStop()
            Catch ex As Exception

            Finally
                session?.RemoveWebSocket(Me)
            End Try
        End Sub

        '----------------------------------------------------------------------------------------------------------------------
        Private Function ToTagArray(tl As Messages.TagList) As String()
            ' Copies each tag's path in list order. A Nothing list gives a zero-length array.
            Dim tagArray As New List(Of String)
            If tl IsNot Nothing Then
                For Each t In tl.tags
                    tagArray.Add(t.path)
                Next
            End If
            Return tagArray.ToArray
        End Function

        '----------------------------------------------------------------------------------------------------------------------
        Private Sub taglistStart(session As WebRESTSession, tlid As String)
            ' This is called only from ReceiveData, which has already rejected a missing session.
            ' That guarantees the SyncLock on session.TagListsLock below has an object to lock.
            If session IsNot Nothing Then
                If session.TagLists IsNot Nothing Then
                    LogWSMsg($"taglistStart COUNT: {session.TagLists.Count}, User: {session.Username}, tlid: {tlid}")
                End If
            End If
            UsageLedger.RecordSessionTransport(token, SessionTransport.WebSocket)
            UsageLedger.RecordSubscription(token, SubscriptionKind.TagData)
            SyncLock session.TagListsLock
                ' The first start creates the collector and hooks ValuesChanged to tagHandler. The
                ' collector is published in the shared WSEngineClientTags cache only when the
                ' session's AppId is "oas-uiengine"; shutdownTags removes it again by cctGUID.
                If cct Is Nothing Then
                    cctGUID = Guid.NewGuid().ToString()
                    cct = New ClassClientTags("UIEngine" & cctGUID)
                    cct.UserName = session.Username
                    cct.EncrPassword = session.CryptPWforLocal
                    AddHandler cct.ValuesChanged, AddressOf tagHandler
                    ' Register the UIEngine-owned collector (server UI only).
                    If session IsNot Nothing AndAlso session.AppId = "oas-uiengine" Then
                        OASWebComm.WSEngineClientTags(cctGUID) = cct
                    End If
                End If
                ' The id is recorded even when the session holds no tag list under it. A later
                ' stop-all therefore still asks the session to remove that id.
                tlids.Add(tlid)
                cct.RuntimeActive = True

                Dim obj As Object = Nothing
                ' TagLists stores Object values. TryCast skips anything that is not a
                ' Messages.TagList. An empty list adds no tags but still counts as started.
                session.TagLists.TryGetValue(tlid, obj)
                Dim tl = TryCast(obj, Messages.TagList)
                If tl IsNot Nothing Then
                    If tl.tags.Count > 0 Then
                        Dim taglist As String() = ToTagArray(tl)
                        cct.AddRefreshTags(taglist, False, "UIEngine" & cctGUID, tlid)
                    End If
                End If
            End SyncLock

        End Sub

        '----------------------------------------------------------------------------------------------------------------------
        Private Sub taglistStop(session As WebRESTSession, Optional tlid As String = Nothing)
            ' With an id, only that list is removed, and only if the session holds a TagList under
            ' it. Without an id, every recorded id is removed and tlids is cleared. A Nothing
            ' session removes nothing and leaves tlids as it was.
            If session IsNot Nothing Then
                SyncLock session.TagListsLock
                    If tlid IsNot Nothing Then
                        Dim obj As Object = Nothing
                        session.TagLists.TryGetValue(tlid, obj)
                        Dim tl = TryCast(obj, Messages.TagList)
                        If tl IsNot Nothing Then
                            session.RemoveTagList(tlid)
                        End If
                    Else
                        For Each t In tlids
                            session.RemoveTagList(t)
                        Next
                        tlids.Clear()
                    End If
                End SyncLock
            End If
            If session IsNot Nothing Then
                If session.TagLists IsNot Nothing Then
                    LogWSMsg($"taglistStop COUNT: {session.TagLists.Count}")
                End If
            End If
        End Sub


        '----------------------------------------------------------------------------------------------------------------------------------------------

        '----------------------------------------------------------------------------------------------------------------------
        Private Sub alarmlistStart(session As WebRESTSession, id As String)
            ' A blank id is ignored. Restarting an id that is already running replaces its timer
            ' instead of adding a second one.
            If Not String.IsNullOrWhiteSpace(id) Then
                UsageLedger.RecordSessionTransport(token, SessionTransport.WebSocket)
                UsageLedger.RecordSubscription(token, SubscriptionKind.Alarms)
                SyncLock alarmTimers
                    ' SyncLock is reentrant, so the nested lock in removeAlarmTimer is allowed. Any
                    ' existing timer for this id is disposed first because Dictionary.Add throws
                    ' on a duplicate key.
                    removeAlarmTimer(id)
                    ' The timer first fires one second after start and then every 100 ms,
                    ' receiving the id as its state. System.Threading.Timer does not wait for the
                    ' previous callback, and handleAlarmTimer is an Async Sub, so ticks can
                    ' overlap while a send is slow.
                    Dim period As Integer = 100
                    Dim alarmTimer As New Timer(AddressOf handleAlarmTimer, id, 1000, period)

                    alarmTimers.Add(id, alarmTimer)
                End SyncLock
            End If
        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Sub removeAlarmTimer(id As Object)
            ' The id is typed Object because the timer state passed to handleAlarmTimer arrives as
            ' Object and is handed straight back here. Removing a missing key does nothing.
            SyncLock alarmTimers
                If alarmTimers.ContainsKey(id) Then
                    DirectCast(alarmTimers(id), Timer).Dispose()
                End If
                alarmTimers.Remove(id)
            End SyncLock
        End Sub

        '----------------------------------------------------------------------------------------------------------------------
        Private Sub alarmlistStop(session As WebRESTSession, id As String)
            ' The session's alarm list is removed only if this socket had a timer for the id.
            ' Stopping an id that was never started here leaves the session untouched. Errors are
            ' swallowed.
            Try
                Dim stop_timer As Boolean = False
                SyncLock alarmTimers
                    stop_timer = alarmTimers.ContainsKey(id)
                    If stop_timer Then
                        removeAlarmTimer(id)
                    End If
                End SyncLock
                If stop_timer AndAlso session IsNot Nothing Then
                    session.RemoveAlarmList(id)
                End If
            Catch ex As Exception

            End Try

        End Sub

        '----------------------------------------------------------------------------------------------------------------------
        Private Sub alarmlistStopAll(session As WebRESTSession)
            ' Keys are copied under the lock because alarmlistStop removes entries from
            ' alarmTimers while this loop runs. With a Nothing session, nothing is stopped and the
            ' timers are left for shutdownAlarms.
            If session IsNot Nothing Then
                Dim keys As List(Of String)
                SyncLock alarmTimers
                    keys = New List(Of String)(alarmTimers.Keys)
                End SyncLock
                For Each key In keys
                    alarmlistStop(session, key)
                Next
            End If
        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------------
        ' Status push — streams subsystem health (driver-status) and datalogger state
        ' (datalog-status) to the client as they evolve. Mirrors the alarm/trend timer push
        ' pattern above: a Timer owns the cadence, each callback diffs against the last-sent
        ' JSON and only pushes when something actually changed.

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Sub statusStart(session As WebRESTSession)
            ' statusStop runs inside the same reentrant lock, so a repeated start replaces the
            ' timer. Clearing both detectors makes the client receive the full state again. The
            ' first tick comes after 500 ms, and later ticks every 1500 ms.
            If session Is Nothing Then
                Return
            End If
            ' The client opened the Status screen: a live status subscription.
            UsageLedger.RecordSessionTransport(token, SessionTransport.WebSocket)
            SyncLock m_StatusLock
                statusStop()
                ' Force the first callback to push the current state.
                m_LastDriverStatusJson = Nothing
                m_LastDatalogStatusJson = Nothing
                statusTimer = New Timer(AddressOf handleStatusTimer, Nothing, 500, 1500)
            End SyncLock
        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Sub statusStop()
            ' Calling this when no timer exists does nothing. The lock keeps a concurrent start
            ' from having its new timer disposed halfway through replacement.
            SyncLock m_StatusLock
                If statusTimer IsNot Nothing Then
                    statusTimer.Dispose()
                    statusTimer = Nothing
                End If
            End SyncLock
        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------------
        ' Shelves push — streams the server's shelf list to the client as it changes.
        ' A Timer owns pacing and a bounded expired-shelf sweep, and each callback diffs
        ' the built snapshot against the last-sent JSON, pushing only on a real change.

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Sub shelvesStart(session As WebRESTSession)
            ' The epoch is reset to -1, the last JSON to Nothing, and the last sweep to
            ' DateTime.MinValue. This makes the first tick, 400 ms after start, sweep, build and
            ' push. Later ticks come every 1500 ms.
            If session Is Nothing Then
                Return
            End If
            ' The client opened the Shelves screen: a live shelves subscription.
            UsageLedger.RecordSessionTransport(token, SessionTransport.WebSocket)
            SyncLock m_ShelvesLock
                shelvesStop()
                ' Force the first callback to push (and the first expired-shelf sweep).
                m_LastShelvesJson = Nothing
                m_LastShelvesEpoch = -1
                m_LastReapUtc = DateTime.MinValue
                shelvesTimer = New Timer(AddressOf handleShelvesTimer, Nothing, 400, 1500)
            End SyncLock
        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Sub shelvesStop()
            SyncLock m_ShelvesLock
                If shelvesTimer IsNot Nothing Then
                    shelvesTimer.Dispose()
                    shelvesTimer = Nothing
                End If
            End SyncLock
        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Sub trendlistStart(session As WebRESTSession, id As String)
            ' Locks are taken in the order session.TrendListsLock, then colTrends. An existing
            ' ClassOASTrend for the id is reused, so a repeated start reconfigures it without
            ' adding a second TrendDataEvent handler.
            If Not String.IsNullOrWhiteSpace(id) AndAlso session IsNot Nothing Then
                UsageLedger.RecordSessionTransport(token, SessionTransport.WebSocket)
                UsageLedger.RecordSubscription(token, SubscriptionKind.Trends)
                SyncLock session.TrendListsLock
                    SyncLock colTrends
                        Dim trend As ClassOASTrend
                        If colTrends.ContainsKey(id) Then
                            trend = colTrends(id)
                        Else
                            trend = New ClassOASTrend(id, session.Username, session.CryptPWforLocal)
                            AddHandler trend.TrendDataEvent, AddressOf trendHandler
                            colTrends.Add(id, trend)
                        End If

                        Dim trendlist As TrendList = Nothing

                        ' If the session holds no trend list under this id, the trend object is
                        ' kept in colTrends but is neither configured nor started.
                        If session.TrendLists.TryGetValue(id, trendlist) Then
                            trend.ChartRates.SampleRate = trendlist.samplerate
                            trend.ChartRates.TimeFrame = trendlist.timeframe

                            ' The array is sized to the tag count. For example, three tags give
                            ' indices 0 to 2, and zero tags give an empty Pens array.
                            Dim pens(trendlist.tags.Count - 1) As Pen
                            Dim i As Integer = 0

                            For Each t In trendlist.tags
                                Dim p As New Pen(t.tag)
                                If Not String.IsNullOrWhiteSpace(t.historytag) Then
                                    p.HistoryTag = t.historytag
                                End If
                                If Not String.IsNullOrWhiteSpace(t.historyprocess) Then
                                    ' Only avg, min, max and lastsample are recognized. Any other
                                    ' text leaves the pen's default statistic processing in place.
                                    Select Case t.historyprocess
                                        Case "avg"
                                            p.HistoryStatProcessing = Pen.TypeOfStatProcessTypes.Avg
                                        Case "min"
                                            p.HistoryStatProcessing = Pen.TypeOfStatProcessTypes.Min
                                        Case "max"
                                            p.HistoryStatProcessing = Pen.TypeOfStatProcessTypes.Max
                                        Case "lastsample"
                                            p.HistoryStatProcessing = Pen.TypeOfStatProcessTypes.LastSample
                                    End Select
                                End If

                                pens(i) = p
                                i += 1
                            Next

                            trend.Pens = pens

                            ' In history mode, firsttime and lasttime are milliseconds after
                            ' dt1970, and both must be positive for a range to be selected. For
                            ' example, 60000 selects one minute after dt1970. The times are
                            ' converted to local time when TimeStampIsUTC is off. Otherwise the
                            ' trend runs live.
                            If trendlist.history Then
                                If trendlist.firsttime > 0 AndAlso trendlist.lasttime > 0 Then
                                    Dim dt1970 As Date = OASTime.dt1970
                                    Dim dt1 As Date = dt1970.AddMilliseconds(trendlist.firsttime)
                                    Dim dt2 As Date = dt1970.AddMilliseconds(trendlist.lasttime)
                                    If Not TimeStampIsUTC Then
                                        dt1 = dt1.ToLocalTime()
                                        dt2 = dt2.ToLocalTime()
                                    End If

                                    trend.HistorySelect(dt1, dt2)
                                End If
                            Else
                                trend.Runtime = True
                            End If
                        End If

                    End SyncLock
                End SyncLock
            End If
        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Sub trendlistStop(session As WebRESTSession, id As String)
            ' The trend is switched off before it is removed from the map. RemoveTrendList runs
            ' whether or not this socket owned the id. A Nothing session throws there, and that
            ' error is swallowed after the local entry is already gone.
            Try
                SyncLock colTrends
                    If colTrends.ContainsKey(id) Then
                        DirectCast(colTrends(id), ClassOASTrend).Runtime = False
                        colTrends.Remove(id)
                    End If
                End SyncLock
                session.RemoveTrendList(id)

            Catch ex As Exception

            End Try

        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Sub trendlistStopAll(session As WebRESTSession)
            ' Keys are snapshotted under the lock because trendlistStop removes entries from
            ' colTrends while this loop runs.
            If session IsNot Nothing Then
                Dim keys As List(Of String)
                SyncLock colTrends
                    keys = New List(Of String)(colTrends.Keys)
                End SyncLock
                For Each key In keys
                    trendlistStop(session, key)
                Next
            End If
        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Public Async Function Send(evt As String, data As JToken) As Task
            Dim msg As JToken = genWSMessage(evt, data)
            Await SendInternal(msg)
        End Function

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Public Async Function Send(evt As String, data As Boolean) As Task
            ' genWSMessage accepts only a JToken, so the Boolean payload is assigned after the
            ' envelope is built. For example, ShutDown(True) sends {"event":"logout","data":true}.
            Dim msg As JToken = genWSMessage(evt)
            msg("data") = data
            Await SendInternal(msg)
        End Function

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Async Function SendInternal(data As JToken) As Task
            Await SendInternal(data.ToString())
        End Function

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Async Function SendInternal(data As String) As Task
            ' The semaphore is taken before the state check and released in the Finally, so no
            ' outcome can leave it held. A message on a socket that is not Open is logged and
            ' dropped. Send errors are logged and never reach callers.
            Await m_SendLock.WaitAsync()
            Try
                If sock.State = WebSocketState.Open Then
                    Dim buff As Byte() = Encoding.UTF8.GetBytes(data)
                    Dim segment As New ArraySegment(Of Byte)(buff)
                    LogWSMsg("SendInternal" & vbCrLf & data)
                    Await sock.SendAsync(segment, WebSocketMessageType.Text, True, CancellationToken.None)
                Else
                    LogWSMsg("SendInternal UNKNOWN EXCEPTION" & vbCrLf & data)
                End If

            Catch ex As Exception
                LogWSMsg("SendInternal ERROR" & vbCrLf & ex.Message() & vbCrLf & ex.StackTrace)

            Finally
                m_SendLock.Release()
            End Try
        End Function

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Public Async Function ShutDown(Optional logout As Boolean = False) As Task
            ' The logout message is sent before CleanUp so it goes out while the socket is still
            ' open. Any error in the sequence is swallowed, and the output is still closed after
            ' cleanup.
            Try
                If logout Then
                    Await Me.Send("logout", True)
                End If
                CleanUp()
                Await CloseAsync()
            Catch ex As Exception

            End Try
        End Function

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Public Async Function CloseAsync() As Task
            Try
                ' CloseOutputAsync sends the close frame without waiting for the peer's reply. A
                ' failure here is only logged.
                Await sock.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "kthxbai", CancellationToken.None)
            Catch ex As Exception
                LogWSMsg("CloseAsync ERROR" & vbCrLf & ex.Message() & vbCrLf & ex.StackTrace)
            End Try
        End Function

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Public Async Function Receive() As Task
            Try
                ' Each read is parsed on its own, so a command must fit within the 4096-byte
                ' server buffer in a single read. ToArray copies the whole segment, but only the
                ' first wsr.Count bytes are decoded.
                Dim buff As ArraySegment(Of Byte) = WebSocket.CreateServerBuffer(4096)
                Dim wsr As WebSocketReceiveResult = Await sock.ReceiveAsync(buff, CancellationToken.None)
                ' The loop ends when the peer sends a close status. That, or any exception, leads
                ' to ShutDown, which runs CleanUp and closes the output side.
                While wsr IsNot Nothing AndAlso Not wsr.CloseStatus.HasValue
                    If wsr.MessageType = WebSocketMessageType.Text AndAlso wsr.Count > 0 Then
                        Dim jData As JToken = ReceiveData(buff.ToArray(), wsr.Count)

                        Dim tok As String = ""
                        If jData IsNot Nothing Then
                            tok = jData.ToString()
                            LogWSMsg("Receive" & vbCrLf & tok)
                        Else
                            LogWSMsg("Receive EMPTY MESSAGE")
                        End If
                    Else
                        LogWSMsg("Receive NON TEXT MESSAGE")
                    End If
                    wsr = Await sock.ReceiveAsync(buff, CancellationToken.None)
                End While
                ShutDown()
            Catch ex As Exception
                LogWSMsg("WebSocket Receive ERROR" & vbCrLf & ex.Message() & vbCrLf & ex.StackTrace)
                ShutDown()
            End Try
        End Function

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Async Sub tagHandler(values() As Object, ctx As String)
            ' A collector event arriving after teardown stops all tag lists, drops the collector
            ' and detaches from the session, without sending anything.
            Try
                Dim session As WebRESTSession = WebRESTSession.GetSession(token, WebRESTSessionType.REST, False, False)

                If Me.deadSocket Then
                    Me.taglistStop(session, Nothing)
                    shutdownTags()
                    If session IsNot Nothing Then
                        session.RemoveWebSocket(Me)
                    End If
                Else

                    If DeadSession(session) Then
                        Return
                    End If

                    Dim tv As New Dictionary(Of String, Object)

                    ' The values array is read in groups of five: path at i, value at i+1, quality
                    ' at i+2 and timestamp at i+3; the fifth slot is not read. For example, ten
                    ' entries yield two tags, starting at i = 0 and i = 5.
                    Dim valueCount As Integer = values.Length

                    Dim vals = New JArray

                    For i As Integer = 0 To values.Length - 1 Step 5
                        Dim vq As JToken = JToken.Parse("{}")
                        Dim tag As String = values(i)
                        Dim quality As Boolean = False
                        vq("path") = tag
                        ' A missing quality, or one that cannot be converted to Boolean, counts as
                        ' bad. Bad quality sends null for both value and timestamp.
                        If values(i + 2) IsNot Nothing Then
                            Try
                                quality = CBool(values(i + 2))
                            Catch ex As Exception
                                quality = False
                            End Try
                        End If
                        vq("quality") = quality
                        vq("value") = Nothing
                        vq("timestamp") = Nothing

                        If quality Then
                            Dim tt As Object = values(i + 3)
                            If tt IsNot Nothing Then
                                vq("timestamp") = JToken.FromObject(tt)
                            End If

                            Dim vv As Object = values(i + 1)
                            If vv IsNot Nothing Then
                                vq("value") = JToken.FromObject(vv)
                            End If
                        End If

                        ' When the same path appears twice in one batch, the later group replaces
                        ' the earlier one, so the client gets one entry per path.
                        If tv.ContainsKey(tag) Then
                            tv(tag) = vq
                        Else
                            tv.Add(tag, vq)
                        End If
                    Next

                    Dim key As String
                    For Each key In tv.Keys
                        vals.Add(tv(key))
                    Next

                    Await Me.Send("tag-data", vals)

                    Return
                End If

            Catch ex As Exception
                LogWSMsg("WebSocket tagHandler ERROR" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            End Try
        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Async Sub handleAlarmTimer(id As Object)
            ' The state is the alarm list id given when the timer was created. A dead session
            ' disposes only this list's timer. Every tick reads the full alarm list again.
            Try
                If Me.deadSocket Then
                    shutdownAlarms()
                Else
                    Dim session As WebRESTSession = WebRESTSession.GetSession(token, WebRESTSessionType.REST, False, False)
                    If DeadSession(session) Then
                        removeAlarmTimer(id)
                        Return
                    End If

                    Dim al As AlarmData = AlarmListControllerCore.GetAlarmList(session, CStr(id))
                    Dim ja As JObject = JObject.Parse("{}")
                    ja("id") = al.id
                    ja("alarms") = JArray.Parse("[]")
                    ja("history") = al.history
                    ja("historystart") = al.starthistorydate
                    ja("historyend") = al.endhistorydate
                    ' Each alarm is serialized with JsonConvert and parsed back, so the array
                    ' holds JObjects that follow the same serializer settings as the REST output.
                    ' An empty result sends nothing on that tick.
                    For Each a In al.data
                        Dim alarmJson As String = JsonConvert.SerializeObject(a)
                        DirectCast(ja("alarms"), JArray).Add(JObject.Parse(alarmJson))
                    Next
                    If ja("alarms").Count > 0 Then
                        Await Me.Send("alarm-data", ja)
                    End If
                End If

            Catch ex As Exception
                LogWSMsg("WebSocket handleAlarmTimer ERROR" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            End Try
        End Sub

        '----------------------------------------------------------------------------------------------------------------------
        Private Async Sub handleStatusTimer(state As Object)
            ' Driver status and datalogger status sit in separate Try blocks, so a failure in one
            ' still lets the other be pushed on the same tick.
            Try
                If Me.deadSocket Then
                    statusStop()
                    Return
                End If

                Dim session As WebRESTSession = WebRESTSession.GetSession(token, WebRESTSessionType.REST, False, False)
                If DeadSession(session) Then
                    statusStop()
                    Return
                End If

                ' Driver (subsystem) status.
                Try
                    Dim drvList = ConfigControllerCore.GetDriverStatusList(session)
                    If drvList IsNot Nothing Then
                        Dim drvJson As String = JsonConvert.SerializeObject(drvList)
                        ' The detector is updated before Send, and Send never throws. A send that
                        ' fails is therefore not repeated until the serialized status changes
                        ' again.
                        If drvJson <> m_LastDriverStatusJson Then
                            m_LastDriverStatusJson = drvJson
                            Await Me.Send("driver-status", JArray.Parse(drvJson))
                        End If
                    End If
                Catch ex As Exception
                    LogWSMsg("WebSocket handleStatusTimer driver ERROR" & vbCrLf & ex.Message)
                End Try

                ' Datalogger state.
                Try
                    Dim logList = ConfigControllerCore.GetDataLoggingStatusList(session)
                    If logList IsNot Nothing Then
                        Dim logJson As String = JsonConvert.SerializeObject(logList)
                        If logJson <> m_LastDatalogStatusJson Then
                            m_LastDatalogStatusJson = logJson
                            Await Me.Send("datalog-status", JArray.Parse(logJson))
                        End If
                    End If
                Catch ex As Exception
                    LogWSMsg("WebSocket handleStatusTimer datalog ERROR" & vbCrLf & ex.Message)
                End Try

            Catch ex As Exception
                LogWSMsg("WebSocket handleStatusTimer ERROR" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            End Try
        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Async Sub handleShelvesTimer(state As Object)
            ' A dead socket or dead session stops the timer, so no more sweeps or snapshots run
            ' for this socket.
            Try
                If Me.deadSocket Then
                    Me.shelvesStop()
                    Return
                End If

                Dim session As WebRESTSession = WebRESTSession.GetSession(token, WebRESTSessionType.REST, False, False)
                If DeadSession(session) Then
                    Me.shelvesStop()
                    Return
                End If

                ' Bounded expired-shelf sweep, throttled to once per ShelvesReapMs.
                If (DateTime.UtcNow - m_LastReapUtc).TotalMilliseconds >= ShelvesReapMs Then
                    m_LastReapUtc = DateTime.UtcNow
                    Try
                        AlarmAnalyticsControllerCore.ReapExpiredShelves(session)
                    Catch ex As Exception
                        LogWSMsg("WebSocket handleShelvesTimer reap ERROR" & vbCrLf & ex.Message)
                    End Try
                End If

                ' Cheap epoch gate: skip the snapshot build when the suppression epoch has not
                ' changed. Starting at -1 forces the first build.
                Dim epoch As Integer = AlarmAnalyticsControllerCore.SuppressionEpoch()
                ' The epoch is stored before the build. A build that throws is therefore not
                ' retried until the epoch moves again.
                If epoch = m_LastShelvesEpoch Then
                    Return
                End If
                m_LastShelvesEpoch = epoch

                ' Diff on the serialized JSON so an unchanged state never re-pushes.
                Try
                    Dim snap = AlarmAnalyticsControllerCore.BuildShelvesSnapshot()
                    Dim shelvesJson As String = JsonConvert.SerializeObject(snap)
                    If shelvesJson <> m_LastShelvesJson Then
                        m_LastShelvesJson = shelvesJson
                        Await Me.Send("shelves", JObject.Parse(shelvesJson))
                    End If
                Catch ex As Exception
                    LogWSMsg("WebSocket handleShelvesTimer build ERROR" & vbCrLf & ex.Message)
                End Try

            Catch ex As Exception
                LogWSMsg("WebSocket handleShelvesTimer ERROR" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            End Try
        End Sub

        '----------------------------------------------------------------------------------------------------------------------------------------------
        Private Async Sub trendHandler(trendResults As ClassTrendValues, id As String)
            ' A trend event after teardown stops this trend list and clears every other trend
            ' before detaching from the session. A dead session only skips the event.
            Try
                Dim session As WebRESTSession = WebRESTSession.GetSession(token, WebRESTSessionType.REST, False, False)
                If Me.deadSocket Then
                    If session IsNot Nothing Then
                        Me.trendlistStop(session, id)
                    End If
                    shutdownTrends()
                    If session IsNot Nothing Then
                        session.RemoveWebSocket(Me)
                    End If
                    Return
                ElseIf DeadSession(session) Then
                    Return
                End If

                If session Is Nothing OrElse String.IsNullOrWhiteSpace(id) Then
                    Return
                End If

                Dim trendlist As TrendList = Nothing
                trendlist = session.GetTrendList(id)

                If trendlist IsNot Nothing Then

                    Dim tdata As New TrendData

                    tdata.id = trendlist.id

                    If trendlist.history Then
                        tdata.history = trendlist.history
                        tdata.firsttime = trendlist.firsttime
                        tdata.lasttime = trendlist.lasttime
                    End If

                    ' Any result message other than the two accepted ones is thrown into the outer
                    ' Catch, where it is logged and nothing is sent.
                    If trendResults.ResultMsg <> "Success" _
                            AndAlso trendResults.ResultMsg <> "History data not yet available." Then
                        Throw New ApplicationException(trendResults.ResultMsg)
                    End If

                    ' The range copied from the trend list above is replaced by the result's own
                    ' range. A negative time, such as -5, is sent as -1.
                    tdata.firsttime = trendResults.FirstTime
                    If tdata.firsttime < 0 Then tdata.firsttime = -1
                    tdata.lasttime = trendResults.LastTime
                    If tdata.lasttime < 0 Then tdata.lasttime = -1

                    tdata.data = If(trendResults.Data Is Nothing, Nothing, trendResults.Data)
                    ' The count is taken from MaxCount only when data exists. A count below one
                    ' clears both data and times, and sample times are attached only when the
                    ' trend list asks for them.
                    tdata.count = If(tdata.data Is Nothing, 0, trendResults.MaxCount)

                    If tdata.count < 1 Then
                        tdata.data = Nothing
                        tdata.datatimes = Nothing
                    Else
                        If trendlist.includetimes Then
                            tdata.datatimes = If(trendResults.DateTimes Is Nothing, Nothing, trendResults.DateTimes)
                        End If
                    End If

                    ' An empty result sends no message, so the client receives trend-data only
                    ' when there are samples.
                    If tdata Is Nothing OrElse tdata.count = 0 Then Return

                    Dim tjson As JToken = JToken.Parse(JsonConvert.SerializeObject(tdata))
                    Await Me.Send("trend-data", tjson)
                End If

            Catch ex As Exception
                LogWSMsg("WebSocket trendHandler ERROR" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            End Try
        End Sub

        ''' <summary>
        ''' Wraps an arbitrary payload under the event name "generic", using the same envelope and
        ''' send lock as the other overloads.
        ''' </summary>
        Public Async Function Send(data As JToken) As Task

            Await Me.Send("generic", data)

        End Function

    End Class

End Namespace
