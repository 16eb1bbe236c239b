' Runs periodic service housekeeping. It restarts the TCP, backup, REST, OPC UA, MQTT and oBIX
' services whose restart flags are set, and queues every trend point tag name when a chart refresh
' is requested. It then drains the client and trend refresh queues by calling each tag's
' registered refresh delegate. ProcessCheckChartPointsRefresh fills
' TagsToRefreshFromTrendHashTable, which ProcessTagsToRefresh later copies and clears. Shared
' tables are guarded by SyncLock on the table itself, and the m_LastIndex fields record how far
' each routine got.
Imports OASPluginInterface
Imports ZalreZo.ModuleRemoting
Imports ZalreZo.OASEnums
Imports UAL = NormeTra.UaBase

Module ModuleCommon_Services

    Friend Sub ProcessRemotingAndServiceStartups()
        ' Progress marker showing this routine was entered.
        m_LastIndexInProcessValuesMaster = 5

        'TCP Startup
        If OASNetwork.NeedTCPRestart Then
            ' The flag is cleared before the stop and start, so a request raised while the restart
            ' runs sets it again and is handled on a later call instead of being erased.
            OASNetwork.NeedTCPRestart = False
            OASNetwork.StopTCP()
            OASNetwork.StartTCP()
        End If

        'Backup Startup
        If OASNetwork.NeedBackupRestart Then
            OASNetwork.NeedBackupRestart = False
            OASNetwork.StopBackup()
            OASNetwork.StartBackup()
        End If

        'REST Startup
        If OASNetwork.NeedRESTWebRestart Then
            OASNetwork.NeedRESTWebRestart = False
            ' The REST restart runs on a thread-pool task so this routine does not wait for it;
            ' the flag is already cleared, so later calls will not queue it again.
            Task.Run(Sub() ZALTAREN.RestartRESTServer())
        End If

        'OPC UA Server
        If NeedsOPCUAServerRestart Then
            NeedsOPCUAServerRestart = False
            ' Only an existing server is replaced; with no server the flag is simply consumed and
            ' nothing is created here.
            If Not m_OPCUAServer Is Nothing Then
                m_OPCUAServer.StopServer()
                m_OPCUAServer = New ClassOPCUAServer
            End If
        End If

        'MQTT Server
        If NeedsMQTTBrokerRestart Then
            NeedsMQTTBrokerRestart = False
            If Not OASMQTT.m_Server Is Nothing Then
                OASMQTT.m_Server.StopMonitoring()
                OASMQTT.m_Server = New ClassMQTTServer
                ' The replacement broker instance must have monitoring started explicitly after
                ' construction.
                OASMQTT.m_Server.BeginStartDataMonitoring()
            End If
        End If

        'oBIX Server
        If oBIXServer.ObixServerHost.TakeRestartFlag() Then
            ' This flag is read through a call on ObixServerHost, and the restart runs on a
            ' background task like the REST one.
            Task.Run(Sub() oBIXServer.ObixServerHost.Restart())
        End If

    End Sub


    ''' <summary>
    ''' When NeedsChartPointsRefresh is set, fetches the trend point tag names and queues each name
    ''' not already present in TagsToRefreshFromTrendHashTable with a False value.
    ''' ProcessTagsToRefresh reads only the keys.
    ''' </summary>
    Friend Sub ProcessCheckChartPointsRefresh()
        'Check for Chart Point Refresh
        If NeedsChartPointsRefresh Then
            m_LastIndexInCheckChartPointsRefresh = 1
            ' Cleared before the work, so a failure is logged once rather than retried on every
            ' call.
            NeedsChartPointsRefresh = False

            Try
                Try
                    Dim lArrayOfPoints() As String

                    m_LastIndexInCheckChartPointsRefresh = 100
                    lArrayOfPoints = OASTags.BaseGroup.GetTrendPointTagNames("", "", True, False, True)
                    m_LastIndexInCheckChartPointsRefresh = 101

                    ' A Nothing or empty result leaves the queue unchanged.
                    If lArrayOfPoints Is Nothing = False Then
                        m_LastIndexInCheckChartPointsRefresh = 102
                        If lArrayOfPoints.GetLength(0) > 0 Then
                            m_LastIndexInCheckChartPointsRefresh = 103

                            SyncLock TagsToRefreshFromTrendHashTable
                                For lIndex = 0 To lArrayOfPoints.GetLength(0) - 1
                                    m_LastIndexInCheckChartPointsRefresh = 104
                                    ' The ContainsKey test keeps Add from being called for a name
                                    ' that is already queued.
                                    If TagsToRefreshFromTrendHashTable.ContainsKey(lArrayOfPoints(lIndex)) = False Then
                                        m_LastIndexInCheckChartPointsRefresh = 105
                                        TagsToRefreshFromTrendHashTable.Add(lArrayOfPoints(lIndex), False)
                                        m_LastIndexInCheckChartPointsRefresh = 106
                                    End If
                                Next
                            End SyncLock
                        End If
                    End If

                Catch ex As Exception
                    ' The inner handler catches fetch and queue errors; the outer one only sees
                    ' failures outside this block, such as in the logging itself.
                    If m_LogErrors Then OASLogs.LogError("ModuleCommon: ProcessCheckChartPointsRefresh: Exception: " & ex.Message)
                End Try
                m_LastIndexInCheckChartPointsRefresh = 19
                m_LastIndexInCheckChartPointsRefresh = 26
            Catch ex As Exception
                m_LastIndexInCheckChartPointsRefresh = 27
                If m_LogErrors Then
                    m_LastIndexInCheckChartPointsRefresh = 28
                    OASLogs.LogError("ModuleCommon: ProcessCheckChartPointsRefresh: Main Exception: " & ex.Message)
                End If
            End Try
            m_LastIndexInCheckChartPointsRefresh = 29
        End If
    End Sub

    ''' <summary>
    ''' Only in runtime, takes a snapshot of both refresh queues and clears them. It then passes the
    ''' trend names to AddTrendPoints and calls each tag's refresh delegate, first for client
    ''' requests and then for trend requests. The hashTableOfRefreshValues and AllPreviousClientTags
    ''' locks are held for the whole delegate loop.
    ''' </summary>
    Friend Sub ProcessTagsToRefresh()
        'The tags to refresh from clients are not live changing as tags are added

        Dim lTagsToRefresh() As String = Nothing
        Dim lTagsToRefreshTrends() As String = Nothing

        Dim lCount As Integer
        Dim lTrendCount As Integer

        If m_InRuntime Then
            'gets a copy of tags to be refreshed from clients, and then clears the list
            Try

                SyncLock TagsToRefreshFromClientsHashTable
                    lCount = TagsToRefreshFromClientsHashTable.Count

                    If lCount > 0 Then
                        'fill an array with hashtable entries
                        ReDim lTagsToRefresh(lCount - 1)
                        ' Keys are copied and the table cleared inside the lock, so no name is
                        ' lost between copy and clear; names queued afterwards wait for the next
                        ' call.
                        TagsToRefreshFromClientsHashTable.Keys.CopyTo(lTagsToRefresh, 0)
                        TagsToRefreshFromClientsHashTable.Clear()
                    End If
                End SyncLock

                SyncLock TagsToRefreshFromTrendHashTable
                    lTrendCount = TagsToRefreshFromTrendHashTable.Count
                    If lTrendCount > 0 Then
                        ReDim lTagsToRefreshTrends(lTrendCount - 1)
                        TagsToRefreshFromTrendHashTable.Keys.CopyTo(lTagsToRefreshTrends, 0)
                        TagsToRefreshFromTrendHashTable.Clear()
                    End If
                End SyncLock

                ' lTrendCount is an Integer used as a condition: any nonzero count passes, 0 skips
                ' the call.
                If lTrendCount Then
                    OASTrends.TrendDataForCharts.AddTrendPoints(lTagsToRefreshTrends)
                End If

                If lCount > 0 Or lTrendCount > 0 Then
                    Dim lParameters As New List(Of String)
                    Dim lNegParameters As New List(Of String)
                    Dim lTags As New List(Of String)
                    Dim lNegTags As New List(Of String)
                    Dim lTag As String
                    Dim lParameter As String = Nothing
                    Dim lIndex As Integer
                    Dim lCurrentCount As Integer

                    Dim lCurrentDelegate As DelegateRefreshValues

                    'First do FROM CLIENTS -- THEN DO FROM TRENDS!
                    Dim lSourceIndex As Integer = 0
                    SyncLock OASTags.hashTableOfRefreshValues
                        SyncLock AllPreviousClientTags
                            ' Pass 0 walks the client snapshot with lCount entries; pass 1 walks
                            ' the trend snapshot with lTrendCount entries. An empty snapshot gives
                            ' a loop from 0 to -1 that does not run.
                            For lSourceIndex = 0 To 1
                                If lSourceIndex = 0 Then 'clients
                                    lCurrentCount = lCount
                                Else 'trends
                                    lCurrentCount = lTrendCount
                                End If
                                For lIndex = 0 To lCurrentCount - 1
                                    Try

                                        If lSourceIndex = 0 Then
                                            lTag = lTagsToRefresh(lIndex)
                                        Else
                                            lTag = lTagsToRefreshTrends(lIndex)
                                        End If

                                        lTag = GetOriginalFromBitOrArrayName(lTag)
                                        Dim lTagStripped As String

                                        ' Client names are split into base tag and parameter;
                                        ' trend names are used whole.
                                        If lSourceIndex = 0 Then
                                            lTagStripped = GetFullTagNameWithoutParameter(lTag)
                                        Else
                                            lTagStripped = lTag
                                        End If

                                        If lSourceIndex = 0 Then
                                            ' lParameter is set only in the client pass; the trend
                                            ' pass keeps its last value but passes an empty string
                                            ' to the delegate instead.
                                            lParameter = GetParameterNameFromTag(lTag)

                                            Dim lHash As HashSet(Of String)

                                            ' AllPreviousClientTags maps each stripped tag name to
                                            ' the set of parameters clients have asked for. The
                                            ' set is created the first time a tag is seen, and an
                                            ' empty parameter is never added.
                                            If AllPreviousClientTags.ContainsKey(lTagStripped) Then
                                                lHash = CType(AllPreviousClientTags.Item(lTagStripped), HashSet(Of String))
                                            Else
                                                lHash = New HashSet(Of String)
                                                AllPreviousClientTags.Add(lTagStripped, lHash)
                                            End If

                                            If lParameter <> "" Then
                                                If lHash.Contains(lParameter) = False Then
                                                    lHash.Add(lParameter)
                                                End If
                                            End If
                                        End If

                                        ' Tags with no registered delegate are skipped; the ElseIf
                                        ' branch below takes no action either way.
                                        If hashTableOfRefreshValues.ContainsKey(lTagStripped) Then
                                            lCurrentDelegate = CType(hashTableOfRefreshValues.Item(lTagStripped), DelegateRefreshValues)
                                            'Kick off
                                            Try
                                                'this will return the values if a client is listening (Trend/Tag/etc)
                                                'if a client is not listening, it will ignore
                                                If lSourceIndex = 0 Then
                                                    ' Client requests pass True, True, False with the
                                                    ' parameter; trend requests pass False, False, True
                                                    ' with an empty parameter.
                                                    lCurrentDelegate(True, True, False, lParameter)    'tag will return the values to the client through remoting
                                                Else
                                                    lCurrentDelegate(False, False, True, "")
                                                End If


                                            Catch ex As Exception
                                                ' Catching here keeps one failing delegate from
                                                ' stopping the remaining tags.
                                                If m_LogErrors Then OASLogs.LogError("ProcessTagsToRefresh Refresh Exception: " & lTagStripped & ": " & ex.Message)
                                            End Try
                                        ElseIf lTag.StartsWith("DirectOPC:") = False Then
                                            'Just ignore -- either a parameter, or we're intentionally not collecting the value from OPC
                                            'due to a lack of groups or due to tag destinations (i.e. SNMP)

                                        End If
                                    Catch ex As Exception
                                        ' Catches lookup and name-parsing errors for one tag so
                                        ' the loop continues with the next.
                                        If m_LogErrors Then OASLogs.LogError("ProcessTagsToRefresh Exception: " & ex.Message)
                                    End Try
                                Next
                            Next
                        End SyncLock
                    End SyncLock
                End If
            Catch ex As Exception
                ' Catches failures outside the per-tag handlers, such as the trend hand-off; tags
                ' already taken from the queues are not put back.
                If m_LogErrors Then OASLogs.LogError("ModuleCommon: ProcessTagsToRefresh: Main Exception: " & ex.Message)
            End Try

        End If

    End Sub

End Module
